' Edits one biomass heat generator record in a WPF user control. On Loaded it fills the combo
' boxes (Inizializza), clears every field (resettaDati) and, when xmlGenera has been set, copies
' that Chilkat XML node into the controls (caricaDati). The index chosen in cboTipoGeneratore
' drives the rest of the form: it rebuilds the power-ratio list, sets the fluid to water or air,
' shows only that type's correction-factor rows, and reapplies the storage and base-value rules.
' Buttons and change handlers fill default values from the nominal power in txtFipn using fixed
' formulas. Salva runs ValidateForm through Applica and appends the form to an XML node only when
' no error was flagged; Azzera clears the form again. Option Compare Text makes every string
' comparison here case-insensitive, including the "Aria" fluid test and the description-change
' test.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' All edit state lives in the XAML controls. The visibility of rows in grdCorrezione and
''' grdAccumulo also serves as state that ValidateForm reads back to decide which fields are
''' required.
''' </summary>
Public Class ucGeneratoreBiomassa
    ''' <summary>
    ''' Source record to edit. caricaDati reads it on Loaded, and ValidateForm reads its "guid"
    ''' attribute for the uniqueness check. It must therefore be set whenever the description can
    ''' differ from oldDesc, otherwise that call dereferences Nothing.
    ''' </summary>
    Public xmlGenera As Chilkat.Xml
    ''' <summary>
    ''' Description as loaded. It lets ValidateForm skip the uniqueness query when the name is
    ''' unchanged. resettaDati sets it to "", so any non-empty name on a new record is checked.
    ''' </summary>
    Dim oldDesc As String

    ''' <summary>
    ''' The order matters. The lists must exist before resettaDati selects item 0 in them, and the
    ''' reset must run before caricaDati so that loaded values overwrite the defaults rather than
    ''' the reverse.
    ''' </summary>
    Private Sub ucGeneratoreBiomassa_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        '#### utilizzati Oggetti tipo:
        'Chilkat.Xml, Chilkat.Xml, Chilkat.Xml, Chilkat.Xml, Chilkat.Xml, Chilkat.Xml, Chilkat.Xml, Chilkat.Xml, 

        Inizializza()

        Call resettaDati()

        ' Without a source node the control stays in its reset state, which is the new-record
        ' case.
        If Not IsNothing(xmlGenera) Then
            Call caricaDati()
        End If

    End Sub


#Region " Eventi "

    Private Sub cboUtilizzo_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged

    End Sub

    Private Sub cboVettoreEnergetico_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged


    End Sub

    Private Sub cboTipoSottosistema_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoSottosistema.SelectionChanged

    End Sub

    ''' <summary>
    ''' Rebuilds every type-dependent part of the form. It runs both on user selection and when
    ''' caricaDati assigns SelectedIndex, so it resets the correction factors each time and
    ''' caricaDati must load those fields after the type.
    ''' </summary>
    Private Sub cboTipoGeneratore_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoGeneratore.SelectionChanged
        gboxCorrezione.Visibility = Visibility.Visible

        ' Starts empty so that with no type selected (index -1) the loop below adds nothing:
        ' UBound of an empty array is -1.
        Dim arrayRapportoCamino() As String = {}

        ' Both lists begin with "1", which is the entry the UNI EN 303-5 plus storage lock selects
        ' as index 0. The middle value "1,50" is stored as display text with a comma.
        Select Case cboTipoGeneratore.SelectedIndex
            Case 0, 1, 4
                arrayRapportoCamino = {"1", "2", "4"}
            Case 2, 3, 5
                arrayRapportoCamino = {"1", "1,50", "2"}
        End Select

        cboRapportoPotenze.Items.Clear()

        For i = 0 To UBound(arrayRapportoCamino)
            cboRapportoPotenze.Items.Add(arrayRapportoCamino(i))
        Next

        txtValoreBaseDato.Text = ""

        ' Items 0-3 in Inizializza are the water generators and 4-5 the air ones. An index of -1
        ' also falls into the water branch. The subsystem group only appears for air, and
        ' ValidateForm checks its efficiencies only when the fluid text is "Aria".
        If cboTipoGeneratore.SelectedIndex < 4 Then
            txtFluidoTermovettore.Text = "Acqua"
            gboxSottosistemi.Visibility = Visibility.Collapsed
        Else
            txtFluidoTermovettore.Text = "Aria"
            gboxSottosistemi.Visibility = Visibility.Visible
        End If

        ' ResetF clears all factor selections and collapses rows 1-7. The lines below then
        ' re-enable the controls that resettaDati left disabled and reopen only this type's rows.
        Call ResetF()

        '### Questi sono stati disabilitati durante il Reset
        cboValoreDiBase.IsEnabled = True
        txtValoreBaseDato.IsEnabled = True
        cboRapportoPotenze.IsEnabled = True

        ' Called after ResetF cleared cboRapportoPotenze, so the lock to "1" is reapplied when
        ' both the standard and storage boxes are ticked.
        Call chkUNIEN303_5_Cambio()

        'Aggiorna le selezioni Fattori di Correzione
        ' e Rapporto Potenze
        Select Case cboTipoGeneratore.SelectedIndex
            ' Row 1 holds the power ratio and opens for every type. Row 7 (return temperature)
            ' opens only for type 3. ValidateForm requires those two fields exactly when their row
            ' height is Auto. The checkboxes saved per type in SalvaXMLBiomassa match the rows
            ' opened here.
            Case 0
                grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(3).Height = GridLength.Auto
            Case 1
                grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(2).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(3).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(4).Height = GridLength.Auto

            Case 2
                grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(2).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(4).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(5).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(6).Height = GridLength.Auto

            Case 3
                grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(2).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(5).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(6).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(7).Height = GridLength.Auto

            Case 4
                grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
                grdCorrezione.RowDefinitions(3).Height = GridLength.Auto
            Case 5
                grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
        End Select

        ' Storage becomes available only once a type exists, because the storage volume formula
        ' depends on the type.
        chkAccumulo.IsEnabled = True

        ' When the storage box is ticked and the standard origin is selected,
        ' cboOrigineDatiAccumulo_Cambio runs twice; each run recomputes the same volume with the
        ' new type's formula.
        If chkAccumulo.IsChecked = True Then
            Call cboOrigineDatiAccumulo_Cambio()
        End If

        If cboOrigineDatiAccumulo.SelectedIndex = 1 Then
            Call cboOrigineDatiAccumulo_Cambio()
        End If

        ' cboValoreDiBase was just set to -1 by ResetF, so no inner case matches here. The label
        ' and value keep their reset state until a source is picked.
        Call cboValoreDiBase_Cambio()
    End Sub

    ''' <summary>
    ''' Checking and unchecking share one routine, so the lock rule lives in a single place.
    ''' </summary>
    Private Sub chkUNIEN303_5_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkUNIEN303_5.Checked
        Call chkUNIEN303_5_Cambio()
    End Sub

    Private Sub chkUNIEN303_5_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkUNIEN303_5.Unchecked
        Call chkUNIEN303_5_Cambio()
    End Sub

    ''' <summary>
    ''' Suggests the intermediate power as a fixed share of the nominal one: 70% for types 0, 1 and
    ''' 4, and 30% for types 2, 3 and 5. For example, a nominal 20 gives 14 or 6. With no type
    ''' selected Fi_pint stays 0.
    ''' </summary>
    Private Sub btnFiPint_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnFiPint.Click
        Dim Fi_pint As Double

        Select Case cboTipoGeneratore.SelectedIndex
            Case 0, 1, 4
                Fi_pint = LoadNum(txtFipn.Text) * 0.7
            Case 2, 3, 5
                Fi_pint = LoadNum(txtFipn.Text) * 0.3
        End Select

        ' Math.Round returns a Double that is converted implicitly to the Text string, using the
        ' current culture's decimal separator.
        txtFiPint.Text = Math.Round(Fi_pint, 2)

    End Sub

    ''' <summary>
    ''' Opens a table-lookup dialog on a fixed HTML page. dimensionaFrm must be called before
    ''' ShowDialog.
    ''' </summary>
    Private Sub btnQuota_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnQuota.Click

        Dim dialog As New frmProspettoNew With {.NomeFile = "11300-4_Prospetti21_22_23.htm"}

        Call dialog.dimensionaFrm()

        ' ShowDialog returns a nullable Boolean; only True reaches the assignment, so a cancelled
        ' or closed dialog leaves txtQuota unchanged.
        If dialog.ShowDialog Then

            ' "N00" formats as a whole number with group separators.
            txtQuota.Text = LoadNum(dialog.ValoreP).ToString("N00")

        End If


    End Sub

    ''' <summary>
    ''' Fills the three auxiliary electrical powers from the nominal power Fi_n. For type 0 with
    ''' Fi_n = 20 this gives 47, 22 and 15. For types 1, 2, 3 and 5 it gives 45·20^0.48 ≈ 189.5,
    ''' 15·20^0.48 ≈ 63.2 and 15. Type 4 gives all zeros.
    ''' </summary>
    Private Sub btnWauxP_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnWauxP.Click

        Dim Wel_n As Double
        Dim Wel_int As Double
        Dim Wel_o As Double
        Dim Fi_n As Double = LoadNum(txtFipn.Text)

        Select Case cboTipoGeneratore.SelectedIndex
            ' The exponents 1 and 0 keep every case in the same a + b·Fi^n form. Since Fi^0 is 1
            ' and its coefficient is 0, Wel_o is a constant 15.
            Case 0
                Wel_n = 40 + 0.35 * Fi_n ^ 1
                Wel_int = 20 + 0.1 * Fi_n ^ 1
                Wel_o = 15 + 0 * Fi_n ^ 0
            Case 1, 2, 3
                Wel_n = 0 + 45 * Fi_n ^ 0.48
                Wel_int = 0 + 15 * Fi_n ^ 0.48
                Wel_o = 15 + 0 * Fi_n ^ 0
            Case 4
                ' This value is overwritten with the rounded Wel_n (also 0) a few lines below.
                txtWauxPn.Text = 0
                Wel_n = 0
                Wel_int = 0
                Wel_o = 0
            Case 5
                Wel_n = 0 + 45 * Fi_n ^ 0.48
                Wel_int = 0 + 15 * Fi_n ^ 0.48
                Wel_o = 15 + 0 * Fi_n ^ 0

        End Select

        ' With no type selected (index -1), no case runs and all three fields become 0.
        txtWauxPn.Text = Math.Round(Wel_n, 2)
        txtWauxPint.Text = Math.Round(Wel_int, 2)
        txtWauxPo.Text = Math.Round(Wel_o, 2)

    End Sub

    ''' <summary>
    ''' Checked and Unchecked both route to chkAccumulo_Cambio, which shows or hides the storage
    ''' group and clears its data.
    ''' </summary>
    Private Sub chkAccumulo_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkAccumulo.Checked
        Call chkAccumulo_Cambio()

    End Sub

    Private Sub chkAccumulo_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkAccumulo.Unchecked
        Call chkAccumulo_Cambio()

    End Sub

    ''' <summary>
    ''' Index 0 is the "(assente)" entry that CaricaComboAccumulo always adds first. Choosing it, or
    ''' having no selection, clears and locks the volume field.
    ''' </summary>
    Private Sub cboAccumulo_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboAccumulo.SelectionChanged
        If cboAccumulo.SelectedIndex <= 0 Then
            txtVacc.Text = ""
        End If

        txtVacc.IsEnabled = cboAccumulo.SelectedIndex > 0

    End Sub

    ''' <summary>
    ''' Rebuilds the storage list from the shared storage XML while trying to keep the current
    ''' selection index.
    ''' </summary>
    Private Sub btnAccumulo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnAccumulo.Click
        Call CaricaComboAccumulo()

    End Sub

    ''' <summary>
    ''' A new origin index recomputes or unlocks the volume at once. The same happens when
    ''' caricaDati or chkAccumulo_Cambio set the index in code.
    ''' </summary>
    Private Sub cboOrigineDatiAccumulo_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineDatiAccumulo.SelectionChanged
        Call cboOrigineDatiAccumulo_Cambio()
    End Sub

    ''' <summary>
    ''' Updates the base-value label and fills or unlocks the value for the current generator type.
    ''' </summary>
    Private Sub cboValoreDiBase_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboValoreDiBase.SelectionChanged
        Call cboValoreDiBase_Cambio()
    End Sub

    Private Sub cboRapportoPotenze_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboRapportoPotenze.SelectionChanged

    End Sub

    Private Sub cboTemperaturaRitorno_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTemperaturaRitorno.SelectionChanged

    End Sub

    Private Sub ckF2_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF2.Checked

    End Sub

    Private Sub ckF2_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF2.Unchecked

    End Sub

    Private Sub ckF3_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF3.Checked

    End Sub

    Private Sub ckF3_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF3.Unchecked

    End Sub

    Private Sub ckF4_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF4.Checked

    End Sub

    Private Sub ckF4_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF4.Unchecked

    End Sub

    Private Sub ckF5_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF5.Checked

    End Sub

    Private Sub ckF5_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF5.Unchecked

    End Sub

    Private Sub ckF6_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF6.Checked

    End Sub

    Private Sub ckF6_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ckF6.Unchecked

    End Sub

    Private Sub cboCircuitoGenerazione_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCircuitoGenerazione.SelectionChanged

    End Sub

    Private Sub btnRefreshCircuitoGenerazione_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRefreshCircuitoGenerazione.Click
        Call RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)

    End Sub

    ''' <summary>
    ''' Digits pass; Char.IsNumber also accepts other Unicode numeric characters. A typed "." or ","
    ''' is entered as separatoreDecimale at the caret. Everything else, including "-", is rejected.
    ''' Pasted text does not raise PreviewTextInput, so ValidateForm still range-checks every value.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        'NumericText_Validate
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            'correzione
            With CType(sender, TextBox)
                ' Replaces any selected text with the configured separator, so both keys give the
                ' same decimal mark.
                .SelectedText = separatoreDecimale
                ' After SelectedText is set, the inserted separator is itself selected. Moving the
                ' caret to start plus length places it just after the separator, so typing
                ' continues normally.
                .CaretIndex = .SelectionStart + .SelectionLength
                ' Marking the event handled stops WPF from also inserting the "." or "," that was
                ' typed.
                e.Handled = True
            End With
        Else
            e.Handled = True
        End If
    End Sub

