' Keeps two tree views of the Edificio, Zona and Ambiente nodes held in the Chilkat Xml trees
' xmlImpianto and xmlImpiantoNC, and the scheda shown for the selected node. Each tree is rebuilt
' from the XML after every add, paste, duplicate or delete, and tree items are tied back to XML
' nodes only by their guid attribute. Selecting in one tree clears the other, records the item
' kind, loads a scheda through caricaUcFiglio and recomputes the enabled buttons from that kind
' and from a copy state shared by both trees. Option Compare Text makes every string comparison
' here case-insensitive.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Chilkat
Imports C1.WPF.FlexGrid
Imports System.Windows.Threading

Public Class ucMainFabbricato

    ''' <summary>
    ''' tipoSelTvw names the kind of tree item. nullo marks no usable selection and is the starting
    ''' value of both per-tree kinds, tipoTvwEdifici and tipoTvwZNC.
    ''' </summary>
    Public Enum tipoSelTvw
        nullo = 0
        edificio = 1
        zona = 2
        ambiente = 3
    End Enum
    'gestione eventi
    Public Event nascondiTabs As EventHandler
    ''' <summary>
    ''' The hide and show events are raised from the selection handlers. nascondiTabs and
    ''' mostraTabZona belong to tvwFabbrEdifici, nascondiTabsNC and mostraTabZonaNC to tvwFabbrZNC,
    ''' and mostraTabAmbiente is raised for an ambiente in either tree. nascondiTabs is also raised
    ''' from Loaded and Salva, and the sender is always this control.
    ''' </summary>
    Public Event nascondiTabsNC As EventHandler
    Public Event mostraTabZona As EventHandler
    Public Event mostraTabZonaNC As EventHandler
    Public Event mostraTabAmbiente As EventHandler

    ''' <summary>
    ''' titolizza carries the caption of the scheda being shown. caricaUcFiglio raises it for each
    ''' scheda it builds, and the selection handlers may raise it beforehand, so a host can receive
    ''' the same title twice.
    ''' </summary>
    Public Event titolizza(ByVal titolo As String)

    ''' <summary>
    ''' uc1 has no declared type, so it is Object and calls such as uc1.Salva() bind late, at run
    ''' time, to whatever scheda caricaUcFiglio stored last. It is Nothing while no scheda is shown.
    ''' </summary>
    Public uc1
    'ATTENZIONE Proprieta non mappate con binding ma verso altre classi usando interfaccia uc1
    Dim elencoEdifici As New Collection(Of EdificioFabbricato)
    Dim elencoZNC As New Collection(Of EdificioFabbricato)
    ''' <summary>
    ''' elementSel is the bound item last selected (an edificioFabbricato, zonaFabbricato or
    ''' ambienteFabbricato). Being Object, its sGuid and Nome are read and set by late binding, and
    ''' the AggiornaNome methods rename through it.
    ''' </summary>
    Dim elementSel As Object
    ''' <summary>
    ''' xNodeSel is the XML node that matches the current selection. caricaUcFiglio hands it to each
    ''' new scheda and shows nothing when it is Nothing.
    ''' </summary>
    Dim xNodeSel As Xml

    ''' <summary>
    ''' Both trees are filled before the kinds are set, because pulsantiEdif and pulsantiZNC read
    ''' SelectedItem and caricaEdifici may mark the first edificio as selected. tipoTvwEdifici is
    ''' set to edificio to match that selection, while tvwFabbrZNC starts unselected because
    ''' caricaZNC sets IsSelected False. Resetting the copy state keeps every paste button disabled
    ''' at start.
    ''' </summary>
    Private Sub ucMainFabbricato_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        caricaEdifici()
        caricaZNC()
        tipoTvwEdifici = tipoSelTvw.edificio
        tipoTvwZNC = tipoSelTvw.nullo
        pulsantiEdif()
        pulsantiZNC()
        bCopiaAttiva = False
        tipoCopia = tipoSelTvw.nullo
        RaiseEvent nascondiTabs(Me, e)
    End Sub

#Region "Pulsanti e variabili in tvwEdifici"
    ''' <summary>
    ''' tipoTvwEdifici records the kind of item selected in tvwFabbrEdifici. Every button handler of
    ''' this tree branches on it rather than on the type of SelectedItem, and the ZNC selection
    ''' handler resets it to nullo.
    ''' </summary>
    Dim tipoTvwEdifici As tipoSelTvw = tipoSelTvw.nullo
    ''' <summary>
    ''' Runs when the selection of tvwFabbrEdifici changes. It clears the other tree and the
    ''' previous selection state, finds the XML node of the new item by guid, and loads its scheda,
    ''' keeping the current tab when the item kind is unchanged.
    ''' </summary>
    Private Sub tvwFabbrEdifici_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles tvwFabbrEdifici.SelectedItemChanged
        ' A cleared selection arrives with NewValue Nothing, and this guard leaves all state as it
        ' was in that case.
        If e.NewValue IsNot Nothing Then
            elementSel = Nothing
            xNodeSel = Nothing
            ' Only one tree holds a selection at a time. Clearing tvwFabbrZNC and its kind here
            ' stops pulsantiZNC from enabling buttons for a stale item.
            unselectTreeViewItem(tvwFabbrZNC)
            tipoTvwZNC = tipoSelTvw.nullo
            ' The cases compare the bound item's ToString with namespace-qualified type names.
            ' Option Compare Text lets "IXDEZA.EdificioFabbricato" match whatever the letter case,
            ' and any other value takes Case Else and hides the tabs.
            Select Case e.NewValue.ToString
                Case "IXDEZA.EdificioFabbricato"
                    ' tipoSel remembers the kind last shown (0 edificio, 1 zona, 2 ambiente). The
                    ' zona and ambiente cases use it to tell a change of kind from a move between
                    ' items of the same kind.
                    tipoSel = 0
                    elementSel = CType(tvwFabbrEdifici.SelectedItem, edificioFabbricato)
                    ' getElementoSelezionato has no search branch for tipo edificio, so with isNC
                    ' False it returns xmlImpianto itself. xNodeSel for an edificio is therefore
                    ' the root node that ucEdificioGenerale receives.
                    xNodeSel = getElementoSelezionato(elementSel.sGuid, tipoSelTvw.edificio, False)   'Prende il primo edificio 
                    ' xmlzona and xmlambiente are primed with the edificio's first zona and that
                    ' zona's first ambiente. Later writes through them land there until a zona or
                    ' ambiente is picked. If the edificio has no Zone element, xmlambiente keeps
                    ' its previous value.
                    xmlzona = getPrimoFiglioElem(elementSel.sGuid, tipoSelTvw.edificio, False)
                    If xmlzona IsNot Nothing Then
                        xmlambiente = getPrimoFiglioElem(xmlzona.GetAttrValue("guid"), tipoSelTvw.zona, False)
                    End If
                    caricaUcFiglio("EDIGEN")
                    RaiseEvent nascondiTabs(Me, e)
                    RaiseEvent titolizza("Edificio : Generale")
                    tipoTvwEdifici = tipoSelTvw.edificio
                Case "IXDEZA.ZonaFabbricato"
                    ' Example: with an ambiente shown on tab AMBILL, picking a zona finds tipoSel
                    ' 2, so the tab resets to ZONGEN. Moving from one zona showing ZONVEN to
                    ' another keeps ZONVEN, because tipoSel is already 1.
                    If tipoSel <> 1 Then
                        figlioSel = "ZONGEN"
                        RaiseEvent titolizza("Zona : Generale")
                    End If
                    tipoSel = 1
                    elementSel = CType(tvwFabbrEdifici.SelectedItem, zonaFabbricato)
                    xNodeSel = getElementoSelezionato(elementSel.sGuid, tipoSelTvw.zona, False)   'Prende la prima zona 
                    ' xNodeSel and xmlzona point at the same zona node, so AggiornaNomeZona writes
                    ' the id on the node the scheda edits.
                    xmlzona = xNodeSel
                    caricaUcFiglio(figlioSel)
                    RaiseEvent mostraTabZona(Me, e)
                    tipoTvwEdifici = tipoSelTvw.zona
                Case "IXDEZA.AmbienteFabbricato"
                    If tipoSel <> 2 Then
                        figlioSel = "AMBGEN"
                        RaiseEvent titolizza("Ambiente : Generale")
                    End If
                    tipoSel = 2
                    elementSel = CType(tvwFabbrEdifici.SelectedItem, ambienteFabbricato)
                    xNodeSel = getElementoSelezionato(elementSel.sGuid, tipoSelTvw.ambiente, False)   'Prende il primo ambiente 
                    xmlambiente = xNodeSel
                    ' The zona that holds this ambiente becomes xmlzona, which keeps xmlzona and
                    ' xmlambiente consistent with the selected ambiente.
                    xmlzona = getPadreElemSelezionato(elementSel.sGuid, tipoSelTvw.ambiente, False)
                    caricaUcFiglio(figlioSel)
                    RaiseEvent mostraTabAmbiente(Me, e)
                    tipoTvwEdifici = tipoSelTvw.ambiente
                Case Else
                    RaiseEvent nascondiTabs(Me, e)
                    tipoTvwEdifici = tipoSelTvw.nullo
            End Select
            ' Both button sets are refreshed, because the other tree's selection and kind were
            ' just cleared.
            pulsantiEdif()
            pulsantiZNC()
        End If
    End Sub
    ''' <summary>
    ''' Adds a child under the selected node. With an edificio selected, a new zona holding one
    ''' ambiente goes under xmlImpianto; with a zona selected, a new ambiente goes under that zona.
    ''' Rebuilding from the XML replaces every bound item, so the selection is then cleared and the
    ''' buttons recomputed.
    ''' </summary>
    Private Sub btnAggEdif_Click(sender As Object, e As RoutedEventArgs) Handles btnAggEdif.Click
        Select Case tipoTvwEdifici
            Case tipoSelTvw.edificio
                ' The second argument, True, is only passed on to mFunctionXml.xmlAggiungiZona;
                ' the ZNC tree passes False in the same call.
                aggiungiZona(xmlImpianto, True)
                caricaEdifici()
                tvwFabbrEdifici.ItemsSource = elencoEdifici
            Case tipoSelTvw.zona
                Dim tmprow As zonaFabbricato = tvwFabbrEdifici.SelectedItem
                aggiungiAmbiente(tmprow.sGuid, False)
                caricaEdifici()
                tvwFabbrEdifici.ItemsSource = elencoEdifici
        End Select
        unselectTreeViewItem(tvwFabbrEdifici)
        pulsantiEdif()
    End Sub

    ''' <summary>
    ''' bCopiaAttiva, tvwOrigine and tipoCopia form a copy state shared by both trees. pulsantiEdif
    ''' and pulsantiZNC enable paste only when bCopiaAttiva is True, tvwOrigine names that tree, and
    ''' tipoCopia fits the selected target. zonaCopiata and ambCopiato hold the copied bound item,
    ''' whose sGuid paste resolves later.
    ''' </summary>
    Dim bCopiaAttiva As Boolean
    Dim tvwOrigine As Integer = 0   '0-nulla 1-Tvweidifici 2-tvwZNC
    Dim tipoCopia As tipoSelTvw
    Dim ambCopiato As ambienteFabbricato
    Dim zonaCopiata As zonaFabbricato
    ''' <summary>
    ''' Copy only records a reference to the selected bound item and sets the other copy slot to
    ''' Nothing. No XML is read until paste, so the node found by guid at paste time is the one
    ''' cloned.
    ''' </summary>
    Private Sub btnCopiaEdif_Click(sender As Object, e As RoutedEventArgs) Handles btnCopiaEdif.Click
        Select Case tipoTvwEdifici
            Case tipoSelTvw.zona
                ambCopiato = Nothing
                zonaCopiata = New zonaFabbricato("")
                zonaCopiata = tvwFabbrEdifici.SelectedItem
                bCopiaAttiva = True
                tvwOrigine = 1
                tipoCopia = tipoSelTvw.zona
            Case tipoSelTvw.ambiente
                zonaCopiata = Nothing
                ambCopiato = New ambienteFabbricato("")
                ambCopiato = tvwFabbrEdifici.SelectedItem
                bCopiaAttiva = True
                tvwOrigine = 1
                tipoCopia = tipoSelTvw.ambiente
        End Select
    End Sub
    ''' <summary>
    ''' Paste accepts a zona onto a selected edificio or an ambiente onto a selected zona. It acts
    ''' only when the copy came from this tree (tvwOrigine 1), and the copy state is cleared
    ''' afterwards, so each copy can be pasted once.
    ''' </summary>
    Private Sub btnIncolEdif_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnIncolEdif.Click
        Dim xtmpNode As Xml
        Select Case tipoTvwEdifici
            Case tipoSelTvw.edificio
                ' A copy taken in tvwFabbrZNC carries tvwOrigine 2 and is skipped here, though the
                ' copy state is still cleared below.
                If zonaCopiata IsNot Nothing And tvwOrigine = 1 Then
                    xtmpNode = getElementoSelezionato(zonaCopiata.sGuid, tipoSelTvw.zona, False)    'Recupera il nodo da incollare xnode
                    Dim xmlTmp As Xml = New Xml
                    ' GetXml serializes the source subtree and LoadXml parses it into a separate
                    ' Xml tree. Renewing guids on xmlTmp therefore leaves the source zona
                    ' untouched.
                    xmlTmp.LoadXml(xtmpNode.GetXml)
                    If xmlTmp IsNot Nothing Then
                        Dim tmprow As edificioFabbricato = tvwFabbrEdifici.SelectedItem
                        Dim xmlEdif As Xml = xmlImpianto
                        ' The pasted zona goes into the Zone element of xmlImpianto, which is
                        ' created when absent.
                        Dim xmlZone As Xml = xmlEdif.GetChildWithTag("Zone")
                        If xmlZone Is Nothing Then
                            xmlZone = xmlEdif.NewChild("Zone", "")
                        End If
                        ' A fresh guid on the clone, on each of its ambienti and on their Elemento
                        ' nodes keeps guid lookups from matching both the source and the copy.
                        zonaCopiata.sGuid = common.getGUID               'aggiorna il guid della zona copiata
                        xmlTmp.UpdateAttribute("guid", zonaCopiata.sGuid)
                        'aggiorno i guid degli ambienti contenuti nella zona copiata
                        aggiornaGUIDAmbienti(xmlTmp)

                        ' The clone is attached to the Zone container only after its guids are
                        ' renewed; caricaEdifici then lists it from the XML.
                        xmlZone.AddChildTree(xmlTmp)
                        caricaEdifici()
                        tvwFabbrEdifici.ItemsSource = elencoEdifici
                        xmlEdif = Nothing
                        xmlZone = Nothing
                    End If
                    xmlTmp = Nothing
                End If
                ' Clearing happens whichever branch ran, so after any paste attempt on an edificio
                ' the paste buttons stay off until the next copy.
                bCopiaAttiva = False
                tipoCopia = tipoSelTvw.nullo
                zonaCopiata = Nothing
            Case tipoSelTvw.zona
                If ambCopiato IsNot Nothing And tvwOrigine = 1 Then
                    xtmpNode = getElementoSelezionato(ambCopiato.sGuid, tipoSelTvw.ambiente, False)     'Recupera il nodo da incollare xnode
                    Dim xmlTmp As Xml = New Xml
                    xmlTmp.LoadXml(xtmpNode.GetXml)
                    If xmlTmp IsNot Nothing Then
                        Dim tmprow As zonaFabbricato = tvwFabbrEdifici.SelectedItem
                        ' The destination is the zona selected now, found by its guid in
                        ' xmlImpianto, and its Ambienti container is created when missing.
                        Dim xmlZona As Xml = getElementoSelezionato(tmprow.sGuid, tipoSelTvw.zona, False)
                        Dim xmlAmbs As Xml = xmlZona.GetChildWithTag("Ambienti")
                        If xmlAmbs Is Nothing Then
                            xmlAmbs = xmlZona.NewChild("Ambienti", "")
                        End If
                        ' Only the ambiente's own guid is renewed here; Elemento nodes inside it
                        ' keep the guid values they had in the source.
                        ambCopiato.sGuid = common.getGUID                 'aggiorna il guid del ambiente copiato
                        xmlTmp.UpdateAttribute("guid", ambCopiato.sGuid)
                        xmlAmbs.AddChildTree(xmlTmp)
                        caricaEdifici()
                        tvwFabbrEdifici.ItemsSource = elencoEdifici
                        xmlZona = Nothing
                        xmlAmbs = Nothing
                    End If
                    xmlTmp = Nothing
                End If
                bCopiaAttiva = False
                tipoCopia = tipoSelTvw.nullo
                ambCopiato = Nothing
        End Select
        unselectTreeViewItem(tvwFabbrEdifici)
        pulsantiEdif()
    End Sub
    ''' <summary>
    ''' Duplicate clones the selected zona or ambiente under the same parent in one step and leaves
    ''' bCopiaAttiva and tvwOrigine alone. It borrows zonaCopiata or ambCopiato and then sets the
    ''' one it used to Nothing. A copy of that kind taken earlier is therefore gone, and a later
    ''' paste only resets the flags.
    ''' </summary>
    Private Sub btnDuplEdif_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplEdif.Click
        Dim xtmpNode, xnodePadre As Xml
        Select Case tipoTvwEdifici
            Case tipoSelTvw.zona
                zonaCopiata = New zonaFabbricato("")
                zonaCopiata = tvwFabbrEdifici.SelectedItem
                xtmpNode = getElementoSelezionato(zonaCopiata.sGuid, tipoSelTvw.zona, False)    'Recupera il nodo da duplicare xnode
                Dim xmlTmp As Xml = New Xml
                xmlTmp.LoadXml(xtmpNode.GetXml)
                If xmlTmp IsNot Nothing Then
                    ' getPadreElemSelezionato returns the Edificio node that holds the zona, so
                    ' the duplicate joins that edificio's Zone list.
                    xnodePadre = getPadreElemSelezionato(zonaCopiata.sGuid, tipoSelTvw.zona, False)
                    Dim xmlZone As Xml = xnodePadre.GetChildWithTag("Zone")
                    If xmlZone Is Nothing Then
                        xmlZone = xnodePadre.NewChild("Zone", "")
                    End If

                    zonaCopiata.sGuid = common.getGUID               'aggiorna il guid della zona copiata
                    xmlTmp.UpdateAttribute("guid", zonaCopiata.sGuid)
                    'aggiorno i guid degli ambienti contenuti nella zona duplicata
                    aggiornaGUIDAmbienti(xmlTmp)

                    xmlZone.AddChildTree(xmlTmp)
                    caricaEdifici()
                    tvwFabbrEdifici.ItemsSource = elencoEdifici
                    xnodePadre = Nothing
                    xmlZone = Nothing
                End If
                xmlTmp = Nothing
                zonaCopiata = Nothing
            Case tipoSelTvw.ambiente
                ambCopiato = New ambienteFabbricato("")
                ambCopiato = tvwFabbrEdifici.SelectedItem
                xtmpNode = getElementoSelezionato(ambCopiato.sGuid, tipoSelTvw.ambiente, False)     'Recupera il nodo da duplicare xnode
                Dim xmlTmp As Xml = New Xml
                xmlTmp.LoadXml(xtmpNode.GetXml)
                If xmlTmp IsNot Nothing Then
                    xnodePadre = getPadreElemSelezionato(ambCopiato.sGuid, tipoSelTvw.ambiente, False)
                    Dim xmlAmbienti As Xml = xnodePadre.GetChildWithTag("Ambienti")
                    If xmlAmbienti Is Nothing Then
                        xmlAmbienti = xnodePadre.NewChild("Ambienti", "")
                    End If
                    ambCopiato.sGuid = common.getGUID               'aggiorna il guid del ambiente duplicato
                    xmlTmp.UpdateAttribute("guid", ambCopiato.sGuid)
                    ' For an ambiente, the Elemento children of each of the five Elementi groups
                    ' listed here also get new guids. This is the same walk aggiornaGUIDAmbienti
                    ' performs for every ambiente of a duplicated zona.
                    Dim ArrAmbienti = {"Esterno", "Non_Climatizzato", "Climatizzato", "Terreno", "Serra_Solare"}
                    Dim xMuri As Xml
                    For i As Integer = 0 To 4
                        xMuri = mFunctionXml.XMLPointerToPath(xmlTmp, "Elementi|" & ArrAmbienti(i) & "|Elemento")
                        Do Until xMuri Is Nothing
                            xMuri.UpdateAttribute("guid", common.getGUID)
                            xMuri = xMuri.NextSibling
                        Loop
                    Next
                    xmlAmbienti.AddChildTree(xmlTmp)
                    caricaEdifici()
                    tvwFabbrEdifici.ItemsSource = elencoEdifici
                    xnodePadre = Nothing
                    xmlAmbienti = Nothing
                End If
                xmlTmp = Nothing
                ambCopiato = Nothing
        End Select
    End Sub
    Private Sub btnOrientaEdif_Click(sender As Object, e As RoutedEventArgs) Handles btnOrientaEdif.Click
        Select Case tipoTvwEdifici
            Case tipoSelTvw.zona
                MsgBox("Riorienta zona")
            Case tipoSelTvw.ambiente
                MsgBox("Riorienta ambiente")
        End Select
        unselectTreeViewItem(tvwFabbrEdifici)
        pulsantiEdif()
    End Sub
    ''' <summary>
    ''' Delete asks for confirmation first. If removing a zona or ambiente empties its container, a
    ''' new one is added, so an edificio keeps at least one zona and a zona at least one ambiente.
    ''' Example: deleting the only ambiente of a zona leaves Ambienti with zero children, so
    ''' aggiungiAmbiente adds a "Nuovo ambiente" there.
    ''' </summary>
    Private Sub btnElimEdif_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnElimEdif.Click
        Dim xNodeTmp, xNodeupd As Xml
        If MsgBox("L'azione richiesta prevede la cancellazione di uno o più elementi." & vbCrLf & _
                  "Si desidera continuare?", MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation, "IXDEZA") = MsgBoxResult.Yes Then
            Select Case tipoTvwEdifici
                Case tipoSelTvw.zona
                    Dim tmprow As zonaFabbricato = tvwFabbrEdifici.SelectedItem
                    xNodeTmp = getElementoSelezionato(tmprow.sGuid, tipoSelTvw.zona, False)
                    If Not xNodeTmp Is Nothing Then
                        ' The parent is fetched before RemoveFromTree, because afterwards the zona
                        ' can no longer be reached by its guid.
                        Dim xNodePadre As Xml = getPadreElemSelezionato(tmprow.sGuid, tipoSelTvw.zona, False)
                        xNodeTmp.RemoveFromTree()
                        xNodeupd = xNodePadre.GetChildWithTag("Zone")
                        ' The replacement zona is created under xmlImpianto by the same
                        ' aggiungiZona call the add button uses.
                        If xNodeupd IsNot Nothing AndAlso xNodeupd.NumChildren = 0 Then aggiungiZona(xmlImpianto, True)
                        caricaEdifici()
                        tvwFabbrEdifici.ItemsSource = elencoEdifici
                        xNodeupd = Nothing
                    End If
                    xNodeTmp = Nothing
                Case tipoSelTvw.ambiente
                    Dim tmprow As ambienteFabbricato = tvwFabbrEdifici.SelectedItem
                    xNodeTmp = getElementoSelezionato(tmprow.sGuid, tipoSelTvw.ambiente, False)
                    If Not xNodeTmp Is Nothing Then
                        Dim xNodePadre As Xml = getPadreElemSelezionato(tmprow.sGuid, tipoSelTvw.ambiente, False)

                        xNodeTmp.RemoveFromTree()

                        xNodeupd = xNodePadre.GetChildWithTag("Ambienti")
                        ' aggiungiAmbiente searches for the zona's guid attribute, so the new
                        ' ambiente lands in the zona that was just emptied.
                        If xNodeupd IsNot Nothing AndAlso xNodeupd.NumChildren = 0 Then aggiungiAmbiente(xNodePadre.GetAttrValue("guid"), False)

                        caricaEdifici()
                        tvwFabbrEdifici.ItemsSource = elencoEdifici
                        xNodeupd = Nothing
                        xNodePadre = Nothing
                    End If
                    xNodeTmp = Nothing
            End Select
            unselectTreeViewItem(tvwFabbrEdifici)
            pulsantiEdif()
        End If
    End Sub
#End Region

#Region "Pulsanti e variabili in tvwZNC"
    Dim tipoTvwZNC As tipoSelTvw = tipoSelTvw.nullo
    ''' <summary>
    ''' Mirror of the tvwFabbrEdifici handler for tvwFabbrZNC. Lookups pass isNC True, so they
    ''' search xmlImpiantoNC. The edificio case loads no scheda (EDIGENNC) and leaves elementSel and
    ''' xNodeSel cleared.
    ''' </summary>
    Private Sub tvwFabbrZNC_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles tvwFabbrZNC.SelectedItemChanged
        If e.NewValue IsNot Nothing Then
            elementSel = Nothing
            xNodeSel = Nothing
            unselectTreeViewItem(tvwFabbrEdifici)
            tipoTvwEdifici = tipoSelTvw.nullo
            Select Case e.NewValue.ToString
                Case "IXDEZA.EdificioFabbricato"
                    caricaUcFiglio("EDIGENNC")
                    RaiseEvent nascondiTabsNC(Me, e)
                    RaiseEvent titolizza("Fabbricato")
                    tipoTvwZNC = tipoSelTvw.edificio
                Case "IXDEZA.ZonaFabbricato"
                    ' figlioSel is set to ZONGENNC before the tests, so every zona here opens
                    ' ZONGENNC. The tests below only decide whether a title is raised, which
                    ' happens when the previous kind was not zona.
                    figlioSel = "ZONGENNC"
                    If tipoSel <> 1 Then
                        figlioSel = "ZONGENNC"
                        RaiseEvent titolizza("Zona : Generale")
                    ElseIf figlioSel = "ZONCTE" Or figlioSel = "ZONFAB" Then
                        figlioSel = "ZONGENNC"
                        RaiseEvent titolizza("Zona : Generale")
                    End If
                    tipoSel = 1
                    elementSel = CType(tvwFabbrZNC.SelectedItem, zonaFabbricato)
                    ' isNC True makes the lookup walk xmlImpiantoNC, the tree that caricaZNC read
                    ' this item's guid from.
                    xNodeSel = getElementoSelezionato(elementSel.sGuid, tipoSelTvw.zona, True)   'Prende la prima zona 
                    xmlzona = xNodeSel
                    caricaUcFiglio(figlioSel)
                    RaiseEvent mostraTabZonaNC(Me, e)
                    tipoTvwZNC = tipoSelTvw.zona
                Case "IXDEZA.AmbienteFabbricato"
                    ' An ambiente here follows the same AMBGEN tab rule as in tvwFabbrEdifici and
                    ' keeps the current tab when tipoSel is already 2.
                    If tipoSel <> 2 Then
                        figlioSel = "AMBGEN"
                        RaiseEvent titolizza("Ambiente : Generale")
                    End If
                    tipoSel = 2
                    elementSel = CType(tvwFabbrZNC.SelectedItem, ambienteFabbricato)
                    xNodeSel = getElementoSelezionato(elementSel.sGuid, tipoSelTvw.ambiente, True)   'Prende il primo ambiente 
                    xmlambiente = xNodeSel
                    ' xmlzona becomes the zona that holds this ambiente in xmlImpiantoNC, so
                    ' AggiornaNomeZona writes into that tree.
                    xmlzona = getPadreElemSelezionato(elementSel.sGuid, tipoSelTvw.ambiente, True)
                    caricaUcFiglio(figlioSel)
                    RaiseEvent mostraTabAmbiente(Me, e)
                    tipoTvwZNC = tipoSelTvw.ambiente
                Case Else
                    RaiseEvent nascondiTabsNC(Me, e)
                    tipoTvwZNC = tipoSelTvw.nullo
            End Select
            pulsantiEdif()
            pulsantiZNC()
        End If
    End Sub
    ''' <summary>
    ''' Adds inside xmlImpiantoNC: a new zona holding one ambiente when the edificio is selected, or
    ''' an ambiente under the selected zona. Only tvwFabbrZNC is rebuilt.
    ''' </summary>
    Private Sub btnAggZNC_Click(sender As Object, e As RoutedEventArgs) Handles btnAggZNC.Click
        Select Case tipoTvwZNC
            Case tipoSelTvw.edificio
                aggiungiZona(xmlImpiantoNC, False)
                caricaZNC()
                tvwFabbrZNC.ItemsSource = elencoZNC
            Case tipoSelTvw.zona
                Dim tmprow As zonaFabbricato = tvwFabbrZNC.SelectedItem
                aggiungiAmbiente(tmprow.sGuid, True)
                caricaZNC()
                tvwFabbrZNC.ItemsSource = elencoZNC
        End Select
        unselectTreeViewItem(tvwFabbrZNC)
        pulsantiZNC()
    End Sub
    ''' <summary>
    ''' Same as btnCopiaEdif_Click but stamps tvwOrigine 2, so only tvwFabbrZNC can paste the copy.
    ''' Because the slots are shared, a copy made here replaces any copy pending in the other tree.
    ''' </summary>
    Private Sub btnCopiaZNC_Click(sender As Object, e As RoutedEventArgs) Handles btnCopiaZNC.Click
        Select Case tipoTvwZNC
            Case tipoSelTvw.zona
                ambCopiato = Nothing
                zonaCopiata = New zonaFabbricato("")
                zonaCopiata = tvwFabbrZNC.SelectedItem
                bCopiaAttiva = True
                tvwOrigine = 2
                tipoCopia = tipoSelTvw.zona
            Case tipoSelTvw.ambiente
                zonaCopiata = Nothing
                ambCopiato = New ambienteFabbricato("")
                ambCopiato = tvwFabbrZNC.SelectedItem
                bCopiaAttiva = True
                tvwOrigine = 2
                tipoCopia = tipoSelTvw.ambiente
        End Select
    End Sub
    ''' <summary>
    ''' Applies the paste rules of btnIncolEdif_Click to xmlImpiantoNC and accepts only copies with
    ''' tvwOrigine 2. A zona goes into the Zone element of xmlImpiantoNC.
    ''' </summary>
    Private Sub btnIncolZNC_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnIncolZNC.Click
        Select Case tipoTvwZNC
            Case tipoSelTvw.edificio
                If zonaCopiata IsNot Nothing And tvwOrigine = 2 Then
                    Dim xtmpNode As Xml = getElementoSelezionato(zonaCopiata.sGuid, tipoSelTvw.zona, True)    'Recupera il nodo da incollare xnode
                    Dim xmlTmp As Xml = New Xml
                    xmlTmp.LoadXml(xtmpNode.GetXml)
                    If xmlTmp IsNot Nothing Then
                        Dim tmprow As edificioFabbricato = tvwFabbrZNC.SelectedItem
                        Dim xmlEdif As Xml = xmlImpiantoNC
                        Dim xmlZone As Xml = xmlEdif.GetChildWithTag("Zone")
                        If xmlZone Is Nothing Then
                            xmlZone = xmlEdif.NewChild("Zone", "")
                        End If
                        zonaCopiata.sGuid = common.getGUID               'aggiorna il guid della zona copiata
                        xmlTmp.UpdateAttribute("guid", zonaCopiata.sGuid)
                        'aggiorno i guid degli ambienti contenuti nella zona copiata
                        aggiornaGUIDAmbienti(xmlTmp)

                        xmlZone.AddChildTree(xmlTmp)
                        caricaZNC()
                        tvwFabbrZNC.ItemsSource = elencoZNC
                        xmlEdif = Nothing
                        xmlZone = Nothing
                    End If
                    xmlTmp = Nothing
                End If
                bCopiaAttiva = False
                tipoCopia = tipoSelTvw.nullo
                zonaCopiata = Nothing
            Case tipoSelTvw.zona
                If ambCopiato IsNot Nothing And tvwOrigine = 2 Then
                    Dim xtmpNode As Xml = getElementoSelezionato(ambCopiato.sGuid, tipoSelTvw.ambiente, True)     'Recupera il nodo da incollare xnode
                    Dim xmlTmp As Xml = New Xml
                    xmlTmp.LoadXml(xtmpNode.GetXml)
                    If xmlTmp IsNot Nothing Then
                        Dim tmprow As zonaFabbricato = tvwFabbrZNC.SelectedItem
                        Dim xmlZona As Xml = getElementoSelezionato(tmprow.sGuid, tipoSelTvw.zona, True)
                        Dim xmlAmbs As Xml = xmlZona.GetChildWithTag("Ambienti")
                        If xmlAmbs Is Nothing Then
                            xmlAmbs = xmlZona.NewChild("Ambienti", "")
                        End If
                        ambCopiato.sGuid = common.getGUID                 'aggiorna il guid del ambiente copiato
                        xmlTmp.UpdateAttribute("guid", ambCopiato.sGuid)
                        xmlAmbs.AddChildTree(xmlTmp)
                        caricaZNC()
                        tvwFabbrZNC.ItemsSource = elencoZNC
                        xmlZona = Nothing
                        xmlAmbs = Nothing
                    End If
                    xmlTmp = Nothing
                End If
                bCopiaAttiva = False
                tipoCopia = tipoSelTvw.nullo
                ambCopiato = Nothing
        End Select
        unselectTreeViewItem(tvwFabbrZNC)
        pulsantiZNC()
    End Sub
    ''' <summary>
    ''' Duplicates inside xmlImpiantoNC, under the same parent as the source. The zona case renews
    ''' ambiente and Elemento guids through aggiornaGUIDAmbienti.
    ''' </summary>
    Private Sub btnDuplZNC_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplZNC.Click
        Dim xtmpNode, xnodePadre As Xml
        Select Case tipoTvwZNC
            Case tipoSelTvw.zona
                zonaCopiata = New zonaFabbricato("")
                zonaCopiata = tvwFabbrZNC.SelectedItem
                xtmpNode = getElementoSelezionato(zonaCopiata.sGuid, tipoSelTvw.zona, True)    'Recupera il nodo da duplicare xnode
                Dim xmlTmp As Xml = New Xml
                xmlTmp.LoadXml(xtmpNode.GetXml)
                If xmlTmp IsNot Nothing Then
                    xnodePadre = getPadreElemSelezionato(zonaCopiata.sGuid, tipoSelTvw.zona, True)
                    Dim xmlZone As Xml = xnodePadre.GetChildWithTag("Zone")
                    If xmlZone Is Nothing Then
                        xmlZone = xnodePadre.NewChild("Zone", "")
                    End If

                    zonaCopiata.sGuid = common.getGUID               'aggiorna il guid della zona copiata
                    xmlTmp.UpdateAttribute("guid", zonaCopiata.sGuid)
                    'aggiorno i guid degli ambienti contenuti nella zona duplicata
                    aggiornaGUIDAmbienti(xmlTmp)

                    xmlZone.AddChildTree(xmlTmp)
                    caricaZNC()
                    tvwFabbrZNC.ItemsSource = elencoZNC
                    xnodePadre = Nothing
                    xmlZone = Nothing
                End If
                xmlTmp = Nothing
                zonaCopiata = Nothing
            Case tipoSelTvw.ambiente
                ambCopiato = New ambienteFabbricato("")
                ambCopiato = tvwFabbrZNC.SelectedItem
                xtmpNode = getElementoSelezionato(ambCopiato.sGuid, tipoSelTvw.ambiente, True)     'Recupera il nodo da duplicare xnode
                Dim xmlTmp As Xml = New Xml
                xmlTmp.LoadXml(xtmpNode.GetXml)
                If xmlTmp IsNot Nothing Then
                    xnodePadre = getPadreElemSelezionato(ambCopiato.sGuid, tipoSelTvw.ambiente, True)
                    Dim xmlAmbienti As Xml = xnodePadre.GetChildWithTag("Ambienti")
                    If xmlAmbienti Is Nothing Then
                        xmlAmbienti = xnodePadre.NewChild("Ambienti", "")
                    End If
                    ' In this tree only the duplicated ambiente's own guid is renewed; its
                    ' Elemento nodes keep the values of the source.
                    ambCopiato.sGuid = common.getGUID               'aggiorna il guid del ambiente duplicato
                    xmlTmp.UpdateAttribute("guid", ambCopiato.sGuid)

                    xmlAmbienti.AddChildTree(xmlTmp)
                    caricaZNC()
                    tvwFabbrZNC.ItemsSource = elencoZNC
                    xnodePadre = Nothing
                    xmlAmbienti = Nothing
                End If
                xmlTmp = Nothing
                ambCopiato = Nothing
        End Select
        unselectTreeViewItem(tvwFabbrZNC)
        pulsantiZNC()
    End Sub
    Private Sub btnOrientaZNC_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOrientaZNC.Click
        Select Case tipoTvwZNC
            Case tipoSelTvw.zona
                MsgBox("Riorienta zona")
            Case tipoSelTvw.ambiente
                MsgBox("Riorienta ambiente")
        End Select
    End Sub
    ''' <summary>
    ''' Deletes the selected zona or ambiente from xmlImpiantoNC at once, with no confirmation and
    ''' no refill of an emptied container, then rebuilds tvwFabbrZNC.
    ''' </summary>
    Private Sub btnElimZNC_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnElimZNC.Click
        ' This local hides the class field xNodeSel, so the field keeps the node the last
        ' selection stored.
        Dim xNodeSel As Xml
        Select Case tipoTvwZNC
            Case tipoSelTvw.zona
                Dim tmprow As zonaFabbricato = tvwFabbrZNC.SelectedItem
                xNodeSel = getElementoSelezionato(tmprow.sGuid, tipoSelTvw.zona, True)
                If Not xNodeSel Is Nothing Then
                    xNodeSel.RemoveFromTree()
                    caricaZNC()
                    tvwFabbrZNC.ItemsSource = elencoZNC
                End If
            Case tipoSelTvw.ambiente
                Dim tmprow As ambienteFabbricato = tvwFabbrZNC.SelectedItem
                xNodeSel = getElementoSelezionato(tmprow.sGuid, tipoSelTvw.ambiente, True)
                If Not xNodeSel Is Nothing Then
                    xNodeSel.RemoveFromTree()
                    caricaZNC()
                    tvwFabbrZNC.ItemsSource = elencoZNC
                End If
        End Select
        xNodeSel = Nothing
        unselectTreeViewItem(tvwFabbrZNC)
        pulsantiZNC()
    End Sub
