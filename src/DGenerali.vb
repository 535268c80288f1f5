''' <summary>
''' Holds a Guid string and an Id string, with no validation or logic.
''' </summary>
Public Class DGenerali
    Public Guid As String
    Public Id As String
End Class
