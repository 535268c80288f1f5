' Hosts the input panel for the Carrier summer-load data, whose layout depends on TipoElemento.
' Type 2 shows temperature, humidity, air changes, adjacent temperatures and operating hours. Type
' 3 adds a custom-data switch, wall weight, activity type and internal loads. Callers set
' TipoElemento and call inizializza to lay out and reset the controls. They then call
' LeggiDatiCarrier to fill them from a Potenza_Estiva node, ValidateForm before saving, and
' SalvaDatiCarrier to write them back. The bLink field is shared state: while True, the
' temperature box stays locked, and it is stored as Locked. Saving at type 2 also pushes the
' values into rooms of xmlzona flagged as not custom, and a type 3 room without custom data loads
' its values from xmlzona.
Option Compare Text
Imports Chilkat
Imports System.Windows.Media
Imports System.Windows.Forms.DataVisualization.Charting
Imports IXDEZA.mGlobalFunctions
Imports System.Windows

''' <summary>
''' Code-behind of a WPF user control; each public method branches on TipoElemento, and values other
''' than 2 or 3 skip every type-specific layout, reset and save branch.
''' </summary>
Public Class ucCarrierFabbricato
    ''' <summary>
    ''' -1 means not yet set; only 2 and 3 select a layout, a reset and a save branch.
    ''' </summary>
    Dim m_TipoElemento As Int32 = -1
    ''' <summary>
    ''' Temperature written into the box while it is locked, by ImpostaTemperatura and by
    ''' CaricaDefaultCarrier when no saved node exists; Azzera writes the literal 26 instead.
    ''' </summary>
    Public tempDefault As Single = 26 '°C
    ''' <summary>
    ''' True means the temperature is linked: txtTemperatura is disabled and shows the Link icon;
    ''' the value is saved as the Locked child and read back from it.
    ''' </summary>
    Dim bLink As Boolean = True

    Public Property TipoElemento() As Int32
        Get
            Return m_TipoElemento
        End Get
        Set(ByVal value As Int32)
            ' Only stores the value; the layout does not change until inizializza is called again.
            If value <> m_TipoElemento Then
                m_TipoElemento = value
            End If
        End Set
    End Property

    Private Sub ucCarrierFabbricato_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
    ''' <summary>
    ''' setButtonLink runs first so that, now the box is checked, the temperature field takes its
    ''' enabled state from bLink; the other inputs are simply enabled.
    ''' </summary>
    Private Sub chkDatiPersonalizzati_Checked(sender As Object, e As RoutedEventArgs) Handles chkDatiPersonalizzati.Checked
        setButtonLink()
        btnLink.IsEnabled = True
        txtUmidita.IsEnabled = True
        txtInfiltrazioni.IsEnabled = True
        txtTempAC.IsEnabled = True
        txtTempNC.IsEnabled = True
    End Sub
    Private Sub chkDatiPersonalizzati_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkDatiPersonalizzati.Unchecked
        ' Disables the temperature directly rather than through setButtonLink, which does nothing
        ' for type 3 while the box is unchecked.
        txtTemperatura.IsEnabled = False
        btnLink.IsEnabled = False
        txtUmidita.IsEnabled = False
        txtInfiltrazioni.IsEnabled = False
        txtTempAC.IsEnabled = False
        txtTempNC.IsEnabled = False
    End Sub
    Private Sub btnLink_Click(sender As Object, e As RoutedEventArgs) Handles btnLink.Click
        ' Toggles the lock; setButtonLink then enables or disables the temperature and swaps the
        ' icon to match.
        If bLink Then
            bLink = False
        Else
            bLink = True
        End If
        setButtonLink()
    End Sub
    Private Sub btnPeso_Click(sender As Object, e As RoutedEventArgs) Handles btnPeso.Click
        ' Opens the reference table as a dialog; dimensionaFrm is called after NomeFile is set and
        ' before ShowDialog, and the picked value is copied only when the dialog returns True.
        Dim oFrm As New frmProspettoNew
        oFrm.NomeFile = "Pizzetti_PesoPareti.htm"
        oFrm.dimensionaFrm()
        If oFrm.ShowDialog = True Then
            txtPeso.Text = oFrm.ValoreP
        End If
    End Sub

    Private Sub cboAttivita_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAttivita.SelectionChanged
        ' Recomputes the per-person sensible and latent loads whenever the activity changes,
        ' including when code sets SelectedIndex.
        SetCarichiPersone()
    End Sub

    Private Sub btnProspetto6_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto6.Click
        Dim oFrm As New frmProspettoNew
        oFrm.NomeFile = "Pizzetti_Tab3_16.htm"
        oFrm.dimensionaFrm()
        If oFrm.ShowDialog = True Then
            ' The picked value is used directly as the zero-based index, and the resulting
            ' SelectionChanged recomputes the per-person loads.
            cboAttivita.SelectedIndex = LoadNum(oFrm.ValoreP)
        End If
    End Sub
    Public Sub NumericText_Validate(sender As Object, e As Input.TextCompositionEventArgs)
        ' Digits are let through; a dot or a comma is replaced by separatoreDecimale, so either
        ' key yields the same separator; anything else, including a minus sign or a space, is
        ' dropped.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txt As TextBox = DirectCast(sender, TextBox)
            ' Writing SelectedText replaces any selected text with the separator; the caret is
            ' then moved past the inserted text, and setting Handled stops the typed character
            ' from being inserted as well.
            txt.SelectedText = separatoreDecimale
            txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
            e.Handled = True
            Return
        Else
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Fills txtSensibile and txtLatente from two five-point tables per activity, keyed on the
    ''' temperatures 28, 27, 26, 25 and 24; it reads txtTemperatura, so the temperature should be
    ''' loaded before the activity is set.
    ''' </summary>
    Private Sub SetCarichiPersone()
        'Calcolo dei carichi perdita di cslore persone
        Dim i, j As Int32
        Dim tempInterna As Single = LoadNum(txtTemperatura.Text)
        Dim indiceAttivita As Int32 = cboAttivita.SelectedIndex + 1
        Dim sens1 As Int32
        Dim latente1 As Int32



        ' Clamping keeps the lookup inside the tables: 30 becomes 28 and 20 becomes 24.
        If tempInterna < 24 Then tempInterna = 24
        If tempInterna > 28 Then tempInterna = 28
        ' No selection gives SelectedIndex -1, so indiceAttivita is 0; the method then returns
        ' without writing the two text boxes, which keep their previous values.
        If indiceAttivita < 1 Or indiceAttivita > 11 Then
            sens1 = 0
            latente1 = 0
            Exit Sub
        End If

        'Sensibile'
        Dim listOrig1 As New List(Of Single) From {28, 27, 26, 25, 24}
        Dim listOrig2 As New List(Of Single)
        ' Activity 1 falls to Case Else, being the only in-range value without its own Case;
        ' activities 3 and 4, and 5 and 6, share rows.
        Select Case indiceAttivita
            Case 2 : listOrig2 = New List(Of Single) From {53, 57, 63, 70, 80}
            Case 3 : listOrig2 = New List(Of Single) From {53, 59, 63, 82, 84}
            Case 4 : listOrig2 = New List(Of Single) From {53, 59, 63, 82, 84}
            Case 5 : listOrig2 = New List(Of Single) From {53, 59, 65, 75, 85}
            Case 6 : listOrig2 = New List(Of Single) From {53, 59, 65, 75, 85}
            Case 7 : listOrig2 = New List(Of Single) From {56, 64, 70, 82, 94}
            Case 8 : listOrig2 = New List(Of Single) From {56, 64, 72, 87, 107}
            Case 9 : listOrig2 = New List(Of Single) From {64, 72, 81, 95, 117}
            Case 10 : listOrig2 = New List(Of Single) From {79, 88, 97, 111, 135}
            Case 11 : listOrig2 = New List(Of Single) From {132, 136, 142, 154, 177}
            Case Else : listOrig2 = New List(Of Single) From {51, 57, 61, 67, 76}
        End Select
        Dim list1 As New List(Of Single)
        Dim list2 As New List(Of Single)
        Dim list3 As New List(Of Single)
        Dim list4 As New List(Of Single)
        ' The two copy loops and the reversal loop below reverse both lists, so temperatures run
        ' ascending from 24 to 28 with their loads still aligned; j starts at 4, so each table
        ' must hold exactly five points.
        For i = 0 To listOrig1.Count - 1
            list1.Add(listOrig1.Item(i))
            list2.Add(listOrig2.Item(i))
        Next
        For i = 0 To list1.Count - 1
            list3.Add(list1(i))
            list4.Add(list2(i))
        Next
        j = 4
        ' For activity 2, list1 becomes {24,25,26,27,28} and list2 {80,70,63,57,53}, pairing 24 °C
        ' with 80 and 28 °C with 53.
        For i = 0 To list1.Count - 1
            list1(i) = list3(j)
            list2(i) = list4(j)
            j -= 1
        Next
        ' InterpLineare receives the ascending arrays, the count 4 and the clamped temperature;
        ' Int truncates downward before CInt, so 63.7 gives 63.
        sens1 = CInt(Int(InterpLineare(list1.ToArray, list2.ToArray, 4, tempInterna)))

        'Latente
        listOrig1 = New List(Of Single) From {28, 27, 26, 25, 24}
        ' Each value from 1 to 11 has its own latent row, so listOrig2 is always replaced here.
        Select Case indiceAttivita
            Case 1 : listOrig2 = New List(Of Single) From {51, 45, 41, 35, 26}
            Case 2 : listOrig2 = New List(Of Single) From {64, 60, 54, 47, 37}
            Case 3 : listOrig2 = New List(Of Single) From {79, 73, 69, 48, 48}
            Case 4 : listOrig2 = New List(Of Single) From {79, 73, 69, 48, 48}
            Case 5 : listOrig2 = New List(Of Single) From {94, 88, 82, 72, 62}
            Case 6 : listOrig2 = New List(Of Single) From {94, 88, 82, 72, 62}
            Case 7 : listOrig2 = New List(Of Single) From {105, 97, 91, 79, 67}
            Case 8 : listOrig2 = New List(Of Single) From {164, 156, 148, 133, 113}
            Case 9 : listOrig2 = New List(Of Single) From {185, 177, 168, 154, 132}
            Case 10 : listOrig2 = New List(Of Single) From {214, 205, 196, 182, 158}
            Case 11 : listOrig2 = New List(Of Single) From {293, 289, 283, 271, 248}
        End Select
        list1 = New List(Of Single)
        list2 = New List(Of Single)
        list3 = New List(Of Single)
        list4 = New List(Of Single)
        For i = 0 To listOrig1.Count - 1
            list1.Add(listOrig1.Item(i))
            list2.Add(listOrig2.Item(i))
        Next
        For i = 0 To list1.Count - 1
            list3.Add(list1(i))
            list4.Add(list2(i))
        Next
        j = 4
        ' Same reversal as for the sensible table; for activity 1, list2 becomes {26,35,41,45,51}.
        For i = 0 To list3.Count - 1
            list1(i) = list3(j)
            list2(i) = list4(j)
            j -= 1
        Next
        ' Unlike the sensible value, only CInt is applied, which rounds to nearest with ties to
        ' even: 63.7 gives 64 and 62.5 gives 62.
        latente1 = CInt(InterpLineare(list1.ToArray, list2.ToArray, 4, tempInterna))
        ' N00 formats with group separators and no decimals.
        txtSensibile.Text = sens1.ToString("N00")
        txtLatente.Text = latente1.ToString("N00")

    End Sub
    Private Sub setButtonLink()
        Dim bMod As Boolean = True
        ' For type 3 the lock state is applied only while custom data is checked, so an unchecked
        ' room keeps its temperature disabled and its icon unchanged; every other type always
        ' applies it.
        If TipoElemento = 3 Then
            If Not chkDatiPersonalizzati.IsChecked Then bMod = False
        End If
        If bMod Then
            If bLink Then
                txtTemperatura.IsEnabled = False
                imgLink.Kind = MaterialDesignThemes.Wpf.PackIconKind.Link
            Else
                txtTemperatura.IsEnabled = True
                imgLink.Kind = MaterialDesignThemes.Wpf.PackIconKind.LinkOff
            End If
        End If
    End Sub
    Private Sub popolaCombo()
        ' Clears first so that repeated inizializza calls do not duplicate items.
        cboOre.Items.Clear()
        cboAttivita.Items.Clear()
        ' The saved hours code is SelectedIndex + 1, so code 1 is 12 h, 2 is 16 h and 3 is 24 h.
        cboOre.Items.Add("12")
        cboOre.Items.Add("16")
        cboOre.Items.Add("24")
        ' The order of these eleven activities is what SetCarichiPersone reads as indiceAttivita 1
        ' to 11 and what is saved as the Tipo_Attivita code.
        cboAttivita.Items.Add("Seduto e in riposo")
        cboAttivita.Items.Add("Seduto,lavoro leggero, scuola")
        cboAttivita.Items.Add("Impiegato d'ufficio, alberghi, appartamenti, college")
        cboAttivita.Items.Add("In piedi leggero movimento, negozi, boutique")
        cboAttivita.Items.Add("Seduto o in leggero movimento, farmacie")
        cboAttivita.Items.Add("In piedi, leggero movimento, banche")
        cboAttivita.Items.Add("Lavoro sedentario, ristorante")
        cboAttivita.Items.Add("Lavoro leggero al banco, officina, assemblaggio")
        cboAttivita.Items.Add("Ballo moderato, sala da ballo")
        cboAttivita.Items.Add("In movimento 1.4 m/s, officina, lavoro pesante")
        cboAttivita.Items.Add("Lavoro pesante, bowling, fabbrica")
    End Sub

    ''' <summary>
    ''' Must follow the setting of TipoElemento: it lays out the panel for that type, fills the
    ''' combos and resets the values, with popolaCombo before Azzera so the SelectedIndex resets act
    ''' on filled combos.
    ''' </summary>
    Public Sub inizializza()
        Select Case TipoElemento
            Case 2
                gboxMain.Header = "Dati per la potenza estiva"
                ' Height 0 hides the first grid row for type 2, while type 3 sizes it to its
                ' content.
                grdMain.RowDefinitions(0).Height = New GridLength(0)
                grdOre.Visibility = Windows.Visibility.Visible
                grdPeso.Visibility = Windows.Visibility.Collapsed
                gboxInterni.Visibility = Windows.Visibility.Collapsed
                btnLink.IsEnabled = True
                txtUmidita.IsEnabled = True
                txtInfiltrazioni.IsEnabled = True
                txtTempAC.IsEnabled = True
                txtTempNC.IsEnabled = True
            Case 3
                gboxMain.Header = "Dati personalizzati"
                grdMain.RowDefinitions(0).Height = GridLength.Auto
                grdOre.Visibility = Windows.Visibility.Collapsed
                grdPeso.Visibility = Windows.Visibility.Visible
                gboxInterni.Visibility = Windows.Visibility.Visible
        End Select
        popolaCombo()
        Azzera()
    End Sub
    ''' <summary>
    ''' Fills the shared fields from the Potenza_Estiva node under xnE, or from fixed defaults when
    ''' that node is not found; the default branch leaves cboOre as it is.
    ''' </summary>
    Public Sub CaricaDefaultCarrier(ByVal xnE As Chilkat.Xml)
        Dim xnPot As Chilkat.Xml = XMLPointerToPath(xnE, "Potenza_Estiva")
        If xnPot IsNot Nothing Then
            ' With Option Compare Text this equality ignores case, so "true" or "TRUE" also set
            ' the lock.
            bLink = IIf(XMLValueFromPath(xnPot, "Locked") = "True", True, False)
            ' Called right after bLink is set so the temperature box and icon follow the loaded
            ' lock state.
            setButtonLink()
            txtTemperatura.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura"))
            txtUmidita.Text = LoadNum(XMLValueFromPath(xnPot, "Umidita_Aria"))
            ' Air changes are shown with one decimal place.
            txtInfiltrazioni.Text = LoadNum(XMLValueFromPath(xnPot, "Ricambi")).ToString("N01")
            txtTempNC.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura_Locali_NC"))
            txtTempAC.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura_Edificio_Adiacente"))
            ' Codice is one-based; subtracting 1 gives the combo index, so code 3 selects 24 and
            ' code 0 gives -1, which clears the selection.
            cboOre.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xnPot, "Numero_Ore_Funzionamento|Codice")) - 1)
        Else
            'Dati di default
            bLink = True
            setButtonLink()
            txtTemperatura.Text = tempDefault.ToString
            txtUmidita.Text = "50"
            txtInfiltrazioni.Text = "0,5"
            txtTempNC.Text = "0"
            txtTempAC.Text = "0"
        End If
        xnPot = Nothing
    End Sub
    ''' <summary>
    ''' When the temperature is locked, rewrites it from tempDefault, so callers can change
    ''' tempDefault first; with the lock off, the user's value is kept.
    ''' </summary>
    Public Sub ImpostaTemperatura()
        If bLink Then
            txtTemperatura.Text = tempDefault.ToString
        End If
    End Sub
    ''' <summary>
    ''' Loads the panel from xnE; a Potenza_Estiva child that is absent or has no children sends
    ''' control to CaricaDefaultCarrier on xmlzona, not on xnE, so the zone's values are shown.
    ''' </summary>
    Public Sub LeggiDatiCarrier(ByVal xnE As Chilkat.Xml)
        ' FindChild looks only at direct children, whereas CaricaDefaultCarrier resolves the node
        ' through XMLPointerToPath.
        Dim xnPot As Chilkat.Xml = xnE.FindChild("Potenza_Estiva")
        If xnPot IsNot Nothing Then
            If xnPot.NumChildren > 0 Then
                Select Case TipoElemento
                    Case 2 '-->Potenza estiva/invernale
                        bLink = IIf(XMLValueFromPath(xnPot, "Locked") = "True", True, False)
                        setButtonLink()
                        txtTemperatura.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura"))
                        txtUmidita.Text = LoadNum(XMLValueFromPath(xnPot, "Umidita_Aria"))
                        txtInfiltrazioni.Text = LoadNum(XMLValueFromPath(xnPot, "Ricambi")).ToString("N01")
                        txtTempNC.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura_Locali_NC"))
                        txtTempAC.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura_Edificio_Adiacente"))
                        cboOre.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xnPot, "Numero_Ore_Funzionamento|Codice")) - 1)
                    Case 3 '-->Carico Estivo
                        If xnPot Is Nothing Then Exit Select
                        ' Setting IsChecked raises Checked or Unchecked, which enables or disables
                        ' the input boxes before the values are filled.
                        chkDatiPersonalizzati.IsChecked = LoadBool(xnPot.GetChildContent("Dati_Personalizzati"))
                        If chkDatiPersonalizzati.IsChecked Then
                            bLink = IIf(XMLValueFromPath(xnPot, "Locked") = "True", True, False)
                            setButtonLink()
                            txtTemperatura.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura"))
                            txtUmidita.Text = LoadNum(XMLValueFromPath(xnPot, "Umidita_Aria"))
                            txtInfiltrazioni.Text = LoadNum(XMLValueFromPath(xnPot, "Ricambi")).ToString("N01")
                            txtTempNC.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura_Locali_NC"))
                            txtTempAC.Text = LoadNum(XMLValueFromPath(xnPot, "Temperatura_Edificio_Adiacente"))
                        Else
                            ' A non-custom room shows the zone's values from xmlzona, lock state
                            ' included.
                            CaricaDefaultCarrier(xmlzona)
                        End If
                        txtPeso.Text = LoadNum(XMLValueFromPath(xnPot, "Peso_Pareti")).ToString("N00")
                        ' Changing the activity raises SelectionChanged, recomputing the
                        ' per-person loads from the temperature loaded above; the saved values
                        ' read just after overwrite them, so the stored figures are what is shown.
                        cboAttivita.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xnPot, "Tipo_Attivita|Codice")) - 1)
                        txtNumPers.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Numero_Persone|Valore")).ToString
                        txtNumPersInizio.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Numero_Persone|Ora_Inizio")).ToString
                        txtNumPersOre.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Numero_Persone|Numero_Ore")).ToString
                        txtNumPersSimul.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Numero_Persone|Simultaneita")).ToString

                        txtSensibile.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Sensibile_Persona")).ToString
                        txtLatente.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Latente_Persona")).ToString


                        txtIlluminazione.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Illuminazione|Valore")).ToString
                        txtIlluminazioneInizio.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Illuminazione|Ora_Inizio")).ToString
                        txtIlluminazioneOre.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Illuminazione|Numero_Ore")).ToString
                        txtIlluminazioneSimul.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Illuminazione|Simultaneita")).ToString

                        txtMotori.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Motori_Elettrici|Valore")).ToString
                        txtMotoriInizio.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Motori_Elettrici|Ora_Inizio")).ToString
                        txtMotoriOre.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Motori_Elettrici|Numero_Ore")).ToString
                        txtMotoriSimul.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Motori_Elettrici|Simultaneita")).ToString
                        txtApparecchi.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Apparecchiature|Valore")).ToString
                        txtApparecchiInizio.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Apparecchiature|Ora_Inizio")).ToString
                        txtApparecchiOre.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Apparecchiature|Numero_Ore")).ToString
                        txtApparecchiSimul.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Apparecchiature|Simultaneita")).ToString
                        txtAltriSens.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Altro_Sensibile|Valore")).ToString
                        txtAltriSensInizio.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Altro_Sensibile|Ora_Inizio")).ToString
                        txtAltriSensOre.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Altro_Sensibile|Numero_Ore")).ToString
                        txtAltriSensSimul.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Altro_Sensibile|Simultaneita")).ToString
                        txtAltriLatente.Text = LoadNum(XMLValueFromPath(xnPot, "Carico_Termico|Altro_Latente")).ToString

                End Select
            Else
                CaricaDefaultCarrier(xmlzona)
            End If
        Else
            CaricaDefaultCarrier(xmlzona)
        End If
        xnPot = Nothing
    End Sub
    ''' <summary>
    ''' Appends the panel values as children of xnE, each text first passed through ReplaceComma;
    ''' NewChild adds rather than replaces, so saving twice into one node would leave every tag
    ''' twice.
    ''' </summary>
    Public Sub SalvaDatiCarrier(ByVal xnE As Chilkat.Xml)
        ' Only type 3 stores the custom-data flag.
        If TipoElemento = 3 Then
            xnE.NewChild("Dati_Personalizzati", IIf(chkDatiPersonalizzati.IsChecked, "True", "False"))
        End If
        xnE.NewChild("Temperatura", ReplaceComma(txtTemperatura.Text))
        ' Stores bLink so the next load restores the same lock state.
        xnE.NewChild("Locked", IIf(bLink = True, "True", "False"))
        xnE.NewChild("Umidita_Aria", ReplaceComma(txtUmidita.Text))
        xnE.NewChild("Ricambi", ReplaceComma(txtInfiltrazioni.Text))
        xnE.NewChild("Temperatura_Locali_NC", ReplaceComma(txtTempNC.Text))
        xnE.NewChild("Temperatura_Edificio_Adiacente", ReplaceComma(txtTempAC.Text))

        If TipoElemento = 2 Then
            Dim xnOre As Chilkat.Xml = xnE.NewChild("Numero_Ore_Funzionamento", "")
            ' One-based code saved with the displayed text; loading subtracts 1 to recover the
            ' index.
            xnOre.NewChild("Codice", CStr(cboOre.SelectedIndex + 1))
            xnOre.NewChild("Descrizione", cboOre.Text)
            ' After saving, copies the six shared values into rooms not marked as custom; the
            ' hours and the type 3 fields are not copied.
            AggiornaAmbientiNonPersonalizzati(xmlzona)
        End If
        If TipoElemento = 3 Then
            xnE.NewChild("Peso_Pareti", ReplaceComma(txtPeso.Text))

            Dim xnAtt As Chilkat.Xml = xnE.NewChild("Tipo_Attivita", "")
            ' Code is SelectedIndex + 1, so no selection saves 0.
            xnAtt.NewChild("Codice", CStr(cboAttivita.SelectedIndex + 1))
            xnAtt.NewChild("Descrizione", cboAttivita.Text)

            'Carico termico
            Dim xnCar As Chilkat.Xml = xnE.NewChild("Carico_Termico", "")
            'Numero persone
            Dim xnPer As Chilkat.Xml = xnCar.NewChild("Numero_Persone", "")
            xnPer.NewChild("Valore", ReplaceComma(txtNumPers.Text))
            xnPer.NewChild("Ora_Inizio", ReplaceComma(txtNumPersInizio.Text))
            xnPer.NewChild("Numero_Ore", ReplaceComma(txtNumPersOre.Text))
            xnPer.NewChild("Simultaneita", ReplaceComma(txtNumPersSimul.Text))
            xnCar.NewChild("Sensibile_Persona", ReplaceComma(txtSensibile.Text))
            xnCar.NewChild("Latente_Persona", ReplaceComma(txtLatente.Text))
            'illuminazione
            Dim xnIll As Chilkat.Xml = xnCar.NewChild("Illuminazione", "")
            xnIll.NewChild("Valore", ReplaceComma(txtIlluminazione.Text))
            xnIll.NewChild("Ora_Inizio", ReplaceComma(txtIlluminazioneInizio.Text))
            xnIll.NewChild("Numero_Ore", ReplaceComma(txtIlluminazioneOre.Text))
            xnIll.NewChild("Simultaneita", ReplaceComma(txtIlluminazioneSimul.Text))
            'motori
            Dim xnM As Chilkat.Xml = xnCar.NewChild("Motori_Elettrici", "")
            xnM.NewChild("Valore", ReplaceComma(txtMotori.Text))
            xnM.NewChild("Ora_Inizio", ReplaceComma(txtMotoriInizio.Text))
            xnM.NewChild("Numero_Ore", ReplaceComma(txtMotoriOre.Text))
            xnM.NewChild("Simultaneita", ReplaceComma(txtMotoriSimul.Text))
            'apparecchi
            Dim xnA As Chilkat.Xml = xnCar.NewChild("Apparecchiature", "")
            xnA.NewChild("Valore", ReplaceComma(txtApparecchi.Text))
            xnA.NewChild("Ora_Inizio", ReplaceComma(txtApparecchiInizio.Text))
            xnA.NewChild("Numero_Ore", ReplaceComma(txtApparecchiOre.Text))
            xnA.NewChild("Simultaneita", ReplaceComma(txtApparecchiSimul.Text))
            'sensibile
            Dim xnS As Chilkat.Xml = xnCar.NewChild("Altro_Sensibile", "")
            xnS.NewChild("Valore", ReplaceComma(txtAltriSens.Text))
            xnS.NewChild("Ora_Inizio", ReplaceComma(txtAltriSensInizio.Text))
            xnS.NewChild("Numero_Ore", ReplaceComma(txtAltriSensOre.Text))
            xnS.NewChild("Simultaneita", ReplaceComma(txtAltriSensSimul.Text))
            xnCar.NewChild("Altro_Latente", ReplaceComma(txtAltriLatente.Text))

        End If
    End Sub
    ''' <summary>
    ''' Walks each sibling from the first Ambienti|Ambiente and overwrites the six shared values in
    ''' its Potenza_Estiva with the panel's current inputs, skipping rooms marked as custom.
    ''' </summary>
    Private Sub AggiornaAmbientiNonPersonalizzati(ByVal xmlZ As Chilkat.Xml)
        Dim xnAmb As Chilkat.Xml
        Dim xnPot As Chilkat.Xml
        Dim xnDatiG As Chilkat.Xml
        Dim prossimo As Boolean = False
        xnAmb = XMLPointerToPath(xmlZ, "Ambienti|Ambiente")
        While xnAmb IsNot Nothing
            ' prossimo starts False for each room, so a room with neither flag is left unchanged.
            prossimo = False
            xnDatiG = XMLPointerToPath(xnAmb, "Dati_Generali")
            If xnDatiG.NumChildren > 0 Then
                ' The general-data flag is read first, and a Dati_Personalizzati child of
                ' Potenza_Estiva overrides it: a general flag of False with no local flag updates
                ' the room, while a local flag of True skips it whatever the general flag says.
                prossimo = Not LoadBool(XMLValueFromPath(xnDatiG, "Dati_Personalizzati")) 'Se sono personalizzati vanno bypassati
            End If
            xnPot = xnAmb.FindChild("Potenza_Estiva")
            ' Rooms without a Potenza_Estiva node are left untouched.
            If xnPot IsNot Nothing Then
                'Se sono personalizzati vanno bypassati
                If xnPot.HasChildWithTag("Dati_Personalizzati") Then
                    prossimo = Not LoadBool(xnPot.GetChildContent("Dati_Personalizzati"))
                End If
                If prossimo Then
                    xnPot.UpdateChildContent("Temperatura", ReplaceComma(txtTemperatura.Text))
                    xnPot.UpdateChildContent("Locked", IIf(bLink = True, "True", "False"))
                    xnPot.UpdateChildContent("Umidita_Aria", ReplaceComma(txtUmidita.Text))
                    xnPot.UpdateChildContent("Ricambi", ReplaceComma(txtInfiltrazioni.Text))
                    xnPot.UpdateChildContent("Temperatura_Locali_NC", ReplaceComma(txtTempNC.Text))
                    xnPot.UpdateChildContent("Temperatura_Edificio_Adiacente", ReplaceComma(txtTempAC.Text))
                End If
            End If
            ' The loop ends when NextSibling finds no further element.
            xnAmb = xnAmb.NextSibling
        End While
        xnDatiG = Nothing
        xnPot = Nothing
        xnAmb = Nothing
    End Sub
    ''' <summary>
    ''' Returns False if any check fails; every check runs, so all faulty fields are highlighted and
    ''' reported together, and when gCalcoloEstivo is False nothing is checked and True is returned.
    ''' </summary>
    Public Function ValidateForm() As Boolean
        Dim single1 As Single
        Dim bReturn As Boolean = True
        ' Clears earlier highlights first so fields corrected since the last call lose their
        ' salmon background.
        txtTemperatura.Background = Brushes.White
        txtUmidita.Background = Brushes.White
        txtTempNC.Background = Brushes.White
        txtTempAC.Background = Brushes.White
        cboOre.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOre.BorderThickness = New Thickness(1)
        txtTemperatura.Background = Brushes.White
        txtUmidita.Background = Brushes.White
        txtPeso.Background = Brushes.White
        txtInfiltrazioni.Background = Brushes.White
        txtNumPersSimul.Background = Brushes.White
        txtIlluminazioneSimul.Background = Brushes.White
        txtMotoriSimul.Background = Brushes.White
        txtApparecchiSimul.Background = Brushes.White
        txtAltriSensSimul.Background = Brushes.White
        If gCalcoloEstivo Then
            Select Case TipoElemento
                Case 2
                    ' A locked temperature is not checked; an unlocked one must lie above 0 and at
                    ' most 50.
                    If Not bLink Then
                        single1 = LoadNum(txtTemperatura.Text)
                        If single1 <= 0 Or single1 > 50 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per la temperatura a bulbo secco!")
                            txtTemperatura.Background = Brushes.Salmon
                            bReturn = False
                        End If
                    End If
                    single1 = LoadNum(txtUmidita.Text)
                    If single1 <= 0 Or single1 > 100 Then
                        ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per l'umidità relativa!")
                        txtUmidita.Background = Brushes.Salmon
                        bReturn = False
                    End If
                    ' Both adjacent-room temperatures must be above 0 and at most 100, so a value
                    ' of 0 fails.
                    single1 = LoadNum(txtTempNC.Text)
                    If single1 <= 0 Or single1 > 100 Then
                        ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per la temperatura degli ambienti adiacenti non climatizzati!")
                        txtTempNC.Background = Brushes.Salmon
                        bReturn = False
                    End If
                    single1 = LoadNum(txtTempAC.Text)
                    If single1 <= 0 Or single1 > 100 Then
                        ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per la temperatura degli ambienti adiacenti climatizzati!")
                        txtTempAC.Background = Brushes.Salmon
                        bReturn = False
                    End If
                    ' An empty hours choice, -1, is marked with a thick salmon border in place of
                    ' a background colour.
                    If cboOre.SelectedIndex = -1 Then
                        ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore per il numero ore giornaliere di attivazione dell'impianto!")
                        cboOre.BorderBrush = Brushes.Salmon
                        cboOre.BorderThickness = New Thickness(4)
                        bReturn = False
                    End If
                Case 3
                    ' The climate inputs are checked only for custom rooms.
                    If chkDatiPersonalizzati.IsChecked Then
                        If Not bLink Then
                            single1 = LoadNum(txtTemperatura.Text)
                            If single1 <= 0 Or single1 > 50 Then
                                ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per la temperatura a bulbo secco!")
                                txtTemperatura.Background = Brushes.Salmon
                                bReturn = False
                            End If
                        End If
                        single1 = LoadNum(txtUmidita.Text)
                        If single1 <= 0 Or single1 > 100 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per l'umidità relativa!")
                            txtUmidita.Background = Brushes.Salmon
                            bReturn = False
                        End If
                        single1 = LoadNum(txtTempNC.Text)
                        If single1 <= 0 Or single1 > 100 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per la temperatura degli ambienti adiacenti non climatizzati!")
                            txtTempNC.Background = Brushes.Salmon
                            bReturn = False
                        End If
                        single1 = LoadNum(txtTempAC.Text)
                        If single1 <= 0 Or single1 > 100 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per la temperatura degli ambienti adiacenti climatizzati!")
                            txtTempAC.Background = Brushes.Salmon
                            bReturn = False
                        End If
                    End If

                    single1 = LoadNum(txtPeso.Text)
                    ' Only zero is rejected for the wall weight; any other value, negative
                    ' included, passes.
                    If single1 = 0 Then
                        ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per il peso delle pareti sul pavimento!")
                        txtPeso.Background = Brushes.Salmon
                        bReturn = False
                    End If
                    single1 = LoadNum(txtInfiltrazioni.Text)
                    ' Air changes accept 0 up to 100, both ends included.
                    If single1 < 0 Or single1 > 100 Then
                        ucMsg.NuovoMessaggio(0, "Metodo Carrier: Inserire un valore valido per le infiltrazioni d'aria naturali!")
                        txtInfiltrazioni.Background = Brushes.Salmon
                        bReturn = False
                    End If
                    ' The persons' simultaneity is checked only once an activity is chosen.
                    If cboAttivita.SelectedIndex > -1 Then
                        single1 = LoadNum(txtNumPersSimul.Text)
                        ' Each simultaneity must be above 0 and at most 1, and only when its load
                        ' is positive: 0 with 5 persons fails, while 1.2 with 0 persons passes.
                        If single1 = 0 Or single1 > 1 Then
                            If LoadNum(txtNumPers.Text) > 0 Then
                                ucMsg.NuovoMessaggio(0, "Metodo Carrier: La simultaneità (persone presenti) è un valore compreso tra 0 e 1!")
                                txtNumPersSimul.Background = Brushes.Salmon
                                bReturn = False
                            End If
                        End If
                    End If

                    ' The same rule applies to lighting, motors, appliances and other sensible
                    ' loads; the other latent load has no simultaneity to check.
                    single1 = LoadNum(txtIlluminazioneSimul.Text)
                    If single1 = 0 Or single1 > 1 Then
                        If LoadNum(txtIlluminazione.Text) > 0 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: La simultaneità (illuminazione) è un valore compreso tra 0 e 1!")
                            txtIlluminazioneSimul.Background = Brushes.Salmon
                            bReturn = False
                        End If
                    End If

                    single1 = LoadNum(txtMotoriSimul.Text)
                    If single1 = 0 Or single1 > 1 Then
                        If LoadNum(txtMotori.Text) > 0 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: La simultaneità (motori) è un valore compreso tra 0 e 1!")
                            txtMotoriSimul.Background = Brushes.Salmon
                            bReturn = False
                        End If
                    End If

                    single1 = LoadNum(txtApparecchiSimul.Text)
                    If single1 = 0 Or single1 > 1 Then
                        If LoadNum(txtApparecchi.Text) > 0 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: La simultaneità (apparecchi) è un valore compreso tra 0 e 1!")
                            txtApparecchiSimul.Background = Brushes.Salmon
                            bReturn = False
                        End If
                    End If

                    single1 = LoadNum(txtAltriSensSimul.Text)
                    If single1 = 0 Or single1 > 1 Then
                        If LoadNum(txtAltriSens.Text) > 0 Then
                            ucMsg.NuovoMessaggio(0, "Metodo Carrier: La simultaneità (altri sensibile) è un valore compreso tra 0 e 1!")
                            txtAltriSensSimul.Background = Brushes.Salmon
                            bReturn = False
                        End If
                    End If

            End Select
        End If
        Return bReturn
    End Function
    ''' <summary>
    ''' Resets the panel to its defaults for the current type; inizializza calls it after the combos
    ''' are filled.
    ''' </summary>
    Public Sub Azzera()
        Select Case TipoElemento
            Case 2
                ' The lock is forced on and the temperature disabled, giving 26 for a fresh zone.
                bLink = True
                setButtonLink()
                txtTemperatura.IsEnabled = False
                txtTemperatura.Text = "26"
                txtUmidita.Text = "50"
                txtInfiltrazioni.Text = (0.5).ToString("N01")
                txtTempNC.Text = ""
                txtTempAC.Text = ""
                cboOre.SelectedIndex = -1
            Case 3
                ' Unchecking raises Unchecked, and with the box clear setButtonLink leaves the
                ' temperature and icon alone; bLink itself is not reset for type 3.
                chkDatiPersonalizzati.IsChecked = False
                txtTemperatura.IsEnabled = False
                btnLink.IsEnabled = False
                txtUmidita.IsEnabled = False
                txtInfiltrazioni.IsEnabled = False
                txtTempAC.IsEnabled = False
                txtTempNC.IsEnabled = False
                setButtonLink()
                txtTemperatura.Text = "26"
                txtUmidita.Text = "50"
                txtInfiltrazioni.Text = (0.5).ToString("N01")
                txtTempNC.Text = ""
                txtTempAC.Text = ""
                txtPeso.Text = ""
                ' Clearing the activity raises SelectionChanged, where SetCarichiPersone returns
                ' early; the two load boxes are then set to 0 below.
                cboAttivita.SelectedIndex = -1
                txtNumPers.Text = "0"
                txtNumPersInizio.Text = "0"
                txtNumPersOre.Text = "0"
                ' Simultaneity defaults to 1, so once loads are entered a reset room passes
                ' ValidateForm's check that it is above 0 and at most 1.
                txtNumPersSimul.Text = "1"
                txtSensibile.Text = "0"
                txtLatente.Text = "0"
                txtIlluminazione.Text = "0"
                txtIlluminazioneInizio.Text = "0"
                txtIlluminazioneOre.Text = "0"
                txtIlluminazioneSimul.Text = "1"
                txtMotori.Text = "0"
                txtMotoriInizio.Text = "0"
                txtMotoriOre.Text = "0"
                txtMotoriSimul.Text = "1"
                txtApparecchi.Text = "0"
                txtApparecchiInizio.Text = "0"
                txtApparecchiOre.Text = "0"
                txtApparecchiSimul.Text = "1"
                txtAltriSens.Text = "0"
                txtAltriSensInizio.Text = "0"
                txtAltriSensOre.Text = "0"
                txtAltriSensSimul.Text = "1"
                txtAltriLatente.Text = "0"
        End Select
    End Sub
End Class