#End Region

#Region " Metodi e Funzioni "

#Region " Metodi "

    ''' <summary>
    ''' Public so a host can refill the lists. Every list is cleared first, so repeated calls do not
    ''' duplicate items. The item order fixes the 0-based indices that the rest of the file maps to
    ''' saved Codice values with +1.
    ''' </summary>
    Public Sub Inizializza()
        ' Carica le ComboBox e i DataGrid
        cboUtilizzo.Items.Clear()
        For j As Integer = 0 To gArrayUtilizzoGeneratore.Count - 1
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(j))
        Next

        '----- Seleziona Tipo Generatore
        cboTipoGeneratore.Items.Clear()
        ' This order defines generator types 0-5 in every Select Case in the file. Water types
        ' come first (0-3) and air types last (4-5).
        cboTipoGeneratore.Items.Add("Termocamini, termostufe e termocucine a biomassa a caricamento manuale (acqua)")
        cboTipoGeneratore.Items.Add("Generatori di calore a biomassa a caricamento manuale aspirati e con ventilatore (acqua)")
        cboTipoGeneratore.Items.Add("Generatori di calore a biomassa a caricamento automatico con ventilatore (acqua)")
        cboTipoGeneratore.Items.Add("Generatori di calore a biomassa a condensazione a caricamento automatico con ventilatore (acqua)")
        cboTipoGeneratore.Items.Add("Caminetti, inserti a focolare chiuso, stufe e cucine a caricamento manuale (aria)")
        cboTipoGeneratore.Items.Add("Generatori di calore a biomassa a caricamento automatico con ventilatore (aria)")

        '----- Altre COMBO
        cboTemperaturaRitorno.Items.Clear()
        ' Codice 1-4 in the saved XML corresponds to these four entries in this order.
        cboTemperaturaRitorno.Items.Add("40 °C")
        cboTemperaturaRitorno.Items.Add("50 °C")
        cboTemperaturaRitorno.Items.Add("60 °C")
        cboTemperaturaRitorno.Items.Add(">60 °C")

        'Origine Dati Accumulo
        cboOrigineDatiAccumulo.Items.Clear()
        ' Index 0 means the volume is typed by hand. Index 1 means the volume is computed from
        ' txtFides and the row showing that field is opened.
        cboOrigineDatiAccumulo.Items.Add("Inserimento manuale")
        cboOrigineDatiAccumulo.Items.Add("UNI/TS 11300-4:2016 ")

        cboValoreDiBase.Items.Clear()
        ' Index 0 unlocks a typed value that ValidateForm checks for 0-100. Index 1 fills a fixed
        ' or computed value that cannot be edited.
        cboValoreDiBase.Items.Add("Valore dichiarato dal fabbricante")
        cboValoreDiBase.Items.Add("UNI/TS 11300-4:2016 ")

        cboTipoSottosistema.Items.Clear()
        ' Only elements 3 and 4 of the shared array are offered. SalvaXMLBiomassa therefore writes
        ' SelectedIndex + 4 as Codice, so the first item (element 3) is saved as 4.
        For i = 3 To 4
            cboTipoSottosistema.Items.Add(gArraySottosistemaGenerazioneEdificioRiferimento(i))
        Next

        'carica la Combobox con gli accumulatori censiti in 11300-3
        Call CaricaComboAccumulo()

        ' These two fill routines receive the combo box and populate it. caricaDati later selects
        ' from them by SelectedValue, so the loaded text must match an item exactly.
        RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        popolaComboVettore(cboVettoreEnergetico)

    End Sub

    ''' <summary>
    ''' Returns every control to the new-record state. It runs on Loaded before any data is loaded,
    ''' and again through Azzera.
    ''' </summary>
    Private Sub resettaDati()
        '### Svuota/Resetta tutti i controlli
        oldDesc = ""

        ' The correction group stays hidden until a generator type is chosen.
        gboxCorrezione.Visibility = Windows.Visibility.Collapsed
        Call ResetF()

        ' Unchecking raises Unchecked, which clears the power ratio and enables it. The ratio is
        ' disabled again a few lines below.
        chkUNIEN303_5.IsChecked = False
        chkAccumulo.IsEnabled = False
        ' Setting IsChecked to a value it already has raises no event. The explicit
        ' chkAccumulo_Cambio call below therefore guarantees the storage group collapses either
        ' way.
        chkAccumulo.IsChecked = False

        ' The call below runs with the box unchecked and sets this index back to -1, so the origin
        ' ends unselected.
        cboOrigineDatiAccumulo.SelectedIndex = 0
        Call chkAccumulo_Cambio()

        txtFides.Text = ""
        txtVacc.Text = ""

        cboValoreDiBase.IsEnabled = False

        txtValoreBaseDato.IsEnabled = False
        cboTemperaturaRitorno.IsEnabled = False
        cboRapportoPotenze.IsEnabled = False

        ' Subsystem efficiencies default to 100%. Only air generators show and validate them.
        txtEtaD.Text = 100
        txtEtaRg.Text = 100
        txtEtaE.Text = 100

        'carica la Combobox con gli accumulatori censiti in 11300-3
        Call CaricaComboAccumulo()

        ' The refresh above may restore an earlier index, so the field is locked and "(assente)"
        ' is forced explicitly.
        txtVacc.IsEnabled = False
        cboAccumulo.SelectedIndex = 0
        txtValoreBaseDato.IsEnabled = False
        txtValoreBaseDato.Text = ""

        RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        cboCircuitoGenerazione.SelectedIndex = 0

        'nuovi
        cboTipoSottosistema.SelectedIndex = -1
        ' With no fuel selected, ValidateForm later infers the subsystem from the fuel's
        ' aggregation state.
        cboVettoreEnergetico.SelectedIndex = -1

    End Sub


    ''' <summary>
    ''' Clears every correction-factor input and collapses rows 1 to 7 of grdCorrezione, which must
    ''' therefore have at least eight rows. Callers reopen the rows that apply afterwards.
    ''' </summary>
    Private Sub ResetF()

        cboValoreDiBase.SelectedIndex = -1
        txtValoreBaseDato.Text = ""
        cboRapportoPotenze.SelectedIndex = -1

        cboTemperaturaRitorno.SelectedIndex = -1
        ckF2.IsChecked = False
        ckF3.IsChecked = False
        ckF4.IsChecked = False
        ckF5.IsChecked = False
        ckF6.IsChecked = False

        ' A height of zero rather than Collapsed is used because ValidateForm tests these heights
        ' against GridLength.Auto to know which fields are active.
        grdCorrezione.RowDefinitions(1).Height = New GridLength(0)
        grdCorrezione.RowDefinitions(2).Height = New GridLength(0)
        grdCorrezione.RowDefinitions(3).Height = New GridLength(0)
        grdCorrezione.RowDefinitions(4).Height = New GridLength(0)
        grdCorrezione.RowDefinitions(5).Height = New GridLength(0)
        grdCorrezione.RowDefinitions(6).Height = New GridLength(0)
        grdCorrezione.RowDefinitions(7).Height = New GridLength(0)
    End Sub

#End Region

#Region " Funzioni "

    '### Funzione riutilizzata anche per il Generatore
    Private Sub CaricaComboAccumulo()
        ' Rebuilds the storage list as "(assente)" followed by each child's Descrizione from
        ' xmlRiscAcs_Accumulo, so item i + 1 is child i. The previous selection is restored by
        ' position, not by name.
        Dim xChild As Chilkat.Xml
        Dim i As Integer
        Dim oldAccumulo As Integer = cboAccumulo.SelectedIndex

        cboAccumulo.Items.Clear()
        cboAccumulo.Items.Add("(assente)")

        ' When the shared storage XML is Nothing, only "(assente)" remains and the old index is
        ' not restored, so nothing is selected.
        If IsNothing(xmlRiscAcs_Accumulo) = False Then
            For i = 0 To xmlRiscAcs_Accumulo.NumChildren - 1

                xChild = xmlRiscAcs_Accumulo.GetChild(i)

                ' FindChild returns Nothing when a child lacks Descrizione, and reading Content
                ' then fails. Each storage entry is expected to carry that element.
                cboAccumulo.Items.Add(xChild.FindChild("Descrizione").Content)
            Next

            'ripristina la Selezione
            cboAccumulo.SelectedIndex = oldAccumulo
        End If

        xChild = Nothing

    End Sub

    ''' <summary>
    ''' Shows or hides the storage group. When showing it and UNI EN 303-5 is also ticked, the power
    ''' ratio is locked to its first entry. When hiding it, the ratio is freed and the origin,
    ''' demand and volume are cleared so no storage data is saved.
    ''' </summary>
    Private Sub chkAccumulo_Cambio()
        ' Compila sulla base del flag che indica se le caratteristiche
        '   tecniche dichiarate dal fabbricante sono in accordo
        '   con la norma UNI EN 303-5 e dichiarate con potenze 
        '   riferite a PCS
        ' ---------------------------------------------------------------

        If chkAccumulo.IsChecked = True Then
            ' The same two-flag condition appears in chkUNIEN303_5_Cambio, so the lock holds
            ' whichever box is ticked last.
            If chkUNIEN303_5.IsChecked = True Then
                cboRapportoPotenze.SelectedIndex = 0
                cboRapportoPotenze.IsEnabled = False
            End If

            gboxAccumulo.Visibility = Windows.Visibility.Visible
            cboOrigineDatiAccumulo.IsEnabled = True

            ' Recomputes or unlocks the volume for the origin that is already selected.
            Call cboOrigineDatiAccumulo_Cambio()

        Else
            ' Unchecking storage frees the ratio even when UNI EN 303-5 remains ticked.
            cboRapportoPotenze.SelectedIndex = -1
            cboRapportoPotenze.IsEnabled = True

            gboxAccumulo.Visibility = Windows.Visibility.Collapsed
            ' Row 2 holds the design demand txtFides. Collapsing it also stops ValidateForm from
            ' requiring that value.
            grdAccumulo.RowDefinitions(2).Height = New GridLength(0)

            cboOrigineDatiAccumulo.SelectedIndex = -1
            txtFides.Text = ""
            txtVacc.Text = ""

        End If

    End Sub

    ''' <summary>
    ''' Both boxes must be ticked for the ratio to be fixed at "1" and disabled. When either is
    ''' unticked, the ratio is cleared and editable again.
    ''' </summary>
    Private Sub chkUNIEN303_5_Cambio()
        ' Compila sulla base del flag che indica se le caratteristiche
        '   tecniche dichiarate dal fabbricante sono in accordo
        '   con la norma UNI EN 303-5 e dichiarate con potenze 
        '   riferite a PCS
        ' ---------------------------------------------------------------

        If chkUNIEN303_5.IsChecked = True Then
            If chkAccumulo.IsChecked = True Then
                cboRapportoPotenze.SelectedIndex = 0
                cboRapportoPotenze.IsEnabled = False
            End If

        Else
            cboRapportoPotenze.SelectedIndex = -1
            cboRapportoPotenze.IsEnabled = True

        End If

    End Sub

    ''' <summary>
    ''' Sets the volume according to the data origin. Manual entry (0) unlocks the field. Standard
    ''' (1) computes the volume from the current powers, shows the demand row and locks the result.
    ''' Index -1 changes nothing.
    ''' </summary>
    Private Sub cboOrigineDatiAccumulo_Cambio()
        Dim v As Integer = cboOrigineDatiAccumulo.SelectedIndex

        Select Case v
            Case 0
                ' Empties the field so a previously computed value is not kept as a manual entry.
                grdAccumulo.RowDefinitions(2).Height = New GridLength(0)
                txtVacc.Text = ""
                txtVacc.IsEnabled = True

            ' "CALC" stays in the field only when no generator type is selected, because no inner
            ' case then runs.
            Case 1
                'Tabella 13.2
                txtVacc.Text = "CALC"

                Dim Vacc As Single
                Dim Fi_des_a As Single
                Dim Fi_pn As Single
                Dim Fi_pint As Single
                Dim Fi_CORRm As Single

                Select Case cboTipoGeneratore.SelectedIndex
                    Case 0, 1, 4
                        Fi_des_a = LoadNum(txtFides.Text)
                        Fi_pn = LoadNum(txtFipn.Text)
                        Fi_pint = LoadNum(txtFiPint.Text)
                        ' Fi_des_a / Fi_pn * Fi_pn reduces to Fi_des_a, so the volume is
                        ' 15·Fides·(1 − 0.3·Fides/Fipint). With Fides = 10 and Fipint = 14 this
                        ' gives 150·(1 − 0.214) ≈ 117.86. A zero Fipn or Fipint gives NaN or
                        ' Infinity in Single arithmetic rather than an error.
                        Fi_CORRm = 15.0F * (Fi_des_a / Fi_pn) * Fi_pn * (1 - 0.3 * Fi_des_a / Fi_pint)
                        Vacc = Fi_CORRm
                        txtVacc.Text = Math.Round(Vacc, 2)

                    Case 2, 3, 5
                        Fi_des_a = LoadNum(txtFides.Text)
                        ' Automatic-feed types use a straight 25 times the design demand, so Fides
                        ' = 10 gives 250.
                        Fi_CORRm = 25.0F * Fi_des_a
                        Vacc = Fi_CORRm
                        txtVacc.Text = Math.Round(Vacc, 2)
                End Select

                ' Showing row 2 makes ValidateForm require 0 < Fides ≤ Fipn.
                grdAccumulo.RowDefinitions(2).Height = GridLength.Auto

                ' The computed volume is read-only. A new demand value takes effect only after the
                ' origin or the type is chosen again.
                txtVacc.IsEnabled = False

        End Select

    End Sub

    ''' <summary>
    ''' Configures the base-value label and field for each generator type and value source. Source 0
    ''' (declared by the manufacturer) unlocks an empty field and names the reference norms in the
    ''' tooltip. Source 1 (standard) fills a locked value: 50 for types 0 and 4, 75 for types 2, 3
    ''' and 5, and a power-dependent value for type 1.
    ''' </summary>
    Private Sub cboValoreDiBase_Cambio()
        Dim v As Integer = cboTipoGeneratore.SelectedIndex

        Select Case v
            Case 0

                'Tabella 13.4/a
                Select Case cboValoreDiBase.SelectedIndex
                    ' Index 0 leaves the field empty for the user. ValidateForm then requires a
                    ' value in (0, 100].
                    Case 0
                        lblValoreBaseDato.Content = "Valore di base (Norme di riferimento) [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base (Norme di riferimento UNI EN 13229 - UNI EN 13240 - UNI EN 12815)"

                        txtValoreBaseDato.IsEnabled = True
                        txtValoreBaseDato.Text = ""

                    Case 1
                        lblValoreBaseDato.Content = "Valore di base [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base:"
                        txtValoreBaseDato.IsEnabled = False
                        ' The fixed value is written as text, and ValidateForm does not
                        ' range-check it because the source is not 0.
                        txtValoreBaseDato.Text = "50"

                End Select

            Case 1
                'Tabella 13.4/b
                Select Case cboValoreDiBase.SelectedIndex

                    Case 0
                        lblValoreBaseDato.Content = "Valore di base (Norme di riferimento) [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base (Norme di riferimento UNI EN303-5, UNI EN 12809)"
                        txtValoreBaseDato.IsEnabled = True
                        txtValoreBaseDato.Text = ""

                    Case 1
                        lblValoreBaseDato.Content = "Valore di base [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base"
                        txtValoreBaseDato.IsEnabled = False
                        Dim Fi_pn As Single
                        Fi_pn = LoadNum(txtFipn.Text)
                        ' Math.Log is the natural logarithm, and Format with style 0 rounds to a
                        ' whole number. Fipn = 20 gives 47 + 6·2.996 = 64.97, shown as "65". The
                        ' value is computed once, when the source is chosen, and does not follow
                        ' later edits to Fipn.
                        txtValoreBaseDato.Text = Format(47 + 6 * Math.Log(Fi_pn), 0)

                End Select

            Case 2
                'Tabella 13.4/c
                Select Case cboValoreDiBase.SelectedIndex

                    Case 0
                        lblValoreBaseDato.Content = "Valore di base (Norme di riferimento) [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base (Norme di riferimento UNI EN 303-5, UNI EN 12809, UNI EN 14785)"
                        txtValoreBaseDato.IsEnabled = True
                        txtValoreBaseDato.Text = ""

                    Case 1
                        lblValoreBaseDato.Content = "Valore di base [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base"
                        txtValoreBaseDato.IsEnabled = False
                        txtValoreBaseDato.Text = "75"

                End Select

            Case 3
                'Tabella 13.4/d
                Select Case cboValoreDiBase.SelectedIndex

                    Case 0
                        lblValoreBaseDato.Content = "Valore di base (Norme di riferimento) [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base (Norme di riferimento UNI EN 303-5, UNI EN 12809)"
                        txtValoreBaseDato.IsEnabled = True
                        txtValoreBaseDato.Text = ""

                    Case 1
                        lblValoreBaseDato.Content = "Valore di base [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base"
                        txtValoreBaseDato.IsEnabled = False
                        txtValoreBaseDato.Text = "75"

                End Select

            Case 4
                'Tabella 13.4/e
                Select Case cboValoreDiBase.SelectedIndex

                    Case 0
                        lblValoreBaseDato.Content = "Valore di base (Norme di riferimento) [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base (Norme di riferimento UNI EN 13229, UNI EN 13240, UNI EN 12815, UNI EN 15250)"
                        txtValoreBaseDato.IsEnabled = True
                        txtValoreBaseDato.Text = ""

                    Case 1
                        lblValoreBaseDato.Content = "Valore di base [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base"
                        txtValoreBaseDato.IsEnabled = False
                        txtValoreBaseDato.Text = "50"

                End Select
            Case 5
                'Tabella 13.4/f
                Select Case cboValoreDiBase.SelectedIndex

                    Case 0
                        lblValoreBaseDato.Content = "Valore di base (Norme di riferimento) [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base (Norme di riferimento UNI EN 14785)"
                        txtValoreBaseDato.IsEnabled = True
                        txtValoreBaseDato.Text = ""

                    Case 1
                        lblValoreBaseDato.Content = "Valore di base [%]:"
                        lblValoreBaseDato.ToolTip = "Valore di base"
                        txtValoreBaseDato.IsEnabled = False
                        txtValoreBaseDato.Text = 75

                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Copies the xmlGenera node into the controls. The order is fixed by side effects: setting the
    ''' generator type resets all correction factors, ticking storage recomputes the volume, and
    ''' choosing a base-value source rewrites its value. Each dependent field is therefore assigned
    ''' after the selection that would overwrite it.
    ''' </summary>
    Private Sub caricaDati()

        '### Carica i Dati nei Controlli se è in modifica
        Dim xRoot As Chilkat.Xml
        Dim xChildRoot As Chilkat.Xml
        xRoot = xmlGenera

        ' An empty node counts as a new record and leaves the reset defaults in place.
        If xRoot.NumChildren = 0 Then
            Return
        End If

        ' Kept in oldDesc so that saving under an unchanged name skips the uniqueness check.
        oldDesc = XMLValueFromPath(xRoot, "Descrizione")

        txtDescrizione.Text = oldDesc
        ' Saved Codice values are 1-based (SelectedIndex + 1), hence the − 1 when loading.
        cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xRoot, "Utilizzo|Codice")) - 1

        ' Selected by the stored description text, because the list holds plain strings. Text that
        ' matches no item leaves the selection empty.
        cboTipoSottosistema.SelectedValue = XMLValueFromPath(xRoot, "Sottosistema_Generazione_Riferimento|Descrizione")

        xChildRoot = xRoot.FindChild("Vettore_Energetico")

        ' Every field except description, use and subsystem is loaded only when a fuel element
        ' exists.
        If Not IsNothing(xChildRoot) Then
            cboVettoreEnergetico.SelectedValue = XMLValueFromPath(xChildRoot, "Tipo_Combustibile|Descrizione")
            xChildRoot = xRoot.SearchForTag(Nothing, "Dati_Generali")

            ' This assignment raises cboTipoGeneratore_SelectionChanged, which clears and rebuilds
            ' the factor fields loaded further down.
            cboTipoGeneratore.SelectedIndex = LoadNum(XMLValueFromPath(xChildRoot, "Tipo_Generatore|Codice")) - 1
            ' Ticking this may lock the power ratio. The stored ratio assigned later overrides the
            ' selection, though not the lock.
            chkUNIEN303_5.IsChecked = LoadBool(xChildRoot.GetChildContent("Conforme_UNI_EN_303_5"))
            txtFluidoTermovettore.Text = XMLValueFromPath(xChildRoot, "Fluido_Termovettore")

            ' "N02" adds group separators, while the power fields below use "F2", which has none.
            txtRendimento100.Text = LoadNum(XMLValueFromPath(xChildRoot, "Rendimento_Termico_100_Pn")).ToString("N02")
            txtRendimento30.Text = LoadNum(XMLValueFromPath(xChildRoot, "Rendimento_Termico_30_Pn")).ToString("N02")
            txtRendimentoCombustioneGeneratore.Text = LoadNum(XMLValueFromPath(xChildRoot, "Rendimento_Combustione_Generatore")).ToString("N02")

            xChildRoot = xRoot.SearchForTag(Nothing, "Generatore")
            txtFipn.Text = LoadNum(XMLValueFromPath(xChildRoot, "Potenza_Termica_Utile")).ToString("F2")
            txtFiPint.Text = LoadNum(XMLValueFromPath(xChildRoot, "Potenza_utile_Intermedia")).ToString("F2")
            txtQuota.Text = LoadNum(XMLValueFromPath(xChildRoot, "Quota_Energia_Utile")).ToString("N00")

            xChildRoot = xRoot.SearchForTag(Nothing, "Ausiliari")
            txtWauxPn.Text = LoadNum(XMLValueFromPath(xChildRoot, "Potenza_Ausiliari_Potenza_Nominale")).ToString("F2")
            txtWauxPint.Text = LoadNum(XMLValueFromPath(xChildRoot, "Potenza_Ausiliari_Potenza_Intermedia")).ToString("F2")
            txtWauxPo.Text = LoadNum(XMLValueFromPath(xChildRoot, "Potenza_Ausiliari_Carico_Nullo")).ToString("F2")

            xChildRoot = xRoot.FindChild("Sottosistemi")
            txtEtaE.Text = LoadNum(XMLValueFromPath(xChildRoot, "Rendimento_Emissione")).ToString("N00")
            txtEtaRg.Text = LoadNum(XMLValueFromPath(xChildRoot, "Rendimento_Regolazione")).ToString("N00")
            txtEtaD.Text = LoadNum(XMLValueFromPath(xChildRoot, "Rendimento_Distribuzione")).ToString("N00")

            ' Ticking storage raises Checked, which shows the group and runs the origin routine
            ' with whatever origin is current. The stored origin and volume are assigned
            ' afterwards.
            chkAccumulo.IsChecked = LoadBool(xRoot.GetChildContent("Accumulo_SiNo"))

            If chkAccumulo.IsChecked = True Then
                xChildRoot = xRoot.SearchForTag(Nothing, "Accumulo")

                cboAccumulo.Text = XMLValueFromPath(xChildRoot, "Accumulatore")
                ' Setting the origin recomputes or clears txtVacc, so the stored volume must be
                ' assigned after this line.
                cboOrigineDatiAccumulo.SelectedIndex = LoadNum(XMLValueFromPath(xChildRoot, "Origine_Dei_Dati|Codice")) - 1

                If cboOrigineDatiAccumulo.SelectedIndex > 0 Then
                    txtFides.Text = LoadNum(XMLValueFromPath(xChildRoot, "Fabbisogno_Alla_Temperatura_Progetto")).ToString("F2")
                End If

                ' Overwrites any volume just computed, so the saved figure is shown rather than a
                ' recalculation.
                txtVacc.Text = LoadNum(XMLValueFromPath(xChildRoot, "Volume")).ToString("F2")

            End If

            xChildRoot = xRoot.SearchForTag(Nothing, "Fattori_Di_Correzione")
            ' Choosing the source rewrites txtValoreBaseDato, so the stored value is assigned on
            ' the next line.
            cboValoreDiBase.SelectedIndex = LoadNum(XMLValueFromPath(xChildRoot, "Valore_Base_Rendimento|Codice")) - 1
            txtValoreBaseDato.Text = LoadNum(XMLValueFromPath(xChildRoot, "Valore_Base_Rendimento|Valore")).ToString("N00")

            ' Loaded after the type handler repopulated the ratio list, so the index refers to the
            ' current list.
            cboRapportoPotenze.SelectedIndex = LoadNum(XMLValueFromPath(xChildRoot, "Rapporto_Potenze|Codice")) - 1


            ' Reads only the flags that SalvaXMLBiomassa writes for each type. Type 5 has none,
            ' and unread flags keep the False set by ResetF.
            Select Case cboTipoGeneratore.SelectedIndex

                Case 0
                    ckF3.IsChecked = LoadBool(xChildRoot.GetChildContent("Camino_Maggiore_10m"))

                Case 1
                    ckF2.IsChecked = LoadBool(xChildRoot.GetChildContent("Gen_Installato_Esterno"))
                    ckF3.IsChecked = LoadBool(xChildRoot.GetChildContent("Camino_Maggiore_10m"))
                    ckF4.IsChecked = LoadBool(xChildRoot.GetChildContent("Temperatura_Media_caldaia"))

                Case 2
                    ckF2.IsChecked = LoadBool(xChildRoot.GetChildContent("Gen_Installato_Esterno"))
                    ckF4.IsChecked = LoadBool(xChildRoot.GetChildContent("Temperatura_Media_caldaia"))
                    ckF5.IsChecked = LoadBool(xChildRoot.GetChildContent("Generatore_Monostadio"))
                    ckF6.IsChecked = LoadBool(xChildRoot.GetChildContent("Assenza_Chiusura_Aria_Comburente"))

                Case 3
                    ckF2.IsChecked = LoadBool(xChildRoot.GetChildContent("Gen_Installato_Esterno"))
                    ckF5.IsChecked = LoadBool(xChildRoot.GetChildContent("Generatore_Monostadio"))
                    ckF6.IsChecked = LoadBool(xChildRoot.GetChildContent("Assenza_Chiusura_Aria_Comburente"))
                    cboTemperaturaRitorno.SelectedIndex = LoadNum(XMLValueFromPath(xChildRoot, "Temperatura_Ritorno_In_Caldaia|Codice")) - 1

                Case 4

                    ckF3.IsChecked = LoadBool(xChildRoot.GetChildContent("Camino_Maggiore_10m"))

            End Select

            ' Selected by text, so it depends on RefreshComboCircuitoGenerazione having already
            ' listed that circuit.
            cboCircuitoGenerazione.SelectedValue = (XMLValueFromPath(xRoot, "Circuito_Generazione"))

            xChildRoot = Nothing
            xRoot = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Checks the whole form and returns True when any error was found. It first restores every
    ''' highlighted field, then queues one message per problem in ucMsg and marks each offending
    ''' control in salmon. It does not stop at the first error, so all problems are shown together.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim err As Boolean = False
        Dim str As String
        Dim Val As Single
        Dim MaxV As Integer = 99999

        ' Clearing old messages first keeps messages from a previous attempt from accumulating.
        ucMsg.CancellaMessaggi()

        '---- Azzera colore dello sfondo di eventuali TextBox segnalati come incorretti
        txtDescrizione.Background = Brushes.White

        ' Each field that can be flagged below has its white background restored here, so a
        ' corrected field loses its highlight.
        txtRendimento100.Background = Brushes.White
        txtRendimento30.Background = Brushes.White
        txtRendimentoCombustioneGeneratore.Background = Brushes.White

        txtQuota.Background = Brushes.White

        txtFipn.Background = Brushes.White
        txtFiPint.Background = Brushes.White
        txtFides.Background = Brushes.White
        txtVacc.Background = Brushes.White
        txtValoreBaseDato.Background = Brushes.White

        txtWauxPn.Background = Brushes.White
        txtWauxPint.Background = Brushes.White
        txtWauxPo.Background = Brushes.White
        txtEtaE.Background = Brushes.White
        txtEtaD.Background = Brushes.White
        txtEtaRg.Background = Brushes.White


        '---- Azzera colore del bordo delle ComboBox segnalati come incorrette
        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        ' ClearValue removes the local 4-pixel thickness set on error, returning the border to its
        ' style value. The gray brush replaces the salmon one.
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)
        cboTipoSottosistema.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoSottosistema.ClearValue(Control.BorderThicknessProperty)

        cboAccumulo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboAccumulo.ClearValue(Control.BorderThicknessProperty)
        cboOrigineDatiAccumulo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDatiAccumulo.ClearValue(Control.BorderThicknessProperty)

        cboValoreDiBase.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboValoreDiBase.ClearValue(Control.BorderThicknessProperty)
        cboRapportoPotenze.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboRapportoPotenze.ClearValue(Control.BorderThicknessProperty)
        cboTemperaturaRitorno.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTemperaturaRitorno.ClearValue(Control.BorderThicknessProperty)

        cboTipoGeneratore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoGeneratore.ClearValue(Control.BorderThicknessProperty)


        ' Se la descrizione è vuota / corretto il colore dello sfondo
        str = Trim(txtDescrizione.Text)

        If str = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            err = True
        End If

        ' Case-insensitive under Option Compare Text, so renaming "Caldaia" to "CALDAIA" skips the
        ' check. The untrimmed text is compared, while the trimmed text is sent to the check.
        If oldDesc <> txtDescrizione.Text Then
            ' The record's own guid is passed so the check can exclude it. A False return marks
            ' the name as taken.
            If Not xml_check_descrizioneGenerazione(str, xmlGenera.GetAttrValue("guid")) Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                err = True
            End If
        End If

        If cboUtilizzo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            err = True
        End If

        If cboVettoreEnergetico.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            err = True
        ElseIf cboTipoSottosistema.SelectedIndex = -1 Then
            ' Visualizza il Sottosistema di generazione edificio di riferimento
            Dim v As String = getStatoAggregazioneVettoreEnergetico(cboVettoreEnergetico.Text)
            ' This has a side effect: when no subsystem is chosen, it is picked from the fuel's
            ' aggregation state (state 1 gives the first item, state 2 the second) before the
            ' check that follows.
            If v = gArrayStatoAggregazione(1) Then
                cboTipoSottosistema.SelectedIndex = 0
            ElseIf v = gArrayStatoAggregazione(2) Then
                cboTipoSottosistema.SelectedIndex = 1
            End If
        End If
        ' Still empty only when the fuel is missing or its state matches neither value.
        If cboTipoSottosistema.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Sottosistema di generazione edificio di riferimento!")
            cboTipoSottosistema.BorderBrush = Brushes.Salmon
            cboTipoSottosistema.BorderThickness = New Thickness(4)
            err = True
        End If

        ' Storage requires a real accumulator (index 0 is "(assente)"), an origin, and a volume in
        ' (0, 99999].
        If chkAccumulo.IsChecked Then
            If cboAccumulo.SelectedIndex <= 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Accumulo!")
                cboAccumulo.BorderBrush = Brushes.Salmon
                cboAccumulo.BorderThickness = New Thickness(4)
                err = True
            End If
            If cboOrigineDatiAccumulo.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati Accumulo!")
                cboOrigineDatiAccumulo.BorderBrush = Brushes.Salmon
                cboOrigineDatiAccumulo.BorderThickness = New Thickness(4)
                err = True
            End If
            ' LoadNum reads the text, so a computed volume left as "CALC" is validated on the same
            ' terms as any other input.
            Val = LoadNum(txtVacc.Text)
            If Val <= 0 Or Val > MaxV Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Volume di accumulo!")
                txtVacc.Background = Brushes.Salmon
                err = True
            End If
        End If

        If cboValoreDiBase.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati Fattori di correzione!")
            cboValoreDiBase.BorderBrush = Brushes.Salmon
            cboValoreDiBase.BorderThickness = New Thickness(4)
            err = True
        End If
        ' A row height of Auto is the flag that this type uses the field, as set in
        ' cboTipoGeneratore_SelectionChanged. Row 1 is open for every type.
        If grdCorrezione.RowDefinitions(1).Height = GridLength.Auto Then
            If cboRapportoPotenze.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare il Rapporto tra potenza generatore installato e potenza di progetto!")
                cboRapportoPotenze.BorderBrush = Brushes.Salmon
                cboRapportoPotenze.BorderThickness = New Thickness(4)
                err = True
            End If
        End If
        ' Row 7 is open only for generator type 3, the only type whose return temperature is
        ' saved.
        If grdCorrezione.RowDefinitions(7).Height = GridLength.Auto Then
            If cboTemperaturaRitorno.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare la Temperatura di ritorno in caldaia nel mese più freddo!")
                cboTemperaturaRitorno.BorderBrush = Brushes.Salmon
                cboTemperaturaRitorno.BorderThickness = New Thickness(4)
                err = True
            End If
        End If

        If cboTipoGeneratore.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo generatore!")
            cboTipoGeneratore.BorderBrush = Brushes.Salmon
            cboTipoGeneratore.BorderThickness = New Thickness(4)
            err = True
        End If

        ' Only the upper bound is checked for the three efficiencies. Empty input passes as long
        ' as LoadNum does not exceed 100.
        Val = LoadNum(txtRendimento100.Text)
        If Val > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento termico utile al 100% Pn!")
            txtRendimento100.Background = Brushes.Salmon
            err = True
        End If
        Val = LoadNum(txtRendimento30.Text)
        If Val > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento termico utile al 30% Pn!")
            txtRendimento30.Background = Brushes.Salmon
            err = True
        End If
        Val = LoadNum(txtRendimentoCombustioneGeneratore.Text)
        If Val > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di combustione del generatore!")
            txtRendimentoCombustioneGeneratore.Background = Brushes.Salmon
            err = True
        End If

        'txtQuota
        Val = LoadNum(txtQuota.Text)
        ' 0 is allowed and, per the message, means a single-source system.
        If Val < 0 Or Val > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Quota fornita dalla biomassa (0 = sistema monovalente)!")
            txtQuota.Background = Brushes.Salmon
            err = True
        End If

        Val = LoadNum(txtFipn.Text)
        ' Zero is rejected explicitly. This test does not bound values from below.
        If Val = 0 Or Val > MaxV Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica utile nominale!")
            txtFipn.Background = Brushes.Salmon
            err = True
        End If
        Val = LoadNum(txtFiPint.Text)
        If Val = 0 Or Val > MaxV Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica utile intermedia!")
            txtFiPint.Background = Brushes.Salmon
            err = True
        Else
            ' The intermediate power may not exceed the nominal one. The comparison is skipped
            ' when the nominal is not positive, since that case was already flagged above.
            If LoadNum(txtFipn.Text) > 0 Then
                If Val > LoadNum(txtFipn.Text) Then
                    ucMsg.NuovoMessaggio(0, "La potenza termica utile intermedia non può essere maggiore della potenza termica utile nominale!")
                    txtFiPint.Background = Brushes.Salmon
                    err = True
                End If
            End If
        End If

        ' The demand field is active only while its row is open, which happens for the standard
        ' origin. It must be positive and no more than Fipn.
        If grdAccumulo.RowDefinitions(2).Height = GridLength.Auto Then
            Val = LoadNum(txtFides.Text)
            If Val <= 0 Or Val > MaxV Or Val > LoadNum(txtFipn.Text) Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fabbisogno termico alla temperatura di progetto!")
                txtFides.Background = Brushes.Salmon
                err = True
            End If
        End If


        ' Only a manufacturer-declared value is typed by hand and checked. Standard values come
        ' from cboValoreDiBase_Cambio.
        If cboValoreDiBase.SelectedIndex = 0 Then
            Val = LoadNum(txtValoreBaseDato.Text)
            If Val <= 0 Or Val > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Valore di base!")
                txtValoreBaseDato.Background = Brushes.Salmon
                err = True
            End If
        End If


        Val = LoadNum(txtWauxPn.Text)
        If Val < 0 Or Val > MaxV Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica degli ausiliari a pieno carico!")
            txtWauxPn.Background = Brushes.Salmon
            err = True
        End If

        Val = LoadNum(txtWauxPint.Text)
        If Val < 0 Or Val > MaxV Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica degli ausiliari a carico (potenza erogata) intermedio!")
            txtWauxPint.Background = Brushes.Salmon
            err = True
        End If

        Val = LoadNum(txtWauxPo.Text)
        If Val < 0 Or Val > MaxV Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica degli ausiliari a carico (potenza erogata) nullo!")
            txtWauxPo.Background = Brushes.Salmon
            err = True
        End If

        ' Subsystem efficiencies are shown and checked only for air generators (types 4-5). Water
        ' types keep whatever these fields hold without a check.
        If txtFluidoTermovettore.Text = "Aria" Then
            Val = LoadNum(txtEtaE.Text)
            If Val < 0 Or Val > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di emissione!")
                txtEtaE.Background = Brushes.Salmon
                err = True
            End If
            Val = LoadNum(txtEtaD.Text)
            If Val < 0 Or Val > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di distribuzione!")
                txtEtaD.Background = Brushes.Salmon
                err = True
            End If
            Val = LoadNum(txtEtaRg.Text)
            If Val < 0 Or Val > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di regolazione!")
                txtEtaRg.Background = Brushes.Salmon
                err = True
            End If
        End If

        ' True means errors. Applica inverts this into its own result.
        Return err

    End Function

    ''' <summary>
    ''' Writes the form as new child elements of xNodeG using NewChild. It removes nothing, so the
    ''' node passed in should not already hold these elements. The layout mirrors what caricaDati
    ''' reads, including the 1-based Codice values and the per-type correction flags.
    ''' </summary>
    Private Sub SalvaXMLBiomassa(ByVal xNodeG As Chilkat.Xml)
        Dim xRoot As Chilkat.Xml
        Dim xChild As Chilkat.Xml

        ' Text is written as typed, untrimmed, even though validation tested the trimmed value.
        xNodeG.NewChild("Descrizione", txtDescrizione.Text)

        xRoot = xNodeG.NewChild("Utilizzo", Nothing)
        xRoot.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
        xRoot.NewChild("Descrizione", cboUtilizzo.Text)

        xRoot = xNodeG.NewChild("Sottosistema_Generazione_Riferimento", Nothing)
        If cboTipoSottosistema.SelectedIndex > -1 Then
            ' The list holds shared-array elements 3 and 4, so SelectedIndex + 4 recovers each
            ' element's 1-based code (item 0 gives 4).
            xRoot.NewChild("Codice", cboTipoSottosistema.SelectedIndex + 4)
            xRoot.NewChild("Descrizione", cboTipoSottosistema.Text)
        Else
            xRoot.NewChild("Codice", Nothing)
            xRoot.NewChild("Descrizione", Nothing)
        End If

        ' The fuel element is built by a shared routine from the selected text. caricaDati reads
        ' it back from Vettore_Energetico.
        Call xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)

        xRoot = xNodeG.NewChild("Dati_Generali", Nothing)
        xChild = xRoot.NewChild("Tipo_Generatore", Nothing)
        xChild.NewChild("Codice", cboTipoGeneratore.SelectedIndex + 1)
        xChild.NewChild("Descrizione", cboTipoGeneratore.Text)

        ' Booleans are written as the literal strings "True" and "False", which caricaDati reads
        ' back with LoadBool.
        xRoot.NewChild("Conforme_UNI_EN_303_5", IIf(chkUNIEN303_5.IsChecked, "True", "False"))
        xRoot.NewChild("Fluido_Termovettore", txtFluidoTermovettore.Text)

        ' Numeric text passes through ReplaceComma before being stored.
        xRoot.NewChild("Rendimento_Termico_100_Pn", ReplaceComma(txtRendimento100.Text))
        xRoot.NewChild("Rendimento_Termico_30_Pn", ReplaceComma(txtRendimento30.Text))
        xRoot.NewChild("Rendimento_Combustione_Generatore", ReplaceComma(txtRendimentoCombustioneGeneratore.Text))

        xRoot = xNodeG.NewChild("Generatore", Nothing)
        xRoot.NewChild("Potenza_Termica_Utile", ReplaceComma(txtFipn.Text))
        xRoot.NewChild("Potenza_utile_Intermedia", ReplaceComma(txtFiPint.Text))
        xRoot.NewChild("Quota_Energia_Utile", ReplaceComma(txtQuota.Text))

        xRoot = xNodeG.NewChild("Ausiliari", Nothing)
        xRoot.NewChild("Potenza_Ausiliari_Potenza_Nominale", ReplaceComma(txtWauxPn.Text))
        xRoot.NewChild("Potenza_Ausiliari_Potenza_Intermedia", ReplaceComma(txtWauxPint.Text))
        xRoot.NewChild("Potenza_Ausiliari_Carico_Nullo", ReplaceComma(txtWauxPo.Text))

        xRoot = xNodeG.NewChild("Sottosistemi", Nothing)
        xRoot.NewChild("Rendimento_Emissione", ReplaceComma(txtEtaE.Text))
        xRoot.NewChild("Rendimento_Regolazione", ReplaceComma(txtEtaRg.Text))
        xRoot.NewChild("Rendimento_Distribuzione", ReplaceComma(txtEtaD.Text))

        ' Always written, so loading can tell "no storage" from a missing element.
        xNodeG.NewChild("Accumulo_SiNo", IIf(chkAccumulo.IsChecked, "True", "False"))

        If chkAccumulo.IsChecked Then
            xRoot = xNodeG.NewChild("Accumulo", Nothing)
            xRoot.NewChild("Accumulatore", cboAccumulo.Text)
            xChild = xRoot.NewChild("Origine_Dei_Dati", Nothing)
            xChild.NewChild("Codice", cboOrigineDatiAccumulo.SelectedIndex + 1)
            xChild.NewChild("Descrizione", cboOrigineDatiAccumulo.Text)
            ' Matches caricaDati, which reads the demand only for origins above 0. Manual entries
            ' store only the volume.
            If cboOrigineDatiAccumulo.SelectedIndex = 1 Then
                xRoot.NewChild("Fabbisogno_Alla_Temperatura_Progetto", ReplaceComma(txtFides.Text))
            End If
            xRoot.NewChild("Volume", ReplaceComma(txtVacc.Text))
        End If

        xRoot = xNodeG.NewChild("Fattori_Di_Correzione", Nothing)
        xChild = xRoot.NewChild("Valore_Base_Rendimento", Nothing)
        ' With no selection this writes Codice 0, since SelectedIndex + 1 is 0. Loading that back
        ' gives index -1.
        xChild.NewChild("Codice", cboValoreDiBase.SelectedIndex + 1)
        xChild.NewChild("Descrizione", cboValoreDiBase.Text)
        xChild.NewChild("Valore", ReplaceComma(txtValoreBaseDato.Text))

        xChild = xRoot.NewChild("Rapporto_Potenze", Nothing)
        xChild.NewChild("Codice", cboRapportoPotenze.SelectedIndex + 1)
        xChild.NewChild("Descrizione", cboRapportoPotenze.Text)

        ' The flags written for each type are exactly the checkboxes whose grid rows that type
        ' opens. Type 5 opens only the ratio row and so writes no flags.
        Select Case cboTipoGeneratore.SelectedIndex

            Case 0
                xRoot.NewChild("Camino_Maggiore_10m", IIf(ckF3.IsChecked, "True", "False"))

            Case 1
                xRoot.NewChild("Gen_Installato_Esterno", IIf(ckF2.IsChecked, "True", "False"))
                xRoot.NewChild("Camino_Maggiore_10m", IIf(ckF3.IsChecked, "True", "False"))
                xRoot.NewChild("Temperatura_Media_caldaia", IIf(ckF4.IsChecked, "True", "False"))

            Case 2
                xRoot.NewChild("Gen_Installato_Esterno", IIf(ckF2.IsChecked, "True", "False"))
                xRoot.NewChild("Temperatura_Media_caldaia", IIf(ckF4.IsChecked, "True", "False"))
                xRoot.NewChild("Generatore_Monostadio", IIf(ckF5.IsChecked, "True", "False"))
                xRoot.NewChild("Assenza_Chiusura_Aria_Comburente", IIf(ckF6.IsChecked, "True", "False"))

            Case 3
                xRoot.NewChild("Gen_Installato_Esterno", IIf(ckF2.IsChecked, "True", "False"))
                xRoot.NewChild("Generatore_Monostadio", IIf(ckF5.IsChecked, "True", "False"))
                xRoot.NewChild("Assenza_Chiusura_Aria_Comburente", IIf(ckF6.IsChecked, "True", "False"))

                xChild = xRoot.NewChild("Temperatura_Ritorno_In_Caldaia", Nothing)
                xChild.NewChild("Codice", cboTemperaturaRitorno.SelectedIndex + 1)
                xChild.NewChild("Descrizione", cboTemperaturaRitorno.Text)

            Case 4

                xRoot.NewChild("Camino_Maggiore_10m", IIf(ckF3.IsChecked, "True", "False"))

        End Select

        ' Saved as the visible text, which caricaDati uses to reselect the item.
        xNodeG.NewChild("Circuito_Generazione", cboCircuitoGenerazione.Text)
        xRoot = Nothing

    End Sub

    ''' <summary>
    ''' Validation runs every time. The node is written only when Applica reports a valid form;
    ''' otherwise the highlighted errors stay on screen and the node is untouched.
    ''' </summary>
    Public Sub Salva(ByVal xmlGen As Chilkat.Xml)

        ' Applica returns True exactly when ValidateForm found no errors.
        If Applica() Then
            '### RICOSTRUISCE l'XML
            Call SalvaXMLBiomassa(xmlGen)

        End If
    End Sub

    ''' <summary>
    ''' Public so a host can validate without saving. It returns True when the form is valid, the
    ''' inverse of ValidateForm's result.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim err As Boolean = False

        ' ValidateForm returns False when there are no errors, so err becomes True for a valid
        ' form.
        If ValidateForm() = False Then
            err = True
        End If

        Return err

    End Function

    ''' <summary>
    ''' Clears the form without reloading xmlGenera. oldDesc becomes "", so any name entered next is
    ''' checked for uniqueness.
    ''' </summary>
    Public Sub Azzera()
        Call resettaDati()

    End Sub

#End Region

#End Region

End Class
