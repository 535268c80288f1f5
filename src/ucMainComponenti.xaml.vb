' Manages the project's building components (opaque, transparent, thermal bridge and ground-floor
' elements) stored in the shared XML tree xmlStrutturePRJ, and mirrors them as a two-level tree of
' TipoComponente groups holding DettaglioComponente items. caricaComponenti rebuilds the whole
' tree from the XML, while the add, duplicate, import, delete and reset handlers change both the
' XML and the matching group collection so the two stay in step. Selecting an item loads the
' matching editor user control into grdMainComponenti, and that editor's update event calls back
' into one of the Aggiorna handlers to refresh the item's label, transmittance and check icons.
' The link between a tree item and its XML node is the guid attribute, looked up with
' SearchForAttribute on each use. Option Compare Text makes every string test below
' case-insensitive, including the type names in Select Case and the "True"/"Positiva" checks.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ucMainComponenti
    ''' <summary>
    ''' Holds the editor control currently shown on the right. It is set to Nothing whenever the
    ''' editor area is cleared, so other code can tell that no component is open.
    ''' </summary>
    Public uc1 As Object
    ''' <summary>
    ''' Root collection bound to tvwComponenti. caricaComponenti replaces it with a new instance on
    ''' every rebuild.
    ''' </summary>
    Dim elencoComponenti As New ObservableCollection(Of TipoComponente)
    ''' <summary>
    ''' The four group nodes are created once and reused across rebuilds; only their child
    ''' collections are replaced. The delete handler removes items from these same objects, so they
    ''' must be the ones that were bound.
    ''' </summary>
    Dim TpOpaco As New TipoComponente("Opachi")
    Dim TpTrasparente As New TipoComponente("Trasparenti")
    Dim TpS As New TipoComponente("Pavimenti")
    Dim TpPT As New TipoComponente("Ponti_Termici")
    ''' <summary>
    ''' Last opaque or transparent Struttura node opened in an editor. Selecting a thermal bridge or
    ''' floor does not update it.
    ''' </summary>
    Dim xncorrente As Chilkat.Xml
    ''' <summary>
    ''' True until the first load finishes, so that size changes raised while the tree is first laid
    ''' out do not overwrite the saved column width.
    ''' </summary>
    Dim bCarica As Boolean = True

    ''' <summary>
    ''' Restores the tree column width from panCompTree before filling the tree, then clears bCarica
    ''' so later resizes are saved back.
    ''' </summary>
    Private Sub ucMainComponenti_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        grdMain.ColumnDefinitions(0).Width = panCompTree
        caricaComponenti()
        bCarica = False
    End Sub
    ''' <summary>
    ''' Swaps the editor whenever the tree selection changes. Each case finds the section node,
    ''' locates the Struttura by the item's guid, creates a new editor bound to that node and
    ''' subscribes to its update event.
    ''' </summary>
    Private Sub tvwComponenti_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwComponenti.SelectedItemChanged
        ' All three action buttons start disabled and are enabled again only for a component item.
        ' Export is enabled only for opaque and transparent items, which are the only two types
        ' btnEsporta_Click handles.
        btnElimina.IsEnabled = False
        btnDuplica.IsEnabled = False
        btnEsporta.IsEnabled = False
        If e.NewValue IsNot Nothing Then
            ' Tells component items apart from group nodes by comparing the text of ToString with
            ' the full type name. This works only while DettaglioComponente keeps the default
            ' ToString.
            If e.NewValue.ToString = "IXDEZA.DettaglioComponente" Then
                btnElimina.IsEnabled = True
                btnDuplica.IsEnabled = True
                uc1 = Nothing
                ' The Tipo values come from Tipo_Di_Componente with spaces turned into
                ' underscores, for example "Ponte Termico" becomes "Ponte_Termico". A Tipo that
                ' matches no case leaves the old editor in place, with only delete and duplicate
                ' enabled.
                Select Case DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
                    Case "Opaco"
                        ' This local uc1 hides the field of the same name. The field is set
                        ' through Me.uc1 at the end of the case, once the editor is fully wired.
                        Dim uc1 As New ucOpachi
                        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
                        Dim sGuid As String = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                        ' SearchForAttribute returns the first Struttura whose guid matches, so
                        ' guids must be unique within a section. Duplicate and import give each
                        ' copy a new guid for this reason.
                        Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                        btnEsporta.IsEnabled = True
                        xncorrente = xn
                        ' Opaque and transparent editors receive the node through a property,
                        ' while thermal bridge and floor editors are handed a guid and then read
                        ' the node themselves.
                        uc1.xNodoOpaco = xn
                        AddHandler uc1.AggiornaElementoOpaco, AddressOf AggiornaElementoOpaco
                        grdMainComponenti.Children.Clear()
                        grdMainComponenti.Children.Add(uc1)
                        TipoCodiceCorrente = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
                        Me.uc1 = uc1
                    Case "Trasparente"
                        Dim uc1 As New ucTrasparente
                        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")
                        Dim sGuid As String = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                        Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                        btnEsporta.IsEnabled = True
                        xncorrente = xn
                        uc1.xNodoTrasp = xn
                        AddHandler uc1.AggiornaElementoTrasparente, AddressOf AggiornaElementoTrasparente
                        grdMainComponenti.Children.Clear()
                        grdMainComponenti.Children.Add(uc1)
                        TipoCodiceCorrente = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
                        Me.uc1 = uc1
                    ' Thermal bridges and floors do not set xncorrente and never enable export.
                    Case "Ponte_Termico"
                        Dim uc1 As New ucPontiTermici
                        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Ponti_Termici")
                        Dim sGuid As String = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                        Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                        uc1.GuidPT = sGuid
                        uc1.LeggiPTermico(xn)
                        AddHandler uc1.AggiornaElementoPT, AddressOf AggiornaElementoPT
                        grdMainComponenti.Children.Clear()
                        grdMainComponenti.Children.Add(uc1)
                        TipoCodiceCorrente = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
                        Me.uc1 = uc1
                    Case "Pavimento"
                        Dim uc1 As New ucPavimenti
                        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Pavimenti")
                        Dim sGuid As String = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                        Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                        uc1.GuidPavimento = sGuid
                        uc1.LeggiPavimento(xn)
                        AddHandler uc1.AggiornaPavimento, AddressOf AggiornaPavimento
                        grdMainComponenti.Children.Clear()
                        grdMainComponenti.Children.Add(uc1)
                        TipoCodiceCorrente = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
                        Me.uc1 = uc1
                End Select
            Else
                ' A group node was selected, so the editor area is emptied and the shared
                ' TipoCodiceCorrente is cleared. When NewValue is Nothing, for example after the
                ' selected item is removed, only the buttons are disabled and the current editor
                ' stays on screen.
                uc1 = Nothing
                TipoCodiceCorrente = ""
                grdMainComponenti.Children.Clear()
            End If
        End If
    End Sub
    Private Sub tvwComponenti_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles tvwComponenti.SizeChanged
        ' Saves the user's tree column width into panCompTree so the Loaded handler can restore it
        ' next time.
        If bCarica = False Then
            panCompTree = grdMain.ColumnDefinitions(0).Width
        End If
    End Sub
    ''' <summary>
    ''' Finds or creates the Opachi section, appends an empty Struttura, and lets AggiungiOpaco
    ''' stamp its id, guid, type and description and add the selected tree item. The three other add
    ''' handlers follow the same steps.
    ''' </summary>
    Private Sub btnAggiungiOpaco_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiOpaco.Click
        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
        ' On a new project, or after btnAzzera, the section element may not exist yet.
        If xnd Is Nothing Then
            xnd = xmlStrutturePRJ.NewChild("Opachi", "")
        End If
        Dim xn As Chilkat.Xml = xnd.NewChild("Struttura", "")
        ' "COMP_NEW" is the same placeholder id for every new component, so several new components
        ' can share it until the user renames them.
        AggiungiOpaco(xn, "COMP_NEW", "Nuovo componente opaco")
        gChanged = True
    End Sub
    Private Sub btnAggiungiTrasparente_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiTrasparente.Click
        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")
        If xnd Is Nothing Then
            xnd = xmlStrutturePRJ.NewChild("Trasparenti", "")
        End If
        Dim xn As Chilkat.Xml = xnd.NewChild("Struttura", "")
        AggiungiTrasparente(xn, "COMP_NEW", "Nuovo componente trasparente")
        gChanged = True
    End Sub
    Private Sub btnAggiungiPT_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiPT.Click
        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Ponti_Termici")
        If xnd Is Nothing Then
            xnd = xmlStrutturePRJ.NewChild("Ponti_Termici", "")
        End If
        Dim xn As Chilkat.Xml = xnd.NewChild("Struttura", "")
        AggiungiPTermico(xn, "COMP_NEW", "Nuovo ponte termico")
        gChanged = True
    End Sub
    ''' <summary>
    ''' Copies the selected component. The copy gets all of its child content but new identity
    ''' attributes.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        Dim xnd As Chilkat.Xml
        Dim xn As New Chilkat.Xml()
        Dim sGuid As String
        Select Case DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
            Case "Opaco"
                sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                xnd = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
                Dim xncomp As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                ' Serialising and reloading makes a separate copy of the node, so edits to the
                ' copy do not touch the source.
                xn.LoadXml(xncomp.GetXml())
                ' Stripping all root attributes removes the old id, guid and type, so AggiungiX
                ' can add fresh ones. Keeping the old guid would make both nodes match the same
                ' lookup.
                xn.RemoveAllAttributes()
                xnd.AddChildTree(xn)
                ' Example: duplicating an item with id "M01" creates a copy with id "COPIA DI
                ' M01", the same description and a new guid.
                AggiungiOpaco(xn, "COPIA DI " & DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).id, DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Descrizione)
            Case "Trasparente"
                sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                xnd = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")
                Dim xncomp As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                xn.LoadXml(xncomp.GetXml())
                xn.RemoveAllAttributes()
                xnd.AddChildTree(xn)
                AggiungiTrasparente(xn, "COPIA DI " & DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).id, DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Descrizione)
            Case "Ponte_Termico"
                sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                xnd = XMLPointerToPath(xmlStrutturePRJ, "Ponti_Termici")
                Dim xncomp As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                xn.LoadXml(xncomp.GetXml())
                xn.RemoveAllAttributes()
                xnd.AddChildTree(xn)
                AggiungiPTermico(xn, "COPIA DI " & DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).id, DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Descrizione)
            Case "Pavimento"
                sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                xnd = XMLPointerToPath(xmlStrutturePRJ, "Pavimenti")
                Dim xncomp As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                xn.LoadXml(xncomp.GetXml())
                xn.RemoveAllAttributes()
                xnd.AddChildTree(xn)
                AggiungiPavimento(xn, "COPIA DI " & DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).id, DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Descrizione)
        End Select
        gChanged = True
    End Sub
    ''' <summary>
    ''' Deletes the selected component after confirmation, removing it from its group collection,
    ''' then from the XML. The four cases differ only in the group and the section name.
    ''' </summary>
    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        Dim xnd As Chilkat.Xml
        Dim sGuid As String
        Dim sCod As String
        Select Case DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
            Case "Opaco"
                sCod = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Codice
                ' Cancelling the dialog leaves the tree, the XML and gChanged as they were.
                If MsgBox("E' stato richiesto di eliminare il componente " & sCod & ". Proseguire?", MsgBoxStyle.Question + vbOKCancel) = MsgBoxResult.Ok Then
                    ' The guid is read while SelectedItem still points to the item. After the
                    ' Remove on the next line the tree selection may move.
                    sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                    TpOpaco.DettaglioComponente1.Remove(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
                    grdMainComponenti.Children.Clear()
                    uc1 = Nothing
                    btnElimina.IsEnabled = False
                    btnDuplica.IsEnabled = False
                    btnEsporta.IsEnabled = False
                    ' The XML node is searched for again by guid. If it is not found, the tree
                    ' item has already been removed and only gChanged is set.
                    xnd = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
                    Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                    If xn IsNot Nothing Then
                        xn.RemoveFromTree()
                    End If
                    gChanged = True
                End If
            Case "Trasparente"
                sCod = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Codice
                If MsgBox("E' stato richiesto di eliminare il componente " & sCod & ". Proseguire?", MsgBoxStyle.Question + vbOKCancel) = MsgBoxResult.Ok Then
                    sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                    TpTrasparente.DettaglioComponente1.Remove(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
                    grdMainComponenti.Children.Clear()
                    uc1 = Nothing
                    btnElimina.IsEnabled = False
                    btnDuplica.IsEnabled = False
                    btnEsporta.IsEnabled = False
                    xnd = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")
                    Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                    If xn IsNot Nothing Then
                        xn.RemoveFromTree()
                    End If
                    gChanged = True
                End If
            Case "Ponte_Termico"
                sCod = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Codice
                If MsgBox("E' stato richiesto di eliminare il componente " & sCod & ". Proseguire?", MsgBoxStyle.Question + vbOKCancel) = MsgBoxResult.Ok Then
                    sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                    TpPT.DettaglioComponente1.Remove(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
                    grdMainComponenti.Children.Clear()
                    uc1 = Nothing
                    btnElimina.IsEnabled = False
                    btnDuplica.IsEnabled = False
                    btnEsporta.IsEnabled = False
                    xnd = XMLPointerToPath(xmlStrutturePRJ, "Ponti_Termici")
                    Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                    If xn IsNot Nothing Then
                        xn.RemoveFromTree()
                    End If
                    gChanged = True
                End If
            Case "Pavimento"
                sCod = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Codice
                If MsgBox("E' stato richiesto di eliminare il componente " & sCod & ". Proseguire?", MsgBoxStyle.Question + vbOKCancel) = MsgBoxResult.Ok Then
                    sGuid = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
                    TpS.DettaglioComponente1.Remove(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
                    grdMainComponenti.Children.Clear()
                    uc1 = Nothing
                    btnElimina.IsEnabled = False
                    btnDuplica.IsEnabled = False
                    btnEsporta.IsEnabled = False
                    xnd = XMLPointerToPath(xmlStrutturePRJ, "Pavimenti")
                    Dim xn As Chilkat.Xml = xnd.SearchForAttribute(xnd, "Struttura", "guid", sGuid)
                    If xn IsNot Nothing Then
                        xn.RemoveFromTree()
                    End If
                    gChanged = True
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Resets the project to an empty "Strutture" root and rebuilds the tree, which then shows the
    ''' four groups with no items. The old tree can only be recovered from a saved file.
    ''' </summary>
    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click
        If MessageBox.Show("Questa operazione elimina tutti i componenti del progetto. Non sarà possibile il recupero dei dati. Continuare?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
            grdMainComponenti.Children.Clear()
            uc1 = Nothing
            ' A new root replaces xmlStrutturePRJ instead of emptying it, so any other code still
            ' holding the old object or its child nodes keeps the old data.
            xmlStrutturePRJ = New Chilkat.Xml()
            xmlStrutturePRJ.Tag = "Strutture"
            caricaComponenti()
            gChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Sends the selected opaque or transparent component to the online archive, then downloads the
    ''' user's refreshed archive. Other types leave xn as Nothing and the method does nothing.
    ''' </summary>
    Private Sub btnEsporta_Click(sender As Object, e As RoutedEventArgs) Handles btnEsporta.Click
        Dim xnp As Chilkat.Xml
        Dim xn As Chilkat.Xml = Nothing
        Dim sGuid As String = DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).sGuid
        Select Case DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo
            Case "Opaco"
                xnp = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
                xn = xnp.SearchForAttribute(xnp, "Struttura", "guid", sGuid)
            Case "Trasparente"
                xnp = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")
                xn = xnp.SearchForAttribute(xnp, "Struttura", "guid", sGuid)
        End Select
        If xn IsNot Nothing Then
            ' A component that has no Dati_Componente|Output section is treated as unsaved and is
            ' refused with a message.
            Dim xncmp As Chilkat.Xml = XMLPointerToPath(xn, "Dati_Componente|Output")
            Dim id As String = xn.GetAttrValue("id")
            Dim strTipoCmp As String = xn.GetAttrValue("Tipo_Di_Componente")
            If xncmp IsNot Nothing Then
                ' The stored transmittance must parse to a value above zero. A zero or unparsable
                ' value makes the export stop without any message.
                If LoadNum(XMLValueFromPath(xncmp, "Trasmittanza_Termica")) > 0 Then
                    Dim wndExp As New wndExpComponente
                    wndExp.codice = id
                    ' The dialog starts with the current id and may return an edited one. That
                    ' edited id is only used for the two duplicate checks, which look for the same
                    ' id and type in the local abaco (archive 1) and then in the user archive
                    ' (archive 2).
                    If wndExp.ShowDialog = True Then
                        id = wndExp.codice
                        If Not cercaCodiceDuplicato(id, 1, strTipoCmp) Then
                            If Not cercaCodiceDuplicato(id, 2, strTipoCmp) Then
                                Dim xnsend As New Chilkat.Xml
                                Dim xntmp As New Chilkat.Xml
                                ' GetTempFileName creates an empty file on disk. It is deleted at
                                ' the end of both the success and the failure branch.
                                Dim strImp As String = System.IO.Path.GetTempFileName
                                Me.Cursor = Cursors.Wait
                                xnsend.LoadXml(xn.GetXml())
                                xntmp.Encoding = "utf-8"
                                xntmp.Tag = "Strutture"
                                xntmp.AddChildTree(xnsend)
                                ' The single Struttura is wrapped in its own "Strutture" root
                                ' encoded as UTF-8 and compressed with Chilkat's ZipTree before
                                ' saving. cercaCodiceDuplicato likewise unzips archives whose root
                                ' reports Cdata.
                                xntmp.ZipTree()
                                xntmp.SaveXml(strImp)
                                ' The upload result decides which message is shown. A failed
                                ' upload skips the archive download and resets the wait cursor in
                                ' its own branch.
                                If uploadFileXml(urlArchivi() & "Componenti/Importa.aspx?op=exp", strImp) Then
                                    Dim strMail As String = Cripta(getMail)
                                    ' After a successful upload, the server copy of the user
                                    ' archive is downloaded under an identifier built by Cripta
                                    ' from getMail. It is reloaded into the global xmlStrutture,
                                    ' which is separate from the project tree. If that download
                                    ' fails, the local archive is left as it was but the success
                                    ' message is still shown.
                                    If scaricaFileDaResponse(urlArchivi() & "Componenti/Esporta.aspx?usr=" & strMail, "StruttureUtenteNet.xml", datiUtentiPath) Then
                                        xmlStrutture.Clear()
                                        xmlStrutture.LoadXmlFile(datiUtentiPath & "StruttureUtenteNet.xml")
                                    End If
                                    Me.Cursor = Cursors.Arrow
                                    MsgBox("Esportazione completata.", MsgBoxStyle.Information, "IXDEZA")
                                Else
                                    Me.Cursor = Cursors.Arrow
                                    MsgBox("Esportazione non riuscita, riprovare più tardi.", MsgBoxStyle.Critical, "IXDEZA")
                                End If
                                File.Delete(strImp)
                            Else
                                MsgBox("Codice selezionato già presente nell'Archivio Utente.", MsgBoxStyle.Critical, "IXDEZA")
                            End If
                        Else
                            MsgBox("Codice selezionato già presente nell'Abaco.", MsgBoxStyle.Critical, "IXDEZA")
                        End If
                    End If
                End If
            Else
                MsgBox("Il componente dev'essere salvato prima di poterlo esportare.", MsgBoxStyle.Information, "IXDEZA")
            End If
            xncmp = Nothing
        End If
        xn = Nothing
    End Sub
    ''' <summary>
    ''' Imports a component picked in the wndStrutture dialog. tipoStrutImport 1 means an opaque
    ''' element and 2 means a transparent one; any other value only closes the dialog and marks the
    ''' project as changed.
    ''' </summary>
    Private Sub btnImporta_Click(sender As Object, e As RoutedEventArgs) Handles btnImporta.Click
        Dim wndStru As New wndStrutture
        If wndStru.ShowDialog = True Then
            If wndStru.tipoStrutImport = 1 And wndStru.xmlStrutSel IsNot Nothing Then
                Dim xnd As New Chilkat.Xml
                Dim xn As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
                ' The dialog returns the id and the description in one string separated by "|".
                ' For example "M01|Muro esterno" gives the id "M01" and the description "Muro
                ' esterno".
                Dim codOp() As String = wndStru.codOpaco.Split("|"c)
                If xn Is Nothing Then
                    xn = xmlStrutturePRJ.NewChild("Opachi", "")
                End If
                ' As in duplicate, the selected archive node is copied and its attributes are
                ' removed, so the project copy gets a new guid and the type set by AggiungiOpaco.
                xnd.LoadXml(wndStru.xmlStrutSel.GetXml)
                xnd.RemoveAllAttributes()
                xn.AddChildTree(xnd)
                AggiungiOpaco(xnd, codOp(0), codOp(1))
                xnd = Nothing
                xn = Nothing
            ElseIf wndStru.tipoStrutImport = 2 And wndStru.xmlStrutSel IsNot Nothing Then
                Dim xnd As New Chilkat.Xml
                Dim xn As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti")
                Dim codTrasp() As String = wndStru.codTrasparente.Split("|"c)
                If xn Is Nothing Then
                    xn = xmlStrutturePRJ.NewChild("Trasparenti", "")
                End If
                xnd.LoadXml(wndStru.xmlStrutSel.GetXml)
                xnd.RemoveAllAttributes()
                xn.AddChildTree(xnd)
                AggiungiTrasparente(xnd, codTrasp(0), codTrasp(1))
                xnd = Nothing
                xn = Nothing
            End If
            wndStru.Close()
            gChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Adds a new floor component (section Pavimenti) in the same way as the other add buttons.
    ''' </summary>
    Private Sub btnAggiungiSpeciale_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiSpeciale.Click
        Dim xnd As Chilkat.Xml = XMLPointerToPath(xmlStrutturePRJ, "Pavimenti")
        If xnd Is Nothing Then
            xnd = xmlStrutturePRJ.NewChild("Pavimenti", "")
        End If
        Dim xn As Chilkat.Xml = xnd.NewChild("Struttura", "")
        AggiungiPavimento(xn, "COMP_NEW", "Nuovo pavimento contro terra")
        gChanged = True
    End Sub


    ''' <summary>
    ''' Rebuilds the whole tree from xmlStrutturePRJ: it resets the four groups, walks each
    ''' section's Struttura children in document order, and binds the root collection again.
    ''' Existing selection and editor state is not kept.
    ''' </summary>
    Private Sub caricaComponenti()
        ' Group order in the tree is fixed by the Add calls at the end: opaque, transparent,
        ' thermal bridges, floors.
        elencoComponenti = New ObservableCollection(Of TipoComponente)
        TpOpaco.Nome = "Opachi"
        TpOpaco.ImageV = "Codepen"
        TpOpaco.ColoreV = "#FF8D3535"
        ' New child collections are assigned here, so any tree items made earlier by the Aggiungi
        ' methods are dropped and rebuilt from the XML.
        TpOpaco.DettaglioComponente1 = New ObservableCollection(Of DettaglioComponente)
        TpTrasparente.Nome = "Trasparenti"
        TpTrasparente.ImageV = "BorderAll"
        TpTrasparente.ColoreV = "#FF83A7DC"
        TpTrasparente.DettaglioComponente1 = New ObservableCollection(Of DettaglioComponente)
        TpPT.Nome = "Ponti_Termici"
        TpPT.ImageV = "ArrowAll"
        TpPT.ColoreV = "#FF08090A"
        TpPT.DettaglioComponente1 = New ObservableCollection(Of DettaglioComponente)
        TpS.Nome = "Pavimenti"
        TpS.ImageV = "Buffer"
        TpS.ColoreV = "#FF1F761A"
        TpS.DettaglioComponente1 = New ObservableCollection(Of DettaglioComponente)
        Dim xn As Chilkat.Xml
        ' The path picks the first Struttura under Opachi, and the loop goes on with NextSibling.
        ' Every later sibling is therefore treated as a component whatever its tag. A missing
        ' section gives Nothing, so the loop does not run.
        xn = XMLPointerToPath(xmlStrutturePRJ, "Opachi|Struttura")
        ' For each node, AggiungiDettaglio runs before AggiungiVerifiche. The check step
        ' overwrites the interstitial-check icon and colour that AggiungiDettaglio sets for
        ' transparent and thermal-bridge items.
        Do Until xn Is Nothing
            Dim DettaglioComponente1 As New DettaglioComponente(XMLValueFromPath(xn, "Descrizione"))
            AggiungiDettaglio(xn, DettaglioComponente1, "Wall", "#FFDC4747")
            AggiungiVerifiche(xn, DettaglioComponente1)
            TpOpaco.DettaglioComponente1.Add(DettaglioComponente1)
            xn = xn.NextSibling()
        Loop
        TpOpaco.IsExpanded = True
        xn = Nothing
        xn = XMLPointerToPath(xmlStrutturePRJ, "Trasparenti|Struttura")
        Do Until xn Is Nothing
            Dim DettaglioComponente1 As New DettaglioComponente(XMLValueFromPath(xn, "Descrizione"))
            AggiungiDettaglio(xn, DettaglioComponente1, "Collage", "#FF83A7DC")
            AggiungiVerifiche(xn, DettaglioComponente1)
            TpTrasparente.DettaglioComponente1.Add(DettaglioComponente1)
            xn = xn.NextSibling()
        Loop
        TpTrasparente.IsExpanded = True
        xn = Nothing
        xn = XMLPointerToPath(xmlStrutturePRJ, "Ponti_Termici|Struttura")
        Do Until xn Is Nothing
            Dim DettaglioComponente1 As New DettaglioComponente(XMLValueFromPath(xn, "Descrizione"))
            ' Only thermal bridges are filtered: an entry whose Nome is empty is skipped and stays
            ' in the XML without a tree item.
            If DettaglioComponente1.Nome <> "" Then
                AggiungiDettaglio(xn, DettaglioComponente1, "RayStart", "#FF08090A")
                AggiungiVerifiche(xn, DettaglioComponente1)
                TpPT.DettaglioComponente1.Add(DettaglioComponente1)
            End If
            xn = xn.NextSibling()
        Loop
        TpPT.IsExpanded = True
        xn = Nothing
        xn = XMLPointerToPath(xmlStrutturePRJ, "Pavimenti|Struttura")
        Do Until xn Is Nothing
            Dim DettaglioComponente1 As New DettaglioComponente(XMLValueFromPath(xn, "Descrizione"))
            AggiungiDettaglio(xn, DettaglioComponente1, "Layers", "#FF1F761A")
            AggiungiVerifiche(xn, DettaglioComponente1)
            TpS.DettaglioComponente1.Add(DettaglioComponente1)
            xn = xn.NextSibling()
        Loop
        TpS.IsExpanded = True
        xn = Nothing
        elencoComponenti.Add(TpOpaco)
        elencoComponenti.Add(TpTrasparente)
        elencoComponenti.Add(TpPT)
        elencoComponenti.Add(TpS)
        ' Clearing ItemsSource before setting it again makes the tree regenerate its containers
        ' from the new collection.
        tvwComponenti.ItemsSource = Nothing
        tvwComponenti.ItemsSource = elencoComponenti
    End Sub
    ''' <summary>
    ''' Fills a tree item from its Struttura node: label, id, guid, type, transmittance and which
    ''' check icons are shown. ByRef is not needed, since the object is changed in place.
    ''' </summary>
    Private Sub AggiungiDettaglio(ByVal xnd As Chilkat.Xml, ByRef Dettaglio As DettaglioComponente, strimage As String, strcolore As String)
        Dim idc As String = xnd.GetAttrValue("id")
        ' A node without an id attribute is left with only what the constructor set, and its Tipo
        ' stays empty, so selecting it matches no editor case.
        If idc IsNot Nothing Then
            ' Attribute values with spaces are normalised to underscore form so they match the
            ' Tipo names used across this class.
            Dim strTipoCodice As String = xnd.GetAttrValue("Tipo_Di_Componente").Replace(" ", "_")
            Dettaglio.ImageV = strimage
            Dettaglio.ColoreV = strcolore
            Dettaglio.Descrizione = XMLValueFromPath(xnd, "Descrizione")
            Dettaglio.Codice = idc & " -" & XMLValueFromPath(xnd, "Descrizione")
            Dettaglio.id = idc
            Dettaglio.sGuid = xnd.GetAttrValue("guid")
            Dettaglio.Tipo = strTipoCodice

            ' The transmittance source depends on the type. Thermal bridges read the linear value
            ' directly under Dati_Componente, transparent elements read
            ' Output|Trasmittanza_Totale, and every other type reads Output|Trasmittanza_Termica.
            ' The label's unit changes to match.
            If strTipoCodice = "Ponte_Termico" Then
                Dettaglio.lblTrasmittanza = "Trasmittanza [W/(m·K)]:"


                Dettaglio.Trasmittanza = LoadNum(XMLValueFromPath(xnd, "Dati_Componente|Trasmittanza_Termica"))
            ElseIf strTipoCodice = "Trasparente" Then
                Dettaglio.lblTrasmittanza = "Trasmittanza [W/(m²·K)]:"


                Dettaglio.Trasmittanza = LoadNum(XMLValueFromPath(xnd, "Dati_Componente|Output|Trasmittanza_Totale"))
            Else
                Dettaglio.lblTrasmittanza = "Trasmittanza [W/(m²·K)]:"


                Dettaglio.Trasmittanza = LoadNum(XMLValueFromPath(xnd, "Dati_Componente|Output|Trasmittanza_Termica"))
            End If
            ' Opaque elements show all five check icons. Each other type hides the mass,
            ' periodic-transmittance and interstitial icons, then sets the remaining icons by
            ' type.
            If strTipoCodice = "Opaco" Then
                Dettaglio.icoTrasmVisible = "Visible"
                Dettaglio.icoMsVisible = "Visible"
                Dettaglio.icoTpVisible = "Visible"
                Dettaglio.icoVIgroSupVisible = "Visible"
                Dettaglio.icoVIgroIntVisible = "Visible"
            Else
                Dettaglio.icoMsVisible = "Hidden"
                Dettaglio.icoTpVisible = "Hidden"
                Dettaglio.icoVIgroIntVisible = "Hidden"
                ' Only the listed type names are handled here; any other Tipo keeps whatever icon
                ' visibility the constructor gave it.
                If strTipoCodice = "Trasparente" Then
                    Dettaglio.icoTrasmVisible = "Visible"
                    Dettaglio.icoVIgroSupVisible = "Visible"
                    Dettaglio.IcoVerificaIgroInter = "Visible"
                    Dettaglio.ColoreVerificaIgroInter = "Transparent"
                End If
                If strTipoCodice = "Ponte_Termico" Then
                    Dettaglio.icoTrasmVisible = "Hidden"
                    Dettaglio.icoVIgroSupVisible = "Hidden"
                    Dettaglio.IcoVerificaIgroInter = "Hidden"
                    Dettaglio.ColoreVerificaIgroInter = "Transparent"
                End If
                If strTipoCodice = "Pavimento" Then
                    Dettaglio.icoTrasmVisible = "Visible"
                    Dettaglio.icoVIgroSupVisible = "Hidden"
                    Dettaglio.IcoVerificaIgroInter = "Hidden"
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the icon, colour and result for each of the four checks. A check counts as requested
    ''' only when its flag under Dati_Componente|Verifiche is the text "True"; otherwise it gets a
    ''' transparent circle marked Non_Richiesta.
    ''' </summary>
    Private Sub AggiungiVerifiche(ByVal xn As Chilkat.Xml, ByRef Dettaglio As DettaglioComponente)
        ' IIf gives a Boolean, which is then compared with "True". So the circle is green only
        ' when the stored Verifica text is Positiva, and red for any other text, including an
        ' empty one.
        If XMLValueFromPath(xn, "Dati_Componente|Verifiche|Trasmittanza_Termica") = "True" Then
            Dettaglio.VerificaT = IIf(XMLValueFromPath(xn, "Dati_Componente|Output|Verifica_Trasmittanza|Verifica") = "Positiva", True, False)
            Dettaglio.IcoVerificaT = "Circle"
            Dettaglio.ColoreVerificaT = IIf(Dettaglio.VerificaT = "True", "Green", "Red")
        Else
            Dettaglio.VerificaT = "Non_Richiesta"
            Dettaglio.IcoVerificaT = "Circle"
            Dettaglio.ColoreVerificaT = "Transparent"
        End If

        ' Mass and periodic-transmittance results are copied as text. Positiva shows a green
        ' circle, Negativa a red circle and "Non richiesta" (with a space) a yellow star. Any
        ' other text leaves the icon and colour from before.
        If XMLValueFromPath(xn, "Dati_Componente|Verifiche|Massa") = "True" Then
            Dettaglio.VerificaMassa = XMLValueFromPath(xn, "Dati_Componente|Output|Verifica_Massa|Verifica")
            Select Case Dettaglio.VerificaMassa
                Case "Positiva"
                    Dettaglio.ColoreVerificaMassa = "Green"
                    Dettaglio.IcoVerificaMassa = "Circle"
                Case "Negativa"
                    Dettaglio.ColoreVerificaMassa = "Red"
                    Dettaglio.IcoVerificaMassa = "Circle"
                Case "Non richiesta"
                    Dettaglio.ColoreVerificaMassa = "Yellow"
                    Dettaglio.IcoVerificaMassa = "Star"
            End Select
        Else
            Dettaglio.VerificaMassa = "Non_Richiesta"
            Dettaglio.IcoVerificaMassa = "Circle"
            Dettaglio.ColoreVerificaMassa = "Transparent"
        End If

        If XMLValueFromPath(xn, "Dati_Componente|Verifiche|Sfasamento") = "True" Then
            Dettaglio.VerificaTPeriodica = XMLValueFromPath(xn, "Dati_Componente|Output|Verifica_Trasmittanza_Periodica|Verifica")
            Select Case Dettaglio.VerificaTPeriodica
                Case "Positiva"
                    Dettaglio.ColoreVerificaTPeriodica = "Green"
                    Dettaglio.IcoVerificaTPeriodica = "Circle"
                Case "Negativa"
                    Dettaglio.ColoreVerificaTPeriodica = "Red"
                    Dettaglio.IcoVerificaTPeriodica = "Circle"
                Case "Non richiesta"
                    Dettaglio.ColoreVerificaTPeriodica = "Yellow"
                    Dettaglio.IcoVerificaTPeriodica = "Star"
            End Select
        Else
            Dettaglio.VerificaTPeriodica = "Non_Richiesta"
            Dettaglio.IcoVerificaTPeriodica = "Circle"
            Dettaglio.ColoreVerificaTPeriodica = "Transparent"
        End If

        ' The humidity results are read from Dati_Componente|Verifica_Igrometrica rather than from
        ' Output. Surface and interstitial condensation share the single request flag.
        If XMLValueFromPath(xn, "Dati_Componente|Verifiche|Verifica_Igrometrica") = "True" Then
            Dettaglio.VerificaIgroSup = IIf(XMLValueFromPath(xn, "Dati_Componente|Verifica_Igrometrica|Condensa_Superficiale|Esito|Verifica") = "Positiva", True, False)
            Dettaglio.IcoVerificaIgroSup = "Circle"
            Dettaglio.ColoreVerificaIgroSup = IIf(Dettaglio.VerificaIgroSup = "True", "Green", "Red")

            Dettaglio.VerificaIgroInter = IIf(XMLValueFromPath(xn, "Dati_Componente|Verifica_Igrometrica|Condensa_Interstiziale|Esito|Verifica") = "Positiva", True, False)
            Dettaglio.IcoVerificaIgroInter = "Circle"
            Dettaglio.ColoreVerificaIgroInter = IIf(Dettaglio.VerificaIgroInter = "True", "Green", "Red")


        Else
            Dettaglio.VerificaIgroSup = "Non_Richiesta"
            Dettaglio.IcoVerificaIgroSup = "Circle"
            Dettaglio.ColoreVerificaIgroSup = "Transparent"

            Dettaglio.VerificaIgroInter = "Non_Richiesta"
            Dettaglio.IcoVerificaIgroInter = "Circle"
            Dettaglio.ColoreVerificaIgroInter = "Transparent"
        End If

    End Sub

    ''' <summary>
    ''' Stamps identity on a new or copied node and adds its tree item to the thermal bridge group.
    ''' The duplicate and import callers strip all attributes beforehand, so id, guid and type here
    ''' are the only root attributes.
    ''' </summary>
    Private Sub AggiungiPTermico(ByVal xno As Chilkat.Xml, id As String, descr As String)
        xno.AddAttribute("id", id)
        ' Each call adds a new guid from getGUID. This is what keeps selection, deletion and
        ' editor lookups unique for copies.
        xno.AddAttribute("guid", getGUID)
        xno.AddAttribute("Tipo_Di_Componente", "Ponte_Termico")
        ' UpdateChildContent creates the Descrizione child if it is missing, or replaces its text
        ' when a copied node already has one.
        xno.UpdateChildContent("Descrizione", descr)

        Dim Dettaglio As New DettaglioComponente(descr)
        AggiungiDettaglio(xno, Dettaglio, "RayStart", "#FF08090A")
        Dettaglio.icoTrasmVisible = "Hidden"
        Dettaglio.icoMsVisible = "Hidden"
        Dettaglio.icoTpVisible = "Hidden"
        Dettaglio.icoVIgroSupVisible = "Hidden"
        Dettaglio.icoVIgroIntVisible = "Hidden"

        ' Marking the new item selected happens after all its fields are set and before it joins
        ' the collection.
        Dettaglio.IsSelected = True
        TpPT.DettaglioComponente1.Add(Dettaglio)
        TpPT.IsExpanded = True
    End Sub

    ''' <summary>
    ''' Same steps as AggiungiPTermico for floors. Only the thermal-transmittance check starts as
    ''' not requested, and all the humidity and mass icons are hidden.
    ''' </summary>
    Private Sub AggiungiPavimento(ByVal xno As Chilkat.Xml, id As String, descr As String)
        xno.AddAttribute("id", id)
        xno.AddAttribute("guid", getGUID)
        xno.AddAttribute("Tipo_Di_Componente", "Pavimento")
        xno.UpdateChildContent("Descrizione", descr)

        Dim Dettaglio As New DettaglioComponente(descr)
        ' The colour passed here differs from the one caricaComponenti uses for floors, so a newly
        ' added floor shows this shade until the tree is rebuilt.
        AggiungiDettaglio(xno, Dettaglio, "Layers", "#FF00AE0F")
        Dettaglio.VerificaT = "Non_Richiesta"
        Dettaglio.IcoVerificaT = "Circle"
        Dettaglio.ColoreVerificaT = "Transparent"

        Dettaglio.icoMsVisible = "Hidden"
        Dettaglio.icoTpVisible = "Hidden"
        Dettaglio.icoVIgroSupVisible = "Hidden"
        Dettaglio.icoVIgroIntVisible = "Hidden"

        Dettaglio.IsSelected = True
        TpS.DettaglioComponente1.Add(Dettaglio)
        TpS.IsExpanded = True
    End Sub
    ''' <summary>
    ''' Same steps for transparent elements. Transmittance and surface-condensation checks start as
    ''' not requested, and the surface icon is left visible.
    ''' </summary>
    Private Sub AggiungiTrasparente(ByVal xno As Chilkat.Xml, id As String, descr As String)
        xno.AddAttribute("id", id)
        xno.AddAttribute("guid", getGUID)
        xno.AddAttribute("Tipo_Di_Componente", "Trasparente")
        xno.UpdateChildContent("Descrizione", descr)

        Dim Dettaglio As New DettaglioComponente(descr)
        AggiungiDettaglio(xno, Dettaglio, "Collage", "#FF83A7DC")
        Dettaglio.VerificaT = "Non_Richiesta"
        Dettaglio.IcoVerificaT = "Circle"
        Dettaglio.ColoreVerificaT = "Transparent"

        Dettaglio.icoTpVisible = "Hidden"
        Dettaglio.icoMsVisible = "Hidden"
        Dettaglio.icoTpVisible = "Hidden"
        Dettaglio.icoVIgroSupVisible = "Visible"
        Dettaglio.VerificaIgroSup = "Non_Richiesta"
        Dettaglio.IcoVerificaIgroSup = "Circle"
        Dettaglio.ColoreVerificaIgroSup = "Transparent"

        Dettaglio.icoVIgroIntVisible = "Hidden"
        Dettaglio.IsSelected = True
        TpTrasparente.DettaglioComponente1.Add(Dettaglio)
        TpTrasparente.IsExpanded = True
    End Sub
    ''' <summary>
    ''' Same steps for opaque elements. All five checks start as not requested with transparent
    ''' circles, because a new or copied node has not been checked yet in this view.
    ''' </summary>
    Private Sub AggiungiOpaco(ByVal xno As Chilkat.Xml, id As String, descr As String)
        xno.AddAttribute("id", id)
        xno.AddAttribute("guid", getGUID)
        xno.AddAttribute("Tipo_Di_Componente", "Opaco")
        xno.UpdateChildContent("Descrizione", descr)

        Dim Dettaglio As New DettaglioComponente(descr)
        AggiungiDettaglio(xno, Dettaglio, "Wall", "#FFDC4747")
        Dettaglio.icoMsVisible = "Visible"
        Dettaglio.icoTpVisible = "Visible"
        Dettaglio.icoVIgroSupVisible = "Visible"
        Dettaglio.icoVIgroIntVisible = "Visible"
        Dettaglio.VerificaT = "Non_Richiesta"
        Dettaglio.IcoVerificaT = "Circle"
        Dettaglio.ColoreVerificaT = "Transparent"

        Dettaglio.VerificaMassa = "Non_Richiesta"
        Dettaglio.IcoVerificaMassa = "Circle"
        Dettaglio.ColoreVerificaMassa = "Transparent"

        Dettaglio.VerificaTPeriodica = "Non_Richiesta"
        Dettaglio.IcoVerificaTPeriodica = "Circle"
        Dettaglio.ColoreVerificaTPeriodica = "Transparent"

        Dettaglio.VerificaIgroSup = "Non_Richiesta"
        Dettaglio.IcoVerificaIgroSup = "Circle"
        Dettaglio.ColoreVerificaIgroSup = "Transparent"
        Dettaglio.VerificaIgroInter = "Non_Richiesta"
        Dettaglio.IcoVerificaIgroInter = "Circle"
        Dettaglio.ColoreVerificaIgroInter = "Transparent"

        ' Items added here skip AggiungiVerifiche, so their check icons come only from the values
        ' set above until the editor raises an update.
        Dettaglio.IsSelected = True
        TpOpaco.DettaglioComponente1.Add(Dettaglio)
        TpOpaco.IsExpanded = True
    End Sub
    ''' <summary>
    ''' Handles AggiornaElementoOpaco from ucOpachi. It rewrites the selected item from the node the
    ''' editor sent, using the same paths and rules as AggiungiDettaglio and AggiungiVerifiche, and
    ''' the two must be kept in step.
    ''' </summary>
    Private Sub AggiornaElementoOpaco(xnC As Chilkat.Xml)
        'vado a leggere xnC e ripresento i dati per tvwcomponenti (UI)
        If DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo = "Opaco" Then
            ' The item is found by its position in the opaque group. The type guard above makes
            ' sure the selection belongs to this group.
            Dim posOp As Integer = TpOpaco.DettaglioComponente1.IndexOf(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
            TpOpaco.DettaglioComponente1(posOp).id = xnC.GetAttrValue("id")
            TpOpaco.DettaglioComponente1(posOp).Descrizione = XMLValueFromPath(xnC, "Descrizione")
            TpOpaco.DettaglioComponente1(posOp).Codice = xnC.GetAttrValue("id") & " -" & XMLValueFromPath(xnC, "Descrizione")
            TpOpaco.DettaglioComponente1(posOp).Trasmittanza = LoadNum(XMLValueFromPath(xnC, "Dati_Componente|Output|Trasmittanza_Termica"))
            ' Same transmittance rule as the loader: a Boolean from IIf compared with "True" gives
            ' green only for Positiva.
            If XMLValueFromPath(xnC, "Dati_Componente|Verifiche|Trasmittanza_Termica") = "True" Then
                TpOpaco.DettaglioComponente1(posOp).VerificaT = IIf(XMLValueFromPath(xnC, "Dati_Componente|Output|Verifica_Trasmittanza|Verifica") = "Positiva", True, False)
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaT = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaT = IIf(TpOpaco.DettaglioComponente1(posOp).VerificaT = "True", "Green", "Red")
            Else
                TpOpaco.DettaglioComponente1(posOp).VerificaT = "Non_Richiesta"
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaT = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaT = "Transparent"
            End If
            If XMLValueFromPath(xnC, "Dati_Componente|Verifiche|Massa") = "True" Then
                TpOpaco.DettaglioComponente1(posOp).VerificaMassa = XMLValueFromPath(xnC, "Dati_Componente|Output|Verifica_Massa|Verifica")
                Select Case TpOpaco.DettaglioComponente1(posOp).VerificaMassa
                    Case "Positiva"
                        TpOpaco.DettaglioComponente1(posOp).ColoreVerificaMassa = "Green"
                        TpOpaco.DettaglioComponente1(posOp).IcoVerificaMassa = "Circle"
                    Case "Negativa"
                        TpOpaco.DettaglioComponente1(posOp).ColoreVerificaMassa = "Red"
                        TpOpaco.DettaglioComponente1(posOp).IcoVerificaMassa = "Circle"
                    Case "Non richiesta"
                        TpOpaco.DettaglioComponente1(posOp).ColoreVerificaMassa = "Yellow"
                        TpOpaco.DettaglioComponente1(posOp).IcoVerificaMassa = "Star"
                End Select
            Else
                TpOpaco.DettaglioComponente1(posOp).VerificaMassa = "Non_Richiesta"
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaMassa = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaMassa = "Transparent"
            End If

            If XMLValueFromPath(xnC, "Dati_Componente|Verifiche|Sfasamento") = "True" Then
                TpOpaco.DettaglioComponente1(posOp).VerificaTPeriodica = XMLValueFromPath(xnC, "Dati_Componente|Output|Verifica_Trasmittanza_Periodica|Verifica")
                Select Case TpOpaco.DettaglioComponente1(posOp).VerificaTPeriodica
                    Case "Positiva"
                        TpOpaco.DettaglioComponente1(posOp).ColoreVerificaTPeriodica = "Green"
                        TpOpaco.DettaglioComponente1(posOp).IcoVerificaTPeriodica = "Circle"
                    Case "Negativa"
                        TpOpaco.DettaglioComponente1(posOp).ColoreVerificaTPeriodica = "Red"
                        TpOpaco.DettaglioComponente1(posOp).IcoVerificaTPeriodica = "Circle"
                    Case "Non richiesta"
                        TpOpaco.DettaglioComponente1(posOp).ColoreVerificaTPeriodica = "Yellow"
                        TpOpaco.DettaglioComponente1(posOp).IcoVerificaTPeriodica = "Star"
                End Select
            Else
                TpOpaco.DettaglioComponente1(posOp).VerificaTPeriodica = "Non_Richiesta"
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaTPeriodica = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaTPeriodica = "Transparent"
            End If
            If XMLValueFromPath(xnC, "Dati_Componente|Verifiche|Verifica_Igrometrica") = "True" Then
                TpOpaco.DettaglioComponente1(posOp).VerificaIgroSup = IIf(XMLValueFromPath(xnC, "Dati_Componente|Verifica_Igrometrica|Condensa_Superficiale|Esito|Verifica") = "Positiva", True, False)
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaIgroSup = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaIgroSup = IIf(TpOpaco.DettaglioComponente1(posOp).VerificaIgroSup = "True", "Green", "Red")
                TpOpaco.DettaglioComponente1(posOp).VerificaIgroInter = IIf(XMLValueFromPath(xnC, "Dati_Componente|Verifica_Igrometrica|Condensa_Interstiziale|Esito|Verifica") = "Positiva", True, False)
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaIgroInter = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaIgroInter = IIf(TpOpaco.DettaglioComponente1(posOp).VerificaIgroInter = "True", "Green", "Red")
            Else
                TpOpaco.DettaglioComponente1(posOp).VerificaIgroSup = "Non_Richiesta"
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaIgroSup = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaIgroSup = "Transparent"
                TpOpaco.DettaglioComponente1(posOp).VerificaIgroInter = "Non_Richiesta"
                TpOpaco.DettaglioComponente1(posOp).IcoVerificaIgroInter = "Circle"
                TpOpaco.DettaglioComponente1(posOp).ColoreVerificaIgroInter = "Transparent"
            End If
            ' UpdateLayout forces the tree to measure and arrange again so the changed labels and
            ' icons are drawn.
            tvwComponenti.UpdateLayout()
        End If
    End Sub
    ''' <summary>
    ''' Handles the thermal bridge editor's update. It refreshes only the id, description, label and
    ''' the linear transmittance, read from the same direct path used at load; thermal bridges have
    ''' no check icons to refresh.
    ''' </summary>
    Private Sub AggiornaElementoPT(xnC As Chilkat.Xml)
        If DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo = "Ponte_Termico" Then
            Dim posOp As Integer = TpPT.DettaglioComponente1.IndexOf(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
            TpPT.DettaglioComponente1(posOp).id = xnC.GetAttrValue("id")
            TpPT.DettaglioComponente1(posOp).Descrizione = XMLValueFromPath(xnC, "Descrizione")
            TpPT.DettaglioComponente1(posOp).Codice = xnC.GetAttrValue("id") & " -" & XMLValueFromPath(xnC, "Descrizione")
            TpPT.DettaglioComponente1(posOp).Trasmittanza = LoadNum(XMLValueFromPath(xnC, "Dati_Componente|Trasmittanza_Termica"))
            tvwComponenti.UpdateLayout()
        End If
    End Sub

    ''' <summary>
    ''' Handles the floor editor's update. It refreshes the label, the transmittance from Output and
    ''' the thermal-transmittance check, using the same rules as the opaque handler.
    ''' </summary>
    Private Sub AggiornaPavimento(xnC As Chilkat.Xml)
        If DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo = "Pavimento" Then
            Dim posOp As Integer = TpS.DettaglioComponente1.IndexOf(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
            TpS.DettaglioComponente1(posOp).id = xnC.GetAttrValue("id")
            TpS.DettaglioComponente1(posOp).Descrizione = XMLValueFromPath(xnC, "Descrizione")
            TpS.DettaglioComponente1(posOp).Codice = xnC.GetAttrValue("id") & " -" & XMLValueFromPath(xnC, "Descrizione")
            TpS.DettaglioComponente1(posOp).Trasmittanza = LoadNum(XMLValueFromPath(xnC, "Dati_Componente|Output|Trasmittanza_Termica"))
            If XMLValueFromPath(xnC, "Dati_Componente|Verifiche|Trasmittanza_Termica") = "True" Then
                TpS.DettaglioComponente1(posOp).VerificaT = IIf(XMLValueFromPath(xnC, "Dati_Componente|Output|Verifica_Trasmittanza|Verifica") = "Positiva", True, False)
                TpS.DettaglioComponente1(posOp).IcoVerificaT = "Circle"
                TpS.DettaglioComponente1(posOp).ColoreVerificaT = IIf(TpS.DettaglioComponente1(posOp).VerificaT = "True", "Green", "Red")
            Else
                TpS.DettaglioComponente1(posOp).VerificaT = "Non_Richiesta"
                TpS.DettaglioComponente1(posOp).IcoVerificaT = "Circle"
                TpS.DettaglioComponente1(posOp).ColoreVerificaT = "Transparent"
            End If
            tvwComponenti.UpdateLayout()
        End If
    End Sub
    ''' <summary>
    ''' Handles the transparent editor's update. It refreshes the label, the total transmittance,
    ''' the thermal-transmittance check and surface condensation; the interstitial values set at
    ''' load are not touched.
    ''' </summary>
    Private Sub AggiornaElementoTrasparente(xnC As Chilkat.Xml)
        If DirectCast(tvwComponenti.SelectedItem, DettaglioComponente).Tipo = "Trasparente" Then
            Dim posOp As Integer = TpTrasparente.DettaglioComponente1.IndexOf(DirectCast(tvwComponenti.SelectedItem, DettaglioComponente))
            TpTrasparente.DettaglioComponente1(posOp).id = xnC.GetAttrValue("id")
            TpTrasparente.DettaglioComponente1(posOp).Descrizione = XMLValueFromPath(xnC, "Descrizione")
            TpTrasparente.DettaglioComponente1(posOp).Codice = xnC.GetAttrValue("id") & " -" & XMLValueFromPath(xnC, "Descrizione")
            TpTrasparente.DettaglioComponente1(posOp).Trasmittanza = LoadNum(XMLValueFromPath(xnC, "Dati_Componente|Output|Trasmittanza_Totale"))
            If XMLValueFromPath(xnC, "Dati_Componente|Verifiche|Trasmittanza_Termica") = "True" Then
                TpTrasparente.DettaglioComponente1(posOp).VerificaT = IIf(XMLValueFromPath(xnC, "Dati_Componente|Output|Verifica_Trasmittanza|Verifica") = "Positiva", True, False)
                TpTrasparente.DettaglioComponente1(posOp).IcoVerificaT = "Circle"
                TpTrasparente.DettaglioComponente1(posOp).ColoreVerificaT = IIf(TpTrasparente.DettaglioComponente1(posOp).VerificaT = "True", "Green", "Red")
            Else
                TpTrasparente.DettaglioComponente1(posOp).VerificaT = "Non_Richiesta"
                TpTrasparente.DettaglioComponente1(posOp).IcoVerificaT = "Circle"
                TpTrasparente.DettaglioComponente1(posOp).ColoreVerificaT = "Transparent"
            End If
            ' Only the surface-condensation result is read here, even though the request flag also
            ' covers interstitial condensation.
            If XMLValueFromPath(xnC, "Dati_Componente|Verifiche|Verifica_Igrometrica") = "True" Then
                TpTrasparente.DettaglioComponente1(posOp).VerificaIgroSup = IIf(XMLValueFromPath(xnC, "Dati_Componente|Verifica_Igrometrica|Condensa_Superficiale|Esito|Verifica") = "Positiva", True, False)
                TpTrasparente.DettaglioComponente1(posOp).IcoVerificaIgroSup = "Circle"
                TpTrasparente.DettaglioComponente1(posOp).ColoreVerificaIgroSup = IIf(TpTrasparente.DettaglioComponente1(posOp).VerificaIgroSup = "True", "Green", "Red")
            Else
                TpTrasparente.DettaglioComponente1(posOp).VerificaIgroSup = "Non_Richiesta"
                TpTrasparente.DettaglioComponente1(posOp).IcoVerificaIgroSup = "Circle"
                TpTrasparente.DettaglioComponente1(posOp).ColoreVerificaIgroSup = "Transparent"
            End If
            tvwComponenti.UpdateLayout()
        End If
    End Sub
    ''' <summary>
    ''' Returns True when the chosen archive already holds a Struttura with the same id and the same
    ''' Tipo_Di_Componente. tipoArchivi 2 selects the user archive, and any other value selects the
    ''' abaco file under tablesPath.
    ''' </summary>
    Private Function cercaCodiceDuplicato(codice As String, tipoArchivi As Integer, tipoCmp As String) As Boolean
        Dim blnRet As Boolean = False
        Dim tmpXml As New Chilkat.Xml()
        Dim tmpXmlStru As Chilkat.Xml
        Dim strxml As String = ""
        ' Both files are loaded from disk on each call, so btnEsporta_Click reads two files per
        ' export attempt.
        If tipoArchivi = 2 Then strxml = datiUtentiPath & "StruttureUtenteNet.xml" Else strxml = tablesPath & "Abaco11552.xml"
        tmpXml.LoadXmlFile(strxml)
        If tmpXml IsNot Nothing Then
            ' An archive may be saved zipped, as the export does with ZipTree. A root reporting
            ' Cdata is unzipped before searching.
            If tmpXml.Cdata Then tmpXml.UnzipTree()
            ' Only the first Struttura with that id is checked. For id "M01" and type "Opaco", a
            ' first match typed "Trasparente" gives False even if a later "M01" is opaque.
            tmpXmlStru = tmpXml.SearchForAttribute(tmpXml, "Struttura", "id", codice)
            If tmpXmlStru IsNot Nothing Then
                ' Tipo values are compared as stored in the attribute, without the
                ' space-to-underscore step used for tree items.
                If tmpXmlStru.GetAttrValue("Tipo_Di_Componente") = tipoCmp Then
                    blnRet = True
                End If
            End If
        End If
        tmpXmlStru = Nothing
        tmpXml = Nothing
        Return blnRet
    End Function
End Class
