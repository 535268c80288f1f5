''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
''                       Classe delle Unità immobiliari di Pertinenza     ''
''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

Public Class cUMP
    Public Htot As Double 'sommatoria dei trasmittanza per area di ogni UI
    ''' <summary>
    ''' Stored as Single while Htot is Double, so this total keeps less precision.
    ''' </summary>
    Public Stot As Single 'superficie lorda totale UMI + UMP
End Class