#End Region

    ''' <summary>
    ''' AggiornaNomeEdificio, AggiornaNomeZona and AggiornaNomeAmbiente are attached to the Rinomina
    ''' event of the general schede in caricaUcFiglio. Each sets Nome on elementSel by late binding,
    ''' refreshes the layout of tvwFabbrEdifici, and writes the text into the id attribute, which
    ''' caricaEdifici and caricaZNC read as the display name.
    ''' </summary>
    Public Sub AggiornaNomeEdificio(ByVal descr As String)
        elementSel.Nome = descr
        tvwFabbrEdifici.UpdateLayout()
        ' The edificio name is written on xmlImpianto itself, the node getElementoSelezionato
        ' returns for an edificio.
        xmlImpianto.UpdateAttribute("id", descr)
    End Sub
    Public Sub AggiornaNomeZona(ByVal descr As String)
        elementSel.Nome = descr
        tvwFabbrEdifici.UpdateLayout()
        ' xmlzona holds whatever the last selection set: the picked zona, the parent of a picked
        ' ambiente, or the first zona of a picked edificio.
        xmlzona.UpdateAttribute("id", descr)
    End Sub
    Public Sub AggiornaNomeAmbiente(ByVal descr As String)
        elementSel.Nome = descr
        tvwFabbrEdifici.UpdateLayout()
        xmlambiente.UpdateAttribute("id", descr)
    End Sub
    ''' <summary>
    ''' Builds a Zona under the Zone container of xNodeEdif, creating the container when missing,
    ''' with a fresh guid and the id "Nuova zona". mFunctionXml.xmlAggiungiZona then completes it,
    ''' and an Ambiente with its own guid and the id "Nuovo ambiente" is added, so a new zona starts
    ''' with at least one ambiente.
    ''' </summary>
    Private Sub aggiungiZona(xNodeEdif As Xml, znc As Boolean)
        Dim guidZona As String = common.getGUID                            'guid della nuova zona
        Dim xmlZone As Xml = xNodeEdif.GetChildWithTag("Zone")
        If xmlZone Is Nothing Then
            xmlZone = xNodeEdif.NewChild("Zone", "")
        End If
        Dim xmlZona As Xml = xmlZone.NewChild("Zona", "")   'aggiunge una zona
        xmlZona.AddAttribute("guid", guidZona)
        xmlZona.AddAttribute("id", "Nuova zona")
        'completa le informaizoni della zona con il nuovo guid 
        mFunctionXml.xmlAggiungiZona(xmlZona, guidZona, znc)
        ' xmlAggiungiZona may already have created Ambienti; the container is reused when present
        ' and created otherwise.
        Dim xmlzonaAmb As Xml = xmlZona.GetChildWithTag("Ambienti")
        If xmlzonaAmb Is Nothing Then
            xmlzonaAmb = xmlZona.NewChild("Ambienti", "")
        End If

        Dim guidAmbiente As String = Common.getGUID  'guid del nuovo ambiente 
        Dim xmlAmb As Xml = xmlzonaAmb.NewChild("Ambiente", "") 'aggiunge un ambiente 
        xmlAmb.AddAttribute("guid", guidAmbiente)
        xmlAmb.AddAttribute("id", "Nuovo ambiente")
        mFunctionXml.xmlAggiungiAmbiente(xmlAmb, guidAmbiente)
        ' Setting these locals to Nothing only drops references. xNodeEdif is ByVal, so the
        ' caller's variable is not cleared.
        xNodeEdif = Nothing
        xmlZone = Nothing
        xmlZona = Nothing
        xmlzonaAmb = Nothing
        xmlAmb = Nothing
    End Sub
    ''' <summary>
    ''' Adds one Ambiente, with a fresh guid and the id "Nuovo ambiente", to the zona whose guid is
    ''' guidSel. It searches xmlImpiantoNC when isNC is True and xmlImpianto otherwise, and
    ''' mFunctionXml.xmlAggiungiAmbiente fills in the content.
    ''' </summary>
    Private Sub aggiungiAmbiente(guidSel As String, ByVal isNC As Boolean)
        ' Callers pass the guid of a zona row, which the tree built from this same XML.
        Dim xmlTmp As Xml = getElementoSelezionato(guidSel, tipoSelTvw.zona, isNC)
        Dim guidAmbiente As String = common.getGUID  'guid del nuovo ambiente 
        Dim xAmbs As Xml = xmlTmp.GetChildWithTag("Ambienti")
        If xAmbs Is Nothing Then
            xAmbs = xmlTmp.NewChild("Ambienti", "")
        End If
        Dim xmlAmb As Xml = xAmbs.NewChild("Ambiente", "") 'aggiunge un ambiente 
        xmlAmb.AddAttribute("guid", guidAmbiente)
        xmlAmb.AddAttribute("id", "Nuovo ambiente")
        mFunctionXml.xmlAggiungiAmbiente(xmlAmb, guidAmbiente)
        xmlTmp = Nothing
        xAmbs = Nothing
        xmlAmb = Nothing
    End Sub

#Region "gestione scheda figli"

    ''' <summary>
    ''' tipoSel and figlioSel carry the tab choice from one selection to the next. figlioSel is the
    ''' code of the scheda last requested, and tipoSel is the kind of item it belonged to.
    ''' </summary>
    Dim tipoSel As Integer = 0
    Dim figlioSel As String = ""
    ''' <summary>
    ''' Replaces the content of gridScheda with the scheda named by tipoFiglio, bound to xNodeSel.
    ''' Each case builds a new control, sets its node, swaps it in and raises the title, and the
    ''' general schede also wire Rinomina to an AggiornaNome method. An unknown code leaves the
    ''' current scheda and uc1 in place. A Nothing xNodeSel or EDIGENNC clears both.
    ''' </summary>
    Public Sub caricaUcFiglio(tipoFiglio As String)

        ' figlioSel is stored before the Nothing check, so the requested tab survives a selection
        ' that has no XML node and is reused by the next selection of the same kind.
        figlioSel = tipoFiglio
        If Not xNodeSel Is Nothing Then
            Select Case tipoFiglio
                Case "EDIGEN"
                    Dim uc As New ucEdificioGenerale
                    ' uc1 is cleared before the new scheda is set up, so if that setup throws, uc1
                    ' is Nothing rather than pointing at the previous scheda.
                    uc1 = Nothing         'svuota la variabile uc1
                    uc.xmlEdificio = xNodeSel
                    uc.LeggiFabbricato()
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Edificio : Generale")
                    AddHandler uc.Rinomina, AddressOf AggiornaNomeEdificio
                    uc1 = uc
                Case "EDIATE"
                    Dim uc As New ucApportiInterni
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Edificio : Apporti termici interni")
                    uc1 = uc
                Case "EDIFAB"
                    Dim uc As New ucFabbisognoAcs
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Edificio : Fabbisogno ACS")
                    uc1 = uc
                Case "ZONGEN"
                    Dim uc As New ucZonaGenerale
                    ' ucZonaGenerale serves both trees: bZonaClimatizzata is True for ZONGEN and
                    ' False for ZONGENNC.
                    uc.bZonaClimatizzata = True
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Zona : Generale")
                    AddHandler uc.Rinomina, AddressOf AggiornaNomeZona
                    uc1 = uc
                Case "ZONCTE"
                    Dim uc As New ucCapacitaTermica
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Zona : Capacità termica")
                    uc1 = uc
                Case "ZONVEN"
                    Dim uc As New ucVentilazione
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    ' ucVentilazione is shared by zona and ambiente: Ventilazione_Locale is False
                    ' for ZONVEN and True for AMBVEN.
                    uc.Ventilazione_Locale = False
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Zona : Ventilazione")
                    uc1 = uc
                Case "ZONATE"
                    Dim uc As New ucApportiInterni
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Zona : Apporti termici interni")
                    uc1 = uc
                Case "ZONFAB"
                    Dim uc As New ucFabbisognoAcs
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Zona : Fabbisogno ACS")
                    uc1 = uc
                Case "AMBGEN"
                    Dim uc As New ucAmbienteGenerale
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    AddHandler uc.Rinomina, AddressOf AggiornaNomeAmbiente
                    RaiseEvent titolizza("Ambiente : Generale")
                    uc1 = uc
                Case "AMBILL"
                    Dim uc As New ucIlluminazione
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Ambiente : Illuminazione")
                    uc1 = uc
                Case "AMBATE"
                    Dim uc As New ucApportiInterniDinamico
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Ambiente : Apporti termici (dinamico)")
                    uc1 = uc
                Case "AMBTRS"
                    Dim uc As New ucTrasmissione
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Ambiente : Trasmissione")
                    uc1 = uc
                Case "AMBVEN"
                    Dim uc As New ucVentilazione
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    uc.Ventilazione_Locale = True
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Ambiente : Ventilazione")
                    uc1 = uc
                ' EDIGENNC shows no scheda, so uc1 stays Nothing and Salva, Applica and Azzera do
                ' nothing for that selection.
                Case "EDIGENNC"
                    uc1 = Nothing
                    gridScheda.Children.Clear()
                Case "ZONGENNC"
                    Dim uc As New ucZonaGenerale
                    uc.bZonaClimatizzata = False
                    uc1 = Nothing
                    uc.xmlElemento = xNodeSel
                    gridScheda.Children.Clear()
                    gridScheda.Children.Add(uc)
                    RaiseEvent titolizza("Zona : Generale")
                    AddHandler uc.Rinomina, AddressOf AggiornaNomeZona
                    uc1 = uc
            End Select
        Else
            uc1 = Nothing         'svuota la variabile uc1
            gridScheda.Children.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds elencoEdifici from xmlImpianto. Each Edificio whose guid is not "1000" becomes an
    ''' edificioFabbricato, its Zone/Zona children become zonaFabbricato, and their
    ''' Ambienti/Ambiente children become ambienteFabbricato, with names read from the id
    ''' attributes.
    ''' </summary>
    Public Sub caricaEdifici()
        Dim xmlEdif As Xml
        Dim xmlZone As Xml
        Dim xmlZona As Xml
        Dim xmlAmbs As Xml
        Dim xmlAmb As Xml
        Dim oedif As edificioFabbricato
        Dim ozona As zonaFabbricato
        Dim oamb As ambienteFabbricato
        Dim i As Integer = 0
        ' ItemsSource is detached before the collection is cleared and refilled. It stays Nothing,
        ' leaving the tree empty, when xmlImpianto is missing or has no children, and
        ' elencoEdifici is then not cleared.
        tvwFabbrEdifici.ItemsSource = Nothing
        If xmlImpianto IsNot Nothing AndAlso xmlImpianto.NumChildren > 0 Then
            elencoEdifici.Clear()

            'Prende il 1 figlio
            If xmlImpianto.Tag = "Edificio" Then
                ' The walk starts at xmlImpianto when it is itself an Edificio, or at its first
                ' Edificio child otherwise, and continues through NextSibling.
                xmlEdif = xmlImpianto
            Else : xmlEdif = xmlImpianto.GetChildWithTag("Edificio")
            End If
            If xmlEdif IsNot Nothing Then
                Do Until xmlEdif Is Nothing

                    ' Edificio nodes with guid "1000" are skipped here; caricaZNC lists only
                    ' those.
                    If xmlEdif.GetAttrValue("guid") <> "1000" Then

                        oedif = New edificioFabbricato(xmlEdif.GetAttrValue("id"))    '<< name
                        oedif.sGuid = xmlEdif.GetAttrValue("guid")
                        oedif.ColoreV = "Black"
                        oedif.ImageV = "OfficeBuilding"
                        oedif.IsExpanded = True
                        ' i counts every Edificio visited, skipped ones included, so only the
                        ' first node walked can be preselected. Example: if the first Edificio has
                        ' guid "1000", it takes i 0 and is skipped, the next gets i 1, and nothing
                        ' is selected.
                        If i = 0 Then oedif.IsSelected = True

                        oedif.Zone.Clear()
                        'carica le Zone

                        xmlZone = xmlEdif.GetChildWithTag("Zone")
                        If xmlZone IsNot Nothing Then
                            xmlZona = xmlZone.FirstChild
                            Do Until xmlZona Is Nothing
                                ozona = New zonaFabbricato(xmlZona.GetAttrValue("id"))
                                ozona.sGuid = xmlZona.GetAttrValue("guid")
                                ozona.ImageV = "FloorPlan"
                                ozona.ColoreV = "Blue"
                                ozona.IsExpanded = True

                                ozona.Ambienti.Clear()
                                oedif.Zone.Add(ozona)
                                'Carica gli Ambienti
                                xmlAmbs = xmlZona.GetChildWithTag("Ambienti")
                                If xmlAmbs IsNot Nothing Then
                                    xmlAmb = xmlAmbs.FirstChild
                                    Do Until xmlAmb Is Nothing
                                        oamb = New ambienteFabbricato(xmlAmb.GetAttrValue("id"))
                                        oamb.sGuid = xmlAmb.GetAttrValue("guid")
                                        oamb.ImageV = "SquareOutline"
                                        oamb.ColoreV = "Orange"
                                        ozona.Ambienti.Add(oamb)
                                        xmlAmb = xmlAmb.NextSibling
                                    Loop
                                End If
                                xmlZona = xmlZona.NextSibling
                            Loop
                        End If
                        elencoEdifici.Add(oedif)

                    End If
                    i = i + 1
                    xmlEdif = xmlEdif.NextSibling

                Loop
                tvwFabbrEdifici.ItemsSource = elencoEdifici
            End If
        End If
        xmlEdif = Nothing
        xmlZone = Nothing
        xmlZona = Nothing
        xmlAmbs = Nothing
        xmlAmb = Nothing
    End Sub
    ''' <summary>
    ''' Performs the same rebuild as caricaEdifici for tvwFabbrZNC, from xmlImpiantoNC. It keeps
    ''' only Edificio nodes whose guid is "1000", uses the Stairs image, and preselects nothing.
    ''' </summary>
    Public Sub caricaZNC()
        tvwFabbrZNC.ItemsSource = Nothing
        Dim xmlEdif As Xml
        Dim xmlZone As Xml
        Dim xmlZona As Xml
        Dim xmlAmbs As Xml
        Dim xmlAmb As Xml
        If xmlImpiantoNC IsNot Nothing AndAlso xmlImpiantoNC.NumChildren > 0 Then
            elencoZNC.Clear()

            'Prende il 1 figlio
            If xmlImpiantoNC.Tag = "Edificio" Then
                xmlEdif = xmlImpiantoNC
            Else : xmlEdif = xmlImpiantoNC.GetChildWithTag("Edificio")
            End If
            If xmlEdif IsNot Nothing Then
                Do Until xmlEdif Is Nothing
                    If xmlEdif.GetAttrValue("guid") = "1000" Then
                        Dim oedif As New edificioFabbricato(xmlEdif.GetAttrValue("id"))    '<< name
                        oedif.sGuid = xmlEdif.GetAttrValue("guid")
                        oedif.ColoreV = "Black"
                        oedif.ImageV = "Stairs"
                        oedif.IsExpanded = True
                        oedif.IsSelected = False

                        oedif.Zone.Clear()
                        'carica le Zone
                        xmlZone = xmlEdif.GetChildWithTag("Zone")
                        If xmlZone IsNot Nothing Then
                            xmlZona = xmlZone.FirstChild
                            Do Until xmlZona Is Nothing
                                Dim ozona As New zonaFabbricato(xmlZona.GetAttrValue("id"))
                                ozona.sGuid = xmlZona.GetAttrValue("guid")
                                ozona.ImageV = "FloorPlan"
                                ozona.ColoreV = "Blue"
                                ozona.IsExpanded = True

                                ozona.Ambienti.Clear()
                                oedif.Zone.Add(ozona)
                                'Carica gli Ambienti
                                xmlAmbs = xmlZona.GetChildWithTag("Ambienti")
                                If xmlAmbs IsNot Nothing Then
                                    xmlAmb = xmlAmbs.FirstChild
                                    Do Until xmlAmb Is Nothing
                                        Dim oamb As New ambienteFabbricato(xmlAmb.GetAttrValue("id"))
                                        oamb.sGuid = xmlAmb.GetAttrValue("guid")
                                        oamb.ImageV = "SquareOutline"
                                        oamb.ColoreV = "Orange"
                                        ozona.Ambienti.Add(oamb)
                                        xmlAmb = xmlAmb.NextSibling
                                    Loop
                                End If
                                xmlZona = xmlZona.NextSibling
                            Loop
                        End If
                        elencoZNC.Add(oedif)
                    End If
                    xmlEdif = xmlEdif.NextSibling
                Loop
                tvwFabbrZNC.ItemsSource = elencoZNC
            End If
        End If
        xmlEdif = Nothing
        xmlZone = Nothing
        xmlZona = Nothing
        xmlAmbs = Nothing
        xmlAmb = Nothing
    End Sub
#End Region

#Region "procedure"

    ''' <summary>
    ''' Sets the tvwFabbrEdifici buttons from tipoTvwEdifici. An edificio allows add and paste of a
    ''' zona. A zona allows add, copy, paste of an ambiente, duplicate, orient and delete. An
    ''' ambiente allows everything except add and paste. With no selection every button is disabled;
    ''' with a selection but tipo nullo they keep their previous state.
    ''' </summary>
    Private Sub pulsantiEdif()
        If tvwFabbrEdifici.SelectedItem Is Nothing Then
            btnAggEdif.IsEnabled = False
            btnCopiaEdif.IsEnabled = False
            btnIncolEdif.IsEnabled = False
            btnDuplEdif.IsEnabled = False
            btnOrientaEdif.IsEnabled = False
            btnElimEdif.IsEnabled = False
        Else
            Select Case tipoTvwEdifici
                Case tipoSelTvw.edificio
                    btnAggEdif.IsEnabled = True
                    btnAggEdif.ToolTip = "Aggiungi una Zona"
                    btnCopiaEdif.IsEnabled = False
                    ' Example: after a zona is copied in this tree (bCopiaAttiva True, tvwOrigine
                    ' 1, tipoCopia zona), selecting an edificio enables paste. The same copy
                    ' leaves paste disabled on a zona, and a copy from tvwFabbrZNC (tvwOrigine 2)
                    ' never enables it here.
                    If bCopiaAttiva And tvwOrigine = 1 Then
                        If tipoCopia = tipoSelTvw.zona Then
                            btnIncolEdif.IsEnabled = True
                            btnIncolEdif.ToolTip = "Incolla la Zona"
                        Else : btnIncolEdif.IsEnabled = False
                        End If
                    Else : btnIncolEdif.IsEnabled = False
                    End If
                    btnDuplEdif.IsEnabled = False
                    btnOrientaEdif.IsEnabled = False
                    btnElimEdif.IsEnabled = False
                Case tipoSelTvw.zona
                    btnAggEdif.IsEnabled = True
                    btnAggEdif.ToolTip = "Aggiungi un Ambiente"
                    btnCopiaEdif.IsEnabled = True
                    btnCopiaEdif.ToolTip = "Copia la Zona"
                    If bCopiaAttiva And tvwOrigine = 1 Then
                        If tipoCopia = tipoSelTvw.ambiente Then
                            btnIncolEdif.IsEnabled = True
                            btnIncolEdif.ToolTip = "Incolla l'Ambiente"
                        Else : btnIncolEdif.IsEnabled = False
                        End If
                    Else : btnIncolEdif.IsEnabled = False
                    End If
                    btnDuplEdif.IsEnabled = True
                    btnDuplEdif.ToolTip = "Duplica la Zona"
                    btnOrientaEdif.IsEnabled = True
                    btnOrientaEdif.ToolTip = "Cambia orientamento Zona"
                    btnElimEdif.IsEnabled = True
                    btnElimEdif.ToolTip = "Elimina la Zona"
                Case tipoSelTvw.ambiente
                    btnAggEdif.IsEnabled = False
                    btnCopiaEdif.IsEnabled = True
                    btnCopiaEdif.ToolTip = "Copia l'Ambiente"
                    btnIncolEdif.IsEnabled = False
                    btnDuplEdif.IsEnabled = True
                    btnDuplEdif.ToolTip = "Duplica l'Ambiente"
                    btnOrientaEdif.IsEnabled = True
                    btnOrientaEdif.ToolTip = "Cambia orientamento Ambiente"
                    btnElimEdif.IsEnabled = True
                    btnElimEdif.ToolTip = "Elimina l'Ambiente"
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Applies the same enablement rules to tvwFabbrZNC, with paste requiring tvwOrigine 2.
    ''' </summary>
    Private Sub pulsantiZNC()
        If tvwFabbrZNC.SelectedItem Is Nothing Then
            btnAggZNC.IsEnabled = False
            btnCopiaZNC.IsEnabled = False
            btnIncolZNC.IsEnabled = False
            btnDuplZNC.IsEnabled = False
            btnOrientaZNC.IsEnabled = False
            btnElimZNC.IsEnabled = False
        Else
            Select Case tipoTvwZNC
                Case tipoSelTvw.edificio
                    btnAggZNC.IsEnabled = True
                    btnAggZNC.ToolTip = "Aggiungi una Zona"
                    btnCopiaZNC.IsEnabled = False
                    If bCopiaAttiva And tvwOrigine = 2 Then
                        If tipoCopia = tipoSelTvw.zona Then
                            btnIncolZNC.IsEnabled = True
                            btnIncolZNC.ToolTip = "Incolla la Zona"
                        Else : btnIncolZNC.IsEnabled = False
                        End If
                    Else : btnIncolZNC.IsEnabled = False
                    End If
                    btnDuplZNC.IsEnabled = False
                    btnOrientaZNC.IsEnabled = False
                    btnElimZNC.IsEnabled = False
                Case tipoSelTvw.zona
                    btnAggZNC.IsEnabled = True
                    btnAggZNC.ToolTip = "Aggiungi un Ambiente"
                    btnCopiaZNC.IsEnabled = True
                    btnCopiaZNC.ToolTip = "Copia la Zona"
                    If bCopiaAttiva And tvwOrigine = 2 Then
                        If tipoCopia = tipoSelTvw.ambiente Then
                            btnIncolZNC.IsEnabled = True
                            btnIncolZNC.ToolTip = "Incolla l'Ambiente"
                        Else : btnIncolZNC.IsEnabled = False
                        End If
                    Else : btnIncolZNC.IsEnabled = False
                    End If
                    btnDuplZNC.IsEnabled = True
                    btnDuplZNC.ToolTip = "Duplica la Zona"
                    btnOrientaZNC.IsEnabled = True
                    btnOrientaZNC.ToolTip = "Cambia orientamento Zona"
                    btnElimZNC.IsEnabled = True
                    btnElimZNC.ToolTip = "Elimina la Zona"
                Case tipoSelTvw.ambiente
                    btnAggZNC.IsEnabled = False
                    btnCopiaZNC.IsEnabled = True
                    btnCopiaZNC.ToolTip = "Copia l'Ambiente"
                    btnIncolZNC.IsEnabled = False
                    btnDuplZNC.IsEnabled = True
                    btnDuplZNC.ToolTip = "Duplica l'Ambiente"
                    btnOrientaZNC.IsEnabled = True
                    btnOrientaZNC.ToolTip = "Cambia orientamento Ambiente"
                    btnElimZNC.IsEnabled = True
                    btnElimZNC.ToolTip = "Elimina l'Ambiente"
            End Select
        End If
    End Sub
    'Elimina il candeggio di un elemento del treeview selezionato
    Private Sub unselectTreeViewItem(ByVal pTreeView As TreeView)
        ' Clears the highlight in pTreeView. A TreeViewItem selection is cleared directly, and a
        ' bound item has its own IsSelected reset, matched by the same type-name strings the
        ' selection handlers use. Any other item stays selected.
        If pTreeView.SelectedItem IsNot Nothing Then
            If TypeOf (pTreeView.SelectedItem) Is TreeViewItem Then
                TryCast(pTreeView.SelectedItem, System.Windows.Controls.TreeViewItem).IsSelected = False
            Else
                Select Case pTreeView.SelectedItem.ToString
                    Case "IXDEZA.EdificioFabbricato"
                        CType(pTreeView.SelectedItem, edificioFabbricato).IsSelected = False
                    Case "IXDEZA.ZonaFabbricato"
                        CType(pTreeView.SelectedItem, zonaFabbricato).IsSelected = False
                    Case "IXDEZA.AmbienteFabbricato"
                        CType(pTreeView.SelectedItem, ambienteFabbricato).IsSelected = False
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the XML node of a zona or ambiente by guid, in xmlImpiantoNC when isNC is True and in
    ''' xmlImpianto otherwise. It walks the Edificio siblings and their Zone/Zona children, plus
    ''' each zona's Ambienti/Ambiente children for an ambiente.
    ''' </summary>
    Private Function getElementoSelezionato(sGuid As String, tipo As tipoSelTvw, isNC As Boolean) As Xml
        Dim xmlIC As Xml
        Dim xmlRisp As Xml
        Dim xmlEdif As Xml
        Dim xmlZone As Xml
        Dim xmlAmbs As Xml

        If isNC Then
            xmlIC = xmlImpiantoNC
        Else
            xmlIC = xmlImpianto
            ' Only the xmlImpianto branch seeds the result. With isNC False, a kind other than
            ' zona or ambiente, or a guid that is not found, returns xmlImpianto, which is what
            ' the edificio selection receives; with isNC True the result is Nothing.
            xmlRisp = xmlImpianto
        End If
        Select Case tipo
            Case tipoSelTvw.zona
                If Not xmlIC Is Nothing Then
                    If xmlIC.Tag = "Edificio" Then : xmlEdif = xmlIC : Else : xmlEdif = xmlIC.GetChildWithTag("Edificio") : End If
                    If Not xmlEdif Is Nothing Then
                        Do Until xmlEdif Is Nothing
                            xmlZone = xmlEdif.GetChildWithTag("Zone")
                            If Not xmlZone Is Nothing Then
                                Dim xmlZona As Xml = xmlZone.FirstChild

                                Do Until xmlZona Is Nothing
                                    If xmlZona.GetAttrValue("guid") = sGuid Then
                                        xmlRisp = xmlZona
                                        ' Exit Do leaves only the innermost loop, and the outer
                                        ' walk continues through the remaining nodes. If a guid
                                        ' occurs more than once, the last occurrence walked is
                                        ' returned.
                                        Exit Do
                                    End If
                                    xmlZona = xmlZona.NextSibling
                                Loop
                            End If
                            xmlEdif = xmlEdif.NextSibling
                        Loop
                    End If
                End If
            Case tipoSelTvw.ambiente
                If Not xmlIC Is Nothing Then

                    If xmlIC.Tag = "Edificio" Then : xmlEdif = xmlIC : Else : xmlEdif = xmlIC.GetChildWithTag("Edificio") : End If
                    If Not xmlEdif Is Nothing Then
                        Do Until xmlEdif Is Nothing
                            xmlZone = xmlEdif.GetChildWithTag("Zone")
                            If Not xmlZone Is Nothing Then
                                Dim xmlZona As Xml = xmlZone.FirstChild

                                Do Until xmlZona Is Nothing
                                    xmlAmbs = xmlZona.GetChildWithTag("Ambienti")

                                    If Not xmlAmbs Is Nothing Then
                                        Dim xmlAmb As Xml = xmlAmbs.FirstChild
                                        Do Until xmlAmb Is Nothing
                                            If xmlAmb.GetAttrValue("guid") = sGuid Then
                                                xmlRisp = xmlAmb
                                                Exit Do
                                            End If
                                            xmlAmb = xmlAmb.NextSibling
                                        Loop
                                    End If

                                    xmlZona = xmlZona.NextSibling
                                Loop
                            End If
                            xmlEdif = xmlEdif.NextSibling
                        Loop
                    End If
                End If
        End Select
        xmlEdif = Nothing
        xmlZone = Nothing
        xmlAmbs = Nothing
        xmlIC = Nothing
        Return xmlRisp
    End Function

    ''' <summary>
    ''' Returns the node one level up from a guid: the Edificio that holds a zona, or the Zona that
    ''' holds an ambiente, in xmlImpiantoNC or xmlImpianto as isNC says. Nothing is seeded here, so
    ''' an unknown guid or tipo edificio returns Nothing.
    ''' </summary>
    Private Function getPadreElemSelezionato(sGuid As String, tipoFiglio As tipoSelTvw, isNC As Boolean) As Xml
        Dim xmlIC As Xml
        Dim xmlRisp As Xml
        Dim xmlEdif As Xml
        Dim xmlZone As Xml
        Dim xmlAmbs As Xml

        If isNC Then
            xmlIC = xmlImpiantoNC
        Else
            xmlIC = xmlImpianto
        End If
        Select Case tipoFiglio
            Case tipoSelTvw.zona
                If Not xmlIC Is Nothing Then
                    If xmlIC.Tag = "Edificio" Then : xmlEdif = xmlIC : Else : xmlEdif = xmlIC.GetChildWithTag("Edificio") : End If
                    If Not xmlEdif Is Nothing Then
                        Do Until xmlEdif Is Nothing
                            xmlZone = xmlEdif.GetChildWithTag("Zone")
                            If Not xmlZone Is Nothing Then
                                Dim xmlZona As Xml = xmlZone.FirstChild
                                Do Until xmlZona Is Nothing
                                    If xmlZona.GetAttrValue("guid") = sGuid Then
                                        ' The Edificio being walked is returned, not its Zone
                                        ' container, which is why callers look up Zone again on
                                        ' the result.
                                        xmlRisp = xmlEdif
                                        Exit Do
                                    End If
                                    xmlZona = xmlZona.NextSibling
                                Loop
                            End If
                            xmlEdif = xmlEdif.NextSibling
                        Loop
                    End If
                End If
            Case tipoSelTvw.ambiente
                If Not xmlIC Is Nothing Then
                    If xmlIC.Tag = "Edificio" Then : xmlEdif = xmlIC : Else : xmlEdif = xmlIC.GetChildWithTag("Edificio") : End If
                    If Not xmlEdif Is Nothing Then
                        Do Until xmlEdif Is Nothing
                            xmlZone = xmlEdif.GetChildWithTag("Zone")
                            If Not xmlZone Is Nothing Then
                                Dim xmlZona As Xml = xmlZone.FirstChild
                                Do Until xmlZona Is Nothing
                                    xmlAmbs = xmlZona.GetChildWithTag("Ambienti")
                                    If Not xmlAmbs Is Nothing Then
                                        Dim xmlAmb As Xml = xmlAmbs.FirstChild
                                        Do Until xmlAmb Is Nothing
                                            If xmlAmb.GetAttrValue("guid") = sGuid Then
                                                xmlRisp = xmlZona
                                                Exit Do
                                            End If
                                            xmlAmb = xmlAmb.NextSibling
                                        Loop
                                    End If
                                    xmlZona = xmlZona.NextSibling
                                Loop
                            End If
                            xmlEdif = xmlEdif.NextSibling
                        Loop
                    End If
                End If
            Case tipoSelTvw.edificio
        End Select
        xmlEdif = Nothing
        xmlZone = Nothing
        xmlAmbs = Nothing
        xmlIC = Nothing
        Return xmlRisp
    End Function

    'ritorna il primo figlio dell'elemento identificato dalla guid e il tipo
    Private Function getPrimoFiglioElem(sGuid As String, tipoElem As tipoSelTvw, isNC As Boolean) As Xml
        ' Returns the first Zona of the Edificio whose guid is sGuid, or the first Ambiente of the
        ' Zona whose guid is sGuid. Tipo ambiente, a missing container or an unknown guid gives
        ' Nothing.
        Dim xmlIC As Xml
        Dim xmlRisp As Xml
        Dim xmlEdif As Xml
        Dim xmlZone As Xml
        Dim xmlZona As Xml

        If isNC Then
            xmlIC = xmlImpiantoNC
        Else
            xmlIC = xmlImpianto
        End If
        Select Case tipoElem
            Case tipoSelTvw.edificio
                If Not xmlIC Is Nothing AndAlso xmlIC.NumChildren > 0 Then
                    If xmlIC.Tag = "Edificio" Then : xmlEdif = xmlIC : Else : xmlEdif = xmlIC.GetChildWithTag("Edificio") : End If
                    If Not xmlEdif Is Nothing Then
                        Do Until xmlEdif Is Nothing
                            If xmlEdif.GetAttrValue("guid") = sGuid Then
                                xmlZone = xmlEdif.GetChildWithTag("Zone")
                                ' An Edificio without Zone ends the whole walk, because this Exit
                                ' Do belongs to the edificio loop.
                                If xmlZone Is Nothing Then Exit Do
                                xmlRisp = xmlZone.FirstChild
                                Exit Do
                            End If
                            xmlEdif = xmlEdif.NextSibling
                        Loop
                    End If
                End If
            Case tipoSelTvw.zona
                If Not xmlIC Is Nothing Then
                    If xmlIC.Tag = "Edificio" Then : xmlEdif = xmlIC : Else : xmlEdif = xmlIC.GetChildWithTag("Edificio") : End If
                    If Not xmlEdif Is Nothing Then
                        Do Until xmlEdif Is Nothing
                            xmlZone = xmlEdif.GetChildWithTag("Zone")
                            If Not xmlZone Is Nothing Then
                                xmlZona = xmlZone.FirstChild
                                Do Until xmlZona Is Nothing
                                    If xmlZona.GetAttrValue("guid") = sGuid Then
                                        ' xmlZone is reused to hold the zona's Ambienti container.
                                        ' The Exit Do leaves only the zona loop, and the edificio
                                        ' walk continues.
                                        xmlZone = xmlZona.GetChildWithTag("Ambienti")
                                        If xmlZone Is Nothing Then Exit Do
                                        xmlRisp = xmlZone.FirstChild
                                        Exit Do
                                    End If
                                    xmlZona = xmlZona.NextSibling
                                Loop
                            End If
                            xmlEdif = xmlEdif.NextSibling
                        Loop
                    End If
                End If
            Case tipoSelTvw.ambiente
        End Select
        xmlEdif = Nothing
        xmlZone = Nothing
        xmlZona = Nothing
        xmlIC = Nothing
        Return xmlRisp
    End Function

    'Aggiorna i guid di un gruppo di ambienti (spazi)passato in input
    Private Sub aggiornaGUIDAmbienti(xmlZona As Xml)
        ' Renews the guids inside a cloned zona. Each Ambiente under its Ambienti gets a fresh
        ' guid, and so does every Elemento reached through the five Elementi groups in the array.
        ' Callers run it on the detached clone before attaching it, so the source zona keeps its
        ' guids.
        Dim xmlAmb As Xml
        Dim xmlAmbs As Xml
        If Not xmlZona Is Nothing Then
            xmlAmbs = xmlZona.GetChildWithTag("Ambienti")
            If Not xmlAmbs Is Nothing Then
                xmlAmb = xmlAmbs.FirstChild
                Do Until xmlAmb Is Nothing 'aggiorna i guid degli ambienti dentro la zona
                    xmlAmb.UpdateAttribute("guid", common.getGUID)
                    Dim ArrAmbienti = {"Esterno", "Non_Climatizzato", "Climatizzato", "Terreno", "Serra_Solare"}
                    Dim xMuri As Xml
                    For i As Integer = 0 To 4
                        ' XMLPointerToPath follows the |-separated tag path from xmlAmb. The loop
                        ' then walks the node it returns and that node's following siblings, and a
                        ' Nothing result skips the group.
                        xMuri = mFunctionXml.XMLPointerToPath(xmlAmb, "Elementi|" & ArrAmbienti(i) & "|Elemento")
                        Do Until xMuri Is Nothing
                            xMuri.UpdateAttribute("guid", common.getGUID)
                            xMuri = xMuri.NextSibling
                        Loop
                    Next
                    xmlAmb = xmlAmb.NextSibling
                Loop
            End If
        End If
        xmlAmbs = Nothing
        xmlAmb = Nothing
    End Sub

    ''' <summary>
    ''' Forwards Salva by late binding to the scheda in uc1 and does nothing when no scheda is
    ''' loaded. After the save, nascondiTabs is raised when an edificio is selected in
    ''' tvwFabbrEdifici; zona and ambiente selections raise nothing.
    ''' </summary>
    Public Sub Salva()
        If Not uc1 Is Nothing Then
            uc1.Salva()
            Select Case tipoTvwEdifici
                Case tipoSelTvw.edificio
                    RaiseEvent nascondiTabs(Me, EventArgs.Empty)
                Case tipoSelTvw.zona
                Case tipoSelTvw.ambiente
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Applica and Azzera are forwarded the same way, with no event raised. Because the call is
    ''' late-bound, the member must exist on the loaded scheda or the call fails at run time.
    ''' </summary>
    Public Sub Applica()
        If Not uc1 Is Nothing Then
            uc1.Applica()
        End If
    End Sub
    Public Sub Azzera()
        If Not uc1 Is Nothing Then
            uc1.Azzera()
        End If
    End Sub
#End Region

End Class
