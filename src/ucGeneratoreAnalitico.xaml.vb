Option Compare Text
Imports System.Windows.Media
Imports Chilkat

''' <summary>
''' Editor of a boiler computed with the analytical method (UNI/TS 11300-2 appendix B.3), for fossil
''' fuel and biomass generators. It writes the children that gAnaliticoB3 reads: the coded data
''' under Dati_Generali (each with Codice = list index + 1 and Descrizione), the test and loss
''' figures, the auxiliary powers, the condensing data, the manual load factors and the water
''' temperatures of ucTempAcqua.
''' </summary>
Public Class ucGeneratoreAnalitico
    ''' <summary>
    ''' Generator node this editor loads from and whose guid attribute goes to the description
    ''' uniqueness check. Set it before the control loads, since caricaDati runs only from the
    ''' Loaded handler.
    ''' </summary>
    Public xmlGenera As Xml
    ''' <summary>
    ''' Catalogue node read by importa. It is used only when bImporta is True.
    ''' </summary>
    Public xmlImportato As Xml
    ''' <summary>
    ''' Chooses which reference subsystem entries fill the combo, and the offset between combo index
    ''' and saved code.
    ''' </summary>
    Public bRichiestoGeneratoreBiomassa As Boolean
    ''' <summary>
    ''' When True, loading takes the import path, and xmlGenera is not read into the form.
    ''' </summary>
    Public bImporta As Boolean

    ''' <summary>
    ''' Description as it was loaded. The uniqueness check runs only when the text differs from it,
    ''' so after a reset or an import (both leave it empty) any non-empty description is checked.
    ''' </summary>
    Dim oldDesc As String

    ''' <summary>
    ''' The order matters. Combos are filled first, because both resetting and loading set
    ''' SelectedIndex against their items. The reset runs before loading, so fields absent from the
    ''' stored data come up blank rather than keeping earlier values.
    ''' </summary>
    Private Sub ucGeneratoreAnalitico_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()

        ' Import takes precedence. With bImporta True but no catalogue node, the form stays reset
        ' even if xmlGenera is set.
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
    ''' Index 0 is ACS, 1 heating, 2 combined, 3 heating plus ACS, as in ucGeneratoreDirettiva.
    ''' </summary>
    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged
        ' Index 1 (heating) and -1 fall to Case Else. Only case 3 shows both temperature controls;
        ' the others collapse the one they do not use.
        Select Case cboUtilizzo.SelectedIndex
            Case 0
                impostaTempAcqua(ucTempAcquaACS, "Temperatura dell'acqua allo scambiatore per ACS (UNI/TS 11300-2 A.3.2)", True, True)
                ucTempAcquaRisc.Visibility = Visibility.Collapsed
            Case 2
                impostaTempAcqua(ucTempAcquaRisc, "Temperatura dell'acqua per riscaldamento ed ACS (UNI/TS 11300-2 A.3.2)", True, False)
                ucTempAcquaACS.Visibility = Visibility.Collapsed
            Case 3
                impostaTempAcqua(ucTempAcquaRisc, "Temperatura dell'acqua per riscaldamento (UNI/TS 11300-2 A.3.2)", False, False)
                impostaTempAcqua(ucTempAcquaACS, "Temperatura dell'acqua per ACS (UNI/TS 11300-2 A.3.2)", True, True)
            Case Else
                impostaTempAcqua(ucTempAcquaRisc, "Temperatura dell'acqua per riscaldamento (UNI/TS 11300-2 A.3.2)", False, False)
                ucTempAcquaACS.Visibility = Visibility.Collapsed
        End Select
    End Sub

    ''' <summary>
    ''' The flags are assigned before Inizializza, so initialisation sees the manual and ACS
    ''' settings for this use rather than the previous ones.
    ''' </summary>
    Private Sub impostaTempAcqua(uc As ucTempAcqua, titolo As String, manuale As Boolean, acs As Boolean)
        uc.gboxTempAcqua.Header = titolo
        uc.Visibility = Visibility.Visible
        uc.bManuale = manuale
        uc.bControlliACS = acs
        uc.Inizializza()
    End Sub

    ''' <summary>
    ''' The lower heating value follows the fuel chosen for the condensing data.
    ''' </summary>
    Private Sub cboTipoCombustibile_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoCombustibile.SelectionChanged
        ' The guard matters because resetting the combo to -1 raises this event too.
        ' garrayPotereCalorificoInferiore is indexed with the same position as the fuel list, so
        ' the two arrays must stay aligned.
        If cboTipoCombustibile.SelectedIndex > -1 Then
            txtPCI.Text = garrayPotereCalorificoInferiore(cboTipoCombustibile.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' One handler for both check boxes and both directions, so the enabled state is always
    ''' recomputed from both boxes together.
    ''' </summary>
    Private Sub chkOpzioni_Changed(sender As Object, e As RoutedEventArgs) Handles chkCondensazione.Checked, chkCondensazione.Unchecked, chkFattoreCarico.Checked, chkFattoreCarico.Unchecked
        abilitaOpzioni()
    End Sub

    ''' <summary>
    ''' The condensing data and the monthly load factors can be typed only when their box is ticked.
    ''' </summary>
    Private Sub abilitaOpzioni()
        ' Disabling does not clear the text. Values typed earlier stay in the boxes and are still
        ' written by SalvaXMLAnalitico, which saves every field in elencoNumerici.
        For Each c As Control In New Control() {cboTipoCombustibile, txtDtFumiPn, txtDtFumiPmin, txtO2, txtO2Min, txtUmiditaAria, txtUmiditaFumi, txtPCI, txtVolumeAria, txtVolumeFumi, txtVaporAcqua}
            c.IsEnabled = (chkCondensazione.IsChecked = True)
        Next
        txtFattoreCarico.IsEnabled = (chkFattoreCarico.IsChecked = True)
    End Sub

    ''' <summary>
    ''' Digits pass through as typed. A '.' or ',' is swallowed and replaced by separatoreDecimale
    ''' at the selection, with the caret moved after it. Every other character, including '-', is
    ''' blocked, so negative values cannot be typed.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If (Char.IsNumber(e.Text, 0)) = True Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim t As TextBox = sender
            t.SelectedText = separatoreDecimale
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The coded data: the combo, the tag it is saved under and its list. The calculation searches
    ''' each tag and reads its Codice, so every one is always written.
    ''' </summary>
    Private Function elencoCodificati() As List(Of Tuple(Of ComboBox, String, Object()))
        ' The list order is the order of the children under Dati_Generali and the order of
        ' loading. Each combo is filled from its array in sequence, so a saved Codice of n means
        ' array entry n-1, and an unselected combo is saved as 0.
        Return New List(Of Tuple(Of ComboBox, String, Object())) From {
            Tuple.Create(cboTipologia, "Tipologia", garrayTipologiaGeneratore),
            Tuple.Create(cboUbicazione, "Ubicazione", garrayUbicazioneGeneratoreAnalitico),
            Tuple.Create(cboCircolazione, "Circolazione_Acqua_In_Caldaia", garrayCircolazioneAcquaInCaldaia),
            Tuple.Create(cboTipoFunzionamento, "Tipo_Generatore_Per_Funzionamento", garrayTipoGeneratorePerFunzionamento),
            Tuple.Create(cboSistemaModulare, "Sistema_Modulare", garraySistemaModulare),
            Tuple.Create(cboOrigineDati, "Origine_Dati_Prova", garrayOrigineDati),
            Tuple.Create(cboTipoCaldaia, "Tipo_Caldaia", garrayTipoCaldaia),
            Tuple.Create(cboTipoIsolamento, "Tipo_Isolamento", garrayTipoIsolamento),
            Tuple.Create(cboTipoBruciatore, "Tipo_Bruciatore", garrayTipoBruciatoreAnalitico),
            Tuple.Create(cboAltezzaCamino, "Altezza_Camino", garrayAltezzaCamino),
            Tuple.Create(cboTipoApparecchio, "Tipo_Apparecchio", garrayTipoApparecchio),
            Tuple.Create(cboModulazione, "Modulazione", garrayModulazione),
            Tuple.Create(cboProspettoB19, "Generatore_ProspettoB19", garrayPropettoB19),
            Tuple.Create(cboProspettoB20, "TipoGeneratore_ProspettoB20", garrayPropettoB20),
            Tuple.Create(cboProspettoB21, "TipoVentilatore_ProspettoB21", garrayPropettoB21),
            Tuple.Create(cboOrigineAux, "Origine_Dati_Energia_Ausiliaria", garrayOrigineDati),
            Tuple.Create(cboTipoCombustibile, "Tipo_Combustibile", garrayTipoCombustibileCondensazione)}
    End Function

    ''' <summary>
    ''' The numeric data: the text box and the tag it is saved under.
    ''' </summary>
    Private Function elencoNumerici() As List(Of Tuple(Of TextBox, String))
        ' These tags are written directly under the generator node, not under Dati_Generali.
        ' Numero_Moduli is in the list, so it is saved by the loop and then reformatted separately
        ' when loaded.
        Return New List(Of Tuple(Of TextBox, String)) From {
            Tuple.Create(txtNumeroModuli, "Numero_Moduli"),
            Tuple.Create(txtPotenzaFocolare, "Potenza_Termica_Focolare"),
            Tuple.Create(txtPotenzaRiferimento, "Potenza_Termica_Riferimento"),
            Tuple.Create(txtPotenzaFocolareMin, "PcnMin"),
            Tuple.Create(txtRendPn, "Rendimento_Pn"),
            Tuple.Create(txtRendPmin, "Rendimento_Pmin"),
            Tuple.Create(txtP1chon, "P1chon"),
            Tuple.Create(txtP1chonmin, "P1chonmin"),
            Tuple.Create(txtP1choff, "P1choff"),
            Tuple.Create(txtP1gnenv, "P1gnenv"),
            Tuple.Create(txtTempAmbienteTest, "Temperatura_Ambiente_Test"),
            Tuple.Create(txtTempGeneratoreTest, "Temperatura_Generatore_Test"),
            Tuple.Create(txtWbr, "Wbr"),
            Tuple.Create(txtWbrmin, "Wbrmin"),
            Tuple.Create(txtWaf, "Waf"),
            Tuple.Create(txtDtFumiPn, "Differenza_Temperatura_Fumi_Acqua_Pn"),
            Tuple.Create(txtDtFumiPmin, "Differenza_Temperatura_Fumi_Acqua_Pmin"),
            Tuple.Create(txtO2, "O2fldry"),
            Tuple.Create(txtO2Min, "O2fldryMin"),
            Tuple.Create(txtUmiditaAria, "Umidita_Aria"),
            Tuple.Create(txtUmiditaFumi, "Umidita_Fumi"),
            Tuple.Create(txtPCI, "Potere_Calorifico_Inferiore"),
            Tuple.Create(txtVolumeAria, "Volume_Aria_Stechiometrica"),
            Tuple.Create(txtVolumeFumi, "Volume_Stechiometrico_Fumi_Secchi"),
            Tuple.Create(txtVaporAcqua, "Produzione_Stechiometrica_Vapor_Acqua")}
    End Function

    ''' <summary>
    ''' Every combo is cleared before filling, so a second Loaded does not duplicate entries.
    ''' </summary>
    Private Sub popolaCombo()
        ' As in ucGeneratoreDirettiva: entries 0 to 2 of the reference subsystems for fossil fuel,
        ' 3 and 4 for biomass.
        Dim idxDa, idxA As Integer
        ' Fossil shows global entries 0 to 2 and biomass 3 to 4. Biomass combo index 1 is global
        ' entry 4, which is saved as code 5.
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

        cboUtilizzo.Items.Clear()
        For i As Integer = 0 To 3
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(i))
        Next

        For Each c In elencoCodificati()
            c.Item1.Items.Clear()
            ' UBound gives the last index, so every array entry is added. An empty array adds
            ' none.
            For i As Integer = 0 To UBound(c.Item3)
                c.Item1.Items.Add(c.Item3(i))
            Next
        Next

        popolaComboVettore(cboVettoreEnergetico)
    End Sub

    ''' <summary>
    ''' Setting IsChecked to a value it already has raises no event, so abilitaOpzioni is called
    ''' explicitly. Without it, the condensing fields would keep whatever enabled state they had
    ''' before.
    ''' </summary>
    Private Sub resettaDati()
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
        cboTipoSottosistema.SelectedIndex = -1
        For Each c In elencoCodificati()
            c.Item1.SelectedIndex = -1
        Next
        For Each t In elencoNumerici()
            t.Item1.Text = ""
        Next
        ' Set after the loop cleared it, so a new generator defaults to one module.
        txtNumeroModuli.Text = "1"
        chkCondensazione.IsChecked = False
        chkFattoreCarico.IsChecked = False
        txtFattoreCarico.Text = ""
        abilitaOpzioni()

        ' Runs last so the heating control gets the generic title and the ACS control is hidden,
        ' whatever the use combo's handler did while being cleared.
        impostaTempAcqua(ucTempAcquaRisc, "Temperatura dell'acqua (UNI/TS 11300-2 A.3.2)", False, False)
        ucTempAcquaACS.Visibility = Visibility.Collapsed
    End Sub

    Private Sub caricaDati()
        Dim xNode As Xml = xmlGenera
        ' A generator node with no children leaves the form in its reset state.
        If xNode.NumChildren = 0 Then Exit Sub

        oldDesc = XMLValueFromPath(xNode, "Descrizione")
        txtDescrizione.Text = oldDesc
        ' Service first: its handler initialises the temperature controls, which are loaded below.
        cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xNode, "Utilizzo|Codice")) - 1
        ' The inverse of the save offset. Fossil code 2 gives index 1, biomass code 4 gives index
        ' 0.
        cboTipoSottosistema.SelectedIndex = LoadNum(XMLValueFromPath(xNode, "Sottosistema_Generazione_Riferimento|Codice")) - If(bRichiestoGeneratoreBiomassa, 4, 1)
        ' Selects by the stored description, not by a code.
        cboVettoreEnergetico.SelectedItem = XMLValueFromPath(xNode, "Vettore_Energetico|Tipo_Combustibile|Descrizione")

        ' The combos are set before the numbers: the fuel combo fills in its default heating
        ' value, which the stored one then replaces.
        Dim xDati As Xml = xNode.GetChildWithTag("Dati_Generali")
        For Each c In elencoCodificati()
            ' A saved Codice of 0 (nothing chosen) gives -1 and leaves the combo empty. Setting
            ' the fuel combo here also triggers its default heating value.
            c.Item1.SelectedIndex = LoadNum(XMLValueFromPath(xDati, c.Item2 & "|Codice")) - 1
        Next
        For Each t In elencoNumerici()
            ' F2 uses the current culture, so a stored 12.5 shows as 12.50 with the local decimal
            ' separator.
            t.Item1.Text = LoadNum(xNode.GetChildContent(t.Item2)).ToString("F2")
        Next
        ' N00 means no decimals, so 3 shows as 3 instead of the 3.00 written by the loop above.
        txtNumeroModuli.Text = LoadNum(xNode.GetChildContent("Numero_Moduli")).ToString("N00")
        ' Save writes 1 or 0, so any non-zero value ticks the box.
        chkCondensazione.IsChecked = LoadNum(xNode.GetChildContent("Funzionamento_In_Condensazione")) <> 0

        Dim xFc As Xml = xNode.GetChildWithTag("Fattore_Carico_Impostato")
        ' Option Compare Text makes this match case-insensitive.
        chkFattoreCarico.IsChecked = (XMLValueFromPath(xNode, "Fattore_Carico_Impostato") = "True")
        ' Attributes are read in document order, not by name. Mese1 to Mese12 become one text such
        ' as 0.5;0.6;…, the form that validation and save split on ';'.
        If xFc IsNot Nothing AndAlso xFc.NumAttributes > 0 Then
            Dim valori As New List(Of String)
            For i As Integer = 0 To xFc.NumAttributes - 1
                valori.Add(xFc.GetAttributeValue(i))
            Next
            txtFattoreCarico.Text = String.Join(";", valori)
        End If

        ' cboUtilizzo was set at the top, so its handler has already shown the matching controls.
        ' The tag chosen for each index matches what SalvaXMLAnalitico writes.
        Dim xTempAcqua As Xml = xNode.GetChildWithTag("Temperature_Acqua")
        Select Case cboUtilizzo.SelectedIndex
            Case 0
                ucTempAcquaACS.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Acqua_Calda_Sanitaria")
                ucTempAcquaACS.CaricaDati()
            Case 1
                ucTempAcquaRisc.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Riscaldamento")
                ucTempAcquaRisc.CaricaDati()
            Case 2
                ucTempAcquaRisc.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Combinato")
                ucTempAcquaRisc.CaricaDati()
            Case 3
                ucTempAcquaRisc.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Riscaldamento")
                ucTempAcquaACS.xmlTempAcqua = XMLPointerToPath(xTempAcqua, "Acqua_Calda_Sanitaria")
                ucTempAcquaRisc.CaricaDati()
                ucTempAcquaACS.CaricaDati()
        End Select
    End Sub

    ''' <summary>
    ''' Takes from the catalogue the data it shares with the directive method: description, full-load
    ''' efficiency and burner power (given in W, stored in kW).
    ''' </summary>
    Private Sub importa()
        ' Only three fields are filled; everything else stays as resettaDati left it.
        Dim xNode As Xml = xmlImportato
        txtDescrizione.Text = XMLValueFromPath(xNode, "Descrizione")
        ' Commas are turned into points before LoadNum parses the catalogue text.
        txtRendPn.Text = LoadNum(Replace(XMLValueFromPath(xNode, "RendimentoPotenzaNominale"), ",", "."))
        ' Dividing by 1000 converts W to kW, so 150 becomes 0.15.
        txtWbr.Text = LoadNum(Replace(XMLValueFromPath(xNode, "AusiliariPienoCarico"), ",", ".")) / 1000
    End Sub

    ''' <summary>
    ''' Returns True if any check failed, like the sibling editors.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bErrori As Boolean = False
        ' Messages and highlights are cleared first, so fields corrected since the last check no
        ' longer show as invalid.
        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtFattoreCarico.Background = Brushes.White
        For Each t In elencoNumerici()
            t.Item1.Background = Brushes.White
        Next
        ' Only these seven combos are required. The other coded combos may stay empty and are
        ' saved with Codice 0.
        For Each c As ComboBox In {cboUtilizzo, cboVettoreEnergetico, cboTipoSottosistema, cboTipologia, cboUbicazione, cboCircolazione, cboTipoFunzionamento}
            c.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
            c.ClearValue(Control.BorderThicknessProperty)
        Next

        ' Every check runs even after one fails, so all faults are reported in a single pass.
        If DescrizioneNonValida(txtDescrizione, oldDesc, xmlGenera) Then bErrori = True
        If ComboVuota(cboUtilizzo, "Indicare il Servizio!") Then bErrori = True
        If ComboVuota(cboVettoreEnergetico, "Indicare il Vettore energetico!") Then bErrori = True
        If ComboVuota(cboTipoSottosistema, "Indicare il Sottosistema di generazione edificio di riferimento!") Then bErrori = True
        If ComboVuota(cboTipologia, "Indicare la Tipologia del generatore!") Then bErrori = True
        If ComboVuota(cboUbicazione, "Indicare l'Ubicazione del generatore!") Then bErrori = True
        If ComboVuota(cboCircolazione, "Indicare la Circolazione dell'acqua in caldaia!") Then bErrori = True
        If ComboVuota(cboTipoFunzionamento, "Indicare il Tipo di generatore per funzionamento!") Then bErrori = True

        ' Accepted ranges are above 0 up to 99999 for burner power, and above 0 up to 200 for
        ' efficiency. For example, 105 passes and 0 fails.
        If LoadNum(txtPotenzaFocolare.Text) <= 0 Or LoadNum(txtPotenzaFocolare.Text) > 99999 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica al focolare!")
            txtPotenzaFocolare.Background = Brushes.Salmon
            bErrori = True
        End If
        If LoadNum(txtRendPn.Text) <= 0 Or LoadNum(txtRendPn.Text) > 200 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Rendimento a potenza nominale!")
            txtRendPn.Background = Brushes.Salmon
            bErrori = True
        End If
        ' Of the condensing data, only the flue-water difference at nominal power is checked.
        If chkCondensazione.IsChecked Then
            If LoadNum(txtDtFumiPn.Text) <= 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Differenza di temperatura fumi-acqua a potenza nominale!")
                txtDtFumiPn.Background = Brushes.Salmon
                bErrori = True
            End If
        End If
        ' Split counts pieces, so twelve values need exactly eleven semicolons. A trailing ';'
        ' gives 13 pieces and fails, and an empty box gives one piece and fails.
        If chkFattoreCarico.IsChecked AndAlso Split(txtFattoreCarico.Text, ";").Length <> 12 Then
            ucMsg.NuovoMessaggio(0, "Inserire i 12 Fattori di carico mensili separati da ';'!")
            txtFattoreCarico.Background = Brushes.Salmon
            bErrori = True
        End If

        ' The temperature controls are validated only when every other field passed.
        If Not bErrori Then
            ' For case 3 the ACS control is validated only when the heating one passes. Index -1
            ' cannot reach this point, because an empty use combo already set bErrori.
            Select Case cboUtilizzo.SelectedIndex
                Case 0
                    bErrori = Not ucTempAcquaACS.Applica()
                Case 1, 2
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
    ''' Marks an empty combo and reports it; the generator editors share it.
    ''' </summary>
    Friend Shared Function ComboVuota(cbo As ComboBox, messaggio As String) As Boolean
        ' The caller resets the border beforehand; this only marks the failure.
        If cbo.SelectedIndex > -1 Then Return False
        ucMsg.NuovoMessaggio(0, messaggio)
        cbo.BorderBrush = Brushes.Salmon
        cbo.BorderThickness = New Thickness(4)
        Return True
    End Function

    ''' <summary>
    ''' Marks an empty description, or a changed one another generator has, and reports it.
    ''' </summary>
    Friend Shared Function DescrizioneNonValida(txt As TextBox, oldDesc As String, xmlGenera As Xml) As Boolean
        Dim isError As Boolean = False
        ' Emptiness is tested on the trimmed text, but the change test below compares the raw
        ' text, so adding a space to the old description triggers the uniqueness check.
        Dim strDescrizione As String = Trim(txt.Text)
        If strDescrizione = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txt.Background = Brushes.Salmon
            isError = True
        End If
        If oldDesc <> txt.Text Then
            ' Passes the trimmed description with the guid attribute of xmlGenera.
            If xml_check_descrizioneGenerazione(strDescrizione, xmlGenera.GetAttrValue("guid")) = False Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txt.Background = Brushes.Salmon
                isError = True
            End If
        End If
        Return isError
    End Function

    ''' <summary>
    ''' Appends children and removes none, so the caller must pass an empty node. The order of
    ''' children follows the statements below.
    ''' </summary>
    Private Sub SalvaXMLAnalitico(xNodeG As Xml)
        Dim xTA As Xml, xC As Xml, xCom As Xml

        xNodeG.NewChild("Descrizione", txtDescrizione.Text)

        xTA = xNodeG.NewChild("Utilizzo", vbNullString)
        ' Codes are 1-based, matching caricaDati subtracting 1.
        xTA.NewChild("Codice", (cboUtilizzo.SelectedIndex + 1).ToString)
        xTA.NewChild("Descrizione", cboUtilizzo.Text)

        ' Dati_Generali comes before Vettore_Energetico: the calculation finds the coded data by
        ' searching the tag, and Vettore_Energetico holds a Tipo_Combustibile of its own.
        xTA = xNodeG.NewChild("Dati_Generali", vbNullString)
        For Each c In elencoCodificati()
            xC = xTA.NewChild(c.Item2, "")
            xC.NewChild("Codice", (c.Item1.SelectedIndex + 1).ToString)
            xC.NewChild("Descrizione", c.Item1.Text)
        Next

        ' The energy carrier is written by a shared helper from the combo text, and read back by
        ' description in caricaDati.
        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)

        ' The stored code is the 1-based index in the global array, as in ucGeneratoreDirettiva.
        xTA = xNodeG.NewChild("Sottosistema_Generazione_Riferimento", vbNullString)
        ' Through Salva this always holds, since validation requires a subsystem. The empty branch
        ' is reached only by calling this method directly.
        If cboTipoSottosistema.SelectedIndex > -1 Then
            ' Fossil index 2 saves code 3. Biomass index 0 saves code 4.
            xTA.NewChild("Codice", (cboTipoSottosistema.SelectedIndex + If(bRichiestoGeneratoreBiomassa, 4, 1)).ToString)
            xTA.NewChild("Descrizione", cboTipoSottosistema.Text)
        Else
            xTA.NewChild("Codice", vbNullString)
            xTA.NewChild("Descrizione", vbNullString)
        End If

        xTA = xNodeG.NewChild("Temperature_Acqua", vbNullString)
        ' Uses the same tag for each service index as caricaDati reads. Case 3 writes both
        ' sections, heating first.
        Select Case cboUtilizzo.SelectedIndex
            Case 0
                xCom = xTA.NewChild("Acqua_Calda_Sanitaria", vbNullString)
                ucTempAcquaACS.Salva(xCom)
            Case 1
                xCom = xTA.NewChild("Riscaldamento", vbNullString)
                ucTempAcquaRisc.Salva(xCom)
            Case 2
                xCom = xTA.NewChild("Combinato", vbNullString)
                ucTempAcquaRisc.Salva(xCom)
            Case 3
                xCom = xTA.NewChild("Riscaldamento", vbNullString)
                ucTempAcquaRisc.Salva(xCom)
                xCom = xTA.NewChild("Acqua_Calda_Sanitaria", vbNullString)
                ucTempAcquaACS.Salva(xCom)
        End Select

        ' Each text goes through ReplaceComma before writing, including disabled condensing
        ' fields.
        For Each t In elencoNumerici()
            xNodeG.NewChild(t.Item2, ReplaceComma(t.Item1.Text))
        Next
        ' Written as 1 or 0, which caricaDati reads back with LoadNum <> 0.
        xNodeG.NewChild("Funzionamento_In_Condensazione", IIf(chkCondensazione.IsChecked, "1", "0"))

        ' The twelve monthly load factors are the attributes of this tag, read by position.
        xC = xNodeG.NewChild("Fattore_Carico_Impostato", IIf(chkFattoreCarico.IsChecked, "True", "False"))
        If chkFattoreCarico.IsChecked Then
            ' Each piece is trimmed and stored as Mese1, Mese2 and so on, in order. After
            ' validation there are exactly twelve.
            Dim valori() As String = Split(txtFattoreCarico.Text, ";")
            For i As Integer = 0 To UBound(valori)
                xC.AddAttribute("Mese" & (i + 1).ToString, ReplaceComma(Trim(valori(i))))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Nothing is written when validation fails. Because this is a Sub, the caller learns the
    ''' outcome only by calling Applica, which reruns the checks and their messages.
    ''' </summary>
    Public Sub Salva(xmlGen As Xml)
        If Me.Applica() = True Then
            SalvaXMLAnalitico(xmlGen)
        End If
    End Sub

    ''' <summary>
    ''' True when the form is valid.
    ''' </summary>
    Public Function Applica() As Boolean
        ' ValidateForm returns True on error, so the result is inverted here.
        Return Not ValidateForm()
    End Function

    ''' <summary>
    ''' Clears the form and both temperature controls. xmlGenera is kept, so its guid is still used
    ''' for the uniqueness check on the next save.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
        ucTempAcquaRisc.Azzera()
        ucTempAcquaACS.Azzera()
    End Sub

End Class
