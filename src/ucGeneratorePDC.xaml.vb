' Drives a WPF panel that edits one generator record. Combo selections reshape the form, a data
' grid holds a table of performance values, and the whole state is read from and written to
' Chilkat XML nodes. Loaded fills the combos and resets every field, then imports a flat record
' (bImporta with xmlImportato), reloads a saved record (xmlGenera) or seeds a one-cell table. The
' table lives in listPrestazioni, whose rows each carry one ValorePrestazione per water
' temperature. grdCOPRiscaldamento shows it as a TempAria column plus four columns per water
' temperature, and panTempAcqua holds one header text box per group, so the list, the columns and
' the boxes must change together. Salva calls Applica, which runs ValidateForm, and only then does
' SalvaXMLPDC write the nodes that caricaDati later reads back; Option Compare Text makes string
' equality in this file case-insensitive.
Option Compare Text
Imports Chilkat
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Globalization
Partial Public Class ucGeneratorePDC
#Region "DICH - Declarations"
    ' -------------------------------------------------------
    ' VARIABLES
    ' -------------------------------------------------------
    ''' <summary>
    ''' Documento XML da generare
    ''' </summary>
    ''' <remarks></remarks>
    Public xmlGenera As Xml

    ''' <summary>
    ''' Oggetto XML importato da file
    ''' </summary>
    ''' <remarks></remarks>
    Public xmlImportato As Xml

    ''' <summary>
    ''' Lista delle condizioni di funzionamento, successivamente da trasformare in XML
    ''' </summary>
    ''' <remarks></remarks>
    Public listPrestazioni As New ObservableCollection(Of PrestazionePienoCar)

    ''' <summary>
    ''' Contiene True se c'è un'importazione in corso
    ''' </summary>
    ''' <remarks></remarks>
    Public bImporta As Boolean

    ''' <summary>
    ''' Contiene la descrizione dell'elemento da modificare. Se resta vuoto, si tratta di un nuovo inserimento
    ''' </summary>
    ''' <remarks></remarks>
    Private oldDesc As String

    ''' <summary>
    ''' Riga selezionata nella tabella COP
    ''' </summary>
    ''' <remarks></remarks>
    Private idxRowCOPRiscSel As Integer

    ''' <summary>
    ''' Colonna selezionata nella tabella COP
    ''' </summary>
    ''' <remarks></remarks>
    Private idxColCOPRiscSel As Integer

#End Region
#Region "DICH - Events"
    ''' <summary>
    ''' The order matters: the combos must hold their items before resettaDati selects indexes in
    ''' them. Setting cboUtilizzo to -1 in resettaDati reaches the Case Else of its handler, which
    ''' already appends a blank row whenever the index really changed, so the empty-list check below
    ''' avoids adding a second one. Importing takes priority over editing.
    ''' </summary>
    Private Sub ucGeneratorePDC_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()
        If bImporta = True Then ' se sto importando
            If xmlImportato IsNot Nothing Then
                ' False marks a fresh import, so importa also forces the service combo to index 2.
                ' Azzera passes True to keep the service already chosen.
                importa(False)
            End If
        Else
            If xmlGenera IsNot Nothing Then ' se sono in modifica
                caricaDati()
            Else
                If listPrestazioni.Count = 0 Then
                    ' inizializzaGrdCOPRisc appends one row with one value group, both at
                    ' temperature 0, so the column builders have a row 0 to read.
                    inizializzaGrdCOPRisc()
                End If
            End If
        End If
    End Sub


