Option Compare Text
Imports System.Windows.Media

''' <summary>
''' Editor of an electric boiler (Sottosistema with Tipo code 11). It writes the children that
''' gCaldaiaElettrica reads: Utilizzo, Vettore_Energetico, Potenza_Termica_Nominale,
''' Fattore_Di_Perdita, Temp_Media, Delta_T_Generatore_Ambiente, Installazione_In_locale_Riscaldato,
''' Temperatura_Locale_Installazione and Circuito_Generazione.
''' </summary>
Public Class ucGeneratoreElettrico
    ''' <summary>
    ''' The Sottosistema node being edited, set by the caller before Loaded. caricaDati reads it,
    ''' and ValidateForm passes it to DescrizioneNonValida.
    ''' </summary>
    Public xmlGenera As Chilkat.Xml
    Dim oldDesc As String

    ''' <summary>
    ''' Combos are filled first so the reset can select the first circuit. A node with no children
    ''' keeps the reset defaults.
    ''' </summary>
    Private Sub ucGeneratoreElettrico_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()
        If xmlGenera IsNot Nothing Then caricaDati()
    End Sub

    Private Sub btnRefreshCircuitoGenerazione_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshCircuitoGenerazione.Click
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
    End Sub

    Private Sub chkLocaleRiscaldato_Changed(sender As Object, e As RoutedEventArgs) Handles chkLocaleRiscaldato.Checked, chkLocaleRiscaldato.Unchecked
        ' Installed in a heated room the losses are recovered, so the room temperature is not used.
        txtTempLocale.IsEnabled = Not chkLocaleRiscaldato.IsChecked
    End Sub

    ''' <summary>
    ''' Same filtering as in the cogeneration editor, except that a minus sign is also let through,
    ''' so negative values can be typed.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txtInput As TextBox = sender
            txtInput.SelectedText = separatoreDecimale
            ' The caret moves past the inserted separator, or past the text that replaced the
            ' selection.
            txtInput.CaretIndex = txtInput.SelectionStart + txtInput.SelectionLength
            e.Handled = True
        ElseIf e.Text = "-" Then
            e.Handled = False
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
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        ' Both the circuit list and the energy carriers come from shared project helpers.
        mFunctionXml.popolaComboVettore(cboVettoreEnergetico)
    End Sub

    Private Sub resettaDati()
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
        txtPotenzaTermicaNominale.Text = ""
        txtFattorePerdita.Text = ""
        txtTempMedia.Text = ""
        ' Delta T starts at 50 for a new unit; the other numeric fields start empty.
        txtDeltaT.Text = "50"
        txtTempLocale.Text = ""
        chkLocaleRiscaldato.IsChecked = False
        ' Set explicitly because the Unchecked handler does not fire when the box is already
        ' unchecked.
        txtTempLocale.IsEnabled = True
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        cboCircuitoGenerazione.SelectedIndex = 0
    End Sub

    Private Sub caricaDati()
        If xmlGenera.NumChildren = 0 Then Exit Sub
        oldDesc = XMLValueFromPath(xmlGenera, "Descrizione")
        txtDescrizione.Text = oldDesc
        ' Stored codes are 1-based. For example, Codice 3 selects index 2, the reverse of the + 1
        ' in SalvaXMLElettrico.
        cboUtilizzo.SelectedIndex = LoadNum(XMLValueFromPath(xmlGenera, "Utilizzo|Codice")) - 1
        ' The energy carrier is matched by its description text, which must equal one of the combo
        ' items.
        cboVettoreEnergetico.SelectedItem = XMLValueFromPath(xmlGenera, "Vettore_Energetico|Tipo_Combustibile|Descrizione")
        txtPotenzaTermicaNominale.Text = LoadNum(XMLValueFromPath(xmlGenera, "Potenza_Termica_Nominale")).ToString("F2")
        txtFattorePerdita.Text = LoadNum(XMLValueFromPath(xmlGenera, "Fattore_Di_Perdita")).ToString("N02")
        txtTempMedia.Text = LoadNum(XMLValueFromPath(xmlGenera, "Temp_Media")).ToString("N02")
        txtDeltaT.Text = LoadNum(XMLValueFromPath(xmlGenera, "Delta_T_Generatore_Ambiente")).ToString("N02")
        ' Option Compare Text makes "true" match too. Setting the box fires its handler, which
        ' disables the room temperature when checked.
        chkLocaleRiscaldato.IsChecked = (XMLValueFromPath(xmlGenera, "Installazione_In_locale_Riscaldato") = "True")
        txtTempLocale.Text = LoadNum(XMLValueFromPath(xmlGenera, "Temperatura_Locale_Installazione")).ToString("N02")
        cboCircuitoGenerazione.SelectedValue = XMLValueFromPath(xmlGenera, "Circuito_Generazione")
    End Sub

    ''' <summary>
    ''' Returns True when a check failed, like the sibling editors.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim isError As Boolean = False
        ucMsg.CancellaMessaggi()
        ' Highlights are cleared first, so only failures of this run stay marked.
        txtDescrizione.Background = Brushes.White
        txtPotenzaTermicaNominale.Background = Brushes.White
        txtFattorePerdita.Background = Brushes.White
        txtDeltaT.Background = Brushes.White
        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)

        ' All checks run without an early exit, so every error is listed together.
        If ucGeneratoreAnalitico.DescrizioneNonValida(txtDescrizione, oldDesc, xmlGenera) Then isError = True
        If ucGeneratoreAnalitico.ComboVuota(cboUtilizzo, "Indicare il Servizio!") Then isError = True
        If ucGeneratoreAnalitico.ComboVuota(cboVettoreEnergetico, "Indicare il Vettore energetico!") Then isError = True
        ' Both bounds are inclusive, and 0 is accepted and shown as automatic sizing. For example,
        ' 0 and 9999 pass, while 10000 fails.
        If LoadNum(txtPotenzaTermicaNominale.Text) < 0 Or LoadNum(txtPotenzaTermicaNominale.Text) > 9999 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza termica nominale (0=auto)!")
            txtPotenzaTermicaNominale.Background = Brushes.Salmon
            isError = True
        End If
        If LoadNum(txtFattorePerdita.Text) < 0 Or LoadNum(txtFattorePerdita.Text) > 100 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Fattore di perdita!")
            txtFattorePerdita.Background = Brushes.Salmon
            isError = True
        End If
        ' Only a lower bound applies: 0 passes and -1 fails. The mean and room temperatures are
        ' not range-checked.
        If LoadNum(txtDeltaT.Text) < 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Differenza di temperatura generatore-ambiente!")
            txtDeltaT.Background = Brushes.Salmon
            isError = True
        End If
        Return isError
    End Function

    Private Sub SalvaXMLElettrico(xNodeG As Chilkat.Xml)
        Dim NodoFiglio As Chilkat.Xml
        xNodeG.NewChild("Descrizione", txtDescrizione.Text)
        NodoFiglio = xNodeG.NewChild("Utilizzo", Nothing)
        NodoFiglio.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
        NodoFiglio.NewChild("Descrizione", cboUtilizzo.Text)
        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)
        xNodeG.NewChild("Potenza_Termica_Nominale", ReplaceComma(txtPotenzaTermicaNominale.Text))
        xNodeG.NewChild("Fattore_Di_Perdita", ReplaceComma(txtFattorePerdita.Text))
        xNodeG.NewChild("Temp_Media", ReplaceComma(txtTempMedia.Text))
        xNodeG.NewChild("Delta_T_Generatore_Ambiente", ReplaceComma(txtDeltaT.Text))
        ' "True" and "False" are written as text and read back by string comparison in caricaDati.
        xNodeG.NewChild("Installazione_In_locale_Riscaldato", IIf(chkLocaleRiscaldato.IsChecked, "True", "False"))
        ' The room temperature is written even when the field is disabled.
        xNodeG.NewChild("Temperatura_Locale_Installazione", ReplaceComma(txtTempLocale.Text))
        xNodeG.NewChild("Circuito_Generazione", cboCircuitoGenerazione.Text)
        NodoFiglio = Nothing
    End Sub

    Public Sub Salva(xmlGen As Chilkat.Xml)
        ' Nothing is written when validation fails; the messages stay in ucMsg.
        If Applica() = True Then
            SalvaXMLElettrico(xmlGen)
        End If
    End Sub

    ''' <summary>
    ''' True when the form is valid.
    ''' </summary>
    Public Function Applica() As Boolean
        Return Not ValidateForm()
    End Function

    Public Sub Azzera()
        ' Clears the fields and oldDesc but leaves xmlGenera unchanged.
        resettaDati()
    End Sub

End Class
