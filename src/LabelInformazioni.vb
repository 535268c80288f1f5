''' <summary>
''' Information caption used in the editing pages: a bold title (Titolo) over a wrapped
''' explanatory text (Testo).
''' </summary>
Public Class LabelInformazioni
    Inherits Border

    Private ReadOnly txtTitolo As New TextBlock With {.FontWeight = FontWeights.Bold, .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly txtTesto As New TextBlock With {.TextWrapping = TextWrapping.Wrap}

    Public Sub New()
        Dim pan As New StackPanel
        pan.Children.Add(txtTitolo)
        pan.Children.Add(txtTesto)
        Padding = New Thickness(4)
        Child = pan
    End Sub

    Public Property Titolo As String
        Get
            Return txtTitolo.Text
        End Get
        Set(value As String)
            txtTitolo.Text = value
        End Set
    End Property

    Public Property Testo As String
        Get
            Return txtTesto.Text
        End Get
        Set(value As String)
            txtTesto.Text = value
        End Set
    End Property

End Class
