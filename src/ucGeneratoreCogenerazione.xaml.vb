Option Compare Text
Imports System.Windows.Media

''' <summary>
''' Editor of a cogeneration unit (Sottosistema with Tipo code 6). It writes the children that
''' gCogenerazione reads: Utilizzo, Vettore_Energetico, Metodo_Di_Calcolo, Tipologia_Motore_Primo,
''' nominal powers and efficiencies, Minimo_Tecnico, Potenza_Ausiliari_Indipendenti, Numero_Moduli,
''' water temperatures, Accumulo/Volume_Accumulo, Profilo_Di_Carico_Mensile and Circuito_Generazione.
''' </summary>
Public Class ucGeneratoreCogenerazione
    ''' <summary>
    ''' The Sottosistema node being edited, set by the caller before Loaded. caricaDati reads it,
    ''' and ValidateForm passes it to DescrizioneNonValida.
    ''' </summary>
    Public xmlGenera As Chilkat.Xml
    ''' <summary>
    ''' Descrizione as it was loaded; empty for a new unit. It is passed with xmlGenera to
    ''' DescrizioneNonValida.
    ''' </summary>
    Dim oldDesc As String
    ''' <summary>
    ''' The load-profile data read from the project, written back unchanged on save. A new unit gets
    ''' the normalized performance curves of its prime-mover type.
    ''' </summary>
    Dim xmlProfilo As Chilkat.Xml

    ''' <summary>
    ''' Combos are filled before the reset because resettaDati selects index 0 of cboMetodoCalcolo,
    ''' which needs items. The load runs after the reset, so a node with no children leaves the
    ''' reset defaults in place.
    ''' </summary>
    Private Sub ucGeneratoreCogenerazione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()
        If xmlGenera IsNot Nothing Then caricaDati()
    End Sub

    Private Sub btnRefreshCircuitoGenerazione_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshCircuitoGenerazione.Click
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
    End Sub

    Private Sub chkAccumulo_Changed(sender As Object, e As RoutedEventArgs) Handles chkAccumulo.Checked, chkAccumulo.Unchecked
        ' The volume box follows the check box. This handler also runs when caricaDati sets
        ' IsChecked from False to True, which enables the field on load.
        txtVolumeAccumulo.IsEnabled = chkAccumulo.IsChecked
    End Sub

    ''' <summary>
    ''' Digits pass through. A typed period or comma is swallowed and replaced by separatoreDecimale
    ''' at the caret or over the selection, so either key gives the same separator. Any other
    ''' character, including a minus sign, is refused, so negative values cannot be typed.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txtInput As TextBox = sender
            txtInput.SelectedText = separatoreDecimale
            ' The caret moves to the end of the inserted separator; otherwise it would stay before
            ' it.
            txtInput.CaretIndex = txtInput.SelectionStart + txtInput.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub popolaCombo()
        ' Index + 1 is stored as Utilizzo|Codice, read as bit flags by the calculation.
        cboUtilizzo.Items.Clear()
        For n As Integer = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(n))
        Next
        cboMetodoCalcolo.Items.Clear()
        For n As Integer = 0 To UBound(gArrayMetodoCalcoloCogenerazione)
            cboMetodoCalcolo.Items.Add(gArrayMetodoCalcoloCogenerazione(n))
        Next
        cboTipologiaMotore.Items.Clear()
        For n As Integer = 0 To UBound(gArrayTipologiaMotorePrimo)
            cboTipologiaMotore.Items.Add(gArrayTipologiaMotorePrimo(n))
        Next
        ' The circuit list comes from the project, so it is rebuilt here and again when the
        ' refresh button is pressed.
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        mFunctionXml.popolaComboVettore(cboVettoreEnergetico)
    End Sub

    Private Sub resettaDati()
        oldDesc = ""
        ' Dropping the kept profile makes the next save of a cleared form write the default
        ' normalized-curves profile.
        xmlProfilo = Nothing
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
        ' A new unit starts on the first calculation method and one module, unlike the other
        ' combos, which start with nothing selected.
        cboMetodoCalcolo.SelectedIndex = 0
        cboTipologiaMotore.SelectedIndex = -1
        txtPotenzaTermica.Text = ""
        txtPotenzaElettrica.Text = ""
        txtRendTermico.Text = ""
        txtRendElettrico.Text = ""
        txtMinimoTecnico.Text = ""
        txtPotenzaAusiliari.Text = ""
        txtNumeroModuli.Text = "1"
        txtTempIngresso.Text = ""
        txtTempUscita.Text = ""
        chkAccumulo.IsChecked = False
        txtVolumeAccumulo.Text = ""
        ' Set explicitly because the Unchecked handler does not fire when the box is already
        ' unchecked.
        txtVolumeAccumulo.IsEnabled = False
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        ' The circuit combo is refreshed before its first entry is selected, so the selection
        ' refers to the current list.
        cboCircuitoGenerazione.SelectedIndex = 0
    End Sub

    Private Sub caricaDati()
        ' A node without children is a new unit, and the reset defaults stay.
        If xmlGenera.NumChildren = 0 Then Exit Sub
        oldDesc = XMLValueFromPath(xmlGenera, "Descrizione")
        txtDescrizione.Text = oldDesc
        ' Stored codes are 1-based and combo indexes are 0-based. For example, Codice 2 selects
        ' index 1, the reverse of the + 1 in SalvaXMLCogenerazione.
        cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xmlGenera, "Utilizzo|Codice")) - 1
        ' The energy carrier is matched by its description text, so the stored text must equal one
        ' of the combo items.
        cboVettoreEnergetico.SelectedItem = XMLValueFromPath(xmlGenera, "Vettore_Energetico|Tipo_Combustibile|Descrizione")
        cboMetodoCalcolo.SelectedIndex = LoadNum(XMLValueFromPath(xmlGenera, "Metodo_Di_Calcolo|Codice")) - 1
        cboTipologiaMotore.SelectedIndex = LoadNum(XMLValueFromPath(xmlGenera, "Tipologia_Motore_Primo|Codice")) - 1
        txtPotenzaTermica.Text = LoadNum(XMLValueFromPath(xmlGenera, "Potenza_Termica_Nominale")).ToString("F2")
        txtPotenzaElettrica.Text = LoadNum(XMLValueFromPath(xmlGenera, "Potenza_Elettrica_Nominale")).ToString("F2")
        txtRendTermico.Text = LoadNum(XMLValueFromPath(xmlGenera, "Rendimento_Termico_Nominale")).ToString("N03")
        txtRendElettrico.Text = LoadNum(XMLValueFromPath(xmlGenera, "Rendimento_Elettrico_Nominale")).ToString("N03")
        txtMinimoTecnico.Text = LoadNum(XMLValueFromPath(xmlGenera, "Minimo_Tecnico")).ToString("N02")
        txtPotenzaAusiliari.Text = LoadNum(XMLValueFromPath(xmlGenera, "Potenza_Ausiliari_Indipendenti")).ToString("F2")
        txtNumeroModuli.Text = LoadNum(XMLValueFromPath(xmlGenera, "Numero_Moduli")).ToString("N00")
        txtTempIngresso.Text = LoadNum(XMLValueFromPath(xmlGenera, "Temperatura_Acqua_Ingresso")).ToString("N02")
        txtTempUscita.Text = LoadNum(XMLValueFromPath(xmlGenera, "Temperatura_Acqua_Uscita")).ToString("N02")
        Dim sAccumulo As String = XMLValueFromPath(xmlGenera, "Accumulo")
        ' Any value other than empty or "(assente)" counts as storage present. Option Compare Text
        ' makes this comparison case-insensitive.
        chkAccumulo.IsChecked = (sAccumulo <> "" And sAccumulo <> "(assente)")
        txtVolumeAccumulo.Text = LoadNum(XMLValueFromPath(xmlGenera, "Volume_Accumulo")).ToString("F2")
        cboCircuitoGenerazione.SelectedValue = XMLValueFromPath(xmlGenera, "Circuito_Generazione")
        ' The profile is not edited here. It is copied through its XML text into a separate
        ' document, so it can be written back on save.
        Dim xP As Chilkat.Xml = xmlGenera.FindChild("Profilo_Di_Carico_Mensile")
        If xP IsNot Nothing Then
            xmlProfilo = New Chilkat.Xml
            xmlProfilo.LoadXml(xP.GetXml)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a check failed, like the sibling editors.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim isError As Boolean = False
        ucMsg.CancellaMessaggi()
        ' Highlights are cleared first, so only failures of this run stay marked.
        For Each t As TextBox In {txtDescrizione, txtPotenzaTermica, txtPotenzaElettrica, txtRendTermico, txtRendElettrico, txtMinimoTecnico, txtVolumeAccumulo}
            t.Background = Brushes.White
        Next
        For Each c As ComboBox In {cboUtilizzo, cboVettoreEnergetico, cboMetodoCalcolo, cboTipologiaMotore}
            c.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
            c.ClearValue(Control.BorderThicknessProperty)
        Next

        ' Every check runs without an early exit, so all errors are reported together in ucMsg.
        If ucGeneratoreAnalitico.DescrizioneNonValida(txtDescrizione, oldDesc, xmlGenera) Then isError = True
        If ucGeneratoreAnalitico.ComboVuota(cboUtilizzo, "Indicare il Servizio!") Then isError = True
        If ucGeneratoreAnalitico.ComboVuota(cboVettoreEnergetico, "Indicare il Vettore energetico!") Then isError = True
        If ucGeneratoreAnalitico.ComboVuota(cboMetodoCalcolo, "Indicare il Metodo di calcolo!") Then isError = True
        If ucGeneratoreAnalitico.ComboVuota(cboTipologiaMotore, "Indicare la Tipologia del motore primo!") Then isError = True
        If ValoreNonValido(txtPotenzaTermica, 0, 99999, "Inserire un valore valido per la Potenza termica nominale!") Then isError = True
        If ValoreNonValido(txtPotenzaElettrica, 0, 99999, "Inserire un valore valido per la Potenza elettrica nominale!") Then isError = True
        ' Efficiencies are fractions in the range above 0 up to 1. For example, 0.85 passes, while
        ' 85 or 0 fails.
        If ValoreNonValido(txtRendTermico, 0, 1, "Inserire un valore valido per il Rendimento termico nominale!") Then isError = True
        If ValoreNonValido(txtRendElettrico, 0, 1, "Inserire un valore valido per il Rendimento elettrico nominale!") Then isError = True
        ' Unlike ValoreNonValido, both ends are inclusive here, so a Minimo tecnico of 0 or 100 is
        ' accepted.
        If LoadNum(txtMinimoTecnico.Text) < 0 Or LoadNum(txtMinimoTecnico.Text) > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Minimo tecnico!")
            txtMinimoTecnico.Background = Brushes.Salmon
            isError = True
        End If
        ' The volume is checked only when storage is present; otherwise the save writes "0"
        ' regardless of the text.
        If chkAccumulo.IsChecked Then
            If ValoreNonValido(txtVolumeAccumulo, 0, 99999, "Inserire un valore valido per il Volume dell'accumulo!") Then isError = True
        End If
        Return isError
    End Function

    ''' <summary>
    ''' Marks a value that is not above minimo or is above massimo, and reports it.
    ''' </summary>
    Private Function ValoreNonValido(txt As TextBox, minimo As Double, massimo As Double, messaggio As String) As Boolean
        ' With minimo 0 and massimo 1: 0 fails, 0.5 passes, 1 passes, and 1.2 fails.
        Dim v As Double = LoadNum(txt.Text)
        If v > minimo And v <= massimo Then Return False
        ucMsg.NuovoMessaggio(0, messaggio)
        txt.Background = Brushes.Salmon
        Return True
    End Function

    ''' <summary>
    ''' Appends every child with NewChild and leaves any existing children of xNodeG in place.
    ''' Numeric text goes through ReplaceComma before storing and is read back with LoadNum.
    ''' </summary>
    Private Sub SalvaXMLCogenerazione(xNodeG As Chilkat.Xml)
        Dim NodoFiglio As Chilkat.Xml
        xNodeG.NewChild("Descrizione", txtDescrizione.Text)
        NodoFiglio = xNodeG.NewChild("Utilizzo", Nothing)
        ' Codice is the 1-based position in the combo; caricaDati subtracts 1 to restore the
        ' selection.
        NodoFiglio.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
        NodoFiglio.NewChild("Descrizione", cboUtilizzo.Text)
        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)
        NodoFiglio = xNodeG.NewChild("Metodo_Di_Calcolo", Nothing)
        NodoFiglio.NewChild("Codice", cboMetodoCalcolo.SelectedIndex + 1)
        NodoFiglio.NewChild("Descrizione", cboMetodoCalcolo.Text)
        NodoFiglio = xNodeG.NewChild("Tipologia_Motore_Primo", Nothing)
        NodoFiglio.NewChild("Codice", cboTipologiaMotore.SelectedIndex + 1)
        NodoFiglio.NewChild("Descrizione", cboTipologiaMotore.Text)
        xNodeG.NewChild("Potenza_Termica_Nominale", ReplaceComma(txtPotenzaTermica.Text))
        xNodeG.NewChild("Potenza_Elettrica_Nominale", ReplaceComma(txtPotenzaElettrica.Text))
        xNodeG.NewChild("Rendimento_Termico_Nominale", ReplaceComma(txtRendTermico.Text))
        xNodeG.NewChild("Rendimento_Elettrico_Nominale", ReplaceComma(txtRendElettrico.Text))
        xNodeG.NewChild("Minimo_Tecnico", ReplaceComma(txtMinimoTecnico.Text))
        xNodeG.NewChild("Potenza_Ausiliari_Indipendenti", ReplaceComma(txtPotenzaAusiliari.Text))
        xNodeG.NewChild("Numero_Moduli", ReplaceComma(txtNumeroModuli.Text))
        xNodeG.NewChild("Temperatura_Acqua_Ingresso", ReplaceComma(txtTempIngresso.Text))
        xNodeG.NewChild("Temperatura_Acqua_Uscita", ReplaceComma(txtTempUscita.Text))
        ' "Presente" and "(assente)" are the two values caricaDati tells apart.
        xNodeG.NewChild("Accumulo", IIf(chkAccumulo.IsChecked, "Presente", "(assente)"))
        xNodeG.NewChild("Volume_Accumulo", IIf(chkAccumulo.IsChecked, ReplaceComma(txtVolumeAccumulo.Text), "0"))
        If xmlProfilo IsNot Nothing Then
            ' A copy is added, so the kept profile stays available for a later save.
            Dim xCopia As New Chilkat.Xml
            xCopia.LoadXml(xmlProfilo.GetXml)
            xNodeG.AddChildTree(xCopia)
        Else
            ' Without a loaded profile, a unit gets a profile that only flags the normalized
            ' performance curves.
            NodoFiglio = xNodeG.NewChild("Profilo_Di_Carico_Mensile", Nothing)
            NodoFiglio.NewChild("Curve_Prestazionali_Normalizzate", "True")
        End If
        ' The circuit is written from the combo text and read back through SelectedValue.
        xNodeG.NewChild("Circuito_Generazione", cboCircuitoGenerazione.Text)
        NodoFiglio = Nothing
    End Sub

    Public Sub Salva(xmlGen As Chilkat.Xml)
        ' Nothing is written when validation fails; the errors remain shown in ucMsg and the node
        ' is left as it was.
        If Applica() = True Then
            SalvaXMLCogenerazione(xmlGen)
        End If
    End Sub

    ''' <summary>
    ''' True when the form is valid.
    ''' </summary>
    Public Function Applica() As Boolean
        Return Not ValidateForm()
    End Function

    Public Sub Azzera()
        ' Clears the fields, oldDesc and the kept profile, but does not change xmlGenera.
        resettaDati()
    End Sub

End Class
