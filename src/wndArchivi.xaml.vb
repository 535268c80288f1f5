' A WPF dialog that uploads the user's local archives (materials, structures and energy carriers)
' to remote import pages, and records each success in the shared xmlOpzioni options document under
' its "Archivi" node. When the window loads, caricaDati makes sure that node exists, saves
' Opzioni.xml, and shows each archive checkbox only when common.checkArchiviOld reports the
' matching flag. The upload button sends each selected file and sets the matching Archivi_ flag to
' True after every successful send. It refreshes all three archives only when no upload failed.
' The bCarica flag keeps the auto-save toggle from writing options while the window is still
' loading.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports System.IO
Imports mdlDefinizioni
Imports Chilkat
Imports mdlCommon
Imports MahApps.Metro.Controls.Dialogs
Imports C1.WPF.FlexGrid
Imports System.IO.Compression
Imports Ionic.Zip

Public Class wndArchivi

    ''' <summary>
    ''' True only while Loaded runs caricaDati, so tglSalvaAuto_LostFocus can skip writing
    ''' Opzioni.xml during initialisation.
    ''' </summary>
    Private bCarica As Boolean
    Private Sub wndArchivi_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.DialogResult = False
        End If
    End Sub
    Private Sub wndArchivi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        bCarica = True
        caricaDati()
        bCarica = False
    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.DialogResult = False
    End Sub
    Private Sub btnUpld_Click(sender As Object, e As RoutedEventArgs) Handles btnUpld.Click

        Dim xUpdte As Xml
        Dim Sfile As String = ""
        ' Value of the typ query parameter: "1" when chkUpdt is checked, otherwise "0". The same
        ' value is sent to every import page.
        Dim tipoUp As String = "0"

        If chkUpdt.IsChecked Then tipoUp = "1"

        Dim isM, isC, isV As Boolean
        isM = False
        isC = False
        isV = False

        ' Sfile is only used here to test that the file exists; it is reassigned before each
        ' upload. A checked materials or structures box whose file is missing is silently skipped,
        ' while the vettori box is taken from the checkbox alone.
        If chkMat.IsChecked Then
            Sfile = common.datiUtentiPath & "MaterialiUtente.xml"
            If File.Exists(Sfile) Then
                isM = True
            End If
        End If
        If chkCmp.IsChecked Then
            Sfile = common.datiUtentiPath & "Strutture.xml"
            If File.Exists(Sfile) Then
                isC = True
            End If
        End If
        If chkVet.IsChecked Then
            isV = True
        End If

        ' If nothing qualifies, the "already done" message is shown. For example, chkMat is
        ' checked but MaterialiUtente.xml is missing, and the other boxes are unchecked.
        If isM Or isC Or isV Then

            Dim bOk As Boolean = True

            ' xUpdte is Nothing when the Archivi node is absent; the flag updates below are
            ' guarded, but Opzioni.xml is still saved.
            xUpdte = XMLPointerToPath(xmlOpzioni, "Archivi")

            Me.Cursor = Input.Cursors.Wait

            If isM Then
                '-------- Update Materiali --------
                Sfile = common.datiUtentiPath & "MaterialiUtente.xml"
                ' The uploads are independent: a failure clears bOk, but later uploads are still
                ' attempted, and earlier successes stay recorded in Opzioni.xml.
                Dim ret = uploadFileXml(urlArchivi() & "Materiali/Importa.aspx?typ=" & tipoUp, Sfile)
                If ret Then
                    If Not xUpdte Is Nothing Then xUpdte.UpdateChildContent("Archivi_Materiali", "True")
                    xmlOpzioni.SaveXml(common.datiUtentiPath & "Opzioni.xml")
                Else
                    bOk = False
                End If
                '----------------------------------
            End If
            If isC Then
                '-------- Update Componenti --------
                Sfile = common.datiUtentiPath & "Strutture.xml"
                Dim ret = uploadFileXml(urlArchivi() & "Componenti/Importa.aspx?typ=" & tipoUp, Sfile)
                If ret Then
                    If Not xUpdte Is Nothing Then xUpdte.UpdateChildContent("Archivi_Componenti", "True")
                    xmlOpzioni.SaveXml(common.datiUtentiPath & "Opzioni.xml")
                Else
                    bOk = False
                End If
                '----------------------------------
            End If
            If isV Then
                '-------- Update VettoriEnergetici --------
                Sfile = common.datiUtentiPath & "Vettori_Energetici.xml"
                Dim ret = uploadFileXml(urlArchivi() & "Vettori/Importa.aspx?typ=" & tipoUp, Sfile)
                If ret Then
                    If Not xUpdte Is Nothing Then xUpdte.UpdateChildContent("Archivi_Vettori", "True")
                    xmlOpzioni.SaveXml(common.datiUtentiPath & "Opzioni.xml")
                Else
                    bOk = False
                End If
                '----------------------------------
            End If
            Me.Cursor = Input.Cursors.Arrow

            ' All three archives are refreshed with argument 2, including ones that were not
            ' selected, but only when every attempted upload succeeded.
            If bOk Then
                MsgBox("Esportazione completata.", MsgBoxStyle.Information, "IXDEZA")
                AggiornaArchivioMateriali(2)
                AggiornaArchivioComponenti(2)
                AggiornaArchivioVettori(2)
            Else
                MsgBox("Esportazione non riuscita, riprovare più tardi.", MsgBoxStyle.Critical, "IXDEZA")
            End If
        Else
            MsgBox("Esportazione già eseguita.", MsgBoxStyle.Information, "IXDEZA")
        End If
        xUpdte = Nothing
    End Sub
    ''' <summary>
    ''' Runs on focus loss, not on the check change. If the Archivi node is missing, it is created
    ''' with Auto_Update "False" (caricaDati uses "True"), and the toggle's state then overwrites
    ''' that value.
    ''' </summary>
    Private Sub tglSalvaAuto_LostFocus(sender As Object, e As RoutedEventArgs) Handles tglSalvaAuto.LostFocus
        If bCarica Then Exit Sub
        Dim sVal As String = "False"

        Dim xUpdte = XMLPointerToPath(xmlOpzioni, "Archivi")
        If xUpdte Is Nothing Then
            xUpdte = xmlOpzioni.NewChild("Archivi", "")
            xUpdte.NewChild("Auto_Update", "False")
            xUpdte.NewChild("Archivi_Materiali", "False")
            xUpdte.NewChild("Archivi_Componenti", "False")
            xUpdte.NewChild("Archivi_Vettori", "False")
        End If
        If tglSalvaAuto.IsChecked Then sVal = "True"
        xUpdte.UpdateChildContent("Auto_Update", sVal)
        xmlOpzioni.SaveXml(common.datiUtentiPath & "Opzioni.xml")
        xUpdte = Nothing
    End Sub
    ''' <summary>
    ''' Opzioni.xml is saved on every load, even when the Archivi node already existed and nothing
    ''' changed.
    ''' </summary>
    Private Sub caricaDati()

        Dim xUpt = XMLPointerToPath(xmlOpzioni, "Archivi")
        If xUpt Is Nothing Then
            xUpt = xmlOpzioni.NewChild("Archivi", "")
            xUpt.NewChild("Auto_Update", "True")
            xUpt.NewChild("Archivi_Materiali", "False")
            xUpt.NewChild("Archivi_Componenti", "False")
            xUpt.NewChild("Archivi_Vettori", "False")
        End If
        xmlOpzioni.SaveXml(common.datiUtentiPath & "Opzioni.xml")


        Dim bM, bC, bV As Boolean
        ' checkArchiviOld fills the three flags by reference. Hidden only affects display, so
        ' btnUpld_Click still reads IsChecked on a hidden checkbox.
        common.checkArchiviOld(bM, bC, bV)
        If bM Then
            chkMat.Visibility = Visibility.Visible
        Else
            chkMat.Visibility = Visibility.Hidden
        End If
        If bC Then
            chkCmp.Visibility = Visibility.Visible
        Else
            chkCmp.Visibility = Visibility.Hidden
        End If
        If bV Then
            chkVet.Visibility = Visibility.Visible
        Else
            chkVet.Visibility = Visibility.Hidden
        End If

    End Sub
End Class
