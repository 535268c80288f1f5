''' <summary>
''' Asks, before the Emilia-Romagna export, whether heating and hot water go out as one combined
''' system. The caller sets VerifyCheckState, shows the dialog and reads ReturnCode (Cancel when the
''' user cancels or closes the window), VerifyCheckState and chkComb.
''' </summary>
Public Class wndTaskDialogER

    Public ReturnCode As MessageBoxResult = MessageBoxResult.Cancel

    Public Property VerifyCheckState As Boolean
        Get
            Return chkComb.IsChecked = True
        End Get
        Set(value As Boolean)
            chkComb.IsChecked = value
        End Set
    End Property

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ReturnCode = MessageBoxResult.OK
        DialogResult = True
    End Sub

End Class
