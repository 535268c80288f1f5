' Edits the general data of one room kept under a "Dati_Generali" node of xmlElemento. On load it
' fills the destination combo from garrayDestUso and reads the stored values, or falls back to
' defaults when the node is nearly empty. Salva validates through ValidateField before anything is
' written. ValidateField evaluates the area formula with clsParse, checks the fields, delegates to
' uc12831 and ucCarrier when their tabs are visible, and computes the volume. Before every call
' into uc12831, idxDestinazione must be copied from cboDestinazione.SelectedIndex. Option Compare
' Text makes the "True" comparisons below case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucAmbienteGenerale
    Inherits UserControl

    Public DotInKeyPad As Boolean
    Dim bLink As Boolean = True

    ''' <summary>
    ''' The combo must be filled before the read sets SelectedIndex from the stored code.
    ''' visualizzaCheck runs last so the row heights match the checkbox and combo values just
    ''' loaded.
    ''' </summary>
    Private Sub ucAmbienteGenerale_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        uc12831.inizializza()
        ucCarrier.inizializza()
        popolaCombo()
        LeggiDatiGeneraliLocale(xmlElemento)
        visualizzaCheck()
    End Sub

    Private Sub btnRename_Click(sender As Object, e As RoutedEventArgs) Handles btnRename.Click
        Dim nuovoNome As String
        ' InputBox returns an empty string on cancel, so a cancelled or blank entry keeps the old
        ' name and raises no Rinomina.
        nuovoNome = InputBox("Inserisci il nome dell'ambiente", "Rinomina ambiente", txtDescrizione.Text)

        If nuovoNome <> "" Then
            txtDescrizione.Text = nuovoNome
            RaiseEvent Rinomina(nuovoNome)
        End If

    End Sub

    ''' <summary>
    ''' Both "." and "," become separatoreDecimale before parsing. For example, with a comma
    ''' separator "3.5*4" turns into "3,5*4", which evaluates to 14. The result is assigned
    ''' unformatted, unlike ValidateField, which formats it as "0.00".
    ''' </summary>
    Private Sub txtAreaFormula_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtAreaFormula.LostFocus
        Dim area As Double
        Dim mParese As New clsParse
        If txtAreaFormula.Text <> "" Then
            txtAreaFormula.Text = Replace(txtAreaFormula.Text, ".", separatoreDecimale)
            txtAreaFormula.Text = Replace(txtAreaFormula.Text, ",", separatoreDecimale)
            area = mParese.ParseExpression((txtAreaFormula.Text))
            txtAreaValore.Text = area
        End If
    End Sub

    Private Sub txtAltezza_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtAltezza.LostFocus
    End Sub

    Private Sub chkPersonalizzato_Checked(sender As Object, e As RoutedEventArgs) Handles chkPersonalizzato.Checked
        visualizzaCheck()
    End Sub
    Private Sub chkPersonalizzato_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkPersonalizzato.Unchecked
        visualizzaCheck()
    End Sub

    ''' <summary>
    ''' Changing destination reinitialises uc12831 for the new index and reloads its data from
    ''' xmlElemento.
    ''' </summary>
    Private Sub cboDestinazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDestinazione.SelectionChanged
        visualizzaCheck()
        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        uc12831.inizializza()
        uc12831.LeggiDati12831(xmlElemento)
    End Sub

    ''' <summary>
    ''' The ribbon button in the main window is visible only while chkCollegi is checked.
    ''' </summary>
    Private Sub chkCollegi_Checked(sender As Object, e As RoutedEventArgs) Handles chkCollegi.Checked
        Dim mainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        mainWindow.ribTab2GroupAmbienteButIllumin.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub chkCollegi_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCollegi.Unchecked
        Dim mainWindow = TryCast(Application.Current.MainWindow, MainWindow)
        mainWindow.ribTab2GroupAmbienteButIllumin.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Same evaluation as the LostFocus handler, but it also runs when the formula is empty.
    ''' </summary>
    Private Sub btnUguale_Click(sender As Object, e As RoutedEventArgs) Handles btnUguale.Click
        Dim area As Double
        Dim mParese As New clsParse
        txtAreaFormula.Text = Replace(txtAreaFormula.Text, ".", separatoreDecimale)
        txtAreaFormula.Text = Replace(txtAreaFormula.Text, ",", separatoreDecimale)
        area = mParese.ParseExpression((txtAreaFormula.Text))
        txtAreaValore.Text = area
    End Sub

