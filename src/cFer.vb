''' <summary>
''' Public fields with no logic: values paired with limits (QRW with QRWlim, QRT with QRTlim), a
''' string outcome for each, and two flags.
''' </summary>
Public Class cFer

    Public Qphren As Double
    Public Qphtot As Double
    Public Qpwren As Double
    Public Qpwtot As Double
    Public Qpcren As Double
    Public Qpctot As Double
    Public QRW As Double
    Public QRWlim As Double
    Public QRWVerifica As String
    Public QRT As Double
    Public QRTlim As Double
    Public QRtVerifica As String
    Public Potenza As Boolean
    Public Pannelli As Boolean
End Class
