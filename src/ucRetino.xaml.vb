' Loads the image at the given path into imgRetino, turning it a quarter turn clockwise unless
' bVert is true.
Imports System.Windows.Media.Imaging

Public Class ucRetino


    Public Sub CaricaImmagine(percorso As String, bVert As Boolean)
        Dim _tempImage As New BitmapImage()
        _tempImage.BeginInit()
        _tempImage.UriSource = New Uri(percorso)
        If Not bVert Then _tempImage.Rotation = Rotation.Rotate90
        _tempImage.EndInit()

        imgRetino.Source = _tempImage
    End Sub
End Class
