' A WPF user control that edits one precomputed heat-generator record stored as a Chilkat XML
' node. On Loaded it fills the combo boxes from local arrays and global lists, then clears every
' field. If xmlGenera was set beforehand, it then reads that node into the controls. The chosen
' generator type decides which correction-factor grid rows are visible, the fixed kind, burner and
' fluid labels, and which efficiency fields are editable. ValidateForm and SalvaXMLPrecalcolati
' read that row visibility back to decide what is required and what is written, and Salva writes
' only when Applica finds no error.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Public Class ucGeneratorePrecalcolati
    Inherits UserControl

    ''' <summary>
    ''' The record node that caricaDati reads on Loaded when it is set; its guid attribute is passed
    ''' to the description uniqueness check in ValidateForm.
    ''' </summary>
    Public xmlGenera As Chilkat.Xml

    ''' <summary>
    ''' These labels are shown in read-only text boxes and then compared in btnCalcPotAux_Click to
    ''' pick the auxiliary-power coefficients. Under Option Compare Text those comparisons ignore
    ''' case.
    ''' </summary>
    Const GN_STANDARD As String = "Standard"
    Const GN_CONDENSAZIONE As String = "Condensazione"


    Const BRUCIATORE_ATMOSFERICO As String = "Atmosferico"
    Const BRUCIATORE_ARIA_SOFFIATA As String = "Aria soffiata"
    ''' <summary>
    ''' Holds the description as loaded, or an empty string after a reset. ValidateForm runs the
    ''' uniqueness check only when the description differs from this value.
    ''' </summary>
    Dim oldDesc As String

    ''' <summary>
    ''' The order matters. initStrings fills the arrays that popolaCombo needs, and resettaDati
    ''' clears the form first so that fields missing from the XML stay blank.
    ''' </summary>
    Private Sub ucGeneratorePrecalcolati_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        initStrings()
        popolaCombo()
        resettaDati()
        If xmlGenera IsNot Nothing Then
            caricaDati()
        End If
    End Sub

    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged

    End Sub


    Private Sub cboVettoreEnergetico_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged

    End Sub
    Private Sub cboTipoSottosistema_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSottosistema.SelectionChanged

    End Sub
    ''' <summary>
    ''' Filled by initStrings. The position of an entry in arrayTipoGeneratore is the SelectedIndex
    ''' that the type handler switches on, and it is saved as Codice = index + 1.
    ''' </summary>
    Dim arrayTipoGeneratore() As String
    Dim arrayF1() As String
    Dim arrayDT() As String
    Dim arrayF7() As String
    ''' <summary>
    ''' Runs on every type change, including changes made from code by caricaDati and resettaDati.
    ''' It rebuilds the power-ratio list, the fixed labels, the enabled efficiency fields and the
    ''' visible correction rows, and it clears all correction checkboxes.
    ''' </summary>
    Private Sub cboTipoGeneratore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoGeneratore.SelectionChanged
        ' The item descriptions are long, so the tooltip shows the full text of the selection.
        cboTipoGeneratore.ToolTip = cboTipoGeneratore.SelectedValue
        gboxFattoriCorrezione.Visibility = Windows.Visibility.Visible
        Dim NotaFc69 As String
        '1: Atmosferico tipo B classificati * (1 stella)
        '2: Atmosferico tipo B classificati ** (2 stelle)
        '3: A camera stagna tipo C per impianti autonomi classificati *** (3 stelle)
        '4: A gas o gasolio, bruciatore ad aria soffiata o premiscelati, modulanti, classificati * (1 stella)
        '5: A gas o gasolio, bruciatore ad aria soffiata o premiscelati, modulanti, classificati ** (2 stelle)
        '6: A gas a condensazione, classificati **** (4 stelle)
        '7 ""Aria calda a gas o gasolio con bruciatore ad aria soffiata o premiscelato, funzionamento on-off aria (F1.1); gas"
        '8 ""Aria calda a gas a camera stagna con ventilatore nel circuito di combustione di tipo B o C, funzionamento on-off aria (F1.1); gas"
        '9 "Aria calda a gas o gasolio, bruciatore ad aria soffiata o premiscelato, funzionamento bistadio o modulante, aria (F1,1); gas (F1,25); gasolio (1,5)",
        '10: "Aria calda a camera stagna con ventilatore nel circuito di combustione installato in versione di tipo B o C, bistadio o modulazione aria gas, aria (1,1); gas (1,25)",
        '11: Aria calda a gas a condensazione regolazione modulante aria gas"

        Select Case cboTipoGeneratore.SelectedIndex
            ' Sets the power-ratio choices by type: indices 0–2 get "1","2","4" and 3–5 get
            ' "1","1,25","1,5". The air heaters 6–10, and also -1, fall into the last list,
            ' "1","1,3","1,5".
            Case 0, 1, 2
                arrayF1 = {"1", "2", "4"}
            Case 3, 4, 5
                arrayF1 = {"1", "1,25", "1,5"}
            Case Else
                arrayF1 = {"1", "1,3", "1,5"}
        End Select
        ' Indices 0–5 are water boilers and use the thermal efficiencies at 100% and 30% Pn; 6 and
        ' above use combustion efficiency. A disabled field is emptied, and ValidateForm checks
        ' only enabled fields. Because -1 is less than 6, no selection also takes the water
        ' branch.
        If cboTipoGeneratore.SelectedIndex < 6 Then
            txtFluidoTermovettore.Text = "Acqua"
            txtRendimento100.IsEnabled = True
            txtRendimento30.IsEnabled = True
            txtRendimentoCombustioneGeneratore.IsEnabled = False
            txtRendimentoCombustioneGeneratore.Text = ""
        Else
            txtFluidoTermovettore.Text = "Aria"
            txtRendimento100.IsEnabled = False
            txtRendimento30.IsEnabled = False
            txtRendimento100.Text = ""
            txtRendimento30.Text = ""
            txtRendimentoCombustioneGeneratore.IsEnabled = True
        End If
        ' A row of height 0 is hidden and GridLength.Auto shows it. Rows 0, 1 and 2 carry the
        ' power ratio, the flue/water ΔT and the return temperature. Their visibility decides
        ' whether ValidateForm requires those combos and whether SalvaXMLPrecalcolati saves them.
        Select Case cboTipoGeneratore.SelectedIndex
            Case 0, 1 ' Atmosferici standard
                grdFattoriCorrezione.RowDefinitions(0).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(1).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(2).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(3).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(4).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(5).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(6).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(7).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(8).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(9).Height = New GridLength(0)
                txtTipologiaGeneratore.Text = GN_STANDARD
                txtTipoBruciatore.Text = BRUCIATORE_ATMOSFERICO
            Case 2 ' Camera stagna 3 stelle
                grdFattoriCorrezione.RowDefinitions(0).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(1).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(2).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(3).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(4).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(5).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(6).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(7).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(8).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(9).Height = New GridLength(0)
                txtTipologiaGeneratore.Text = GN_STANDARD
                txtTipoBruciatore.Text = BRUCIATORE_ARIA_SOFFIATA
            Case 3, 4 ' Aria soffiata 1-2 stelle
                grdFattoriCorrezione.RowDefinitions(0).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(1).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(2).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(3).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(4).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(5).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(6).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(7).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(8).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(9).Height = GridLength.Auto
                txtTipologiaGeneratore.Text = GN_STANDARD
                txtTipoBruciatore.Text = BRUCIATORE_ARIA_SOFFIATA
            ' Condensing boilers swap the power ratio (row 0 hidden) for the ΔT and return
            ' temperature (rows 1 and 2 shown). Both of those combos are cleared. The return
            ' temperature stays disabled until cboDT_SelectionChanged sees a ΔT class.
            Case 5 ' Condensazione 4 stelle
                grdFattoriCorrezione.RowDefinitions(0).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(1).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(2).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(3).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(4).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(5).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(6).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(7).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(8).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(9).Height = New GridLength(0)
                cboDT.SelectedIndex = -1
                cboTemperaturaRitorno.SelectedIndex = -1
                cboTemperaturaRitorno.IsEnabled = False
                txtTipologiaGeneratore.Text = GN_CONDENSAZIONE
                txtTipoBruciatore.Text = BRUCIATORE_ARIA_SOFFIATA
            ' Warm-air heaters show only row 4, so none of the three correction combos is
            ' required. Index 10 is the condensing one.
            Case 6, 7, 8, 9, 10
                grdFattoriCorrezione.RowDefinitions(0).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(1).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(2).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(3).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(4).Height = GridLength.Auto
                grdFattoriCorrezione.RowDefinitions(5).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(6).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(7).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(8).Height = New GridLength(0)
                grdFattoriCorrezione.RowDefinitions(9).Height = New GridLength(0)
                txtTipoBruciatore.Text = BRUCIATORE_ARIA_SOFFIATA
                If cboTipoGeneratore.SelectedIndex = 10 Then
                    txtTipologiaGeneratore.Text = GN_CONDENSAZIONE
                Else
                    txtTipologiaGeneratore.Text = GN_STANDARD
                End If
            ' Reached when SelectedIndex is -1, for example after a reset from a previous
            ' selection; both group boxes are collapsed.
            Case Else
                gboxFattoriCorrezione.Visibility = Windows.Visibility.Collapsed
                gboxNota.Visibility = Windows.Visibility.Collapsed
        End Select

        ' Clears every correction flag on each type change. If ckF2 was checked, its Unchecked
        ' handler also hides row 5.
        resetChk()
        ' For -1 no case matches and NotaFc69 stays Nothing. VB string comparison treats Nothing
        ' as equal to "", so the note box is collapsed below.
        Select Case cboTipoGeneratore.SelectedIndex
            Case 0
                NotaFc69 = "Valore di base riferito a: caldaia ad una stella, sovradimensionamento 1 riferito al minimo di modulazione, installazione all'interno, camino alto meno di 10 m, temperatura di mandata in condizioni di progetto < 65 °C."
            Case 1
                NotaFc69 = "Valore di base riferito a: caldaia a due stelle, sovradimensionamento 1 riferito al minimo di modulazione, installazione all'interno, camino alto meno di 10 m, temperatura di mandata in condizioni di progetto < 65 °C."
            Case 2
                NotaFc69 = "Valore di base riferito a: caldaia a tre stelle, sovradimensionamento 1 riferito al minimo di modulazione, installazione all'interno, camino alto meno di 10 m, temperatura di mandata in condizioni di progetto < 65 °C."
            Case 3
                NotaFc69 = "Valore di base riferito a: caldaia ad una stella, sovradimensionamento 1 riferito alla potenza nominale, installazione in centrale termica, chiusura aria comburente all'arresto (o bruciatore a premiscelazione totale), temperatura di mandata in condizioni di progetto < 65 °C."
            Case 4
                NotaFc69 = "Valore di base riferito a: caldaia a due stelle, sovradimensionamento 1 riferito alla potenza nominale, installazione in centrale termica, chiusura aria comburente all'arresto (o bruciatore a premiscelazione totale), temperatura di mandata in condizioni di progetto < 65 °C."
            Case 5
                NotaFc69 = "Valore di base riferito a: caldaia a quattro stelle, regolazione modulante su aria e gas, sovradimensionamento 1 riferito alla potenza nominale, installazione in centrale termica, chiusura aria comburente all'arresto (o bruciatore a premiscelazione totale), ΔT finale acqua ritorno/fumi per classi < 12, da 12 fino a 24, oltre 24 °C a potenza nominale."
            Case 6, 7
                NotaFc69 = ""
            Case 8, 9
                NotaFc69 = ""
            Case 10
                NotaFc69 = ""
        End Select
        If NotaFc69 <> "" Then
            txtNota.Text = NotaFc69
            gboxNota.Visibility = Windows.Visibility.Visible
        Else
            txtNota.Text = ""
            gboxNota.Visibility = Windows.Visibility.Collapsed
        End If
        ' Rebuilding the list drops any selected power ratio, so the ratio must be picked again
        ' after each type change. caricaDati sets it afterwards for this reason.
        cboRapportoPotenze.Items.Clear()
        For i = 0 To UBound(arrayF1)
            cboRapportoPotenze.Items.Add(arrayF1(i))
        Next
    End Sub

    ''' <summary>
    ''' Computes Pind = G + H·Pn^n from the burner and generator labels. For an atmospheric standard
    ''' boiler with Pn 24, Pind = 40 + 0.148·24 = 43.552, shown as "43,55" under Italian settings.
    ''' Forced-air or condensing with Pn 100 gives 45·100^0.48 ≈ 410.4. If the kind label is empty,
    ''' nothing is written.
    ''' </summary>
    Private Sub btnCalcPotAux_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcPotAux.Click
        'Pind = G + H*Pour ^ n
        'per generatori standard:
        '1)atmosferico
        '	G = 40 W
        '	H = 0,148 W
        '	n = 1,00 –
        '2)Aria soffiata
        '	G = 0 W
        '	H = 45 W
        '	n = 0,48 –
        'per generatori condesazione
        '	G = 0 W
        '	H = 45 W
        '	n = 0,48 –
        Dim Pind As Single
        If txtTipologiaGeneratore.Text = GN_STANDARD Then
            If txtTipoBruciatore.Text = BRUCIATORE_ATMOSFERICO Then
                Pind = calcolaPotenzaAux(40, 0.148, 1)
            ElseIf txtTipoBruciatore.Text = BRUCIATORE_ARIA_SOFFIATA Then
                Pind = calcolaPotenzaAux(0, 45, 0.48)
            Else
                Pind = 0
            End If
            ' Format uses the current culture's decimal separator, rounded to two decimals.
            txtPotAuxPn.Text = Format(Pind, "0.00")
        ElseIf txtTipologiaGeneratore.Text = GN_CONDENSAZIONE Then
            Pind = calcolaPotenzaAux(0, 45, 0.48)
            txtPotAuxPn.Text = Format(Pind, "0.00")
        End If
    End Sub

    Private Sub ckPompaPrimaria_Checked(sender As Object, e As RoutedEventArgs) Handles ckPompaPrimaria.Checked

    End Sub

    Private Sub ckPompaPrimaria_Unchecked(sender As Object, e As RoutedEventArgs) Handles ckPompaPrimaria.Unchecked

    End Sub

    Private Sub cboRapportoPotenze_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRapportoPotenze.SelectionChanged

    End Sub

    ''' <summary>
    ''' The return temperature can be chosen only while a ΔT class is selected; clearing the ΔT
    ''' disables it again.
    ''' </summary>
    Private Sub cboDT_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDT.SelectionChanged
        If cboDT.SelectedIndex > -1 Then
            cboTemperaturaRitorno.IsEnabled = True
        Else
            cboTemperaturaRitorno.IsEnabled = False
        End If
    End Sub

    Private Sub cboTemperaturaRitorno_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTemperaturaRitorno.SelectionChanged

    End Sub

    ''' <summary>
    ''' The accumulation option in row 5 appears only for the condensing boiler (index 5). For any
    ''' other type the row stays hidden and its flag is cleared.
    ''' </summary>
    Private Sub ckF2_Checked(sender As Object, e As RoutedEventArgs) Handles ckF2.Checked
        If cboTipoGeneratore.SelectedIndex = 5 Then
            grdFattoriCorrezione.RowDefinitions(5).Height = GridLength.Auto
        Else
            grdFattoriCorrezione.RowDefinitions(5).Height = New GridLength(0)
            ckF2_accumulo.IsChecked = False
        End If
    End Sub

    ''' <summary>
    ''' Clearing ckF2 also clears the accumulation flag, so that flag can be True only while ckF2 is
    ''' checked.
    ''' </summary>
    Private Sub ckF2_Unchecked(sender As Object, e As RoutedEventArgs) Handles ckF2.Unchecked
        grdFattoriCorrezione.RowDefinitions(5).Height = New GridLength(0)
        ckF2_accumulo.IsChecked = False
    End Sub

    Private Sub ckF2_accumulo_Checked(sender As Object, e As RoutedEventArgs) Handles ckF2_accumulo.Checked

    End Sub

    Private Sub ckF2_accumulo_Unchecked(sender As Object, e As RoutedEventArgs) Handles ckF2_accumulo.Unchecked

    End Sub

    Private Sub ckF3_Checked(sender As Object, e As RoutedEventArgs) Handles ckF3.Checked

    End Sub

    Private Sub ckF3_Unchecked(sender As Object, e As RoutedEventArgs) Handles ckF3.Unchecked

    End Sub

    Private Sub ckF4_Checked(sender As Object, e As RoutedEventArgs) Handles ckF4.Checked

    End Sub

    Private Sub ckF4_Unchecked(sender As Object, e As RoutedEventArgs) Handles ckF4.Unchecked

    End Sub

    Private Sub ckF5_Checked(sender As Object, e As RoutedEventArgs) Handles ckF5.Checked

    End Sub

    Private Sub ckF5_Unchecked(sender As Object, e As RoutedEventArgs) Handles ckF5.Unchecked

    End Sub

    Private Sub ckF6_Checked(sender As Object, e As RoutedEventArgs) Handles ckF6.Checked

    End Sub

    Private Sub ckF6_Unchecked(sender As Object, e As RoutedEventArgs) Handles ckF6.Unchecked

    End Sub
    Private Sub NumericText_Validate(sender As Object, e As Input.TextCompositionEventArgs)
        ' Char.IsNumber accepts any Unicode numeric character, not only 0 to 9. A typed '.' or ','
        ' is entered as separatoreDecimale at the caret.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            ' Both '.' and ',' insert the same separator, whatever the keyboard sends, and the
            ' original key press is swallowed through Handled = True.
            If e.Text = "." Or e.Text = "," Then
                Dim text = DirectCast(sender, TextBox)
                text.SelectedText = separatoreDecimale
                ' After SelectedText is assigned, the inserted text is selected. Moving the caret
                ' to its end removes the selection, so the next keystroke does not overwrite the
                ' separator.
                text.CaretIndex = text.SelectionStart + text.SelectionLength
                e.Handled = True
            Else
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub initStrings()
        ' Reordering these entries shifts every case in cboTipoGeneratore_SelectionChanged and
        ' changes the meaning of Codice values already stored in XML.
        arrayTipoGeneratore = {
                "Atmosferico tipo B classificati * (1 stella)",
                "Atmosferico tipo B classificati ** (2 stelle)",
                "A camera stagna tipo C per impianti autonomi classificati *** (3 stelle)",
                "A gas o gasolio, bruciatore ad aria soffiata o premiscelati, modulanti, classificati * (1 stella)",
                "A gas o gasolio, bruciatore ad aria soffiata o premiscelati, modulanti, classificati ** (2 stelle)",
                "A gas a condensazione, classificati **** (4 stelle)",
                "Aria calda a gas o gasolio con bruciatore ad aria soffiata o premiscelato, funzionamento on-off",
                "Aria calda a gas a camera stagna con ventilatore nel circuito di combustione di tipo B o C, funzionamento on-off",
                "Aria calda a gas o gasolio, bruciatore ad aria soffiata o premiscelato, funzionamento bistadio o modulante",
                "Aria calda a camera stagna con ventilatore nel circuito di combustione installato in versione di tipo B o C, bistadio o modulazione aria gas",
                "Aria calda a gas a condensazione regolazione modulante aria gas"
            }
        ' Three ΔT classes, saved as DT_Fumi_Acqua Codice 1 to 3.
        arrayDT = {
        "<12 °C",
        "Da 12 °C fino a 24 °C",
        ">24 °C"
        }
        ' Four return-temperature classes, saved as Temperatura_Ritorno_In_Caldaia Codice 1 to 4.
        arrayF7 = {
        "40 °C",
        "50 °C",
        "60 °C",
        ">60 °C"
        }

    End Sub
    ''' <summary>
    ''' Uses only the first three entries of the global use and subsystem arrays. Their positions +
    ''' 1 are the codes that caricaDati and SalvaXMLPrecalcolati exchange.
    ''' </summary>
    Private Sub popolaCombo()
        cboUtilizzo.Items.Clear()
        For i = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(i))
        Next
        cboTipoSottosistema.Items.Clear()
        For i = 0 To 2
            cboTipoSottosistema.Items.Add(gArraySottosistemaGenerazioneEdificioRiferimento(i))
        Next
        cboTipoGeneratore.Items.Clear()
        For i = 0 To UBound(arrayTipoGeneratore)
            cboTipoGeneratore.Items.Add(arrayTipoGeneratore(i))
        Next
        cboDT.Items.Clear()
        For i = 0 To UBound(arrayDT)
            cboDT.Items.Add(arrayDT(i))
        Next
        cboTemperaturaRitorno.Items.Clear()
        For i = 0 To UBound(arrayF7)
            cboTemperaturaRitorno.Items.Add(arrayF7(i))
        Next
        ' The starting list matches the handler's fallback list and is replaced as soon as a
        ' generator type is chosen.
        cboRapportoPotenze.Items.Clear()
        cboRapportoPotenze.Items.Add("1")
        cboRapportoPotenze.Items.Add("1,3")
        cboRapportoPotenze.Items.Add("1,5")
        ' caricaDati selects the energy carrier by item text, so the stored Tipo_Combustibile
        ' description must match an item added here exactly.
        popolaComboVettore(cboVettoreEnergetico)
    End Sub
    Private Sub resettaDati()
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        ' If a type was selected, this fires the type handler with -1. That handler writes "Acqua"
        ' into the fluid label, so the text fields are cleared after this line.
        cboTipoGeneratore.SelectedIndex = -1
        txtTipologiaGeneratore.Text = ""
        txtTipoBruciatore.Text = ""
        txtFluidoTermovettore.Text = ""
        txtPotenzaNominale.Text = ""
        txtRendimento100.Text = ""
        txtRendimento30.Text = ""
        txtRendimentoCombustioneGeneratore.Text = ""
        txtPotAuxPn.Text = ""
        ckPompaPrimaria.IsChecked = False
        cboRapportoPotenze.SelectedIndex = -1
        cboDT.SelectedIndex = -1
        cboTemperaturaRitorno.SelectedIndex = -1
        resetChk()
        txtNota.Text = ""
        gboxFattoriCorrezione.Visibility = Windows.Visibility.Collapsed
        gboxNota.Visibility = Windows.Visibility.Collapsed
        cboTipoSottosistema.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
    End Sub
    ''' <summary>
    ''' Unchecking ckF2 here also runs ckF2_Unchecked, which hides row 5.
    ''' </summary>
    Private Sub resetChk()
        ckAntecedente96.IsChecked = False
        ckF2.IsChecked = False
        ckF2_accumulo.IsChecked = False
        ckF3.IsChecked = False
        ckF4.IsChecked = False
        ckF5.IsChecked = False
        ckF6.IsChecked = False
    End Sub
    ''' <summary>
    ''' The exponent binds before the multiplication, so Pn is raised to n and then scaled by H. Pn
    ''' is read from txtPotenzaNominale through LoadNum, and the Double result is returned as Object
    ''' for the caller to narrow into a Single.
    ''' </summary>
    Private Function calcolaPotenzaAux(G As Integer, H As Single, n As Single) As Object
        'Pind = G + H*Pour ^ n
        Dim Pind As Object
        Pind = G + H * LoadNum(txtPotenzaNominale.Text) ^ n
        Return Pind
    End Function
    Private Sub caricaDati()
        Dim xG As Chilkat.Xml = xmlGenera
        ' A node with no children leaves the form as resettaDati left it.
        If xG.NumChildren = 0 Then Exit Sub
        oldDesc = XMLValueFromPath(xG, "Descrizione")
        txtDescrizione.Text = oldDesc
        ' Codes are stored 1-based, so subtracting 1 gives the combo index.
        cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xG, "Utilizzo|Codice")) - 1
        cboTipoSottosistema.SelectedIndex = LoadNum(XMLValueFromPath(xG, _
                                                                     "Sottosistema_Generazione_Riferimento|Codice")) - 1
        ' The energy carrier is matched by its description text, not by a code.
        Dim xCS As Chilkat.Xml = xG.FindChild("Vettore_Energetico")
        cboVettoreEnergetico.SelectedItem = XMLValueFromPath(xCS, "Tipo_Combustibile|Descrizione")

        xCS = xG.GetChildWithTag("Dati_Generali")
        Dim xSub As Chilkat.Xml
        If xCS IsNot Nothing Then
            xSub = xCS.GetChildWithTag("Classificazione_Generatore")
            ' This selection fires the type handler, which overwrites labels, clears efficiencies
            ' and checkboxes and rebuilds the power-ratio list. It therefore has to come before
            ' the fields below and before the correction factors.
            cboTipoGeneratore.SelectedIndex = LoadNum(XMLValueFromPath(xSub, "Codice")) - 1
            ' Replaces the labels the type handler just set with the stored ones;
            ' btnCalcPotAux_Click reads these labels.
            txtTipologiaGeneratore.Text = XMLValueFromPath(xCS, "Tipo_Generatore_Per_Funzionamento")
            txtTipoBruciatore.Text = XMLValueFromPath(xCS, "Tipo_Bruciatore")
            txtFluidoTermovettore.Text = XMLValueFromPath(xCS, "Fluido_Termovettore")
            ' The powers use F2, with the current culture's decimal separator and no group
            ' separators, e.g. 1234.5 shows as "1234,50" under Italian settings.
            txtPotenzaNominale.Text = LoadNum(XMLValueFromPath(xCS, "Potenza_Termica_Utile")).ToString("F2")
            ' "N02" adds group separators, unlike F2, but efficiencies accepted by ValidateForm
            ' stay at or below 150, so none appear.
            txtRendimento100.Text = LoadNum(XMLValueFromPath(xCS, "Rendimento_Termico_100_Pn")).ToString("N02")
            txtRendimento30.Text = LoadNum(XMLValueFromPath(xCS, "Rendimento_Termico_30_Pn")).ToString("N02")
            txtRendimentoCombustioneGeneratore.Text = LoadNum(XMLValueFromPath(xCS, "Rendimento_Combustione_Generatore")).ToString("N02")
            txtPotAuxPn.Text = LoadNum(XMLValueFromPath(xCS, "Potenza_Ausiliari_Potenza_Nominale")).ToString("F2")
            ckPompaPrimaria.IsChecked = LoadBool(XMLValueFromPath(xCS, "Presenza_Pompa_Primaria"))
        End If
        ' SalvaXMLPrecalcolati writes Codice "0" for hidden rows, which becomes index -1 here,
        ' meaning no selection.
        xCS = xG.GetChildWithTag("Fattori_Di_Correzione")
        If xCS IsNot Nothing Then
            xSub = xCS.GetChildWithTag("Rapporto_Potenze")
            If xSub IsNot Nothing Then
                ' The index refers to the list rebuilt by the type handler. For example, type
                ' index 3 gives {"1","1,25","1,5"}, and Codice 2 selects "1,25".
                cboRapportoPotenze.SelectedIndex = LoadNum(xSub.GetChildContent("Codice")) - 1
            End If
            xSub = xCS.GetChildWithTag("DT_Fumi_Acqua")
            If xSub IsNot Nothing Then
                ' Selecting a ΔT fires cboDT_SelectionChanged, which enables the
                ' return-temperature combo before it is set.
                cboDT.SelectedIndex = LoadNum(xSub.GetChildContent("Codice")) - 1
            End If
            xSub = xCS.GetChildWithTag("Temperatura_Ritorno_In_Caldaia")
            If xSub IsNot Nothing Then
                cboTemperaturaRitorno.SelectedIndex = LoadNum(xSub.GetChildContent("Codice")) - 1
            End If

            ckAntecedente96.IsChecked = LoadBool(xCS.GetChildContent("Gen_Antecedente_Al_1996"))
            ' ckF2 must be restored before ckF2_accumulo. Its Checked handler clears the
            ' accumulation flag for non-condensing types, and for type 5 it shows row 5.
            ckF2.IsChecked = LoadBool(xCS.GetChildContent("Gen_Installato_Esterno"))
            ckF2_accumulo.IsChecked = LoadBool(xCS.GetChildContent("Gen_Condensazione_accumulo_Esterno"))
            ckF3.IsChecked = LoadBool(xCS.GetChildContent("Camino_Maggiore_10m"))
            ckF4.IsChecked = LoadBool(xCS.GetChildContent("Temperatura_Media_caldaia"))
            ckF5.IsChecked = LoadBool(xCS.GetChildContent("Generatore_Monostadio"))
            ckF6.IsChecked = LoadBool(xCS.GetChildContent("Assenza_Chiusura_Aria_Comburente"))

        End If
        xSub = Nothing
        xCS = Nothing
        xG = Nothing
    End Sub
    ''' <summary>
    ''' Returns True when any error is found. Every check runs, so all bad fields get a message and
    ''' a salmon highlight, after the previous highlights are reset to default.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        ValidateForm = False
        Dim myFontSize As Integer
        ' Used only as the 99999 upper limit for the power fields.
        myFontSize = 99999
        ucMsg.CancellaMessaggi()
        txtDescrizione.Background = Brushes.White
        txtPotenzaNominale.Background = Brushes.White
        txtRendimento100.Background = Brushes.White
        txtRendimento30.Background = Brushes.White
        txtRendimentoCombustioneGeneratore.Background = Brushes.White
        txtPotAuxPn.Background = Brushes.White
        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)
        cboTipoGeneratore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoGeneratore.ClearValue(Control.BorderThicknessProperty)
        cboTipoSottosistema.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoSottosistema.ClearValue(Control.BorderThicknessProperty)
        cboRapportoPotenze.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboRapportoPotenze.ClearValue(Control.BorderThicknessProperty)
        cboDT.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDT.ClearValue(Control.BorderThicknessProperty)
        cboTemperaturaRitorno.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTemperaturaRitorno.ClearValue(Control.BorderThicknessProperty)
        Dim descr As String
        descr = Trim(txtDescrizione.Text)
        If descr = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            ValidateForm = True
        End If
        ' Under Option Compare Text a change only in capitalization counts as unchanged and skips
        ' the uniqueness check. The check itself receives the trimmed text.
        If oldDesc <> txtDescrizione.Text Then
            If xml_check_descrizioneGenerazione(descr, xmlGenera.GetAttrValue("guid")) = False Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If

        If cboUtilizzo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If
        ' When the energy carrier is set but the subsystem is not, the subsystem is filled from
        ' the carrier's aggregation state: gas gives 0, liquid 1 and solid 2. Any other state
        ' leaves it at -1, and the subsystem check below reports it.
        If cboVettoreEnergetico.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            ValidateForm = True
        ElseIf cboTipoSottosistema.SelectedIndex = -1 Then
            Select Case getStatoAggregazioneVettoreEnergetico(cboVettoreEnergetico.Text)
                Case gArrayStatoAggregazione(2) 'Gas
                    cboTipoSottosistema.SelectedIndex = 0
                Case gArrayStatoAggregazione(3) 'Liquidi
                    cboTipoSottosistema.SelectedIndex = 1
                Case gArrayStatoAggregazione(1) 'Solidi
                    cboTipoSottosistema.SelectedIndex = 2
            End Select
        End If
        If cboTipoGeneratore.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo generatore!")
            cboTipoGeneratore.BorderBrush = Brushes.Salmon
            cboTipoGeneratore.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If
        If cboTipoSottosistema.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Sottosistema di generazione edificio di riferimento!")
            cboTipoSottosistema.BorderBrush = Brushes.Salmon
            cboTipoSottosistema.BorderThickness = New Thickness(4)
            ValidateForm = True
        End If

        Dim valNum As Single
        ' Nominal power must be greater than 0 and no more than 99999.
        valNum = LoadNum(txtPotenzaNominale.Text)
        If valNum <= 0 Or valNum > myFontSize Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica al focolare!")
            txtPotenzaNominale.Background = Brushes.Salmon
            ValidateForm = True
        End If

        ' Only enabled efficiencies are checked; the type handler toggles which ones are enabled.
        ' The accepted range is greater than 0 up to 150.
        If txtRendimento100.IsEnabled Then
            valNum = LoadNum(txtRendimento100.Text)
            If valNum <= 0 Or valNum > 150 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento termico utile al 100% Pn!")
                txtRendimento100.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If
        If txtRendimento30.IsEnabled Then
            valNum = LoadNum(txtRendimento30.Text)
            If valNum <= 0 Or valNum > 150 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento termico utile al 30% Pn!")
                txtRendimento30.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If
        If txtRendimentoCombustioneGeneratore.IsEnabled Then
            valNum = LoadNum(txtRendimentoCombustioneGeneratore.Text)
            If valNum <= 0 Or valNum > 150 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento di combustione del generatore!")
                txtRendimentoCombustioneGeneratore.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If

        ' Auxiliary power may be 0 but not negative.
        valNum = LoadNum(txtPotAuxPn.Text)
        If valNum < 0 Or valNum > myFontSize Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica degli ausiliari a pieno carico!")
            txtPotAuxPn.Background = Brushes.Salmon
            ValidateForm = True
        End If

        ' The requirement follows the row visibility set by the type handler. For type 5, row 0 is
        ' hidden, so the power ratio is not required, while the ΔT and return temperature are.
        If grdFattoriCorrezione.RowDefinitions(0).Height = GridLength.Auto Then
            If cboRapportoPotenze.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare il Rapporto tra potenza installata e di progetto!")
                cboRapportoPotenze.BorderBrush = Brushes.Salmon
                cboRapportoPotenze.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If
        If grdFattoriCorrezione.RowDefinitions(1).Height = GridLength.Auto Then
            If cboDT.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare il DT fumi - acqua di ritorno a potenza nominale!")
                cboDT.BorderBrush = Brushes.Salmon
                cboDT.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If
        If grdFattoriCorrezione.RowDefinitions(2).Height = GridLength.Auto Then
            If cboTemperaturaRitorno.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare la Temperatura di ritorno in caldaia nel mese più freddo!")
                cboTemperaturaRitorno.BorderBrush = Brushes.Salmon
                cboTemperaturaRitorno.BorderThickness = New Thickness(4)
                ValidateForm = True
            End If
        End If

    End Function
    Private Sub SalvaXMLPrecalcolati(ByVal xNodeG As Chilkat.Xml)
        Dim xSub As Chilkat.Xml
        xNodeG.NewChild("Descrizione", txtDescrizione.Text)
        xSub = xNodeG.NewChild("Utilizzo", Nothing)
        ' Codes are written as index + 1, the inverse of the - 1 in caricaDati.
        xSub.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
        xSub.NewChild("Descrizione", cboUtilizzo.Text)
        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)
        xSub = xNodeG.NewChild("Sottosistema_Generazione_Riferimento", Nothing)
        ' With no subsystem selected, both child elements are written empty.
        If cboTipoSottosistema.SelectedIndex > -1 Then
            xSub.NewChild("Codice", cboTipoSottosistema.SelectedIndex + 1)
            xSub.NewChild("Descrizione", cboTipoSottosistema.Text)
        Else
            xSub.NewChild("Codice", Nothing)
            xSub.NewChild("Descrizione", Nothing)
        End If
        xSub = xNodeG.NewChild("Dati_Generali", "")
        Dim xSub1 As Chilkat.Xml = xSub.NewChild("Classificazione_Generatore", "")
        xSub1.NewChild("Codice", cboTipoGeneratore.SelectedIndex + 1)
        xSub1.NewChild("Descrizione", cboTipoGeneratore.Text)
        With xSub
            .NewChild("Tipo_Generatore_Per_Funzionamento", txtTipologiaGeneratore.Text)
            .NewChild("Tipo_Bruciatore", txtTipoBruciatore.Text)
            .NewChild("Fluido_Termovettore", txtFluidoTermovettore.Text)
            ' Numeric fields pass through ReplaceComma before storage, and caricaDati reads them
            ' back through LoadNum.
            .NewChild("Potenza_Termica_Utile", ReplaceComma(txtPotenzaNominale.Text))
            .NewChild("Rendimento_Termico_100_Pn", ReplaceComma(txtRendimento100.Text))
            .NewChild("Rendimento_Termico_30_Pn", ReplaceComma(txtRendimento30.Text))
            .NewChild("Rendimento_Combustione_Generatore", ReplaceComma(txtRendimentoCombustioneGeneratore.Text))
            .NewChild("Potenza_Ausiliari_Potenza_Nominale", ReplaceComma(txtPotAuxPn.Text))
            .NewChild("Presenza_Pompa_Primaria", IIf(ckPompaPrimaria.IsChecked, "True", "False"))

        End With

        xSub = xNodeG.NewChild("Fattori_Di_Correzione", "")
        xSub1 = xSub.NewChild("Rapporto_Potenze", "")
        ' Hidden rows are saved as Codice "0" with an empty description, which caricaDati restores
        ' as no selection.
        If grdFattoriCorrezione.RowDefinitions(0).Height = GridLength.Auto Then
            xSub1.NewChild("Codice", cboRapportoPotenze.SelectedIndex + 1)
            xSub1.NewChild("Descrizione", cboRapportoPotenze.Text)
        Else
            xSub1.NewChild("Codice", "0")
            xSub1.NewChild("Descrizione", "")
        End If
        xSub1 = xSub.NewChild("DT_Fumi_Acqua", "")
        If grdFattoriCorrezione.RowDefinitions(1).Height = GridLength.Auto Then
            xSub1.NewChild("Codice", cboDT.SelectedIndex + 1)
            xSub1.NewChild("Descrizione", cboDT.Text)
        Else
            xSub1.NewChild("Codice", "0")
            xSub1.NewChild("Descrizione", "")
        End If

        xSub1 = xSub.NewChild("Temperatura_Ritorno_In_Caldaia", "")
        If grdFattoriCorrezione.RowDefinitions(2).Height = GridLength.Auto Then
            xSub1.NewChild("Codice", cboTemperaturaRitorno.SelectedIndex + 1)
            xSub1.NewChild("Descrizione", cboTemperaturaRitorno.Text)
        Else
            xSub1.NewChild("Codice", "0")
            xSub1.NewChild("Descrizione", "")
        End If

        With xSub
            .NewChild("Gen_Antecedente_Al_1996", IIf(ckAntecedente96.IsChecked, "True", "False"))
            .NewChild("Gen_Installato_Esterno", IIf(ckF2.IsChecked, "True", "False"))
            .NewChild("Gen_Condensazione_accumulo_Esterno", IIf(ckF2_accumulo.IsChecked, "True", "False"))
            .NewChild("Camino_Maggiore_10m", IIf(ckF3.IsChecked, "True", "False"))
            .NewChild("Temperatura_Media_caldaia", IIf(ckF4.IsChecked, "True", "False"))
            .NewChild("Generatore_Monostadio", IIf(ckF5.IsChecked, "True", "False"))
            .NewChild("Assenza_Chiusura_Aria_Comburente", IIf(ckF6.IsChecked, "True", "False"))
        End With
        xSub = Nothing
        xSub1 = Nothing
    End Sub
    ''' <summary>
    ''' Writes into xmlGen only after validation passes; otherwise the messages stay shown and the
    ''' node is untouched.
    ''' </summary>
    Public Sub Salva(xmlGen As Chilkat.Xml)
        If Applica() Then
            SalvaXMLPrecalcolati(xmlGen)
        End If
    End Sub

    ''' <summary>
    ''' Inverts ValidateForm, so True means no errors. Besides showing messages, validation may also
    ''' fill the subsystem combo from the energy carrier.
    ''' </summary>
    Public Function Applica() As Boolean
        Applica = False
        If ValidateForm() = False Then
            Applica = True
        End If
    End Function

    ''' <summary>
    ''' Clears the form without touching xmlGenera.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub
End Class
