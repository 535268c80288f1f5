' Edits the transport items stored under a Trasporto child of the Chilkat XML element xmlElemento
' and shows them in a tree with four fixed groups: Ascensori, Montascale, MontaCarichi and
' ScaleMobili. Each group has its own container element, and the items inside are Ascensore,
' Piattaforma, Piattaforma and Scala elements. LeggiTrasporti rebuilds the tree from the XML. The
' add, duplicate and delete handlers change the XML and the matching group collection together, so
' the two stay in step through the guid attribute that each item element carries and each tree
' item copies. Selecting an item loads a type-specific editor into panDati through the late-bound
' uc1 and records tipoSel and selectedGuid; Salva, Applica and Azzera forward to that editor.
' Option Compare Text makes the = and Select Case string comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls

Public Class ucTrasporto
    Inherits UserControl

    ''' <summary>
    ''' Host element whose Trasporto child holds all data. It starts as an empty Chilkat.Xml, so it
    ''' is Nothing only if a caller assigns Nothing. The add handlers create Trasporto on demand
    ''' only when this element's tag is Impianto.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Declared as Object so it can hold any of the four editor types and reach their xmlElem,
    ''' Salva, Applica and Azzera members by late binding. It is set back to Nothing whenever the
    ''' panel is emptied.
    ''' </summary>
    Public uc1 As Object
    ''' <summary>
    ''' Bound as the tree's ItemsSource. LeggiTrasporti replaces it with a new collection each time,
    ''' holding the same four group objects.
    ''' </summary>
    Private listTrasporti As New ObservableCollection(Of TipoTrasporto)
    ''' <summary>
    ''' The four group objects live as long as the control. LeggiTrasporti resets their properties
    ''' and gives each a fresh DettaglioTrasporto instead of creating new groups, and the add and
    ''' delete code relies on these same instances being the ones in the tree.
    ''' </summary>
    Private TpAscensori As New TipoTrasporto("Ascensori")
    Private TpMScale As New TipoTrasporto("Montascale")
    Private TpMCarichi As New TipoTrasporto("MontaCarichi")
    Private TpScale As New TipoTrasporto("ScaleMobili")
    ''' <summary>
    ''' The Trasporto element. Containers beneath it are looked up again on every use rather than
    ''' cached, so they can be created on demand by the add and Aggiungi methods.
    ''' </summary>
    Private xmlTrasporti As Chilkat.Xml
    ''' <summary>
    ''' Guid of the item currently shown in the editor. Together with tipoSel it tells
    ''' SalvaXMLTrasporto which tree item to refresh; it is cleared to "" on delete and on reset.
    ''' </summary>
    Private selectedGuid As String
    ''' <summary>
    ''' Group name of the item shown in the editor, or "" when no item is shown.
    ''' </summary>
    Private tipoSel As String

    ''' <summary>
    ''' WPF can raise Loaded again when the control re-enters the visual tree; each time the
    ''' Trasporto node is resolved again, the tree is rebuilt and the panel is emptied.
    ''' </summary>
    Private Sub ucTrasporto_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' When xmlElemento is Nothing, xmlTrasporti keeps its previous value and LeggiTrasporti
        ' may build four empty groups.
        If xmlElemento IsNot Nothing Then
            If xmlElemento.HasChildWithTag("Trasporto") Then
                xmlTrasporti = xmlElemento.GetChildWithTag("Trasporto")
            Else
                xmlTrasporti = xmlElemento.NewChild("Trasporto", "")
            End If

        End If
        tipoSel = ""
        LeggiTrasporti()
        panDati.Children.Clear()
    End Sub
    Private Sub tvwTrasporti_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwTrasporti.SelectedItemChanged
        ' The buttons and tipoSel are reset first, so that selecting a group node or clearing the
        ' selection leaves Elimina and Duplica disabled; only a cTrasporto leaf turns them back
        ' on.
        btnElimina.IsEnabled = False
        btnDuplica.IsEnabled = False
        tipoSel = ""
        If e.NewValue IsNot Nothing Then
            ' Leaf detection compares the selected object's ToString with its full type name,
            ' which is what Object.ToString returns when not overridden. TipoTrasporto group nodes
            ' fail this test and fall through to the Else branch that empties the panel.
            If e.NewValue.ToString = "IXDEZA.cTrasporto" Then
                panDati.Visibility = Visibility.Visible
                btnElimina.IsEnabled = True
                btnDuplica.IsEnabled = True
                ' The case follows the Tipo set when the item was built. For example, an item made
                ' by AggiungiMontascale has Tipo "Montascale" and gets a ucTraspMontascale editor
                ' bound to its Piattaforma element.
                Select Case DirectCast(tvwTrasporti.SelectedItem, cTrasporto).Tipo
                    Case "Ascensori"
                        Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Ascensori")
                        Dim xno As cTrasporto = TryCast(tvwTrasporti.SelectedItem, cTrasporto)
                        tipoSel = "Ascensori"
                        ' The old editor is released and the panel emptied before the new editor
                        ' is created, so panDati never holds two editors.
                        Me.uc1 = Nothing
                        panDati.Children.Clear()

                        If xno IsNot Nothing Then
                            selectedGuid = xno.Guid
                            If selectedGuid <> "" Then
                                ' SearchForAttribute, given the container as its own start
                                ' pointer, scans beneath the container for the Ascensore element
                                ' whose guid attribute matches. The editor then works directly on
                                ' that element, so its edits land in the shared XML tree.
                                Dim xnoAsc As Chilkat.Xml = xmlAsc.SearchForAttribute(xmlAsc, "Ascensore", "guid", selectedGuid)
                                uc1 = New ucTraspAscensore
                                uc1.xmlElem = xnoAsc
                                panDati.Children.Add(uc1)
                                ' This only drops the local reference; the editor keeps its own
                                ' through xmlElem.
                                xnoAsc = Nothing
                            End If
                        End If
                    ' Montascale and MontaCarichi items are both Piattaforma elements. The guid
                    ' search is limited to each group's own container, so the two groups never
                    ' pick up each other's items.
                    Case "Montascale"
                        Dim xmlMont As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Montascale")
                        Dim xno As cTrasporto = TryCast(tvwTrasporti.SelectedItem, cTrasporto)
                        tipoSel = "Montascale"
                        Me.uc1 = Nothing
                        panDati.Children.Clear()

                        If xno IsNot Nothing Then
                            selectedGuid = xno.Guid
                            If selectedGuid <> "" Then
                                Dim xnoPia As Chilkat.Xml = xmlMont.SearchForAttribute(xmlMont, "Piattaforma", "guid", selectedGuid)
                                uc1 = New ucTraspMontascale
                                uc1.xmlElem = xnoPia
                                panDati.Children.Add(uc1)
                                xnoPia = Nothing
                            End If
                        End If
                    Case "MontaCarichi"
                        Dim xmlMontC As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "MontaCarichi")
                        Dim xno As cTrasporto = TryCast(tvwTrasporti.SelectedItem, cTrasporto)
                        tipoSel = "MontaCarichi"
                        Me.uc1 = Nothing
                        panDati.Children.Clear()

                        If xno IsNot Nothing Then
                            selectedGuid = xno.Guid
                            If selectedGuid <> "" Then
                                Dim xnoPia As Chilkat.Xml = xmlMontC.SearchForAttribute(xmlMontC, "Piattaforma", "guid", selectedGuid)
                                uc1 = New ucTraspMontacarichi
                                uc1.xmlElem = xnoPia
                                panDati.Children.Add(uc1)
                                xnoPia = Nothing
                            End If
                        End If
                    ' Same steps as the cases above, for Scala elements under ScaleMobili with a
                    ' ucTraspScaleMobili editor.
                    Case "ScaleMobili"
                        Dim xmlScale As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "ScaleMobili")
                        Dim xno As cTrasporto = TryCast(tvwTrasporti.SelectedItem, cTrasporto)
                        tipoSel = "ScaleMobili"
                        Me.uc1 = Nothing
                        panDati.Children.Clear()

                        If xno IsNot Nothing Then
                            selectedGuid = xno.Guid
                            If selectedGuid <> "" Then
                                Dim xnoSca As Chilkat.Xml = xmlScale.SearchForAttribute(xmlScale, "Scala", "guid", selectedGuid)
                                uc1 = New ucTraspScaleMobili
                                uc1.xmlElem = xnoSca
                                panDati.Children.Add(uc1)
                                xnoSca = Nothing
                            End If
                        End If
                End Select

            Else
                ' A group node is selected, so no editor is shown.
                Me.uc1 = Nothing
                panDati.Children.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Makes sure the Ascensori container exists, then appends an empty Ascensore element and hands
    ''' it to AggiungiAscensore with a default description.
    ''' </summary>
    Private Sub btnAddAscensori_Click(sender As Object, e As RoutedEventArgs) Handles btnAddAscensori.Click
        Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Ascensori")
        ' Trasporto is resolved again only when the container is missing. If xmlElemento's tag is
        ' not Impianto, the existing xmlTrasporti is used unchanged.
        If xmlAsc Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Trasporto") Then
                        xmlTrasporti = xmlElemento.NewChild("Trasporto", "")
                    Else
                        xmlTrasporti = xmlElemento.GetChildWithTag("Trasporto")
                    End If
                End If
            End If
            xmlAsc = xmlTrasporti.NewChild("Ascensori", "")
        End If
        Dim xno As Chilkat.Xml
        ' The new element has no children yet, so AggiungiAscensore takes its empty-element
        ' branch: it adds a Descrizione child and leaves the other display fields blank.
        xno = xmlAsc.NewChild("Ascensore", "")
        AggiungiAscensore(xno, "Nuovo ascensore")
    End Sub
    ''' <summary>
    ''' Same pattern as btnAddAscensori_Click, creating a Piattaforma under the Montascale
    ''' container.
    ''' </summary>
    Private Sub btnAddMontascale_Click(sender As Object, e As RoutedEventArgs) Handles btnAddMontascale.Click
        Dim xmlMonta As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Montascale")
        If xmlMonta Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Trasporto") Then
                        xmlTrasporti = xmlElemento.NewChild("Trasporto", "")
                    Else
                        xmlTrasporti = xmlElemento.GetChildWithTag("Trasporto")
                    End If
                End If
            End If
            xmlMonta = xmlTrasporti.NewChild("Montascale", "")

        End If
        Dim xno As Chilkat.Xml
        xno = xmlMonta.NewChild("Piattaforma", "")
        AggiungiMontascale(xno, "Nuovo montascale")
    End Sub
    ''' <summary>
    ''' Same pattern as btnAddAscensori_Click, creating a Piattaforma under the MontaCarichi
    ''' container.
    ''' </summary>
    Private Sub btnAddMontacarichi_Click(sender As Object, e As RoutedEventArgs) Handles btnAddMontacarichi.Click
        Dim xmlMontaCa As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "MontaCarichi")
        If xmlMontaCa Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Trasporto") Then
                        xmlTrasporti = xmlElemento.NewChild("Trasporto", "")
                    Else
                        xmlTrasporti = xmlElemento.GetChildWithTag("Trasporto")
                    End If
                End If
            End If
            xmlMontaCa = xmlTrasporti.NewChild("MontaCarichi", "")
        End If
        Dim xno As Chilkat.Xml
        xno = xmlMontaCa.NewChild("Piattaforma", "")
        AggiungiMontacarico(xno, "Nuovo montacarichi")
    End Sub
    ''' <summary>
    ''' Same pattern as btnAddAscensori_Click, creating a Scala under the ScaleMobili container.
    ''' </summary>
    Private Sub btnAddScale_Click(sender As Object, e As RoutedEventArgs) Handles btnAddScale.Click
        Dim xmlScalaM As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "ScaleMobili")
        If xmlScalaM Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Trasporto") Then
                        xmlTrasporti = xmlElemento.NewChild("Trasporto", "")
                    Else
                        xmlTrasporti = xmlElemento.GetChildWithTag("Trasporto")
                    End If
                End If
            End If
            xmlScalaM = xmlTrasporti.NewChild("ScaleMobili", "")
        End If
        Dim xno As Chilkat.Xml
        xno = xmlScalaM.NewChild("Scala", "")
        AggiungiScala(xno, "Nuova scala mobile")
    End Sub

    ''' <summary>
    ''' Copies the selected item's element into a detached document, strips its attributes and lets
    ''' the matching Aggiungi method attach the copy as a new item with its own guid.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        ' xno is a standalone Chilkat.Xml. Loading it from GetXml produces a separate copy, so
        ' later changes to the duplicate leave the source element untouched.
        Dim xno As New Chilkat.Xml
        Dim sel As cTrasporto = tvwTrasporti.SelectedItem
        Dim guid As String
        If sel IsNot Nothing Then
            guid = sel.Guid
            Select Case sel.Tipo
                Case "Ascensori"
                    Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Ascensori")
                    If xmlElem IsNot Nothing Then
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Ascensore", "guid", guid)
                        If xmlElem IsNot Nothing Then
                            xno.LoadXml(xmlElem.GetXml)
                            ' Removing every attribute drops the source guid so that Aggiungi can
                            ' assign a fresh one. With two elements sharing a guid, the guid
                            ' searches would return whichever comes first. Any other attribute on
                            ' the copied root element is dropped as well.
                            xno.RemoveAllAttributes()
                            ' The copy already has children, so AggiungiAscensore takes its
                            ' populated branch. Duplicating an item described as "Cabina A"
                            ' rewrites the copy's Descrizione to "Copia di Cabina A" and reads
                            ' Categoria, Portata and Impianto from the copied children.
                            AggiungiAscensore(xno, "Copia di " + sel.Descrizione)
                        End If
                        xmlElem = Nothing
                    End If
                ' Same as the Ascensori case, for Piattaforma under Montascale.
                Case "Montascale"
                    Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Montascale")
                    If xmlElem IsNot Nothing Then
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Piattaforma", "guid", guid)
                        If xmlElem IsNot Nothing Then
                            xno.LoadXml(xmlElem.GetXml)
                            xno.RemoveAllAttributes()
                            AggiungiMontascale(xno, "Copia di " + sel.Descrizione)
                        End If
                        xmlElem = Nothing
                    End If
                ' Same as the Ascensori case, for Piattaforma under MontaCarichi.
                Case "MontaCarichi"
                    Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "MontaCarichi")
                    If xmlElem IsNot Nothing Then
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Piattaforma", "guid", guid)
                        If xmlElem IsNot Nothing Then
                            xno.LoadXml(xmlElem.GetXml)
                            xno.RemoveAllAttributes()
                            AggiungiMontacarico(xno, "Copia di " + sel.Descrizione)
                        End If
                        xmlElem = Nothing
                    End If
                ' Same as the Ascensori case, for Scala under ScaleMobili.
                Case "ScaleMobili"
                    Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "ScaleMobili")
                    If xmlElem IsNot Nothing Then
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Scala", "guid", guid)
                        If xmlElem IsNot Nothing Then
                            xno.LoadXml(xmlElem.GetXml)
                            xno.RemoveAllAttributes()
                            AggiungiScala(xno, "Copia di " + sel.Descrizione)
                        End If
                        xmlElem = Nothing
                    End If
            End Select
        End If

    End Sub

    ''' <summary>
    ''' After the user confirms, removes the selected item from its group collection (which updates
    ''' the tree), unloads the editor, deletes the XML element found by guid, clears the selection
    ''' state and sets gChanged. Cancelling leaves everything as it was.
    ''' </summary>
    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        Dim descr As String
        Dim sel As cTrasporto = tvwTrasporti.SelectedItem
        If sel IsNot Nothing Then
            Select Case sel.Tipo
                Case "Ascensori"
                    descr = sel.Descrizione
                    If MsgBox("E' stato richiesto di eliminare l'ascensore " + descr + ". Proseguire?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                        ' The guid is read before the item leaves the collection and is used
                        ' afterwards to find its XML element.
                        Dim guid As String = sel.Guid
                        TpAscensori.DettaglioTrasporto.Remove(sel)
                        uc1 = Nothing
                        panDati.Children.Clear()
                        btnElimina.IsEnabled = False
                        btnDuplica.IsEnabled = False
                        'e xml
                        Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Ascensori")
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Ascensore", "guid", guid)
                        ' RemoveFromTree detaches the element from the document, so a later
                        ' LeggiTrasporti will not rebuild this item.
                        If xmlElem IsNot Nothing Then xmlElem.RemoveFromTree()
                        tipoSel = ""
                        selectedGuid = ""
                        ' gChanged is set only after both the collection and the XML have been
                        ' updated.
                        gChanged = True
                    End If
                ' Same steps as the Ascensori case, on TpMScale and Piattaforma under Montascale.
                Case "Montascale"
                    descr = sel.Descrizione
                    If MsgBox("E' stato richiesto di eliminare il montascale " + descr + ". Proseguire?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                        Dim guid As String = sel.Guid
                        TpMScale.DettaglioTrasporto.Remove(sel)
                        uc1 = Nothing
                        panDati.Children.Clear()
                        btnElimina.IsEnabled = False
                        btnDuplica.IsEnabled = False
                        'e xml
                        Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Montascale")
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Piattaforma", "guid", guid)
                        If xmlElem IsNot Nothing Then xmlElem.RemoveFromTree()
                        tipoSel = ""
                        selectedGuid = ""
                        gChanged = True
                    End If
                ' Same steps as the Ascensori case, on TpMCarichi and Piattaforma under
                ' MontaCarichi.
                Case "MontaCarichi"
                    descr = sel.Descrizione
                    If MsgBox("E' stato richiesto di eliminare il montacarico " + descr + ". Proseguire?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                        Dim guid As String = sel.Guid
                        TpMCarichi.DettaglioTrasporto.Remove(sel)
                        uc1 = Nothing
                        panDati.Children.Clear()
                        btnElimina.IsEnabled = False
                        btnDuplica.IsEnabled = False
                        'e xml
                        Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "MontaCarichi")
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Piattaforma", "guid", guid)
                        If xmlElem IsNot Nothing Then xmlElem.RemoveFromTree()
                        tipoSel = ""
                        selectedGuid = ""
                        gChanged = True
                    End If
                ' Same steps as the Ascensori case, on TpScale and Scala under ScaleMobili.
                Case "ScaleMobili"
                    descr = sel.Descrizione
                    If MsgBox("E' stato richiesto di eliminare la scala mobile " + descr + ". Proseguire?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question) = MsgBoxResult.Ok Then
                        Dim guid As String = sel.Guid
                        TpScale.DettaglioTrasporto.Remove(sel)
                        uc1 = Nothing
                        panDati.Children.Clear()
                        btnElimina.IsEnabled = False
                        btnDuplica.IsEnabled = False
                        'e xml
                        Dim xmlElem As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "ScaleMobili")
                        xmlElem = xmlElem.SearchForAttribute(xmlElem, "Scala", "guid", guid)
                        If xmlElem IsNot Nothing Then xmlElem.RemoveFromTree()
                        tipoSel = ""
                        selectedGuid = ""
                        gChanged = True
                    End If
            End Select

        End If
    End Sub

    ''' <summary>
    ''' After confirmation, deletes every container and item under Trasporto, then rebuilds the tree
    ''' so that all four groups show empty.
    ''' </summary>
    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click
        Dim msg As String = "Sei sicuro di voler eliminare tutti i Trasporti?"
        If MessageBox.Show(msg, "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then

            ' RemoveAllChildren keeps the Trasporto element itself. Fetching it again leaves
            ' xmlTrasporti pointing at the emptied node, and later adds recreate the containers
            ' under it.
            xmlElemento.GetChildWithTag("Trasporto").RemoveAllChildren()
            xmlTrasporti = xmlElemento.GetChildWithTag("Trasporto")
            LeggiTrasporti()
            tipoSel = ""
            selectedGuid = ""
            ' The panel is collapsed rather than cleared; SelectedItemChanged makes it visible
            ' again when a leaf is selected.
            panDati.Visibility = Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Links a prepared element with a new tree item: both get the same new guid, Descrizione is
    ''' set, the display fields are filled, xno is attached under the Ascensori container and the
    ''' item is added to TpAscensori. Callers pass either a fresh empty element (add) or a detached
    ''' copy (duplicate).
    ''' </summary>
    Private Sub AggiungiAscensore(xno As Chilkat.Xml, descr As String)
        Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Ascensori")
        Dim trasp As New cTrasporto
        ' The container is created here if it is missing, so callers only need a valid
        ' xmlTrasporti.
        If xmlAsc Is Nothing Then
            xmlAsc = xmlTrasporti.NewChild("Ascensori", "")
        End If
        trasp.Tipo = "Ascensori"
        trasp.ImageV = "Elevator"
        trasp.ColoreV = "#FFB0B0B0"
        ' A new guid is issued on every call, so even a duplicated element gets its own identity.
        trasp.Guid = getGUID()
        trasp.Descrizione = descr

        ' The child count tells a populated copy from an empty new element. In a copy, the
        ' existing children keep their values and only Descrizione is overwritten.
        If xno.NumChildren > 0 Then
            xno.UpdateChildContent("Descrizione", descr)
            trasp.Categoria = XMLValueFromPath(xno, "Categoria|Descrizione")
            trasp.Portata = LoadNum(xno.GetChildContent("Portata")).ToString
            ' Passeggeri is always blank for items built in this file.
            trasp.Passeggeri = ""
            trasp.Impianto = XMLValueFromPath(xno, "Tipo_Impianto|Descrizione")
        Else
            xno.NewChild("Descrizione", descr)
            trasp.Categoria = ""
            trasp.Portata = ""
            trasp.Passeggeri = ""
            trasp.Impianto = ""
        End If
        trasp.IsSelected = True
        xno.AddAttribute("guid", trasp.Guid)
        ' AddChildTree is what puts a detached duplicate into the document. For an add, xno was
        ' already created under this container by NewChild.
        xmlAsc.AddChildTree(xno)
        ' Adding to the group's ObservableCollection makes the item appear in the tree; expanding
        ' the group makes it visible.
        TpAscensori.DettaglioTrasporto.Add(trasp)
        TpAscensori.IsExpanded = True
        xmlAsc = Nothing
    End Sub
    ''' <summary>
    ''' Same steps as AggiungiAscensore, for a Piattaforma under Montascale. The icon and colour
    ''' match the values LeggiTrasporti uses, so added items look the same as reloaded ones.
    ''' </summary>
    Private Sub AggiungiMontascale(xno As Chilkat.Xml, descr As String)
        Dim xmlMonta As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Montascale")
        Dim trasp As New cTrasporto
        If xmlMonta Is Nothing Then
            xmlMonta = xmlTrasporti.NewChild("Montascale", "")
        End If
        trasp.Tipo = "Montascale"
        trasp.ImageV = "ChairRolling"
        trasp.ColoreV = "#FFFFBF00"
        trasp.Guid = getGUID()
        trasp.Descrizione = descr

        If xno.NumChildren > 0 Then
            xno.UpdateChildContent("Descrizione", descr)
            trasp.Categoria = XMLValueFromPath(xno, "Categoria|Descrizione")
            trasp.Portata = LoadNum(xno.GetChildContent("Portata")).ToString
            trasp.Passeggeri = ""
            trasp.Impianto = XMLValueFromPath(xno, "Tipo_Impianto|Descrizione")
        Else
            xno.NewChild("Descrizione", descr)
            trasp.Categoria = ""
            trasp.Portata = ""
            trasp.Passeggeri = ""
            trasp.Impianto = ""
        End If
        trasp.IsSelected = True

        xno.AddAttribute("guid", trasp.Guid)
        xmlMonta.AddChildTree(xno)

        TpMScale.DettaglioTrasporto.Add(trasp)
        TpMScale.IsExpanded = True
        xmlMonta = Nothing
    End Sub
    ''' <summary>
    ''' Same steps as AggiungiAscensore, for a Piattaforma under MontaCarichi, with that group's
    ''' icon and colour.
    ''' </summary>
    Private Sub AggiungiMontacarico(xno As Chilkat.Xml, descr As String)
        Dim xmlMontaC As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "MontaCarichi")
        Dim trasp As New cTrasporto
        If xmlMontaC Is Nothing Then
            xmlMontaC = xmlTrasporti.NewChild("MontaCarichi", "")
        End If
        trasp.Tipo = "MontaCarichi"
        trasp.ImageV = "PackageVariantClosed"
        trasp.ColoreV = "#FF8D3535"
        trasp.Guid = getGUID()
        trasp.Descrizione = descr

        If xno.NumChildren > 0 Then
            xno.UpdateChildContent("Descrizione", descr)
            trasp.Categoria = XMLValueFromPath(xno, "Categoria|Descrizione")
            trasp.Portata = LoadNum(xno.GetChildContent("Portata")).ToString
            trasp.Passeggeri = ""
            trasp.Impianto = XMLValueFromPath(xno, "Tipo_Impianto|Descrizione")

        Else
            xno.NewChild("Descrizione", descr)
            trasp.Categoria = ""
            trasp.Portata = ""
            trasp.Passeggeri = ""
            trasp.Impianto = ""
        End If
        trasp.IsSelected = True
        xno.AddAttribute("guid", trasp.Guid)

        xmlMontaC.AddChildTree(xno)

        TpMCarichi.DettaglioTrasporto.Add(trasp)
        TpMCarichi.IsExpanded = True
        xmlMontaC = Nothing
    End Sub
    ''' <summary>
    ''' Same steps as AggiungiAscensore, for a Scala under ScaleMobili, with that group's icon and
    ''' colour.
    ''' </summary>
    Private Sub AggiungiScala(xno As Chilkat.Xml, descr As String)
        Dim xmlScalaM As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "ScaleMobili")
        Dim trasp As New cTrasporto
        If xmlScalaM Is Nothing Then
            xmlScalaM = xmlTrasporti.NewChild("ScaleMobili", "")
        End If
        trasp.Tipo = "ScaleMobili"
        trasp.ImageV = "StairsUp"
        trasp.ColoreV = "#FF1F761A"
        trasp.Guid = getGUID()
        trasp.Descrizione = descr

        If xno.NumChildren > 0 Then
            xno.UpdateChildContent("Descrizione", descr)
            trasp.Categoria = XMLValueFromPath(xno, "Categoria|Descrizione")
            trasp.Portata = LoadNum(xno.GetChildContent("Portata")).ToString
            trasp.Passeggeri = ""
            trasp.Impianto = XMLValueFromPath(xno, "Tipo_Impianto|Descrizione")
        Else
            xno.NewChild("Descrizione", descr)
            trasp.Categoria = ""
            trasp.Portata = ""
            trasp.Passeggeri = ""
            trasp.Impianto = ""
        End If
        trasp.IsSelected = True
        xno.AddAttribute("guid", trasp.Guid)

        xmlScalaM.AddChildTree(xno)

        TpScale.DettaglioTrasporto.Add(trasp)
        TpScale.IsExpanded = True
        xmlScalaM = Nothing
    End Sub
    ''' <summary>
    ''' Rebuilds the four groups from xmlTrasporti and rebinds the tree. Loaded and btnAzzera_Click
    ''' call it.
    ''' </summary>
    Private Sub LeggiTrasporti()
        ' Each group gets a fresh, empty DettaglioTrasporto, so a reload discards the old items
        ' and never shows duplicate entries.
        listTrasporti = New ObservableCollection(Of TipoTrasporto)
        TpAscensori.Nome = "Ascensori"
        TpAscensori.ImageV = "Elevator"
        TpAscensori.ColoreV = "#FFB0B0B0"
        TpAscensori.DettaglioTrasporto = New ObservableCollection(Of cTrasporto)

        TpMScale.Nome = "Montascale"
        TpMScale.ImageV = "ChairRolling"
        TpMScale.ColoreV = "#FFFFBF00"
        TpMScale.DettaglioTrasporto = New ObservableCollection(Of cTrasporto)

        TpMCarichi.Nome = "MontaCarichi"
        TpMCarichi.ImageV = "PackageVariantClosed"
        TpMCarichi.ColoreV = "#FF8D3535"
        TpMCarichi.DettaglioTrasporto = New ObservableCollection(Of cTrasporto)

        TpScale.Nome = "ScaleMobili"
        TpScale.ImageV = "StairsUp"
        TpScale.ColoreV = "#FF1F761A"
        TpScale.DettaglioTrasporto = New ObservableCollection(Of cTrasporto)

        ' Without a Trasporto element the four groups stay empty but are still added to the tree.
        If xmlTrasporti IsNot Nothing Then
            ' With a two-step path this returns the first item element under the container, or
            ' Nothing when the container or item is missing. The loop then walks NextSibling until
            ' it returns Nothing.
            Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Ascensori|Ascensore")
            While xmlAsc IsNot Nothing
                Dim trasp As New cTrasporto
                ' An element without a guid attribute gets one written into the XML here. That way
                ' every item in the tree can later be found by guid for selection, save and
                ' delete, even though this step changes the XML during a read.
                If xmlAsc.GetAttrValue("guid") Is Nothing Then
                    trasp.Guid = getGUID()
                    xmlAsc.AddAttribute("guid", trasp.Guid)
                Else
                    trasp.Guid = xmlAsc.GetAttrValue("guid")
                End If

                trasp.Tipo = "Ascensori"
                ' Descrizione, Categoria and Impianto come from child content; Portata goes
                ' through LoadNum and is shown as its string form.
                trasp.Descrizione = XMLValueFromPath(xmlAsc, "Descrizione")
                trasp.Categoria = XMLValueFromPath(xmlAsc, "Categoria|Descrizione")
                trasp.Portata = LoadNum(xmlAsc.GetChildContent("Portata")).ToString
                trasp.Passeggeri = ""
                trasp.Impianto = XMLValueFromPath(xmlAsc, "Tipo_Impianto|Descrizione")
                trasp.ImageV = "Elevator"
                trasp.ColoreV = "#FFB0B0B0"
                TpAscensori.DettaglioTrasporto.Add(trasp)
                xmlAsc = xmlAsc.NextSibling()
            End While
            ' The group is expanded even when it has no items.
            TpAscensori.IsExpanded = True
            xmlAsc = Nothing
            ' The same variable is reused to walk the Piattaforma elements under Montascale, with
            ' identical field handling.
            xmlAsc = XMLPointerToPath(xmlTrasporti, "Montascale|Piattaforma")
            While xmlAsc IsNot Nothing
                Dim trasp As New cTrasporto
                If xmlAsc.GetAttrValue("guid") Is Nothing Then
                    trasp.Guid = getGUID()
                    xmlAsc.AddAttribute("guid", trasp.Guid)
                Else
                    trasp.Guid = xmlAsc.GetAttrValue("guid")
                End If

                trasp.Tipo = "Montascale"
                trasp.Descrizione = XMLValueFromPath(xmlAsc, "Descrizione")
                trasp.Categoria = XMLValueFromPath(xmlAsc, "Categoria|Descrizione")
                trasp.Portata = LoadNum(xmlAsc.GetChildContent("Portata")).ToString
                trasp.Passeggeri = ""
                trasp.Impianto = XMLValueFromPath(xmlAsc, "Tipo_Impianto|Descrizione")
                trasp.ImageV = "ChairRolling"
                trasp.ColoreV = "#FFFFBF00"
                TpMScale.DettaglioTrasporto.Add(trasp)
                xmlAsc = xmlAsc.NextSibling()
            End While
            TpMScale.IsExpanded = True
            xmlAsc = Nothing
            ' Same loop for Piattaforma elements under MontaCarichi.
            xmlAsc = XMLPointerToPath(xmlTrasporti, "MontaCarichi|Piattaforma")
            While xmlAsc IsNot Nothing
                Dim trasp As New cTrasporto
                If xmlAsc.GetAttrValue("guid") Is Nothing Then
                    trasp.Guid = getGUID()
                    xmlAsc.AddAttribute("guid", trasp.Guid)
                Else
                    trasp.Guid = xmlAsc.GetAttrValue("guid")
                End If
                trasp.Tipo = "MontaCarichi"
                trasp.Descrizione = XMLValueFromPath(xmlAsc, "Descrizione")
                trasp.Categoria = XMLValueFromPath(xmlAsc, "Categoria|Descrizione")
                trasp.Portata = LoadNum(xmlAsc.GetChildContent("Portata")).ToString
                trasp.Passeggeri = ""
                trasp.Impianto = XMLValueFromPath(xmlAsc, "Tipo_Impianto|Descrizione")
                trasp.ImageV = "PackageVariantClosed"
                trasp.ColoreV = "#FF8D3535"
                TpMCarichi.DettaglioTrasporto.Add(trasp)
                xmlAsc = xmlAsc.NextSibling()
            End While
            TpMCarichi.IsExpanded = True
            xmlAsc = Nothing
            ' Same loop for Scala elements under ScaleMobili.
            xmlAsc = XMLPointerToPath(xmlTrasporti, "ScaleMobili|Scala")
            While xmlAsc IsNot Nothing
                Dim trasp As New cTrasporto
                If xmlAsc.GetAttrValue("guid") Is Nothing Then
                    trasp.Guid = getGUID()
                    xmlAsc.AddAttribute("guid", trasp.Guid)
                Else
                    trasp.Guid = xmlAsc.GetAttrValue("guid")
                End If
                trasp.Tipo = "ScaleMobili"
                trasp.Descrizione = XMLValueFromPath(xmlAsc, "Descrizione")
                trasp.Categoria = XMLValueFromPath(xmlAsc, "Categoria|Descrizione")
                trasp.Portata = LoadNum(xmlAsc.GetChildContent("Portata")).ToString
                trasp.Passeggeri = ""
                trasp.Impianto = XMLValueFromPath(xmlAsc, "Tipo_Impianto|Descrizione")
                trasp.ImageV = "StairsUp"
                trasp.ColoreV = "#FF1F761A"
                TpScale.DettaglioTrasporto.Add(trasp)
                xmlAsc = xmlAsc.NextSibling()
            End While
            TpScale.IsExpanded = True
            xmlAsc = Nothing
        End If

        ' The groups are always added in this fixed order, so the tree shows them in the same
        ' order on every load.
        listTrasporti.Add(TpAscensori)
        listTrasporti.Add(TpMScale)
        listTrasporti.Add(TpMCarichi)
        listTrasporti.Add(TpScale)
        ' ItemsSource is cleared first and then pointed at the new collection, so the tree
        ' regenerates its nodes from the rebuilt groups.
        tvwTrasporti.ItemsSource = Nothing
        tvwTrasporti.ItemsSource = listTrasporti

    End Sub
    ''' <summary>
    ''' Runs the editor's own Salva, then refreshes the shown item's Descrizione and Impianto from
    ''' its XML element. uc1 must be set; Salva only calls this after Applica has returned True, and
    ''' that requires a loaded editor.
    ''' </summary>
    Private Sub SalvaXMLTrasporto()
        uc1.Salva()
        ' When no item is selected, only the editor's save runs. In VB, Nothing compares equal to
        ' "", so the initial unset value also skips this step.
        If selectedGuid <> "" Then
            Select Case tipoSel
                Case "Ascensori"
                    ' Scans the group for the selected guid. GetChildWithAttr looks only at direct
                    ' children of the container, which is where the Aggiungi methods and
                    ' LeggiTrasporti expect items to be.
                    For i As Integer = 0 To TpAscensori.DettaglioTrasporto.Count - 1
                        If TpAscensori.DettaglioTrasporto(i).Guid = selectedGuid Then
                            Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Ascensori")
                            Dim xmlElem As Chilkat.Xml
                            If xmlAsc IsNot Nothing Then
                                xmlElem = xmlAsc.GetChildWithAttr("Ascensore", "guid", selectedGuid)
                                If xmlElem IsNot Nothing Then
                                    ' Only Descrizione and Impianto are refreshed; Categoria and
                                    ' Portata in the tree keep the values read at load or add
                                    ' time.
                                    TpAscensori.DettaglioTrasporto(i).Descrizione = XMLValueFromPath(xmlElem, "Descrizione")
                                    TpAscensori.DettaglioTrasporto(i).Impianto = XMLValueFromPath(xmlElem, "Tipo_Impianto|Descrizione")

                                End If
                            End If
                            xmlElem = Nothing
                            xmlAsc = Nothing
                        End If
                    Next
                ' Same refresh for a Piattaforma under Montascale.
                Case "Montascale"
                    For i As Integer = 0 To TpMScale.DettaglioTrasporto.Count - 1
                        If TpMScale.DettaglioTrasporto(i).Guid = selectedGuid Then
                            Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "Montascale")
                            Dim xmlElem As Chilkat.Xml
                            If xmlAsc IsNot Nothing Then
                                xmlElem = xmlAsc.GetChildWithAttr("Piattaforma", "guid", selectedGuid)
                                If xmlElem IsNot Nothing Then
                                    TpMScale.DettaglioTrasporto(i).Descrizione = XMLValueFromPath(xmlElem, "Descrizione")
                                    TpMScale.DettaglioTrasporto(i).Impianto = XMLValueFromPath(xmlElem, "Tipo_Impianto|Descrizione")
                                End If
                            End If
                            xmlElem = Nothing
                            xmlAsc = Nothing
                        End If
                    Next
                ' Same refresh for a Piattaforma under MontaCarichi.
                Case "MontaCarichi"
                    For i As Integer = 0 To TpMCarichi.DettaglioTrasporto.Count - 1
                        If TpMCarichi.DettaglioTrasporto(i).Guid = selectedGuid Then
                            Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "MontaCarichi")
                            Dim xmlElem As Chilkat.Xml
                            If xmlAsc IsNot Nothing Then
                                xmlElem = xmlAsc.GetChildWithAttr("Piattaforma", "guid", selectedGuid)
                                If xmlElem IsNot Nothing Then
                                    TpMCarichi.DettaglioTrasporto(i).Descrizione = XMLValueFromPath(xmlElem, "Descrizione")
                                    TpMCarichi.DettaglioTrasporto(i).Impianto = XMLValueFromPath(xmlElem, "Tipo_Impianto|Descrizione")

                                End If
                            End If
                            xmlElem = Nothing
                            xmlAsc = Nothing
                        End If
                    Next
                ' Same refresh for a Scala under ScaleMobili.
                Case "ScaleMobili"
                    For i As Integer = 0 To TpScale.DettaglioTrasporto.Count - 1
                        If TpScale.DettaglioTrasporto(i).Guid = selectedGuid Then
                            Dim xmlAsc As Chilkat.Xml = XMLPointerToPath(xmlTrasporti, "ScaleMobili")
                            Dim xmlElem As Chilkat.Xml
                            If xmlAsc IsNot Nothing Then
                                xmlElem = xmlAsc.GetChildWithAttr("Scala", "guid", selectedGuid)
                                If xmlElem IsNot Nothing Then
                                    TpScale.DettaglioTrasporto(i).Descrizione = XMLValueFromPath(xmlElem, "Descrizione")
                                    TpScale.DettaglioTrasporto(i).Impianto = XMLValueFromPath(xmlElem, "Tipo_Impianto|Descrizione")
                                End If
                            End If
                            xmlElem = Nothing
                            xmlAsc = Nothing
                        End If
                    Next
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Saves only when the editor accepts its data through Applica; the confirmation message
    ''' appears only in that case.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaXMLTrasporto()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub
    ''' <summary>
    ''' Because a True result implies uc1 is set, Salva can call SalvaXMLTrasporto, which uses uc1
    ''' without checking it.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim OK As Boolean = False
        ' The result is the editor's own Applica result, or False when no editor is loaded.
        If uc1 IsNot Nothing AndAlso uc1.Applica() Then
            OK = True
        End If
        Return OK
    End Function
    ''' <summary>
    ''' Forwards the reset to the loaded editor and does nothing when none is shown. It is separate
    ''' from btnAzzera_Click, which deletes all transport items from the XML.
    ''' </summary>
    Public Sub Azzera()
        If uc1 IsNot Nothing Then uc1.Azzera()
    End Sub
End Class
