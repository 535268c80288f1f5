' Shows the license text read from the TABE XML and lets the user print, accept or decline it.
' bDaProgramma picks the mode: when true only an Ok button appears, otherwise Accetto plus a
' reject button. Accepting sets DialogResult to True, while Escape or rejecting leave ShowDialog
' returning False.
Imports C1.WPF
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input

Public Class licenzaWnd
    ''' <summary>
    ''' Must be set before the window loads, since the Loaded handler reads it only once.
    ''' </summary>
    Public bDaProgramma As Boolean = False

    Private Sub licenzaWnd_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Closing without setting DialogResult makes ShowDialog return False, the same outcome as
        ' rejecting.
        If Keyboard.IsKeyDown(Key.Escape) Then
            ' tasto ESC
            Me.Close()
        End If

    End Sub

    Private Sub liceWind_Loaded(sender As Object, e As RoutedEventArgs) Handles liceWind.Loaded
        Dim sTmp As String

        sTmp = mFunctionXml.xmlTABE.SearchForTag(Nothing, "license").Content
        If Me.bDaProgramma Then
            Me.licButOk.Content = "Ok"
            Me.licButNo.Visibility = Windows.Visibility.Collapsed
        Else
            Me.licButOk.Content = "Accetto"
            Me.licButNo.Visibility = Windows.Visibility.Visible
        End If
        Me.licTesto.Text = ""
        Me.licTesto.Text = sTmp

    End Sub

    Private Sub licButStampa_Click(sender As Object, e As RoutedEventArgs) Handles licButStampa.Click


        Dim pDialog As New System.Windows.Controls.PrintDialog()
        If pDialog.ShowDialog() = True Then
            Dim document As FlowDocument = New FlowDocument()
            document.PagePadding = New Thickness(50)
            document.Blocks.Add(New Paragraph(New Run(Me.licTesto.Text)))
            ' The printed copy is the text currently in licTesto, laid out as a single paragraph
            ' with 50-unit padding.
            pDialog.PrintDocument((CType(document, IDocumentPaginatorSource)).DocumentPaginator, "Licenza IXDEZA")
        End If

    End Sub

    Private Sub licButOk_Click(sender As Object, e As RoutedEventArgs) Handles licButOk.Click
        Me.DialogResult = True
        Me.Close()

    End Sub


    Private Sub licButNo_Click(sender As Object, e As RoutedEventArgs) Handles licButNo.Click
        ' Not accepting returns False from ShowDialog, and the start closes the program.
        Me.DialogResult = False
    End Sub
End Class