#Region "Riscaldamento"
    ''' <summary>
    ''' Index 0 locks the hot-sink combo on index 1 (water) and enables the ACS deactivation
    ''' temperature; index 1 frees the combo and disables that field; index 2 frees both. Each case
    ''' sets bManuale and bControlliACS before calling Inizializza, so the embedded control starts
    ''' from the new flags. Any other index, such as -1 after a reset, collapses the heating group
    ''' and appends a blank table row.
    ''' </summary>
    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged
        Select Case cboUtilizzo.SelectedIndex
            Case 0
                ucTempPozzoCaldoRiscaldamento.bManuale = True
                ucTempPozzoCaldoRiscaldamento.bControlliACS = True
                ucTempPozzoCaldoRiscaldamento.Inizializza()
                cboPozzoCaldoRiscaldamento.SelectedIndex = 1
                cboPozzoCaldoRiscaldamento.IsEnabled = False ' solo acqua
                txtTemperaturaDisattivazioneACS.IsEnabled = True
                gboxRiscaldamento.Visibility = Visibility.Visible
                ' SelectionChanged fires only on a real change, so when the hot-sink combo was
                ' already on index 1 the line above triggers nothing. This explicit call rebuilds
                ' the preset table anyway, now with the ACS water temperatures 45 and 55.
                Definisci_SorgenteFredda_PozzoCaldo()
            Case 1
                ucTempPozzoCaldoRiscaldamento.bManuale = False
                ucTempPozzoCaldoRiscaldamento.bControlliACS = False
                ucTempPozzoCaldoRiscaldamento.Inizializza()
                cboPozzoCaldoRiscaldamento.IsEnabled = True
                txtTemperaturaDisattivazioneACS.IsEnabled = False
                gboxRiscaldamento.Visibility = Visibility.Visible
            Case 2
                ucTempPozzoCaldoRiscaldamento.bManuale = True
                ucTempPozzoCaldoRiscaldamento.bControlliACS = False
                ucTempPozzoCaldoRiscaldamento.Inizializza()
                cboPozzoCaldoRiscaldamento.IsEnabled = True
                txtTemperaturaDisattivazioneACS.IsEnabled = True
                gboxRiscaldamento.Visibility = Visibility.Visible
            Case Else
                gboxRiscaldamento.Visibility = Visibility.Collapsed
                inizializzaGrdCOPRisc()
        End Select
    End Sub

    Private Sub cboVettoreEnergetico_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged
    End Sub

    Private Sub cboSorgenteFredda_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSorgenteFredda.SelectionChanged
        cboSorgenteFredda_Cambio()
    End Sub

    Private Sub cboPozzoCaldoRiscaldamento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPozzoCaldoRiscaldamento.SelectionChanged
        ' Index 1 is water and anything else is treated as air. For water, the embedded
        ' temperature control is shown, row 17 of grdCaratteristiche collapses and the storage
        ' combo is usable. For air, the row reappears and storage is forced to entry 0, the
        ' '(assente)' item that CaricaComboAccumulo always adds first.
        If cboPozzoCaldoRiscaldamento.SelectedIndex = 1 Then
            ucTempPozzoCaldoRiscaldamento.Visibility = Visibility.Visible
            grdCaratteristiche.RowDefinitions.Item(17).Height = New GridLength(0)
            btnAccumuloRiscaldamento.IsEnabled = True
            cboAccumuloRiscaldamento.IsEnabled = True
            ' Each change of hot sink overwrites the declared correction factor with a default:
            ' 0,9000 for water and 0,2500 for air, written with a decimal comma. caricaDati
            ' selects this combo before it reads the saved factor, so a stored value still wins
            ' over this default.
            txtFattoreCorrezioneDichiarato.Text = "0,9000"
        Else ' aria
            ucTempPozzoCaldoRiscaldamento.Visibility = Visibility.Collapsed
            grdCaratteristiche.RowDefinitions.Item(17).Height = GridLength.Auto
            cboAccumuloRiscaldamento.SelectedIndex = 0 'senza accumulo
            cboAccumuloRiscaldamento.IsEnabled = False
            btnAccumuloRiscaldamento.IsEnabled = False
            txtFattoreCorrezioneDichiarato.Text = "0,2500"
        End If
        ' Rebuilding the preset table replaces listPrestazioni, so COP values typed so far are
        ' discarded whenever the hot sink changes.
        Definisci_SorgenteFredda_PozzoCaldo()
    End Sub

    Private Sub cboAccumuloRiscaldamento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAccumuloRiscaldamento.SelectionChanged
    End Sub

    Private Sub btnAccumuloRiscaldamento_Click(sender As Object, e As RoutedEventArgs) Handles btnAccumuloRiscaldamento.Click
        CaricaComboAccumulo()
    End Sub

    Private Sub cboComportamentoBivalente_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboComportamentoBivalente.SelectionChanged
    End Sub

    Private Sub cboTipoCircuito_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoCircuito.SelectionChanged
        ' Index 0 (closed circuit) shows the partial-load box and reapplies the layout for the
        ' declared-data checkbox. Index 1 (open) shows the endothermic box instead. Index 2
        ' (steam) hides both and is the only case that opens row 11 of grdCaratteristiche. Any
        ' other index hides everything.
        Select Case cboTipoCircuito.SelectedIndex
            Case 0 ' circuito chiuso
                gboxPrestazioniCaricoRidotto.Visibility = Visibility.Visible
                gboxPrestazioniCaricoRidottoEndotermico.Visibility = Visibility.Collapsed
                grdCaratteristiche.RowDefinitions.Item(11).Height = New GridLength(0)
                chkDatiDichiarati14825_Cambio()
            Case 1 ' circuito aperto
                gboxPrestazioniCaricoRidotto.Visibility = Visibility.Collapsed
                gboxPrestazioniCaricoRidottoEndotermico.Visibility = Visibility.Visible
                grdCaratteristiche.RowDefinitions.Item(11).Height = New GridLength(0)
            Case 2 ' vapore
                gboxPrestazioniCaricoRidotto.Visibility = Visibility.Collapsed
                gboxPrestazioniCaricoRidottoEndotermico.Visibility = Visibility.Collapsed
                grdCaratteristiche.RowDefinitions.Item(11).Height = GridLength.Auto
            Case Else
                gboxPrestazioniCaricoRidotto.Visibility = Visibility.Collapsed
                gboxPrestazioniCaricoRidottoEndotermico.Visibility = Visibility.Collapsed
                grdCaratteristiche.RowDefinitions.Item(11).Height = New GridLength(0)
        End Select
        ' The circuit type also shapes the table: impostaColonneCOPRisc shows the Prh and Paux
        ' columns, and widens the header boxes, only for index 1.
        impostaColonneCOPRisc()
    End Sub

    ''' <summary>
    ''' Checked and Unchecked share one routine, so the row layout depends only on the final check
    ''' state.
    ''' </summary>
    Private Sub chkDatiDichiarati14825_Checked(sender As Object, e As RoutedEventArgs) Handles chkDatiDichiarati14825.Checked
        chkDatiDichiarati14825_Cambio()
    End Sub

    Private Sub chkDatiDichiarati14825_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkDatiDichiarati14825.Unchecked
        chkDatiDichiarati14825_Cambio()
    End Sub

    Private Sub cboModalitaFunzionamento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboModalitaFunzionamento.SelectionChanged
        ' Row 3 of the partial-load grid is shown only for mode index 1 (variable). ValidateForm
        ' likewise checks the minimum modulation value only for that index.
        If cboModalitaFunzionamento.SelectedIndex = 1 Then
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(3).Height = GridLength.Auto
        Else
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(3).Height = New GridLength(0)
        End If
    End Sub

    Private Sub chkDisponibileFcop_Checked(sender As Object, e As RoutedEventArgs) Handles chkDisponibileFcop.Checked
        impostaGrdDatiEN14825()
    End Sub

    Private Sub chkDisponibileFcop_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkDisponibileFcop.Unchecked
        impostaGrdDatiEN14825()
    End Sub

    Private Sub btnTemperaturaCostanteTuttiMesi_Click(sender As Object, e As RoutedEventArgs) Handles btnTemperaturaCostanteTuttiMesi.Click
        ' One value is copied into all twelve monthly boxes. Each copy is parsed through LoadNum
        ' and formatted with N02 in the current culture, so a parsed 12.5 appears as 12,50 in
        ' every month under an Italian culture. An empty source box leaves the months as they are.
        If txtTemperaturaCostanteTuttiMesi.Text <> "" Then
            txtTMGen.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMFeb.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMMar.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMApr.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMMag.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMGiu.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMLug.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMAgo.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMSet.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMOtt.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMNov.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
            txtTMDic.Text = LoadNum(txtTemperaturaCostanteTuttiMesi.Text).ToString("N02")
        End If
    End Sub


    Private Sub cboCircuitoGenerazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCircuitoGenerazione.SelectionChanged
    End Sub

    Private Sub btnRefreshCircuitoGenerazione_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshCircuitoGenerazione.Click
        ' Reloads the entries of cboCircuitoGenerazione through RefreshComboCircuitoGenerazione
        ' without waiting for a reset.
        RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
    End Sub

    ''' <summary>
    ''' Records which table row and which value group the clicked cell belongs to, for the
    ''' delete-row and delete-column buttons. Both indexes are set to -1 first. A click on the
    ''' TempAria column (display index 0) therefore selects a row but no group, and btnDelColCOPRisc
    ''' then does nothing.
    ''' </summary>
    Private Sub cellCOPRiscClick(sender As Object, e As RoutedEventArgs)
        Dim cellSel As DataGridCell
        Dim rowSel As PrestazionePienoCar
        Dim i As Integer

        If grdCOPRiscaldamento.CurrentItem Is Nothing = False Then
            cellSel = sender ' recupero la cella cliccata
            rowSel = CType(grdCOPRiscaldamento.CurrentItem, PrestazionePienoCar)
            idxColCOPRiscSel = -1
            idxRowCOPRiscSel = -1
            If cellSel.Column.DisplayIndex > 0 Then
                ' ho selezionato una cella che rappresenta una colonna
                idxColCOPRiscSel = cellSel.Column.DisplayIndex
                ' Integer division truncates the result. For example, display index 6 becomes 9,
                ' then 9\4 = 2, and subtracting 1 gives group 1. Indexes 1 to 4 give group 0.
                If idxColCOPRiscSel > 1 Then
                    idxColCOPRiscSel += 3
                    idxColCOPRiscSel \= 4
                End If
                idxColCOPRiscSel -= 1
            End If
            ' The row is found by reference, not by value, so two rows with identical temperatures
            ' are still told apart. If the current item is not in listPrestazioni, the row index
            ' stays -1 and delete-row does nothing.
            For i = 0 To listPrestazioni.Count - 1
                If listPrestazioni.Item(i) Is rowSel Then
                    idxRowCOPRiscSel = i
                    Exit For
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Copies an edited header temperature to its whole value group. The sender's position among
    ''' panTempAcqua's children equals the group index. popolaGrigliaCOPRisc and
    ''' aggiungiColonnaCOPRisc add exactly one box per group in group order, and btnDelColCOPRisc
    ''' removes boxes at the group's index.
    ''' </summary>
    Private Sub TextBoxCOPRisc_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim i As Integer
        Dim idx As Integer
        Dim txtBox As TextBox
        Dim iNewTemp As Integer
        txtBox = CType(sender, TextBox)
        ' CInt rounds to the nearest integer, with halves going to the even value: a parsed 45.5
        ' becomes 46 and 44.5 becomes 44. TempAcqua holds whole degrees.
        iNewTemp = CInt(LoadNum(txtBox.Text))
        idx = -1
        For i = 0 To panTempAcqua.Children.Count - 1
            If TypeOf panTempAcqua.Children.Item(i) Is TextBox AndAlso txtBox Is panTempAcqua.Children.Item(i) Then
                ' trovato l'elemento che sta provocando il cambio
                idx = i
                Exit For
            End If
        Next
        ' Only row 0 is compared. When its value differs, every row receives the new temperature,
        ' which keeps each group on one temperature in all rows; ValidateCOP relies on this when
        ' it checks row 0 only.
        If idx < listPrestazioni(0).ValoriAcqua.Count Then
            If listPrestazioni(0).ValoriAcqua.Item(idx).TempAcqua <> iNewTemp Then
                For i = 0 To listPrestazioni.Count - 1
                    listPrestazioni(i).ValoriAcqua.Item(idx).TempAcqua = iNewTemp
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Filters typed characters before they reach a header box; setting Handled to True swallows
    ''' the keystroke. Digits (Char.IsNumber), point, comma and minus pass. Each character is judged
    ''' alone, so their order is not checked here, and the text is parsed later through LoadNum.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        If (Char.IsNumber(e.Text, 0) OrElse e.Text = ".") Or e.Text = "," Or e.Text = "-" Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

#End Region
#End Region


#Region "DICH - Functions/Subs"
#Region "Riscaldamento"
    ''' <summary>
    ''' Appends one row with TempAria 0 holding a single value group at water temperature 0, with
    ''' all figures zero, then rebuilds the columns from that row and rebinds the grid. It does not
    ''' clear the list; btnAzzeraCOPRisc replaces listPrestazioni before calling it.
    ''' </summary>
    Private Sub inizializzaGrdCOPRisc()
        Dim newItemPC As New PrestazionePienoCar
        Dim newItem As New ValorePrestazione
        newItemPC.TempAria = 0
        newItemPC.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
        newItem.TempAcqua = 0
        newItem.Ph = 0
        newItem.CopGue = 0
        newItem.Prh = 0
        newItem.Paux = 0
        newItemPC.ValoriAcqua.Add(newItem)
        listPrestazioni.Add(newItemPC)
        popolaGrigliaCOPRisc()
        grdCOPRiscaldamento.ItemsSource = listPrestazioni
        ' This runs after popolaGrigliaCOPRisc, whose impostaColonneCOPRisc call made the border
        ' visible. The seeded blank table therefore stays hidden until a preset table is built or
        ' a row is added.
        brdCOPRisc.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Each combo is cleared before it is filled, so a repeated Loaded event does not duplicate
    ''' entries. cboUtilizzo takes only entries 0 to 2 of gArrayUtilizzoGeneratore, the three
    ''' indexes its SelectionChanged handler distinguishes. The other fixed combos take every
    ''' element up to UBound.
    ''' </summary>
    Private Sub popolaCombo()
        Dim i As Integer

        cboUtilizzo.Items.Clear()
        For i = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(i))
        Next
        cboSorgenteFredda.Items.Clear()
        For i = 0 To UBound(gArraySorgenteFredda)
            cboSorgenteFredda.Items.Add(gArraySorgenteFredda(i))
        Next
        cboComportamentoBivalente.Items.Clear()
        For i = 0 To UBound(gArrayComportamentoBivalentePdC)
            cboComportamentoBivalente.Items.Add(gArrayComportamentoBivalentePdC(i))
        Next
        cboPozzoCaldoRiscaldamento.Items.Clear()
        For i = 0 To UBound(gArrayPozzoCaldo)
            cboPozzoCaldoRiscaldamento.Items.Add(gArrayPozzoCaldo(i))
        Next
        cboTipoCircuito.Items.Clear()
        For i = 0 To UBound(gArrayTipoCircuitoPdC)
            cboTipoCircuito.Items.Add(gArrayTipoCircuitoPdC(i))
        Next
        cboModalitaFunzionamento.Items.Clear()
        For i = 0 To UBound(gArrayModalitaFunzionamentoPompeCalore)
            cboModalitaFunzionamento.Items.Add(gArrayModalitaFunzionamentoPompeCalore(i))
        Next
        ' Storage entries come from xmlRiscAcs_Accumulo through CaricaComboAccumulo. The circuit
        ' and energy-carrier lists are filled by helpers that take the combo as their argument.
        CaricaComboAccumulo()
        RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        popolaComboVettore(cboVettoreEnergetico)
    End Sub

    ''' <summary>
    ''' Returns every field to its default. Setting SelectedIndex or IsChecked raises the matching
    ''' handlers, so this routine also drives the layout: index 1 on the hot-sink combo selects
    ''' water and writes the 0,9000 factor, and index 0 on cboTipoCircuito shows the closed-circuit
    ''' box. Where a value may already equal its default and raise no event, the handler logic is
    ''' called directly.
    ''' </summary>
    Private Sub resettaDati()
        ' A fresh collection is assigned. The grid keeps showing the old one until something sets
        ' ItemsSource again.
        listPrestazioni = New ObservableCollection(Of PrestazionePienoCar)
        idxColCOPRiscSel = -1
        idxRowCOPRiscSel = -1
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1

        cboSorgenteFredda.SelectedIndex = -1
        cboPozzoCaldoRiscaldamento.SelectedIndex = 1
        ' The storage list is rebuilt before index 0 is selected, so the '(assente)' entry exists
        ' even when xmlRiscAcs_Accumulo is Nothing.
        CaricaComboAccumulo()
        cboAccumuloRiscaldamento.SelectedIndex = 0 ' senza accumulo
        txtPotenzaRiscaldamento.Text = ""
        ' Defaults are typed with a decimal comma. -99,00 and 99,00 sit just inside the open range
        ' from -100 to 100 that ValidateForm accepts.
        txtTempMinima.Text = "-99,00"
        txtTemperaturaBivalente.Text = "-99,00"
        cboComportamentoBivalente.SelectedIndex = 0
        txtTempMassima.Text = "99,00"
        txtTemperaturaDisattivazioneRiscaldamento.Text = "20,00"
        txtTemperaturaDisattivazioneACS.Text = "55,00"
        cboTipoCircuito.SelectedIndex = 0
        txtTemperaturaGeneratore.Text = ""
        ' Called directly because selecting -1 on a combo that is already at -1 raises no event.
        ' With no cold source the preset table is not rebuilt, and the monthly group is collapsed.
        cboSorgenteFredda_Cambio()

        ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
        chkDatiDichiarati14825.IsChecked = False
        chkDisponibileFcop.IsChecked = False

        cboModalitaFunzionamento.SelectedIndex = 0
        ' 0,9000 matches the water default that the hot-sink handler writes, since the hot sink
        ' was set to index 1 above.
        txtFattoreCorrezioneDichiarato.Text = "0,9000"
        txtValoreMinimoModulazione.Text = "0,50"

        txtPotDCA.Text = ""
        txtPotDCB.Text = ""
        txtPotDCC.Text = ""
        txtPotDCD.Text = ""
        txtCOPPienoB.Text = ""
        txtCOPPienoC.Text = ""
        txtCOPPienoD.Text = ""
        txtCOPParzialeB.Text = ""
        txtCOPParzialeC.Text = ""
        txtCOPParzialeD.Text = ""
        txtCRB.Text = ""
        txtCRC.Text = ""
        txtCRD.Text = ""
        txtCorrB.Text = ""
        txtCorrC.Text = ""
        txtCorrD.Text = ""

        ' Applies the layout for the unchecked FCOP state explicitly, because setting IsChecked to
        ' False raises no event when the box is already unchecked.
        impostaGrdDatiEN14825()
        txtTemperaturaCostanteTuttiMesi.Text = ""
        txtTMGen.Text = ""
        txtTMFeb.Text = ""
        txtTMMar.Text = ""
        txtTMApr.Text = ""
        txtTMMag.Text = ""
        txtTMGiu.Text = ""
        txtTMLug.Text = ""
        txtTMAgo.Text = ""
        txtTMSet.Text = ""
        txtTMOtt.Text = ""
        txtTMNov.Text = ""
        txtTMDic.Text = ""

        txtGUE90.Text = ""
        txtGUE80.Text = ""
        txtGUE70.Text = ""
        txtGUE60.Text = ""
        txtGUE50.Text = ""
        txtGUE40.Text = ""
        txtGUE30.Text = ""
        txtGUE20.Text = ""
        txtGUE10.Text = ""
        txtGUE0.Text = ""
        txtRT90.Text = ""
        txtRT80.Text = ""
        txtRT70.Text = ""
        txtRT60.Text = ""
        txtRT50.Text = ""
        txtRT40.Text = ""
        txtRT30.Text = ""
        txtRT20.Text = ""
        txtRT10.Text = ""
        txtRT0.Text = ""

        txtTempAriaRiscaldamento.Text = "20,00"

        RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        cboCircuitoGenerazione.SelectedIndex = 0

        ' Styles the embedded water-temperature control and resets it with both flags False before
        ' Inizializza. This is the configuration the service handler uses for index 1.
        ucTempPozzoCaldoRiscaldamento.gboxTempAcqua.Margin = New Thickness(3)
        ucTempPozzoCaldoRiscaldamento.gboxTempAcqua.Background = New System.Windows.Media.BrushConverter().ConvertFrom("#FFF6F6F6")
        ucTempPozzoCaldoRiscaldamento.gboxTempAcqua.Header = "Temperature dell'acqua"
        ucTempPozzoCaldoRiscaldamento.bManuale = False
        ucTempPozzoCaldoRiscaldamento.bControlliACS = False
        ucTempPozzoCaldoRiscaldamento.Inizializza()


        ' The heating group stays collapsed until a service is chosen; cboUtilizzo's handler makes
        ' it visible for indexes 0 to 2.
        gboxRiscaldamento.Visibility = Visibility.Collapsed

    End Sub
    ''' <summary>
    ''' Rebuilds listPrestazioni from a node that holds Sorgente_Fredda children, each with a
    ''' Temperatura followed by a run of Pozzo_Caldo children. FindChild returns the first matching
    ''' child and NextSibling then walks every later sibling. The loop therefore relies on the
    ''' layout that SalvaXMLPDC and TrasformoXMLPPC write: Temperatura comes before the Pozzo_Caldo
    ''' nodes, and no other tags follow them.
    ''' </summary>
    Public Sub CaricaDatiTabellaCOP(ByVal xNodeRadice As Xml)
        Dim xnSCorrente As Xml
        Dim xnPCCorrente As Xml
        listPrestazioni = New ObservableCollection(Of PrestazionePienoCar)
        xnSCorrente = xNodeRadice.FindChild("Sorgente_Fredda")
        Do While xnSCorrente IsNot Nothing
            Dim newItemPC As New PrestazionePienoCar
            newItemPC.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
            ' Temperatures go through CInt, so fractional values in the file are rounded to whole
            ' degrees; 7.6 becomes 8.
            newItemPC.TempAria = CInt(LoadNum(XMLValueFromPath(xnSCorrente, "Temperatura")))
            xnPCCorrente = xnSCorrente.FindChild("Pozzo_Caldo")
            Do While xnPCCorrente IsNot Nothing
                Dim newItem As New ValorePrestazione
                newItem.TempAcqua = CInt(LoadNum(XMLValueFromPath(xnPCCorrente, "Temperatura")))
                ' A '-' marks a value that was not supplied and loads as 0. TrasformoXMLPPC writes
                ' it for Prh and Paux.
                If XMLValueFromPath(xnPCCorrente, "PH") = "-" Then
                    newItem.Ph = 0
                Else
                    newItem.Ph = LoadNum(XMLValueFromPath(xnPCCorrente, "PH"))
                End If
                If XMLValueFromPath(xnPCCorrente, "Cop") = "-" Then
                    newItem.CopGue = 0
                Else
                    newItem.CopGue = LoadNum(XMLValueFromPath(xnPCCorrente, "Cop"))
                End If
                If XMLValueFromPath(xnPCCorrente, "Prh") = "-" Then
                    newItem.Prh = 0
                Else
                    newItem.Prh = LoadNum(XMLValueFromPath(xnPCCorrente, "Prh"))
                End If
                If XMLValueFromPath(xnPCCorrente, "Paux") = "-" Then
                    newItem.Paux = 0
                Else
                    newItem.Paux = LoadNum(XMLValueFromPath(xnPCCorrente, "Paux"))
                End If
                newItemPC.ValoriAcqua.Add(newItem)

                xnPCCorrente = xnPCCorrente.NextSibling
            Loop
            listPrestazioni.Add(newItemPC)
            xnSCorrente = xnSCorrente.NextSibling
        Loop
        xnPCCorrente = Nothing
        xnSCorrente = Nothing
        ' The grid is rebuilt only when at least one row was read, because popolaGrigliaCOPRisc
        ' takes its group count from row 0. An empty node leaves the previous columns and
        ' ItemsSource in place, although listPrestazioni is now a new empty collection.
        If listPrestazioni.Count > 0 Then
            popolaGrigliaCOPRisc()
            grdCOPRiscaldamento.ItemsSource = listPrestazioni
            brdCOPRisc.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Fills the EN 14825 text boxes from a grid serialised as XML in which '(' and ')' stand for
    ''' angle brackets. Every parenthesis in the string becomes a bracket, and the declared encoding
    ''' is rewritten to utf-8 before LoadXml. Rows of the Dati node are read from child 3 onward.
    ''' Within a row, child 1 to child 4 correspond to reference points A to D.
    ''' </summary>
    Private Sub CaricoGrigliaCR14825(ByVal sXml As String, ByVal tp As Integer)
        Dim xnTmp As Xml, xnTmp2 As Xml
        Dim xnNew As New Xml
        Dim i As Integer

        sXml = Replace(sXml, "(", "<")
        sXml = Replace(sXml, ")", ">")
        sXml = Replace(sXml, "utf-16", "utf-8")
        xnNew.LoadXml(sXml)
        xnTmp = XMLPointerToPath(xnNew, "Dati")

        If xnTmp IsNot Nothing Then


            ' tp 1 loads the declared capacities and COP values. Child 3 gives the DC powers A to
            ' D, child 4 fills the txtCOPPieno boxes and child 5 the txtCOPParziale boxes, B to D.
            ' Later children are visited but ignored.
            If tp = 1 Then
                i = 3
                Do While i <= xnTmp.NumChildren - 1
                    xnTmp2 = xnTmp.GetChild(i)

                    Select Case i
                        Case 3
                            ' Commas become points before LoadNum. The F3/F4 and N03/N04 output then
                            ' follows the current culture.
                            txtPotDCA.Text = LoadNum(Replace(xnTmp2.GetChild(1).Content, ",", ".")).ToString("F3")
                            txtPotDCB.Text = LoadNum(Replace(xnTmp2.GetChild(2).Content, ",", ".")).ToString("F4")
                            txtPotDCC.Text = LoadNum(Replace(xnTmp2.GetChild(3).Content, ",", ".")).ToString("F4")
                            txtPotDCD.Text = LoadNum(Replace(xnTmp2.GetChild(4).Content, ",", ".")).ToString("F3")
                        Case 4
                            txtCOPPienoB.Text = LoadNum(Replace(xnTmp2.GetChild(2).Content, ",", ".")).ToString("N04")
                            txtCOPPienoC.Text = LoadNum(Replace(xnTmp2.GetChild(3).Content, ",", ".")).ToString("N04")
                            txtCOPPienoD.Text = LoadNum(Replace(xnTmp2.GetChild(4).Content, ",", ".")).ToString("N03")
                        Case 5
                            txtCOPParzialeB.Text = LoadNum(Replace(xnTmp2.GetChild(2).Content, ",", ".")).ToString("N04")
                            txtCOPParzialeC.Text = LoadNum(Replace(xnTmp2.GetChild(3).Content, ",", ".")).ToString("N04")
                            txtCOPParzialeD.Text = LoadNum(Replace(xnTmp2.GetChild(4).Content, ",", ".")).ToString("N03")
                    End Select
                    i += 1
                Loop
            End If


            ' tp 2 is the FCOP case: child 3 fills the CR boxes and child 4 the correction boxes,
            ' B to D. importa chooses tp 2 exactly when it has just checked chkDisponibileFcop,
            ' whose handler enables these boxes and hides the DC and COP rows.
            If tp = 2 Then
                i = 3
                Do While i <= xnTmp.NumChildren - 1
                    xnTmp2 = xnTmp.GetChild(i)

                    Select Case i
                        Case 3
                            txtCRB.Text = LoadNum(Replace(xnTmp2.GetChild(2).Content, ",", ".")).ToString("N04")
                            txtCRC.Text = LoadNum(Replace(xnTmp2.GetChild(3).Content, ",", ".")).ToString("N04")
                            txtCRD.Text = LoadNum(Replace(xnTmp2.GetChild(4).Content, ",", ".")).ToString("N03")
                        Case 4
                            txtCorrB.Text = LoadNum(Replace(xnTmp2.GetChild(2).Content, ",", ".")).ToString("N04")
                            txtCorrC.Text = LoadNum(Replace(xnTmp2.GetChild(3).Content, ",", ".")).ToString("N04")
                            txtCorrD.Text = LoadNum(Replace(xnTmp2.GetChild(4).Content, ",", ".")).ToString("N03")
                    End Select
                    i += 1
                Loop
            End If

        End If

    End Sub

    ''' <summary>
    ''' Replaces listPrestazioni with a preset table for the selected cold source and hot sink.
    ''' Cold-source indexes 0 to 2 get rows at -7, 2, 7 and 12, indexes 3 and 4 rows at -5, 0, 5 and
    ''' 10, and indexes 5 to 7 rows at 5, 10 and 15. Every row receives the same water temperatures:
    ''' 20 for hot-sink index 0, otherwise 35, 45 and 55, and only 45 and 55 when the service index
    ''' is 0.
    ''' </summary>
    Private Sub Definisci_SorgenteFredda_PozzoCaldo()
        Dim sfTemp As PrestazionePienoCar
        Dim listPozzoCaldo As List(Of Integer)
        Dim i As Integer, j As Integer, idx As Integer
        Dim nVal As ValorePrestazione

        ' With no cold source selected nothing is rebuilt and the current list is kept, which is
        ' what happens during resettaDati.
        If cboSorgenteFredda.SelectedIndex <> -1 Then

            sfTemp = New PrestazionePienoCar
            listPozzoCaldo = New List(Of Integer)

            listPrestazioni = New ObservableCollection(Of PrestazionePienoCar)

            idx = cboSorgenteFredda.SelectedIndex
            Select Case idx
                Case 0, 1, 2
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = -7
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 2
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 7
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 12
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                Case 3, 4
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = -5
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 0
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 5
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 10
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                Case 5, 6, 7
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 5
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 10
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
                    sfTemp = New PrestazionePienoCar
                    sfTemp.TempAria = 15
                    sfTemp.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
                    listPrestazioni.Add(sfTemp)
            End Select


            ' With no hot sink selected, listPozzoCaldo stays empty. Unless the service index is
            ' 0, the rows then get no value groups and the grid shows only the TempAria column.
            If cboPozzoCaldoRiscaldamento.SelectedIndex <> -1 Then
                If cboPozzoCaldoRiscaldamento.SelectedIndex = 0 Then
                    listPozzoCaldo.Add(20)
                Else
                    listPozzoCaldo.Add(35)
                    listPozzoCaldo.Add(45)
                    listPozzoCaldo.Add(55)
                End If
            End If

            ' The service check comes after the hot-sink choice and replaces its list, so for
            ' service index 0 the groups are 45 and 55 whatever the hot sink.
            If cboUtilizzo.SelectedIndex = 0 Then 'acs
                listPozzoCaldo = New List(Of Integer)
                listPozzoCaldo.Add(45)
                listPozzoCaldo.Add(55)
            End If

            ' Each row gets its own new ValorePrestazione per temperature. Example: cold source 0,
            ' hot sink 1 and service 2 give 4 rows with 3 groups each, which popolaGrigliaCOPRisc
            ' turns into 1 + 3 × 4 = 13 columns.
            For i = 0 To listPrestazioni.Count - 1
                For j = 0 To listPozzoCaldo.Count - 1
                    nVal = New ValorePrestazione
                    nVal.TempAcqua = listPozzoCaldo(j)
                    listPrestazioni(i).ValoriAcqua.Add(nVal)
                Next
            Next
            If listPrestazioni.Count > 0 Then
                popolaGrigliaCOPRisc()
                grdCOPRiscaldamento.ItemsSource = listPrestazioni
                brdCOPRisc.Visibility = Visibility.Visible
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reloads the storage entries while keeping the selected position. Entry 0 is '(assente)',
    ''' followed by the Descrizione of each child of xmlRiscAcs_Accumulo in document order. The
    ''' earlier index is reapplied only when that XML exists, and it is restored by position, not by
    ''' description. SalvaXMLPDC saves the combo text, and caricaDati selects it again by value.
    ''' </summary>
    Private Sub CaricaComboAccumulo()
        Dim idxCorr As Integer
        Dim i As Integer
        Dim xnTmp As Xml
        idxCorr = cboAccumuloRiscaldamento.SelectedIndex
        cboAccumuloRiscaldamento.Items.Clear()
        cboAccumuloRiscaldamento.Items.Add("(assente)")
        If xmlRiscAcs_Accumulo IsNot Nothing Then
            For i = 0 To xmlRiscAcs_Accumulo.NumChildren - 1
                xnTmp = xmlRiscAcs_Accumulo.GetChild(i)
                cboAccumuloRiscaldamento.Items.Add(xnTmp.FindChild("Descrizione").Content)
            Next
            cboAccumuloRiscaldamento.SelectedIndex = idxCorr
        End If
        xnTmp = Nothing

    End Sub

    ''' <summary>
    ''' Sets the row layout of the partial-load grid for the declared-data checkbox. Checked hides
    ''' rows 1 to 3 and shows rows 4 and 5. Unchecked shows rows 1 and 2, shows row 3 only for mode
    ''' index 1 (variable) and hides rows 4 and 5. An indeterminate state (Nothing) takes the
    ''' unchecked branch, because VB treats a Nothing condition as False.
    ''' </summary>
    Private Sub chkDatiDichiarati14825_Cambio()
        If chkDatiDichiarati14825.IsChecked Then
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(1).Height = New GridLength(0)
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(2).Height = New GridLength(0)
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(3).Height = New GridLength(0)
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(4).Height = GridLength.Auto
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(5).Height = GridLength.Auto
        Else
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(1).Height = GridLength.Auto
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(2).Height = GridLength.Auto
            If cboModalitaFunzionamento.SelectedIndex = 1 Then ' variabile
                grdPrestazioniCaricoRidotto.RowDefinitions.Item(3).Height = GridLength.Auto
            Else
                grdPrestazioniCaricoRidotto.RowDefinitions.Item(3).Height = New GridLength(0)
            End If
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(4).Height = New GridLength(0)
            grdPrestazioniCaricoRidotto.RowDefinitions.Item(5).Height = New GridLength(0)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the preset table first, then shows the monthly mean-temperature box for cold-source
    ''' indexes above 1. The same threshold decides in ValidateForm, SalvaXMLPDC and caricaDati
    ''' whether monthly temperatures are checked, written and read.
    ''' </summary>
    Private Sub cboSorgenteFredda_Cambio()
        Definisci_SorgenteFredda_PozzoCaldo()
        If cboSorgenteFredda.SelectedIndex > 1 Then
            gboxTemperatureMedia.Visibility = Visibility.Visible
        Else
            gboxTemperatureMedia.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' A group is added only when at least one row exists, since aggiungiColonnaCOPRisc reads the
    ''' new group's index from row 0. The new group's water temperature keeps the ValorePrestazione
    ''' default and is set by editing its header box.
    ''' </summary>
    Private Sub btnAddColCOPRisc_Click(sender As Object, e As RoutedEventArgs) Handles btnAddColCOPRisc.Click
        If listPrestazioni.Count > 0 Then
            Dim newItem As New ValorePrestazione
            newItem.Ph = 0
            newItem.CopGue = 0
            aggiungiColonnaCOPRisc(newItem)
        End If
    End Sub

    ''' <summary>
    ''' The new row starts with an empty value list, which aggiungiRigaCOPRisc fills to match the
    ''' existing groups.
    ''' </summary>
    Private Sub btnAddRowCOPRisc_Click(sender As Object, e As RoutedEventArgs) Handles btnAddRowCOPRisc.Click
        Dim newItem As New PrestazionePienoCar
        newItem.ValoriAcqua = New ObservableCollection(Of ValorePrestazione)
        aggiungiRigaCOPRisc(newItem)
    End Sub


    ''' <summary>
    ''' Deletes the selected value group from the grid, from every row and from the header panel.
    ''' Group g's four columns sit at 4g+1 to 4g+4 and are removed from the highest index down, so
    ''' the positions still to be removed do not shift. For g = 1 the columns go in the order 8, 7,
    ''' 6, 5.
    ''' </summary>
    Private Sub btnDelColCOPRisc_Click(sender As Object, e As RoutedEventArgs) Handles btnDelColCOPRisc.Click
        Dim i As Integer
        Dim ddPH As DataGridTextColumn


        If idxColCOPRiscSel <> -1 Then
            grdCOPRiscaldamento.Columns.RemoveAt(idxColCOPRiscSel * 4 + 4)
            grdCOPRiscaldamento.Columns.RemoveAt(idxColCOPRiscSel * 4 + 3)
            grdCOPRiscaldamento.Columns.RemoveAt(idxColCOPRiscSel * 4 + 2)
            grdCOPRiscaldamento.Columns.RemoveAt(idxColCOPRiscSel * 4 + 1)
            For i = 0 To listPrestazioni.Count - 1
                listPrestazioni(i).ValoriAcqua.RemoveAt(idxColCOPRiscSel)
            Next
            ' Group g's header box is child g of panTempAcqua, matching the one-box-per-group
            ' order in which the boxes were added.
            panTempAcqua.Children.RemoveAt(idxColCOPRiscSel)

            ' riprendo le colonne di testata, aggiornando gli indici dei binding
            For i = 0 To listPrestazioni(0).ValoriAcqua.Count - 1
                Dim bnPH As New Binding("ValoriAcqua[" & i & "].Ph")
                bnPH.StringFormat = "N03"
                ' The it-IT culture makes the comma the decimal separator when cell values are
                ' shown and parsed, matching the comma-formatted defaults used elsewhere in the
                ' form.
                bnPH.ConverterCulture = New CultureInfo("it-IT")
                bnPH.Mode = BindingMode.TwoWay
                bnPH.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

                Dim bnCOPGUE As New Binding("ValoriAcqua[" & i & "].CopGue")
                bnCOPGUE.StringFormat = "N04"
                bnCOPGUE.ConverterCulture = New CultureInfo("it-IT")
                bnCOPGUE.Mode = BindingMode.TwoWay
                bnCOPGUE.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

                Dim bnPRH As New Binding("ValoriAcqua[" & i & "].Prh")
                bnPRH.StringFormat = "N03"
                bnPRH.ConverterCulture = New CultureInfo("it-IT")
                bnPRH.Mode = BindingMode.TwoWay
                bnPRH.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                Dim bnPAU As New Binding("ValoriAcqua[" & i & "].Paux")
                bnPAU.StringFormat = "N03"
                bnPAU.ConverterCulture = New CultureInfo("it-IT")
                bnPAU.Mode = BindingMode.TwoWay
                bnPAU.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                ddPH = DirectCast(grdCOPRiscaldamento.Columns.Item(i * 4 + 1), DataGridTextColumn)
                Dim ddCOP As DataGridTextColumn = DirectCast(grdCOPRiscaldamento.Columns.Item(i * 4 + 2), DataGridTextColumn)
                Dim ddPRH As DataGridTextColumn = DirectCast(grdCOPRiscaldamento.Columns.Item(i * 4 + 3), DataGridTextColumn)
                Dim ddPAUX As DataGridTextColumn = DirectCast(grdCOPRiscaldamento.Columns.Item(i * 4 + 4), DataGridTextColumn)
                ddPH.Binding = bnPH
                ddCOP.Binding = bnCOPGUE
                ddPRH.Binding = bnPRH
                ddPAUX.Binding = bnPAU
                grdCOPRiscaldamento.Columns.Item(i * 4 + 1) = ddPH
                grdCOPRiscaldamento.Columns.Item(i * 4 + 2) = ddCOP
                grdCOPRiscaldamento.Columns.Item(i * 4 + 3) = ddPRH
                grdCOPRiscaldamento.Columns.Item(i * 4 + 4) = ddPAUX

            Next

            If grdCOPRiscaldamento.Columns.Count = 0 Then
                brdCOPRisc.Visibility = Visibility.Hidden
            Else
                brdCOPRisc.Visibility = Visibility.Visible
            End If
            ' Clearing the selection stops a second click from deleting the group that has moved
            ' into the same position.
            idxColCOPRiscSel = -1
        End If
    End Sub

    ''' <summary>
    ''' Removes the row recorded by cellCOPRiscClick; the columns stay as they are because every row
    ''' keeps the same groups. The index is cleared so a repeated click does not delete the row that
    ''' moved up.
    ''' </summary>
    Private Sub btnDelRowCOPRisc_Click(sender As Object, e As RoutedEventArgs) Handles btnDelRowCOPRisc.Click
        If idxRowCOPRiscSel <> -1 Then
            listPrestazioni.RemoveAt(idxRowCOPRiscSel)
            idxRowCOPRiscSel = -1
            grdCOPRiscaldamento.ItemsSource = listPrestazioni
            If listPrestazioni.Count = 0 Then
                brdCOPRisc.Visibility = Visibility.Hidden
            Else
                brdCOPRisc.Visibility = Visibility.Visible
            End If

        End If
    End Sub

    ''' <summary>
    ''' Starts the table over with a single blank row and group. The list is replaced first because
    ''' inizializzaGrdCOPRisc only appends.
    ''' </summary>
    Private Sub btnAzzeraCOPRisc_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraCOPRisc.Click
        listPrestazioni = New ObservableCollection(Of PrestazionePienoCar)
        idxColCOPRiscSel = -1
        idxRowCOPRiscSel = -1
        inizializzaGrdCOPRisc()
    End Sub

    Private Sub btnImportaCOPRisc_Click(sender As Object, e As RoutedEventArgs) Handles btnImportaCOPRisc.Click
        MsgBox("Da fare")
    End Sub

    ''' <summary>
    ''' Appends a value group to every row and to the grid. Each row gets its own copy of newItem,
    ''' so an edit in one row does not show up in another. The new group's index is the last
    ''' position in row 0, and its bindings, header box and four columns mirror those built by
    ''' popolaGrigliaCOPRisc.
    ''' </summary>
    Private Sub aggiungiColonnaCOPRisc(ByVal newItem As ValorePrestazione)
        Dim i As Integer
        Dim idxCol As Integer
        Dim tmp As TextBox
        For i = 0 To listPrestazioni.Count - 1
            Dim nVal As New ValorePrestazione
            nVal.TempAcqua = newItem.TempAcqua
            nVal.Ph = newItem.Ph
            nVal.CopGue = newItem.CopGue
            nVal.Prh = newItem.Prh
            nVal.Paux = newItem.Paux
            listPrestazioni(i).ValoriAcqua.Add(nVal)
        Next
        idxCol = listPrestazioni(0).ValoriAcqua.Count - 1
        tmp = New TextBox
        Dim bnPH As New Binding("ValoriAcqua[" & idxCol & "].Ph")
        bnPH.StringFormat = "N03"
        bnPH.ConverterCulture = New CultureInfo("it-IT")
        bnPH.Mode = BindingMode.TwoWay
        bnPH.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

        Dim bnCOPGUE As New Binding("ValoriAcqua[" & idxCol & "].CopGue")
        bnCOPGUE.StringFormat = "N04"
        bnCOPGUE.ConverterCulture = New CultureInfo("it-IT")
        bnCOPGUE.Mode = BindingMode.TwoWay
        bnCOPGUE.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

        Dim bnPRH As New Binding("ValoriAcqua[" & idxCol & "].Prh")
        bnPRH.StringFormat = "N03"
        bnPRH.ConverterCulture = New CultureInfo("it-IT")
        bnPRH.Mode = BindingMode.TwoWay
        bnPRH.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        Dim bnPAU As New Binding("ValoriAcqua[" & idxCol & "].Paux")
        bnPAU.StringFormat = "N03"
        bnPAU.ConverterCulture = New CultureInfo("it-IT")
        bnPAU.Mode = BindingMode.TwoWay
        bnPAU.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

        ' This width is provisional: impostaColonneCOPRisc, called at the end, sets every header
        ' box to 300 or 150 according to the circuit type.
        tmp.Width = 300
        tmp.TextAlignment = TextAlignment.Center
        tmp.VerticalAlignment = Windows.VerticalAlignment.Center
        tmp.Text = listPrestazioni(0).ValoriAcqua(idxCol).TempAcqua.ToString
        tmp.FontWeight = FontWeights.Bold
        tmp.Background = New System.Windows.Media.BrushConverter().ConvertFrom("#F3F4F6")
        ' Handlers are attached in code because these boxes are created at run time.
        ' PreviewTextInput filters keystrokes, and LostFocus copies the temperature to all rows.
        AddHandler tmp.PreviewTextInput, New TextCompositionEventHandler(AddressOf NumericText_Validate)
        AddHandler tmp.LostFocus, New RoutedEventHandler(AddressOf TextBoxCOPRisc_LostFocus)
        panTempAcqua.Children.Add(tmp)

        Dim dd1 As New DataGridTextColumn()
        dd1.Binding = bnPH
        dd1.Header = "Ph [kW]"
        dd1.Width = 70
        grdCOPRiscaldamento.Columns.Add(dd1)
        Dim dd2 As New DataGridTextColumn()
        dd2.Binding = bnCOPGUE
        dd2.Header = "COP/GUE"
        dd2.Width = 80
        grdCOPRiscaldamento.Columns.Add(dd2)
        Dim dd3 As New DataGridTextColumn()
        dd3.Binding = bnPRH
        dd3.Header = "Prh [kW]"
        dd3.Width = 70
        grdCOPRiscaldamento.Columns.Add(dd3)
        Dim dd4 As New DataGridTextColumn()
        dd4.Binding = bnPAU
        dd4.Header = "Paux [%]"
        dd4.Width = 80
        grdCOPRiscaldamento.Columns.Add(dd4)
        impostaColonneCOPRisc()

    End Sub

    ''' <summary>
    ''' Builds the new row with one value per existing group, copying row 0's water temperatures so
    ''' the positional binding of every column finds an item in the new row. On an empty list the
    ''' row gets a single group at temperature 0 instead. The grid is rebound to listPrestazioni in
    ''' both cases.
    ''' </summary>
    Private Sub aggiungiRigaCOPRisc(ByVal newItem As PrestazionePienoCar)
        If listPrestazioni.Count > 0 Then ' se ci sono colonne carico le prestazioni
            For i = 0 To listPrestazioni(0).ValoriAcqua.Count - 1
                Dim nVal As New ValorePrestazione
                nVal.TempAcqua = listPrestazioni(0).ValoriAcqua(i).TempAcqua
                nVal.Ph = 0
                nVal.CopGue = 0
                newItem.ValoriAcqua.Add(nVal)
            Next
        Else
            Dim nVal As New ValorePrestazione
            nVal.TempAcqua = 0
            nVal.Ph = 0
            nVal.CopGue = 0
            newItem.ValoriAcqua.Add(nVal)
        End If
        listPrestazioni.Add(newItem)
        grdCOPRiscaldamento.ItemsSource = listPrestazioni
        If listPrestazioni.Count = 0 Then
            brdCOPRisc.Visibility = Visibility.Hidden
        Else
            brdCOPRisc.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds all table columns and header boxes from listPrestazioni. Column 0 is bound to
    ''' TempAria; group i then takes 4i+1 (Ph), 4i+2 (CopGue), 4i+3 (Prh) and 4i+4 (Paux). Example:
    ''' 3 groups give 13 columns, and group 2 uses columns 9 to 12. The group count comes from row
    ''' 0, so the list must hold at least one row, and other rows are expected to hold as many
    ''' values.
    ''' </summary>
    Private Sub popolaGrigliaCOPRisc()
        Dim addColNum As Integer
        Dim tmp As TextBox
        addColNum = listPrestazioni(0).ValoriAcqua.Count

        panTempAcqua.Children.Clear()
        grdCOPRiscaldamento.Columns.Clear()
        ' The TempAria column has no string format or culture and an empty header. It is the one
        ' column that delete-column never removes.
        grdCOPRiscaldamento.Columns.Add(New DataGridTextColumn() With {.Binding = New Binding("TempAria") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}, .Header = "", .Width = 40})

        For i = 0 To addColNum - 1
            tmp = New TextBox
            ' Ph, Prh and Paux show three decimals and CopGue shows four. TwoWay with
            ' PropertyChanged writes each keystroke straight into the ValorePrestazione.
            Dim bnPH As New Binding("ValoriAcqua[" & i & "].Ph")
            bnPH.StringFormat = "N03"
            bnPH.ConverterCulture = New CultureInfo("it-IT")
            bnPH.Mode = BindingMode.TwoWay
            bnPH.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

            Dim bnCOPGUE As New Binding("ValoriAcqua[" & i & "].CopGue")
            bnCOPGUE.StringFormat = "N04"
            bnCOPGUE.ConverterCulture = New CultureInfo("it-IT")
            bnCOPGUE.Mode = BindingMode.TwoWay
            bnCOPGUE.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

            Dim bnPRH As New Binding("ValoriAcqua[" & i & "].Prh")
            bnPRH.StringFormat = "N03"
            bnPRH.ConverterCulture = New CultureInfo("it-IT")
            bnPRH.Mode = BindingMode.TwoWay
            bnPRH.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            Dim bnPAU As New Binding("ValoriAcqua[" & i & "].Paux")
            bnPAU.StringFormat = "N03"
            bnPAU.ConverterCulture = New CultureInfo("it-IT")
            bnPAU.Mode = BindingMode.TwoWay
            bnPAU.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged

            tmp.Width = 150
            tmp.TextAlignment = TextAlignment.Center
            tmp.VerticalAlignment = Windows.VerticalAlignment.Center
            tmp.Text = listPrestazioni(0).ValoriAcqua(i).TempAcqua.ToString
            tmp.FontWeight = FontWeights.Bold
            tmp.Background = New System.Windows.Media.BrushConverter().ConvertFrom("#F3F4F6")
            AddHandler tmp.PreviewTextInput, New TextCompositionEventHandler(AddressOf NumericText_Validate)
            AddHandler tmp.LostFocus, New RoutedEventHandler(AddressOf TextBoxCOPRisc_LostFocus)
            panTempAcqua.Children.Add(tmp)

            Dim dd1 As New DataGridTextColumn()
            dd1.Binding = bnPH
            dd1.Header = "Ph [kW]"
            dd1.Width = 70
            grdCOPRiscaldamento.Columns.Add(dd1)
            Dim dd2 As New DataGridTextColumn()
            dd2.Binding = bnCOPGUE
            dd2.Header = "COP/GUE"
            dd2.Width = 80
            grdCOPRiscaldamento.Columns.Add(dd2)
            Dim dd3 As New DataGridTextColumn()
            dd3.Binding = bnPRH
            dd3.Header = "Prh [kW]"
            dd3.Width = 70
            grdCOPRiscaldamento.Columns.Add(dd3)
            Dim dd4 As New DataGridTextColumn()
            dd4.Binding = bnPAU
            dd4.Header = "Paux [%]"
            dd4.Width = 80
            grdCOPRiscaldamento.Columns.Add(dd4)
        Next

        impostaColonneCOPRisc()

    End Sub
    ''' <summary>
    ''' Adapts header widths and visible columns to the circuit type. For index 1 all four columns
    ''' show and each header box is 300 wide, which equals 70 + 80 + 70 + 80. Otherwise Prh and Paux
    ''' collapse and the box is 150 wide, Ph (70) plus COP/GUE (80). Either way each header box
    ''' spans exactly its group's visible columns.
    ''' </summary>
    Private Sub impostaColonneCOPRisc()
        Dim newW As Double
        Dim i As Integer, idxCol As Integer
        Dim txtBoxTmp As TextBox
        If cboTipoCircuito.SelectedIndex = 1 Then
            newW = 300
        Else
            newW = 150
        End If

        For i = 0 To panTempAcqua.Children.Count - 1
            If TypeOf panTempAcqua.Children.Item(i) Is TextBox Then
                txtBoxTmp = CType(panTempAcqua.Children.Item(i), TextBox)
                txtBoxTmp.Width = newW
            End If
        Next
        ' Prh and Paux sit at 4i+3 and 4i+4 in the layout from popolaGrigliaCOPRisc. The border is
        ' shown only when the table has rows.
        If listPrestazioni.Count > 0 Then
            For i = 0 To listPrestazioni(0).ValoriAcqua.Count - 1
                idxCol = i * 4
                If cboTipoCircuito.SelectedIndex = 1 Then
                    grdCOPRiscaldamento.Columns.Item(idxCol + 3).Visibility = Visibility.Visible
                    grdCOPRiscaldamento.Columns.Item(idxCol + 4).Visibility = Visibility.Visible
                Else
                    grdCOPRiscaldamento.Columns.Item(idxCol + 3).Visibility = Visibility.Collapsed
                    grdCOPRiscaldamento.Columns.Item(idxCol + 4).Visibility = Visibility.Collapsed
                End If
            Next
            brdCOPRisc.Visibility = Visibility.Visible
        Else
            brdCOPRisc.Visibility = Visibility.Hidden
        End If
    End Sub


    ''' <summary>
    ''' Switches the EN 14825 block between two input sets. When FCOP is available, rows 3 to 5
    ''' holding the DC and COP boxes collapse and those boxes are emptied, while the CR and
    ''' correction boxes become editable. Otherwise the rows return and the CR and correction boxes
    ''' are disabled. Checking the box therefore discards typed DC and COP values.
    ''' </summary>
    Private Sub impostaGrdDatiEN14825()
        If chkDisponibileFcop.IsChecked Then
            grdDatiEN14825.RowDefinitions.Item(3).Height = New GridLength(0)
            grdDatiEN14825.RowDefinitions.Item(4).Height = New GridLength(0)
            grdDatiEN14825.RowDefinitions.Item(5).Height = New GridLength(0)

            txtPotDCA.Text = ""
            txtPotDCB.Text = ""
            txtPotDCC.Text = ""
            txtPotDCD.Text = ""
            txtCOPPienoB.Text = ""
            txtCOPPienoC.Text = ""
            txtCOPPienoD.Text = ""
            txtCOPParzialeB.Text = ""
            txtCOPParzialeC.Text = ""
            txtCOPParzialeD.Text = ""

            txtCRB.IsEnabled = True
            txtCRC.IsEnabled = True
            txtCRD.IsEnabled = True
            txtCorrB.IsEnabled = True
            txtCorrC.IsEnabled = True
            txtCorrD.IsEnabled = True
        Else
            grdDatiEN14825.RowDefinitions.Item(3).Height = GridLength.Auto
            grdDatiEN14825.RowDefinitions.Item(4).Height = GridLength.Auto
            grdDatiEN14825.RowDefinitions.Item(5).Height = GridLength.Auto
            txtCRB.IsEnabled = False
            txtCRC.IsEnabled = False
            txtCRD.IsEnabled = False
            txtCorrB.IsEnabled = False
            txtCorrC.IsEnabled = False
            txtCorrD.IsEnabled = False
        End If
    End Sub


    ''' <summary>
    ''' Copies a saved record from xmlGenera into the controls. Codes are stored 1-based, because
    ''' SalvaXMLPDC writes SelectedIndex + 1, so each combo gets Codice − 1: a stored Codice 3
    ''' selects index 2. Each selection runs its handler, which may rebuild the preset table or
    ''' overwrite defaults. For that reason values are written after the combo they depend on, and
    ''' the saved table is loaded near the end. An xmlGenera without children leaves the reset form
    ''' as it is.
    ''' </summary>
    Private Sub caricaDati()
        Dim xmlDef As Xml, xnTmp As Xml
        Dim sTmp(), sTmp1() As String

        xmlDef = xmlGenera
        If xmlDef.NumChildren <> 0 Then
            oldDesc = XMLValueFromPath(xmlDef, "Descrizione")
            txtDescrizione.Text = oldDesc
            cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xmlDef, "Utilizzo|Codice")) - 1
            xnTmp = xmlDef.FindChild("Vettore_Energetico")
            ' The energy carrier is selected by its saved description text rather than by index.
            cboVettoreEnergetico.SelectedItem = XMLValueFromPath(xnTmp, "Tipo_Combustibile|Descrizione")

            ' Dati generali
            xnTmp = xmlDef.FindChild("Dati_Generali")
            If xnTmp IsNot Nothing Then
                ' xnSorgenteFredda is reused below as a general cursor for several child nodes,
                ' not only the cold source.
                Dim xnSorgenteFredda As Xml = xnTmp.FindChild("Sorgente_Fredda")
                cboSorgenteFredda.SelectedIndex = LoadNum(xnSorgenteFredda.GetChildContent("Codice")) - 1
                txtTempMinima.Text = LoadNum(xnTmp.GetChildContent("Temperatura_Limite_Sorgente_Fredda")).ToString("N02")
                txtTemperaturaBivalente.Text = LoadNum(xnTmp.GetChildContent("Temperatura_Bivalente")).ToString("N02")

                xnSorgenteFredda = xnTmp.FindChild("Funzionamento_Bivalente")
                ' Funzionamento_Bivalente is optional; when it is absent, or its code gives a
                ' negative index, the first entry is selected.
                Dim idxCombo As Integer = 0
                If xnSorgenteFredda IsNot Nothing Then
                    idxCombo = LoadNum(xnSorgenteFredda.GetChildContent("Codice")) - 1
                    If idxCombo < 0 Then
                        idxCombo = 0
                    End If
                End If
                cboComportamentoBivalente.SelectedIndex = idxCombo
                txtTempMassima.Text = LoadNum(xnTmp.GetChildContent("Temperatura_Limite_Pozzo_Caldo")).ToString("N02")

                ' Riscaldamento
                xnTmp = xmlDef.FindChild("Riscaldamento")
                ' From here xnTmp points at the Riscaldamento node, which holds the hot sink,
                ' deactivation temperatures, circuit type and performance table.
                xnSorgenteFredda = xnTmp.FindChild("Pozzo_Caldo")
                cboPozzoCaldoRiscaldamento.SelectedIndex = LoadNum(xnSorgenteFredda.GetChildContent("Codice")) - 1
                txtTemperaturaDisattivazioneRiscaldamento.Text = LoadNum(xnTmp.GetChildContent("Temperatura_Disattivazione_Riscaldamento")).ToString("N02")
                txtTemperaturaDisattivazioneACS.Text = LoadNum(xnTmp.GetChildContent("Temperatura_Disattivazione_ACS")).ToString("N02")

                xnSorgenteFredda = xnTmp.FindChild("Tipo_Circuito")
                cboTipoCircuito.SelectedIndex = LoadNum(xnSorgenteFredda.GetChildContent("Codice")) - 1
                ' The circuit type decides which partial-load data were saved, following the three
                ' cases in SalvaXMLPDC.
                Select Case cboTipoCircuito.SelectedIndex

                    Case 1 ' circuito aperto
                        gboxPrestazioniCaricoRidotto.Visibility = Visibility.Collapsed
                        sTmp = Split(XMLValueFromPath(xnTmp, "Prestazioni_Carico_Ridotto|CR"), ";")
                        sTmp1 = Split(XMLValueFromPath(xnTmp, "Prestazioni_Carico_Ridotto|GUE"), ";")
                        sTmp = Split(XMLValueFromPath(xnTmp, "Prestazioni_Carico_Ridotto|RH"), ";")
                        ' The open-circuit GUE and RH lists are semicolon-separated, one value per
                        ' load step from 90 down to 0 in steps of 10. Each must therefore split
                        ' into exactly ten parts; otherwise the boxes keep their reset values.
                        If sTmp1.Count = 10 And sTmp.Count = 10 Then
                            txtGUE90.Text = LoadNum(sTmp1(0)).ToString("N03")
                            txtGUE80.Text = LoadNum(sTmp1(1)).ToString("N03")
                            txtGUE70.Text = LoadNum(sTmp1(2)).ToString("N03")
                            txtGUE60.Text = LoadNum(sTmp1(3)).ToString("N03")
                            txtGUE50.Text = LoadNum(sTmp1(4)).ToString("N03")
                            txtGUE40.Text = LoadNum(sTmp1(5)).ToString("N03")
                            txtGUE30.Text = LoadNum(sTmp1(6)).ToString("N03")
                            txtGUE20.Text = LoadNum(sTmp1(7)).ToString("N03")
                            txtGUE10.Text = LoadNum(sTmp1(8)).ToString("N03")
                            txtGUE0.Text = LoadNum(sTmp1(9)).ToString("N03")
                            txtRT90.Text = LoadNum(sTmp(0)).ToString("N03")
                            txtRT80.Text = LoadNum(sTmp(1)).ToString("N03")
                            txtRT70.Text = LoadNum(sTmp(2)).ToString("N03")
                            txtRT60.Text = LoadNum(sTmp(3)).ToString("N03")
                            txtRT50.Text = LoadNum(sTmp(4)).ToString("N03")
                            txtRT40.Text = LoadNum(sTmp(5)).ToString("N03")
                            txtRT30.Text = LoadNum(sTmp(6)).ToString("N03")
                            txtRT20.Text = LoadNum(sTmp(7)).ToString("N03")
                            txtRT10.Text = LoadNum(sTmp(8)).ToString("N03")
                            txtRT0.Text = LoadNum(sTmp(9)).ToString("N03")
                        End If
                    ' Steam saves only the generator temperature and the operating mode, so only
                    ' those are read back.
                    Case 2 ' vapore
                        gboxPrestazioniCaricoRidotto.Visibility = Visibility.Visible
                        txtTemperaturaGeneratore.Text = LoadNum(xnTmp.GetChildContent("Temperatura_Generatore")).ToString("N02")
                        Dim xnPrestazioni As Xml = XMLPointerToPath(xnTmp, "Prestazioni_Carico_Ridotto")
                        If xnPrestazioni IsNot Nothing Then
                            xnSorgenteFredda = xnPrestazioni.FindChild("Modalita_Funzionamento")
                            cboModalitaFunzionamento.SelectedIndex = LoadNum(xnSorgenteFredda.GetChildContent("Codice")) - 1
                        End If
                    Case Else ' circuito chiuso e altri
                        gboxPrestazioniCaricoRidotto.Visibility = Visibility.Visible
                        ' Rows 1 to 3 are opened first. The checkbox assignments below then
                        ' reapply the layout through their handlers whenever the state changes.
                        grdPrestazioniCaricoRidotto.RowDefinitions.Item(1).Height = GridLength.Auto
                        grdPrestazioniCaricoRidotto.RowDefinitions.Item(2).Height = GridLength.Auto
                        grdPrestazioniCaricoRidotto.RowDefinitions.Item(3).Height = GridLength.Auto

                        Dim xnPrestazioni As Xml = XMLPointerToPath(xnTmp, "Prestazioni_Carico_Ridotto")
                        If xnPrestazioni IsNot Nothing Then

                            ' Under Option Compare Text this comparison ignores case, so 'true'
                            ' also counts as declared data.
                            If XMLValueFromPath(xnPrestazioni, "Dati_UNIEN14825") <> "True" Then
                                chkDatiDichiarati14825.IsChecked = False
                                xnSorgenteFredda = xnPrestazioni.FindChild("Modalita_Funzionamento")
                                cboModalitaFunzionamento.SelectedIndex = LoadNum(xnSorgenteFredda.GetChildContent("Codice")) - 1
                                txtFattoreCorrezioneDichiarato.Text = LoadNum(xnPrestazioni.GetChildContent("Fattore_Correzione_Dichiarato")).ToString("N04")
                                txtValoreMinimoModulazione.Text = LoadNum(xnPrestazioni.GetChildContent("Valore_Minimo_Modulazione")).ToString("N02")

                            Else
                                chkDatiDichiarati14825.IsChecked = True
                                ' The FCOP state is set before the text boxes are filled. Checking
                                ' it runs impostaGrdDatiEN14825, which empties the DC and COP
                                ' boxes, so filling them afterwards keeps the saved values.
                                chkDisponibileFcop.IsChecked = LoadBool(XMLValueFromPath(xnPrestazioni, "Calcolo_CR_FCOP"))
                                ' Each reference point is an Elemento whose id attribute is A to
                                ' D, searched from the start of xnPrestazioni. Point A is saved
                                ' with fixed CR and FCOP values and empty COP fields, so only its
                                ' DC is read.
                                Dim xnElm As Xml = xnPrestazioni.SearchForAttribute(Nothing, "Elemento", "id", "A")

                                If xnElm IsNot Nothing Then
                                    txtPotDCA.Text = LoadNum(XMLValueFromPath(xnElm, "DC")).ToString("F3")
                                End If

                                xnElm = xnPrestazioni.SearchForAttribute(Nothing, "Elemento", "id", "B")

                                If xnElm IsNot Nothing Then
                                    txtPotDCB.Text = LoadNum(XMLValueFromPath(xnElm, "DC")).ToString("F3")
                                    txtCOPPienoB.Text = LoadNum(XMLValueFromPath(xnElm, "COP_CR")).ToString("N04")
                                    txtCOPParzialeB.Text = LoadNum(XMLValueFromPath(xnElm, "COP_DC")).ToString("N04")
                                    txtCRB.Text = LoadNum(XMLValueFromPath(xnElm, "CR")).ToString("N03")
                                    txtCorrB.Text = LoadNum(XMLValueFromPath(xnElm, "FCOP")).ToString("N03")
                                End If
                                xnElm = xnPrestazioni.SearchForAttribute(Nothing, "Elemento", "id", "C")
                                If xnElm IsNot Nothing Then
                                    txtPotDCC.Text = LoadNum(XMLValueFromPath(xnElm, "DC")).ToString("F3")
                                    txtCOPPienoC.Text = LoadNum(XMLValueFromPath(xnElm, "COP_CR")).ToString("N04")
                                    txtCOPParzialeC.Text = LoadNum(XMLValueFromPath(xnElm, "COP_DC")).ToString("N04")
                                    txtCRC.Text = LoadNum(XMLValueFromPath(xnElm, "CR")).ToString("N03")
                                    txtCorrC.Text = LoadNum(XMLValueFromPath(xnElm, "FCOP")).ToString("N03")
                                End If
                                xnElm = xnPrestazioni.SearchForAttribute(Nothing, "Elemento", "id", "D")
                                If xnElm IsNot Nothing Then
                                    txtPotDCD.Text = LoadNum(XMLValueFromPath(xnElm, "DC")).ToString("F3")
                                    txtCOPPienoD.Text = LoadNum(XMLValueFromPath(xnElm, "COP_CR")).ToString("N04")
                                    txtCOPParzialeD.Text = LoadNum(XMLValueFromPath(xnElm, "COP_DC")).ToString("N04")
                                    txtCRD.Text = LoadNum(XMLValueFromPath(xnElm, "CR")).ToString("N03")
                                    txtCorrD.Text = LoadNum(XMLValueFromPath(xnElm, "FCOP")).ToString("N03")
                                End If
                            End If
                        End If
                End Select
                ' Storage and generation circuit are saved only for a water hot sink (index 1).
                ' They are restored by matching the saved text against the combos' string items.
                If cboPozzoCaldoRiscaldamento.SelectedIndex = 1 Then
                    cboAccumuloRiscaldamento.SelectedValue = XMLValueFromPath(xnTmp, "Accumulatore")
                    cboCircuitoGenerazione.SelectedValue = XMLValueFromPath(xnTmp, "Circuito_Generazione")
                End If

                txtPotenzaRiscaldamento.Text = LoadNum(XMLValueFromPath(xnTmp, "Potenza_Termica_Utile")).ToString("F2")
                ' Monthly temperatures exist only for cold-source indexes above 1, the same
                ' condition under which SalvaXMLPDC writes Temperatura_Media_Mensile.
                If cboSorgenteFredda.SelectedIndex > 1 Then
                    xnSorgenteFredda = xnTmp.FindChild("Temperatura_Media_Mensile")
                    ' Months are attributes keyed by gMonthDesc(0) to gMonthDesc(11), matching
                    ' what SalvaXMLPDC writes.
                    txtTMGen.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(0))).ToString("N02")
                    txtTMFeb.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(1))).ToString("N02")
                    txtTMMar.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(2))).ToString("N02")
                    txtTMApr.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(3))).ToString("N02")
                    txtTMMag.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(4))).ToString("N02")
                    txtTMGiu.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(5))).ToString("N02")
                    txtTMLug.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(6))).ToString("N02")
                    txtTMAgo.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(7))).ToString("N02")
                    txtTMSet.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(8))).ToString("N02")
                    txtTMOtt.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(9))).ToString("N02")
                    txtTMNov.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(10))).ToString("N02")
                    txtTMDic.Text = LoadNum(xnSorgenteFredda.GetAttrValue(gMonthDesc(11))).ToString("N02")
                End If
                ' Loaded after the cold source and hot sink were selected, so this saved table
                ' replaces the preset one their handlers built.
                xnSorgenteFredda = xnTmp.FindChild("Prestazioni")
                CaricaDatiTabellaCOP(xnSorgenteFredda)
                ' An air hot sink (index 0) has a single air temperature. Otherwise the
                ' Temperature_Acqua node, when present, is handed to the embedded control, which
                ' loads it the same way for service indexes 0 to 2.
                If cboPozzoCaldoRiscaldamento.SelectedIndex = 0 Then
                    txtTempAriaRiscaldamento.Text = LoadNum(XMLValueFromPath(xnTmp, "Temperatura_Aria")).ToString("N02")
                Else
                    xnSorgenteFredda = xnTmp.FindChild("Temperature_Acqua")
                    If xnSorgenteFredda IsNot Nothing Then
                        Select Case cboUtilizzo.SelectedIndex
                            Case 0 ' Acqua calda sanitaria
                                ucTempPozzoCaldoRiscaldamento.xmlTempAcqua = xnSorgenteFredda
                                ucTempPozzoCaldoRiscaldamento.CaricaDati()
                            Case 1
                                ucTempPozzoCaldoRiscaldamento.xmlTempAcqua = xnSorgenteFredda
                                ucTempPozzoCaldoRiscaldamento.CaricaDati()
                            Case 2
                                ucTempPozzoCaldoRiscaldamento.xmlTempAcqua = xnSorgenteFredda
                                ucTempPozzoCaldoRiscaldamento.CaricaDati()
                        End Select
                    End If
                End If
            End If

        End If
        xnTmp = Nothing

    End Sub

    ''' <summary>
    ''' Fills the form from a flat imported record in xmlImportato whose tags differ from the saved
    ''' layout. Ids are 1-based and become indexes by subtracting 1. The performance grid arrives as
    ''' an XML string that TrasformoXMLPPC converts into the Sorgente_Fredda and Pozzo_Caldo layout
    ''' before CaricaDatiTabellaCOP loads it.
    ''' </summary>
    Private Sub importa(ByVal daazzera As Boolean)
        Dim xNewInput As New Xml
        Dim xnTmp As Xml
        xnTmp = xmlImportato

        txtDescrizione.Text = XMLValueFromPath(xnTmp, "Descrizione")
        If Not daazzera Then
            cboUtilizzo.SelectedIndex = 2
        End If
        cboSorgenteFredda.SelectedIndex = LoadNum(XMLValueFromPath(xnTmp, "IdSorgenteFredda")) - 1
        cboPozzoCaldoRiscaldamento.SelectedIndex = LoadNum(XMLValueFromPath(xnTmp, "IdPozzoCaldo")) - 1
        ' Commas are turned into points before LoadNum. Assigning the parsed number to Text
        ' converts it back to a string in the current culture.
        txtPotenzaRiscaldamento.Text = LoadNum(Replace(XMLValueFromPath(xnTmp, "Potenza"), ",", "."))
        txtTempMinima.Text = LoadNum(Replace(XMLValueFromPath(xnTmp, "TempLimiteSF"), ",", "."))
        txtTempMassima.Text = LoadNum(Replace(XMLValueFromPath(xnTmp, "TempLimitePC"), ",", "."))
        Dim idTipoCircuito As String = XMLValueFromPath(xnTmp, "IdTipoCircuito")
        ' The circuit id maps as follows: 0 gives no selection, 1 gives index 0 (closed circuit)
        ' and 2 gives index 2 (steam). Any other id leaves the current selection in place.
        If idTipoCircuito = CStr(0) Then
            cboTipoCircuito.SelectedIndex = -1
        ElseIf idTipoCircuito = CStr(1) Then
            cboTipoCircuito.SelectedIndex = 0
        ElseIf idTipoCircuito = CStr(2) Then
            cboTipoCircuito.SelectedIndex = 2
        End If
        TrasformoXMLPPC(XMLValueFromPath(xnTmp, "GrigliaPC_xml"), xNewInput)
        CaricaDatiTabellaCOP(xNewInput)
        ' ODatiCR 1 means undeclared data (mode, correction factor and modulation). Any other
        ' value means declared EN 14825 data, and 3 also marks FCOP as available. Unlike the other
        ' ids, IdModalitaFunzionamento is used as the index without subtracting 1.
        If LoadNum(XMLValueFromPath(xnTmp, "ODatiCR")) = 1 Then
            chkDatiDichiarati14825.IsChecked = False
            chkDisponibileFcop.IsChecked = False
            cboModalitaFunzionamento.SelectedIndex = LoadNum(XMLValueFromPath(xnTmp, "IdModalitaFunzionamento"))
            txtFattoreCorrezioneDichiarato.Text = LoadNum(Replace(XMLValueFromPath(xnTmp, "FattoreCorrezione"), ",", "."))
            txtValoreMinimoModulazione.Text = LoadNum(Replace(XMLValueFromPath(xnTmp, "ValMinimoModulazione"), ",", "."))
        Else
            chkDatiDichiarati14825.IsChecked = True
            chkDisponibileFcop.IsChecked = IIf(LoadNum(XMLValueFromPath(xnTmp, "ODatiCR")) = 3, True, False)
            ' chkDisponibileFcop is set first because its handler empties the DC and COP boxes.
            ' The grid then fills either those boxes (tp 1) or the CR and correction boxes (tp 2).
            If Not chkDisponibileFcop.IsChecked Then
                CaricoGrigliaCR14825(XMLValueFromPath(xnTmp, "Griglia_CR_xml"), 1)
            Else
                CaricoGrigliaCR14825(XMLValueFromPath(xnTmp, "Griglia_CR_xml"), 2)
            End If
        End If
        xnTmp = Nothing

    End Sub
#End Region

    ''' <summary>
    ''' Checks the performance table before saving, posts one message per problem to
    ''' mVariabili.ucMsg and returns True when none was found. Water temperatures are read from row
    ''' 0 only. A group at 0 degrees counts as missing, so a group left at the seeded value 0 is
    ''' rejected.
    ''' </summary>
    Private Function ValidateCOP()
        Dim isOK As Boolean = True
        Dim i As Integer, tmpTemp As Integer
        If listPrestazioni.Count > 0 Then
        For i = 0 To listPrestazioni(0).ValoriAcqua.Count - 1
            tmpTemp = listPrestazioni(0).ValoriAcqua.Item(i).TempAcqua ' il primo elemento è sempre il num massimo di colonne
            If LoadNum(tmpTemp.ToString) = 0 Or tmpTemp.ToString = "" Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Manca il dato di temperatura della colonna " + (i + 1).ToString + "!")
                isOK = False
            End If
        Next
        End If
        ' Each row's cold-source temperature is compared with the row just above it; a table
        ' listing -7 and then -7 again is reported as duplicated.
        If listPrestazioni.Count > 1 Then
            For i = 1 To listPrestazioni.Count - 1
                tmpTemp = LoadNum(listPrestazioni.Item(i).TempAria.ToString)
                If listPrestazioni.Item(i).TempAria = listPrestazioni.Item(i - 1).TempAria Or listPrestazioni.Item(i).TempAria.ToString = "" Then
                    mVariabili.ucMsg.NuovoMessaggio(0, "Valori duplicati per le temperature della sorgente fredda!")
                    isOK = False
                End If
            Next
        End If
        Return isOK
    End Function

    ''' <summary>
    ''' Validates every form field and returns True when at least one check failed, False when all
    ''' passed; Applica inverts this. Each failing field is painted Salmon (text boxes) or given a
    ''' thick Salmon border (combos), and a message is queued. All basic checks run, so the user
    ''' sees every problem at once. The dependent checks at the end run only when everything before
    ''' them passed.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bRet As Boolean = False
        Dim tmp As String
        Dim tmpSng As Single
        mVariabili.ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtTempMinima.Background = Brushes.White
        txtTemperaturaBivalente.Background = Brushes.White
        txtTempMassima.Background = Brushes.White
        txtTemperaturaDisattivazioneRiscaldamento.Background = Brushes.White
        txtTemperaturaDisattivazioneACS.Background = Brushes.White
        txtTemperaturaGeneratore.Background = Brushes.White
        txtFattoreCorrezioneDichiarato.Background = Brushes.White
        txtValoreMinimoModulazione.Background = Brushes.White
        txtTempAriaRiscaldamento.Background = Brushes.White
        txtPotenzaRiscaldamento.Background = Brushes.White
        txtTemperaturaCostanteTuttiMesi.Background = Brushes.White

        ' Grey 172,172,172 restores a normal border, and clearing BorderThickness removes the
        ' thickness 4 set by an earlier failed run.
        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)
        cboSorgenteFredda.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboSorgenteFredda.ClearValue(Control.BorderThicknessProperty)
        cboPozzoCaldoRiscaldamento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPozzoCaldoRiscaldamento.ClearValue(Control.BorderThicknessProperty)
        cboAccumuloRiscaldamento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboAccumuloRiscaldamento.ClearValue(Control.BorderThicknessProperty)
        cboTipoCircuito.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoCircuito.ClearValue(Control.BorderThicknessProperty)
        cboModalitaFunzionamento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboModalitaFunzionamento.ClearValue(Control.BorderThicknessProperty)


        tmp = Trim(txtDescrizione.Text)
        If tmp = "" Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            bRet = True
        End If
        ' Uniqueness is checked only when the text differs from the description loaded for
        ' editing. For a new record oldDesc is empty, so any description is checked. The record's
        ' guid attribute is passed along with the text.
        If oldDesc <> txtDescrizione.Text Then
            If xml_check_descrizioneGenerazione(tmp, xmlGenera.GetAttrValue("guid")) = False Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                bRet = True
            End If
        End If

        If cboUtilizzo.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            bRet = True
        End If

        If cboVettoreEnergetico.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            bRet = True
        End If

        If cboSorgenteFredda.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Sorgente fredda (unità esterna)!")
            cboSorgenteFredda.BorderBrush = Brushes.Salmon
            cboSorgenteFredda.BorderThickness = New Thickness(4)
            bRet = True
        End If

        If cboPozzoCaldoRiscaldamento.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Pozzo caldo (unità interna)!")
            cboPozzoCaldoRiscaldamento.BorderBrush = Brushes.Salmon
            cboPozzoCaldoRiscaldamento.BorderThickness = New Thickness(4)
            bRet = True
        End If

        If cboAccumuloRiscaldamento.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare l'Accumulo!")
            cboAccumuloRiscaldamento.BorderBrush = Brushes.Salmon
            cboAccumuloRiscaldamento.BorderThickness = New Thickness(4)
            bRet = True
        End If

        If cboTipoCircuito.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo di circuito!")
            cboTipoCircuito.BorderBrush = Brushes.Salmon
            cboTipoCircuito.BorderThickness = New Thickness(4)
            bRet = True
        End If

        If cboModalitaFunzionamento.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Modalità di funzionamento!")
            cboModalitaFunzionamento.BorderBrush = Brushes.Salmon
            cboModalitaFunzionamento.BorderThickness = New Thickness(4)
            bRet = True
        End If

        ' Empty limit fields are filled with 0, formatted by the current culture, before parsing.
        ' The minimum must lie strictly between -100 and 100 and must not exceed the maximum. The
        ' bivalent temperature must also lie between the minimum and the maximum. With the
        ' defaults -99,00, -99,00 and 99,00, all three checks pass.
        If txtTempMinima.Text = "" Then txtTempMinima.Text = Format(0, "0.00")
        tmpSng = LoadNum(txtTempMinima.Text)
        If tmpSng <= -100 Or tmpSng >= 100 Or tmpSng > LoadNum(txtTempMassima.Text) Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura limite di funzionamento della sorgente fredda!")
            txtTempMinima.Background = Brushes.Salmon
            bRet = True
        End If

        If txtTemperaturaBivalente.Text = "" Then txtTemperaturaBivalente.Text = Format(0, "0.00")
        tmpSng = LoadNum(txtTemperaturaBivalente.Text)
        If tmpSng <= -100 Or tmpSng >= 100 Or tmpSng > LoadNum(txtTempMassima.Text) Or tmpSng < LoadNum(txtTempMinima.Text) Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura bivalente (intervento di integrazione termica)!")
            txtTemperaturaBivalente.Background = Brushes.Salmon
            bRet = True
        End If

        If txtTempMassima.Text = "" Then txtTempMassima.Text = Format(0, "0.00")
        tmpSng = LoadNum(txtTempMassima.Text)
        If tmpSng <= -100 Or tmpSng >= 100 Or tmpSng < LoadNum(txtTempMinima.Text) Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura limite di funzionamento del pozzo caldo!")
            txtTempMassima.Background = Brushes.Salmon
            bRet = True
        End If

        ' The deactivation temperatures default to 20 and 55 when left empty, and each must lie
        ' from 0 up to, but not including, 100.
        If txtTemperaturaDisattivazioneRiscaldamento.Text = "" Then txtTemperaturaDisattivazioneRiscaldamento.Text = Format(20, "0.00")
        tmpSng = LoadNum(txtTemperaturaDisattivazioneRiscaldamento.Text)
        If tmpSng < 0 Or tmpSng >= 100 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura disattivazione riscaldamento!")
            txtTemperaturaDisattivazioneRiscaldamento.Background = Brushes.Salmon
            bRet = True
        End If

        If txtTemperaturaDisattivazioneACS.Text = "" Then txtTemperaturaDisattivazioneACS.Text = Format(55, "0.00")
        tmpSng = LoadNum(txtTemperaturaDisattivazioneACS.Text)
        If tmpSng < 0 Or tmpSng >= 100 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura disattivazione acqua calda sanitaria!")
            txtTemperaturaDisattivazioneACS.Background = Brushes.Salmon
            bRet = True
        End If

        ' Only steam requires a generator temperature, strictly between 0 and 1000; a valid value
        ' is rewritten with two decimals.
        If cboTipoCircuito.SelectedIndex = 2 Then ' vapore
            tmpSng = LoadNum(txtTemperaturaGeneratore.Text)
            If tmpSng <= 0 Or tmpSng >= 1000 Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura generatore (bruciatore, scambiatore, ...)!")
                txtTemperaturaGeneratore.Background = Brushes.Salmon
                bRet = True
            Else
                txtTemperaturaGeneratore.Text = tmpSng.ToString("N02")
            End If
        End If

        ' The declared correction factor must lie strictly between 0 and 1, so the defaults 0,9000
        ' and 0,2500 pass and 1 is rejected. The minimum modulation follows the same rule but is
        ' checked only in variable mode (index 1).
        tmpSng = LoadNum(txtFattoreCorrezioneDichiarato.Text)
        If tmpSng <= 0 Or tmpSng >= 1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fattore di correzione dichiarato!")
            txtFattoreCorrezioneDichiarato.Background = Brushes.Salmon
            bRet = True
        End If
        If cboModalitaFunzionamento.SelectedIndex = 1 Then ' variabile
            tmpSng = LoadNum(txtValoreMinimoModulazione.Text)
            If tmpSng <= 0 Or tmpSng >= 1 Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Valore minimo di modulazione!")
                txtValoreMinimoModulazione.Background = Brushes.Salmon
                bRet = True
            End If
        End If
        ' The air temperature accepts -100 and 100 themselves, unlike the other temperatures. The
        ' nominal power below must be above 0 and at most 9999.
        If txtTempAriaRiscaldamento.Text = "" Then txtTempAriaRiscaldamento.Text = Format(0, "0.00")
        tmpSng = LoadNum(txtTempAriaRiscaldamento.Text)
        If tmpSng < -100 Or tmpSng > 100 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura dell'aria (al pozzo caldo)!")
            txtTempAriaRiscaldamento.Background = Brushes.Salmon
            bRet = True
        End If

        tmpSng = LoadNum(txtPotenzaRiscaldamento.Text)
        If tmpSng <= 0 Or tmpSng > 9999 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica nominale!")
            txtPotenzaRiscaldamento.Background = Brushes.Salmon
            bRet = True
        End If

        tmpSng = LoadNum(txtTemperaturaCostanteTuttiMesi.Text)
        If tmpSng <= -100 Or tmpSng >= 100 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura costante per tutti i mesi!")
            txtTemperaturaCostanteTuttiMesi.Background = Brushes.Salmon
            bRet = True
        End If

        ' The embedded water-temperature control is consulted only for a water hot sink, and only
        ' when no earlier check failed. Its Applica result is negated into the error flag, so a
        ' False from it fails the form.
        If bRet = False And cboPozzoCaldoRiscaldamento.SelectedIndex = 1 Then
            bRet = Not ucTempPozzoCaldoRiscaldamento.Applica()
        End If
        ' The table is checked only while its group box is visible.
        If bRet = False And gboxCOPRiscaldamento.Visibility = Windows.Visibility.Visible Then
            bRet = Not ValidateCOP()
        End If

        ' For cold-source indexes above 1, at least one monthly temperature is required. Once any
        ' month is filled, the empty months are set to 0 in the current culture's format. Example:
        ' with only January entered, the other eleven months become 0 with two decimals.
        If bRet = False And cboSorgenteFredda.SelectedIndex > 1 Then
            Dim bVal As Boolean = False
            If txtTMGen.Text <> "" Then bVal = True
            If txtTMFeb.Text <> "" Then bVal = True
            If txtTMMar.Text <> "" Then bVal = True
            If txtTMApr.Text <> "" Then bVal = True
            If txtTMMag.Text <> "" Then bVal = True
            If txtTMGiu.Text <> "" Then bVal = True
            If txtTMLug.Text <> "" Then bVal = True
            If txtTMAgo.Text <> "" Then bVal = True
            If txtTMSet.Text <> "" Then bVal = True
            If txtTMOtt.Text <> "" Then bVal = True
            If txtTMNov.Text <> "" Then bVal = True
            If txtTMDic.Text <> "" Then bVal = True

            If bVal Then ' prosegue con la validazione
                If txtTMGen.Text = "" Then txtTMGen.Text = Format(0, "0.00")
                If txtTMFeb.Text = "" Then txtTMFeb.Text = Format(0, "0.00")
                If txtTMMar.Text = "" Then txtTMMar.Text = Format(0, "0.00")
                If txtTMApr.Text = "" Then txtTMApr.Text = Format(0, "0.00")
                If txtTMMag.Text = "" Then txtTMMag.Text = Format(0, "0.00")
                If txtTMGiu.Text = "" Then txtTMGiu.Text = Format(0, "0.00")
                If txtTMLug.Text = "" Then txtTMLug.Text = Format(0, "0.00")
                If txtTMAgo.Text = "" Then txtTMAgo.Text = Format(0, "0.00")
                If txtTMSet.Text = "" Then txtTMSet.Text = Format(0, "0.00")
                If txtTMOtt.Text = "" Then txtTMOtt.Text = Format(0, "0.00")
                If txtTMNov.Text = "" Then txtTMNov.Text = Format(0, "0.00")
                If txtTMDic.Text = "" Then txtTMDic.Text = Format(0, "0.00")
            Else
                bRet = True
                mVariabili.ucMsg.NuovoMessaggio(0, "Indicare i valori nella griglia Temperatura media mensile della sorgente fredda!")
                bRet = True
            End If
        End If

        Return bRet
    End Function

    ''' <summary>
    ''' Converts an imported grid string into the nested layout that CaricaDatiTabellaCOP reads.
    ''' After the parentheses become brackets, child 0 of Dati is the header row, whose children
    ''' from 1 onward hold the water temperatures. Child 1 is skipped, and each child from 2 onward
    ''' is one cold-source row. In a row, child 0 is the cold-source temperature and the pair at
    ''' 2k−1 and 2k holds PH and Cop for water column k. Example: column 3 reads children 5 and 6.
    ''' </summary>
    Private Sub TrasformoXMLPPC(ByVal sXml As String, ByRef xnNew As Xml)
        Dim xnTmp As Xml, xnTmp2 As Xml, xnTmp3 As Xml, xnTmp4 As Xml
        Dim i As Integer, k As Integer
        Dim xnNew1 As New Xml
        sXml = Replace(sXml, "(", "<")
        sXml = Replace(sXml, ")", ">")
        sXml = Replace(sXml, "utf-16", "utf-8")
        xnNew1.LoadXml(sXml)

        clearXML(xnNew, "Prestazioni")

        xnTmp = xnNew1.FindChild("Dati")
        For i = 2 To xnTmp.NumChildren - 1
            xnTmp2 = xnTmp.GetChild(i)
            xnTmp4 = xnNew.NewChild("Sorgente_Fredda", "")
            ' Commas become points in every copied value. Prh and Paux have no source here and are
            ' written as '-', which CaricaDatiTabellaCOP loads as 0.
            xnTmp4.NewChild("Temperatura", Replace(xnTmp2.GetChild(0).Content, ",", "."))
            xnTmp3 = xnTmp.GetChild(0)
            For k = 1 To xnTmp3.NumChildren - 1
                Dim xnTmp5 As Xml = xnTmp4.NewChild("Pozzo_Caldo", "")
                xnTmp5.NewChild("Temperatura", Replace(xnTmp3.GetChild(k).Content, ",", "."))
                xnTmp5.NewChild("PH", Replace(xnTmp2.GetChild(k + k - 1).Content, ",", "."))
                xnTmp5.NewChild("Cop", Replace(xnTmp2.GetChild(k + k).Content, ",", "."))
                xnTmp5.NewChild("Prh", "-")
                xnTmp5.NewChild("Paux", "-")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the whole form under xNodeG in the layout caricaDati reads. Combo indexes are stored
    ''' as Codice = SelectedIndex + 1 together with the visible text, and numeric text passes
    ''' through ReplaceComma. The partial-load block follows the circuit type, and storage and
    ''' circuit appear only for a water hot sink. Monthly temperatures appear only for cold-source
    ''' indexes above 1, and the hot-sink temperatures go either to Temperatura_Aria or to the
    ''' embedded control.
    ''' </summary>
    Private Sub SalvaXMLPDC(ByVal xNodeG As Xml)
        Dim xnTmp As Xml
        Dim xtmp1 As Xml
        Dim xtmp11 As Xml
        Dim i As Integer, k As Integer
        Dim tmpS As String
        ' --------------------------------------------------------------------------------------------------------------------
        xNodeG.NewChild("Descrizione", txtDescrizione.Text)
        xnTmp = xNodeG.NewChild("Utilizzo", Nothing)
        xnTmp.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
        xnTmp.NewChild("Descrizione", cboUtilizzo.Text)

        xnTmp = xNodeG.NewChild("Dati_Generali", Nothing)
        xtmp1 = xnTmp.NewChild("Sorgente_Fredda", "")
        xtmp1.NewChild("Codice", cboSorgenteFredda.SelectedIndex + 1)
        xtmp1.NewChild("Descrizione", cboSorgenteFredda.Text)
        xnTmp.NewChild("Temperatura_Limite_Sorgente_Fredda", ReplaceComma(txtTempMinima.Text))
        xnTmp.NewChild("Temperatura_Bivalente", ReplaceComma(txtTemperaturaBivalente.Text))

        xtmp1 = xnTmp.NewChild("Funzionamento_Bivalente", "")
        xtmp1.NewChild("Codice", cboComportamentoBivalente.SelectedIndex + 1)
        xtmp1.NewChild("Descrizione", cboComportamentoBivalente.Text)

        xnTmp.NewChild("Temperatura_Limite_Pozzo_Caldo", ReplaceComma(txtTempMassima.Text))

        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)

        xnTmp = xNodeG.NewChild("Riscaldamento", Nothing)
        xtmp1 = xnTmp.NewChild("Pozzo_Caldo", "")
        xtmp1.NewChild("Codice", cboPozzoCaldoRiscaldamento.SelectedIndex + 1)
        xtmp1.NewChild("Descrizione", cboPozzoCaldoRiscaldamento.Text)
        xnTmp.NewChild("Temperatura_Disattivazione_Riscaldamento", ReplaceComma(txtTemperaturaDisattivazioneRiscaldamento.Text))
        xnTmp.NewChild("Temperatura_Disattivazione_ACS", ReplaceComma(txtTemperaturaDisattivazioneACS.Text))

        xtmp1 = xnTmp.NewChild("Tipo_Circuito", "")
        xtmp1.NewChild("Codice", cboTipoCircuito.SelectedIndex + 1)
        xtmp1.NewChild("Descrizione", cboTipoCircuito.Text)
        Select Case cboTipoCircuito.SelectedIndex
            Case 1 ' circuito aperto
                xtmp1 = xnTmp.NewChild("Prestazioni_Carico_Ridotto", "")
                tmpS = ""
                ' Builds the fixed load-step list from 90 down to 0 in steps of 10, with no
                ' trailing separator: '90;80;70;60;50;40;30;20;10;0'. Its ten entries line up with
                ' the ten GUE and ten RH values below.
                For k = 90 To 0 Step -10
                    tmpS += k.ToString
                    If k > 0 Then tmpS += ";"
                Next
                xtmp11 = xtmp1.NewChild("CR", tmpS)
                tmpS = ""
                tmpS += ReplaceComma(txtGUE90.Text) + ";"
                tmpS += ReplaceComma(txtGUE80.Text) + ";"
                tmpS += ReplaceComma(txtGUE70.Text) + ";"
                tmpS += ReplaceComma(txtGUE60.Text) + ";"
                tmpS += ReplaceComma(txtGUE50.Text) + ";"
                tmpS += ReplaceComma(txtGUE40.Text) + ";"
                tmpS += ReplaceComma(txtGUE30.Text) + ";"
                tmpS += ReplaceComma(txtGUE20.Text) + ";"
                tmpS += ReplaceComma(txtGUE10.Text) + ";"
                tmpS += ReplaceComma(txtGUE0.Text)
                xtmp11 = xtmp1.NewChild("GUE", tmpS)

                tmpS = ""
                tmpS += ReplaceComma(txtRT90.Text) + ";"
                tmpS += ReplaceComma(txtRT80.Text) + ";"
                tmpS += ReplaceComma(txtRT70.Text) + ";"
                tmpS += ReplaceComma(txtRT60.Text) + ";"
                tmpS += ReplaceComma(txtRT50.Text) + ";"
                tmpS += ReplaceComma(txtRT40.Text) + ";"
                tmpS += ReplaceComma(txtRT30.Text) + ";"
                tmpS += ReplaceComma(txtRT20.Text) + ";"
                tmpS += ReplaceComma(txtRT10.Text) + ";"
                tmpS += ReplaceComma(txtRT0.Text)
                xtmp11 = xtmp1.NewChild("RH", tmpS)

            Case 2 ' vapore
                xnTmp.NewChild("Temperatura_Generatore", ReplaceComma(txtTemperaturaGeneratore.Text))

                xtmp1 = xnTmp.NewChild("Prestazioni_Carico_Ridotto", Nothing)
                ' Steam always saves Dati_UNIEN14825 as False together with the operating mode
                ' only, which is what caricaDati's steam case reads back.
                xtmp1.NewChild("Dati_UNIEN14825", "False")
                xtmp11 = xtmp1.NewChild("Modalita_Funzionamento", Nothing)
                xtmp11.NewChild("Codice", cboModalitaFunzionamento.SelectedIndex + 1)
                xtmp11.NewChild("Descrizione", cboModalitaFunzionamento.Text)

            Case Else ' circuito chiuso
                xtmp1 = xnTmp.NewChild("Prestazioni_Carico_Ridotto", Nothing)
                ' The closed circuit stores either the undeclared set or the four declared
                ' reference points. The undeclared set is the mode, the correction factor and, for
                ' variable mode only, the minimum modulation.
                xtmp1.NewChild("Dati_UNIEN14825", IIf(chkDatiDichiarati14825.IsChecked, "True", "False"))
                If chkDatiDichiarati14825.IsChecked = False Then
                    xtmp11 = xtmp1.NewChild("Modalita_Funzionamento", Nothing)
                    xtmp11.NewChild("Codice", cboModalitaFunzionamento.SelectedIndex + 1)
                    xtmp11.NewChild("Descrizione", cboModalitaFunzionamento.Text)
                    xtmp1.NewChild("Fattore_Correzione_Dichiarato", ReplaceComma(txtFattoreCorrezioneDichiarato.Text))
                    If cboModalitaFunzionamento.SelectedIndex = 1 Then
                        xtmp1.NewChild("Valore_Minimo_Modulazione", ReplaceComma(txtValoreMinimoModulazione.Text))
                    End If
                Else
                    xtmp1.NewChild("Calcolo_CR_FCOP", IIf(chkDisponibileFcop.IsChecked, "True", "False"))

                    ' Points A to D carry fixed Tref/PLR pairs: -7/0.88, 2/0.54, 7/0.35 and
                    ' 12/0.15. Point A has no COP inputs on the form, so its COP fields are empty,
                    ' and its CR and FCOP are the constant 1,000 passed through ReplaceComma.
                    xtmp11 = xtmp1.NewChild("Elemento", Nothing)
                    xtmp11.AddAttribute("id", "A")
                    xtmp11.NewChild("Tref", "-7")
                    xtmp11.NewChild("PLR", "0.88")
                    xtmp11.NewChild("DC", ReplaceComma(txtPotDCA.Text))
                    xtmp11.NewChild("COP_CR", ReplaceComma(""))
                    xtmp11.NewChild("COP_DC", ReplaceComma(""))
                    xtmp11.NewChild("CR", ReplaceComma("1,000"))
                    xtmp11.NewChild("FCOP", ReplaceComma("1,000"))

                    xtmp11 = xtmp1.NewChild("Elemento", Nothing)
                    xtmp11.AddAttribute("id", "B")
                    xtmp11.NewChild("Tref", "2")
                    xtmp11.NewChild("PLR", "0.54")
                    xtmp11.NewChild("DC", ReplaceComma(txtPotDCB.Text))
                    xtmp11.NewChild("COP_CR", ReplaceComma(txtCOPPienoB.Text))
                    xtmp11.NewChild("COP_DC", ReplaceComma(txtCOPParzialeB.Text))
                    xtmp11.NewChild("CR", ReplaceComma(txtCRB.Text))
                    xtmp11.NewChild("FCOP", ReplaceComma(txtCorrB.Text))

                    xtmp11 = xtmp1.NewChild("Elemento", Nothing)
                    xtmp11.AddAttribute("id", "C")
                    xtmp11.NewChild("Tref", "7")
                    xtmp11.NewChild("PLR", "0.35")
                    xtmp11.NewChild("DC", ReplaceComma(txtPotDCC.Text))
                    xtmp11.NewChild("COP_CR", ReplaceComma(txtCOPPienoC.Text))
                    xtmp11.NewChild("COP_DC", ReplaceComma(txtCOPParzialeC.Text))
                    xtmp11.NewChild("CR", ReplaceComma(txtCRC.Text))
                    xtmp11.NewChild("FCOP", ReplaceComma(txtCorrC.Text))

                    xtmp11 = xtmp1.NewChild("Elemento", Nothing)
                    xtmp11.AddAttribute("id", "D")
                    xtmp11.NewChild("Tref", "12")
                    xtmp11.NewChild("PLR", "0.15")
                    xtmp11.NewChild("DC", ReplaceComma(txtPotDCD.Text))
                    xtmp11.NewChild("COP_CR", ReplaceComma(txtCOPPienoD.Text))
                    xtmp11.NewChild("COP_DC", ReplaceComma(txtCOPParzialeD.Text))
                    xtmp11.NewChild("CR", ReplaceComma(txtCRD.Text))
                    xtmp11.NewChild("FCOP", ReplaceComma(txtCorrD.Text))
                End If

        End Select
        ' Stored as text because caricaDati restores both combos by SelectedValue.
        If cboPozzoCaldoRiscaldamento.SelectedIndex = 1 Then ' acqua
            xnTmp.NewChild("Accumulatore", cboAccumuloRiscaldamento.Text)
            xnTmp.NewChild("Circuito_Generazione", cboCircuitoGenerazione.Text)
        End If
        If cboSorgenteFredda.SelectedIndex > 1 Then
            xtmp1 = xnTmp.NewChild("Temperatura_Media_Mensile", Nothing)
            xtmp1.AddAttribute(gMonthDesc(0), ReplaceComma(txtTMGen.Text))
            xtmp1.AddAttribute(gMonthDesc(1), ReplaceComma(txtTMFeb.Text))
            xtmp1.AddAttribute(gMonthDesc(2), ReplaceComma(txtTMMar.Text))
            xtmp1.AddAttribute(gMonthDesc(3), ReplaceComma(txtTMApr.Text))
            xtmp1.AddAttribute(gMonthDesc(4), ReplaceComma(txtTMMag.Text))
            xtmp1.AddAttribute(gMonthDesc(5), ReplaceComma(txtTMGiu.Text))
            xtmp1.AddAttribute(gMonthDesc(6), ReplaceComma(txtTMLug.Text))
            xtmp1.AddAttribute(gMonthDesc(7), ReplaceComma(txtTMAgo.Text))
            xtmp1.AddAttribute(gMonthDesc(8), ReplaceComma(txtTMSet.Text))
            xtmp1.AddAttribute(gMonthDesc(9), ReplaceComma(txtTMOtt.Text))
            xtmp1.AddAttribute(gMonthDesc(10), ReplaceComma(txtTMNov.Text))
            xtmp1.AddAttribute(gMonthDesc(11), ReplaceComma(txtTMDic.Text))
        End If
        xnTmp.NewChild("Potenza_Termica_Utile", ReplaceComma(txtPotenzaRiscaldamento.Text))

        ' Writes one Sorgente_Fredda per table row with its Temperatura first, then one
        ' Pozzo_Caldo per value group. CaricaDatiTabellaCOP relies on this order when it walks
        ' siblings.
        xtmp1 = xnTmp.NewChild("Prestazioni", Nothing)
        For i = 0 To listPrestazioni.Count - 1
            xtmp11 = xtmp1.NewChild("Sorgente_Fredda", Nothing)
            xtmp11.NewChild("Temperatura", ReplaceComma(listPrestazioni(i).TempAria.ToString))
            For k = 0 To listPrestazioni(i).ValoriAcqua.Count - 1
                Dim xtmp2 As Xml = xtmp11.NewChild("Pozzo_Caldo", Nothing)
                xtmp2.NewChild("Temperatura", ReplaceComma(listPrestazioni(i).ValoriAcqua(k).TempAcqua.ToString))
                xtmp2.NewChild("PH", ReplaceComma(listPrestazioni(i).ValoriAcqua(k).Ph.ToString))
                xtmp2.NewChild("Cop", ReplaceComma(listPrestazioni(i).ValoriAcqua(k).CopGue.ToString))
                xtmp2.NewChild("Prh", ReplaceComma(listPrestazioni(i).ValoriAcqua(k).Prh.ToString))
                xtmp2.NewChild("Paux", ReplaceComma(listPrestazioni(i).ValoriAcqua(k).Paux.ToString))
            Next
        Next

        ' An air hot sink (index 0) saves one air temperature. Otherwise the embedded control
        ' writes its water temperatures into a new Temperature_Acqua node, the node caricaDati
        ' later hands back to it.
        If cboPozzoCaldoRiscaldamento.SelectedIndex = 0 Then ' ARIA
            xnTmp.NewChild("Temperatura_Aria", ReplaceComma(txtTempAriaRiscaldamento.Text))
        Else ' NON ARIA
            ucTempPozzoCaldoRiscaldamento.Salva(xnTmp.NewChild("Temperature_Acqua", Nothing))
        End If


        ' --------------------------------------------------------------------------------------------------------------------
        xnTmp = Nothing
        xtmp1 = Nothing
        xtmp11 = Nothing

    End Sub


#End Region

#Region "DICH - Close"
    ''' <summary>
    ''' Public entry point for saving. Nothing is written unless Applica reports a valid form, so a
    ''' failed validation leaves xmlGen unchanged and leaves the messages shown instead.
    ''' </summary>
    Public Sub Salva(ByVal xmlGen As Xml)

        If Applica() Then
            SalvaXMLPDC(xmlGen)
        End If

    End Sub

    ''' <summary>
    ''' Returns True when ValidateForm found no problem. ValidateForm returns True on failure, and
    ''' that result is turned around here. Salva depends on this meaning.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bErr As Boolean = False
        If ValidateForm() = False Then
            bErr = True
        End If
        Applica = bErr
    End Function

    ''' <summary>
    ''' Reset logic: after an import, the imported record is reloaded through importa(True), which
    ''' keeps the current service. Otherwise the form and the embedded temperature control are
    ''' returned to their defaults.
    ''' </summary>
    Public Sub Azzera()
        If bImporta = True Then
            MsgBox("La funzione di Azzera dopo un'importazione ricarica i dati importati.")
            importa(True)
        Else
            resettaDati()
            ucTempPozzoCaldoRiscaldamento.Azzera()
        End If

    End Sub
#End Region

End Class
