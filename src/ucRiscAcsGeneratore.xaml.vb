' Edits the list of heat generators stored as Sottosistema children of a Generazione node under
' Riscaldamento_ACS in a shared Chilkat XML tree, and mirrors them in listGeneratori, which feeds
' lstGen. Loaded finds or creates that node, and CaricaDati builds one list entry per child. Each
' add, duplicate, move, delete or import then changes the list and the XML together, and the guid
' attribute pairs each entry with its node. Selecting an entry fills the calculation-specification
' combo, and the chosen option loads a type-specific child control into grdFiglio; Salva asks that
' child to Applica, rewrites the node through SalvaXMLGeneratore and reloads the list. Option
' Compare Text makes every string comparison here case-insensitive, including the Tipo cases, tag
' checks and guid matches.
Option Compare Text
Imports Chilkat
Imports System.IO

Public Class ucRiscAcsGeneratore
    ''' <summary>
    ''' Starts as the node handed in by the caller; Loaded and SalvaXMLGeneratore move it down to
    ''' the Riscaldamento_ACS node, so after loading it no longer points at the node that was given.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Child editor currently shown in grdFiglio; it is typed Object, so xmlGenera, Applica, Salva
    ''' and Azzera are resolved late-bound at run time. It is Nothing when no editor is loaded.
    ''' </summary>
    Public ucGen As Object
    ''' <summary>
    ''' Selected list entry; it is cleared and set together with xNodeSel in
    ''' lstGen_SelectionChanged, and the two stay paired through the guid.
    ''' </summary>
    Private elementSel As IXDEZA.Generatore
    ''' <summary>
    ''' xmlGenerazioni holds the generator nodes as children; xNodeSel is the child whose guid
    ''' attribute matches elementSel.sGuid.
    ''' </summary>
    Private xmlGenerazioni As Chilkat.Xml, xNodeSel As Chilkat.Xml
    ''' <summary>
    ''' Downloaded catalogue document; it exists only while btnImporta_Click runs and is handed to
    ''' child editors only while bImporta is True.
    ''' </summary>
    Dim xmlImport As Chilkat.Xml
    ''' <summary>
    ''' Holds only children whose Tipo|Codice is not 1 or 2, so list positions and XML child
    ''' positions can differ.
    ''' </summary>
    Dim listGeneratori As New List(Of IXDEZA.Generatore)
    ''' <summary>
    ''' True only during an import; while set, DatiElemento keeps the combo selection,
    ''' SalvaXMLGeneratore writes Specifica_Tecnica_Calcolo from codSpecifica, and CaricaUcFiglio
    ''' passes xmlImport to the editor.
    ''' </summary>
    Dim bImporta As Boolean
