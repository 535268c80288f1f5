' Edits the air-treatment part of a ventilation system, which is held in a Chilkat XML tree. The
' caller sets xmlElemento. On Loaded the control finds the Ventilazione and Trattamento_Aria
' nodes, fills the combo lists, resets every input to its default and then loads the saved values.
' Checkbox and combo handlers enable, disable or clear the inputs that depend on them, and loading
' relies on those handlers firing as each value is assigned. Salva validates through Applica and
' then rebuilds the Trattamento_Aria subtree from the controls. With Option Compare Text, string
' comparisons such as tag checks ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucAriaTrattamento

    ''' <summary>
    ''' The caller sets this node before the control loads. Loaded and SalvaXMLTrattamento may
    ''' re-point it to its Ventilazione child, so afterwards it refers to the Ventilazione node
    ''' rather than the original parent.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' The Trattamento_Aria node that is read and rewritten. It stays Nothing until Loaded finds it
    ''' or the first save creates it.
    ''' </summary>
    Dim xmlTrattamento As Chilkat.Xml

    ''' <summary>
    ''' Chooses the XML node to work on, then runs popolaCombo, resettaDati and caricaDati in that
    ''' order. Lists must exist before indexes are set, and the defaults are applied before saved
    ''' values overwrite them.
    ''' </summary>
    Private Sub ucAriaTrattamento_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If xmlElemento Is Nothing = False Then
            If xmlElemento.HasChildWithTag("Ventilazione") = True Then
                ' Descends into Ventilazione so that later lookups and the save work relative to
                ' that node.
                xmlElemento = xmlElemento.GetChildWithTag("Ventilazione")
                If xmlElemento Is Nothing = False Then
                    xmlTrattamento = xmlElemento.GetChildWithTag("Trattamento_Aria")
                End If
            ElseIf xmlElemento.Tag <> "Ventilazione" Then
                ' A freshly created node has no Trattamento_Aria child, so xmlTrattamento stays
                ' Nothing and caricaDati loads nothing. SalvaXMLTrattamento creates the child
                ' later.
                xmlElemento = xmlElemento.NewChild("Ventilazione", "")
            End If
        End If

        popolaCombo()
        resettaDati()
        caricaDati()
    End Sub
    ''' <summary>
    ''' Ventilation through the climate-control system offers two plant types and drops the
    ''' extraction-only mode from the operation list. Clearing the items also clears both
    ''' selections.
    ''' </summary>
    Private Sub chkImpiantoVentilazione_Checked(sender As Object, e As RoutedEventArgs) Handles chkImpiantoVentilazione.Checked
        With cboTipoImpianto
            .Items.Clear()
            .Items.Add("Aria primaria in impianto di climatizzazione misto aria/acqua")
            .Items.Add("Ventilazione attraverso l'impianto di climatizzazione a tutt'aria")
            .IsEnabled = True
        End With
        With cboTipoFunzionamento
            .Items.Clear()
            .Items.Add("Ventilazione meccanica bilanciata")
            .Items.Add("Solo immissione")
        End With
    End Sub
    ''' <summary>
    ''' Without ventilation through the climate-control system, only the independent mechanical
    ''' plant remains. It is selected and locked, and all three operating modes are offered.
    ''' </summary>
    Private Sub chkImpiantoVentilazione_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkImpiantoVentilazione.Unchecked
        With cboTipoImpianto
            .Items.Clear()
            .Items.Add("Ventilazione meccanica indipendente")
            .SelectedIndex = 0
            .IsEnabled = False
        End With
        With cboTipoFunzionamento
            .Items.Clear()
            .Items.Add("Ventilazione meccanica bilanciata")
            .Items.Add("Solo immissione")
            .Items.Add("Solo estrazione")
        End With
    End Sub

    Private Sub cboTipoImpianto_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoImpianto.SelectionChanged
        ' Index 1 is the all-air plant. It forces balanced operation (index 0) and locks that
        ' choice, which in turn keeps the heat-recovery group enabled through the handler below.
        Select Case cboTipoImpianto.SelectedIndex
            Case 1
                cboTipoFunzionamento.SelectedIndex = 0
                cboTipoFunzionamento.IsEnabled = False
            Case Else
                cboTipoFunzionamento.IsEnabled = True
        End Select
    End Sub
    Private Sub cboTipoFunzionamento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoFunzionamento.SelectionChanged
        ' Only balanced operation (index 0) allows a heat recovery unit. Any other choice,
        ' including -1 after a reset, unchecks the recovery box and disables its group.
        Select Case cboTipoFunzionamento.SelectedIndex
            Case 0
                gboxRecuperatore.IsEnabled = True
            Case Else
                chkRecuperatore.IsChecked = False
                gboxRecuperatore.IsEnabled = False
        End Select
    End Sub
    Private Sub cboSpecifiche_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSpecifiche.SelectionChanged

    End Sub

    ''' <summary>
    ''' Checking and unchecking both pin the data origin to index 1 (manual entry) and lock that
    ''' combo, so the efficiency row stays visible.
    ''' </summary>
    Private Sub chkRecuperatore_Checked(sender As Object, e As RoutedEventArgs) Handles chkRecuperatore.Checked
        cboOriginedatiRecuperatore.IsEnabled = False
        cboOriginedatiRecuperatore.SelectedIndex = 1
        txtRendimentoRecuperatore.IsEnabled = True
        txtPortataRecuperatore.IsEnabled = True
    End Sub
    Private Sub chkRecuperatore_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRecuperatore.Unchecked
        ' Besides locking the origin, unchecking clears the recovery flow and efficiency inputs. A
        ' later save therefore writes only Presente for the recovery unit.
        cboOriginedatiRecuperatore.IsEnabled = False
        cboOriginedatiRecuperatore.SelectedIndex = 1
        txtPortataRecuperatore.Text = ""
        txtPortataRecuperatore.IsEnabled = False
        txtRendimentoRecuperatore.Value = 0
        txtRendimentoRecuperatore.IsEnabled = False
    End Sub
    Private Sub cboOriginedatiRecuperatore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOriginedatiRecuperatore.SelectionChanged
        ' Index 0 (UNI EN 308) hides row 2 of the recovery grid by giving it zero height. Manual
        ' entry shows it again. The same index decides whether the efficiency is validated, loaded
        ' and saved.
        Select Case cboOriginedatiRecuperatore.SelectedIndex
            Case 0
                grdRecuperatore.RowDefinitions(2).Height = New GridLength(0)
            Case 1
                grdRecuperatore.RowDefinitions(2).Height = GridLength.Auto
        End Select
    End Sub

    Private Sub chkBatterie_Checked(sender As Object, e As RoutedEventArgs) Handles chkBatterie.Checked
        txtPortata.IsEnabled = True
        txtTemperaturaOut.IsEnabled = True
        txtTemperaturaIN.IsEnabled = True
    End Sub
    Private Sub chkBatterie_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkBatterie.Unchecked
        ' Unchecking the coils resets their three fields to "0" and disables them. ValidateForm
        ' only checks these fields while the box is checked.
        txtPortata.Text = "0"
        txtPortata.IsEnabled = False
        txtTemperaturaOut.Text = "0"
        txtTemperaturaOut.IsEnabled = False
        txtTemperaturaIN.Text = "0"
        txtTemperaturaIN.IsEnabled = False
    End Sub

    Private Sub chkDeumidificazione_Checked(sender As Object, e As RoutedEventArgs) Handles chkDeumidificazione.Checked
    End Sub
    Private Sub chkDeumidificazione_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkDeumidificazione.Unchecked
    End Sub
    Private Sub chkUmidificazione_Checked(sender As Object, e As RoutedEventArgs) Handles chkUmidificazione.Checked
        txtEfficienza.IsEnabled = True
    End Sub
    Private Sub chkUmidificazione_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkUmidificazione.Unchecked
        ' Zeroing the value makes the disabled humidifier efficiency read as 0 and not as a stale
        ' number. The Efficienza node is written on every save whatever the checkbox state.
        txtEfficienza.IsEnabled = False
        txtEfficienza.Value = 0
    End Sub

    ''' <summary>
    ''' Lets digits through and rejects any other single character except "." and ",". Those two
    ''' insert separatoreDecimale at the caret instead.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        ' Only the first character of the composed text is tested. A digit passes through by
        ' leaving Handled false.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            With CType(sender, TextBox)
                .SelectedText = separatoreDecimale
                ' Moves the caret to just after the inserted separator with an empty selection, so
                ' typing continues after it.
                .Select(.SelectionStart + .SelectionLength, 0)
            End With
            ' Handled suppresses the original "." or "," because the separator was already
            ' inserted by hand.
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Fills every combo with its default items. cboTipoImpianto starts with only the independent
    ''' plant, which matches the unchecked state of chkImpiantoVentilazione, and the checkbox
    ''' handlers later swap these lists.
    ''' </summary>
    Private Sub popolaCombo()

        With cboTipoImpianto
            .Items.Clear()
            .Items.Add("Ventilazione meccanica indipendente")
        End With
        With cboTipoFunzionamento
            .Items.Clear()
            .Items.Add("Ventilazione meccanica bilanciata")
            .Items.Add("Solo immissione")
            .Items.Add("Solo estrazione")
        End With
        With cboSpecifiche
            .Items.Clear()
            .Items.Add("Ventilazione meccanica a semplice flusso per estrazione")
            .Items.Add("Ventilazione meccanica a semplice flusso per immissione con filtrazione")
            .Items.Add("Ventilazione meccanica a doppio flusso senza recupero")
            .Items.Add("Ventilazione meccanica a doppio flusso con recupero")
        End With
        With cboOriginedatiRecuperatore
            .Items.Clear()
            .Items.Add("UNI EN 308")
            .Items.Add("Inserimento manuale")
        End With

    End Sub
    ''' <summary>
    ''' Puts every input back to its unconfigured state. Assigning checkbox states and combo indexes
    ''' fires their handlers, which also set the enabled state of the dependent controls.
    ''' </summary>
    Private Sub resettaDati()
        With chkImpiantoVentilazione
            .IsChecked = False
            With cboTipoImpianto
                .SelectedIndex = 0
                .IsEnabled = False
            End With
        End With
        ' An index of -1 leaves no selection, so ValidateForm reports an error until the user
        ' picks an operating mode. The selection handler also unchecks and disables heat recovery.
        cboTipoFunzionamento.SelectedIndex = -1
        cboSpecifiche.SelectedIndex = -1
        With cboOriginedatiRecuperatore
            .SelectedIndex = 1
            .IsEnabled = False
        End With
        ' 24 hours is the largest value ValidateForm accepts, which means continuous operation by
        ' default.
        txtNumOre.Value = 24

        With chkRecuperatore
            .IsChecked = False
        End With
        txtPortataRecuperatore.Text = ""
        txtPortataRecuperatore.IsEnabled = False
        txtRendimentoRecuperatore.Text = ""
        txtRendimentoRecuperatore.IsEnabled = False

        With chkBatterie
            .IsChecked = False
        End With
        txtPortata.Text = ""
        txtPortata.IsEnabled = False
        txtTemperaturaOut.Text = ""
        txtTemperaturaOut.IsEnabled = False
        txtTemperaturaIN.Text = ""
        txtTemperaturaIN.IsEnabled = False

        chkDeumidificazione.IsChecked = False
        chkUmidificazione.IsChecked = False
        txtEfficienza.Text = ""
        txtEfficienza.IsEnabled = False

    End Sub
    ''' <summary>
    ''' Reads saved values into the controls only when Trattamento_Aria exists and has children. The
    ''' order of the assignments matters, because each checkbox assignment runs its handler, which
    ''' may refill a combo or force other controls before the saved values for them are applied.
    ''' </summary>
    Private Sub caricaDati()
        If xmlTrattamento Is Nothing = False Then
            If xmlTrattamento.NumChildren <> 0 Then
                With chkImpiantoVentilazione
                    ' This must come before the plant-type index: checking the box fires the
                    ' handler that loads the two-item plant list, and without it a saved index of
                    ' 1 would not exist in the list.
                    .IsChecked = mGlobalFunctions.LoadBool(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Ventilazione_Attraverso_Impianto"))
                End With
                ' Codes are stored one-based. For example, Codice 2 maps to index 1 (all-air),
                ' which in turn forces and locks the operating mode through its handler. A code of
                ' 0 would give -1, meaning no selection.
                cboTipoImpianto.SelectedIndex = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Tipo_Impianto|Codice")) - 1
                cboTipoFunzionamento.SelectedIndex = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Tipo_Funzionamento|Codice")) - 1
                cboSpecifiche.SelectedIndex = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Specifiche|Codice")) - 1
                txtNumOre.Value = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Numero_Ore_Funzionamento"))
                With chkRecuperatore
                    ' When this is set to True, the Checked handler sets the origin to manual and
                    ' enables the inputs. The saved origin code read next then overrides that
                    ' index.
                    .IsChecked = mGlobalFunctions.LoadBool(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Recuperatore|Presente"))
                    If .IsChecked = True Then
                        cboOriginedatiRecuperatore.SelectedIndex = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Recuperatore|Origine_Dei_Dati|Codice")) - 1
                        ' Efficiency is read only for manual entry, mirroring the save, which
                        ' writes Rendimento_Recuperatore only when the origin index is not 0.
                        If cboOriginedatiRecuperatore.SelectedIndex <> 0 Then
                            txtRendimentoRecuperatore.Value = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Recuperatore|Rendimento_Recuperatore"))
                        End If
                        ' F02 gives a fixed two-decimal text. For example, 350 becomes "350.00",
                        ' with the decimal mark taken from the current culture.
                        txtPortataRecuperatore.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Recuperatore|Portata_Nominale")).ToString("F02")
                    End If
                End With
                With chkBatterie
                    .IsChecked = mGlobalFunctions.LoadBool(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Batterie|Presente"))
                    If .IsChecked = True Then
                        txtPortata.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Batterie|Portata_Nominale")).ToString("F02")
                        txtTemperaturaOut.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Batterie|Temperatura_Uscita")).ToString("F02")
                        txtTemperaturaIN.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Batterie|Temperatura_Ingresso")).ToString("F02")
                    End If
                End With
                chkDeumidificazione.IsChecked = mGlobalFunctions.LoadBool(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Umidita_Aria|Deumidificazione"))
                chkUmidificazione.IsChecked = mGlobalFunctions.LoadBool(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Umidita_Aria|Umidificazione"))
                If chkUmidificazione.IsChecked = True Then
                    ' N02 also inserts group separators, so 0.8 shows as "0.80".
                    txtEfficienza.Text = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlTrattamento, "Umidita_Aria|Efficienza")).ToString("N02")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one problem was found, not when the form is valid. It first
    ''' clears earlier messages and highlights, then checks every rule, so all errors are reported
    ''' at once.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim tmpNum As Single
        Dim nMaxValue As Double = 9999999.0
        Dim haErrori As Boolean = False

        mVariabili.ucMsg.CancellaMessaggi()
        txtRendimentoRecuperatore.Background = Brushes.White
        txtPortataRecuperatore.Background = Brushes.White
        txtPortata.Background = Brushes.White
        txtTemperaturaOut.Background = Brushes.White
        txtTemperaturaIN.Background = Brushes.White
        txtNumOre.Background = Brushes.White
        txtEfficienza.Background = Brushes.White

        ' Grey 172,172,172 restores the normal combo border, and ClearValue drops the thick error
        ' border so the style's default thickness applies again.
        cboTipoImpianto.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoImpianto.ClearValue(Control.BorderThicknessProperty)
        cboTipoFunzionamento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoFunzionamento.ClearValue(Control.BorderThicknessProperty)
        cboSpecifiche.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboSpecifiche.ClearValue(Control.BorderThicknessProperty)

        With mVariabili.ucMsg
            If cboTipoImpianto.SelectedIndex = -1 Then
                .NuovoMessaggio(0, "Indicare il Tipo di impianto!")
                cboTipoImpianto.BorderBrush = Brushes.Salmon
                cboTipoImpianto.BorderThickness = New Thickness(4)
                haErrori = True
            End If
            If cboTipoFunzionamento.SelectedIndex = -1 Then
                .NuovoMessaggio(0, "Indicare il Tipo di funzionamento!")
                cboTipoFunzionamento.BorderBrush = Brushes.Salmon
                cboTipoFunzionamento.BorderThickness = New Thickness(4)
                haErrori = True
            End If
            If cboSpecifiche.SelectedIndex = -1 Then
                .NuovoMessaggio(0, "Indicare il Tipo di impianto (riferimento)!")
                cboSpecifiche.BorderBrush = Brushes.Salmon
                cboSpecifiche.BorderThickness = New Thickness(4)
                haErrori = True
            End If

            If chkRecuperatore.IsChecked = True Then
                ' Efficiency is checked only for manual entry, and must lie in (0, 1]. For
                ' example, 0.75 passes, while 75 (a percentage) or 0 is rejected.
                If cboOriginedatiRecuperatore.SelectedIndex = 1 Then
                    tmpNum = txtRendimentoRecuperatore.Value.GetValueOrDefault()
                    If tmpNum = 0 Or tmpNum > 1 Then
                        .NuovoMessaggio(0, "Inserire un valore valido per Efficienza nominale!")
                        txtRendimentoRecuperatore.Background = Brushes.Salmon
                        haErrori = True
                    End If
                End If
            End If
            If chkRecuperatore.IsChecked = True Then
                ' The recovery flow is parsed from text through LoadNum. A value of zero or one
                ' above nMaxValue (9,999,999) is rejected.
                tmpNum = mGlobalFunctions.LoadNum(txtPortataRecuperatore.Text)
                If tmpNum = 0 Or tmpNum > nMaxValue Then
                    .NuovoMessaggio(0, "Inserire un valore valido per la Portata nominale!")
                    txtPortataRecuperatore.Background = Brushes.Salmon
                    haErrori = True
                End If
            End If

            If chkBatterie.IsChecked = True Then
                tmpNum = mGlobalFunctions.LoadNum(txtPortata.Text)
                ' For the coils, zero and negative values are rejected as well as values above
                ' nMaxValue. This covers the two temperatures below too, so a 0 °C inlet does not
                ' pass.
                If tmpNum <= 0 Or tmpNum > nMaxValue Then
                    .NuovoMessaggio(0, "Inserire un valore valido per la Portata nominale del flusso d'aria!")
                    txtPortata.Background = Brushes.Salmon
                    haErrori = True
                End If
                tmpNum = mGlobalFunctions.LoadNum(txtTemperaturaOut.Text)
                If tmpNum <= 0 Or tmpNum > nMaxValue Then
                    .NuovoMessaggio(0, "Inserire un valore valido per la Temperatura in uscita dalla batteria!")
                    txtTemperaturaOut.Background = Brushes.Salmon
                    haErrori = True
                End If
                tmpNum = mGlobalFunctions.LoadNum(txtTemperaturaIN.Text)
                If tmpNum <= 0 Or tmpNum > nMaxValue Then
                    .NuovoMessaggio(0, "Inserire un valore valido per la Temperatura in entrata dalla batteria!")
                    txtTemperaturaIN.Background = Brushes.Salmon
                    haErrori = True
                End If
            End If
            tmpNum = txtNumOre.Value.GetValueOrDefault()
            ' Operating hours per day must be in (0, 24].
            If tmpNum <= 0 Or tmpNum > 24 Then
                .NuovoMessaggio(0, "Inserire un valore valido per il Numero di ore di funzionamento dell'impianto!")
                txtNumOre.Background = Brushes.Salmon
                haErrori = True
            End If


            If chkUmidificazione.IsChecked = True Then
                tmpNum = txtEfficienza.Value.GetValueOrDefault()
                ' Humidifier efficiency is a fraction in (0, 1], checked only when humidification
                ' is enabled.
                If tmpNum <= 0 Or tmpNum > 1 Then
                    .NuovoMessaggio(0, "Inserire un valore valido per l' Efficienza dell'umidificatore!")
                    txtEfficienza.Background = Brushes.Salmon
                    haErrori = True
                End If
            End If
        End With

        ' True here means errors. Applica inverts this result.
        Return haErrori
    End Function

    ''' <summary>
    ''' Writes the controls into Trattamento_Aria. If that node is not yet known, the method finds
    ''' or creates it. Otherwise it empties the node first, so every save replaces the whole subtree
    ''' instead of appending duplicates.
    ''' </summary>
    Private Sub SalvaXMLTrattamento()
        Dim tmpXmlElemento As Chilkat.Xml
        If xmlTrattamento Is Nothing Then
            If xmlElemento Is Nothing = False Then
                ' When xmlElemento still points at the Impianto node, the method steps into its
                ' Ventilazione child, creating it if needed. After Loaded has re-pointed
                ' xmlElemento, its tag is already Ventilazione and this block is skipped.
                If xmlElemento.Tag = "Impianto" Then
                    If xmlElemento.HasChildWithTag("Ventilazione") = False Then
                        xmlElemento = xmlElemento.NewChild("Ventilazione", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Ventilazione")
                    End If
                End If
                If xmlElemento.HasChildWithTag("Trattamento_Aria") = True Then
                    xmlTrattamento = xmlElemento.GetChildWithTag("Trattamento_Aria")
                Else
                    xmlTrattamento = xmlElemento.NewChild("Trattamento_Aria", "")
                End If
            End If
        Else
            If xmlTrattamento.NumChildren > 0 Then
                xmlTrattamento.RemoveAllChildren()
            End If
        End If

        xmlTrattamento.NewChild("Ventilazione_Attraverso_Impianto", IIf(chkImpiantoVentilazione.IsChecked.Value, "True", "False"))
        tmpXmlElemento = xmlTrattamento.NewChild("Tipo_Impianto", "")
        ' Codice is the one-based index that caricaDati subtracts 1 from. Descrizione stores the
        ' visible item text alongside it.
        tmpXmlElemento.NewChild("Codice", cboTipoImpianto.SelectedIndex + 1)
        tmpXmlElemento.NewChild("Descrizione", cboTipoImpianto.Text)
        tmpXmlElemento = xmlTrattamento.NewChild("Tipo_Funzionamento", "")
        tmpXmlElemento.NewChild("Codice", cboTipoFunzionamento.SelectedIndex + 1)
        tmpXmlElemento.NewChild("Descrizione", cboTipoFunzionamento.Text)
        tmpXmlElemento = xmlTrattamento.NewChild("Specifiche", "")
        tmpXmlElemento.NewChild("Codice", cboSpecifiche.SelectedIndex + 1)
        tmpXmlElemento.NewChild("Descrizione", cboSpecifiche.Text)
        ' Numeric texts go through mFunctionXml.ReplaceComma before they are stored.
        xmlTrattamento.NewChild("Numero_Ore_Funzionamento", mFunctionXml.ReplaceComma(txtNumOre.Text))
        tmpXmlElemento = xmlTrattamento.NewChild("Recuperatore", "")
        tmpXmlElemento.NewChild("Presente", IIf(chkRecuperatore.IsChecked.Value, "True", "False"))
        If chkRecuperatore.IsChecked = True Then
            With tmpXmlElemento.NewChild("Origine_Dei_Dati", "")
                .NewChild("Codice", cboOriginedatiRecuperatore.SelectedIndex + 1)
                .NewChild("Descrizione", cboOriginedatiRecuperatore.Text)
            End With
            ' Rendimento_Recuperatore is written only for manual entry (any index other than 0),
            ' which matches caricaDati and ValidateForm.
            If cboOriginedatiRecuperatore.SelectedIndex <> 0 Then
                tmpXmlElemento.NewChild("Rendimento_Recuperatore", mFunctionXml.ReplaceComma(txtRendimentoRecuperatore.Text))
            End If
            tmpXmlElemento.NewChild("Portata_Nominale", mFunctionXml.ReplaceComma(txtPortataRecuperatore.Text))
        End If
        tmpXmlElemento = xmlTrattamento.NewChild("Batterie", "")
        tmpXmlElemento.NewChild("Presente", IIf(chkBatterie.IsChecked.Value, "True", "False"))
        If chkBatterie.IsChecked = True Then
            tmpXmlElemento.NewChild("Portata_Nominale", mFunctionXml.ReplaceComma(txtPortata.Text))
            tmpXmlElemento.NewChild("Temperatura_Uscita", mFunctionXml.ReplaceComma(txtTemperaturaOut.Text))
            tmpXmlElemento.NewChild("Temperatura_Ingresso", mFunctionXml.ReplaceComma(txtTemperaturaIN.Text))
        End If
        tmpXmlElemento = xmlTrattamento.NewChild("Umidita_Aria", "")
        tmpXmlElemento.NewChild("Deumidificazione", IIf(chkDeumidificazione.IsChecked.Value, "True", "False"))
        tmpXmlElemento.NewChild("Umidificazione", IIf(chkUmidificazione.IsChecked.Value, "True", "False"))
        ' Efficienza is written even when humidification is off. In that case it holds whatever
        ' the disabled field shows, for example "0" after unchecking.
        tmpXmlElemento.NewChild("Efficienza", mFunctionXml.ReplaceComma(txtEfficienza.Text))

        tmpXmlElemento = Nothing
    End Sub


    ''' <summary>
    ''' Writes the XML only when validation passes, then posts a confirmation message. Nothing is
    ''' written on failure, and the error messages raised by ValidateForm stay visible.
    ''' </summary>
    Public Sub Salva()
        If Applica() = True Then
            SalvaXMLTrattamento()
            mVariabili.ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub
    ''' <summary>
    ''' Returns True when the form is valid, which inverts ValidateForm, whose True means errors.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim haErrori As Boolean = False
        If ValidateForm() = False Then
            haErrori = True
        End If
        Return haErrori

    End Function
    ''' <summary>
    ''' Resets only the controls. The XML keeps its values until the next successful Salva.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

End Class
