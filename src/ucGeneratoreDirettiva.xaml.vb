' Edits the data of one heat generator in a WPF user control. On load it fills the drop-downs,
' then either copies values from the flat record in xmlImportato or reads the structured node in
' xmlGenera. Buttons fill default efficiencies, standby losses, loss fraction and auxiliary powers
' from formulas driven by the nominal useful power and the chosen generator and burner types,
' while the use selection decides which of the two water-temperature sub-controls are shown. Salva
' calls Applica, which runs ValidateForm and the sub-controls' own checks, and only a valid form
' is written as children of the given Xml node. Combo indexes become saved codes by adding 1 (or 4
' for the biomass subsystem), and loading subtracts the same offset, so both sides must change
' together; Option Compare Text makes = , <> and Select Case on strings case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Chilkat
Public Class ucGeneratoreDirettiva
    ''' <summary>
    ''' Node of the generator being edited: caricaDati reads it, and its guid attribute is passed
    ''' with the description to the uniqueness check. When it is Nothing, the Loaded handler loads
    ''' nothing and the form stays reset.
    ''' </summary>
    Public xmlGenera As Xml
    ''' <summary>
    ''' Flat import record with tags such as TipoGeneratore and PotenzaUtileNominale, read by
    ''' importa and used only when bImporta is True.
    ''' </summary>
    Public xmlImportato As Xml
    ''' <summary>
    ''' Picks the subsystem list slice (array entries 3–4 instead of 0–2) and the code offset (4
    ''' instead of 1) in popolaCombo, caricaDati, ValidateForm and SalvaXMLDirettiva; it is read
    ''' during Loaded, so it must be set before the control loads.
    ''' </summary>
    Public bRichiestoGeneratoreBiomassa As Boolean
    ''' <summary>
    ''' When True the Loaded handler imports from xmlImportato and ignores xmlGenera; when False it
    ''' does the reverse.
    ''' </summary>
    Public bImporta As Boolean

    ''' <summary>
    ''' Description as loaded, empty for a new or imported generator, so ValidateForm runs the
    ''' uniqueness check only when the text has changed; under Option Compare Text a change of
    ''' letter case alone does not count as a change.
    ''' </summary>
    Dim oldDesc As String

    ''' <summary>
    ''' Combos are filled before resettaDati clears their selection, and the reset runs before any
    ''' loading, so fields absent from the source keep their blank values.
    ''' </summary>
    Private Sub ucGeneratoreDirettiva_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()

        If bImporta Then
            If xmlImportato IsNot Nothing Then
                importa()
            End If
        Else
            If xmlGenera IsNot Nothing Then
                caricaDati()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Use index 0 shows only the ACS sub-control, 1 and 2 only the heating one, 3 both, and any
    ''' other index (including -1 after a reset) the heating one with a generic header. caricaDati,
    ''' ValidateForm and SalvaXMLDirettiva follow the same mapping to pick XML containers and
    ''' sub-controls, so a new use entry needs a case in all four. In every case bManuale and
    ''' bControlliACS are assigned before Inizializza is called on the same sub-control.
    ''' </summary>
    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged
        Select Case cboUtilizzo.SelectedIndex
            Case 0 ''Acqua calda sanitaria
                ucTempAcquaACS.gboxTempAcqua.Header = "Temperatura dell'acqua allo scambiatore per ACS (UNI/TS 11300-2 A.3.2)"

                ucTempAcquaACS.Visibility = Visibility.Visible
                ucTempAcquaRisc.Visibility = Visibility.Collapsed

                ucTempAcquaACS.bManuale = True
                ucTempAcquaACS.bControlliACS = True

                ucTempAcquaACS.Inizializza()

            Case 1 ''Riscaldamento
                ucTempAcquaRisc.gboxTempAcqua.Header = "Temperatura dell'acqua per riscaldamento (UNI/TS 11300-2 A.3.2)"
                ucTempAcquaRisc.Visibility = Visibility.Visible
                ucTempAcquaACS.Visibility = Visibility.Collapsed

                ucTempAcquaRisc.bManuale = False
                ucTempAcquaRisc.bControlliACS = False

                ucTempAcquaRisc.Inizializza()

            Case 2 ''Combinato
                ucTempAcquaRisc.gboxTempAcqua.Header = "Temperatura dell'acqua per riscaldamento ed ACS (UNI/TS 11300-2 A.3.2)"
                ucTempAcquaRisc.Visibility = Visibility.Visible
                ucTempAcquaACS.Visibility = Visibility.Collapsed

                ' Combinato differs from Riscaldamento only in its header and in bManuale being
                ' True on the heating sub-control.
                ucTempAcquaRisc.bManuale = True
                ucTempAcquaRisc.bControlliACS = False
                ucTempAcquaRisc.Inizializza()

            Case 3 ''Riscaldamento e ACS
                ucTempAcquaRisc.gboxTempAcqua.Header = "Temperatura dell'acqua per riscaldamento (UNI/TS 11300-2 A.3.2)"
                ucTempAcquaACS.gboxTempAcqua.Header = "Temperatura dell'acqua per ACS (UNI/TS 11300-2 A.3.2)"


                ucTempAcquaRisc.Visibility = Visibility.Visible
                ucTempAcquaACS.Visibility = Visibility.Visible

                ucTempAcquaRisc.bManuale = False
                ucTempAcquaRisc.bControlliACS = False
                ucTempAcquaRisc.Inizializza()
                ucTempAcquaACS.bManuale = True
                ucTempAcquaACS.bControlliACS = True
                ucTempAcquaACS.Inizializza()

            Case Else
                ucTempAcquaRisc.gboxTempAcqua.Header = "Temperatura dell'acqua (UNI/TS 11300-2 A.3.2)"
                ucTempAcquaRisc.Visibility = Visibility.Visible
                ucTempAcquaACS.Visibility = Visibility.Collapsed

                ucTempAcquaRisc.bManuale = False
                ucTempAcquaRisc.bControlliACS = False
                ucTempAcquaRisc.Inizializza()
        End Select
    End Sub

    ''' <summary>
    ''' Finds the selected description among the Descrizione nodes under
    ''' xmlVettoriEnergeticiProgetto and stores the guid attribute of the matching node's parent in
    ''' Tag, which btnCalcPotAux passes to getStatoAggregazioneVettoreEnergetico. When nothing
    ''' matches, Tag keeps its previous value.
    ''' </summary>
    Private Sub cboVettoreEnergetico_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged
        Dim xmlRicerca As Xml
        xmlRicerca = xmlVettoriEnergeticiProgetto.SearchForContent(xmlVettoriEnergeticiProgetto, "Descrizione", cboVettoreEnergetico.SelectedValue)

        If xmlRicerca IsNot Nothing Then
            cboVettoreEnergetico.Tag = xmlRicerca.GetParent().GetAttrValue("guid")
        End If

    End Sub

    Private Sub cboTipoSottosistema_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSottosistema.SelectionChanged

    End Sub

    ''' <summary>
    ''' Enables the three efficiency and loss buttons only when nominal power is above zero and a
    ''' generator type is chosen, and disables them when the type is cleared; with power zero or
    ''' empty nothing changes. btnCalcPotAux is only ever enabled here, once burner and carrier are
    ''' also chosen; the burner handler applies the same conditions from its side, so whichever
    ''' combo is set last enables it.
    ''' </summary>
    Private Sub cboTipoGeneratore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoGeneratore.SelectionChanged
        If LoadNum(txtPotenzaTermicaUtile.Text) > 0 Then
            If cboTipoGeneratore.SelectedIndex = -1 Then
                Me.btnCalcRendPotenzaNominale.IsEnabled = False
                Me.btnCalcRendPotenzaIntermedia.IsEnabled = False
                Me.btnCalcPerditeCaricoNullo.IsEnabled = False
            Else
                Me.btnCalcRendPotenzaNominale.IsEnabled = True
                Me.btnCalcRendPotenzaIntermedia.IsEnabled = True
                Me.btnCalcPerditeCaricoNullo.IsEnabled = True

                If cboTipoBruciatore.SelectedIndex <> -1 And cboVettoreEnergetico.SelectedValue <> "" Then
                    Me.btnCalcPotAux.IsEnabled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The loss-fraction button needs only a burner type, and clearing the burner disables both
    ''' buttons whatever the power.
    ''' </summary>
    Private Sub cboTipoBruciatore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoBruciatore.SelectionChanged
        If cboTipoBruciatore.SelectedIndex = -1 Then
            Me.btnCalcFrazionePerditeCaricoNullo.IsEnabled = False
            Me.btnCalcPotAux.IsEnabled = False
        Else
            Me.btnCalcFrazionePerditeCaricoNullo.IsEnabled = True
            If LoadNum(txtPotenzaTermicaUtile.Text) > 0 Then
                If cboTipoGeneratore.SelectedIndex <> -1 And cboVettoreEnergetico.SelectedValue <> "" Then
                    Me.btnCalcPotAux.IsEnabled = True
                End If
            End If
        End If
    End Sub

    Private Sub cboUbicazioneGeneratore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUbicazioneGeneratore.SelectionChanged

    End Sub

    ''' <summary>
    ''' Nominal-power efficiency as a + b·log10(P), with a and b picked by generator type and P the
    ''' nominal useful power capped at 400. Example: Standard with P = 24 gives 84 + 2 × 1.380 =
    ''' 86.76, and any P above 400 gives 84 + 2 × 2.602 = 89.20. An index outside 0–2 leaves a and b
    ''' at 0, so the result is 0 for any positive P.
    ''' </summary>
    Private Sub btnCalcRendPotenzaNominale_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcRendPotenzaNominale.Click
        Dim a, b, ris As Single

        Select Case cboTipoGeneratore.SelectedIndex
            Case 0 ''Standard
                a = 84
                b = 2

            Case 1 ''Alto rendimento
                a = 87.5
                b = 1.5

            Case 2 ''Condensazione
                a = 91
                b = 1

        End Select

        If LoadNum(txtPotenzaTermicaUtile.Text) > 400 Then
            ' The natural log divided by ln 10 gives log10; the cap makes the result constant for
            ' large generators.
            ris = a + b * (Math.Log(400) / Math.Log(10))
        Else
            ris = a + b * (Math.Log(LoadNum(txtPotenzaTermicaUtile.Text)) / Math.Log(10))
        End If
        txtRendPotenzaNominale.Text = ris.ToString("N02")
    End Sub

    ''' <summary>
    ''' Same formula as the nominal case with intermediate-load coefficients: Condensazione with P =
    ''' 24 gives 97 + 1 × 1.380 = 98.38. For Alto rendimento the coefficients equal the nominal
    ''' ones, so both buttons give the same number.
    ''' </summary>
    Private Sub btnCalcRendPotenzaIntermedia_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcRendPotenzaIntermedia.Click
        Dim a, b, ris As Single

        Select Case cboTipoGeneratore.SelectedIndex
            Case 0 ''Standard
                a = 80
                b = 3
            Case 1 ''Alto rendimento
                a = 87.5
                b = 1.5

            Case 2 ''Condensazione
                a = 97
                b = 1

        End Select

        If LoadNum(txtPotenzaTermicaUtile.Text) > 400 Then
            ris = a + b * (Math.Log(400) / Math.Log(10))
        Else
            ris = a + b * (Math.Log(LoadNum(txtPotenzaTermicaUtile.Text)) / Math.Log(10))
        End If

        txtRendPotenzaIntermedia.Text = ris.ToString("N02")
    End Sub

    ''' <summary>
    ''' Standby losses as P·1000·(a/100)·P^b, with P capped at 400 through the constant 400000 =
    ''' 400·1000. Example: Standard with P = 24 gives 24000 × 0.085 × 24^-0.4 ≈ 2040 × 0.2805 ≈
    ''' 572.2. For Alto rendimento a depends on the burner: 6.5 for burner index 0, 5 for any other
    ''' index, including no burner selected.
    ''' </summary>
    Private Sub btnCalcPerditeCaricoNullo_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcPerditeCaricoNullo.Click
        Dim a, b, ris As Single

        Select Case cboTipoGeneratore.SelectedIndex
            Case 0 ''Standard
                a = 8.5
                b = -0.4

            Case 1 ''Alto rendimento
                If cboTipoBruciatore.SelectedIndex = 0 Then
                    a = 6.5
                    b = -0.35
                Else
                    a = 5
                    b = -0.35
                End If

            Case 2 ''Condensazione
                a = 4.8
                b = -0.35

        End Select

        If LoadNum(txtPotenzaTermicaUtile.Text) > 400 Then
            ris = 400000 * (a / 100) * (400 ^ b)
        Else
            ris = LoadNum(txtPotenzaTermicaUtile.Text) * 1000 * (a / 100) * (LoadNum(txtPotenzaTermicaUtile.Text) ^ b)
        End If
        ' F2 adds no thousands separators, whereas the efficiency fields use N02, which does.
        txtPerditeCaricoNullo.Text = ris.ToString("F2")
    End Sub

    ''' <summary>
    ''' Loss fraction by burner type: index 0 gives 0.5, index 1 gives 0.75, and any other index
    ''' leaves 0, which ValidateForm rejects.
    ''' </summary>
    Private Sub btnCalcFrazionePerditeCaricoNullo_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcFrazionePerditeCaricoNullo.Click
        Dim ris As Single

        Select Case cboTipoBruciatore.SelectedIndex
            Case 0
                ris = 0.5
            Case 1
                ris = 0.75

        End Select

        txtFrazionePerditeCaricoNullo.Text = ris.ToString("N02")
    End Sub

    ''' <summary>
    ''' Fills the auxiliary electric powers at nominal, intermediate and zero load through
    ''' calcolaPotenzaAux. Standard and Alto rendimento share coefficients: burner 0 gets the linear
    ''' form only with a gas carrier, burner 1 the power-law form; Condensazione uses the power-law
    ''' form for either burner. A combination with no branch, such as burner 0 with a non-gas
    ''' carrier, leaves all three at 0. With P = 24: (40, 0.148, 1) gives 43.55, (0, 45, 0.48) ≈
    ''' 206.9, (0, 15, 0.48) ≈ 68.96 and (15, 0, 0) gives 15.
    ''' </summary>
    Private Sub btnCalcPotAux_Click(sender As Object, e As RoutedEventArgs) Handles btnCalcPotAux.Click

        Dim PotAuxPn, PotAuxPint, PotAuxPo As Single
        Dim bGas As Boolean

        ' Compares the carrier's state of aggregation, found through the guid in Tag, with
        ' gArrayStatoAggregazione(3), the entry ValidateForm labels as gas.
        bGas = getStatoAggregazioneVettoreEnergetico(cboVettoreEnergetico.Tag) = gArrayStatoAggregazione(3)

        Select Case cboTipoGeneratore.SelectedIndex
            Case 0 ''Standard
                If cboTipoBruciatore.SelectedIndex = 0 And bGas = True Then 'bruciatore ad aria soffiata
                    PotAuxPn = calcolaPotenzaAux(40, 0.148, 1)
                    PotAuxPint = calcolaPotenzaAux(40, 0.148, 1)
                    PotAuxPo = calcolaPotenzaAux(15, 0, 0)
                ElseIf cboTipoBruciatore.SelectedIndex = 1 Then 'bruciatore ad aria naturale
                    PotAuxPn = calcolaPotenzaAux(0, 45, 0.48)
                    PotAuxPint = calcolaPotenzaAux(0, 15, 0.48)
                    PotAuxPo = calcolaPotenzaAux(15, 0, 0)
                End If
            Case 1 ''Alto rendimento
                If cboTipoBruciatore.SelectedIndex = 0 And bGas = True Then 'bruciatore ad aria soffiata
                    PotAuxPn = calcolaPotenzaAux(40, 0.148, 1)
                    PotAuxPint = calcolaPotenzaAux(40, 0.148, 1)
                    PotAuxPo = calcolaPotenzaAux(15, 0, 0)
                ElseIf cboTipoBruciatore.SelectedIndex = 1 Then 'bruciatore ad aria naturale
                    PotAuxPn = calcolaPotenzaAux(0, 45, 0.48)
                    PotAuxPint = calcolaPotenzaAux(0, 15, 0.48)
                    PotAuxPo = calcolaPotenzaAux(15, 0, 0)
                End If

            Case 2 ''Condensazione
                If cboTipoBruciatore.SelectedIndex = 0 Or cboTipoBruciatore.SelectedIndex = 1 Then 'bruciatore ad aria soffiata o naturale
                    PotAuxPn = calcolaPotenzaAux(0, 45, 0.48)
                    PotAuxPint = calcolaPotenzaAux(0, 15, 0.48)
                    PotAuxPo = calcolaPotenzaAux(15, 0, 0)
                End If

        End Select

        ' Math.Round returns a number that the implicit conversion turns into text, so the
        ' separator follows the current culture and trailing zeros are dropped, e.g. 15 rather
        ' than 15.00.
        txtPotAuxPn.Text = Math.Round(PotAuxPn, 2)
        txtPotAuxPint.Text = Math.Round(PotAuxPint, 2)
        txtPotAuxPo.Text = Math.Round(PotAuxPo, 2)

    End Sub

    Private Sub cboCircuitoGenerazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCircuitoGenerazione.SelectionChanged

    End Sub

    Private Sub btnRefreshCircuitoGenerazione_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshCircuitoGenerazione.Click
        RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
    End Sub

    Private Sub NumericText_Validate(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)

        ' Digits pass and any other character except dot or comma is blocked. A typed dot or comma
        ' is entered as separatoreDecimale at the caret. Char.IsNumber also accepts non-ASCII
        ' numeric characters.
        If (Char.IsNumber(e.Text, 0)) = True Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim t As TextBox = sender
            ' SelectedText overwrites any selected text with the separator and the caret is then
            ' moved past it, so the next digit lands after the separator; e.Handled = True keeps
            ' the typed dot or comma out of the box.
            t.SelectedText = separatoreDecimale
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Fills each combo from global arrays. The subsystem combo holds array entries 0–2 for
    ''' ordinary generators and 3–4 for biomass ones, so combo index i stands for array entry i +
    ''' idxDa; saving adds 1 or 4 to the index, which in both cases equals the array index plus 1
    ''' (biomass index 1 is entry 4, code 5).
    ''' </summary>
    Private Sub popolaCombo()
        Dim idxDa, idxA As Integer

        'Popolo combo tipo 
        If bRichiestoGeneratoreBiomassa = False Then
            idxDa = 0
            idxA = 2
        Else
            idxDa = 3
            idxA = 4
        End If
        cboTipoSottosistema.Items.Clear()
        For i As Integer = idxDa To idxA
            cboTipoSottosistema.Items.Add(gArraySottosistemaGenerazioneEdificioRiferimento(i))
        Next

        'Popolo combo Utilizzo
        cboUtilizzo.Items.Clear()
        ' Exactly four use entries, matching cases 0–3 of cboUtilizzo_SelectionChanged.
        For i As Integer = 0 To 3
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(i))
        Next

        'Popolo combo Tipo Generatore
        cboTipoGeneratore.Items.Clear()
        For i As Integer = 0 To UBound(garrayTipoGeneratore)
            cboTipoGeneratore.Items.Add(garrayTipoGeneratore(i))
        Next

        'Popolo combo Tipo Bruciatore
        cboTipoBruciatore.Items.Clear()
        For i As Integer = 0 To UBound(garrayTipoBruciatoreDirettiva)
            cboTipoBruciatore.Items.Add(garrayTipoBruciatoreDirettiva(i))
        Next

        'Popolo combo Ubicazione generatore  
        cboUbicazioneGeneratore.Items.Clear()
        For i As Integer = 0 To UBound(garrayUbicazioneGeneratoreDirettiva)
            cboUbicazioneGeneratore.Items.Add(garrayUbicazioneGeneratoreDirettiva(i))
        Next

        'Popolo combo Circuiti di generazione
        RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)

        'Popolo combo Vettori energetici
        popolaComboVettore(cboVettoreEnergetico)

    End Sub
    ''' <summary>
    ''' Returns the form to its blank state. Clearing cboUtilizzo may fire its handler, but the
    ''' heating layout is then set explicitly below, so the result is the same whether or not the
    ''' selection actually changed.
    ''' </summary>
    Private Sub resettaDati()
        cboUtilizzo.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
        cboTipoSottosistema.SelectedIndex = -1
        cboTipoGeneratore.SelectedIndex = -1
        cboTipoBruciatore.SelectedIndex = -1
        cboUbicazioneGeneratore.SelectedIndex = -1

        ' The generation circuit starts on its first entry rather than empty.
        cboCircuitoGenerazione.SelectedIndex = 0

        oldDesc = ""
        txtDescrizione.Text = ""

        txtFrazionePerditeCaricoNullo.Text = ""
        txtPerditeCaricoNullo.Text = ""
        txtPotAuxPint.Text = ""
        txtPotAuxPn.Text = ""
        txtPotAuxPo.Text = ""
        txtPotenzaTermicaUtile.Text = ""
        txtPotenzaUtileIntermedia.Text = ""
        txtRendPotenzaIntermedia.Text = ""
        txtRendPotenzaNominale.Text = ""

        ucTempAcquaRisc.gboxTempAcqua.Header = "Temperatura dell'acqua (UNI/TS 11300-2 A.3.2)"
        ucTempAcquaRisc.Visibility = Visibility.Visible
        ucTempAcquaACS.Visibility = Visibility.Collapsed

        ucTempAcquaRisc.bManuale = False
        ucTempAcquaRisc.bControlliACS = False
        ucTempAcquaRisc.Inizializza()

    End Sub
    ''' <summary>
    ''' Auxiliary power as G + H·P^n with P the nominal useful power; n = 0 makes the power term
    ''' equal to H, so (15, 0, 0) gives a constant 15.
    ''' </summary>
    Private Function calcolaPotenzaAux(G As Integer, H As Single, n As Single) As Single
        Return G + H * (LoadNum(txtPotenzaTermicaUtile.Text) ^ n)
    End Function
    ''' <summary>
    ''' Fills the form from xmlGenera; a node without children counts as a new generator and leaves
    ''' the form blank. Setting cboUtilizzo first lets its handler prepare the sub-controls before
    ''' their CaricaDati runs. Everything after use and subsystem is read only when a
    ''' Vettore_Energetico child exists; otherwise just description, use and subsystem are filled.
    ''' </summary>
    Private Sub caricaDati()
        Dim xNode As Xml, xTempAcqua As Xml, xC As Xml
        xNode = xmlGenera
        If xNode.NumChildren = 0 Then Exit Sub

        oldDesc = XMLValueFromPath(xNode, "Descrizione")
        txtDescrizione.Text = oldDesc
        cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xNode, "Utilizzo|Codice")) - 1
        ' Inverse of the save offset: code 5 under biomass gives index 1, and code 2 otherwise
        ' also gives index 1.
        cboTipoSottosistema.SelectedIndex = LoadNum(XMLValueFromPath(xNode, "Sottosistema_Generazione_Riferimento|Codice")) - If(bRichiestoGeneratoreBiomassa, 4, 1)

        xTempAcqua = xNode.FindChild("Vettore_Energetico")
        If xTempAcqua IsNot Nothing Then
            ' Selecting the carrier by description fires cboVettoreEnergetico_SelectionChanged,
            ' which sets the guid in Tag that btnCalcPotAux uses.
            cboVettoreEnergetico.SelectedItem = XMLValueFromPath(xTempAcqua, "Tipo_Combustibile|Descrizione")

            xTempAcqua = xNode.GetChildWithTag("Dati_Generali")
            ' These lookups assume Dati_Generali exists with its three children whenever
            ' Vettore_Energetico is present.
            xC = xTempAcqua.GetChildWithTag("Tipo_Generatore_Per_Funzionamento")
            cboTipoGeneratore.SelectedIndex = LoadNum(XMLValueFromPath(xC, "Codice")) - 1
            xC = xTempAcqua.GetChildWithTag("Tipo_Bruciatore")
            cboTipoBruciatore.SelectedIndex = LoadNum(XMLValueFromPath(xC, "Codice")) - 1
            xC = xTempAcqua.GetChildWithTag("Ubicazione")
            cboUbicazioneGeneratore.SelectedIndex = LoadNum(XMLValueFromPath(xC, "Codice")) - 1

            xTempAcqua = xNode.GetChildWithTag("Temperature_Acqua")
            ' Containers are chosen with the same use mapping as SalvaXMLDirettiva, so each
            ' sub-control reads the element it wrote.
            Select Case cboUtilizzo.SelectedIndex
                Case 0 'Acqua calda sanitaria
                    ucTempAcquaACS.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Acqua_Calda_Sanitaria")
                    ucTempAcquaACS.CaricaDati()

                Case 1 'Riscaldamento
                    ucTempAcquaRisc.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Riscaldamento")
                    ucTempAcquaRisc.CaricaDati()

                Case 2 'Combinato
                    ucTempAcquaRisc.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Combinato")
                    ucTempAcquaRisc.CaricaDati()

                Case 3 'Riscaldamento e ACS
                    ucTempAcquaRisc.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Riscaldamento")
                    ucTempAcquaACS.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Acqua_Calda_Sanitaria")

                    ucTempAcquaRisc.CaricaDati()
                    ucTempAcquaACS.CaricaDati()

            End Select

            ' Powers are shown with F2 and efficiencies and fraction with N02, matching the
            ' formats of the efficiency, loss and fraction buttons.
            txtPotenzaTermicaUtile.Text = LoadNum(xNode.GetChildContent("Potenza_Termica_Utile")).ToString("F2")
            txtRendPotenzaNominale.Text = LoadNum(xNode.GetChildContent("Rendimento_Pn")).ToString("N02")
            txtPotenzaUtileIntermedia.Text = LoadNum(xNode.GetChildContent("Potenza_utile_Intermedia")).ToString("F2")
            txtRendPotenzaIntermedia.Text = LoadNum(xNode.GetChildContent("Rendimento_Potenza_Intermedia")).ToString("N02")
            txtFrazionePerditeCaricoNullo.Text = LoadNum(xNode.GetChildContent("Frazione_Perdite_Carico_Nullo")).ToString("N02")
            txtPerditeCaricoNullo.Text = LoadNum(xNode.GetChildContent("Perdite_Carico_Nullo")).ToString("F2")
            txtPotAuxPn.Text = LoadNum(xNode.GetChildContent("Potenza_Ausiliari_Potenza_Nominale")).ToString("F2")
            txtPotAuxPint.Text = LoadNum(xNode.GetChildContent("Potenza_Ausiliari_Potenza_Intermedia")).ToString("F2")
            txtPotAuxPo.Text = LoadNum(xNode.GetChildContent("Potenza_Ausiliari_Carico_Nullo")).ToString("F2")

            ' Selection by value relies on the combo's values matching the circuit text that
            ' SalvaXMLDirettiva stores from cboCircuitoGenerazione.Text.
            cboCircuitoGenerazione.SelectedValue = XMLValueFromPath(xNode, "Circuito_Generazione")
            xC = Nothing
            xTempAcqua = Nothing
            xNode = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Copies values from the flat import record. Commas become dots before LoadNum, and numbers
    ''' reach Text through implicit conversion, without the fixed formats caricaDati applies. Use,
    ''' carrier, subsystem and location are not read, so they stay as resettaDati left them and
    ''' ValidateForm asks for them, except the subsystem, which it can infer once a carrier is
    ''' chosen.
    ''' </summary>
    Private Sub importa()
        Dim xNode As Xml
        xNode = xmlImportato

        txtDescrizione.Text = XMLValueFromPath(xNode, "Descrizione")
        ' Import codes are 1-based like the saved ones.
        cboTipoGeneratore.SelectedIndex = LoadNum(XMLValueFromPath(xNode, "TipoGeneratore")) - 1
        cboTipoBruciatore.SelectedIndex = LoadNum(XMLValueFromPath(xNode, "TipoBruciatore")) - 1
        txtPotenzaTermicaUtile.Text = LoadNum(Replace(XMLValueFromPath(xNode, "PotenzaUtileNominale"), ",", "."))
        txtPotenzaUtileIntermedia.Text = LoadNum(Replace(XMLValueFromPath(xNode, "PotenzaUtileIntermedia"), ",", "."))
        txtRendPotenzaNominale.Text = LoadNum(Replace(XMLValueFromPath(xNode, "RendimentoPotenzaNominale"), ",", "."))
        txtRendPotenzaIntermedia.Text = LoadNum(Replace(XMLValueFromPath(xNode, "RendimentoPotenzaIntermedia"), ",", "."))
        txtPerditeCaricoNullo.Text = LoadNum(Replace(XMLValueFromPath(xNode, "PerditeACaricoNullo"), ",", "."))
        txtFrazionePerditeCaricoNullo.Text = LoadNum(Replace(XMLValueFromPath(xNode, "FrazionePerditeCaricoNullo"), ",", "."))
        txtPotAuxPn.Text = LoadNum(Replace(XMLValueFromPath(xNode, "AusiliariPienoCarico"), ",", "."))
        txtPotAuxPint.Text = LoadNum(Replace(XMLValueFromPath(xNode, "AusiliariCaricoIntermedio"), ",", "."))
        txtPotAuxPo.Text = LoadNum(Replace(XMLValueFromPath(xNode, "AusiliariCaricoNullo"), ",", "."))

        xNode = Nothing
    End Sub
    ''' <summary>
    ''' Returns True when at least one error was found, the opposite of Applica. It clears messages
    ''' and highlighting first, then checks every field so all problems are listed together, marking
    ''' each bad field in salmon, and runs the sub-controls' Applica only when everything else
    ''' passes.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bErrori As Boolean = False
        Dim txtControllo As String
        Dim Pn As Single
        Dim potMax As Integer = 99999


        ucMsg.CancellaMessaggi()

        'Sezione Generale
        txtDescrizione.Background = Brushes.White
        txtFrazionePerditeCaricoNullo.Background = Brushes.White

        'Sezione Generatore
        txtPotenzaTermicaUtile.Background = Brushes.White
        txtPotenzaUtileIntermedia.Background = Brushes.White
        txtRendPotenzaNominale.Background = Brushes.White
        txtRendPotenzaIntermedia.Background = Brushes.White
        txtPerditeCaricoNullo.Background = Brushes.White

        'Sezione Ausiliari
        txtPotAuxPn.Background = Brushes.White
        txtPotAuxPint.Background = Brushes.White
        txtPotAuxPo.Background = Brushes.White

        txtFrazionePerditeCaricoNullo.Background = Brushes.White

        ' A grey 172,172,172 border with the thickness override cleared undoes the salmon 4-pixel
        ' border left by an earlier failed check.
        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)
        cboTipoSottosistema.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoSottosistema.ClearValue(Control.BorderThicknessProperty)
        cboTipoGeneratore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoGeneratore.ClearValue(Control.BorderThicknessProperty)
        cboTipoBruciatore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoBruciatore.ClearValue(Control.BorderThicknessProperty)
        cboUbicazioneGeneratore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUbicazioneGeneratore.ClearValue(Control.BorderThicknessProperty)


        'Controllo del campo Descrizione
        txtControllo = Trim(txtDescrizione.Text)
        If txtControllo = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            bErrori = True
        End If

        ' The uniqueness check runs only when the description differs from the loaded one and
        ' needs xmlGenera, whose guid is passed with the trimmed text.
        If oldDesc <> txtDescrizione.Text Then
            If xml_check_descrizioneGenerazione(txtControllo, xmlGenera.GetAttrValue("guid")) = False Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                bErrori = True
            End If
        End If

        If cboUtilizzo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            bErrori = True
        End If

        If cboVettoreEnergetico.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            bErrori = True
        Else
            ' With a carrier but no subsystem chosen, one is inferred from the carrier's state of
            ' aggregation and kept, so it is also saved: ordinary list solid → 0, gas → 1, liquid
            ' → 2; biomass list liquid → 0, solid → 1. Any other state leaves it empty and the
            ' next check reports it.
            If cboTipoSottosistema.SelectedIndex = -1 Then 'Imposto il tipo di sottosistema
                If bRichiestoGeneratoreBiomassa = False Then
                    'non ho richiesto nessun generatore di biomassa, e di conseguenza li trovo tutti (ad eccezione dell'ultimo)  
                    Select Case getStatoAggregazioneVettoreEnergetico(cboVettoreEnergetico.Text)
                        Case gArrayStatoAggregazione(2) 'solido
                            cboTipoSottosistema.SelectedIndex = 0
                        Case gArrayStatoAggregazione(3) 'gas
                            cboTipoSottosistema.SelectedIndex = 1
                        Case gArrayStatoAggregazione(1) 'liquido
                            cboTipoSottosistema.SelectedIndex = 2

                        Case Else 'non imposto nulla se il tipo vettore non corrisponde a stato di aggregazione
                    End Select
                Else
                    'ho richiesto un generatore di biomassa, e ho a disposizione solo i generatori di biomassa
                    Select Case getStatoAggregazioneVettoreEnergetico(cboVettoreEnergetico.Text)
                        Case gArrayStatoAggregazione(1) 'liquido
                            cboTipoSottosistema.SelectedIndex = 0
                        Case gArrayStatoAggregazione(2) 'solido
                            cboTipoSottosistema.SelectedIndex = 1

                        Case Else 'non imposto nulla se il tipo vettore non corrisponde a stato di aggregazione
                    End Select
                End If
            End If
        End If

        If cboTipoSottosistema.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Sottosistema di generazione edificio di riferimento!")
            cboTipoSottosistema.BorderBrush = Brushes.Salmon
            cboTipoSottosistema.BorderThickness = New Thickness(4)
            bErrori = True
        End If


        'tipo generatore
        If cboTipoGeneratore.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo generatore!")
            cboTipoGeneratore.BorderBrush = Brushes.Salmon
            cboTipoGeneratore.BorderThickness = New Thickness(4)
            bErrori = True
        End If

        'tipo bruciatore
        If cboTipoBruciatore.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo bruciatore!")
            cboTipoBruciatore.BorderBrush = Brushes.Salmon
            cboTipoBruciatore.BorderThickness = New Thickness(4)
            bErrori = True
        End If

        'Ubicazione Generatore
        If cboUbicazioneGeneratore.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare l' Ubicazione generatore!")
            cboUbicazioneGeneratore.BorderBrush = Brushes.Salmon
            cboUbicazioneGeneratore.BorderThickness = New Thickness(4)
            bErrori = True
        End If

        ' The fraction must be above 0 and at most 1; exactly 0 or anything above 1 fails.
        Pn = LoadNum(txtFrazionePerditeCaricoNullo.Text)
        If Pn = 0 Or Pn > 1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Frazione delle perdite a carico (potenza erogata) nullo attribuite al mantello)!")
            txtFrazionePerditeCaricoNullo.Background = Brushes.Salmon
            bErrori = True
        End If

        ' Powers and standby losses are rejected when exactly zero or above potMax = 99999.
        Pn = LoadNum(txtPotenzaTermicaUtile.Text)
        If Pn = 0 Or Pn > potMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica utile nominale!")
            txtPotenzaTermicaUtile.Background = Brushes.Salmon
            bErrori = True
        End If

        Pn = LoadNum(txtPotenzaUtileIntermedia.Text)
        If Pn = 0 Or Pn > potMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica utile intermedia!")
            txtPotenzaUtileIntermedia.Background = Brushes.Salmon
            bErrori = True
        Else
            ' Intermediate power may equal but not exceed nominal; the comparison is skipped when
            ' nominal is zero, since that case is already reported.
            If LoadNum(txtPotenzaTermicaUtile.Text) > 0 Then
                If Pn > LoadNum(txtPotenzaTermicaUtile.Text) Then
                    ucMsg.NuovoMessaggio(0, "La potenza termica utile intermedia non può essere maggiore della potenza termica utile nominale!")
                    txtPotenzaUtileIntermedia.Background = Brushes.Salmon
                    bErrori = True
                End If
            End If
        End If

        ' Efficiencies are accepted up to 200.
        Pn = LoadNum(txtRendPotenzaNominale.Text)
        If Pn = 0 Or Pn > 200 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento a potenza nominale!")
            txtRendPotenzaNominale.Background = Brushes.Salmon
            bErrori = True
        End If

        Pn = LoadNum(txtRendPotenzaIntermedia.Text)

        If Pn = 0 Or Pn > 200 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento alla potenza intermedia!")
            txtRendPotenzaIntermedia.Background = Brushes.Salmon
            bErrori = True
        End If

        Pn = LoadNum(txtPerditeCaricoNullo.Text)
        If Pn = 0 Or Pn > potMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per le Perdite a carico nullo!")
            txtPerditeCaricoNullo.Background = Brushes.Salmon
            bErrori = True
        End If

        ' Auxiliary powers may be zero, matching the zeros btnCalcPotAux leaves for unmatched
        ' combinations; only the cap is checked.
        Pn = LoadNum(txtPotAuxPn.Text)
        If Pn > potMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica degli ausiliari a pieno carico (potenza erogata)!")
            txtPotAuxPn.Background = Brushes.Salmon
            bErrori = True
        End If

        Pn = LoadNum(txtPotAuxPint.Text)
        If Pn > potMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica degli ausiliari a carico (potenza erogata) intermedio!")
            txtPotAuxPint.Background = Brushes.Salmon
            bErrori = True
        End If

        Pn = LoadNum(txtPotAuxPo.Text)
        If Pn > potMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica degli ausiliari a carico (potenza erogata) nullo!")
            txtPotAuxPo.Background = Brushes.Salmon
            bErrori = True
        End If

        Pn = LoadNum(txtFrazionePerditeCaricoNullo.Text)
        If Pn = 0 Or Pn > potMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Frazione delle perdite a carico (potenza erogata) nullo attribuite al mantello!")
            txtFrazionePerditeCaricoNullo.Background = Brushes.Salmon
            bErrori = True
        End If

        ' Sub-controls are validated only when the rest passes; with use 3 the ACS sub-control is
        ' checked only if the heating one passes. Each Applica returns True on success, hence the
        ' Not.
        If Not bErrori Then
            Select Case cboUtilizzo.SelectedIndex
                Case 0  'ACS
                    bErrori = Not ucTempAcquaACS.Applica()
                Case 1
                    bErrori = Not ucTempAcquaRisc.Applica()
                Case 2
                    bErrori = Not ucTempAcquaRisc.Applica()
                Case 3
                    bErrori = Not ucTempAcquaRisc.Applica()
                    If Not bErrori Then
                        bErrori = Not ucTempAcquaACS.Applica()
                    End If
            End Select
        End If


        Return bErrori
    End Function
    ''' <summary>
    ''' Writes the form as children of xNodeG in the layout caricaDati reads. Chilkat's NewChild
    ''' appends, so a node already holding these tags gets a second set. Codes are index + 1, the
    ''' subsystem code uses offset 4 for biomass and is left empty when nothing is selected, and
    ''' numeric text passes through ReplaceComma.
    ''' </summary>
    Private Sub SalvaXMLDirettiva(xNodeG As Xml)
        Dim xTA As Xml, xC As Xml, xCom As Xml
        Dim idxGen As Integer

        xNodeG.NewChild("Descrizione", txtDescrizione.Text)

        'UTILIZZO
        xTA = xNodeG.NewChild("Utilizzo", vbNullString)
        xTA.NewChild("Codice", (cboUtilizzo.SelectedIndex + 1).ToString)
        xTA.NewChild("Descrizione", cboUtilizzo.Text)

        'VETTORE ENERGETICO
        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)

        'SOTTOSISTEMA GENERAZIONE EDIFICIO RIFERIMENTO  
        xTA = xNodeG.NewChild("Sottosistema_Generazione_Riferimento", vbNullString)
        If bRichiestoGeneratoreBiomassa Then
            idxGen = 4
        Else
            idxGen = 1
        End If
        If cboTipoSottosistema.SelectedIndex > -1 Then
            xTA.NewChild("Codice", (cboTipoSottosistema.SelectedIndex + idxGen).ToString)
            xTA.NewChild("Descrizione", cboTipoSottosistema.Text)
        Else
            xTA.NewChild("Codice", vbNullString)
            xTA.NewChild("Descrizione", vbNullString)
        End If
        'GENERATORE AUTONOMO
        xTA = xNodeG.NewChild("Dati_Generali", vbNullString)

        'Tipo Generatore
        xC = xTA.NewChild("Tipo_Generatore_Per_Funzionamento", "")
        xC.NewChild("Codice", (cboTipoGeneratore.SelectedIndex + 1).ToString)
        xC.NewChild("Descrizione", cboTipoGeneratore.Text)

        'Tipo Bruciatore 
        xC = xTA.NewChild("Tipo_Bruciatore", "")
        xC.NewChild("Codice", (cboTipoBruciatore.SelectedIndex + 1).ToString)
        xC.NewChild("Descrizione", cboTipoBruciatore.Text)

        'Ubicazione del Generatore
        xC = xTA.NewChild("Ubicazione", "")
        xC.NewChild("Codice", (cboUbicazioneGeneratore.SelectedIndex + 1).ToString)
        xC.NewChild("Descrizione", cboUbicazioneGeneratore.Text)

        'Voce Temperature acqua
        xTA = xNodeG.NewChild("Temperature_Acqua", vbNullString)

        Select Case cboUtilizzo.SelectedIndex
            Case 0 'Acqua calda sanitaria
                xCom = xTA.NewChild("Acqua_Calda_Sanitaria", vbNullString)
                ucTempAcquaACS.Salva(xCom)

            Case 1  'Riscaldamento
                xCom = xTA.NewChild("Riscaldamento", vbNullString)
                ucTempAcquaRisc.Salva(xCom)

            Case 2  'Combinato
                xCom = xTA.NewChild("Combinato", vbNullString)
                ucTempAcquaRisc.Salva(xCom)

            Case 3  'Riscaldamento e ACS
                xCom = xTA.NewChild("Riscaldamento", vbNullString)
                ucTempAcquaRisc.Salva(xCom)
                xCom = xTA.NewChild("Acqua_Calda_Sanitaria", vbNullString)
                ucTempAcquaACS.Salva(xCom)

        End Select

        'XML GENERATORE
        xNodeG.NewChild("Potenza_Termica_Utile", ReplaceComma(txtPotenzaTermicaUtile.Text))
        xNodeG.NewChild("Rendimento_Pn", ReplaceComma(txtRendPotenzaNominale.Text))
        xNodeG.NewChild("Potenza_utile_Intermedia", ReplaceComma(txtPotenzaUtileIntermedia.Text))
        xNodeG.NewChild("Rendimento_Potenza_Intermedia", ReplaceComma(txtRendPotenzaIntermedia.Text))
        xNodeG.NewChild("Frazione_Perdite_Carico_Nullo", ReplaceComma(txtFrazionePerditeCaricoNullo.Text))
        xNodeG.NewChild("Perdite_Carico_Nullo", ReplaceComma(txtPerditeCaricoNullo.Text))
        xNodeG.NewChild("Potenza_Ausiliari_Potenza_Nominale", ReplaceComma(txtPotAuxPn.Text))
        xNodeG.NewChild("Potenza_Ausiliari_Potenza_Intermedia", ReplaceComma(txtPotAuxPint.Text))
        xNodeG.NewChild("Potenza_Ausiliari_Carico_Nullo", ReplaceComma(txtPotAuxPo.Text))

        xNodeG.NewChild("Circuito_Generazione", cboCircuitoGenerazione.Text)

        xTA = Nothing

    End Sub
    ''' <summary>
    ''' Writes only when Applica reports a valid form; otherwise nothing is added and the errors
    ''' appear through ucMsg and field highlighting.
    ''' </summary>
    Public Sub Salva(xmlGen As Xml)

        If Me.Applica() = True Then
            SalvaXMLDirettiva(xmlGen)
        End If

    End Sub

    ''' <summary>
    ''' True when the form is valid, inverting ValidateForm, which returns True on errors; it also
    ''' runs the sub-controls' checks and may fill in the subsystem.
    ''' </summary>
    Public Function Applica() As Boolean

        Dim ris As Boolean = False
        'Valido il form e se corretto salvo XML
        If Not ValidateForm() Then
            ris = True
        End If
        Return ris

    End Function

    ''' <summary>
    ''' Clears this form and both water-temperature sub-controls; resettaDati by itself only
    ''' reinitializes the heating one.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
        ucTempAcquaRisc.Azzera()
        ucTempAcquaACS.Azzera()
    End Sub

End Class