#Region " EVENTI GENERALI "
    Private Sub ucRiscAcsGeneratore_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        bImporta = False
        If xmlElemento IsNot Nothing Then
            ' If a Riscaldamento_ACS child exists, descend into it and make sure it has a
            ' Generazione child, then publish that node through the shared xmlRiscAcs_Generazione.
            If xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then 'esistono generazioni
                xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
                If xmlElemento IsNot Nothing Then
                    xmlGenerazioni = xmlElemento.GetChildWithTag("Generazione")
                    If xmlGenerazioni Is Nothing Then
                        'crea un nodo generazioni
                        xmlGenerazioni = xmlElemento.NewChild("Generazione", "")
                    End If
                    xmlRiscAcs_Generazione = xmlGenerazioni
                End If
            ElseIf xmlElemento.Tag <> "Riscaldamento_ACS" Then 'non ci sono generazioni: crea nodo
                xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
                xmlGenerazioni = xmlElemento.NewChild("Generazione", "")
                xmlRiscAcs_Generazione = xmlGenerazioni
            End If
        End If
        ' Details stay hidden until a selection exists; setting SelectedIndex to 0 below raises
        ' SelectionChanged, which fills and shows the panel for the first generator.
        panDati.Visibility = Windows.Visibility.Collapsed
        ' The list must be filled before it becomes the ItemsSource, because List(Of T) raises no
        ' change notifications.
        CaricaDati()
        lstGen.ItemsSource = listGeneratori
        If lstGen.Items.Count > 0 Then lstGen.SelectedIndex = 0
        CaricoCircuitiP()
        ' Runs last so the button state reflects the selection made above.
        gestPulsanti()
    End Sub
    ''' <summary>
    ''' Copies the selected generator: the XML node is copied whole through its text, then given a
    ''' fresh guid and appended as the last Generazione child, and a matching list entry is appended
    ''' too.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnDuplica.Click
        If elementSel IsNot Nothing And xmlGenerazioni IsNot Nothing Then
            Dim generaSel As New Generatore
            Dim xmlAct As Chilkat.Xml = getElementoSelezionato(elementSel.sGuid)
            Dim xmlNuovo As New Chilkat.Xml
            Dim sguid As String
            ' Loading the serialized text builds a separate tree, so later edits to the copy leave
            ' the original node unchanged.
            xmlNuovo.LoadXml(xmlAct.GetXml)
            generaSel.Descrizione = elementSel.Descrizione
            generaSel.Tipo = elementSel.Tipo
            generaSel.ImageV = elementSel.ImageV
            generaSel.ColoreV = elementSel.ColoreV
            generaSel.bRisc = elementSel.bRisc
            generaSel.bAcs = elementSel.bAcs
            sguid = getGUID()
            generaSel.sGuid = sguid
            ' Without the new guid, getElementoSelezionato would return the original node for the
            ' copy, because it takes the first match.
            xmlNuovo.UpdateAttribute("guid", sguid)
            xmlGenerazioni.AddChildTree(xmlNuovo)
            listGeneratori.Add(generaSel)
            lstGen.Items.Refresh()
            ' Selecting the last item raises SelectionChanged, which resolves the copy's node and
            ' loads its details.
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' Moves the selected entry one step up in listGeneratori and its XML node one step up among
    ''' the Generazione children.
    ''' </summary>
    Private Sub btnSpostaSu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSpostaSu.Click
        If elementSel IsNot Nothing And xmlGenerazioni IsNot Nothing Then
            SpostaElementoElenco(elementSel, -1)
            XMLSpostaTree(xNodeSel, xmlGenerazioni, -1)
        End If
    End Sub
    ''' <summary>
    ''' Same as btnSpostaSu_Click, with an offset of +1 to move the entry down.
    ''' </summary>
    Private Sub btnSpostaGiu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSpostaGiu.Click
        If elementSel IsNot Nothing And xmlGenerazioni IsNot Nothing Then
            SpostaElementoElenco(elementSel, 1)
            XMLSpostaTree(xNodeSel, xmlGenerazioni, 1)
        End If
    End Sub
    Private Sub btnElimina_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnElimina.Click
        'elimina l'elemento selezionato dalla lista
        If elementSel IsNot Nothing And xNodeSel IsNot Nothing Then
            If MsgBox("L'azione richiesta prevede la cancellazione di un elemento." & vbCrLf _
                      & "Si desidera continuare?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "IXDEZA") = MsgBoxResult.Yes Then
                ' The node is detached from the tree first, then the first list entry with the
                ' same guid is removed.
                xNodeSel.RemoveFromTree()
                For x As Integer = 0 To listGeneratori.Count - 1
                    If listGeneratori(x).sGuid = elementSel.sGuid Then
                        listGeneratori.RemoveAt(x)
                        ' RemoveAt shifts the later items, and the For bound was fixed at entry,
                        ' so continuing the loop could index past the end.
                        Exit For
                    End If
                Next
                ' Both selection fields are cleared so no handler keeps using the detached node.
                elementSel = Nothing
                xNodeSel = Nothing
                lstGen.Items.Refresh()
            End If
        End If
    End Sub
    Private Sub btnAzzera_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAzzera.Click
        'elimina tutti gli elementi
        If MsgBox("Attenzione!" & vbCrLf & "Questa operazione elimina tutti gli elementi inseriti. Continuare?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, "IXDEZA") = MsgBoxResult.Yes Then
            Dim xnodo As Chilkat.Xml
            If xmlGenerazioni IsNot Nothing Then
                ' Each next sibling is read before its node is detached. A removed node no longer
                ' leads to the rest of the children. Codes 1 and 2, which CaricaDati does not list,
                ' are kept.
                xnodo = xmlGenerazioni.FirstChild
                Do Until xnodo Is Nothing
                    Dim xnext As Chilkat.Xml = xnodo.NextSibling
                    Dim gcod As Integer = LoadNum(XMLValueFromPath(xnodo, "Tipo|Codice"))
                    If gcod <> 1 And gcod <> 2 Then xnodo.RemoveFromTree()
                    xnodo = xnext
                Loop
            End If
            xnodo = Nothing
            ' The list is rebuilt empty rather than cleared, and then bound again, because lstGen
            ' would not see in-place changes to a List(Of T).
            listGeneratori = New List(Of IXDEZA.Generatore)
            lstGen.ItemsSource = listGeneratori
            elementSel = Nothing
            xNodeSel = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Imports a catalogue generator: the user picks it in wndGeneratori, its export is downloaded
    ''' by code into a temp file, and a new entry plus node is created. While bImporta is True, the
    ''' downloaded XML reaches the child editor.
    ''' </summary>
    Private Sub btnImporta_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnImporta.Click
        'importa elementi già caricati
        Dim wndGen As New wndGeneratori
        xmlImport = Nothing
        wndGen.tipoGeneratore = 0
        If wndGen.ShowDialog Then
            If wndGen.generatoreSel IsNot Nothing Then
                Dim sCodice$ = wndGen.generatoreSel.Codice
                Dim genNew As New IXDEZA.Generatore
                ' A catalogue entry without a Guid gets a new one. Each imported generator gets its
                ' own new Guid as the pairing key, so repeated imports stay separate.
                If wndGen.generatoreSel.Guid = "" Then wndGen.generatoreSel.Guid = getGUID()
                genNew.sGuid = getGUID()
                genNew.Descrizione = wndGen.generatoreSel.Descrizione
                genNew.Tipo = wndGen.generatoreSel.Tipo
                ' Only these three catalogue types get an icon and colour here; the fossil type is
                ' rewritten to the long Tipo string that every other Select Case in this class
                ' expects.
                Select Case genNew.Tipo
                    Case "Biomassa"
                        genNew.ImageV = "PineTree"
                        genNew.ColoreV = "Green"
                    Case "Pompa di calore"
                        genNew.ImageV = "Cached"
                        genNew.ColoreV = "#CE0067"
                    Case "Combustibile fossile"
                        genNew.Tipo = "Combustibile fossile (gas metano, gasolio, ...)"
                        genNew.ImageV = "Fire"
                        genNew.ColoreV = "#875A5A"
                End Select
                genNew.bRisc = False
                genNew.bAcs = False
                Dim url As String = urlArchivi() & "Generatori/Esporta.aspx?id=1&codice=" & sCodice
                Dim fileName As String = sCodice & ".xml"
                ' The download goes into an MC folder under the user's temp path, and the folder
                ' is created on first use.
                Dim sDir As String = Path.GetTempPath & "MC\"
                If Not Directory.Exists(sDir) Then
                    Directory.CreateDirectory(sDir)
                End If
                If scaricaFile(url, sDir & fileName) Then
                    xmlImport = New Chilkat.Xml
                    xmlImport.LoadXmlFile(sDir & fileName)
                    ' A document whose content was compressed into CDATA is expanded in place
                    ' before its children are counted.
                    If xmlImport.Cdata Then xmlImport.UnzipTree()
                    ' An empty or unparsable download adds nothing; the temp file is still deleted
                    ' below.
                    If xmlImport.NumChildren > 0 Then
                        ' nSpec becomes the zero-based combo index. For example, a fossil export
                        ' with SpecificaTecnica 2 gives nSpec 2, SalvaXMLGeneratore stores Codice
                        ' 3, and DatiElemento selects index 2, the analytic method. Types not
                        ' listed keep -1, which stores Codice 0, leaves the combo at -1 and loads
                        ' no editor.
                        Dim nSpec% = -1
                        bImporta = True
                        Select Case genNew.Tipo
                            Case "Biomassa"
                                nSpec = LoadNum(XMLValueFromPath(xmlImport, "SpecificaTecnica"))
                            Case "Pompa di calore"
                                nSpec = 0
                            Case "Combustibile fossile (gas metano, gasolio, ...)"
                                nSpec = LoadNum(XMLValueFromPath(xmlImport, "SpecificaTecnica"))
                        End Select
                        ' The entry must be in the list before SalvaXMLGeneratore runs and before
                        ' the selection below, which resolves the node by guid.
                        listGeneratori.Add(genNew)
                        'salva gen in lista generazioni
                        SalvaXMLGeneratore(genNew, False, nSpec)
                        lstGen.Items.Refresh()
                        ' Selecting happens while bImporta is still True, so DatiElemento and
                        ' CaricaUcFiglio hand xmlImport to the new editor; bImporta is reset only
                        ' afterwards.
                        lstGen.SelectedIndex = lstGen.Items.Count - 1
                    End If
                    If File.Exists(sDir & fileName) Then File.Delete(sDir & fileName)
                End If
            End If
            wndGen.Close()
        End If
        bImporta = False
        ' Set on every exit of the handler, whether or not a generator was imported.
        gChanged = True
        xmlImport = Nothing
    End Sub
    ''' <summary>
    ''' Adds a blank biomass generator. The pattern is shared by all the btnAgg handlers: a new
    ''' guid, fixed description, icon and colour, no heating or hot-water use, and a skeleton node
    ''' written with completo False. With no Specifica_Tecnica_Calcolo yet, the selection leaves the
    ''' combo empty and no editor loaded.
    ''' </summary>
    Private Sub btnAggBio_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggBio.Click
        'aggiunge una generazione di bimassa 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuova Biomassa"
            genNew.Tipo = "Biomassa"
            genNew.ImageV = "PineTree"
            genNew.ColoreV = "Green"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.Items.Refresh()
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' Heat pump; its Tipo maps to code 4 in SalvaXMLGeneratore, and to the same icon and colour in
    ''' CaricaDati.
    ''' </summary>
    Private Sub btnAggPdc_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggPdc.Click
        'aggiunge una generazione di pdc 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuova Pompa di calore"
            genNew.Tipo = "Pompa di calore"
            genNew.ImageV = "Cached"
            genNew.ColoreV = "#CE0067"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.Items.Refresh()
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' District heating; stored with Tipo code 5.
    ''' </summary>
    Private Sub btnAggTel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggTel.Click
        'aggiunge una generazione Teleriscaldamento 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuovo Teleriscaldamento"
            genNew.Tipo = "Teleriscaldamento"
            genNew.ImageV = "PowerPlug"
            genNew.ColoreV = "Black"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.Items.Refresh()
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' Cogeneration; stored with Tipo code 6.
    ''' </summary>
    Private Sub btnAggCog_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggCog.Click
        'aggiunge una generazione Cogenerazione 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuovo Cogeneratore"
            genNew.Tipo = "Cogenerazione"
            genNew.ImageV = "HexagonSlice3"
            genNew.ColoreV = "Gray"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.Items.Refresh()
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' Fossil fuel; the long Tipo string is required, because SalvaXMLGeneratore, DatiElemento and
    ''' CaricaUcFiglio match on it to give code 7.
    ''' </summary>
    Private Sub btnAggCFos_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggCFos.Click
        'aggiunge una generazione Combustibile fossile 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuovo Combustibile fossile"
            genNew.Tipo = "Combustibile fossile (gas metano, gasolio, ...)"
            genNew.ImageV = "Fire"
            genNew.ColoreV = "#875A5A"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.Items.Refresh()
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' Generic generator; stored with Tipo code 8, and read back from either Generico Tipo string.
    ''' </summary>
    Private Sub btnAggGen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggGen.Click
        'aggiunge una generazione Generico 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuovo Generico"
            genNew.Tipo = "Generico"
            genNew.ImageV = "HotTub"
            genNew.ColoreV = "#FF42B9"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.Items.Refresh()
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    ''' <summary>
    ''' Heat-pump heat recovery; stored with Tipo code 9.
    ''' </summary>
    Private Sub btnAggRecu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggRecu.Click
        'aggiunge una generazione Recupero da Pompa di Calore 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuovo Recupero da pompa di calore"
            genNew.Tipo = "Recupero da Pompa di Calore"
            genNew.ImageV = "BackupRestore"
            genNew.ColoreV = "#00B9DA"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.SelectedIndex = lstGen.Items.Count - 1
            lstGen.Items.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Standalone water heater; stored with Tipo code 10.
    ''' </summary>
    Private Sub btnAggSacq_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggSacq.Click
        'aggiunge una generazione Scaldacqua autonomo 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuovo Scaldacqua autonomo"
            genNew.Tipo = "Scaldacqua autonomo"
            genNew.ImageV = "WaterBoiler"
            genNew.ColoreV = "Orange"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.SelectedIndex = lstGen.Items.Count - 1
            lstGen.Items.Refresh()
        End If

    End Sub
    ''' <summary>
    ''' Electric boiler; stored with Tipo code 11.
    ''' </summary>
    Private Sub btnAggCald_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAggCald.Click
        'aggiunge una generazione Caldaia elettrica 
        If xmlGenerazioni IsNot Nothing Then
            Dim genNew As New IXDEZA.Generatore
            genNew.sGuid = getGUID()
            genNew.Descrizione = "Nuova Caldaia elettrica"
            genNew.Tipo = "Caldaia elettrica"
            genNew.ImageV = "AirHumidifier"
            genNew.ColoreV = "#2B579A"
            genNew.bRisc = False
            genNew.bAcs = False
            listGeneratori.Add(genNew)
            'salva gen in lista generazioni
            SalvaXMLGeneratore(genNew, False, -1)
            lstGen.Items.Refresh()
            lstGen.SelectedIndex = lstGen.Items.Count - 1
        End If
    End Sub
    Private Sub lstGen_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstGen.SelectionChanged
        ' Cleared first, so a deselection (index -1) leaves no stale entry or node behind.
        elementSel = Nothing
        xNodeSel = Nothing
        If lstGen.SelectedIndex <> -1 Then
            elementSel = lstGen.SelectedItem
            ' The node is looked up by guid, not by index, because the list omits code 1 and 2
            ' nodes.
            xNodeSel = getElementoSelezionato(elementSel.sGuid)
            ' Refills the combo and selects the stored specification, which in turn loads the
            ' child editor through cboSpecificaTecnica_SelectionChanged.
            DatiElemento()
            panDati.Visibility = Windows.Visibility.Visible
        Else
            grdFiglio.Children.Clear()
            panDati.Visibility = Windows.Visibility.Collapsed
        End If
        gestPulsanti()
    End Sub
    ''' <summary>
    ''' The combo index picks the child editor; -1, for example after Items.Clear or with no stored
    ''' specification, just empties the grid.
    ''' </summary>
    Private Sub cboSpecificaTecnica_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboSpecificaTecnica.SelectionChanged
        If cboSpecificaTecnica.SelectedIndex < 0 Then
            grdFiglio.Children.Clear()
            Exit Sub
        End If
        ' Relies on elementSel being set, which lstGen_SelectionChanged does before DatiElemento
        ' changes the combo.
        CaricaUcFiglio(elementSel.Tipo)
    End Sub
