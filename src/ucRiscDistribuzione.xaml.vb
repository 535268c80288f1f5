' Edits the list of heating distribution segments stored as Zona children of a
' Riscaldamento/Distribuzione node in a Chilkat XML tree, and Option Compare Text makes the tag
' comparisons below case-insensitive. When the control loads, it locates or creates those nodes
' from xmlElemento, reads every Zona into listDistribuzioniH (the ItemsSource of lstElementi) and
' selects the first one. The guid attribute of each Zona, held in selectedGuid for the current
' selection, is the only link between a list item and its XML node. caricaDati fills the form from
' that node and SalvaXMLDistribuzione rewrites it. Salva validates through Applica, saves, then
' rebuilds the list from the XML so the display columns match what was written. Codes are stored
' 1-based in the XML but used 0-based as combo indices, so every read subtracts one and every
' write adds one.
Option Compare Text
Imports Chilkat
Public Class ucRiscDistribuzione

    ''' <summary>
    ''' Set by the caller before Loaded. Loaded repoints it at the Riscaldamento node, and
    ''' btnAzzera_Click depends on that when it looks for the Distribuzione child directly under it.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Parent of all Zona nodes. It stays Nothing until Loaded or SalvaXMLDistribuzione finds or
    ''' creates it, and every method that touches it checks for Nothing first.
    ''' </summary>
    Private xmlDistribuz As Chilkat.Xml 'variabile che conterrà i tratti
    ''' <summary>
    ''' Guid of the Zona being edited. An empty string means no item is selected.
    ''' </summary>
    Private selectedGuid As String = ""
    ''' <summary>
    ''' Items shown in lstElementi, kept in the same order as the Zona nodes. leggiCircuiti replaces
    ''' this object, so ItemsSource must be reassigned after each call.
    ''' </summary>
    Public listDistribuzioniH As New List(Of cDistribuzioneHW)

    'carica il layout e inizializza le SourceList
    Private Sub ucRiscDistribuzione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        'carico (eventualmente) dalla classe principale i dati relativi a questo componente
        '   In: xmlElemento: xml posizionato sul nodo principale Impianto | Generico_Sottosistema [ |... ]
        If xmlElemento IsNot Nothing Then
            ' When xmlElemento is already tagged Riscaldamento, neither branch runs and
            ' xmlDistribuz keeps its current value. In that case SalvaXMLDistribuzione creates or
            ' finds the Distribuzione node on the first save.
            If xmlElemento.HasChildWithTag("Riscaldamento") Then
                xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento")
                If xmlElemento IsNot Nothing Then
                    xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")
                    If xmlDistribuz Is Nothing Then
                        ' Creates the missing Distribuzione node now, so Aggiungi and Duplica
                        ' always have a parent to append Zona nodes to.
                        xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
                    End If
                End If
            ElseIf xmlElemento.Tag <> "Riscaldamento" Then
                xmlElemento = xmlElemento.NewChild("Riscaldamento", "")
                xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
            End If
        End If

        ' The combos must hold their items before resettaDati and caricaDati set their
        ' SelectedIndex.
        popolaCombo()

        ucWpo.Inizializza()
        ' Origin and heating-only mode are assigned before Inizializza, presumably so the
        ' sub-control starts up with them.
        ucAppA.provenienza = 0
        ucAppA.modFunzionamento = ucAppendiceA.MODALITA_FUNZIONAMENTO.SOLO_RISCALDAMENTO
        ucAppA.Inizializza()

        resettaDati()       'azzeramento valori pannello

        ' Hidden until an item with a guid is selected and loaded.
        tabDati.Visibility = Windows.Visibility.Collapsed

        '   inizialmente leggo tutti gli elementi e li inserisco nel SourceList
        leggiCircuiti()
        ' Assigned only after leggiCircuiti, because that call replaces the list instance the
        ' binding would otherwise point to.
        lstElementi.ItemsSource = listDistribuzioniH

        'Se ci sono elementi popolati, seleziono il primo
        If lstElementi.Items.Count > 0 Then
            lstElementi.SelectedIndex = 0
            selectedGuid = listDistribuzioniH(0).Guid
            If selectedGuid <> "" Then
                caricaDati()
                tabDati.Visibility = Windows.Visibility.Visible
            End If
        End If

    End Sub

    'cambio di selezione sull'elenco degli Elementi inseriti
    Private Sub lstElementi_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstElementi.SelectionChanged
        ' An index of -1 comes from clearing or deleting. The handler then does nothing, and the
        ' caller updates the buttons itself.
        If lstElementi.SelectedIndex <> -1 Then
            Dim elementoSel As cDistribuzioneHW = TryCast(lstElementi.SelectedItem, cDistribuzioneHW)
            ' Cleared before the cast, so a selected item that is not a cDistribuzioneHW leaves
            ' nothing selected.
            selectedGuid = ""
            If elementoSel IsNot Nothing Then
                selectedGuid = elementoSel.Guid
                If selectedGuid <> "" Then
                    ' Fields are reset before loading because caricaDati only fills what the Zona
                    ' node contains. Without the reset, values from the previously selected item
                    ' would remain in fields the new node lacks.
                    resettaDati()
                    caricaDati()
                    tabDati.Visibility = Windows.Visibility.Visible
                    panDati.Visibility = Windows.Visibility.Visible
                End If
            Else
                resettaDati()
                tabDati.Visibility = Windows.Visibility.Collapsed
            End If
            gestPulsanti()
        End If
    End Sub

    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        ' The same guid goes on both the XML node and the list item, so the two stay linked.
        Dim newGuid As String = getGUID()

        If xmlDistribuz IsNot Nothing Then
            ' The node gets only a description here. The full content is written when Salva runs
            ' SalvaXMLDistribuzione for this guid.
            Dim temp As Chilkat.Xml = xmlDistribuz.NewChild("Zona", "")
            temp.AddAttribute("guid", newGuid)
            temp.NewChild("Descrizione", "Nuovo tratto di distribuzione")
        End If

        ' When xmlDistribuz is Nothing, only this list item exists. The first Salva then writes a
        ' new Zona with a fresh guid, and the rebuilt list replaces this item with it.
        Dim distribTmp As New cDistribuzioneHW With {.Guid = newGuid, .Descrizione = "Nuovo tratto di distribuzione",
                                                     .Metodo = "", .Trasmittanza = "", .Lunghezza = "", .PosTubi = "", .tMedia = "", .Wpo = ""}
        AggiungiElemento(distribTmp)
        panDati.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        Dim elementoSel As cDistribuzioneHW = TryCast(lstElementi.SelectedItem, cDistribuzioneHW)

        ' Duplicating needs both a selected item and a Distribuzione node. If the source Zona is
        ' not found, nothing is added.
        If elementoSel IsNot Nothing And xmlDistribuz IsNot Nothing Then
            Dim newElemento As New cDistribuzioneHW
            Dim xmlSourceElemento As Chilkat.Xml = getElementoSelezionato(elementoSel.Guid)
            Dim xmlTmp As New Chilkat.Xml
            If xmlSourceElemento IsNot Nothing Then
                ' Round-tripping through the XML text gives a detached copy, so changing the guid
                ' cannot alter the source node.
                xmlTmp.LoadXml(xmlSourceElemento.GetXml)

                ' The copy still carries the old guid at this point. Only the display fields read
                ' here are kept, and the guid is replaced just below.
                newElemento = leggiXmlLst(xmlTmp)

                newElemento.Guid = getGUID()
                ' The list item and the XML copy both receive the new guid before the copy joins
                ' the tree, so later lookups by guid tell them apart.
                xmlTmp.UpdateAttribute("guid", newElemento.Guid)
                xmlDistribuz.AddChildTree(xmlTmp)
                xmlTmp = Nothing

                AggiungiElemento(newElemento)
            End If
        End If


    End Sub

    'svuota la listBox e azzera il file xml
    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click
        If MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) = Windows.MessageBoxResult.Yes Then
            ' Requires xmlElemento to hold a Distribuzione child, which Loaded sets up by moving
            ' xmlElemento to the Riscaldamento node. Only the Zona children are removed; the
            ' Distribuzione node itself remains.
            xmlElemento.FindChild("Distribuzione").RemoveAllChildren()
            xmlDistribuz = xmlElemento.FindChild("Distribuzione")
            selectedGuid = ""
            resettaDati()
            ' The selection is cleared before the list is emptied, so SelectionChanged sees index
            ' -1 and skips loading.
            lstElementi.SelectedIndex = -1
            lstElementi.SelectedItem = Nothing
            listDistribuzioniH.Clear()
            ' List(Of T) raises no change notifications, so the ListBox must be refreshed by hand
            ' after every change to listDistribuzioniH.
            lstElementi.Items.Refresh()
            panDati.Visibility = Windows.Visibility.Collapsed
            gestPulsanti()
            tabDati.SelectedIndex = 0
        End If

    End Sub

    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        If lstElementi.SelectedIndex <> -1 Then
            ' The ListBox items are listDistribuzioniH itself, so this position is also the index
            ' into the list used for the message and for RemoveAt.
            Dim elItem As Integer = lstElementi.Items.IndexOf(lstElementi.SelectedItem)
            If MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " + listDistribuzioniH(elItem).Descrizione + "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Asterisk) = Windows.MessageBoxResult.Yes Then
                listDistribuzioniH.RemoveAt(elItem)
                lstElementi.Items.Refresh()

                ' selectedGuid was set from this same item when it was selected, so it finds the
                ' matching Zona. If no node carries that guid, only the list entry is removed.
                Dim objCerca As Chilkat.Xml = xmlDistribuz.GetChildWithAttr("Zona", "guid", selectedGuid)
                If objCerca IsNot Nothing Then
                    objCerca.RemoveFromTree()
                    objCerca = Nothing
                End If

                selectedGuid = ""
                resettaDati()
                panDati.Visibility = Windows.Visibility.Collapsed
                lstElementi.SelectedIndex = -1
                gestPulsanti()
            End If
        End If
    End Sub

    'Gestione della visibilita' degli oggetti della form in funzione degli elementi selezionati
    Private Sub cboMetodoCalcolo_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboMetodoCalcolo.SelectionChanged
        ' Everything is hidden first, so a SelectedIndex of -1 (as set by resettaDati) leaves all
        ' method panels hidden.
        grdProspetto21.Visibility = Windows.Visibility.Collapsed
        grdInserimentoManuale.Visibility = Windows.Visibility.Collapsed
        gboxRendimento.Visibility = Windows.Visibility.Collapsed
        tabAppA.Visibility = Windows.Visibility.Collapsed

        Select Case cboMetodoCalcolo.SelectedIndex
            ' Index 0 uses values taken from tables: it shows the table picker and the efficiency
            ' group.
            Case 0
                grdProspetto21.Visibility = Windows.Visibility.Visible
                grdInserimentoManuale.Visibility = Windows.Visibility.Collapsed
                gboxRendimento.Visibility = Windows.Visibility.Visible
                tabAppA.Visibility = Windows.Visibility.Collapsed
            ' Index 1 is Appendice A. The sub-control is cleared on every switch to it, and
            ' caricaDati reads the stored data into it only after setting this index, so the clear
            ' happens before the load.
            Case 1
                grdProspetto21.Visibility = Windows.Visibility.Collapsed
                grdInserimentoManuale.Visibility = Windows.Visibility.Collapsed
                gboxRendimento.Visibility = Windows.Visibility.Collapsed
                tabAppA.Visibility = Windows.Visibility.Visible
                ucAppA.AzzeraAppendiceA()

            ' Index 2 is manual entry of the efficiency value.
            Case 2
                grdProspetto21.Visibility = Windows.Visibility.Collapsed
                grdInserimentoManuale.Visibility = Windows.Visibility.Visible
                gboxRendimento.Visibility = Windows.Visibility.Visible
                tabAppA.Visibility = Windows.Visibility.Collapsed
        End Select
    End Sub

    Private Sub cboTipoImp_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoImp.SelectionChanged

    End Sub

    Private Sub btnProspetto21_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto21.Click
        Dim frmTmp As New frmProspettoNew

        ' The plant type selects one of three table pages. Any index of 2 or more opens the third
        ' page, and no selection stops with an error.
        Select Case cboTipoImp.SelectedIndex
            Case -1
                MsgBox("Selezionare il tipo di impianto!", MsgBoxStyle.Critical)
                Exit Sub
            Case 0
                frmTmp.NomeFile = "11300-2_Prospetto_21.htm"
            Case 1
                frmTmp.NomeFile = "11300-2_Prospetto_22.htm"
            Case Else
                frmTmp.NomeFile = "11300-2_Prospetto_23.htm"
        End Select

        frmTmp.dimensionaFrm()
        ' ShowDialog returns a nullable Boolean. A Nothing result counts as False here, so only a
        ' confirmed dialog copies its value.
        Dim apriFrm = frmTmp.ShowDialog()
        If apriFrm Then
            ' The chosen table value is shown with three decimals, for example 0.93 becomes
            ' "0.930" in a culture that uses a decimal point.
            txtEtaD21.Text = LoadNum(frmTmp.ValoreP).ToString("N03")
        End If

    End Sub

    Private Sub btnProspetto24_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto24.Click
        Dim frmTmp As New frmProspettoNew

        frmTmp.NomeFile = "11300-2_Prospetto_24.htm"

        frmTmp.dimensionaFrm()
        Dim apriFrm = frmTmp.ShowDialog()
        If apriFrm Then
            ' The correction factor from the table is shown with two decimals. ValidateForm later
            ' rewrites it with three.
            txtFattoreCorr.Text = LoadNum(frmTmp.ValoreP).ToString("N02")
        End If
    End Sub

    ''' <summary>
    ''' Only digits, "." and "," get through. Either separator is entered as separatoreDecimale at
    ''' the caret.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs) Handles txtEtaD21.PreviewTextInput, TxtEtaD.PreviewTextInput, txtFattoreCorr.PreviewTextInput
        ' Char.IsNumber also accepts numeric characters outside 0 to 9.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            If (e.Text = "." Or e.Text = ",") Then
                Dim objFocus As TextBox = sender
                ' Assigning SelectedText replaces any selected text with the separator.
                objFocus.SelectedText = separatoreDecimale
                ' Moves the caret past the inserted separator, so typing continues after it.
                objFocus.CaretIndex = objFocus.SelectionStart + objFocus.SelectionLength
                ' Marked as handled so the typed "." or "," is not inserted a second time.
                e.Handled = True
            Else
                e.Handled = True
            End If
        End If
    End Sub

#Region "Funzioni"
    'Popola le combobox della windowsform
    Private Sub popolaCombo()
        ' Cleared first so that running Loaded again does not duplicate the items. The order of
        ' each global array fixes the 1-based code written to the XML.
        cboMetodoCalcolo.Items.Clear()
        For i = 0 To UBound(gArrayMetodoCalcoloDist)
            cboMetodoCalcolo.Items.Add(gArrayMetodoCalcoloDist(i))
        Next
        cboTipoImp.Items.Clear()
        For i = 0 To UBound(gArrayTipoImp)
            cboTipoImp.Items.Add(gArrayTipoImp(i))
        Next
    End Sub

    Private Sub resettaDati()
        txtDescrizioneZonaDist.Text = ""
        ' Setting -1 raises cboMetodoCalcolo_SelectionChanged, which hides all the method panels.
        cboMetodoCalcolo.SelectedIndex = -1
        cboTipoImp.SelectedIndex = -1
        TxtEtaD.Text = ""
        txtEtaD21.Text = ""
        txtFattoreCorr.Text = ""
        ucWpo.AzzeraWpo()
        ' The origin is reset before the sub-control is cleared, matching the order used in
        ' Loaded.
        ucAppA.provenienza = 0
        ucAppA.AzzeraAppendiceA()
        tabAppA.Visibility = Windows.Visibility.Collapsed

    End Sub

    Private Sub AggiungiElemento(ByVal distTmp As cDistribuzioneHW)
        listDistribuzioniH.Add(distTmp)
        lstElementi.Items.Refresh()
        ' The item just appended is last, so this selects it.
        lstElementi.SelectedIndex = lstElementi.Items.Count - 1
        ' selectedGuid is set explicitly rather than left to SelectionChanged, so the load below
        ' targets the new node.
        selectedGuid = distTmp.Guid
        resettaDati()
        If selectedGuid <> "" Then
            caricaDati()
            tabDati.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub gestPulsanti()
        If lstElementi.SelectedItem Is Nothing Then
            btnDuplica.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            btnDuplica.IsEnabled = True
            btnElimina.IsEnabled = True
        End If

    End Sub

    Private Sub leggiCircuiti()
        ' A new instance on every call. Callers must bind lstElementi to it again, as Loaded and
        ' Salva do.
        listDistribuzioniH = New List(Of cDistribuzioneHW)

        If xmlDistribuz IsNot Nothing Then

            ' Walks every child of Distribuzione in document order, whatever its tag. The list
            ' order therefore matches the XML order.
            Dim xnTmp As Chilkat.Xml = xmlDistribuz.FirstChild
            Dim xn0 As Chilkat.Xml
            Dim xn1 As Chilkat.Xml

            While xnTmp IsNot Nothing

                Dim distribTmp As New cDistribuzioneHW

                ' A node with no guid gets one written into the tree, so later lookups by guid can
                ' find it.
                If xnTmp.GetAttrValue("guid") Is Nothing Then
                    distribTmp.Guid = getGUID()
                    xnTmp.AddAttribute("guid", distribTmp.Guid)
                Else
                    distribTmp.Guid = xnTmp.GetAttrValue("guid")
                End If

                distribTmp.Descrizione = xnTmp.GetChildContent("Descrizione")

                xn0 = xnTmp.GetChildWithTag("Rendimento_Distribuzione")
                If xn0 IsNot Nothing Then
                    xn1 = xn0.GetChildWithTag("Metodo_Di_Calcolo")

                    If xn1 IsNot Nothing Then
                        distribTmp.Metodo = xn1.GetChildContent("Descrizione")
                        ' The stored Codice is 1-based. For example, Codice 2 gives index 1, the
                        ' "Calculator" image and the Appendice A branch below.
                        distribTmp.Image = impostaImmagineMetodo(LoadNum(xn1.GetChildContent("Codice")) - 1)
                        Select Case (LoadNum(xn1.GetChildContent("Codice")) - 1)
                            Case 0
                                distribTmp.Trasmittanza = "--"
                                distribTmp.Lunghezza = "--"
                                distribTmp.PosTubi = "--"
                            Case 1
                                ' Only the Appendice A method has transmittance, length and pipe
                                ' position. The other methods show "--" in those columns.
                                distribTmp.Trasmittanza = LoadNum(XMLValueFromPath(xn0, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Trasmittanza_Elementi")).ToString("N03")
                                distribTmp.Lunghezza = LoadNum(XMLValueFromPath(xn0, "Appendice_A|Lunghezza_Elementi")).ToString("N02")
                                ' Expects a Posizione_Tubazioni code from 1 up to the length of
                                ' gArrayPosTubazioni, since the code minus one is used as an
                                ' index.
                                distribTmp.PosTubi = gArrayPosTubazioni(LoadNum(XMLValueFromPath(xn0, "Appendice_A|Posizione_Tubazioni|Codice")) - 1)
                            Case 2
                                distribTmp.Trasmittanza = "--"
                                distribTmp.Lunghezza = "--"
                                distribTmp.PosTubi = "--"
                        End Select

                        ' This path starts at the Zona node, not at Rendimento_Distribuzione. The
                        ' pump power is read only when Metodo_Di_Calcolo exists.
                        distribTmp.Wpo = LoadNum(XMLValueFromPath(xnTmp, "Ausiliari_Distribuzione|Ad_Acqua|Potenza_Elettrica_Pompa"))
                    End If
                End If

                listDistribuzioniH.Add(distribTmp)

                xnTmp = xnTmp.NextSibling
            End While
            xn1 = Nothing
            xn0 = Nothing
            xnTmp = Nothing
        End If
    End Sub

    Private Function impostaImmagineMetodo(ByVal tipo As Integer) As String
        ' Any index outside 0 to 2 falls back to "Table" through this initial value.
        Dim result As String = "Table"
        Select Case tipo
            Case 0
                result = "Table"
            Case 1
                result = "Calculator"
            Case 2
                result = "FileEditOutline"
        End Select

        Return result

    End Function

    Private Sub caricaDati()
        If xmlDistribuz IsNot Nothing Then
            ' Finds the Zona for the current selection. If no node matches, the form stays as
            ' resettaDati left it.
            Dim objCerca As Chilkat.Xml = xmlDistribuz.GetChildWithAttr("Zona", "guid", selectedGuid)

            If objCerca IsNot Nothing Then
                ' A Zona with no children, which SalvaXMLDistribuzione leaves when the description
                ' is empty, is skipped, and the fields stay blank.
                If objCerca.NumChildren = 0 Then
                    Exit Sub
                End If

                txtDescrizioneZonaDist.Text = objCerca.GetChildContent("Descrizione")

                ' Setting the index raises cboMetodoCalcolo_SelectionChanged, so the panels for
                ' the stored method become visible before their fields are filled.
                cboMetodoCalcolo.SelectedIndex = LoadNum(XMLValueFromPath(objCerca, "Rendimento_Distribuzione|Metodo_Di_Calcolo|Codice")) - 1
                ' Only Appendice A keeps the current tab. Every other method goes back to the
                ' first tab.
                If cboMetodoCalcolo.SelectedIndex <> 1 Then tabDati.SelectedIndex = 0
                Select Case cboMetodoCalcolo.SelectedIndex
                    Case 0
                        cboTipoImp.SelectedIndex = LoadNum(XMLValueFromPath(objCerca, "Rendimento_Distribuzione|Valori_Da_Prospetti|Riscaldamento|Tipo_Impianto|Codice")) - 1
                        txtEtaD21.Text = LoadNum(XMLValueFromPath(objCerca, "Rendimento_Distribuzione|Valori_Da_Prospetti|Riscaldamento|Valore")).ToString("N02")
                        txtFattoreCorr.Text = LoadNum(XMLValueFromPath(objCerca, "Rendimento_Distribuzione|Valori_Da_Prospetti|Riscaldamento|Fattore_Di_Correzione"))
                        ' A missing or zero correction factor is shown as 1, which also satisfies
                        ' the range check in ValidateForm.
                        If LoadNum(txtFattoreCorr.Text) = 0 Then
                            'Popolo con il valore di default il fattore di corezione nel caso fosse assente
                            txtFattoreCorr.Text = "1"
                        End If
                    Case 1
                        ' Hands over the same Rendimento_Distribuzione node that ucAppA.SalvaXML
                        ' receives when saving, so the sub-control reads its own subtree.
                        Dim objCercaAppA As Chilkat.Xml = XMLPointerToPath(objCerca, "Rendimento_Distribuzione")
                        ucAppA.leggiDati(objCercaAppA)
                    Case 2
                        TxtEtaD.Text = LoadNum(XMLValueFromPath(objCerca, "Rendimento_Distribuzione|Inserimento_Manuale|Riscaldamento")).ToString("N02")
                End Select

                Dim objCercaAD As Chilkat.Xml = objCerca.FindChild("Ausiliari_Distribuzione")
                If objCercaAD IsNot Nothing Then
                    ' A search with Nothing as the starting point runs through the whole subtree
                    ' under Ausiliari_Distribuzione.
                    Dim objCercaAcq As Chilkat.Xml = objCercaAD.SearchForTag(Nothing, "Ad_Acqua")
                    If objCercaAcq IsNot Nothing Then
                        ucWpo.TpWpo.bPresenti = LoadBool(objCercaAcq.GetChildContent("Ausiliari_Presenti"))

                        Dim objCercaFunz As Chilkat.Xml = objCercaAcq.SearchForTag(Nothing, "Tipo_Funzionamento")
                        ' The codes in the XML are 1-based and the sub-control works with 0-based
                        ' values.
                        If objCercaFunz IsNot Nothing Then ucWpo.TpWpo.tipoFunzionamento = LoadNum(objCercaFunz.GetChildContent("Codice")) - 1
                        Dim objCercaOrDati As Chilkat.Xml = objCercaAcq.SearchForTag(Nothing, "Origine_Dei_Dati")
                        If objCercaOrDati IsNot Nothing Then ucWpo.TpWpo.origineDati = LoadNum(objCercaOrDati.GetChildContent("Codice")) - 1

                        ucWpo.TpWpo.PortataH2O = LoadNum(objCercaAcq.GetChildContent("Portata_Acqua"))
                        ucWpo.TpWpo.prevalenza = LoadNum(objCercaAcq.GetChildContent("Prevalenza_Richiesta"))
                        ucWpo.TpWpo.Wpo = LoadNum(objCercaAcq.GetChildContent("Potenza_Elettrica_Pompa"))
                        ' Called after every TpWpo field is set, so the sub-control receives the
                        ' complete set of values at once.
                        ucWpo.AssegnaDatiWpo()
                    End If
                End If


            End If
        Else
            ' With no Distribuzione node there is nothing to load, so the form is simply cleared.
            resettaDati()
        End If


    End Sub

    ''' <summary>
    ''' Returns the Zona with the given guid, or Nothing when there is no such node or no
    ''' Distribuzione node.
    ''' </summary>
    Private Function getElementoSelezionato(ByVal sGuid As String) As Chilkat.Xml
        getElementoSelezionato = Nothing

        If xmlDistribuz IsNot Nothing Then

            Dim temp As Chilkat.Xml = xmlDistribuz.GetChildWithAttr("Zona", "guid", sGuid)

            If temp IsNot Nothing Then
                getElementoSelezionato = temp
            End If

        End If
    End Function

    ''' <summary>
    ''' Builds one display item from a single Zona node, using the same rules as the loop in
    ''' leggiCircuiti. With a Nothing node it returns an empty item.
    ''' </summary>
    Private Function leggiXmlLst(ByVal xn0 As Chilkat.Xml) As cDistribuzioneHW
        Dim distTmp As New cDistribuzioneHW

        If xn0 IsNot Nothing Then
            Dim xnRend As Chilkat.Xml
            Dim xn1 As Chilkat.Xml
            ' Adds a guid to the node when it has none. When called from btnDuplica_Click, that
            ' guid is overwritten straight away.
            If xn0.GetAttrValue("guid") Is Nothing Then
                distTmp.Guid = getGUID()
                xn0.AddAttribute("guid", distTmp.Guid)
            Else
                distTmp.Guid = xn0.GetAttrValue("guid")
            End If

            distTmp.Descrizione = xn0.GetChildContent("Descrizione")

            xnRend = xn0.GetChildWithTag("Rendimento_Distribuzione")
            If xnRend IsNot Nothing Then

                xn1 = xnRend.GetChildWithTag("Metodo_Di_Calcolo")

                If xn1 IsNot Nothing Then
                    distTmp.Metodo = xn1.GetChildContent("Descrizione")
                    distTmp.Image = impostaImmagineMetodo(LoadNum(xn1.GetChildContent("Codice")) - 1)
                    Select Case (LoadNum(xn1.GetChildContent("Codice")) - 1)
                        Case 0
                            distTmp.Trasmittanza = "--"
                            distTmp.Lunghezza = "--"
                            distTmp.PosTubi = "--"
                        Case 1
                            distTmp.Trasmittanza = LoadNum(XMLValueFromPath(xnRend, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Trasmittanza_Elementi")).ToString("N03")
                            distTmp.Lunghezza = LoadNum(XMLValueFromPath(xnRend, "Appendice_A|Lunghezza_Elementi")).ToString("N02")
                            distTmp.PosTubi = gArrayPosTubazioni(LoadNum(XMLValueFromPath(xnRend, "Appendice_A|Posizione_Tubazioni|Codice")) - 1)
                        Case 2
                            distTmp.Trasmittanza = "--"
                            distTmp.Lunghezza = "--"
                            distTmp.PosTubi = "--"
                    End Select

                    distTmp.Wpo = LoadNum(XMLValueFromPath(xn0, "Ausiliari_Distribuzione|Ad_Acqua|Potenza_Elettrica_Pompa"))
                End If
            End If
        End If
        Return distTmp
    End Function


    Private Function ValidateForm() As Boolean
        'Controllo se tutti i campi sono stati compilati: se lo sono ritorno False altrimenti ritorno True.
        ValidateForm = False
        ' Old messages and error highlights are cleared first, so only the errors found in this
        ' pass are shown.
        ucMsg.CancellaMessaggi()

        txtDescrizioneZonaDist.Background = Brushes.White
        txtFattoreCorr.Background = Brushes.White
        TxtEtaD.Background = Brushes.White

        ' Gray 172 and the cleared thickness restore the normal look of a combo marked red in an
        ' earlier pass.
        cboMetodoCalcolo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboMetodoCalcolo.ClearValue(Control.BorderThicknessProperty)
        cboTipoImp.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoImp.ClearValue(Control.BorderThicknessProperty)

        If Trim(txtDescrizioneZonaDist.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizioneZonaDist.Background = Brushes.Salmon
            ValidateForm = True
        End If

        If cboMetodoCalcolo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati del rendimento!")
            cboMetodoCalcolo.BorderBrush = Brushes.Salmon
            cboMetodoCalcolo.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If
        ' The plant type is required only for the table method. Other methods ignore cboTipoImp.
        If cboMetodoCalcolo.SelectedIndex = 0 Then
            If cboTipoImp.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare il Tipo di impianto!")
                cboTipoImp.BorderBrush = Brushes.Salmon
                cboTipoImp.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If

        ' An empty or zero factor counts as missing. The accepted range is greater than 0 up to 1,
        ' so "1,2" read as 1.2 is rejected.
        Dim valTmp As Single = LoadNum(txtFattoreCorr.Text)

        If cboMetodoCalcolo.SelectedIndex = 0 Then
            If valTmp = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire il Fattore di correzione!")
                txtFattoreCorr.Background = Brushes.Salmon
                ValidateForm = True
            ElseIf valTmp < 0 Or valTmp > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fattore di correzione!")
                txtFattoreCorr.Background = Brushes.Salmon
                ValidateForm = True
            End If
            ' The text is rewritten with three decimals even when the value was rejected.
            txtFattoreCorr.Text = valTmp.ToString("N03")
        End If

        valTmp = LoadNum(TxtEtaD.Text)
        ' The manual efficiency follows the same rule: a value greater than 0 up to 1 is required
        ' when the manual method is selected.
        If cboMetodoCalcolo.SelectedIndex = 2 Then
            If valTmp = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire il Rendimento di distribuzione al netto del recupero!")

                TxtEtaD.Background = Brushes.Salmon
                ValidateForm = True
            ElseIf valTmp < 0 Or valTmp > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di distribuzione al netto del recupero!")
                TxtEtaD.Background = Brushes.Salmon
                ValidateForm = True
            End If
            TxtEtaD.Text = valTmp.ToString("N03")
        End If

        'Controllo l'Appendice A
        If Not ValidateForm Then
            ValidateForm = ucWpo.ValidateForm()
            If tabAppA.Visibility = Windows.Visibility.Visible Then
                ValidateForm = ucAppA.ValidateForm() Or ValidateForm
            End If

        End If
    End Function

    Private Sub SalvaXMLDistribuzione()
        'xmlDistribuz è un xml che contiene tutti i tratti (esempio: <Distribuzione><Zona guid="001">.....

        Dim xnZona As Chilkat.Xml

        ' First save: there are no Zona nodes yet. The Riscaldamento and Distribuzione nodes are
        ' found or created, and a new Zona with a fresh guid is made; that guid replaces
        ' selectedGuid.
        If xmlDistribuz Is Nothing OrElse xmlDistribuz.NumChildren = 0 Then
            'Nel caso di primo inserimento
            If xmlElemento IsNot Nothing Then

                ' Only an Impianto node is moved down to Riscaldamento. Any other node is used as
                ' the parent of Distribuzione as it is.
                If xmlElemento.Tag = "Impianto" Then

                    If Not xmlElemento.HasChildWithTag("Riscaldamento") Then
                        xmlElemento = xmlElemento.NewChild("Riscaldamento", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento")
                    End If
                End If

                If xmlElemento.HasChildWithTag("Distribuzione") Then
                    xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")
                Else
                    xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
                End If
                selectedGuid = getGUID()
                xnZona = xmlDistribuz.NewChild("Zona", "")

                xnZona.AddAttribute("guid", selectedGuid)

            End If
        Else
            ' Existing node: its children are removed and rebuilt from the form. The guid
            ' attribute survives because only children are removed. If no Zona matches, nothing is
            ' written.
            xnZona = xmlDistribuz.SearchForAttribute(xmlDistribuz, "Zona", "guid", selectedGuid)
            If xnZona IsNot Nothing Then
                xnZona.RemoveAllChildren()
            End If
        End If

        If xnZona IsNot Nothing Then

            If txtDescrizioneZonaDist.Text <> "" Then

                Dim tTmp As String = txtDescrizioneZonaDist.Text

                xnZona.NewChild("Descrizione", tTmp)

                Dim xnTmp As Chilkat.Xml

                ' An empty node is written for every save, whatever the method.
                xnTmp = xnZona.NewChild("Modalita_Funzionamento", "")

                xnTmp = xnZona.NewChild("Rendimento_Distribuzione", "")

                Dim xnMetodoCalc As Chilkat.Xml = xnTmp.NewChild("Metodo_Di_Calcolo", "")

                ' The code is the combo index plus one, mirroring the minus one applied on
                ' reading. For example, Appendice A at index 1 is stored as 2.
                xnMetodoCalc.NewChild("Codice", (cboMetodoCalcolo.SelectedIndex + 1))
                xnMetodoCalc.NewChild("Descrizione", cboMetodoCalcolo.Text)

                Dim xnTTmp As Chilkat.Xml
                '################################################
                Select Case cboMetodoCalcolo.SelectedIndex
                    Case 0
                        '' Inserimento da prospetti
                        xnMetodoCalc = xnTmp.NewChild("Valori_Da_Prospetti", "")
                        Dim xnRiscVraria As Chilkat.Xml = xnMetodoCalc.NewChild("Riscaldamento", "")
                        xnTTmp = xnRiscVraria.NewChild("Tipo_Impianto", "")
                        xnTTmp.NewChild("Codice", (cboTipoImp.SelectedIndex + 1))
                        xnTTmp.NewChild("Descrizione", cboTipoImp.Text)
                        xnRiscVraria.NewChild("Valore", ReplaceComma(txtEtaD21.Text))
                        xnRiscVraria.NewChild("Fattore_Di_Correzione", ReplaceComma(txtFattoreCorr.Text))
                    Case 1
                        ' Appendice A...
                        ucAppA.SalvaXML(xnTmp)
                    Case 2
                        ' Inserimento dati manuale
                        xnMetodoCalc = xnTmp.NewChild("Inserimento_Manuale", "")
                        xnMetodoCalc.NewChild("Riscaldamento", ReplaceComma(TxtEtaD.Text))
                End Select

                '################################################
                xnTmp = xnZona.NewChild("Ausiliari_Distribuzione", Nothing)
                xnMetodoCalc = xnTmp.NewChild("Ad_Acqua", Nothing)

                Call ucWpo.SalvaXML(xnMetodoCalc)

            End If
        End If

        xnZona = Nothing

    End Sub

    Public Sub Salva()
        If Applica() Then
            ' The position is kept so the same row can be selected again after the list is rebuilt
            ' from the XML.
            Dim posList As Integer = lstElementi.SelectedIndex
            SalvaXMLDistribuzione()
            listDistribuzioniH = New List(Of cDistribuzioneHW)
            ' The binding is detached before the list object is replaced, then attached to the
            ' rebuilt list. Restoring the index raises SelectionChanged, which loads the saved
            ' node again.
            lstElementi.ItemsSource = Nothing
            leggiCircuiti()
            lstElementi.ItemsSource = listDistribuzioniH
            lstElementi.SelectedIndex = posList
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If

    End Sub

    ''' <summary>
    ''' Inverts ValidateForm: True means the form has no errors and may be saved.
    ''' </summary>
    Public Function Applica() As Boolean
        Applica = False
        If Not ValidateForm() Then Applica = True
    End Function

    ''' <summary>
    ''' Clears only the form fields. The XML and the list are left as they are.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub
#End Region


End Class
