' Plain data holder pairing a month string with five Single values, with no validation or change
' notification.
Imports MahApps.Metro.Controls.Dialogs

Public Class CDatiClimaD
    Public Property mese As String
    Public Property tempmediamensile As Single
    Public Property tempmedia As Single
    Public Property tempmassima As Single
    Public Property tempminima As Single
    Public Property escursione As Single

End Class
