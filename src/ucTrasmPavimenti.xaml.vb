' Edits one floor element of a heat-loss model: it loads the fields of xmlElemento into the
' controls, lets the user choose between a manual transmittance and one read from a stored floor
' structure, turns an area formula into a surface, computes Hg, validates the inputs and writes
' everything back as children of xmlElemento. Loading runs inside bCarica so that the change
' handlers do not clear bSaved, and every later edit marks the control unsaved. bAreaLocked
' decides whether the area comes from the structure or from the user's formula. Saving goes Salva,
' then Applica (ValidateForm, then CalcolaHGPavimento), then SalvaXmlTVW, then creaXMLPavimento.
' Option Compare Text makes every string comparison below, such as = "True", case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ucTrasmPavimenti
    ''' <summary>
    ''' Element node that CaricaDati reads from and creaXMLPavimento appends to; it must be set
    ''' before the control loads, or nothing is shown.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml
    Public livello As String
    ''' <summary>
    ''' True while the shown values match what was last loaded or saved; the change handlers set it
    ''' to False.
    ''' </summary>
    Public bSaved As Boolean = True
    ''' <summary>
    ''' Correction factor derived from the bordering-environment combo; it is kept as a field, so an
    ''' index outside the mapped cases reuses the previous value.
    ''' </summary>
    Private btrg As Single
    ''' <summary>
    ''' Hg and area read by the last successful CaricaDatiStrutturaPAV, used to scale Hg to a
    ''' different surface.
    ''' </summary>
    Private HgDaStruttura As Single
    Private AreaDaStruttura As Single
    ''' <summary>
    ''' True during loading, so the change events fired by filling the controls do not count as user
    ''' edits.
    ''' </summary>
    Private bCarica As Boolean
    ''' <summary>
    ''' When True, the area and formula come from the structure and the formula box is disabled.
    ''' </summary>
    Private bAreaLocked As Boolean


    Private Sub ucTrasmPavimenti_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Set before inizializza because filling the combos and text boxes raises their change
        ' handlers.
        bCarica = True

        'Inizializza i controlli
        inizializza()
        'Aggancio Eventi
        AddHandler txtCodiceStruttura.CaricaComponenti, AddressOf CaricaCodPavimenti
        ' The code box raises these two events; they are wired to load the list of floor
        ' components and the data of the chosen code.
        AddHandler txtCodiceStruttura.CaricaDati, AddressOf CaricaDatiCodPavimento

        'Carico i valori
        CaricaDati()

        ' bSaved is forced back to True because loading may have run handlers that do not check
        ' bCarica.
        bCarica = False
        bSaved = True

    End Sub

    '-- SELECTION CHANGED

    Private Sub cmbOrigineTrasmittanzaNew_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineTrasmittanzaNew.SelectionChanged
        If Not bCarica Then bSaved = False

        ' Changing the origin clears the bordering environment and the structure code, so stale
        ' data from the other mode is not kept.
        cmbAmbienteConfinante.SelectedIndex = -1
        txtCodiceStruttura.txtBoxCodice.Text = ""

        Select Case cmbOrigineTrasmittanzaNew.SelectedIndex
            ' Index 1 means data from a structure: rows 1 and 3 are shown, row 5 collapses,
            ' description, transmittance and Hg become read-only, and statoBtnArea sets the
            ' formula box from the lock.
            Case 1
                grdDati.RowDefinitions(1).Height = GridLength.Auto
                grdDati.RowDefinitions(3).Height = GridLength.Auto
                grdDati.RowDefinitions(5).Height = New GridLength(0)

                txtDescrizione.IsEnabled = False
                statoBtnArea()
                txtTrasmittanza.IsEnabled = False
                txtHG.IsEnabled = False
                btnAreaLocked.Visibility = Windows.Visibility.Visible
            ' Any other index is manual entry: the lock button is hidden and unlocked, and
            ' description, formula and transmittance become editable.
            Case Else
                grdDati.RowDefinitions(1).Height = New GridLength(0)
                grdDati.RowDefinitions(3).Height = GridLength.Auto
                grdDati.RowDefinitions(5).Height = GridLength.Auto
                btnAreaLocked.Visibility = Windows.Visibility.Collapsed
                bAreaLocked = False
                txtDescrizione.IsEnabled = True
                txtformula.IsEnabled = True
                txtTrasmittanza.IsEnabled = True
        End Select

    End Sub

    Private Sub cmbAmbienteConfinante_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbAmbienteConfinante.SelectionChanged
        If Not bCarica Then bSaved = False
    End Sub

    '-- BUTTON CLICK

    Private Sub btnProspetto6_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto6.Click
        Dim frm As New frmProspettoNew
        frm.NomeFile = "11300-1_Prospetto_6.htm"

        'Dimensiona Window
        frm.dimensionaFrm()
        Dim ris = frm.ShowDialog()

        If ris Then
            Dim valori As String()
            ' The dialog result is split on its separator token, and the second part is taken as
            ' the combo index.
            valori = frm.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            cmbAmbienteConfinante.SelectedIndex = loadNum(valori(1))

            If Not bCarica Then bSaved = False
        End If
    End Sub

    '-- TEXT CHANGED

    Private Sub txtDescrizione_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtDescrizione.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtformula_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtformula.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtTrasmittanza_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtTrasmittanza.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtHG_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtHG.TextChanged
        If Not bCarica Then bSaved = False
    End Sub

    '-- CHECKED

    Private Sub chkHT_Checked(sender As Object, e As RoutedEventArgs) Handles chkHT.Checked
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub chkHT_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkHT.Unchecked
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub txtformula_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtformula.LostFocus
        ' Leaving the formula box recomputes the surface at once; Hg is only updated by the "="
        ' button, the lock button or Applica.
        txtSuperficie.Text = CalcoloFormula(txtformula.Text)

        If Not bCarica Then bSaved = False
    End Sub

    '-------------- BUTTON AREA LOCKED ------------

    Private Sub btnAreaLocked_Click(sender As Object, e As RoutedEventArgs) Handles btnAreaLocked.Click
        ' Toggles the lock, refreshes the icon and formula state (reloading structure data when
        ' locked), then recomputes Hg.
        If bAreaLocked Then
            bAreaLocked = False
        Else
            bAreaLocked = True
        End If
        statoBtnArea()
        CalcolaHGPavimento()
    End Sub

    Private Sub btnUguale_Click(sender As Object, e As RoutedEventArgs) Handles btnUguale.Click
        txtSuperficie.Text = CalcoloFormula(txtformula.Text)
        CalcolaHGPavimento()
    End Sub


    ''' <summary>
    ''' Locked shows the lock icon, disables the formula and reloads the structure, which fills the
    ''' formula and surface from it; unlocked only re-enables the formula.
    ''' </summary>
    Private Sub statoBtnArea()
        'Gestisce lo stato del buttone bloccato
        If bAreaLocked Then
            imgAreaLocked.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock
            txtformula.IsEnabled = False
            'carica il valore dell area e trasmittanza dalla struttura
            CaricaDatiStrutturaPAV(txtCodiceStruttura.txtBoxCodice.Text)
        Else
            imgAreaLocked.Kind = MaterialDesignThemes.Wpf.PackIconKind.LockOpen
            txtformula.IsEnabled = True

        End If
    End Sub

    Private Sub btnAreaLocked_PreviewDragEnter(sender As Object, e As DragEventArgs) Handles btnAreaLocked.PreviewDragEnter

    End Sub


    '-- NUMERO TEXTBOX : con " , " e " . " 
    Public Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        '  verifica che e.text sia un numero
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            '  decidere se il carattere sia un "."" o una "," 
            If e.Text = "." Or e.Text = "," Then
                With CType(sender, TextBox)
                    ' The typed separator is entered as separatoreDecimale at the caret.
                    .SelectedText = separatoreDecimale
                    .CaretIndex = .SelectionStart + .SelectionLength
                    e.Handled = True
                End With
            Else
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub CaricaCodPavimenti()
        txtCodiceStruttura.CaricaComponentiPavimenti()
        If Not bCarica Then bSaved = False
    End Sub

    Private Sub CaricaDatiCodPavimento()
        CaricaDatiStrutturaPAV(txtCodiceStruttura.txtBoxCodice.Text)
        If Not bCarica Then bSaved = False
    End Sub

    ''' <summary>
    ''' Returns False and leaves every field untouched when the code is empty or not found in the
    ''' "Pavimenti" archive; otherwise it fills description, transmittance and Hg, and fills the
    ''' area only when locked.
    ''' </summary>
    Private Function CaricaDatiStrutturaPAV(idStruttura As String) As Boolean
        Dim trovato As Boolean
        Dim t As Single
        Dim a As Single
        Dim desc As String
        Dim hg As Single
        Dim xmlStrutturaPavimento As Chilkat.Xml = Nothing

        If idStruttura = "" Then
            trovato = False

        Else
            'carica struttura da db
            If VerificaCodiceEsistente(UCase(idStruttura), xmlStrutturaPavimento, "Pavimenti") = False Then
                trovato = False
            Else
                t = loadNum(XMLValueFromPath(xmlStrutturaPavimento, "Dati_Componente|Output|Trasmittanza_Termica"))
                a = loadNum(XMLValueFromPath(xmlStrutturaPavimento, "Dati_Componente|Output|Superficie_Disperdente"))
                desc = getDescrizioneComponente(idStruttura, TipoArchivioDati.UTENTE)
                hg = loadNum(XMLValueFromPath(xmlStrutturaPavimento, "Dati_Componente|Output|Hg"))

                txtDescrizione.Text = desc
                txtTrasmittanza.Text = t.ToString("N03")
                'carica l'area solo se è lockata
                If bAreaLocked Then
                    txtformula.Text = a.ToString
                    txtSuperficie.Text = a.ToString("N02")
                End If
                ' Hg is assigned without formatting, unlike the transmittance above, which gets
                ' three decimals.
                txtHG.Text = hg
                'salvo le ultime Hg e area caricate per gestire ildisabilitato
                HgDaStruttura = hg
                AreaDaStruttura = a

                trovato = True
            End If
        End If

        Return trovato
    End Function

    Private Sub inizializza()
        popolaComboBox()

        ' popolaComboBox has just selected index 1, which already ran the SelectionChanged handler
        ' for the structure mode.
        If cmbOrigineTrasmittanzaNew.SelectedIndex = 1 Then txtformula.IsEnabled = False

        txtCodiceStruttura.txtBoxCodice.Text = ""
        txtDescrizione.Text = ""
        txtSuperficie.Text = ""
        txtformula.Text = ""
        txtformula.Tag = ""
        txtTrasmittanza.Text = ""
        txtHG.Text = ""
        chkHT.IsChecked = True
        ' A new element starts locked, and with an empty code statoBtnArea loads nothing.
        bAreaLocked = True
        statoBtnArea()

    End Sub

    Private Sub popolaComboBox()
        '------ Origine Trasmittanza -----
        With cmbOrigineTrasmittanzaNew
            .Items.Clear()
            For i = 0 To UBound(garrayOrigineTrasmittanzaPavimento)
                .Items.Add(garrayOrigineTrasmittanzaPavimento(i))
            Next
            ' Selecting index 1 here raises SelectionChanged, which sets the grid rows and the
            ' enabled state of the fields.
            .SelectedIndex = 1
        End With

        '------ Ambiente confinante --------
        With cmbAmbienteConfinante
            .Items.Clear()
            For i = 0 To UBound(garrayAmbienteConfinante)
                .Items.Add(garrayAmbienteConfinante(i))
            Next
            .SelectedIndex = -1
        End With

    End Sub

#Region "CARICA"

    ''' <summary>
    ''' Does nothing when xmlElemento is Nothing; the fields after the origin are read only when an
    ''' Origine_Dei_Dati child exists.
    ''' </summary>
    Public Sub CaricaDati()
        If Not xmlElemento Is Nothing Then
            Dim xn As Chilkat.Xml
            Dim desc As String = ""

            'Trattamento del secondo livello
            xn = xmlElemento.GetChildWithTag("Origine_Dei_Dati")
            If Not xn Is Nothing Then
                Dim trovato As Boolean = False
                desc = xn.GetChildContent("Descrizione")
                For i As Integer = 0 To garrayOrigineTrasmittanzaPavimento.Count - 1
                    If garrayOrigineTrasmittanzaPavimento(i) = desc Then
                        ' Setting the origin fires SelectionChanged, which clears the code and the
                        ' environment; that is why both are restored only after this block.
                        cmbOrigineTrasmittanzaNew.SelectedValue = desc
                        trovato = True
                    End If
                Next

                ' An unknown or empty origin description falls back to manual entry with
                ' environment index 3, which maps to btrg 1.
                If trovato = False Then
                    cmbOrigineTrasmittanzaNew.SelectedIndex = 0
                    cmbAmbienteConfinante.SelectedIndex = 3
                End If
            End If

            txtCodiceStruttura.txtBoxCodice.Text = xmlElemento.GetChildContent("Codice_Struttura")
            txtDescrizione.Text = xmlElemento.GetChildContent("Descrizione")

            If Not xn Is Nothing Then
                desc = XMLValueFromPath(xmlElemento, "Formula")
                ' "$" characters in the stored formula are shown as separatoreDecimale.
                If Not desc Is Nothing Then desc = desc.Replace("$", separatoreDecimale)
                txtformula.Text = desc

                txtSuperficie.Text = loadNum(xmlElemento.GetChildContent("Risultato")).ToString("N02")

                bAreaLocked = IIf(XMLValueFromPath(xmlElemento, "Area_Locked") = "True", True, False)
                ' When locked and the code is found, this reloads the formula and surface from the
                ' structure over the stored ones; transmittance and Hg are then overwritten by the
                ' stored values below.
                statoBtnArea()

                txtTrasmittanza.Text = loadNum(xmlElemento.GetChildContent("Trasmittanza_Termica")).ToString("N03")
                txtHG.Text = loadNum(xmlElemento.GetChildContent("Hg")).ToString("N03")
                ' Anything other than "False", including an empty value, leaves the box checked.
                chkHT.IsChecked = IIf(XMLValueFromPath(xmlElemento, "Ht") = "False", False, True)

                xn = xmlElemento.GetChildWithTag("Fattore_Di_Correzione")
                If Not xn Is Nothing Then
                    ' The stored Codice is SelectedIndex + 1 (see creaXMLPavimento), so 1 is
                    ' subtracted: Codice 3 selects index 2.
                    cmbAmbienteConfinante.SelectedIndex = loadNum(xn.GetChildContent("Codice")) - 1
                End If

                xn = Nothing
            End If
        End If
    End Sub
#End Region

    Private Sub CalcolaHGPavimento()

        ' Manual origin: Hg = area × transmittance × btrg, e.g. 50 m² × 0.8 × 0.45 (index 0) =
        ' 18.000.
        If cmbOrigineTrasmittanzaNew.SelectedIndex = 0 Then
            'prospetto 6 page 8
            Select Case cmbAmbienteConfinante.SelectedIndex
                ' Index -1 (no choice) and 3 give 1; 0 and 1 give 0.45; 2 gives 0.8.
                Case -1, 3
                    btrg = 1
                Case 0, 1
                    btrg = 0.45
                Case 2
                    btrg = 0.8
            End Select

            Dim area As Single = loadNum(txtSuperficie.Text)
            Dim trs As Single = loadNum(txtTrasmittanza.Text)

            Dim nHg As Single = area * trs * btrg

            txtHG.Text = nHg.ToString("N03")
        Else
            ' Structure origin: the structure's Hg is scaled by the surface ratio, e.g. Hg 12 on
            ' 40 m² with a 30 m² surface gives 12 / 40 × 30 = 9.000; a zero cached area gives 0.
            If bAreaLocked = False Then
                Dim appo As Single
                If AreaDaStruttura > 0 Then
                    appo = HgDaStruttura / AreaDaStruttura * loadNum(txtSuperficie.Text)
                Else
                    appo = 0
                End If
                txtHG.Text = appo.ToString("N03")
                Exit Sub
            Else
                Dim appo As Single
                If AreaDaStruttura > 0 Then
                    appo = HgDaStruttura / AreaDaStruttura * loadNum(txtSuperficie.Text)
                Else
                    appo = 0
                End If
                txtHG.Text = appo.ToString("N03")
            End If
        End If

    End Sub

    '############
    ' VALIDAZIONE
    '############

    Public Function ValidateForm() As Boolean
        ' Returns True when any check failed, so callers proceed only on False; every check runs,
        ' so all messages and highlights are shown together.
        ValidateForm = False

        Dim bErr As Boolean = False
        Dim nAppo As Single
        Dim maxSuperficie As Long = 9999999

        'Ad ogni nuovo accesso resetto i msg e profilo
        ucMsg.CancellaMessaggi()

        '----- Resetto le formattazioni
        txtDescrizione.Background = Brushes.White
        txtTrasmittanza.Background = Brushes.White
        txtSuperficie.Background = Brushes.White
        txtCodiceStruttura.txtBoxCodice.Background = Brushes.White
        txtformula.Background = Brushes.White

        '{-- Controllo Descrizione
        If txtDescrizione.Text = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            bErr = True
        End If
        '--}

        '--- Controllo trasmittanza
        Dim v As Single = loadNum(txtTrasmittanza.Text)
        ' The transmittance must be greater than 0 and no more than 7.
        If v <= 0 Or v > 7 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza!")
            txtTrasmittanza.Background = Brushes.Salmon
            bErr = True
        End If

        If cmbOrigineTrasmittanzaNew.SelectedIndex = 1 Then
            'carica da struttura

            Dim idStruttura As String = txtCodiceStruttura.txtBoxCodice.Text

            ' Reloading the structure here also refreshes description, transmittance and Hg (and
            ' the area when locked) after they have been checked.
            If Not CaricaDatiStrutturaPAV(idStruttura) Then
                ucMsg.NuovoMessaggio(0, "Codice struttura pavimento non valido!")
                txtCodiceStruttura.txtBoxCodice.Background = Brushes.Salmon
                bErr = True
            End If
        End If

        '-- Controllo formula
        If Trim(txtformula.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "La formula inserita non è valida!")
            txtformula.Background = Brushes.Salmon
            bErr = True
        Else
            ' The area is range-checked below against the value recomputed from the formula.
            txtSuperficie.Text = CalcoloFormula(txtformula.Text)
        End If

        '--- Controllo superificie
        nAppo = loadNum(txtSuperficie.Text)
        ' The recomputed surface must be greater than 0 and no more than maxSuperficie.
        If nAppo <= 0 Or nAppo > maxSuperficie Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la superficie disperdente del pavimento!")
            txtSuperficie.Background = Brushes.Salmon
            bErr = True
        End If

        Return bErr
    End Function

#Region "Creazione XML"

    Public Sub creaXMLPavimento()

        ' The existing Riscaldamento and Raffrescamento flags of the element become 1 or 0, so
        ' each Valore child is either the full surface or zero.
        Dim r As Integer = IIf(XMLValueFromPath(xmlElemento, "Riscaldamento") = "True", 1, 0)
        Dim rf As Integer = IIf(XMLValueFromPath(xmlElemento, "Raffrescamento") = "True", 1, 0)
        Dim xn As Chilkat.Xml
        Dim xn1 As Chilkat.Xml

        ' Codice is stored 1-based; CaricaDati looks up the origin by Descrizione instead.
        xn = xmlElemento.NewChild("Origine_Dei_Dati", "")
        xn.NewChild("Codice", cmbOrigineTrasmittanzaNew.SelectedIndex + 1)
        xn.NewChild("Descrizione", cmbOrigineTrasmittanzaNew.Text)

        xmlElemento.NewChild("Codice_Struttura", txtCodiceStruttura.txtBoxCodice.Text)
        xmlElemento.NewChild("Descrizione", txtDescrizione.Text)
        xmlElemento.NewChild("Formula", ReplaceSeparatoreDecimale(txtformula.Text))
        xmlElemento.NewChild("Unita_Misura", "m²")
        xmlElemento.NewChild("Risultato", ReplaceComma(txtSuperficie.Text))

        xn1 = xmlElemento.NewChild("Valore", "")
        xn1.NewChild("Riscaldamento", ReplaceComma(loadNum(txtSuperficie.Text) * r))
        xn1.NewChild("Raffrescamento", ReplaceComma(loadNum(txtSuperficie.Text) * rf))

        xmlElemento.NewChild("Area_Locked", IIf(bAreaLocked, "True", "False"))
        xmlElemento.NewChild("Trasmittanza_Termica", ReplaceComma(txtTrasmittanza.Text))
        ' The correction factor node is written only for manual origin, yet Btrg below is written
        ' for both origins from the current environment index.
        If cmbOrigineTrasmittanzaNew.SelectedIndex = 0 Then
            xn1 = xmlElemento.NewChild("Fattore_Di_Correzione", "")
            xn1.NewChild("Codice", cmbAmbienteConfinante.SelectedIndex + 1)
            xn1.NewChild("Descrizione", cmbAmbienteConfinante.Text)
        End If
        Select Case cmbAmbienteConfinante.SelectedIndex
            Case -1, 3
                btrg = 1
            Case 0, 1
                btrg = 0.45
            Case 2
                btrg = 0.8
        End Select

        xmlElemento.NewChild("Btrg", ReplaceComma(btrg.ToString("N02")))
        xmlElemento.NewChild("Hg", ReplaceComma(txtHG.Text))
        xmlElemento.NewChild("Ht", IIf(chkHT.IsChecked.Value, "True", "False"))

    End Sub
#End Region

    Private Sub PavChanged()
        bSaved = False
    End Sub

    ''' <summary>
    ''' Writes nothing unless Applica succeeds; SalvaXmlTVW runs before the element's children are
    ''' appended.
    ''' </summary>
    Public Function Salva(xn0 As Chilkat.Xml, confTmp As AmbienteConfinante, TipoC As String) As Boolean
        Dim bOk As Boolean = False
        If Applica() Then
            SalvaXmlTVW(xn0, confTmp, TipoC)
            creaXMLPavimento()
            bSaved = True
            bOk = True
        End If
        Return bOk
    End Function

    ''' <summary>
    ''' On success, recomputes Hg and leaves the control marked unsaved; only Salva sets bSaved to
    ''' True.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bOk As Boolean = False
        If ValidateForm() = False Then
            CalcolaHGPavimento()
            bSaved = False
            bOk = True
        End If
        Return bOk
    End Function

    ''' <summary>
    ''' Resets the controls to their defaults without touching xmlElemento or bSaved.
    ''' </summary>
    Public Sub Azzera()
        inizializza()
    End Sub


End Class
