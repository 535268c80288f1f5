' Edits one generic generator entry held as a Chilkat XML node. On load it fills the combos,
' applies defaults and, when xmlGenera is set, overwrites them with that node's values. The
' calling form drives everything else through Salva, Applica and Azzera: Salva runs Applica and
' writes the form's values as new children of the node it is given only when Applica reports no
' error. Combo choices are stored as one-based Codice values plus the shown text, and read back by
' subtracting one. Option Compare Text makes every string = and <> here case-insensitive.
Option Compare Text
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
' Generatore generico. Simile all'Altro Impianto, pensato specificamente per supportare l'aggiornamento 1 dello standard 11300-4 con UTA per ricambio aria
' per l'aggiornamento UTA nested in dispersione_ventilazione è possibile ricorrere al modulo ucCircuitoTerminalePDCGenerico 

Public Class ucGeneratoreGenerico
    ''' <summary>
    ''' Node read by caricaDati on load and queried for its guid in ValidateForm; it must be
    ''' assigned before the control's Loaded event for existing data to appear.
    ''' </summary>
    Public xmlGenera As Chilkat.Xml
    ''' <summary>
    ''' Description as last loaded, or empty after a reset; ValidateForm checks uniqueness only when
    ''' the text box differs from it.
    ''' </summary>
    Dim oldDesc As String

    ''' <summary>
    ''' The order matters: the combos must hold their items before resettaDati and caricaDati set
    ''' indexes, and the defaults come first so caricaDati only has to overwrite them.
    ''' </summary>
    Private Sub ucGeneratoreGenerico_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Popolo le Combo
        popolaCombo()

        ' Carica dati di default
        resettaDati()

        ' Carica dati dal chilkat
        If IsNothing(xmlGenera) = False Then caricaDati()
    End Sub

    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged
    End Sub

    Private Sub cboVettoreEnergetico_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged
    End Sub

    Private Sub cboTipoSottosistema_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSottosistema.SelectionChanged
    End Sub

    Private Sub cboCircuitoGenerazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCircuitoGenerazione.SelectionChanged
    End Sub

    Private Sub btnRefreshCircuitoGenerazione_Click(sender As Object, e As RoutedEventArgs) Handles btnRefreshCircuitoGenerazione.Click
        ' Rebuilds the circuit list on demand, for example after circuits were edited elsewhere.
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
    End Sub

    ''' <summary>
    ''' No Handles clause is attached here; it filters typed characters so only digits and a decimal
    ''' separator reach the text box.
    ''' </summary>
    Private Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            ' Typing "." or "," enters separatoreDecimale at the caret.
            If e.Text = "." Or e.Text = "," Then
                ' The sender is the TextBox being typed into; the separator replaces any current
                ' selection.
                Dim txtInput As TextBox = sender
                txtInput.SelectedText = separatoreDecimale
                ' Places the caret after the inserted text, since setting SelectedText leaves the
                ' inserted text selected.
                txtInput.CaretIndex = txtInput.SelectionStart + txtInput.SelectionLength
                e.Handled = True
            Else
                ' Every other character, such as a letter or a minus sign, is dropped.
                e.Handled = True
            End If

        End If
    End Sub

    Private Sub popolaCombo()

        ' Popolo Combo Utilizzo
        cboUtilizzo.Items.Clear()
        ' Three entries; the list index plus one is the Codice written to XML.
        For n As Integer = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(n))
        Next

        ' Popolo Tipo Sottosistema di generazione edificio di riferimento
        cboTipoSottosistema.Items.Clear()

        ' Five entries, again stored as index plus one.
        For n As Integer = 0 To 4
            cboTipoSottosistema.Items.Add(gArraySottosistemaGenerazioneEdificioRiferimento(n))
        Next

        ' Popolo combo circuito di generazione
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)

        ' Popolo combo vettore energetico
        mFunctionXml.popolaComboVettore(cboVettoreEnergetico)

    End Sub

    Private Sub resettaDati()

        ' Valori di Default
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
        cboTipoSottosistema.SelectedIndex = -1
        txtPotenzaTermicaNominale.Text = ""
        ' The default seasonal efficiency is 100, the top of the range ValidateForm accepts.
        txtRendStagionale.Text = "100,00"

        ' Reset combo circuito di generazione
        mFunctionXml.RefreshComboCircuitoGenerazione(cboCircuitoGenerazione)
        ' Index 0 is the first circuit the refresh produced.
        cboCircuitoGenerazione.SelectedIndex = 0

    End Sub

    Private Sub caricaDati()
        With xmlGenera
            ' A node without children is treated as new, so the defaults stay.
            If .NumChildren = 0 Then Exit Sub

            oldDesc = .XMLValueFromPath("Descrizione")
            txtDescrizione.Text = oldDesc

            ' A stored Codice of 2 selects index 1, the second item.
            cboUtilizzo.SelectedIndex = LoadNum(.XMLValueFromPath("Utilizzo|Codice")) - 1

            cboTipoSottosistema.SelectedIndex = LoadNum(.XMLValueFromPath("Sottosistema_Generazione_Riferimento|Codice")) - 1

            With .FindChild("Vettore_Energetico")
                ' The fuel is matched by its description text, so the stored text must equal a
                ' combo item exactly.
                cboVettoreEnergetico.SelectedItem = .XMLValueFromPath("Tipo_Combustibile|Descrizione")
            End With
            ' Potenza termica 
            txtPotenzaTermicaNominale.Text = LoadNum(.XMLValueFromPath("Potenza_Termica_Nominale")).ToString("F2")
            ' N02 formats with two decimals and group separators, for example 85 becomes "85,00"
            ' when the culture uses a comma for decimals.
            txtRendStagionale.Text = LoadNum(.XMLValueFromPath("Rendimento_Stagionale")).ToString("N02")

            cboCircuitoGenerazione.SelectedValue = .XMLValueFromPath("Circuito_Generazione")
        End With

    End Sub

    ' Valida il Form 
    Private Function ValidateForm() As Boolean
        ' Verifica correttezza dati inseriti nelle maschere

        Dim isError As Boolean = False

        ' Pulisco eventuali errori
        ucMsg.CancellaMessaggi()

        ' resetto colore dello sfondo ai campi che verificherò
        txtDescrizione.Background = Brushes.White
        txtPotenzaTermicaNominale.Background = Brushes.White
        txtRendStagionale.Background = Brushes.White

        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)
        cboTipoSottosistema.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoSottosistema.ClearValue(Control.BorderThicknessProperty)

        ' Descrizione
        Dim strDescrizione As String = Trim(txtDescrizione.Text)
        If strDescrizione = "" Then
            ucMsg.NuovoMessaggio(Messaggio.Errore, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            isError = True
        End If
        ' Under Option Compare Text, changing only letter case does not count as a change, so the
        ' uniqueness check is skipped. The stored text is compared untrimmed, while the trimmed
        ' text is what gets checked.
        If oldDesc <> txtDescrizione.Text Then
            ' verifico che sia unica
            If xml_check_descrizioneGenerazione(strDescrizione, xmlGenera.GetAttrValue("guid")) = False Then
                ucMsg.NuovoMessaggio(Messaggio.Errore, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                isError = True
            End If
        End If

        If cboUtilizzo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(Messaggio.Errore, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            isError = True
        End If

        If cboVettoreEnergetico.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(Messaggio.Errore, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            isError = True
        End If

        If cboTipoSottosistema.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(Messaggio.Errore, "Indicare il Sottosistema di generazione edificio di riferimento!")
            cboTipoSottosistema.BorderBrush = Brushes.Salmon
            cboTipoSottosistema.BorderThickness = New Thickness(4)
            isError = True
        End If

        ' Potenza termica nominale
        Dim nPotenzaTermicaNominale As Single = LoadNum(txtPotenzaTermicaNominale.Text)
        ' Zero is accepted; the message treats it as automatic sizing. The valid range is 0 to
        ' 9999 inclusive.
        If nPotenzaTermicaNominale < 0 Or nPotenzaTermicaNominale > 9999 Then
            ucMsg.NuovoMessaggio(Messaggio.Errore, "Inserire un valore valido per la Potenza termica nominale (0=auto)!")
            txtPotenzaTermicaNominale.Background = Brushes.Salmon
            isError = True
        End If

        ' Rendimento stagionale
        Dim nRendStagionale As Single = LoadNum(txtRendStagionale.Text)
        ' Zero is reported as missing rather than out of range. The valid range is therefore above
        ' 0 and at most 100, so 105 fails and 100 passes.
        If nRendStagionale = 0 Then
            ucMsg.NuovoMessaggio(Messaggio.Errore, "Inserire il Rendimento stagionale!")
            txtRendStagionale.Background = Brushes.Salmon
            isError = True
        ElseIf nRendStagionale < 0 Or nRendStagionale > 100 Then
            ucMsg.NuovoMessaggio(Messaggio.Errore, "Inserire un valore valido per il Rendimento stagionale!")
            txtRendStagionale.Background = Brushes.Salmon
            isError = True
        End If


        ' Every check runs even after an earlier failure, so all the errors are shown at once. The
        ' function returns True when at least one error was found.
        Return isError
    End Function

    ' Salva struttura file XML
    Private Sub SalvaXMLGenerico(xNodeG As Chilkat.Xml)
        Dim NodoFiglio As Chilkat.Xml

        ' Chilkat NewChild always adds a child, so each call appends to xNodeG rather than
        ' replacing existing values.
        xNodeG.NewChild("Descrizione", txtDescrizione.Text)

        NodoFiglio = xNodeG.NewChild("Utilizzo", Nothing)
        ' Voce di menu
        NodoFiglio.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
        NodoFiglio.NewChild("Descrizione", cboUtilizzo.Text)

        ' Vettore energetico
        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)


        ' Tipo di sottosistema
        NodoFiglio = xNodeG.NewChild("Sottosistema_Generazione_Riferimento", Nothing)
        If cboTipoSottosistema.SelectedIndex > -1 Then
            NodoFiglio.NewChild("Codice", cboTipoSottosistema.SelectedIndex + 1)
            NodoFiglio.NewChild("Descrizione", cboTipoSottosistema.Text)
        Else
            NodoFiglio.NewChild("Codice", Nothing)
            NodoFiglio.NewChild("Descrizione", Nothing)
        End If

        ' Potenza termica 
        xNodeG.NewChild("Potenza_Termica_Nominale", ReplaceComma(txtPotenzaTermicaNominale.Text))
        xNodeG.NewChild("Rendimento_Stagionale", ReplaceComma(txtRendStagionale.Text))

        ' Determinazione del circuito di generazione
        xNodeG.NewChild("Circuito_Generazione", cboCircuitoGenerazione.Text)

        NodoFiglio = Nothing
    End Sub

   
    ' Chiamata da Form richiamante
    Public Sub Salva(xmlGen As Chilkat.Xml)
        ' 1) Controllo cosa è stato inserito 
        If Applica() = True Then
            ' 2) Salvo nel chilkat! 
            SalvaXMLGenerico(xmlGen)
        End If
    End Sub

    ' Chiamata da Form richiamante
    Public Function Applica() As Boolean
        ' ValidateForm returns True on error, so this flag ends up True exactly when validation
        ' passed.
        Dim isError As Boolean = False
        ' 1) Controllo cosa è stato inserito 
        If ValidateForm() = False Then
            isError = True
        End If
        Return isError
    End Function

    ' Chiamata da Form richiamante
    Public Sub Azzera()
        ' 3) resetto il form
        resettaDati()
    End Sub

End Class