#Region "Funzioni Private"
    ''' <summary>
    ''' Digits pass through unchanged. A typed "." or "," is replaced by separatoreDecimale,
    ''' overwriting any selection, and the caret moves past it. Every other character is swallowed
    ''' by setting Handled.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
            Return
        End If
        If e.Text = "." Or e.Text = "," Then
            With DirectCast(sender, TextBox)
                Dim pos As Integer = .SelectionStart
                .SelectedText = separatoreDecimale
                .CaretIndex = pos + Len(separatoreDecimale)
            End With
            e.Handled = True
            Return
        End If

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Items follow the order of garrayDestUso, so a combo index is always the stored Codice minus
    ''' one.
    ''' </summary>
    Private Sub popolaCombo()
        Dim i As Integer
        cboDestinazione.Items.Clear()
        For i = 0 To garrayDestUso.Count - 1
            cboDestinazione.Items.Add(garrayDestUso(i))
        Next
    End Sub

    ''' <summary>
    ''' The destination row shows only for personalised data. The Collegi row shows only when, in
    ''' addition, the first destination (index 0) is selected. No selection (-1) hides it too.
    ''' </summary>
    Private Sub visualizzaCheck()
        If chkPersonalizzato.IsChecked Then
            rowDestinazione.Height = GridLength.Auto
            If cboDestinazione.SelectedIndex <> 0 Then
                rowCollegi.Height = New GridLength(0)
            Else
                rowCollegi.Height = GridLength.Auto
            End If
        Else
            rowDestinazione.Height = New GridLength(0)
            rowCollegi.Height = New GridLength(0)
        End If

    End Sub

    ''' <summary>
    ''' Returns True when valid. bRet collects every failure so all messages and highlights appear
    ''' together. Colours are reset first, so fields corrected since the last check lose their
    ''' highlight.
    ''' </summary>
    Private Function ValidateField() As Boolean
        Dim bRet As Boolean = False
        Dim altezza As Single

        ucMsg.CancellaMessaggi()
        txtAltezza.Background = Brushes.White
        txtAreaFormula.Background = Brushes.White
        cboDestinazione.BorderBrush = New SolidColorBrush(System.Windows.Media.Color.FromRgb(172, 172, 172))
        cboDestinazione.BorderThickness = New Thickness(1)

        altezza = LoadNum(txtAltezza.Text)
        ' Accepted height range is greater than 0 and at most 9999999.
        If altezza <= 0.0 Or altezza > 9999999 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'altezza")
            txtAltezza.Background = Brushes.Salmon
            bRet = True
        End If
        Dim area As Double
        Dim mParese As New clsParse
        ' In VB an empty string equals Nothing, so an empty box is caught here.
        If txtAreaFormula.Text = Nothing Then
            ucMsg.NuovoMessaggio(0, "Inserire una formula o un valore per l'area dell'ambiente!")
            txtAreaFormula.Background = Brushes.Salmon
            bRet = True
        Else
            txtAreaFormula.Text = Replace(txtAreaFormula.Text, ".", separatoreDecimale)
            txtAreaFormula.Text = Replace(txtAreaFormula.Text, ",", separatoreDecimale)
            area = mParese.ParseExpression((txtAreaFormula.Text))
            txtAreaValore.Text = Format(area, "0.00")
            ' The check uses the value rounded to two decimals. For example, a formula giving
            ' 0.004 shows "0.00" and is rejected.
            If LoadNum(txtAreaValore.Text) = 0.0 Then
                ucMsg.NuovoMessaggio(0, "Inserire una formula o un valore valido per l'area dell'ambiente")
                txtAreaFormula.Background = Brushes.Salmon
                bRet = True
            End If

        End If

        ' A destination is required only for personalised data.
        If chkPersonalizzato.IsChecked AndAlso cboDestinazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la destinazione d'uso dell'ambiente!")
            cboDestinazione.BorderBrush = Brushes.Salmon
            cboDestinazione.BorderThickness = New Thickness(4)
            bRet = True
        End If

        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        ' Sub-controls are validated only when Azzera left their tab visible. A failure in either
        ' one turns bRet True.
        If tab12831.Visibility = Windows.Visibility.Visible Then bRet = bRet Or Not uc12831.ValidateForm()

        If tabCarrier.Visibility = Windows.Visibility.Visible Then bRet = bRet Or Not ucCarrier.ValidateForm()

        If Not bRet Then
            ' The volume is computed only when every check passed. For example, 12.50 × 2.70 gives
            ' 33.75.
            txtVolume.Text = Math.Round(LoadNum(txtAreaValore.Text) * LoadNum(txtAltezza.Text), 2)
        End If

        Return Not bRet
    End Function

    ''' <summary>
    ''' Returns False and changes nothing when Dati_Generali is missing, has no children or lacks
    ''' Destinazione_Uso|Codice. Otherwise Codice 3 selects index 2. Carrier defaults are read from
    ''' xmlzona, not from xmlD.
    ''' </summary>
    Private Function CaricaDefaultLocale(xmlD As Chilkat.Xml) As Boolean

        Dim xmlL As Chilkat.Xml = XMLPointerToPath(xmlD, "Dati_Generali")

        If xmlL Is Nothing Then
            Return False
        End If

        If xmlL.NumChildren = 0 Then
            Return False
        End If

        If XMLValueFromPath(xmlL, "Destinazione_Uso|Codice") Is Nothing Then
            Return False
        End If

        cboDestinazione.SelectedIndex = LoadNum(XMLValueFromPath(xmlL, "Destinazione_Uso|Codice")) - 1
        chkCollegi.IsChecked = IIf(XMLValueFromPath(xmlL, "Destinazione_Uso|Collegi") = "True", True, False)

        '12831....
        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        uc12831.CaricaDefault12831()


        'Eventuali dati di default per il carrier
        ucCarrier.CaricaDefaultCarrier(xmlzona)


        xmlL = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Clears only the destination and Collegi, leaving the other fields as they are.
    ''' </summary>
    Public Sub ResetDatiDefault()
        cboDestinazione.SelectedIndex = -1
        chkCollegi.IsChecked = False
    End Sub


    ''' <summary>
    ''' A Dati_Generali node with at most one child counts as not yet filled: the form is cleared,
    ''' then named from the id attribute, and defaults come from xmlImpianto. Azzera runs before the
    ''' read in both branches, so tab visibility and the sub-controls are reset first.
    ''' </summary>
    Public Sub LeggiDatiGeneraliLocale(xmlL As Chilkat.Xml)
        Dim xmlDati As Chilkat.Xml
        xmlDati = xmlL.FindChild("Dati_Generali")

        If xmlDati.NumChildren <= 1 Then

            Azzera()
            txtDescrizione.Text = xmlL.GetAttrValue("id")
            CaricaDefaultLocale(xmlImpianto)
            Exit Sub
        End If

        Azzera()

        txtDescrizione.Text = xmlL.GetAttrValue("id")
        txtAreaFormula.Text = LoadSeparatoreDecimale(XMLValueFromPath(xmlDati, "Formula"))
        txtAreaValore.Text = Format(LoadNum(XMLValueFromPath(xmlDati, "Area")), "0.00")
        txtAltezza.Text = Format(LoadNum(XMLValueFromPath(xmlDati, "Altezza")), "0.00")
        txtVolume.Text = Format(LoadNum(XMLValueFromPath(xmlDati, "Volume")), "0.00")
        ' Volume is not editable because ValidateField computes it.
        txtVolume.IsEnabled = False
        chkPersonalizzato.IsChecked = IIf(XMLValueFromPath(xmlDati, "Dati_Personalizzati") = "True", True, False)
        cboDestinazione.SelectedIndex = LoadNum(XMLValueFromPath(xmlDati, "Destinazione_Uso|Codice")) - 1
        chkCollegi.IsChecked = IIf(XMLValueFromPath(xmlDati, "Destinazione_Uso|Collegi") = "True", True, False)

        '12831....
        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        uc12831.LeggiDati12831(xmlL)

        ' Carrier data is read only when gCalcoloEstivo is set, mirroring the save.
        If gCalcoloEstivo Then
            ucCarrier.LeggiDatiCarrier(xmlL)
        End If

        xmlDati = Nothing

    End Sub

    ''' <summary>
    ''' An existing Dati_Generali node is emptied and refilled, and a missing one is inserted as the
    ''' first child, so repeated saves never duplicate entries. Dati_12831 goes inside
    ''' Dati_Generali, while Potenza_Estiva is a sibling under xmlL.
    ''' </summary>
    Public Sub SalvaXMLDatiGeneraliLocale(xmlL As Chilkat.Xml)
        Dim xmlDati As Chilkat.Xml
        Dim xmlD As Chilkat.Xml
        Dim xmlP As Chilkat.Xml
        xmlDati = XMLPointerToPath(xmlL, "Dati_Generali")

        If xmlDati Is Nothing Then
            xmlDati = xmlL.NewChildBefore(0, "Dati_Generali", Nothing)
        Else
            xmlDati.RemoveAllChildren()
        End If

        xmlDati.NewChild("Formula", ReplaceSeparatoreDecimale(txtAreaFormula.Text))
        xmlDati.NewChild("Area", ReplaceComma(txtAreaValore.Text))
        xmlDati.NewChild("Altezza", ReplaceComma(txtAltezza.Text))
        xmlDati.NewChild("Volume", ReplaceComma(txtVolume.Text))

        If Not (XMLPointerToPath(xmlL, "Ventilazione") Is Nothing) AndAlso
            XMLValueFromPath(xmlL, "Ventilazione|Ventilazione_Personalizzata") = "True" Then
        End If
        xmlDati.NewChild("Dati_Personalizzati", IIf(chkPersonalizzato.IsChecked, "True", "False"))

        xmlD = xmlDati.NewChild("Destinazione_Uso", "")
        ' Stored one-based: no selection (-1) saves 0, which the read turns back into index -1.
        xmlD.NewChild("Codice", (cboDestinazione.SelectedIndex + 1))
        xmlD.NewChild("Descrizione", (cboDestinazione.SelectedValue))
        xmlD.NewChild("Collegi", IIf(chkCollegi.IsChecked, "True", "False"))

        xmlD = xmlDati.NewChild("Dati_12831", "")
        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        uc12831.SalvaDati12831(xmlD)

        If gCalcoloEstivo Then
            xmlP = XMLPointerToPath(xmlL, "Potenza_Estiva")
            If xmlP Is Nothing Then
                xmlP = xmlL.NewChild("Potenza_Estiva", "")
            Else
                xmlP.RemoveAllChildren()
            End If
            ucCarrier.SalvaDatiCarrier(xmlP)
        End If

        xmlD = Nothing
        xmlP = Nothing
        xmlDati = Nothing
    End Sub

    ''' <summary>
    ''' Writes only after validation passes. Message code 2 marks success, and the validation errors
    ''' use code 0.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaXMLDatiGeneraliLocale(xmlElemento)
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If

    End Sub

    Public Function Applica() As Boolean
        Dim bret As Boolean = False
        If ValidateField() Then
            bret = True
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Tab visibility depends on SiamoInZonaNC(xmlzona) and the global calculation flags, and
    ''' ValidateField uses it to decide which sub-controls get validated.
    ''' </summary>
    Public Sub Azzera()

        bLink = True

        tab12831.Visibility = Windows.Visibility.Collapsed
        tabCarrier.Visibility = Windows.Visibility.Collapsed

        If Not SiamoInZonaNC(xmlzona) Then
            If gCalcoloInvernale Then
                tab12831.Visibility = Windows.Visibility.Visible
            End If
            If gCalcoloEstivo Then
                tabCarrier.Visibility = Windows.Visibility.Visible
            End If
            GBoxAmbientePersonalizzato.Visibility = Windows.Visibility.Visible
        Else
            GBoxAmbientePersonalizzato.Visibility = Windows.Visibility.Collapsed
        End If

        ' Clearing the combo and checkboxes raises their change handlers when the value actually
        ' changes. These re-run visualizzaCheck and reload uc12831 before it is reset just below.
        cboDestinazione.SelectedIndex = -1
        txtAreaFormula.Text = ""
        txtAreaValore.Text = ""
        txtAltezza.Text = ""
        txtVolume.Text = ""
        chkPersonalizzato.IsChecked = False
        chkCollegi.IsChecked = False

        ' 12831...
        uc12831.Azzera()

        ucCarrier.Azzera()

    End Sub

#End Region


End Class
