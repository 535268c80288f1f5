''' <summary>
''' Plain data holders: a vector row with display state, and a classification whose two dictionaries
''' map the same integer key to a description and to an image.
''' </summary>
Public Class DettaglioVettore

    Public Property DescrizioneV As String
    Public Property GuidV As String
    Public Property ImageV As String
    Public Property ColoreV As String
    Public Property IsExpanded As Boolean
    Public Property IsSelected As Boolean

    Public classe192() As String

End Class
Public Class Classificazione192
    Public Property ID192 As String
    Public Property Descrizione192 As String
    Public Classe192 As New Dictionary(Of Integer, String)
    Public image192 As New Dictionary(Of Integer, String)

End Class
