' Registration dialog that checks the typed e-mail and key on every text change and records the
' result in tipoLic. Each check also swaps the licence image and enables OK for PRO or CE. On OK,
' the form fields plus the base64 form of tipoLic are written into the IXDEZA Software node of
' xmlLicense, saved as license.xml under common.dataPath, and the dialog returns True. Escape or
' the close button return False without saving.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Markup
Imports System.Windows.Navigation
Imports Microsoft.Win32
Imports Xceed.Wpf.Toolkit.PropertyGrid
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs


Public Class registrazioneWnd
    Inherits System.Windows.Window


    ''' <summary>
    ''' Written by controlloLicenza and read by regButOk_Click, so the type saved is the one from
    ''' the most recent text change.
    ''' </summary>
    Private tipoLic As common.licenseType
    ''' <summary>
    ''' Escape gives the same result as the close button: ShowDialog returns False and nothing is
    ''' saved.
    ''' </summary>
    Private Sub registrazioneWnd_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If Keyboard.IsKeyDown(Key.Escape) Then
            DialogResult = False
            Close()
        End If
    End Sub
    Private Sub regWind_Loaded(sender As Object, e As RoutedEventArgs) Handles regWind.Loaded

        regButOk.IsEnabled = True

        regBoxNome.Focus()
    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        System.Diagnostics.Process.Start(e.Uri.ToString())
    End Sub

    Private Sub regButOk_Click(sender As Object, e As RoutedEventArgs) Handles regButOk.Click
        ' Tipo holds the enum name, UTF-8 encoded and then base64 encoded; for example, PRO
        ' becomes "UFJP".
        Dim b64 As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(tipoLic.ToString()))
        Dim tempNode As Chilkat.Xml

        ' A Software node with id IXDEZA is created only when absent; otherwise the first child
        ' tagged Software has its six fields rewritten.
        If xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA") Is Nothing Then
            tempNode = xmlLicense.NewChild("Software", "")
            tempNode.AddAttribute("id", "IXDEZA")
            tempNode.NewChild("UserName", regBoxMail.Text)
            tempNode.NewChild("Activation_Key", regBoxChiave.Text)
            tempNode.NewChild("Name", regBoxNome.Text)
            tempNode.NewChild("Origine", CStr(regCboTipo.SelectedIndex))
            tempNode.NewChild("Tipo", b64)
            ' The update stamp is the local date as eight digits: year, month, day.
            tempNode.NewChild("update", Date.Now.ToString("yyyyMMdd"))
        Else
            tempNode = xmlLicense.FindChild("Software")
            tempNode.UpdateChildContent("UserName", regBoxMail.Text)
            tempNode.UpdateChildContent("Activation_Key", regBoxChiave.Text)
            tempNode.UpdateChildContent("Name", regBoxNome.Text)
            tempNode.UpdateChildContent("Origine", CStr(regCboTipo.SelectedIndex))
            tempNode.UpdateChildContent("Tipo", b64)
            tempNode.UpdateChildContent("update", Date.Now.ToString("yyyyMMdd"))
        End If


        ' The encoding and root tag are set before every save, so the file's root element is
        ' always License.
        xmlLicense.Encoding = "UTF-8"
        xmlLicense.Tag = "License"
        xmlLicense.SaveXml(common.dataPath & "license.xml")


        Me.DialogResult = True
        Me.Close()


    End Sub

    Private Sub regButClose_Click(sender As Object, e As RoutedEventArgs) Handles regButClose.Click
        ' Closing registers nothing: ShowDialog returns False and no licence file is written.
        DialogResult = False
    End Sub


    Private Sub regBoxMail_TextChanged(sender As Object, e As TextChangedEventArgs) Handles regBoxMail.TextChanged
        controlloLicenza()
    End Sub

    Private Sub regBoxChiave_TextChanged(sender As Object, e As TextChangedEventArgs) Handles regBoxChiave.TextChanged
        controlloLicenza()
    End Sub

    Private Sub controlloLicenza()
        Dim enabled As Boolean = False
        Dim conv = New System.Windows.Media.ImageSourceConverter()
        Dim pathimgL As String

        ' Reset first, so the type stays NOT_VALID unless the key check sets a recognised type.
        tipoLic = common.licenseType.NOT_VALID
        ' Index 0 passes base64-encoded e-mail and key to checkValidKey. Any other index passes
        ' the raw text to checkValidKeyOld. The same index is saved as Origine.
        If regCboTipo.SelectedIndex = 0 Then

            Dim strMail() As Byte = System.Text.Encoding.UTF8.GetBytes(regBoxMail.Text)
            Dim strPass() As Byte = System.Text.Encoding.UTF8.GetBytes(regBoxChiave.Text)

            Dim b64Email As String = Convert.ToBase64String(strMail)
            Dim b64Pass As String = Convert.ToBase64String(strPass)
            common.checkValidKey(b64Email, b64Pass, tipoLic)

        Else
            common.checkValidKeyOld(regBoxMail.Text, regBoxChiave.Text, tipoLic)
        End If

        ' There is no Case Else, so any other licence type keeps the previous image while OK stays
        ' disabled.
        Select Case tipoLic
            Case common.licenseType.PRO
                enabled = True
                pathimgL = "pack://application:,,,/IXDEZA;component/Resources/imgPro.png"
                regImgLicenza.Source = CType(conv.ConvertFromString(pathimgL), System.Windows.Media.ImageSource)
            Case common.licenseType.CE
                enabled = True
                pathimgL = "pack://application:,,,/IXDEZA;component/Resources/imgCe.png"
                regImgLicenza.Source = CType(conv.ConvertFromString(pathimgL), System.Windows.Media.ImageSource)
            Case common.licenseType.NOT_VALID
                enabled = False
                pathimgL = "pack://application:,,,/IXDEZA;component/Resources/imgNo.png"
                regImgLicenza.Source = CType(conv.ConvertFromString(pathimgL), System.Windows.Media.ImageSource)
        End Select

        ' Only PRO and CE turn enabled on. Until the first text change, OK keeps the enabled state
        ' set in the Loaded handler.
        regButOk.IsEnabled = enabled
    End Sub

End Class