#End Region
#Region " CARICAMENTO DATI "
    ''' <summary>
    ''' Appends one list entry per Generazione child, in document order; callers replace
    ''' listGeneratori first when rebuilding.
    ''' </summary>
    Private Sub CaricaDati()
        'carica i dati relativi ai generatori
        If xmlGenerazioni IsNot Nothing Then
            Dim xgen As Chilkat.Xml
            xgen = xmlGenerazioni.FirstChild
            Do Until xgen Is Nothing
                Dim genNew As New IXDEZA.Generatore
                Dim gcod As Integer = LoadNum(XMLValueFromPath(xgen, "Tipo|Codice"))
                'considera solo valori diversi da 1=Camino e 2=Circuito primario
                If gcod <> 1 And gcod <> 2 Then
                    ' A node without a guid attribute gets a new one written back into the XML, so
                    ' list entry and node can be paired from then on.
                    If xgen.GetAttrValue("guid") Is Nothing Then
                        genNew.sGuid = getGUID()
                        xgen.AddAttribute("guid", genNew.sGuid)
                    Else
                        genNew.sGuid = xgen.GetAttrValue("guid")
                    End If
                    genNew.Descrizione = xgen.GetChildContent("Descrizione")
                    genNew.Tipo = XMLValueFromPath(xgen, "Tipo|Descrizione")
                    ' Utilizzo|Codice sets the two use flags: 1 gives hot water only, 2 heating
                    ' only, 3 or 4 both, and any other value, including a missing one, gives
                    ' neither.
                    Dim uNum% = LoadNum(XMLValueFromPath(xgen, "Utilizzo|Codice"))
                    If uNum = 2 Or uNum = 3 Or uNum = 4 Then
                        genNew.bRisc = True
                    Else
                        genNew.bRisc = False
                    End If
                    If uNum = 1 Or uNum = 3 Or uNum = 4 Then
                        genNew.bAcs = True
                    Else
                        genNew.bAcs = False
                    End If
                    ' The icon and colour come from the numeric code, while Tipo comes from the
                    ' Tipo|Descrizione text, and all later type switches use that text.
                    Select Case gcod
                        Case 3
                            genNew.ImageV = "PineTree"
                            genNew.ColoreV = "Green"
                        Case 4
                            genNew.ImageV = "Cached"
                            genNew.ColoreV = "#CE0067"
                        Case 5
                            genNew.ImageV = "PowerPlug"
                            genNew.ColoreV = "Black"
                        Case 6
                            genNew.ImageV = "HexagonSlice3"
                            genNew.ColoreV = "Gray"
                        Case 7
                            genNew.ImageV = "Fire"
                            genNew.ColoreV = "#875A5A"
                        Case 8
                            genNew.ImageV = "HotTub"
                            genNew.ColoreV = "#FF42B9"
                        Case 9
                            genNew.ImageV = "BackupRestore"
                            genNew.ColoreV = "#00B9DA"
                        Case 10
                            genNew.ImageV = "WaterBoiler"
                            genNew.ColoreV = "Orange"
                        Case 11
                            genNew.ImageV = "AirHumidifier"
                            genNew.ColoreV = "#2B579A"
                    End Select
                    listGeneratori.Add(genNew)
                End If
                xgen = xgen.NextSibling
            Loop
            xgen = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Fills the combo with the specification options for the selected type. The option order must
    ''' match the index cases in CaricaUcFiglio, so for biomass and fossil, index 0 is
    ''' precalculated, 1 directive and 2 analytic.
    ''' </summary>
    Private Sub DatiElemento()
        'carica tipolog e specifiche tecniche
        If elementSel IsNot Nothing And xNodeSel IsNot Nothing Then
            Select Case elementSel.Tipo
                Case "Biomassa"
                    labTipoGen.Content = "Biomassa"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-4:2016 Metodo rendimenti precalcolati (8.4.1)")
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 Metodo Direttiva 92/42/CEE (Appendice B.2)")
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 Metodo analitico (Appendice B.3)")
                Case "Pompa di calore"
                    labTipoGen.Content = "Pompa di calore"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-4:2016 ")
                Case "Teleriscaldamento"
                    labTipoGen.Content = "Teleriscaldamento"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-4:2016 ")
                Case "Cogenerazione"
                    labTipoGen.Content = "Cogenerazione"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-4:2016 ")
                Case "Combustibile fossile (gas metano, gasolio, ...)"
                    labTipoGen.Content = "Combustibile fossile (gas metano, gasolio, ...)"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 Metodo rendimenti precalcolati (Prosp. 25-29)")
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 Metodo Direttiva 92/42/CEE (Appendice B.2)")
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 Metodo analitico (Appendice B.3)")
                Case "Generico", "Generico / Simulazione no generatore"
                    labTipoGen.Content = "Generico"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 ")
                Case "Recupero da Pompa di Calore"
                    labTipoGen.Content = "Recupero da Pompa di Calore"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 ")
                Case "Scaldacqua autonomo"
                    labTipoGen.Content = "Scaldacqua autonomo"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 Rendimenti convenzionali (Prosp. 35)")
                Case "Caldaia elettrica"
                    labTipoGen.Content = "Caldaia elettrica"
                    cboSpecificaTecnica.Items.Clear()
                    cboSpecificaTecnica.Items.Add("UNI/TS 11300-2:2014 ")
            End Select
            ' During an import the selection is kept; otherwise it is reset, so a node without
            ' Specifica_Tecnica_Calcolo shows no option and no editor.
            If Not bImporta Then cboSpecificaTecnica.SelectedIndex = -1
            Dim xmlS As Chilkat.Xml = xNodeSel.GetChildWithTag("Specifica_Tecnica_Calcolo")
            If xmlS IsNot Nothing Then
                ' The stored Codice is one-based. For example, Codice 1 selects index 0, while
                ' Codice 0 gives -1 and clears the editor.
                cboSpecificaTecnica.SelectedIndex = LoadNum(xmlS.GetChildContent("Codice")) - 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' The add buttons stay enabled; duplicate, move and delete follow whether lstGen has a
    ''' selected item.
    ''' </summary>
    Private Sub gestPulsanti()
        'gestione stato dei pulsanti
        btnAggBio.IsEnabled = True
        btnAggPdc.IsEnabled = True
        btnAggTel.IsEnabled = True
        btnAggCog.IsEnabled = True
        btnAggCFos.IsEnabled = True
        btnAggGen.IsEnabled = True
        btnAggSacq.IsEnabled = True
        btnAggCald.IsEnabled = True
        If lstGen.SelectedItem Is Nothing Then
            btnDuplica.IsEnabled = False
            btnSpostaSu.IsEnabled = False
            btnSpostaGiu.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            btnDuplica.IsEnabled = True
            btnSpostaSu.IsEnabled = True
            btnSpostaGiu.IsEnabled = True
            btnElimina.IsEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the child editor from the type text and the combo index; every editor receives
    ''' xNodeSel as xmlGenera. A type or index with no case leaves ucGen Nothing, so Applica returns
    ''' False and Salva does nothing.
    ''' </summary>
    Private Sub CaricaUcFiglio(ByVal tipoGen As String)
        'carica il relativo controllo utente nel grid
        grdFiglio.Children.Clear()
        ucGen = Nothing
        Select Case tipoGen
            Case "Biomassa"
                ' The directive and analytic editors are shared with the fossil type;
                ' bRichiestoGeneratoreBiomassa set to True tells them this is the biomass variant.
                Select Case cboSpecificaTecnica.SelectedIndex
                    Case 0
                        ucGen = New ucGeneratoreBiomassa
                        ucGen.xmlGenera = xNodeSel
                        grdFiglio.Children.Add(ucGen)
                    Case 1
                        ucGen = New ucGeneratoreDirettiva
                        ucGen.xmlGenera = xNodeSel
                        ucGen.bRichiestoGeneratoreBiomassa = True
                        If bImporta Then
                            ucGen.xmlImportato = xmlImport
                            ucGen.bImporta = True
                        Else
                            ucGen.xmlImportato = Nothing
                            ucGen.bImporta = False
                        End If
                        grdFiglio.Children.Add(ucGen)
                    Case 2
                        ucGen = New ucGeneratoreAnalitico
                        ucGen.xmlGenera = xNodeSel
                        ucGen.bRichiestoGeneratoreBiomassa = True
                        If bImporta Then
                            ucGen.xmlImportato = xmlImport
                            ucGen.bImporta = True
                        Else
                            ucGen.xmlImportato = Nothing
                            ucGen.bImporta = False
                        End If
                        grdFiglio.Children.Add(ucGen)
                End Select
            Case "Pompa di calore"
                ucGen = New ucGeneratorePDC
                ucGen.xmlGenera = xNodeSel
                ' Like the directive and analytic editors, the heat-pump editor receives the
                ' downloaded XML only during an import.
                If bImporta Then
                    ucGen.xmlImportato = xmlImport
                    ucGen.bImporta = True
                Else
                    ucGen.xmlImportato = Nothing
                    ucGen.bImporta = False
                End If
                grdFiglio.Children.Add(ucGen)
            Case "Teleriscaldamento"
                ucGen = New ucGeneratoreTelerisc
                ucGen.xmlGenera = xNodeSel
                grdFiglio.Children.Add(ucGen)
            Case "Cogenerazione"
                ucGen = New ucGeneratoreCogenerazione
                ucGen.xmlGenera = xNodeSel
                grdFiglio.Children.Add(ucGen)
            Case "Combustibile fossile (gas metano, gasolio, ...)"
                ' The fossil options map index 0 to the precalculated editor, and 1 and 2 to the
                ' shared editors with the biomass flag set to False.
                Select Case cboSpecificaTecnica.SelectedIndex
                    Case 0
                        ucGen = New ucGeneratorePrecalcolati
                        ucGen.xmlGenera = xNodeSel
                        grdFiglio.Children.Add(ucGen)
                    Case 1
                        ucGen = New ucGeneratoreDirettiva
                        ucGen.xmlGenera = xNodeSel
                        ucGen.bRichiestoGeneratoreBiomassa = False
                        If bImporta Then
                            ucGen.xmlImportato = xmlImport
                            ucGen.bImporta = True
                        Else
                            ucGen.xmlImportato = Nothing
                            ucGen.bImporta = False
                        End If
                        grdFiglio.Children.Add(ucGen)
                    Case 2
                        ucGen = New ucGeneratoreAnalitico
                        ucGen.xmlGenera = xNodeSel
                        ucGen.bRichiestoGeneratoreBiomassa = False
                        If bImporta Then
                            ucGen.xmlImportato = xmlImport
                            ucGen.bImporta = True
                        Else
                            ucGen.xmlImportato = Nothing
                            ucGen.bImporta = False
                        End If
                        grdFiglio.Children.Add(ucGen)
                End Select
            Case "Generico", "Generico / Simulazione no generatore"
                ucGen = New ucGeneratoreGenerico
                ucGen.xmlGenera = xNodeSel
                grdFiglio.Children.Add(ucGen)
            Case "Recupero da Pompa di Calore"
                ucGen = New ucGeneratoreRecuperoPDC
                ucGen.xmlGenera = xNodeSel
                grdFiglio.Children.Add(ucGen)
            Case "Scaldacqua autonomo"
                ucGen = New ucGeneratoreScaldacqua
                ucGen.xmlGenera = xNodeSel
                grdFiglio.Children.Add(ucGen)
            Case "Caldaia elettrica"
                ucGen = New ucGeneratoreElettrico
                ucGen.xmlGenera = xNodeSel
                grdFiglio.Children.Add(ucGen)
        End Select
    End Sub
    ''' <summary>
    ''' Returns the Sottosistema child of xmlGenerazioni whose guid attribute equals sGuid, or
    ''' Nothing when there is no match or no Generazione node.
    ''' </summary>
    Private Function getElementoSelezionato(ByVal sGuid As String) As Chilkat.Xml
        'restituisce l'elemento xml selezionato
        Dim xnodoNew As Chilkat.Xml
        If xmlGenerazioni IsNot Nothing Then
            xnodoNew = xmlGenerazioni.GetChildWithAttr("Sottosistema", "guid", sGuid)
            If xnodoNew IsNot Nothing Then Return xnodoNew
        End If
        xnodoNew = Nothing
        Return Nothing
    End Function
    ''' <summary>
    ''' Moves elem one place within listGeneratori, found by guid. Moves past either end are
    ''' ignored: for example, with three entries, moving index 0 up or index 2 down leaves the list
    ''' unchanged.
    ''' </summary>
    Private Sub SpostaElementoElenco(elem As IXDEZA.Generatore, offset As Integer)
        'sposta elemento già selezionato nella listbox
        Dim pos As Integer = -1
        For x As Integer = 0 To listGeneratori.Count - 1
            If elem.sGuid = listGeneratori(x).sGuid Then
                pos = x
                Exit For
            End If
        Next
        If offset < 0 Then 'su
            If pos > 0 Then
                listGeneratori.RemoveAt(pos)
                listGeneratori.Insert(pos - 1, elem)
            End If
        Else 'giù
            If pos < listGeneratori.Count - 1 Then
                listGeneratori.RemoveAt(pos)
                listGeneratori.Insert(pos + 1, elem)
            End If
        End If
        lstGen.Items.Refresh()
    End Sub
    ''' <summary>
    ''' Writes the header of a generator node. If the node exists its children are removed, keeping
    ''' the element and its guid attribute, and if not it is created. Then Tipo, Descrizione, an
    ''' optional Specifica_Tecnica_Calcolo and Intervento_generatore_successivo are added, and when
    ''' completo is set the child editor appends its own data.
    ''' </summary>
    Private Sub SalvaXMLGeneratore(ByVal elementSelec As IXDEZA.Generatore, ByVal completo As Boolean, ByVal codSpecifica As Integer)
        Dim xgen As Chilkat.Xml
        Dim xnew As New Chilkat.Xml
        Dim codTipolog As Integer
        'crea un nodo per la selezione
        If xmlGenerazioni Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then
                        xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
                    End If
                End If
                If xmlElemento.HasChildWithTag("Generazione") Then
                    xmlGenerazioni = xmlElemento.GetChildWithTag("Generazione")
                Else
                    xmlGenerazioni = xmlElemento.NewChild("Generazione", "")
                End If
                xmlRiscAcs_Generazione = xmlGenerazioni
                xgen = xmlGenerazioni.NewChild("Sottosistema", "")
                xgen.AddAttribute("guid", elementSelec.sGuid)
            End If
        Else
            xgen = xmlGenerazioni.GetChildWithAttr("Sottosistema", "guid", elementSelec.sGuid)
            If xgen IsNot Nothing Then
                'cancella tutti gli elementi
                xgen.RemoveAllChildren()
            Else
                xgen = xmlGenerazioni.NewChild("Sottosistema", "")
                xgen.AddAttribute("guid", elementSelec.sGuid)
            End If
        End If
        ' These codes are the same ones CaricaDati reads back for icons and that Azzera and
        ' CaricaDati skip when they are 1 or 2; an unknown Tipo leaves codTipolog at 0.
        Select Case elementSelec.Tipo
            Case "Biomassa"
                codTipolog = 3
                ' Forcing 0 means an imported biomass generator always stores Codice 1, whatever
                ' nSpec was.
                codSpecifica = 0
            Case "Pompa di calore"
                codTipolog = 4
            Case "Teleriscaldamento"
                codTipolog = 5
            Case "Cogenerazione"
                codTipolog = 6
            Case "Combustibile fossile (gas metano, gasolio, ...)"
                codTipolog = 7
            Case "Generico", "Generico / Simulazione no generatore"
                codTipolog = 8
            Case "Recupero da Pompa di Calore"
                codTipolog = 9
            Case "Scaldacqua autonomo"
                codTipolog = 10
            Case "Caldaia elettrica"
                codTipolog = 11
        End Select
        If xgen IsNot Nothing Then
            ' Each NewChildBefore(0) goes to the front, so after the next line the order is Tipo,
            ' Descrizione; inserting after index 0 then puts Specifica_Tecnica_Calcolo second.
            xgen.NewChildBefore(0, "Descrizione", elementSelec.Descrizione)
            Dim xmlT As Chilkat.Xml = xgen.NewChildBefore(0, "Tipo", Nothing)
            xmlT.NewChild("Codice", codTipolog)
            xmlT.NewChild("Descrizione", elementSelec.Tipo)
            If completo Then
                'salva specifica tecnica di calcolo 
                Dim xmlS As Chilkat.Xml = xgen.NewChildAfter(0, "Specifica_Tecnica_Calcolo", Nothing)
                ' The one-based Codice is the inverse of DatiElemento's Codice - 1. For example,
                ' index 2 is stored as 3.
                xmlS.NewChild("Codice", cboSpecificaTecnica.SelectedIndex + 1)
                xmlS.NewChild("Descrizione", cboSpecificaTecnica.Text)
            End If
            If bImporta Then
                'salva specifica tecnica di calcolo 
                Dim xmlS As Chilkat.Xml = xgen.NewChildAfter(0, "Specifica_Tecnica_Calcolo", Nothing)
                xmlS.NewChild("Codice", codSpecifica + 1)
                xmlS.NewChild("Descrizione", "")
            End If
            xnew.LoadXml("<Intervento_generatore_successivo><Codice>1</Codice><Descrizione>Automatico</Descrizione></Intervento_generatore_successivo>")
            ' It is inserted after the child at index 1, giving Tipo, Descrizione, Intervento, or
            ' with a specification node Tipo, Specifica_Tecnica_Calcolo, Intervento, Descrizione.
            xgen.InsertChildTreeAfter(1, xnew)
            ' Needs a loaded editor; Salva reaches this point only after Applica has confirmed
            ' that ucGen is not Nothing.
            If completo Then ucGen.Salva(xgen)
        End If
        xnew = Nothing
    End Sub
#End Region
#Region " FUNZIONI PUBBLICHE "
    ''' <summary>
    ''' Saves the selected generator only if the child editor accepts its data. The list is then
    ''' rebuilt from the XML, so any change to the saved node's Descrizione, Tipo or Utilizzo|Codice
    ''' shows in the list, and the same index is selected again to reload the details.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            Dim idx As Integer = lstGen.SelectedIndex
            If idx <> -1 Then
                'salva nell'xml le modifiche effettuate
                SalvaXMLGeneratore(elementSel, True, -1)
                ' A new list and a new ItemsSource are needed, because CaricaDati only appends to
                ' listGeneratori.
                listGeneratori = New List(Of IXDEZA.Generatore)
                CaricaDati()
                lstGen.ItemsSource = listGeneratori
                lstGen.Items.Refresh()
                lstGen.SelectedIndex = idx
                ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
            End If
        End If
    End Sub
    ''' <summary>
    ''' False when no child editor is loaded; otherwise the result of the editor's own Applica.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bOk As Boolean = False
        If ucGen IsNot Nothing Then
            If ucGen.Applica Then bOk = True
        End If
        Return bOk
    End Function
    ''' <summary>
    ''' Forwards to the child editor; a child editor must be loaded, because ucGen is called without
    ''' a check.
    ''' </summary>
    Public Sub Azzera()
        ucGen.Azzera()
    End Sub
#End Region
End Class
