' Small dialog for editing one code string: the caller sets the codice field before showing it,
' reads it back after a True result, and Escape or Close cancel without changing it.
Imports System.Windows
Imports System.Windows.Input

Public Class wndExpComponente

    Public codice As String

    Private Sub wndExpComponente_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            Me.DialogResult = False
        End If
    End Sub 'wndExpComponente_KeyDown

    Private Sub wndExpComponente_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        txtCodice.Text = codice
    End Sub 'wndExpComponente_Loaded

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' The text is copied back only here, so a cancelled dialog leaves codice as the caller set
        ' it.
        codice = txtCodice.Text
        Me.DialogResult = True
    End Sub 'btnOk_Click

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.DialogResult = False
    End Sub 'btnClose_Click
End Class 'wndExpComponente
