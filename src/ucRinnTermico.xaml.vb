' Edits the solar thermal generation subsystems kept in a Chilkat XML tree. Each Sottosistema
' under the Generazione node whose Tipo|Codice is 1 appears as a cTermico in lstElementi, keyed by
' its guid attribute. Selecting an entry copies that node into the form through caricaDati. Salva
' validates the form, rewrites the node through SalvaXMLTermico, moves solar nodes ahead of the
' other generators and rebuilds the list. selectedGuid ties the selected entry to its node and
' must be set before caricaDati or SalvaXMLTermico runs. Combo choices are stored as Codice =
' index + 1, visible boxes and grid rows decide which fields ValidateForm checks, and Option
' Compare Text makes string tests such as the tag comparisons ignore case.
Option Compare Text

Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ucRinnTermico
    ''' <summary>
    ''' Set by the host before Loaded. Loaded and SalvaXMLTermico may replace it with its
    ''' Riscaldamento_ACS child, so after loading it points at that node rather than at the one
    ''' passed in.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml
    ''' <summary>
    ''' The Generazione node whose Sottosistema children are listed and edited. It is Nothing until
    ''' Loaded finds it or SalvaXMLTermico creates it, and most XML edits in the class check for
    ''' that first.
    ''' </summary>
    Private xmlGenerazioni As Chilkat.Xml
    ''' <summary>
    ''' Items source of lstElementi, one entry per solar Sottosistema in document order.
    ''' LeggiTermici replaces the instance, so ItemsSource must be assigned again after it runs.
    ''' </summary>
    Dim listTermico As New List(Of cTermico)
    ''' <summary>
    ''' Rows of grdDatiOstruzioni. gestioneOstruzioni and caricaDati both replace this collection
    ''' and rebind the grid each time they do.
    ''' </summary>
    Dim listOstruzioni As New ObservableCollection(Of Ostruzione)
    ''' <summary>
    ''' Reflectance choices as "value - description" text. The general combo uses them after its
    ''' manual entry and the twelve month combos use them directly; SalvaXMLTermico splits this text
    ''' on " - ".
    ''' </summary>
    Dim listRiflettanza As List(Of String)
    ''' <summary>
    ''' Guid of the element being edited, used as the key to find its Sottosistema node with
    ''' GetChildWithAttr. An empty string means no element is selected.
    ''' </summary>
    Dim selectedGuid As String = ""
    ''' <summary>
    ''' Defaults for the chosen collector type. cboTipologiaCollettore sets them, and they are
    ''' copied into the fields when the Nloop, Uloop or IAM combos pick their predefined option.
    ''' </summary>
    Dim n0Predefinito, a1Predefinito, a2Predefinito, iamPredefinito As Double
    ''' <summary>
    ''' True while btnImporta_Click fills the form from a downloaded catalogue entry. It stops
    ''' lstElementi_SelectionChanged from loading, and it makes SalvaXMLTermico write only the node
    ''' header.
    ''' </summary>
    Dim bImporta As Boolean
    ''' <summary>
    ''' Sottosistema node last looked up by caricaDati or created by btnAggiungi_Click. ValidateForm
    ''' takes its guid for the description uniqueness check.
    ''' </summary>
    Dim xmlgenera As Chilkat.Xml

    ''' <summary>
    ''' Runs each time the control is loaded. It resolves the XML nodes, fills the combos, clears
    ''' the form, lists the solar subsystems and opens the first one. popolaCombo must run before
    ''' resettaDati, because resettaDati selects indexes, such as 13 in cboRiflettanza, that exist
    ''' only once the items are added.
    ''' </summary>
    Private Sub ucRinnTermico_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        bImporta = False
        'Read xml
        If Not (xmlElemento Is Nothing) Then

            ' Three cases are handled. xmlElemento contains Riscaldamento_ACS, or is that node
            ' itself, or is another node that gets a new empty Riscaldamento_ACS child. Only the
            ' first case assigns xmlGenerazioni here; in the other two it keeps its value, and
            ' SalvaXMLTermico finds or creates Generazione when it is Nothing.
            If xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then
                xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")

                If (Not xmlElemento Is Nothing) Then
                    xmlGenerazioni = xmlElemento.GetChildWithTag("Generazione")
                    ' Publishes the Generazione node through the shared xmlRiscAcs_Generazione
                    ' variable.
                    xmlRiscAcs_Generazione = xmlGenerazioni
                End If
            ElseIf xmlElemento.Tag <> "Riscaldamento_ACS" Then
                xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
            End If
        End If

        popolaCombo()
        CaricoCircuitiP()
        resettaDati()

        LeggiTermici()
        ' Bound only after LeggiTermici, because LeggiTermici creates a new list instance.
        lstElementi.ItemsSource = listTermico
        If (lstElementi.Items.Count > 0) Then
            ' Setting the index raises lstElementi_SelectionChanged, which already loads this
            ' element. The code below then sets selectedGuid from listTermico(0), loads the
            ' element again and shows panDati, which resettaDati had hidden.
            lstElementi.SelectedIndex = 0
            selectedGuid = listTermico(0).Guid
            If selectedGuid = "" Then
            Else
                caricaDati()
                panDati.Visibility = Windows.Visibility.Visible
            End If
        End If

        ' Rebinds the grid to the current collection, which resettaDati or caricaDati may have
        ' replaced through gestioneOstruzioni.
        grdDatiOstruzioni.ItemsSource = listOstruzioni

    End Sub



    ''' <summary>
    ''' Loads the chosen element into the form. With no selection (-1), as after a delete or reset,
    ''' nothing happens. During an import the handler is skipped, so refreshing the list cannot
    ''' overwrite the imported values with the node that holds only its header.
    ''' </summary>
    Private Sub lstElementi_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstElementi.SelectionChanged
        If lstElementi.SelectedIndex = -1 Or bImporta = True Then
            Exit Sub
        End If

        Dim elemTmp As cTermico
        ' TryCast gives Nothing for an item that is not a cTermico, and then the form is cleared
        ' and hidden.
        elemTmp = TryCast(lstElementi.SelectedItem, cTermico)
        selectedGuid = ""
        If (elemTmp IsNot Nothing) Then

            selectedGuid = elemTmp.Guid

            ' An empty guid leaves the form as it is; only an element with a guid is read from
            ' XML.
            If selectedGuid = "" Then
            Else
                caricaDati()
                panDati.Visibility = Windows.Visibility.Visible
            End If
        Else
            resettaDati()
            panDati.Visibility = Windows.Visibility.Hidden
        End If

        ' Duplicate and delete follow the selection.
        gestPulsanti()
    End Sub

    '#Events BTN

    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        ' The XML node is created first, with only the guid attribute and a Descrizione, so
        ' caricaDati finds it by guid once AggiungiElemento selects the new entry. Without a
        ' Generazione node only the list entry is added, and SalvaXMLTermico creates the node on
        ' save.
        Dim guidTmp As String = getGUID()
        If Not (xmlGenerazioni Is Nothing) Then
            xmlgenera = xmlGenerazioni.NewChild("Sottosistema", "")
            xmlgenera.AddAttribute("guid", guidTmp)
            xmlgenera.NewChild("Descrizione", "Nuovo solare termico")
        End If

        Dim etmp As New cTermico With {.Guid = guidTmp, .Descrizione = "Nuovo solare termico", .Superficie = 0, .bRisc = False, .bAcs = False, .Image = "SolarPanel"}
        AggiungiElemento(etmp)
        panDati.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Appends the element, selects the new last row and loads it. The selection change raises
    ''' lstElementi_SelectionChanged for the same guid. resettaDati then clears the form and hides
    ''' panDati, so the panel is shown again after caricaDati refills it from the node.
    ''' </summary>
    Private Sub AggiungiElemento(elemTmp As cTermico)
        listTermico.Add(elemTmp)
        ' Items.Refresh is needed because a List(Of T) raises no change notifications to the bound
        ' list.
        lstElementi.Items.Refresh()
        lstElementi.SelectedIndex = lstElementi.Items.Count - 1
        selectedGuid = elemTmp.Guid
        resettaDati()
        If selectedGuid = "" Then
        Else
            caricaDati()
            panDati.Visibility = Windows.Visibility.Visible
        End If
    End Sub



    ''' <summary>
    ''' Copies the selected element. Its XML node is serialised and parsed into a separate tree,
    ''' given a fresh guid and appended to Generazione, and a matching cTermico is added. It needs
    ''' both a selected item and a Generazione node. A selected item with no XML node does nothing.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        Dim elemTmp As cTermico
        Dim xmlret As Chilkat.Xml
        elemTmp = TryCast(lstElementi.SelectedItem, cTermico)
        If Not (elemTmp Is Nothing) And Not (xmlGenerazioni Is Nothing) Then
            Dim newElem As New cTermico
            Dim xRif As Chilkat.Xml = getElementoSelezionato(elemTmp.Guid)
            xmlret = New Chilkat.Xml
            If Not xRif Is Nothing Then
                ' GetXml followed by LoadXml gives an independent copy, so editing the duplicate
                ' leaves the source node unchanged.
                xmlret.LoadXml(xRif.GetXml)
                newElem.Descrizione = elemTmp.Descrizione
                newElem.Superficie = elemTmp.Superficie
                newElem.bRisc = elemTmp.bRisc
                newElem.bAcs = elemTmp.bAcs
                newElem.Image = elemTmp.Image

                newElem.Guid = getGUID()
                ' Without a new guid the copy would share the source's key, and GetChildWithAttr
                ' would return whichever of the two nodes comes first.
                xmlret.UpdateAttribute("guid", newElem.Guid)

                ' AddChildTree appends the copy as the last child of Generazione.
                xmlGenerazioni.AddChildTree(xmlret)
                lstElementi.Items.Refresh()

                lstElementi.SelectedIndex = lstElementi.Items.Count - 1
                xmlret = Nothing
                ' AggiungiElemento adds the list entry, selects the last row again and loads the
                ' copy from its new node.
                AggiungiElemento(newElem)
            End If

        End If
    End Sub



    ''' <summary>
    ''' Deletes the selected element from both the list and the XML tree, after a Yes/No
    ''' confirmation.
    ''' </summary>
    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        If lstElementi.SelectedIndex <> -1 Then
            ' listTermico is the ItemsSource, so the item's position in Items equals its index in
            ' listTermico.
            Dim IDX As Integer = lstElementi.Items.IndexOf(lstElementi.SelectedItem)

            'Messaggio in ingresso
            Dim res As MessageBoxResult = MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " & listTermico.Item(IDX).Descrizione & "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information)
            If res = System.Windows.MessageBoxResult.Yes Then
                listTermico.RemoveAt(IDX)
                lstElementi.Items.Refresh()

                'modifica xml
                Dim xmlTmp As Chilkat.Xml = Nothing
                If Not xmlGenerazioni Is Nothing Then
                    ' The node is found by selectedGuid, which lstElementi_SelectionChanged keeps
                    ' equal to the selected item's guid.
                    xmlTmp = xmlGenerazioni.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
                End If
                If Not xmlTmp Is Nothing Then
                    xmlTmp.RemoveFromTree()
                    xmlTmp = Nothing
                End If
                selectedGuid = ""
                resettaDati()
                panDati.Visibility = Windows.Visibility.Hidden
                ' With SelectedIndex at -1 the selection handler returns at once, and gestPulsanti
                ' then disables duplicate and delete.
                lstElementi.SelectedIndex = -1

                gestPulsanti()
            End If

        End If
    End Sub



    ''' <summary>
    ''' After confirmation, removes every solar subsystem from XML and empties the list. Other
    ''' generator types under Generazione stay in place.
    ''' </summary>
    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click
        If Not xmlElemento Is Nothing Then
            'Messaggio in ingresso
            Dim res As MessageBoxResult = MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information)
            If res = System.Windows.MessageBoxResult.Yes Then

                ' Removes only the subsystems with Tipo|Codice 1 that LeggiTermici lists.
                xmlGenerazioni = xmlElemento.GetChildWithTag("Generazione")
                If Not xmlGenerazioni Is Nothing Then
                    ' NextSibling is read before RemoveFromTree, so the walk can go on from the
                    ' right place once the current node has been detached from Generazione.
                    Dim xCur As Chilkat.Xml = xmlGenerazioni.FirstChild
                    Dim xNext As Chilkat.Xml
                    Do Until xCur Is Nothing
                        xNext = xCur.NextSibling
                        If CInt(LoadNum(XMLValueFromPath(xCur, "Tipo|Codice"))) = 1 Then xCur.RemoveFromTree()
                        xCur = xNext
                    Loop
                End If
                selectedGuid = ""
                resettaDati()
                lstElementi.SelectedIndex = -1
                lstElementi.SelectedItem = Nothing
                ' listTermico is cleared in place rather than replaced, so the ItemsSource binding
                ' stays valid and needs only a refresh.
                listTermico.Clear()
                lstElementi.Items.Refresh()
                panDati.Visibility = Windows.Visibility.Hidden
                gestPulsanti()
            End If

        End If
    End Sub



    ''' <summary>
    ''' Imports a collector from the online catalogue. The user picks an entry in wndGeneratori,
    ''' filtered to type 1, and its XML is downloaded to a temporary file. A node header is saved
    ''' under a new guid and the form is filled from the catalogue data. The remaining fields reach
    ''' XML only when the user saves.
    ''' </summary>
    Private Sub btnImporta_Click(sender As Object, e As RoutedEventArgs) Handles btnImporta.Click
        Dim wnd As New wndGeneratori
        wnd.tipoGeneratore = 1
        If wnd.ShowDialog Then
            If Not wnd.generatoreSel Is Nothing Then
                Dim codice As String = wnd.generatoreSel.Codice
                Dim elemTmp As New cTermico
                ' A catalogue entry without a guid gets one. Each imported entry gets its own new
                ' guid as the key of its list entry and XML node, so repeated imports stay separate.
                If wnd.generatoreSel.Guid = "" Then
                    wnd.generatoreSel.Guid = getGUID()
                End If
                elemTmp.Guid = getGUID()
                elemTmp.Descrizione = wnd.generatoreSel.Descrizione
                elemTmp.Image = "SolarPanel"
                elemTmp.bRisc = False
                elemTmp.bAcs = False


                ' The catalogue export is addressed by the entry's codice. It is stored as codice
                ' plus .xml in an MC subfolder of the temp path, and that folder is created if it
                ' is missing.
                Dim fileXML As String = urlArchivi() & "Generatori/Esporta.aspx?id=1&codice=" & codice
                Dim fileXMLN As String = codice & ".xml"
                Dim _tempFolder As String = Path.GetTempPath & "MC\"
                If Not Directory.Exists(_tempFolder) Then Directory.CreateDirectory(_tempFolder)

                If scaricaFile(fileXML, _tempFolder & fileXMLN) = True Then
                    Dim xmlImport As New Chilkat.Xml
                    xmlImport.LoadXmlFile(_tempFolder & fileXMLN)
                    ' When the loaded root reports Cdata, its content is expanded with UnzipTree
                    ' before it is read.
                    If xmlImport.Cdata = True Then
                        xmlImport.UnzipTree()
                    End If

                    ' A document without children is taken as a failed download, and nothing is
                    ' added.
                    If xmlImport.NumChildren > 0 Then
                        'imposto variabile bImporta
                        bImporta = True
                        ' The order of these steps matters. bImporta blocks the selection handler
                        ' and limits SalvaXMLTermico to the header. The entry and selectedGuid are
                        ' set before the save, so SalvaXMLTermico creates the node under this
                        ' guid. caricaDaImportazione then fills the form.
                        listTermico.Add(elemTmp)
                        selectedGuid = elemTmp.Guid

                        ' Index 0 is written as Specifica_Tecnica_Calcolo Codice 1 in the header.
                        cboSpecificaTecnica.SelectedIndex = 0
                        'salvo XML prima dell'import
                        SalvaXMLTermico()
                        caricaDaImportazione(xmlImport)
                        lstElementi.Items.Refresh()
                        lstElementi.SelectedIndex = lstElementi.Items.Count - 1
                    End If
                    ' The temporary file is deleted after it is read, including when the download
                    ' held no children.
                    If File.Exists(_tempFolder & fileXMLN) Then File.Delete(_tempFolder & fileXMLN)
                End If
            End If

            wnd.Close()
        End If
        ' bImporta is cleared and gChanged is set every time the handler ends, whether or not an
        ' entry was imported.
        bImporta = False
        gChanged = True
    End Sub

    '#End Events BTN

    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        ' Preview handler for numeric text boxes. A first character that is a digit, or a dot,
        ' comma or minus sign, is let through. Any other input is marked as handled, which
        ' discards it.
        If Char.IsNumber(e.Text, 0) OrElse e.Text = "." Or e.Text = "," Or e.Text = "-" Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged
    End Sub

    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        ' Index 0 (manual entry) shows only the monthly energy box. Any other index, including -1,
        ' shows the collector, Nloop, Uloop and IAM boxes. ValidateForm checks a box's fields only
        ' while it is visible, so this choice also decides what must be filled in.
        Select Case cboOrigineDati.SelectedIndex
            Case 0
                gboxInsManEnergia.Visibility = Windows.Visibility.Visible
                gboxCollettore.Visibility = Windows.Visibility.Hidden
                gboxNLoop.Visibility = Windows.Visibility.Hidden
                gboxUloop.Visibility = Windows.Visibility.Hidden
                gboxIAM.Visibility = Windows.Visibility.Hidden

            Case Else
                gboxInsManEnergia.Visibility = Windows.Visibility.Hidden
                gboxCollettore.Visibility = Windows.Visibility.Visible
                gboxNLoop.Visibility = Windows.Visibility.Visible
                gboxUloop.Visibility = Windows.Visibility.Visible
                gboxIAM.Visibility = Windows.Visibility.Visible
        End Select

        'gestione box successivi
        If chkAccumuloAcqua.IsChecked = True Then
            ' The storage and auxiliaries boxes are set again from their checkboxes, because
            ' several handlers change their visibility.
            gboxFst.Visibility = Windows.Visibility.Visible
        Else
            gboxFst.Visibility = Windows.Visibility.Hidden
        End If

        If chkCircolazioneForzata.IsChecked = True Then
            gboxFabbisognoAusiliari.Visibility = Windows.Visibility.Visible
        Else
            gboxFabbisognoAusiliari.Visibility = Windows.Visibility.Hidden
        End If
    End Sub


    Private Sub cboRiflettanza_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRiflettanza.SelectionChanged
        cboRiflettanza_Cambio()
    End Sub
    Private Sub cboRifletGen_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletGen.SelectionChanged
        ' A month combo that differs from the general choice (general index minus one) sets the
        ' general combo to index 0, manual entry. Example: general index 13 puts every month at
        ' 12. Picking 5 for February gives 5 ≠ 12, so the general combo drops to 0.
        ' cboRiflettanza_Cambio ignores index 0, so the months are left alone.
        If Not cboRifletGen.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletFeb_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletFeb.SelectionChanged
        If Not cboRifletFeb.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletMar_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletMar.SelectionChanged
        If Not cboRifletMar.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletApr_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletApr.SelectionChanged
        If Not cboRifletApr.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletMag_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletMag.SelectionChanged
        If Not cboRifletMag.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletGiu_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletGiu.SelectionChanged
        If Not cboRifletGiu.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletLug_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletLug.SelectionChanged
        If Not cboRifletLug.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletAgo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletAgo.SelectionChanged
        If Not cboRifletAgo.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletSet_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletSet.SelectionChanged
        If Not cboRifletSet.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletOtt_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletOtt.SelectionChanged
        If Not cboRifletOtt.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletNov_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletNov.SelectionChanged
        If Not cboRifletNov.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub
    Private Sub cboRifletDic_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRifletDic.SelectionChanged
        If Not cboRifletDic.SelectedIndex = cboRiflettanza.SelectedIndex - 1 Then cboRiflettanza.SelectedIndex = 0
    End Sub


    Private Sub txtOstruzioni_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles txtOstruzioni.ValueChanged
        ' The spinner value sets the number of obstruction rows.
        gestioneOstruzioni()
    End Sub

    Private Sub grdDatiOstruzioni_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs) Handles grdDatiOstruzioni.CellEditEnding
        ' On leaving a cell, commas are turned into dots before LoadNum. The value is then written
        ' back formatted as N02, two decimals in the current culture.
        If TypeOf e.EditingElement Is TextBox Then
            Dim textBox As TextBox = TryCast(e.EditingElement, TextBox)
            Dim tempValue As String = textBox.Text.Replace(",", ".")
            textBox.Text = LoadNum(tempValue).ToString("N02")
        End If
    End Sub
    Private Sub grdDatiOstruzioni_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles grdDatiOstruzioni.PreviewTextInput
        ' Obstruction cells accept only digits, comma and dot; the minus sign is not accepted
        ' here.
        Dim regex As New System.Text.RegularExpressions.Regex("[0123456789,.]")
        If Not regex.IsMatch(e.Text) Then e.Handled = True
    End Sub


    Private Sub cboTipologiaCollettore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipologiaCollettore.SelectionChanged
        ' Loads the default coefficients for the chosen collector type. Index -1, set by
        ' resettaDati, keeps the previous defaults. The three Cambio calls then copy the new
        ' defaults into any field whose combo already has its predefined option. Example: index 2
        ' gives n0 0.78, a1 3.5, a2 15/1000 = 0.015 and IAM 0.94; with cboUloop at index 1, txtA1
        ' becomes 3.5 and txtA2 0.015.
        Select Case cboTipologiaCollettore.SelectedIndex
            Case 0
                n0Predefinito = 0.9
                a1Predefinito = 1.8
                a2Predefinito = 8 / 1000
                iamPredefinito = 0.97
            Case 1
                n0Predefinito = 0.9
                a1Predefinito = 1.8
                a2Predefinito = 8 / 1000
                iamPredefinito = 1
            Case 2
                n0Predefinito = 0.78
                a1Predefinito = 3.5
                a2Predefinito = 15 / 1000
                iamPredefinito = 0.94
            Case 3
                n0Predefinito = 0.76
                a1Predefinito = 15.0
                a2Predefinito = 0
                iamPredefinito = 1
        End Select

        ' The Nloop, Uloop and IAM boxes and grdCircolazioneForzata are shown whatever index is
        ' chosen.
        gboxNLoop.Visibility = Windows.Visibility.Visible

        gboxUloop.Visibility = Windows.Visibility.Visible

        gboxIAM.Visibility = Windows.Visibility.Visible
        grdCircolazioneForzata.Visibility = Windows.Visibility.Visible

        cboNloop_Cambio()
        cboUloop_Cambio()
        cboIAM_Cambio()
    End Sub

    Private Sub cboNloop_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboNloop.SelectionChanged
        cboNloop_Cambio()
    End Sub
    Private Sub cboUloop_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUloop.SelectionChanged
        cboUloop_Cambio()
    End Sub
    Private Sub cboIAM_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboIAM.SelectionChanged
        cboIAM_Cambio()
    End Sub


    Private Sub chkAccumuloAcqua_Checked(sender As Object, e As RoutedEventArgs) Handles chkAccumuloAcqua.Checked
        ' Enabling storage opens rows 1 and 2 of grdFst and resyncs the auxiliary heater rows. Row
        ' 1 is the one ValidateForm tests before it requires Vnom.
        cboAccumulo.IsEnabled = True
        chkPreriscaldatoreAusiliario_Cambio()
        grdFst.RowDefinitions(2).Height = GridLength.Auto
        grdFst.RowDefinitions(1).Height = GridLength.Auto
        gboxFst.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub chkAccumuloAcqua_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkAccumuloAcqua.Unchecked
        ' Index 0 is "(assente)", so cboAccumulo_SelectionChanged then clears and disables
        ' txtVnom.
        cboAccumulo.SelectedIndex = 0
        cboAccumulo.IsEnabled = False
        chkPreriscaldatoreAusiliario_Cambio()
        gboxFst.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub cboAccumulo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAccumulo.SelectionChanged
        ' Index 0 is the "(assente)" entry added by CaricaComboAccumulo, and -1 means no
        ' selection. In both cases there is no volume to enter.
        If cboAccumulo.SelectedIndex <= 0 Then
            txtVnom.Text = ""
            txtVnom.IsEnabled = False
        Else
            txtVnom.IsEnabled = True
        End If
    End Sub
    Private Sub btnAccumulo_Click(sender As Object, e As RoutedEventArgs) Handles btnAccumulo.Click
        ' Reloads the storage list from the shared accumulator XML and keeps the current index.
        CaricaComboAccumulo()
    End Sub

    Private Sub chkPreriscaldatoreAusiliario_Checked(sender As Object, e As RoutedEventArgs) Handles chkPreriscaldatoreAusiliario.Checked
        chkPreriscaldatoreAusiliario_Cambio()
    End Sub
    Private Sub chkPreriscaldatoreAusiliario_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkPreriscaldatoreAusiliario.Unchecked
        chkPreriscaldatoreAusiliario_Cambio()
    End Sub
    Private Sub cboIntegrazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboIntegrazione.SelectionChanged
    End Sub
    Private Sub cboPerditeDistribuzione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPerditeDistribuzione.SelectionChanged
    End Sub

    Private Sub chkCircolazioneForzata_Checked(sender As Object, e As RoutedEventArgs) Handles chkCircolazioneForzata.Checked
        ' Showing the box also recomputes the power for the chosen origin, so the default formula
        ' uses the current aperture surface.
        gboxFabbisognoAusiliari.Visibility = Windows.Visibility.Visible
        cboPotenzaNominaleAusiliari_Cambio()
    End Sub
    Private Sub chkCircolazioneForzata_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCircolazioneForzata.Unchecked
        gboxFabbisognoAusiliari.Visibility = Windows.Visibility.Hidden
    End Sub
    Private Sub cboPotenzaNominaleAusiliari_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPotenzaNominaleAusiliari.SelectionChanged
        cboPotenzaNominaleAusiliari_Cambio()
    End Sub

    '#metodi
    Private Sub gestPulsanti()
        ' Duplicate and delete act on the selected item, so they are enabled only while one
        ' exists.
        If lstElementi.SelectedItem Is Nothing Then
            btnDuplica.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            btnDuplica.IsEnabled = True
            btnElimina.IsEnabled = True
        End If
    End Sub

    Private Sub popolaCombo()
        ' Each entry is a reflectance formatted with two decimals in the current culture, then " -
        ' ", then a description. SalvaXMLTermico splits on " - " to store the number and the text
        ' separately, so the separator must not appear inside a description.
        listRiflettanza = New List(Of String)
        listRiflettanza.Add(Format(0.75, "0.00") & " - Neve (caduta di fresco o con film di ghiaccio)")
        listRiflettanza.Add(Format(0.07, "0.00") & " - Superfici acquose")
        listRiflettanza.Add(Format(0.14, "0.00") & " - Suolo (creta,marne)")
        listRiflettanza.Add(Format(0.04, "0.00") & " - Strade sterrate")
        listRiflettanza.Add(Format(0.07, "0.00") & " - Bosco di conifere d'inverno")
        listRiflettanza.Add(Format(0.26, "0.00") & " - Bosco in autunno/campi con raccolti maturi e piante")
        listRiflettanza.Add(Format(0.1, "0.00") & " - Asfalto invecchiato")
        listRiflettanza.Add(Format(0.22, "0.00") & " - Calcestruzzo invecchiato")
        listRiflettanza.Add(Format(0.3, "0.00") & " - Foglie morte")
        listRiflettanza.Add(Format(0.2, "0.00") & " - Erba secca")
        listRiflettanza.Add(Format(0.26, "0.00") & " - Erba verde")
        listRiflettanza.Add(Format(0.13, "0.00") & " - Tetti o terrazzi in bitume")
        listRiflettanza.Add(Format(0.2, "0.00") & " - Pietrisco")
        listRiflettanza.Add(Format(0.27, "0.00") & " - Superfici scure di edifici (mattoni scuri, vernici scure, ecc.)")
        listRiflettanza.Add(Format(0.6, "0.00") & " - Superfici chiare di edifici (mattoni chiari, vernici chiare, ecc.)")


        ' Item order defines the stored code. The item at index i is saved as Codice i + 1 and
        ' read back by caricaDati as Codice - 1, so items must not be reordered or inserted in the
        ' middle.
        cboSpecificaTecnica.Items.Clear()
        cboSpecificaTecnica.Items.Add("UNI/TS 11300-4:2016 ")

        cboUtilizzo.Items.Clear()
        ' Three usage entries give codes 1 to 3. LeggiTermici reads code 1 as bAcs only, code 2 as
        ' bRisc only, and code 3 or 4 as both.
        For c = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(c))
        Next

        cboOrigineDati.Items.Clear()
        cboOrigineDati.Items.Add("Inserimento manuale") '1
        cboOrigineDati.Items.Add("UNI/TS 11300-4:2016 Appendice C") '2

        cboTipologiaCollettore.Items.Clear()
        cboTipologiaCollettore.Items.Add("Collettori a tubi sottovuoto con assorbitore piano") '1
        cboTipologiaCollettore.Items.Add("Collettori a tubi sottovuoto con assorbitore circolare") '2
        cboTipologiaCollettore.Items.Add("Collettori piani vetrati") '3
        cboTipologiaCollettore.Items.Add("Collettori non vetrati") '4

        cboNloop.Items.Clear()
        cboNloop.Items.Add("Dati forniti dal fabbricante") '1
        cboNloop.Items.Add("Dati forniti dal fabbricante con rendimento a perdite nulle predefinito") '2
        cboNloop.Items.Add("Valore predefinito") '3

        cboUloop.Items.Clear()
        cboUloop.Items.Add("Inserimento manuale") '1
        cboUloop.Items.Add("UNI/TS 11300-4 Appendice C, prospetto C.2") '2

        cboIAM.Items.Clear()
        cboIAM.Items.Add("Inserimento manuale") '1
        cboIAM.Items.Add("UNI/TS 11300-4 Appendice C, prospetto C.2") '2

        ' Index 0 is manual entry. Reflectance k of listRiflettanza therefore sits at index k + 1
        ' here but at index k in the month combos, and cboRiflettanza_Cambio and the month
        ' handlers rely on this offset of one.
        cboRiflettanza.Items.Clear()
        cboRiflettanza.Items.Add("Inserimento manuale") '1
        For c = 0 To listRiflettanza.Count - 1
            cboRiflettanza.Items.Add(listRiflettanza(c))
        Next

        cboRifletGen.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletGen.Items.Add(listRiflettanza(c))
        Next
        cboRifletFeb.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletFeb.Items.Add(listRiflettanza(c))
        Next
        cboRifletMar.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletMar.Items.Add(listRiflettanza(c))
        Next
        cboRifletApr.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletApr.Items.Add(listRiflettanza(c))
        Next
        cboRifletMag.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletMag.Items.Add(listRiflettanza(c))
        Next
        cboRifletGiu.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletGiu.Items.Add(listRiflettanza(c))
        Next
        cboRifletLug.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletLug.Items.Add(listRiflettanza(c))
        Next
        cboRifletAgo.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletAgo.Items.Add(listRiflettanza(c))
        Next
        cboRifletSet.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletSet.Items.Add(listRiflettanza(c))
        Next
        cboRifletOtt.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletOtt.Items.Add(listRiflettanza(c))
        Next
        cboRifletNov.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletNov.Items.Add(listRiflettanza(c))
        Next
        cboRifletDic.Items.Clear()
        For c = 0 To listRiflettanza.Count - 1
            cboRifletDic.Items.Add(listRiflettanza(c))
        Next

        cboIntegrazione.Items.Clear()
        cboIntegrazione.Items.Add("Permanente") '1
        cboIntegrazione.Items.Add("Notturna") '2
        cboIntegrazione.Items.Add("Di emergenza") '3

        cboPerditeDistribuzione.Items.Clear()
        cboPerditeDistribuzione.Items.Add("Con tubazioni isolate") '1
        cboPerditeDistribuzione.Items.Add("Con tubazioni non isolate") '2

        cboPotenzaNominaleAusiliari.Items.Clear()
        cboPotenzaNominaleAusiliari.Items.Add("Inserimento manuale") '1
        cboPotenzaNominaleAusiliari.Items.Add("UNI/TS 11300-4 Appendice C") '2

    End Sub

    ''' <summary>
    ''' Puts the form back to an empty element with fixed defaults and hides panDati; callers that
    ''' want the panel visible must show it afterwards. Setting indexes and checkboxes raises their
    ''' handlers, so these assignments also set box visibility and grid row heights, which
    ''' ValidateForm reads later.
    ''' </summary>
    Private Sub resettaDati()
        cboSpecificaTecnica.SelectedIndex = 0
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        ' Index 1 shows the collector boxes through cboOrigineDati_SelectionChanged. The monthly
        ' energy box is hidden again below.
        cboOrigineDati.SelectedIndex = 1

        txtSuperficieApertura.Text = ""
        txtInclinazione.Text = ""
        txtAzimut.Text = ""
        ' Because of the manual entry at index 0, index 13 is listRiflettanza(12).
        ' cboRiflettanza_Cambio then puts every month combo at 12.
        cboRiflettanza.SelectedIndex = 13 ' - Superfici scure di edifici (mattoni scuri, vernici scure, ecc.)
        txtOstruzioni.Value = 0
        ' Called directly because ValueChanged does not fire when the spinner was already 0. With
        ' a value of 0 it empties the obstruction list and collapses its grid rows.
        gestioneOstruzioni()
        txtInsManGen.Text = ""
        txtInsManFeb.Text = ""
        txtInsManMar.Text = ""
        txtInsManApr.Text = ""
        txtInsManMag.Text = ""
        txtInsManGiu.Text = ""
        txtInsManLug.Text = ""
        txtInsManAgo.Text = ""
        txtInsManSet.Text = ""
        txtInsManOtt.Text = ""
        txtInsManNov.Text = ""
        txtInsManDic.Text = ""
        gboxInsManEnergia.Visibility = Windows.Visibility.Hidden

        cboTipologiaCollettore.SelectedIndex = -1
        cboNloop.SelectedIndex = -1
        txtRendimentoCollettore.Text = ""

        ' The default circuit efficiency is the literal text "0,8". Like the other fields, it is
        ' saved through ReplaceComma.
        txtNloopDefinito.Text = "0,8"

        ' Rows 1 to 3 of grdNLoop stay collapsed until cboNloop picks an option. ValidateForm
        ' checks EtaZero and Usthx only while rows 1 and 2 have Auto height.
        grdNLoop.RowDefinitions.Item(1).Height = New GridLength(0)
        grdNLoop.RowDefinitions.Item(2).Height = New GridLength(0)
        grdNLoop.RowDefinitions.Item(3).Height = New GridLength(0)

        cboUloop.SelectedIndex = -1
        txtA1.Text = ""
        txtA1.IsEnabled = False
        txtA2.Text = ""
        txtA2.IsEnabled = False
        txtUloop.Text = ""

        cboIAM.SelectedIndex = -1
        txtIAMValore.Text = ""
        txtIAMValore.IsEnabled = False

        chkPreriscaldatoreAusiliario.IsChecked = False
        ' Rows 3 and 4 of grdFst collapse, hiding the auxiliary heater fields that ValidateForm
        ' checks by row height. Rows 1 and 3 are collapsed again below, after the accumulator
        ' reset.
        grdFst.RowDefinitions.Item(3).Height = New GridLength(0)
        grdFst.RowDefinitions.Item(4).Height = New GridLength(0)

        chkAccumuloAcqua.IsChecked = False
        ' The storage list is reloaded from XML before index 0, "(assente)", is chosen.
        CaricaComboAccumulo()
        cboAccumulo.SelectedIndex = 0
        cboAccumulo.IsEnabled = False
        gboxFst.Visibility = Windows.Visibility.Hidden

        grdFst.RowDefinitions.Item(1).Height = New GridLength(0)
        grdFst.RowDefinitions.Item(3).Height = New GridLength(0)

        cboIntegrazione.SelectedIndex = -1
        txtVnom.Text = ""
        txtVbu.Text = ""
        cboPerditeDistribuzione.SelectedIndex = -1

        chkCircolazioneForzata.IsChecked = False
        gboxFabbisognoAusiliari.Visibility = Windows.Visibility.Hidden
        cboPotenzaNominaleAusiliari.SelectedIndex = -1
        txtPotenzaNominaleAusiliariValore.Text = ""
        txtPotenzaNominaleAusiliariValore.IsEnabled = False

        panDati.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Index k &gt; 0 copies reflectance k - 1 to all twelve months. Index 0, manual entry, leaves
    ''' the months as they are so each can be set on its own. Each month assignment raises that
    ''' month's handler, which finds month = k - 1 and so does not reset the general combo.
    ''' </summary>
    Private Sub cboRiflettanza_Cambio()
        If cboRiflettanza.SelectedIndex > 0 Then
            cboRifletGen.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletFeb.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletMar.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletApr.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletMag.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletGiu.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletLug.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletAgo.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletSet.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletOtt.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletNov.SelectedIndex = cboRiflettanza.SelectedIndex - 1
            cboRifletDic.SelectedIndex = cboRiflettanza.SelectedIndex - 1
        End If
    End Sub



    ''' <summary>
    ''' Sets up the circuit efficiency fields for the chosen origin. Index 0 lets
    ''' txtRendimentoCollettore be typed, 1 fixes it to n0Predefinito, and 2 fixes txtNloopDefinito
    ''' at 0.8 and shows only row 3. Rows 1 and 2 stay open for 0 and 1, which makes ValidateForm
    ''' require EtaZero and Usthx. SalvaXMLTermico writes EtaZero and Usthx for indexes below 2,
    ''' otherwise Valore.
    ''' </summary>
    Private Sub cboNloop_Cambio()
        Select Case cboNloop.SelectedIndex
            Case 0
                txtRendimentoCollettore.Text = ""
                txtRendimentoCollettore.IsEnabled = True

                txtNloopDefinito.IsEnabled = True

                grdNLoop.RowDefinitions.Item(1).Height = GridLength.Auto
                grdNLoop.RowDefinitions.Item(2).Height = GridLength.Auto
                grdNLoop.RowDefinitions.Item(3).Height = New GridLength(0)
            Case 1
                txtRendimentoCollettore.Text = n0Predefinito
                txtRendimentoCollettore.IsEnabled = False

                txtNloopDefinito.IsEnabled = True

                grdNLoop.RowDefinitions.Item(1).Height = GridLength.Auto
                grdNLoop.RowDefinitions.Item(2).Height = GridLength.Auto
                grdNLoop.RowDefinitions.Item(3).Height = New GridLength(0)
            Case 2
                txtRendimentoCollettore.Text = ""

                txtNloopDefinito.Text = 0.8
                txtNloopDefinito.IsEnabled = False

                grdNLoop.RowDefinitions.Item(1).Height = New GridLength(0)
                grdNLoop.RowDefinitions.Item(2).Height = New GridLength(0)
                grdNLoop.RowDefinitions.Item(3).Height = GridLength.Auto
            ' Index -1, set by resettaDati, collapses all three rows.
            Case Else
                txtRendimentoCollettore.Text = ""
                txtNloopDefinito.IsEnabled = True
                grdNLoop.RowDefinitions.Item(1).Height = New GridLength(0)
                grdNLoop.RowDefinitions.Item(2).Height = New GridLength(0)
                grdNLoop.RowDefinitions.Item(3).Height = New GridLength(0)
        End Select
    End Sub
    ''' <summary>
    ''' Index 0 lets a1 and a2 be typed, 1 fixes them to the collector-type defaults, and -1 clears
    ''' and locks them. txtUloop is not set here; ValidateForm computes it from a1, a2 and the
    ''' surface.
    ''' </summary>
    Private Sub cboUloop_Cambio()
        Select Case cboUloop.SelectedIndex
            Case 0
                txtA1.Text = ""
                txtA1.IsEnabled = True
                txtA2.Text = ""
                txtA2.IsEnabled = True
            Case 1
                txtA1.Text = a1Predefinito
                txtA1.IsEnabled = False
                txtA2.Text = a2Predefinito
                txtA2.IsEnabled = False
            Case Else
                txtA1.Text = ""
                txtA1.IsEnabled = False
                txtA2.Text = ""
                txtA2.IsEnabled = False
        End Select
    End Sub
    ''' <summary>
    ''' The IAM value follows the same pattern: typed for index 0, fixed to iamPredefinito for 1,
    ''' cleared and locked otherwise.
    ''' </summary>
    Private Sub cboIAM_Cambio()
        Select Case cboIAM.SelectedIndex
            Case 0
                txtIAMValore.Text = ""
                txtIAMValore.IsEnabled = True
            Case 1
                txtIAMValore.Text = iamPredefinito
                txtIAMValore.IsEnabled = False
            Case Else
                txtIAMValore.Text = ""
                txtIAMValore.IsEnabled = False
        End Select
    End Sub
    ''' <summary>
    ''' Rows 3 to 5 of grdFst hold the integration type, the backup volume and the distribution
    ''' type. ValidateForm requires each of them only while its row has Auto height.
    ''' </summary>
    Private Sub chkPreriscaldatoreAusiliario_Cambio()
        If Not chkPreriscaldatoreAusiliario.IsChecked Then
            grdFst.RowDefinitions.Item(3).Height = New GridLength(0)
            grdFst.RowDefinitions.Item(4).Height = New GridLength(0)
            grdFst.RowDefinitions.Item(5).Height = New GridLength(0)

        Else
            grdFst.RowDefinitions.Item(3).Height = GridLength.Auto
            grdFst.RowDefinitions.Item(4).Height = GridLength.Auto
            grdFst.RowDefinitions.Item(5).Height = GridLength.Auto
        End If
    End Sub
    ''' <summary>
    ''' Index 0 lets the auxiliaries power be typed. Index 1 computes the default 50 + 5 × surface;
    ''' for example, a surface of 12 gives 50 + 60 = 110. With no surface yet, the text "CALC" is
    ''' shown instead. The value uses the surface text at the moment this runs.
    ''' </summary>
    Private Sub cboPotenzaNominaleAusiliari_Cambio()
        Select Case cboPotenzaNominaleAusiliari.SelectedIndex
            Case 0
                txtPotenzaNominaleAusiliariValore.Text = ""
                txtPotenzaNominaleAusiliariValore.IsEnabled = True
            Case 1
                txtPotenzaNominaleAusiliariValore.IsEnabled = False
                If txtSuperficieApertura.Text = "" Then
                    txtPotenzaNominaleAusiliariValore.Text = "CALC"
                Else
                    txtPotenzaNominaleAusiliariValore.Text = 50 + 5 * LoadNum(txtSuperficieApertura.Text)
                End If

            Case Else
                txtPotenzaNominaleAusiliariValore.Text = ""
                txtPotenzaNominaleAusiliariValore.IsEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the obstruction rows equal to the spinner value, which must be a whole number. At 0
    ''' the collection is replaced by an empty one and the grid rows collapse. Otherwise rows are
    ''' added or removed at the end. With 1 row and a value of 3, numDaAgg is 2, so two zero rows
    ''' are added. With 3 rows and a value of 1, numDaAgg is -2, so the first loop does not run and
    ''' the second removes two rows. Existing rows keep their values.
    ''' </summary>
    Private Sub gestioneOstruzioni()
        If txtOstruzioni.Value = 0 Then
            listOstruzioni = New ObservableCollection(Of Ostruzione)
            grdDatiOstruzioni.ItemsSource = listOstruzioni
            grdOstruzioni.RowDefinitions.Item(1).Height = New GridLength(0)
            grdOstruzioni.RowDefinitions.Item(2).Height = New GridLength(0)
        Else

            ' Adds or removes as many rows as needed to match the spinner value.
            Dim numDaAgg As Integer = txtOstruzioni.Value - listOstruzioni.Count
            For i As Integer = 1 To numDaAgg

                listOstruzioni.Add(New Ostruzione With {.AziScomp = 0,
                                                        .AziAppa = 0, .Altezza = 0
                        })
            Next
            For i As Integer = 1 To -numDaAgg
                listOstruzioni.RemoveAt(listOstruzioni.Count - 1)
            Next
            grdDatiOstruzioni.ItemsSource = listOstruzioni
            grdOstruzioni.RowDefinitions.Item(1).Height = GridLength.Auto
            grdOstruzioni.RowDefinitions.Item(2).Height = GridLength.Auto
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the storage list with "(assente)" at index 0, then the Descrizione of each child of
    ''' the shared xmlRiscAcs_Accumulo node, so child i sits at index i + 1. The previous index is
    ''' restored, so the selection follows position rather than name.
    ''' </summary>
    Private Sub CaricaComboAccumulo()
        Dim oE As Chilkat.Xml
        Dim oldIDx As Integer = cboAccumulo.SelectedIndex
        cboAccumulo.Items.Clear()
        cboAccumulo.Items.Add("(assente)")
        ' With no accumulator node, only "(assente)" is listed.
        If Not xmlRiscAcs_Accumulo Is Nothing Then
            For i As Integer = 0 To xmlRiscAcs_Accumulo.NumChildren - 1
                oE = xmlRiscAcs_Accumulo.GetChild(i)
                cboAccumulo.Items.Add(oE.FindChild("Descrizione").Content)
            Next
        End If

        cboAccumulo.SelectedIndex = oldIDx
    End Sub

    ''' <summary>
    ''' Rebuilds listTermico from the Sottosistema children of Generazione in document order,
    ''' keeping only those with Tipo|Codice 1. A node without a guid attribute gets a new one
    ''' written into the XML, so later lookups by guid can find it.
    ''' </summary>
    Private Sub LeggiTermici()
        Dim xTmp As Chilkat.Xml
        Dim elemTmp As cTermico
        listTermico = New List(Of cTermico)
        If Not (xmlGenerazioni Is Nothing) Then
            xTmp = xmlGenerazioni.FirstChild
            Do Until xTmp Is Nothing
                elemTmp = New cTermico
                If CInt(LoadNum(XMLValueFromPath(xTmp, "Tipo|Codice"))) = 1 Then
                    ' A missing attribute gives Nothing, which is the case handled here. An empty
                    ' guid is kept as it is.
                    If xTmp.GetAttrValue("guid") Is Nothing Then
                        elemTmp.Guid = getGUID()
                        xTmp.AddAttribute("guid", elemTmp.Guid)
                    Else
                        elemTmp.Guid = xTmp.GetAttrValue("guid")
                    End If
                    elemTmp.Descrizione = xTmp.GetChildContent("Descrizione")
                    ' Usage codes map to the two flags: 1 sets bAcs only, 2 sets bRisc only, and 3
                    ' or 4 set both. Any other code sets neither.
                    Dim codUtilizzo As Integer = CInt(LoadNum(XMLValueFromPath(xTmp, "Utilizzo|Codice")))
                    If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                        elemTmp.bRisc = True
                    Else
                        elemTmp.bRisc = False
                    End If
                    If codUtilizzo = 1 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                        elemTmp.bAcs = True
                    Else
                        elemTmp.bAcs = False
                    End If

                    elemTmp.Image = "SolarPanel"

                    ' The surface shown in the list comes from Dati_Collettore, the same value
                    ' caricaDati puts in txtSuperficieApertura.
                    elemTmp.Superficie = LoadNum(XMLValueFromPath(xTmp, "Dati_Collettore|Superficie"))
                    listTermico.Add(elemTmp)
                End If
                xTmp = xTmp.NextSibling
            Loop
            xTmp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Copies the Sottosistema with selectedGuid into the form; an unknown guid leaves the form as
    ''' it is. Each combo is set from its stored Codice minus one. Setting a combo raises its
    ''' handler, which may clear or default the linked text boxes, so each combo is set before the
    ''' text fields it governs are filled from XML.
    ''' </summary>
    Private Sub caricaDati()
        cboSpecificaTecnica.SelectedIndex = 0
        Dim xTmp, xTmp2 As Chilkat.Xml
        If Not xmlGenerazioni Is Nothing Then
            xmlgenera = xmlGenerazioni.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If Not xmlgenera Is Nothing Then
                txtDescrizione.Text = XMLValueFromPath(xmlgenera, "Descrizione")
                cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xmlgenera, "Utilizzo|Codice")) - 1
                ' The origin is set first. Its handler toggles the boxes, and its index decides
                ' below which node holds reflectance and obstructions and which of the two data
                ' sections is read.
                cboOrigineDati.SelectedIndex = LoadNum(XMLValueFromPath(xmlgenera, "Origine_Dei_Dati|Codice")) - 1

                txtSuperficieApertura.Text = LoadNum(XMLValueFromPath(xmlgenera, "Dati_Collettore|Superficie")).ToString("F2")
                txtInclinazione.Text = LoadNum(XMLValueFromPath(xmlgenera, "Dati_Collettore|Inclinazione")).ToString("N02")
                txtAzimut.Text = LoadNum(XMLValueFromPath(xmlgenera, "Dati_Collettore|Azimut")).ToString("N02")
                ' Reflectance and obstructions are read from Irradianza for manual origin, otherwise
                ' from Y, the node that also receives IAM on save.
                If cboOrigineDati.SelectedIndex = 0 Then
                    xTmp = xmlgenera.FindChild("Irradianza")
                Else
                    xTmp = xmlgenera.FindChild("Y")
                End If
                If Not xTmp Is Nothing Then
                    xTmp2 = xTmp.FindChild("Riflettanza")
                    If Not xTmp2 Is Nothing Then
                        ' The general reflectance is set first, and its handler copies it to all
                        ' months. Each month is then read from the Codice attributes. If a month
                        ' differs from the general value, its handler sets the general combo to
                        ' manual entry. Example: a general Codice of 14 gives index 13 and months
                        ' at 12; a stored February Codice of 2 gives index 1, so the general combo
                        ' becomes 0.
                        cboRiflettanza.SelectedIndex = LoadNum(XMLValueFromPath(xTmp2, "Origine_Dei_Dati|Codice")) - 1
                        xTmp2 = xTmp2.FindChild("Codice")


                        cboRifletGen.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(0))) - 1
                        cboRifletFeb.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(1))) - 1
                        cboRifletMar.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(2))) - 1
                        cboRifletApr.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(3))) - 1
                        cboRifletMag.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(4))) - 1
                        cboRifletGiu.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(5))) - 1
                        cboRifletLug.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(6))) - 1
                        cboRifletAgo.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(7))) - 1
                        cboRifletSet.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(8))) - 1
                        cboRifletOtt.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(9))) - 1
                        cboRifletNov.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(10))) - 1
                        cboRifletDic.SelectedIndex = LoadNum(xTmp2.GetAttrValue(gMonthDesc(11))) - 1
                    End If

                    xTmp2 = xTmp.FindChild("Ostruzioni")
                    If Not xTmp2 Is Nothing Then
                        ' The spinner is set first, which lets gestioneOstruzioni resize the old
                        ' list. The collection is then replaced, so the grid shows the Ostruzione
                        ' rows read from XML.
                        txtOstruzioni.Value = LoadNum(XMLValueFromPath(xTmp2, "Numero_Ostruzioni"))
                        listOstruzioni = New ObservableCollection(Of Ostruzione)
                        Dim xTmp3 As Chilkat.Xml
                        xTmp3 = xTmp2.FindChild("Ostruzione")
                        Do Until xTmp3 Is Nothing
                            Dim ostr As New Ostruzione
                            ostr.AziScomp = Format(LoadNum(XMLValueFromPath(xTmp3, "Azimut_Scomparire")), "0.00")
                            ostr.AziAppa = Format(LoadNum(XMLValueFromPath(xTmp3, "Azimut_Apparire")), "0.00")
                            ostr.Altezza = Format(LoadNum(XMLValueFromPath(xTmp3, "Altezza")), "0.00")
                            listOstruzioni.Add(ostr)

                            xTmp3 = xTmp3.NextSibling
                        Loop
                        grdDatiOstruzioni.ItemsSource = listOstruzioni
                    End If
                End If
                If cboOrigineDati.SelectedIndex = 0 Then
                    xTmp = xmlgenera.FindChild("Qsolout")
                    If Not xTmp Is Nothing Then
                        txtInsManGen.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(0)))
                        txtInsManFeb.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(1)))
                        txtInsManMar.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(2)))
                        txtInsManApr.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(3)))
                        txtInsManMag.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(4)))
                        txtInsManGiu.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(5)))
                        txtInsManLug.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(6)))
                        txtInsManAgo.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(7)))
                        txtInsManSet.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(8)))
                        txtInsManOtt.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(9)))
                        txtInsManNov.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(10)))
                        txtInsManDic.Text = LoadNum(xTmp.GetAttrValue(gMonthDesc(11)))
                    End If
                Else
                    xTmp = xmlgenera.FindChild("Dati_Collettore")
                    If Not xTmp Is Nothing Then
                        ' The collector type is set before Nloop, Uloop and IAM, so their handlers
                        ' use this type's defaults.
                        cboTipologiaCollettore.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Tipologia|Codice")) - 1
                    End If

                    xTmp = xmlgenera.FindChild("EtaLoop")
                    If Not xTmp Is Nothing Then
                        cboNloop.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Origine_Dei_Dati|Codice")) - 1
                        ' Indexes 0 and 1 store EtaZero and Usthx, while index 2 stores a single
                        ' Valore. A stored Valore of 0 falls back to the text "0,8".
                        If cboNloop.SelectedIndex < 2 Then
                            ' These assignments follow the cboNloop assignment because its handler
                            ' clears or defaults txtRendimentoCollettore.
                            txtRendimentoCollettore.Text = LoadNum(XMLValueFromPath(xTmp, "EtaZero")).ToString
                            txtCoeffScambio.Text = LoadNum(XMLValueFromPath(xTmp, "Usthx")).ToString
                        Else
                            If LoadNum(XMLValueFromPath(xTmp, "Valore")) = 0 Then
                                txtNloopDefinito.Text = "0,8"
                            Else
                                txtNloopDefinito.Text = LoadNum(XMLValueFromPath(xTmp, "Valore")).ToString
                            End If

                        End If
                    End If

                    xTmp = xmlgenera.FindChild("X")
                    If Not xTmp Is Nothing Then
                        xTmp2 = xTmp.FindChild("ULoop")
                        If Not xTmp2 Is Nothing Then
                            cboUloop.SelectedIndex = LoadNum(XMLValueFromPath(xTmp2, "Origine_Dei_Dati|Codice")) - 1
                            txtA1.Text = LoadNum(XMLValueFromPath(xTmp2, "A1")).ToString
                            txtA2.Text = LoadNum(XMLValueFromPath(xTmp2, "A2")).ToString
                            txtUloop.Text = LoadNum(XMLValueFromPath(xTmp2, "Valore")).ToString
                        End If
                    End If

                    xTmp = xmlgenera.FindChild("Y")
                    If Not xTmp Is Nothing Then
                        xTmp2 = xTmp.FindChild("IAM")
                        If Not xTmp2 Is Nothing Then
                            cboIAM.SelectedIndex = LoadNum(XMLValueFromPath(xTmp2, "Origine_Dei_Dati|Codice")) - 1
                            txtIAMValore.Text = LoadNum(XMLValueFromPath(xTmp2, "Valore")).ToString
                        End If
                    End If
                End If

                ' For a String, <> Nothing is false for an empty string as well as a missing one,
                ' so both read as unchecked. Otherwise CBool reads the "True" or "False" text that
                ' SalvaXMLTermico writes.
                If xmlgenera.GetChildContent("Accumulo_SiNo") <> Nothing Then
                    chkAccumuloAcqua.IsChecked = IIf(CBool(xmlgenera.GetChildContent("Accumulo_SiNo")), True, False)
                Else
                    chkAccumuloAcqua.IsChecked = False
                End If
                If chkAccumuloAcqua.IsChecked = True Then
                    xTmp = xmlgenera.FindChild("Accumulo_Solare")
                    If Not xTmp Is Nothing Then
                        ' The accumulator is matched by its description text, not by position.
                        cboAccumulo.Text = XMLValueFromPath(xTmp, "Accumulatore")
                        txtVnom.Text = LoadNum(XMLValueFromPath(xTmp, "Vnom")).ToString
                        If xTmp.GetChildContent("Riscaldatore_Ausiliario_SiNo") <> Nothing Then
                            chkPreriscaldatoreAusiliario.IsChecked = IIf(CBool(xTmp.GetChildContent("Riscaldatore_Ausiliario_SiNo")), True, False)
                        Else
                            chkPreriscaldatoreAusiliario.IsChecked = False
                        End If

                        If chkPreriscaldatoreAusiliario.IsChecked = True Then
                            xTmp = xTmp.FindChild("Riscaldatore_Ausiliario")
                            If xTmp Is Nothing Then
                                Exit Sub
                            End If
                            cboIntegrazione.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Tipo_Integrazione|Codice")) - 1
                            txtVbu.Text = LoadNum(XMLValueFromPath(xTmp, "Vbu")).ToString
                            cboPerditeDistribuzione.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Tipo_Tubazioni|Codice")) - 1
                        End If
                    End If
                End If

                If xmlgenera.GetChildContent("Circolazione_Forzata_Acqua") <> Nothing Then
                    chkCircolazioneForzata.IsChecked = IIf(CBool(xmlgenera.GetChildContent("Circolazione_Forzata_Acqua")), True, False)
                Else
                    chkCircolazioneForzata.IsChecked = False
                End If
                If chkCircolazioneForzata.IsChecked = True Then
                    xTmp = xmlgenera.FindChild("Fabbisogno_Ausiliari")
                    If Not xTmp Is Nothing Then
                        cboPotenzaNominaleAusiliari.SelectedIndex = LoadNum(XMLValueFromPath(xTmp, "Origine_Dei_Dati|Codice")) - 1
                        txtPotenzaNominaleAusiliariValore.Text = LoadNum(XMLValueFromPath(xTmp, "Valore")).ToString
                    End If
                End If
            End If
        End If

        xTmp2 = Nothing
        xTmp = Nothing
    End Sub

    ''' <summary>
    ''' Fills the form from a downloaded catalogue document instead of from the tree. The origin is
    ''' forced to index 1, and the collector type is set before the three origin combos so their
    ''' handlers see its defaults before the catalogue values replace the text. IdTipoCollettore is
    ''' shifted down by one, while IdODatiRendimento, IdODatiUloop and ODatiIAM are used as indexes
    ''' as they stand. Decimal commas become dots before LoadNum.
    ''' </summary>
    Private Sub caricaDaImportazione(xmlImport As Chilkat.Xml)
        resettaDati()
        txtDescrizione.Text = XMLValueFromPath(xmlImport, "Descrizione")
        cboOrigineDati.SelectedIndex = 1

        cboTipologiaCollettore.SelectedIndex = LoadNum(XMLValueFromPath(xmlImport, "IdTipoCollettore")) - 1

        cboNloop.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xmlImport, "IdODatiRendimento")))
        txtRendimentoCollettore.Text = LoadNum(Replace(XMLValueFromPath(xmlImport, "RendimentoCollettore"), ",", "."))
        txtCoeffScambio.Text = LoadNum(Replace(XMLValueFromPath(xmlImport, "CoeffScambiatore"), ",", "."))
        txtNloopDefinito.Text = LoadNum(Replace(XMLValueFromPath(xmlImport, "RendimentoCircuito"), ",", "."))

        cboUloop.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xmlImport, "IdODatiUloop")))
        txtA1.Text = LoadNum(Replace(XMLValueFromPath(xmlImport, "CoeffA1"), ",", "."))
        txtA2.Text = LoadNum(Replace(XMLValueFromPath(xmlImport, "CoeffA2"), ",", "."))

        cboIAM.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xmlImport, "ODatiIAM")))
        txtIAMValore.Text = LoadNum(Replace(XMLValueFromPath(xmlImport, "IAM"), ",", "."))
        ' resettaDati hid the panel, so it is shown again here.
        panDati.Visibility = Windows.Visibility.Visible
    End Sub
    'Dati Esistenti
    Private Function getElementoSelezionato(sGuid As String) As Chilkat.Xml
        ' Returns the Sottosistema whose guid attribute equals sGuid. It returns Nothing when
        ' there is no Generazione node or no match.
        getElementoSelezionato = Nothing
        Dim xTmp As Chilkat.Xml
        If Not xmlGenerazioni Is Nothing Then
            xTmp = xmlGenerazioni.GetChildWithAttr("Sottosistema", "guid", sGuid)
            If Not xTmp Is Nothing Then
                getElementoSelezionato = xTmp
            End If
        End If
        xTmp = Nothing
    End Function

    '# Controlli di Validita'
    Private Function ValidateForm() As Boolean
        ' Returns True when at least one check fails, so True means the form is invalid; Applica
        ' inverts it. Each call first clears the messages and the red marks, then adds one message
        ' and mark per failed check, so every problem is reported at once. Which fields are
        ' checked follows the visible boxes and the grid rows with Auto height.
        ValidateForm = False
        ucMsg.CancellaMessaggi()
        txtDescrizione.Background = Brushes.White
        txtSuperficieApertura.Background = Brushes.White
        txtInclinazione.Background = Brushes.White
        txtAzimut.Background = Brushes.White
        txtRendimentoCollettore.Background = Brushes.White
        txtCoeffScambio.Background = Brushes.White
        txtA1.Background = Brushes.White
        txtA2.Background = Brushes.White
        txtIAMValore.Background = Brushes.White
        txtVnom.Background = Brushes.White
        txtVbu.Background = Brushes.White
        txtPotenzaNominaleAusiliariValore.Background = Brushes.White

        ' Combo borders go back to the standard colour and default thickness. A failed check sets
        ' a salmon border four units thick.
        cboUtilizzo.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboOrigineDati.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboOrigineDati.ClearValue(Control.BorderThicknessProperty)
        cboTipologiaCollettore.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboTipologiaCollettore.ClearValue(Control.BorderThicknessProperty)
        cboNloop.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboNloop.ClearValue(Control.BorderThicknessProperty)
        cboUloop.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboUloop.ClearValue(Control.BorderThicknessProperty)
        cboIAM.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboIAM.ClearValue(Control.BorderThicknessProperty)
        cboAccumulo.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboAccumulo.ClearValue(Control.BorderThicknessProperty)
        cboIntegrazione.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboIntegrazione.ClearValue(Control.BorderThicknessProperty)
        cboPerditeDistribuzione.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboPerditeDistribuzione.ClearValue(Control.BorderThicknessProperty)
        cboPotenzaNominaleAusiliari.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboPotenzaNominaleAusiliari.ClearValue(Control.BorderThicknessProperty)


        '##Check di validitàcampi anagrafici
        If txtDescrizione.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            ValidateForm = True
        ElseIf Not xml_check_descrizioneGenerazione(txtDescrizione.Text, If(xmlgenera Is Nothing, selectedGuid, xmlgenera.GetAttrValue("guid"))) Then
            'Non è Univoca
            ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
            ' Uniqueness is tested by xml_check_descrizioneGenerazione. It is passed the guid of
            ' xmlgenera, or selectedGuid when xmlgenera is Nothing.
            txtDescrizione.Background = Brushes.Salmon
            ValidateForm = True
        End If
        If cboUtilizzo.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If
        If cboOrigineDati.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati (energia termica prodotta)!")
            cboOrigineDati.BorderBrush = Brushes.Salmon
            cboOrigineDati.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If

        ' valTmp is a Single, so LoadNum's result is narrowed before the range tests.
        Dim valTmp As Single
        valTmp = LoadNum(txtSuperficieApertura.Text)
        ' The limits are: surface above 0, inclination 0 or more, and azimuth from -180 to 180
        ' inclusive.
        If valTmp <= 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Superficie di apertura del collettore!")
            txtSuperficieApertura.Background = Brushes.Salmon
            ValidateForm = True
        End If

        valTmp = LoadNum(txtInclinazione.Text)
        If valTmp < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l' Inclinazione (angolo fra pannello e terreno)!")
            txtInclinazione.Background = Brushes.Salmon
            ValidateForm = True
        End If

        valTmp = LoadNum(txtAzimut.Text)
        If valTmp < -180 Or valTmp > 180 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l' Azimut (angolo tra pannello e sud)!")
            txtAzimut.Background = Brushes.Salmon
            ValidateForm = True
        End If

        'campi successivi
        If gboxCollettore.Visibility = Windows.Visibility.Visible Then
            If cboTipologiaCollettore.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare la Tipologia dei collettore!")
                cboTipologiaCollettore.BorderBrush = Brushes.Salmon
                cboTipologiaCollettore.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If

        If gboxNLoop.Visibility = Windows.Visibility.Visible Then
            If cboNloop.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati Rendimento del circuito comprendente collettori, circolatore, tubazioni e scambiatore di calore!")
                cboNloop.BorderBrush = Brushes.Salmon
                cboNloop.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If

            ' EtaZero must be non-zero and Usthx must be positive. Each is checked only while its
            ' grdNLoop row is open, which is for cboNloop indexes 0 and 1.
            If grdNLoop.RowDefinitions.Item(1).Height = GridLength.Auto Then
                valTmp = LoadNum(txtRendimentoCollettore.Text)
                If valTmp = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento del collettore a perdite nulle!")
                    txtRendimentoCollettore.Background = Brushes.Salmon
                    ValidateForm = True
                End If
            End If

            If grdNLoop.RowDefinitions.Item(2).Height = GridLength.Auto Then
                valTmp = LoadNum(txtCoeffScambio.Text)
                If valTmp <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente dello scambio termico dello scambiatore di calore!")
                    txtCoeffScambio.Background = Brushes.Salmon
                    ValidateForm = True
                End If
            End If
        End If

        If gboxUloop.Visibility = Windows.Visibility.Visible Then
            If cboUloop.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati Coefficiente di perdita di energia del circuito del collettore!")
                cboUloop.BorderBrush = Brushes.Salmon
                cboUloop.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If

            ' a1 and a2 must each lie between 0 and 100 inclusive.
            valTmp = LoadNum(txtA1.Text)
            If valTmp < 0 Or valTmp > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di perdita globale del collettore solare del primo ordine!")
                txtA1.Background = Brushes.Salmon
                ValidateForm = True
            End If

            valTmp = LoadNum(txtA2.Text)
            If valTmp < 0 Or valTmp > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di perdita globale del collettore solare del secondo ordine!")
                txtA2.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If

        If gboxIAM.Visibility = Windows.Visibility.Visible Then
            If cboIAM.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati Modificatore dell'angolo di incidenza!")
                cboIAM.BorderBrush = Brushes.Salmon
                cboIAM.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
            ' The IAM value must be non-zero, whether it was typed or taken from the defaults.
            valTmp = LoadNum(txtIAMValore.Text)
            If valTmp = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Valore!")
                txtIAMValore.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If


        If gboxFst.Visibility = Windows.Visibility.Visible Then
            If cboAccumulo.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Accumulo!")
                cboAccumulo.BorderBrush = Brushes.Salmon
                cboAccumulo.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If

            ' chkAccumuloAcqua_Checked opens row 1 of grdFst, so the nominal volume is required
            ' only once storage is enabled.
            If grdFst.RowDefinitions.Item(1).Height = GridLength.Auto Then
                valTmp = LoadNum(txtVnom.Text)
                If valTmp <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Capacità nominale di accumulo!")
                    txtVnom.Background = Brushes.Salmon
                    ValidateForm = True
                End If
            End If

            If grdFst.RowDefinitions.Item(3).Height = GridLength.Auto Then
                If cboIntegrazione.SelectedIndex < 0 Then
                    ucMsg.NuovoMessaggio(0, "Indicare il Tipo di integrazione!")
                    cboIntegrazione.BorderBrush = Brushes.Salmon
                    cboIntegrazione.BorderThickness = New Thickness(4)
                    ValidateForm = True
                End If
            End If

            If grdFst.RowDefinitions.Item(4).Height = GridLength.Auto Then
                valTmp = LoadNum(txtVbu.Text)
                If valTmp <= 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Volume riscaldato dal sistema di backup!")
                    txtVbu.Background = Brushes.Salmon
                    ValidateForm = True
                End If
            End If

            If grdFst.RowDefinitions.Item(5).Height = GridLength.Auto Then
                If cboPerditeDistribuzione.SelectedIndex < 0 Then
                    ucMsg.NuovoMessaggio(0, "Indicare la Distribuzione tra sistema e riscaldatore ausiliario!")
                    cboPerditeDistribuzione.BorderBrush = Brushes.Salmon
                    cboPerditeDistribuzione.BorderThickness = New Thickness(4)
                    ValidateForm = True
                End If
            End If
        End If

        ' With forced circulation enabled, the auxiliaries power must be positive and its origin
        ' must be chosen.
        If gboxFabbisognoAusiliari.Visibility = Windows.Visibility.Visible Then
            valTmp = LoadNum(txtPotenzaNominaleAusiliariValore.Text)
            If valTmp <= 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza nominale complessiva dei circolatori!")
                txtPotenzaNominaleAusiliariValore.Background = Brushes.Salmon
                ValidateForm = True
            End If
            If cboPotenzaNominaleAusiliari.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l' Origine dei dati Fabbisogno di energia elettrica degli ausiliari!")
                cboPotenzaNominaleAusiliari.BorderBrush = Brushes.Salmon
                cboPotenzaNominaleAusiliari.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If

        ' The derived checks run only when every field check has passed, so their inputs are known
        ' to be in range.
        If ValidateForm = False Then

            Dim uLoop As Double = 0

            If LoadNum(txtSuperficieApertura.Text) > 0 Then
                ' Uloop = a1 + 40·a2 + (5 + 0.5·S)/S, where S is the aperture surface. Example: a1
                ' 3.5, a2 0.015 and S 10 give 3.5 + 0.6 + 10/10 = 5.1, shown as 5.10. The S > 0
                ' guard avoids dividing by zero, and SalvaXMLTermico stores this text as the ULoop
                ' Valore.
                uLoop = LoadNum(txtA1.Text) + 40 * LoadNum(txtA2.Text) + (5 + 0.5 * LoadNum(txtSuperficieApertura.Text)) / LoadNum(txtSuperficieApertura.Text)
            End If
            txtUloop.Text = Format(uLoop, "0.00")

            If LoadNum(txtCoeffScambio.Text) > 0 Then
                ' The form is rejected when EtaZero × S × a1 / Usthx reaches 1. Example: EtaZero
                ' 0.78, S 10 and a1 3.5 give 27.3. Usthx 27.3 then gives exactly 1 and fails,
                ' while Usthx 50 gives 0.546 and passes. The test is skipped when Usthx is 0 or
                ' less, which avoids dividing by zero.
                If (LoadNum(txtRendimentoCollettore.Text) * LoadNum(txtSuperficieApertura.Text) * LoadNum(txtA1.Text)) / LoadNum(txtCoeffScambio.Text) >= 1 Then
                    ucMsg.NuovoMessaggio(0, "Rendimento del circuito inferiore a 0 (zero)!")
                    txtCoeffScambio.Background = Brushes.Salmon
                    ValidateForm = True
                End If
            End If

        End If

    End Function

    '#Creazione Nodo
    Private Function CreaNodoTermico() As Chilkat.Xml
        ' Adds a new Sottosistema carrying the guid attribute, creating the guid first when none
        ' is selected. The node is inserted before the child at the list's selected index, and the
        ' caller must already have set xmlGenerazioni.
        If selectedGuid = "" Then
            selectedGuid = getGUID()
        End If
        CreaNodoTermico = xmlGenerazioni.NewChildBefore(lstElementi.SelectedIndex, "Sottosistema", "")
        CreaNodoTermico.AddAttribute("guid", selectedGuid)

    End Function

    ''' <summary>
    ''' Writes the form into the Sottosistema with selectedGuid. It finds or creates Generazione and
    ''' the node, clears an existing node's children and rebuilds them. Attributes survive
    ''' RemoveAllChildren, so the guid stays. During an import only Tipo and
    ''' Specifica_Tecnica_Calcolo are written. Otherwise nothing after
    ''' Intervento_generatore_successivo is written until a usage is chosen, and the collector
    ''' sections also need a collector type.
    ''' </summary>
    Private Sub SalvaXMLTermico()
        Dim xTmp, xTmp2, xTmp1, xTmp3, xEXISTS, xTmp111 As Chilkat.Xml
        Dim xVal As New Chilkat.Xml
        If xmlGenerazioni Is Nothing Then
            If Not xmlElemento Is Nothing Then
                ' When given the Impianto node, the Riscaldamento_ACS child is found or created
                ' first, and Generazione is then found or created under it.
                If xmlElemento.Tag = "Impianto" Then
                    If xmlElemento.HasChildWithTag("Riscaldamento_ACS") = False Then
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

                xEXISTS = CreaNodoTermico()
            End If
        Else
            xEXISTS = xmlGenerazioni.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xEXISTS Is Nothing Then
                xEXISTS = CreaNodoTermico()
            Else
                xEXISTS.RemoveAllChildren()
            End If
        End If

        If Not xEXISTS Is Nothing Then
            'Tipo_Generatore
            xTmp = xEXISTS.NewChildBefore(0, "Tipo", Nothing)
            ' Tipo goes first, with Specifica_Tecnica_Calcolo right after it. LeggiTermici,
            ' btnAzzera_Click and PrimaPosizioneST all use Tipo|Codice 1 to tell solar subsystems
            ' from other generators.
            xTmp.NewChild("Codice", "1")
            xTmp.NewChild("Descrizione", "Solare termico")

            xTmp = xEXISTS.NewChildAfter(0, "Specifica_Tecnica_Calcolo", Nothing)
            xTmp.NewChild("Codice", cboSpecificaTecnica.SelectedIndex + 1)
            xTmp.NewChild("Descrizione", cboSpecificaTecnica.Text)

            If bImporta = False Then
                ' Inserted after the second child, so the node begins with Tipo,
                ' Specifica_Tecnica_Calcolo and Intervento_generatore_successivo, in that order.
                xVal.LoadXml("<Intervento_generatore_successivo><Codice>1</Codice><Descrizione>Automatico</Descrizione></Intervento_generatore_successivo>")
                xEXISTS.InsertChildTreeAfter(1, xVal)

                If Not cboUtilizzo.SelectedIndex = -1 Then

                    ' Reflectance and obstructions are built in the separate xVal tree. They are
                    ' then copied under Irradianza for manual origin, or under Y after IAM
                    ' otherwise, the same two places caricaDati reads them from.
                    xVal = New Chilkat.Xml
                    xTmp = xVal.NewChild("Riflettanza", Nothing)
                    xTmp1 = xTmp.NewChild("Origine_Dei_Dati", Nothing)
                    xTmp1.NewChild("Codice", cboRiflettanza.SelectedIndex + 1)
                    xTmp1.NewChild("Descrizione", cboRiflettanza.Text)

                    xTmp1 = xTmp.NewChild("Codice", Nothing)
                    xTmp2 = xTmp.NewChild("Valore", Nothing)
                    xTmp = xTmp.NewChild("Descrizione", Nothing)

                    Dim strTmp() As String

                    ' Each month writes three attributes: Codice as index + 1, Valore as the
                    ' number before " - ", and Descrizione as the text after it. Example: the item
                    ' "0.20 - Pietrisco" at index 12 gives Codice 13, Valore from "0.20" through
                    ' ReplaceComma, and Descrizione "Pietrisco".
                    strTmp = Split(cboRifletGen.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(0), cboRifletGen.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(0), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(0), strTmp(1))
                    strTmp = Split(cboRifletFeb.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(1), cboRifletFeb.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(1), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(1), strTmp(1))
                    strTmp = Split(cboRifletMar.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(2), cboRifletMar.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(2), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(2), strTmp(1))
                    strTmp = Split(cboRifletApr.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(3), cboRifletApr.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(3), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(3), strTmp(1))
                    strTmp = Split(cboRifletMag.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(4), cboRifletMag.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(4), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(4), strTmp(1))
                    strTmp = Split(cboRifletGiu.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(5), cboRifletGiu.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(5), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(5), strTmp(1))
                    strTmp = Split(cboRifletLug.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(6), cboRifletLug.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(6), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(6), strTmp(1))
                    strTmp = Split(cboRifletAgo.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(7), cboRifletAgo.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(7), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(7), strTmp(1))
                    strTmp = Split(cboRifletSet.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(8), cboRifletSet.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(8), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(8), strTmp(1))
                    strTmp = Split(cboRifletOtt.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(9), cboRifletOtt.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(9), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(9), strTmp(1))
                    strTmp = Split(cboRifletNov.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(10), cboRifletNov.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(10), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(10), strTmp(1))
                    strTmp = Split(cboRifletDic.Text, " - ")
                    xTmp1.AddAttribute(gMonthDesc(11), cboRifletDic.SelectedIndex + 1)
                    xTmp2.AddAttribute(gMonthDesc(11), ReplaceComma(strTmp(0)))
                    xTmp.AddAttribute(gMonthDesc(11), strTmp(1))

                    xTmp = xVal.NewChild("Ostruzioni", Nothing)
                    ' Numero_Ostruzioni stores the spinner value, and one Ostruzione child is
                    ' written per grid row.
                    xTmp.NewChild("Numero_Ostruzioni", txtOstruzioni.Value.ToString)
                    For c = 0 To listOstruzioni.Count - 1
                        xTmp1 = xTmp.NewChild("Ostruzione", Nothing)
                        xTmp1.NewChild("Azimut_Scomparire", ReplaceComma(listOstruzioni(c).AziScomp.ToString))
                        xTmp1.NewChild("Azimut_Apparire", ReplaceComma(listOstruzioni(c).AziAppa.ToString))
                        xTmp1.NewChild("Altezza", ReplaceComma(listOstruzioni(c).Altezza.ToString))

                    Next

                    xEXISTS.NewChild("Descrizione", txtDescrizione.Text)

                    xTmp = xEXISTS.NewChild("Utilizzo", Nothing)
                    xTmp.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
                    xTmp.NewChild("Descrizione", cboUtilizzo.Text)

                    If Not cboOrigineDati.SelectedIndex = -1 Then
                        xTmp = xEXISTS.NewChild("Origine_Dei_Dati", Nothing)
                        xTmp.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
                        xTmp.NewChild("Descrizione", cboOrigineDati.Text)

                        ' Dati_Collettore is written for both origins, with Calcolo_Per fixed at
                        ' code 1 and the surface, inclination and azimuth text.
                        xTmp1 = xEXISTS.NewChild("Dati_Collettore", Nothing)
                        xTmp2 = xTmp1.NewChild("Calcolo_Per", Nothing)
                        xTmp2.NewChild("Codice", 1)
                        xTmp2.NewChild("Descrizione", "Superficie in m²")

                        xTmp1.NewChild("Superficie", ReplaceComma(txtSuperficieApertura.Text))
                        xTmp1.NewChild("Inclinazione", ReplaceComma(txtInclinazione.Text))
                        xTmp1.NewChild("Azimut", ReplaceComma(txtAzimut.Text))

                        If cboOrigineDati.SelectedIndex = 0 Then
                            xTmp = xEXISTS.NewChild("Irradianza", Nothing)
                            XMLCopyChildTree(xVal, xTmp)

                            xTmp = xEXISTS.NewChild("Qsolout", Nothing)
                            xTmp.AddAttribute(gMonthDesc(0), ReplaceComma(txtInsManGen.Text))
                            xTmp.AddAttribute(gMonthDesc(1), ReplaceComma(txtInsManFeb.Text))
                            xTmp.AddAttribute(gMonthDesc(2), ReplaceComma(txtInsManMar.Text))
                            xTmp.AddAttribute(gMonthDesc(3), ReplaceComma(txtInsManApr.Text))
                            xTmp.AddAttribute(gMonthDesc(4), ReplaceComma(txtInsManMag.Text))
                            xTmp.AddAttribute(gMonthDesc(5), ReplaceComma(txtInsManGiu.Text))
                            xTmp.AddAttribute(gMonthDesc(6), ReplaceComma(txtInsManLug.Text))
                            xTmp.AddAttribute(gMonthDesc(7), ReplaceComma(txtInsManAgo.Text))
                            xTmp.AddAttribute(gMonthDesc(8), ReplaceComma(txtInsManSet.Text))
                            xTmp.AddAttribute(gMonthDesc(9), ReplaceComma(txtInsManOtt.Text))
                            xTmp.AddAttribute(gMonthDesc(10), ReplaceComma(txtInsManNov.Text))
                            xTmp.AddAttribute(gMonthDesc(11), ReplaceComma(txtInsManDic.Text))

                        Else
                            If Not cboTipologiaCollettore.SelectedIndex = -1 Then
                                ' Tipologia goes inside Dati_Collettore (xTmp1) before xTmp1 is
                                ' reused for EtaLoop.
                                xTmp = xTmp1.NewChild("Tipologia", Nothing)
                                xTmp.NewChild("Codice", cboTipologiaCollettore.SelectedIndex + 1)
                                xTmp.NewChild("Descrizione", cboTipologiaCollettore.Text)

                                xTmp1 = xEXISTS.NewChild("EtaLoop", Nothing)

                                If Not cboNloop.SelectedIndex = -1 Then
                                    xTmp = xTmp1.NewChild("Origine_Dei_Dati", Nothing)
                                    xTmp.NewChild("Codice", cboNloop.SelectedIndex + 1)
                                    xTmp.NewChild("Descrizione", cboNloop.Text)

                                    ' Indexes 0 and 1 store EtaZero and Usthx, and index 2 stores
                                    ' only Valore, which is what caricaDati reads back.
                                    If cboNloop.SelectedIndex < 2 Then
                                        xTmp1.NewChild("EtaZero", ReplaceComma(txtRendimentoCollettore.Text))
                                        xTmp1.NewChild("Usthx", ReplaceComma(txtCoeffScambio.Text))
                                    Else
                                        xTmp1.NewChild("Valore", ReplaceComma(txtNloopDefinito.Text))
                                    End If
                                End If

                                xTmp1 = xEXISTS.NewChild("X", Nothing)

                                xTmp = xTmp1.NewChild("ULoop", Nothing)
                                If Not cboUloop.SelectedIndex = -1 Then
                                    xTmp1 = xTmp.NewChild("Origine_Dei_Dati", Nothing)
                                    xTmp1.NewChild("Codice", cboUloop.SelectedIndex + 1)
                                    xTmp1.NewChild("Descrizione", cboUloop.Text)

                                    xTmp.NewChild("A1", ReplaceComma(txtA1.Text))
                                    xTmp.NewChild("A2", ReplaceComma(txtA2.Text))
                                    xTmp.NewChild("Valore", ReplaceComma(txtUloop.Text))
                                End If

                                xTmp1 = xEXISTS.NewChild("Y", Nothing)

                                xTmp = xTmp1.NewChild("IAM", Nothing)
                                xTmp111 = xTmp.NewChild("Origine_Dei_Dati", Nothing)
                                xTmp111.NewChild("Codice", cboIAM.SelectedIndex + 1)
                                xTmp111.NewChild("Descrizione", cboIAM.Text)

                                xTmp.NewChild("Valore", ReplaceComma(txtIAMValore.Text))

                                XMLCopyChildTree(xVal, xTmp1)

                            End If
                        End If

                        ' Flags are written as the text "True" or "False", which caricaDati
                        ' converts back with CBool.
                        xEXISTS.NewChild("Accumulo_SiNo", IIf(chkAccumuloAcqua.IsChecked, "True", "False"))
                        If chkAccumuloAcqua.IsChecked = True Then
                            xTmp = xEXISTS.NewChild("Accumulo_Solare", Nothing)
                            xTmp.NewChild("Accumulatore", cboAccumulo.Text)
                            xTmp.NewChild("Vnom", ReplaceComma(txtVnom.Text))
                            xTmp.NewChild("Riscaldatore_Ausiliario_SiNo", IIf(chkPreriscaldatoreAusiliario.IsChecked, "True", "False"))

                            If chkPreriscaldatoreAusiliario.IsChecked = True Then
                                xTmp = xTmp.NewChild("Riscaldatore_Ausiliario", Nothing)
                                xTmp1 = xTmp.NewChild("Tipo_Integrazione", Nothing)
                                xTmp1.NewChild("Codice", cboIntegrazione.SelectedIndex + 1)
                                xTmp1.NewChild("Descrizione", cboIntegrazione.Text)

                                xTmp.NewChild("Vbu", ReplaceComma(txtVbu.Text))

                                xTmp1 = xTmp.NewChild("Tipo_Tubazioni", Nothing)
                                xTmp1.NewChild("Codice", cboPerditeDistribuzione.SelectedIndex + 1)
                                xTmp1.NewChild("Descrizione", cboPerditeDistribuzione.Text)
                            End If
                        End If

                        xEXISTS.NewChild("Circolazione_Forzata_Acqua", IIf(chkCircolazioneForzata.IsChecked, "True", "False"))
                        If chkCircolazioneForzata.IsChecked = True Then
                            xTmp = xEXISTS.NewChild("Fabbisogno_Ausiliari", Nothing)
                            xTmp1 = xTmp.NewChild("Origine_Dei_Dati", Nothing)
                            xTmp1.NewChild("Codice", cboPotenzaNominaleAusiliari.SelectedIndex + 1)
                            xTmp1.NewChild("Descrizione", cboPotenzaNominaleAusiliari.Text)

                            xTmp.NewChild("Valore", ReplaceComma(txtPotenzaNominaleAusiliariValore.Text))
                        End If
                    End If
                End If
            End If
        End If

        xTmp = Nothing
        xVal = Nothing

        xTmp3 = Nothing
        xTmp2 = Nothing
        xTmp1 = Nothing
        xTmp111 = Nothing
    End Sub

    ''' <summary>
    ''' Moves solar subsystems to the front of Generazione. nPosNew starts at 0 and grows by one for
    ''' each Tipo|Codice 1 node, and each such node is reinserted before the child at that position,
    ''' so solar nodes are placed ahead of the others. Salva runs this before LeggiTermici, so the
    ''' list follows the new order.
    ''' </summary>
    Private Sub PrimaPosizioneST()
        Dim xTmp As Chilkat.Xml
        Dim nPosNew As Integer
        xTmp = XMLPointerToPath(xmlGenerazioni, "Sottosistema")
        Do Until xTmp Is Nothing
            If CInt(LoadNum(XMLValueFromPath(xTmp, "Tipo|Codice"))) = 1 Then
                xmlGenerazioni.InsertChildTreeBefore(nPosNew, xTmp)
                nPosNew = nPosNew + 1
            End If
            xTmp = xTmp.NextSibling
        Loop

    End Sub

    '#Save
    Public Sub Salva()
        ' Validates, saves, reorders and relists. The list is unbound before LeggiTermici because
        ' that method builds a new list instance, which is then bound. The previous index is
        ' selected again, which reloads the element through the selection handler. When validation
        ' fails nothing is written, and the error messages stay on display.
        If Applica() Then
            'Salvataggio XML 
            Dim iPos As Integer = lstElementi.SelectedIndex
            SalvaXMLTermico()
            PrimaPosizioneST()
            'Spostamento del primo burner prima degli altri
            lstElementi.ItemsSource = Nothing
            LeggiTermici()
            lstElementi.ItemsSource = listTermico
            lstElementi.SelectedIndex = iPos
            'Messaggio
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub


    '# Apply
    Public Function Applica() As Boolean
        ' Returns True when the form is valid, inverting ValidateForm, which returns True on
        ' errors.
        Applica = False
        If ValidateForm() Then
        Else
            Applica = True
        End If

    End Function

    ''' <summary>
    ''' Clears only the form; the XML and the element list are left unchanged.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

End Class
