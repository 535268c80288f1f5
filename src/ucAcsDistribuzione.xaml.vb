' Edits a list of hot-water distribution segments, each stored as a "Zona" child of a
' "Distribuzione" node under "Acqua_Calda_Sanitaria" in a Chilkat XML tree. On load it finds or
' creates those nodes, builds listDistribuzioniW from the Zona nodes through leggiCircuiti, and
' binds that list to lstElementi. Selecting an item stores its guid in selectedGuid, and
' caricaDati uses that guid to find the Zona and fill the form. Add, duplicate, delete and
' clear-all change the XML tree and the list together. Salva validates through Applica and
' ValidateForm, rewrites the selected Zona with SalvaXMLDistribuzioneACS, then rebuilds the list
' from the XML. The method combo index is saved as Codice = index + 1 and picks both the visible
' panel and the XML subtree, and Option Compare Text makes every string comparison in the file
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls
Imports Chilkat

Partial Public Class ucAcsDistribuzione

    ''' <summary>
    ''' Node supplied by the host. On load it is moved down to its Acqua_Calda_Sanitaria child when
    ''' one exists, and SalvaXMLDistribuzioneACS also moves it down from an "Impianto" node, so
    ''' after either step it points at the hot-water node rather than at the node passed in.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml = New Chilkat.Xml
    ''' <summary>
    ''' ItemsSource of lstElementi, with one summary entry per Zona in document order. btnElimina
    ''' relies on list positions matching ListBox positions. Because List(Of T) raises no change
    ''' events, every change is followed by Items.Refresh. Salva replaces the whole instance.
    ''' </summary>
    Public listDistribuzioniW As New List(Of cDistribuzioneHW)

    ''' <summary>
    ''' The Distribuzione node. It stays Nothing until found or created, and while it is Nothing the
    ''' add, duplicate, lookup and load steps skip their XML work; SalvaXMLDistribuzioneACS creates
    ''' it in that case.
    ''' </summary>
    Dim xmlDistribuz As Chilkat.Xml
    ''' <summary>
    ''' Guid of the Zona shown in the form, or empty when nothing is selected. caricaDati,
    ''' btnElimina and SalvaXMLDistribuzioneACS all locate the Zona node through it and not through
    ''' the ListBox item.
    ''' </summary>
    Dim selectedGuid As String = ""

#Region "Gestione lista e dati"

    ''' <summary>
    ''' Setup runs in a fixed order: locate the XML nodes, fill the combos, initialise the child
    ''' controls, reset the form, read the Zona list, bind it, then show the first entry. For
    ''' example, an "Impianto" node whose Acqua_Calda_Sanitaria child has no Distribuzione gets an
    ''' empty Distribuzione, and the list then starts empty.
    ''' </summary>
    Private Sub ucAcsDistribuzione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If xmlElemento IsNot Nothing Then
            If xmlElemento.HasChildWithTag("Acqua_Calda_Sanitaria") Then
                xmlElemento = xmlElemento.GetChildWithTag("Acqua_Calda_Sanitaria")
                If xmlElemento IsNot Nothing Then
                    xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")
                    If xmlDistribuz Is Nothing Then
                        xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
                    End If
                End If
            ElseIf xmlElemento.Tag <> "Acqua_Calda_Sanitaria" Then
                xmlElemento = xmlElemento.NewChild("Acqua_Calda_Sanitaria", "")
            End If

        End If
        ' The combos must have their items before resettaDati sets cboMetodoCalcolo.SelectedIndex
        ' to 2.
        popolaCombo()
        '**questo x il metodo analitico
        ucWpo.Inizializza()
        ' provenienza is set before Inizializza and is set again to 1 by every resettaDati call.
        ucAppA.provenienza = 1
        ucAppA.Inizializza()

        resettaDati()
        ' The data tabs stay hidden unless an entry with a non-empty guid is loaded below.
        tabDati.Visibility = Windows.Visibility.Collapsed
        leggiCircuiti()
        lstElementi.ItemsSource = listDistribuzioniW

        ' Assigning SelectedIndex raises SelectionChanged, and that handler already resets and
        ' loads the first entry; the lines that follow load it once more directly and make tabDati
        ' visible.
        If lstElementi.Items.Count > 0 Then
            lstElementi.SelectedIndex = 0
            selectedGuid = listDistribuzioniW(0).Guid
            If selectedGuid <> "" Then
                caricaDati()
                tabDati.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' An index of -1 (after a delete, clear-all or list rebuild) is ignored entirely, so those
    ''' paths call gestPulsanti themselves. A selected object that is not a cDistribuzioneHW resets
    ''' the form and hides the tabs.
    ''' </summary>
    Private Sub lstElementi_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstElementi.SelectionChanged
        If lstElementi.SelectedIndex <> -1 Then
            Dim distX As cDistribuzioneHW = TryCast(lstElementi.SelectedItem, cDistribuzioneHW)
            selectedGuid = ""
            If distX IsNot Nothing Then
                selectedGuid = distX.Guid
                ' An entry with an empty guid leaves the form unchanged, because caricaDati could
                ' not match any Zona with it.
                If selectedGuid <> "" Then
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

    ''' <summary>
    ''' The new Zona gets only a guid attribute and a Descrizione_Zona child, with no
    ''' Rendimento_Distribuzione_ACS subtree until the first save. The XML node and the list entry
    ''' share sGuid, which is how every later lookup joins them. When xmlDistribuz is Nothing, only
    ''' the list entry is added.
    ''' </summary>
    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        Dim sGuid As String = common.getGUID()

        If xmlDistribuz IsNot Nothing Then
            Dim newZona As Chilkat.Xml = xmlDistribuz.NewChild("Zona", "")
            newZona.AddAttribute("guid", sGuid)
            newZona.NewChild("Descrizione_Zona", "Nuovo tratto di distribuzione")
        End If
        '##########aggiornamento del
        Dim objCircuito As cDistribuzioneHW = New cDistribuzioneHW With {
                            .Guid = sGuid,
                            .Descrizione = "Nuovo tratto di distribuzione",
                            .Metodo = "",
                            .Trasmittanza = "",
                            .Lunghezza = "",
                            .PosTubi = "",
                            .tMedia = "",
                            .Wpo = ""}

        ' Appends, selects the new last row and loads it through caricaDati.
        AggiungiElemento(objCircuito)

        panDati.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' `And` evaluates both operands. The copy is made from the selected entry's own Zona node
    ''' found by its guid, so unsaved form edits are not part of the copy.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        If TypeOf lstElementi.SelectedItem Is cDistribuzioneHW And xmlDistribuz IsNot Nothing Then
            Dim distX As cDistribuzioneHW = New cDistribuzioneHW
            Dim xn0 As Chilkat.Xml = getElementoSelezionato(CType(lstElementi.SelectedItem, cDistribuzioneHW).Guid)
            Dim newXMLDuplicazione As Chilkat.Xml = New Chilkat.Xml
            If xn0 IsNot Nothing Then

                ' Serialising and reparsing gives an independent tree, so changing its guid below
                ' leaves the source Zona untouched.
                newXMLDuplicazione.LoadXml(xn0.GetXml())
                ' leggiXmlLst reads the source guid still carried by the copy, so the guid is
                ' replaced on both the summary object and the XML attribute before the tree is
                ' attached. Without this, two Zona nodes would share one guid and lookups would
                ' always return the first.
                distX = leggiXmlLst(newXMLDuplicazione)
                distX.Guid = common.getGUID()
                newXMLDuplicazione.UpdateAttribute("guid", distX.Guid)
                ' The copy is appended at the end of Distribuzione, which matches AggiungiElemento
                ' selecting the last list row.
                xmlDistribuz.AddChildTree(newXMLDuplicazione)
                newXMLDuplicazione = Nothing
                AggiungiElemento(distX)
            End If
        End If
    End Sub

    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click
        Dim resp As MessageBoxResult = MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information)
        If resp = MessageBoxResult.Yes Then
            ' Assumes xmlElemento is the Acqua_Calda_Sanitaria node. When it has a
            ' Distribuzione child, every Zona is removed, including any added by other means.
            If xmlElemento.FindChild("Distribuzione") IsNot Nothing Then xmlElemento.FindChild("Distribuzione").RemoveAllChildren()
            ' Re-reading the node keeps xmlDistribuz on the now-empty Distribuzione node, or sets
            ' it to Nothing when that node does not exist, in which case the next save creates it.
            xmlDistribuz = xmlElemento.FindChild("Distribuzione")
            selectedGuid = ""

            resettaDati()
            ' SelectionChanged ignores index -1, so this clears the selection without reloading
            ' anything.
            lstElementi.SelectedIndex = -1
            lstElementi.SelectedItem = Nothing
            ' The list is cleared in place because it is still the bound ItemsSource;
            ' Items.Refresh then empties the ListBox.
            listDistribuzioniW.Clear()
            lstElementi.Items.Refresh()
            panDati.Visibility = Windows.Visibility.Collapsed

            gestPulsanti()
            tabDati.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        If lstElementi.SelectedIndex <> -1 Then
            ' Because listDistribuzioniW is the ItemsSource, the ListBox position is also the list
            ' index used for the message and for RemoveAt.
            Dim idx As Integer = lstElementi.Items.IndexOf(lstElementi.SelectedItem)
            Dim resp As MessageBoxResult = MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " + listDistribuzioniW(idx).Descrizione + "?",
                                                            "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information)
            If resp = MessageBoxResult.Yes Then
                listDistribuzioniW.RemoveAt(idx)
                lstElementi.Items.Refresh()

                ' The XML node is found through selectedGuid, which SelectionChanged set to the
                ' guid of the same selected entry, so the list row and the Zona removed are the
                ' same segment.
                Dim objzona As Chilkat.Xml = getElementoSelezionato(selectedGuid)
                If objzona IsNot Nothing Then
                    objzona.RemoveFromTree()
                    objzona = Nothing
                End If

                selectedGuid = ""
                resettaDati()
                panDati.Visibility = Windows.Visibility.Collapsed
                lstElementi.SelectedIndex = -1
                gestPulsanti()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index 0 shows the Appendice A tab and the pump-power box, index 1 the table-based panel,
    ''' index 2 grdUtenze and index 3 manual entry, with the efficiency box shown for 1 to 3. These
    ''' indices match the subtrees written by SalvaXMLDistribuzioneACS. Index -1 changes no
    ''' visibility.
    ''' </summary>
    Private Sub cboMetodoCalcolo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMetodoCalcolo.SelectionChanged
        Select Case cboMetodoCalcolo.SelectedIndex
            Case 0
                grdDistrSenzaRicircolo.Visibility = Windows.Visibility.Collapsed
                grdUtenze.Visibility = Windows.Visibility.Collapsed
                grdInserimentoManuale.Visibility = Windows.Visibility.Collapsed
                ''lcalcolo analitico
                tabAppA.Visibility = Windows.Visibility.Visible
                gboxRendimento.Visibility = Windows.Visibility.Collapsed
                gboxWpo.Visibility = Windows.Visibility.Visible
            Case 1
                grdDistrSenzaRicircolo.Visibility = Windows.Visibility.Visible
                grdUtenze.Visibility = Windows.Visibility.Collapsed
                grdInserimentoManuale.Visibility = Windows.Visibility.Collapsed
                tabAppA.Visibility = Windows.Visibility.Collapsed
                gboxRendimento.Visibility = Windows.Visibility.Visible
                gboxWpo.Visibility = Windows.Visibility.Collapsed
            Case 2
                grdDistrSenzaRicircolo.Visibility = Windows.Visibility.Collapsed
                grdUtenze.Visibility = Windows.Visibility.Visible
                grdInserimentoManuale.Visibility = Windows.Visibility.Collapsed
                tabAppA.Visibility = Windows.Visibility.Collapsed
                gboxRendimento.Visibility = Windows.Visibility.Visible
                gboxWpo.Visibility = Windows.Visibility.Collapsed
            Case 3
                grdDistrSenzaRicircolo.Visibility = Windows.Visibility.Collapsed
                grdUtenze.Visibility = Windows.Visibility.Collapsed
                grdInserimentoManuale.Visibility = Windows.Visibility.Visible
                tabAppA.Visibility = Windows.Visibility.Collapsed
                gboxRendimento.Visibility = Windows.Visibility.Visible
                gboxWpo.Visibility = Windows.Visibility.Collapsed
        End Select
    End Sub

    ''' <summary>
    ''' Fills preset loss and recovery coefficients for the chosen system type and overwrites any
    ''' typed values. For example, index 2 gives 0.08 and 0.90. Index -1, as set by resettaDati,
    ''' leaves the text as it is. caricaDati sets the index before writing the stored coefficients,
    ''' so the saved values win over the presets.
    ''' </summary>
    Private Sub cboTipologiaSistema_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipologiaSistema.SelectionChanged
        Select Case cboTipologiaSistema.SelectedIndex
            Case 0
                txtACSCoefficientePerdita.Text = "0.12"
                txtACSCoefficienteRecupero.Text = "0.50"
            Case 1
                txtACSCoefficientePerdita.Text = "0.08"
                txtACSCoefficienteRecupero.Text = "0.50"
            Case 2
                txtACSCoefficientePerdita.Text = "0.08"
                txtACSCoefficienteRecupero.Text = "0.90"
        End Select
    End Sub

    Private Sub btnProspetto34_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto34.Click
        'apro il frame del prospetto inserito nel File1130X.htm
        Dim frmNew As frmProspettoNew = New frmProspettoNew()
        frmNew.NomeFile = "11300-2_Prospetto_34.htm"
        frmNew.dimensionaFrm()

        Dim ris As Boolean? = frmNew.ShowDialog()
        'ris = True allora devo uscire e passare i rulori nel frame corretto e alle label corrette

        If ris Then
            ' ValoreP is expected to hold at least three parts separated by "?mci?": the
            ' system-type index, then the loss and recovery coefficients. With fewer parts the
            ' indexing below raises IndexOutOfRangeException.
            Dim sAppo As String() = frmNew.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)

            ' Setting the index first lets cboTipologiaSistema_SelectionChanged write its presets,
            ' and the next two lines then overwrite them with the dialog's values, shown with two
            ' decimals in the current culture.
            cboTipologiaSistema.SelectedIndex = CInt(LoadNum(sAppo(0)))
            txtACSCoefficientePerdita.Text = LoadNum(sAppo(1)).ToString("N02")
            txtACSCoefficienteRecupero.Text = LoadNum(sAppo(2)).ToString("N02")

        End If
    End Sub

    ''' <summary>
    ''' Row 3 of grdUtenze (the temperature or Btr,x field) is shown for ambient types 0, 1, 4, 6
    ''' and 7 and hidden, with its text cleared, for 2, 3, 5, 8 and 9. ValidateForm uses this row
    ''' height to decide whether to check that field. An index of -1 or above 9 changes nothing.
    ''' </summary>
    Private Sub cboTemperatura_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTemperatura.SelectionChanged
        Dim codAmb As Integer = cboTemperatura.SelectedIndex

        Select Case codAmb
            Case 0, 1, 4
                grdUtenze.RowDefinitions(3).Height = GridLength.Auto
                labTempSetPoint.Content = "Temperatura di set-point dell'ambiente climatizzato [°C]:"
            Case 2, 3, 5, 8, 9
                grdUtenze.RowDefinitions(3).Height = New GridLength(0)
                txtTemperatura.Text = ""
            Case 6, 7
                labTempSetPoint.Content = "Fattore Btr,x dell'ambiente non climatizzato:"
                grdUtenze.RowDefinitions(3).Height = GridLength.Auto
        End Select

        ' Default recovery percentage for the ambient type: 0 gives 100, 1 and 4 give 95, 2 gives
        ' 5, and the other listed types give 0. caricaDati sets this combo before loading the
        ' saved percentage, so a stored value overrides the default.
        Select Case cboTemperatura.SelectedIndex
            Case 0
                txtPercentualeRec.Value = 100
            Case 1, 4
                txtPercentualeRec.Value = 95
            Case 6, 7
                txtPercentualeRec.Value = 0
            Case 9
                txtPercentualeRec.Value = 0 'sotto il terreno...non c'è recupero??
            Case 2 'sottotetto
                txtPercentualeRec.Value = 5
            Case 3, 5, 8
                txtPercentualeRec.Value = 0

        End Select
    End Sub

    ''' <summary>
    ''' No immediate effect. chkRecupero.IsChecked is set by caricaDati and read only when
    ''' SalvaXMLDistribuzioneACS writes Regolazione_Zona.
    ''' </summary>
    Private Sub chkRecupero_Checked(sender As Object, e As RoutedEventArgs) Handles chkRecupero.Checked
    End Sub

    Private Sub chkRecupero_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRecupero.Unchecked
    End Sub

    ''' <summary>
    ''' Char.IsNumber also accepts non-ASCII digits. A typed "." or "," is entered as
    ''' common.separatoreDecimale at the caret.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        ' Only the first character of the composed text is tested.
        If System.Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txtBox As TextBox = CType(sender, TextBox)
            ' The selection is replaced with the separator and the caret moves past it; Handled =
            ' True then suppresses the typed "." or ",".
            txtBox.SelectedText = common.separatoreDecimale
            txtBox.CaretIndex = txtBox.SelectionStart + txtBox.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Gestione Dati"

    ''' <summary>
    ''' Each combo is cleared first, so repeated loads do not duplicate items. Items keep their
    ''' array order, because the combo index is what gets saved as Codice - 1.
    ''' </summary>
    Private Sub popolaCombo()
        With cboMetodoCalcolo
            .Items.Clear()
            For i As Integer = 0 To UBound(gArrayACSMetodoCalcoloDist)
                .Items.Add(gArrayACSMetodoCalcoloDist(i))
            Next
        End With

        With cboTemperatura
            .Items.Clear()
            For i As Integer = 0 To UBound(gArrayACSProspettoTemperatura)
                .Items.Add(gArrayACSProspettoTemperatura(i))
            Next
        End With

        With cboTipologiaSistema
            .Items.Clear()
            For i As Integer = 0 To UBound(gArrayACSTipologiaSistema)
                .Items.Add(gArrayACSTipologiaSistema(i))
            Next
        End With

    End Sub

    ''' <summary>
    ''' Assigning an unchanged SelectedIndex raises no SelectionChanged event, so tabAppA is
    ''' collapsed explicitly at the end. Index 2 is the default method, so a reset form shows
    ''' grdUtenze. Setting the other two combos to -1 matches no Case in their handlers.
    ''' </summary>
    Private Sub resettaDati()
        txtACSDescrizioneD.Text = ""
        cboMetodoCalcolo.SelectedIndex = 2
        cboTipologiaSistema.SelectedIndex = -1
        txtACSCoefficientePerdita.Text = ""
        txtACSCoefficienteRecupero.Text = ""
        txtInserimentoManuale.Text = ""
        txtlunghezza.Text = ""
        txtDiametro.Text = ""
        cboTemperatura.SelectedIndex = -1
        txtTemperatura.Text = ""
        txtPercentualeRec.Text = ""
        ucWpo.AzzeraWpo()
        ucAppA.provenienza = 1
        ucAppA.AzzeraAppendiceA()
        tabAppA.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Selecting the new last row raises SelectionChanged, which loads the entry and updates the
    ''' buttons. The explicit reset and load that follow repeat that work for the same guid.
    ''' </summary>
    Private Sub AggiungiElemento(distTmp As cDistribuzioneHW)
        listDistribuzioniW.Add(distTmp)
        lstElementi.Items.Refresh()
        lstElementi.SelectedIndex = lstElementi.Items.Count - 1
        selectedGuid = distTmp.Guid
        resettaDati()

        If selectedGuid <> "" Then
            caricaDati()
            tabDati.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Duplicate and delete both act on the selected item, so they are enabled only while one
    ''' exists.
    ''' </summary>
    Private Sub gestPulsanti()
        If lstElementi.SelectedItem Is Nothing Then
            btnDuplica.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            btnDuplica.IsEnabled = True
            btnElimina.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the first Zona child whose guid attribute equals sGuid, or Nothing when xmlDistribuz
    ''' is Nothing or no child matches.
    ''' </summary>
    Private Function getElementoSelezionato(sGuid As String) As Chilkat.Xml
        Dim xn As Chilkat.Xml = Nothing
        If xmlDistribuz IsNot Nothing Then
            Dim xn0 As Chilkat.Xml = xmlDistribuz.GetChildWithAttr("Zona", "guid", sGuid)
            If xn0 IsNot Nothing Then
                xn = xn0
            End If
        End If

        Return xn
    End Function

    ''' <summary>
    ''' Builds a list summary from one Zona node, filling the same columns as leggiCircuiti for
    ''' Codice 1 to 3. It writes a new guid attribute onto the node when it has none, so reading can
    ''' change the tree.
    ''' </summary>
    Private Function leggiXmlLst(xn0 As Chilkat.Xml) As cDistribuzioneHW
        Dim objSistema As New cDistribuzioneHW
        If xn0 IsNot Nothing Then

            ' An absent attribute yields Nothing here, which is the case that gets a freshly
            ' generated guid.
            If xn0.GetAttrValue("guid") Is Nothing Then
                objSistema.Guid = common.getGUID()
                xn0.AddAttribute("guid", objSistema.Guid)
            Else
                objSistema.Guid = xn0.GetAttrValue("guid")
            End If

            objSistema.Descrizione = xn0.GetChildContent("Descrizione_Zona")
            Dim xCalcolo As Chilkat.Xml = xn0.GetChildWithTag("Rendimento_Distribuzione_ACS")

            If xCalcolo IsNot Nothing Then
                Dim xCalcoloTipo As Chilkat.Xml = xCalcolo.GetChildWithTag("Metodo_Di_Calcolo")

                If xCalcoloTipo IsNot Nothing Then
                    objSistema.Metodo = xCalcoloTipo.GetChildContent("Descrizione")
                    ' Codice is one-based and is shifted to the zero-based method index; for
                    ' example, Codice 3 gives index 2 and the "FormatListBulleted" icon.
                    objSistema.Image = impostaImmagineMetodo(CInt(LoadNum(xCalcoloTipo.GetChildContent("Codice")) - 1))

                    ' Same summary columns as leggiCircuiti.
                    Select Case LoadNum(xCalcoloTipo.GetChildContent("Codice")) - 1
                        Case 1
                            objSistema.Trasmittanza = "--"
                            objSistema.Lunghezza = "--"
                            objSistema.PosTubi = "--"
                            objSistema.tMedia = "--"
                            objSistema.Wpo = "--"
                        Case 0
                            objSistema.Trasmittanza = LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Trasmittanza_Elementi")).ToString("N03")
                            objSistema.Lunghezza = LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Lunghezza_Elementi")).ToString("N02")
                            ' Codice - 1 indexes gArrayPosTubazioni directly, so Codice must lie
                            ' between 1 and the array length.
                            objSistema.PosTubi = gArrayPosTubazioni(CInt(LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Posizione_Tubazioni|Codice")) - 1))
                            objSistema.tMedia = LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Temp_Media")).ToString("N02")
                            ' Pump power is read from the Zona itself and not from xCalcolo,
                            ' because SalvaXMLDistribuzioneACS writes Ausiliari_Dist_ACS as a
                            ' sibling of Rendimento_Distribuzione_ACS.
                            objSistema.Wpo = CStr(LoadNum(XMLValueFromPath(xn0, "Ausiliari_Dist_ACS|Ad_Acqua|Potenza_Elettrica_Pompa")))
                        Case 2
                            objSistema.Trasmittanza = "CALC"
                            objSistema.Lunghezza = LoadNum(XMLValueFromPath(xCalcolo, "Metodo_Analitico|Lunghezza")).ToString("N02")
                            objSistema.PosTubi = XMLValueFromPath(xCalcolo, "Metodo_Analitico|Ambiente_confinante|Descrizione")
                            ' A zero Parametro is shown as "CALC"; for example, 15 is shown as 15
                            ' with two decimals.
                            objSistema.tMedia = CStr(IIf(LoadNum(XMLValueFromPath(xCalcolo, "Metodo_Analitico|Ambiente_confinante|Parametro")) = 0, "CALC", LoadNum(XMLValueFromPath(xCalcolo, "Metodo_Analitico|Ambiente_confinante|Parametro")).ToString("N02")))
                            objSistema.Wpo = "--"
                        Case Else

                    End Select

                End If
            End If
        End If


        Return objSistema
    End Function

    ''' <summary>
    ''' Walks every child of Distribuzione from FirstChild through NextSibling in document order and
    ''' treats each one as a Zona. It appends without clearing, so callers must start from an empty
    ''' list: the initial list on load, or the new list Salva creates.
    ''' </summary>
    Private Sub leggiCircuiti()
        If xmlDistribuz IsNot Nothing Then
            Dim xn As Chilkat.Xml = xmlDistribuz.FirstChild
            While xn IsNot Nothing
                Dim objSistema As New cDistribuzioneHW

                If xn.GetAttrValue("guid") Is Nothing Then
                    objSistema.Guid = common.getGUID()
                    xn.AddAttribute("guid", objSistema.Guid)
                Else
                    objSistema.Guid = xn.GetAttrValue("guid")
                End If

                objSistema.Descrizione = xn.GetChildContent("Descrizione_Zona")
                Dim xCalcolo As Chilkat.Xml = xn.GetChildWithTag("Rendimento_Distribuzione_ACS")

                If xCalcolo IsNot Nothing Then
                    Dim xCalcoloTipo As Chilkat.Xml = xCalcolo.GetChildWithTag("Metodo_Di_Calcolo")
                    If xCalcoloTipo IsNot Nothing Then
                        objSistema.Metodo = xCalcoloTipo.GetChildContent("Descrizione")
                        objSistema.Image = impostaImmagineMetodo(CInt(LoadNum(xCalcoloTipo.GetChildContent("Codice")) - 1))

                        ' Codice - 1 selects the summary: 0 reads the Appendice A values, 1 shows
                        ' dashes, 2 shows "CALC" with the length and the neighbouring space, and 3
                        ' leaves every column blank.
                        Select Case LoadNum(xCalcoloTipo.GetChildContent("Codice")) - 1
                            Case 1
                                objSistema.Trasmittanza = "--"
                                objSistema.Lunghezza = "--"
                                objSistema.PosTubi = "--"
                                objSistema.tMedia = "--"
                                objSistema.Wpo = "--"
                            Case 0
                                objSistema.Trasmittanza = LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Trasmittanza_Tubazioni_Dati_Calcolo|Trasmittanza_Elementi")).ToString("N03")
                                objSistema.Lunghezza = LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Lunghezza_Elementi")).ToString("N02")
                                objSistema.PosTubi = gArrayPosTubazioni(CInt(LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Posizione_Tubazioni|Codice")) - 1))
                                objSistema.tMedia = LoadNum(XMLValueFromPath(xCalcolo, "Appendice_A|Dati_Temperatura_Media|Riscaldamento|Temp_Media")).ToString("N02")
                                objSistema.Wpo = CStr(LoadNum(XMLValueFromPath(xn, "Ausiliari_Dist_ACS|Ad_Acqua|Potenza_Elettrica_Pompa")))
                            Case 2
                                objSistema.Trasmittanza = "CALC"
                                objSistema.Lunghezza = LoadNum(XMLValueFromPath(xCalcolo, "Metodo_Analitico|Lunghezza")).ToString("N02")
                                objSistema.PosTubi = XMLValueFromPath(xCalcolo, "Metodo_Analitico|Ambiente_confinante|Descrizione")
                                objSistema.tMedia = CStr(IIf(LoadNum(XMLValueFromPath(xCalcolo, "Metodo_Analitico|Ambiente_confinante|Parametro")) = 0, "CALC", LoadNum(XMLValueFromPath(xCalcolo, "Metodo_Analitico|Ambiente_confinante|Parametro")).ToString("N02")))
                                objSistema.Wpo = "--"
                            Case 3
                                objSistema.Trasmittanza = ""
                                objSistema.Lunghezza = ""
                                objSistema.PosTubi = ""
                                objSistema.tMedia = ""
                                objSistema.Wpo = ""
                            Case Else

                        End Select
                        '****WPO ACS Richiesta il 06/07/2023 e implementata il 10/07/2023
                    End If
                End If

                ' Every node gets an entry even without a Rendimento_Distribuzione_ACS subtree, so
                ' a segment added but not yet saved shows its description with its columns left
                ' unfilled.
                listDistribuzioniW.Add(objSistema)
                xn = xn.NextSibling
            End While
        End If
    End Sub

    ''' <summary>
    ''' Maps the zero-based method index to an icon name. Any index outside 0 to 3 falls back to
    ''' "Table", the same icon as index 1.
    ''' </summary>
    Private Function impostaImmagineMetodo(tipo As Integer) As String
        Dim img As String = "Table"
        Select Case tipo
            Case 0
                img = "Calculator"
            Case 1
                img = "Table"
            Case 2
                img = "FormatListBulleted"
            Case 3
                img = "FileEditOutline"
        End Select

        Return img
    End Function

    ''' <summary>
    ''' Fills the form from the Zona matching selectedGuid. The method combo is set first so its
    ''' handler shows the right panel, then the fields for that method are filled. Callers run
    ''' resettaDati first, so fields of other methods stay blank.
    ''' </summary>
    Private Sub caricaDati()
        If xmlDistribuz IsNot Nothing Then
            Dim xCicloAcs As Chilkat.Xml = xmlDistribuz.GetChildWithAttr("Zona", "guid", selectedGuid)
            If xCicloAcs IsNot Nothing Then
                ' A Zona with no children leaves the form exactly as resettaDati left it.
                If xCicloAcs.NumChildren = 0 Then
                    Exit Sub
                End If

                txtACSDescrizioneD.Text = xCicloAcs.GetChildContent("Descrizione_Zona")
                ' Codice 1 to 4 becomes combo index 0 to 3, the inverse of the + 1 applied on
                ' save.
                cboMetodoCalcolo.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Metodo_Di_Calcolo|Codice")) - 1)

                Select Case cboMetodoCalcolo.SelectedIndex
                    Case 3
                        txtInserimentoManuale.Text = LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Inserimento_Manuale|Rendimento")).ToString("N02")
                    Case 2
                        txtlunghezza.Text = LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Metodo_Analitico|Lunghezza")).ToString("N02")
                        txtDiametro.Text = LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Metodo_Analitico|Diametro_Interno")).ToString("N02")
                        ' The ambient combo is set before the temperature and percentage fields,
                        ' because its handler clears txtTemperatura and writes a default
                        ' percentage that the stored values below must overwrite.
                        cboTemperatura.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Metodo_Analitico|Ambiente_confinante|Codice")) - 1)
                        Select Case cboTemperatura.SelectedIndex
                            Case 0, 1, 4, 6, 7
                                ' The stored parameter is shown with no decimals (N00), and only
                                ' for the ambient types whose row is visible.
                                txtTemperatura.Text = LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Metodo_Analitico|Ambiente_confinante|Parametro")).ToString("N00")
                        End Select
                        txtPercentualeRec.Value = CInt(LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Metodo_Analitico|Percentuale_Di_Utilizzo_Recupero")))
                        ' Because of Option Compare Text, a stored "true" in any letter case also
                        ' checks the box.
                        chkRecupero.IsChecked = CType(IIf(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Metodo_Analitico|Regolazione_Zona") = "True", True, False), Boolean?)
                    Case 1
                        ' Setting the type first makes its handler write preset coefficients, and
                        ' the two stored coefficients then replace them.
                        cboTipologiaSistema.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Dati_Da_Prospetto_30|Tipo_Di_Sistema|Codice")) - 1)
                        txtACSCoefficientePerdita.Text = LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Dati_Da_Prospetto_30|Coefficiente_Perdita")).ToString("N02")
                        txtACSCoefficienteRecupero.Text = LoadNum(XMLValueFromPath(xCicloAcs, "Rendimento_Distribuzione_ACS|Dati_Da_Prospetto_30|Coefficiente_Recupero")).ToString("N02")
                    Case 0
                        Dim xx As Chilkat.Xml = XMLPointerToPath(xCicloAcs, "Rendimento_Distribuzione_ACS")
                        ' ucAppA reads from the same Rendimento_Distribuzione_ACS node that
                        ' ucAppA.SalvaXML writes into on save.
                        ucAppA.leggiDati(xx)
                End Select

                ' Pump data is read only for method 0, the only method for which
                ' SalvaXMLDistribuzioneACS writes Ausiliari_Dist_ACS. SearchForTag starting from
                ' Nothing takes the first Ad_Acqua found under that node. AssegnaDatiWpo is called
                ' only after every TpWpo field is set.
                If cboMetodoCalcolo.SelectedIndex = 0 Then
                    Dim xAd As Chilkat.Xml = xCicloAcs.FindChild("Ausiliari_Dist_ACS")
                    If xAd IsNot Nothing Then
                        Dim xAdArr As Chilkat.Xml = xAd.SearchForTag(Nothing, "Ad_Acqua")
                        If xAdArr IsNot Nothing Then
                            ucWpo.TpWpo.bPresenti = LoadBool(xAdArr.GetChildContent("Ausiliari_Presenti"))
                            Dim xTmpX As Chilkat.Xml = xAdArr.SearchForTag(Nothing, "Tipo_Funzionamento")
                            If xTmpX IsNot Nothing Then
                                ucWpo.TpWpo.tipoFunzionamento = CInt(LoadNum(xTmpX.GetChildContent("Codice")) - 1)
                            End If
                            xTmpX = Nothing
                            Dim xOrigDati As Chilkat.Xml = xAdArr.SearchForTag(Nothing, "Origine_Dei_Dati")
                            If xOrigDati IsNot Nothing Then
                                ucWpo.TpWpo.origineDati = CInt(LoadNum(xOrigDati.GetChildContent("Codice")) - 1)
                                xOrigDati = Nothing
                            End If
                            ucWpo.TpWpo.PortataH2O = CSng(LoadNum(xAdArr.GetChildContent("Portata_Acqua")))
                            ucWpo.TpWpo.prevalenza = CSng(LoadNum(xAdArr.GetChildContent("Prevalenza_Richiesta")))
                            ucWpo.TpWpo.Wpo = CSng(LoadNum(xAdArr.GetChildContent("Potenza_Elettrica_Pompa")))
                            ucWpo.AssegnaDatiWpo()
                            xAdArr = Nothing
                        End If
                        xAd = Nothing
                    End If
                End If

            End If
        End If
    End Sub


#End Region

#Region "Validazione e Salvataggio dati"
    ''' <summary>
    ''' Returns True when at least one error was found. Every highlighted control is reset to a
    ''' white background or a #ACACAC border first, then each failed check adds a message to ucMsg
    ''' and colours its control, so several errors can be reported at once.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bErrore As Boolean = False
        ucMsg.CancellaMessaggi()
        txtACSDescrizioneD.Background = Brushes.White
        txtlunghezza.Background = Brushes.White
        txtDiametro.Background = Brushes.White
        txtTemperatura.Background = Brushes.White
        txtPercentualeRec.Background = Brushes.White
        txtInserimentoManuale.Background = Brushes.White
        cboMetodoCalcolo.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cboTemperatura.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cboTipologiaSistema.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))

        ' Required for every method, including the case where no method is selected.
        If Trim(txtACSDescrizioneD.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtACSDescrizioneD.Background = Brushes.Salmon
            bErrore = True
        End If

        If cboMetodoCalcolo.SelectedIndex = 1 Then
            If cboTipologiaSistema.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare la Tipologia del sistema!")
                cboTipologiaSistema.BorderBrush = Brushes.Salmon
                cboTipologiaSistema.BorderThickness = New Thickness(4)
                bErrore = True
            End If
        ElseIf cboMetodoCalcolo.SelectedIndex = 2 Then
            Dim nAppo As Single
            nAppo = CSng(LoadNum(txtlunghezza.Text))
            ' A length of zero counts as missing; the diameter below follows the same rule.
            If nAppo = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Lunghezza del tratto!")
                txtlunghezza.Background = Brushes.Salmon
                bErrore = True
            End If
            nAppo = CSng(LoadNum(txtDiametro.Text))
            If nAppo = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire il Diametro interno!")
                txtDiametro.Background = Brushes.Salmon
                bErrore = True
            End If
            ' An Auto height means the ambient type is 0, 1, 4, 6 or 7, as set by
            ' cboTemperatura_SelectionChanged. Only then are the temperature (non-zero) and the
            ' recovery percentage (at most 100) checked.
            If Me.grdUtenze.RowDefinitions(3).Height = GridLength.Auto Then
                nAppo = CSng(LoadNum(txtTemperatura.Text))
                If nAppo = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire la Temperatura!")
                    txtTemperatura.Background = Brushes.Salmon
                    bErrore = True
                End If

                nAppo = CSng(LoadNum(txtPercentualeRec.Text))
                If nAppo > 100 Then
                    ucMsg.NuovoMessaggio(0, "Inserire il Fattore di recuperabilità!")
                    txtPercentualeRec.Background = Brushes.Salmon
                    bErrore = True
                End If
            End If

            If cboTemperatura.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Ambiente esterno al tratto!")
                cboTemperatura.BorderBrush = Brushes.Salmon
                cboTemperatura.BorderThickness = New Thickness(4)
                bErrore = True
            End If
        ElseIf cboMetodoCalcolo.SelectedIndex = 3 Then
            Dim nAppo As Single
            nAppo = CSng(LoadNum(txtInserimentoManuale.Text))
            ' The efficiency must lie in (0, 1]: for example, 0.85 passes, while 0 and 1.2 are
            ' rejected.
            If nAppo <= 0 Or nAppo > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di distribuzione!")
                txtInserimentoManuale.Background = Brushes.Salmon
                bErrore = True
            End If
        ElseIf cboMetodoCalcolo.SelectedIndex = 0 Then

            ' The pump and Appendice A checks run only when the description passed.
            ' ucWpo.ValidateForm's result is used directly, with True meaning an error. The
            ' non-short-circuit Or makes ucAppA validate even when ucWpo already failed, so both
            ' sets of messages appear.
            If bErrore = False Then
                bErrore = ucWpo.ValidateForm()
                If Me.tabAppA.Visibility = Windows.Visibility.Visible Then
                    bErrore = ucAppA.ValidateForm() Or bErrore
                End If
            End If

        End If

        Return bErrore
    End Function

    ''' <summary>
    ''' Writes the form into the XML. When xmlDistribuz is Nothing it creates the missing nodes and
    ''' a new Zona with a fresh guid; otherwise it empties the Zona matching selectedGuid and
    ''' rebuilds all of its children from the form. If no Zona matches, nothing is written.
    ''' </summary>
    Private Sub SalvaXMLDistribuzioneACS()
        Dim xCiclo As Chilkat.Xml = Nothing
        If xmlDistribuz Is Nothing Then
            If xmlElemento IsNot Nothing Then
                'caso nuovo progetto
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Acqua_Calda_Sanitaria") Then
                        xmlElemento = xmlElemento.NewChild("Acqua_Calda_Sanitaria", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Acqua_Calda_Sanitaria")
                    End If

                End If

                If xmlElemento.HasChildWithTag("Distribuzione") Then
                    xmlDistribuz = xmlElemento.GetChildWithTag("Distribuzione")
                Else
                    xmlDistribuz = xmlElemento.NewChild("Distribuzione", "")
                End If
                ' selectedGuid takes the new Zona's guid. The list entry keeps its old guid until
                ' Salva rebuilds the list from the XML right after this call.
                selectedGuid = common.getGUID()

                xCiclo = xmlDistribuz.NewChild("Zona", "")
                xCiclo.AddAttribute("guid", selectedGuid)
            End If
        Else
            xCiclo = xmlDistribuz.GetChildWithAttr("Zona", "guid", selectedGuid)
            If xCiclo IsNot Nothing Then
                ' The Zona node and its guid attribute stay, and everything under them is written
                ' again below, so a subtree from a previously chosen method does not survive. For
                ' example, switching from method 1 to 3 leaves only Inserimento_Manuale.
                xCiclo.RemoveAllChildren()
            End If
        End If

        If xCiclo IsNot Nothing Then
            xCiclo.NewChild("Descrizione_Zona", txtACSDescrizioneD.Text)

            Dim xCalcolo As Chilkat.Xml = xCiclo.NewChild("Rendimento_Distribuzione_ACS", "")
            Dim xMetodo As Chilkat.Xml = xCalcolo.NewChild("Metodo_Di_Calcolo", "")
            ' The saved Codice is the zero-based index + 1, which caricaDati, leggiCircuiti and
            ' leggiXmlLst turn back with - 1.
            xMetodo.NewChild("Codice", CStr(cboMetodoCalcolo.SelectedIndex + 1))
            xMetodo.NewChild("Descrizione", cboMetodoCalcolo.Text)
            Select Case cboMetodoCalcolo.SelectedIndex
                Case 0 'APPENDICE A###Si ripresenta la medesima appendice A
                    ucAppA.SalvaXML(xCalcolo)
                Case 1
                    xMetodo = xCalcolo.NewChild("Dati_Da_Prospetto_30", "")
                    Dim xElem As Chilkat.Xml = xMetodo.NewChild("Tipo_Di_Sistema", "")
                    xElem.NewChild("Codice", CStr(cboTipologiaSistema.SelectedIndex + 1))
                    xElem.NewChild("Descrizione", cboTipologiaSistema.Text)
                    xMetodo.NewChild("Coefficiente_Perdita", ReplaceComma(txtACSCoefficientePerdita.Text))
                    xMetodo.NewChild("Coefficiente_Recupero", ReplaceComma(txtACSCoefficienteRecupero.Text))
                Case 2
                    xMetodo = xCalcolo.NewChild("Metodo_Analitico", "")
                    xMetodo.NewChild("Lunghezza", ReplaceComma(txtlunghezza.Text))

                    xMetodo.NewChild("Diametro_Interno", ReplaceComma(txtDiametro.Text))

                    Dim xTipoAmb As Chilkat.Xml = xMetodo.NewChild("Ambiente_confinante", "")
                    xTipoAmb.NewChild("Codice", CStr(cboTemperatura.SelectedIndex + 1))
                    xTipoAmb.NewChild("Descrizione", cboTemperatura.Text)
                    xTipoAmb.NewChild("Parametro", ReplaceComma(txtTemperatura.Text))

                    xMetodo.NewChild("Percentuale_Di_Utilizzo_Recupero", ReplaceComma(txtPercentualeRec.Text))
                    xMetodo.NewChild("Regolazione_Zona", CStr(IIf(chkRecupero.IsChecked.Value, "True", "False")))
                Case 3
                    xMetodo = xCalcolo.NewChild("Inserimento_Manuale", Nothing)
                    xMetodo.NewChild("Rendimento", ReplaceComma(txtInserimentoManuale.Text))
            End Select
            'QUESTO CALCOLO SERVE QUANDO IL CALCOLO ANALITICO
            If cboMetodoCalcolo.SelectedIndex = 0 Then
                xCalcolo = xCiclo.NewChild("Ausiliari_Dist_ACS", Nothing)
                xMetodo = xCalcolo.NewChild("Ad_Acqua", Nothing)
                ucWpo.SalvaXML(xMetodo)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Saves only when validation passes and a row is selected; otherwise nothing is written and no
    ''' success message appears. Detaching ItemsSource before refilling a new list makes the ListBox
    ''' drop the old rows. Saving an existing Zona does not change child order, so restoring idx
    ''' reselects the same segment, and SelectionChanged reloads it.
    ''' </summary>
    Public Sub Salva()
        If Applica() = True Then

            Dim idx As Integer = lstElementi.SelectedIndex
            If idx <> -1 Then

                SalvaXMLDistribuzioneACS()

                listDistribuzioniW = New List(Of cDistribuzioneHW)
                lstElementi.ItemsSource = Nothing
                leggiCircuiti()
                lstElementi.ItemsSource = listDistribuzioniW
                lstElementi.SelectedIndex = idx

                ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inverts ValidateForm, returning True when there are no errors; any validation messages stay
    ''' in ucMsg.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bRet As Boolean = False

        If Not ValidateForm() Then
            bRet = True
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Clears only the form; the XML tree, the list and selectedGuid are not changed.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

#End Region

End Class
