' Dialog that shows a description followed by one coloured box per validation error, and closes
' with a result taken from a checkbox. The caller sets descrizione and errori before showing it;
' Loaded builds the boxes into panList.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Security.Permissions
Imports System.Windows.Media
Imports System.Windows.Documents
Imports C1.WPF.FlexGrid
Imports Ionic.Zip
Imports Xceed.Wpf


Class wndMarkupLabel


    Public descrizione As String
    Public errori As New List(Of clsErroreValidate)

    Private Sub wndMarkupLabel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtDesc.Inlines.Add(descrizione)

        If errori.Count > 0 Then
            Dim boldLinea As Bold
            Dim t As TextBlock

            ' Each error box holds its message, a line break and a bold line number; tipo 1 uses
            ' the yellow colours, and any other value uses the blue ones.
            For el As Integer = 0 To errori.Count - 1
                boldLinea = New Bold(New System.Windows.Documents.Run(" » linea " + errori(el).linea.ToString))

                t = New TextBlock()
                t.Padding = New Thickness(20, 5, 20, 5)

                If errori(el).tipo = 1 Then
                    t.Background = New SolidColorBrush(Color.FromRgb(252, 248, 227)) '"#fcf8e3"
                    t.Foreground = New SolidColorBrush(Color.FromRgb(138, 109, 59)) '"#8a6d3b"
                Else
                    t.Background = New SolidColorBrush(Color.FromRgb(217, 237, 247)) '"#d9edf7"
                    t.Foreground = New SolidColorBrush(Color.FromRgb(49, 112, 143)) '"#31708f"
                End If

                t.Inlines.Add(errori(el).messaggio + vbCrLf)
                t.Inlines.Add(boldLinea)
                panList.Children.Add(t)
            Next

            ' The closing red failure box is added only when at least one error was listed.
            t = New TextBlock()
            t.Padding = New Thickness(20, 5, 20, 5)
            t.Background = New SolidColorBrush(Color.FromRgb(242, 222, 222)) '"#f2dede"
            t.Foreground = New SolidColorBrush(Color.FromRgb(169, 68, 66)) '"#a94442"
            t.Inlines.Add("Convalida non riuscita.")
            panList.Children.Add(t)

        End If
    End Sub

    Private Sub p101_button_Click(sender As Object, e As RoutedEventArgs) Handles p101_button.Click
        ' An unset checkbox counts as unchecked, so the dialog then returns False.
        If chk.IsChecked.GetValueOrDefault Then
            DialogResult = True
        Else
            DialogResult = False
        End If

    End Sub

End Class
