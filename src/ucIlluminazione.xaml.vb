' A WPF user control edits the lighting data of one building unit, kept under an "Illuminazione"
' child of xmlElemento: installed power, day and night operating hours, the factors FC, FD and FO
' (FO built from FA and FoC) and two parasitic energy values. On Loaded it fills the fixed combos,
' sets defaults, reads the use category and, when that is not -1, loads the category tables and
' the saved values. Each derived factor has a lock image: locked means the Calcolo* functions fill
' the field and it is disabled, unlocked means the user types it. Salva runs Applica
' (ValidateForm, then Calcolo) and, on success, SalvaDati rebuilds the XML subtree, storing combo
' selections as 1-based "Codice" values that LeggiDati reads back minus one. Option Compare Text
' makes string comparisons case-insensitive, such as the "True" checks and the list-text check
' when reloading room types.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Chilkat

Public Class ucIlluminazione
    ''' <summary>
    ''' Starts as an empty node; LeggiDati reads it during Loaded, so saved data appears only if the
    ''' node holds an "Illuminazione" child with children by then.
    ''' </summary>
    Public xmlElemento As Xml = New Xml
    ''' <summary>
    ''' Integer use category from RecuperaDestinazioneUso: -1 keeps the room-type combo off and
    ''' skips loading, 2 to 13 pick rows in the hour, room-type and FA tables, and 99 forces FA to
    ''' manual entry in ValidateForm.
    ''' </summary>
    Public cmbDestinazioneUso As Integer

    ''' <summary>
    ''' Order matters: inizializza fills the combos and locks first, the hour and room-type tables
    ''' need cmbDestinazioneUso, and LeggiDati must run after the room-type list exists because it
    ''' bounds the saved index by the list's item count.
    ''' </summary>
    Private Sub ucIlluminazione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        inizializza()
        cmbDestinazioneUso = RecuperaDestinazioneUso()
        ' With -1 the room-type combo stays disabled and empty and no saved values are read, so
        ' the form keeps the inizializza defaults.
        If cmbDestinazioneUso <> -1 Then
            cboTipoLocale.IsEnabled = True
            CaricaTempiGiornoNotte()
            CaricaValoriComboLocale()
            LeggiDati()
        End If
    End Sub

    Private Sub cboOrigineDatiTempi_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiTempi.SelectionChanged
        ' Switching to the table source fills the hours from the category table and locks them;
        ' switching to manual just enables the two boxes.
        CaricaTempiGiornoNotte()
    End Sub
    Private Sub cboFC_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFC.SelectionChanged
        ' Index 0 computes FC from the maintenance factor, so row 1 of grdFC is shown and FC is
        ' read-only; index 1 hides that row and lets FC be typed.
        Select Case cboFC.SelectedIndex
            Case 0
                grdFC.RowDefinitions(1).Height = GridLength.Auto
                txtFC.IsEnabled = False
            Case 1
                grdFC.RowDefinitions(1).Height = New GridLength(0)
                txtFC.IsEnabled = True
        End Select
    End Sub
    Private Sub cboFO_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFO.SelectionChanged
        LayoutFO()
    End Sub
    Private Sub cboTipoLocale_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoLocale.SelectionChanged
        ' The computed FA is always refreshed into Tag, but it reaches the text only while the
        ' lock is on, so a manually typed FA survives room-type changes.
        txtFA.Tag = CalcoloFA(cboTipoLocale.SelectedIndex, cmbDestinazioneUso)
        If common.getButtonLock(imgLockFA) = True Then
            txtFA.Text = CStr(txtFA.Tag)
        End If
    End Sub
    Private Sub cboAccensioneSpegnimento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAccensioneSpegnimento.SelectionChanged
        ' Same pattern as FA: the computed FoC waits in Tag and is shown only while locked.
        txtFOC.Tag = CalcoloFoC(chkPresenzaAssenza.IsChecked, cboAccensioneSpegnimento.SelectedIndex)
        If common.getButtonLock(imgLockFoC) = True Then
            txtFOC.Text = CStr(txtFOC.Tag)
        End If
    End Sub

    Private Sub btnLockFD_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFD.Click
        ' lck is the state before the click: the box becomes editable exactly when it was locked
        ' and is now unlocked. Relocking (lck False) replaces the text with a freshly computed FD,
        ' not a cached value.
        Dim lck As Boolean = common.getButtonLock(imgLockFD)
        common.setButtonLock(imgLockFD, Not lck)
        txtFD.IsEnabled = lck
        If lck = False Then
            txtFD.Text = CStr(calcoloFD())
        End If
    End Sub
    Private Sub btnLockFA_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFA.Click
        ' Relocking restores the FA last computed by the room-type handler from Tag, so no
        ' recalculation happens here.
        Dim lck As Boolean = common.getButtonLock(imgLockFA)
        common.setButtonLock(imgLockFA, Not lck)
        txtFA.IsEnabled = lck
        If lck = False Then
            txtFA.Text = CStr(txtFA.Tag)
        End If
    End Sub
    Private Sub btnLockFoC_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFoC.Click
        ' Relocking restores the FoC cached in Tag by the switching-mode handler.
        Dim lck As Boolean = common.getButtonLock(imgLockFoC)
        common.setButtonLock(imgLockFoC, Not lck)
        txtFOC.IsEnabled = lck
        If lck = False Then
            txtFOC.Text = CStr(txtFOC.Tag)
        End If
    End Sub
    Private Sub btnLockEmerg_Click(sender As Object, e As RoutedEventArgs) Handles btnLockEmerg.Click
        ' Tag holds the default 1 set in inizializza and AzzeraCampi, so relocking returns to it.
        Dim lck As Boolean = common.getButtonLock(imgLockEmerg)
        common.setButtonLock(imgLockEmerg, Not lck)
        txtEnEmergenza.IsEnabled = lck
        If lck = False Then
            txtEnEmergenza.Text = CStr(txtEnEmergenza.Tag)
        End If
    End Sub
    Private Sub btnLockAuto_Click(sender As Object, e As RoutedEventArgs) Handles btnLockAuto.Click
        ' Tag holds the default 5 set in inizializza and AzzeraCampi.
        Dim lck As Boolean = common.getButtonLock(imgLockAuto)
        common.setButtonLock(imgLockAuto, Not lck)
        txtEnAuto.IsEnabled = lck
        If lck = False Then
            txtEnAuto.Text = CStr(txtEnAuto.Tag)
        End If
    End Sub

    Private Sub chkCentralizzato_Checked(sender As Object, e As RoutedEventArgs) Handles chkCentralizzato.Checked
        ' Centralized lighting gives FO = 1 in CalcoloFO regardless of the other flags, so both
        ' dependent boxes are cleared and disabled and FO is set to 1 at once.
        chkSalaRiunione.IsEnabled = False
        chkSalaRiunione.IsChecked = False
        chkArea30.IsEnabled = False
        chkArea30.IsChecked = False
        txtFO.Text = CStr(1)
        LayoutFO()
    End Sub
    Private Sub chkCentralizzato_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkCentralizzato.Unchecked
        ' Both boxes become selectable again but stay cleared, so nothing from before
        ' centralization comes back.
        chkSalaRiunione.IsEnabled = True
        chkSalaRiunione.IsChecked = False
        chkArea30.IsEnabled = True
        chkArea30.IsChecked = False
        LayoutFO()
    End Sub
    Private Sub chkSalaRiunione_Checked(sender As Object, e As RoutedEventArgs) Handles chkSalaRiunione.Checked
        ' A meeting room cancels the area-over-30 shortcut in CalcoloFO (that shortcut needs
        ' salaRiunioni False), so the area box is cleared and locked out.
        chkArea30.IsEnabled = False
        chkArea30.IsChecked = False
    End Sub
    Private Sub chkSalaRiunione_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkSalaRiunione.Unchecked
        chkArea30.IsEnabled = True
    End Sub
    Private Sub chkArea30_Checked(sender As Object, e As RoutedEventArgs) Handles chkArea30.Checked
        ' Area over 30 without a meeting room gives FO = 1, so row 6 of grdFO (hidden in the same
        ' cases by LayoutFO) is collapsed and FO is filled with 1.
        grdFO.RowDefinitions(6).Height = New GridLength(0)
        txtFO.Text = CStr(1)
        LayoutFO()
    End Sub
    Private Sub chkArea30_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkArea30.Unchecked
        ' Row 6 is shown again, and LayoutFO decides whether centralization still hides it.
        grdFO.RowDefinitions(6).Height = GridLength.Auto
        LayoutFO()
    End Sub
    Private Sub chkPresenzaAssenza_Checked(sender As Object, e As RoutedEventArgs) Handles chkPresenzaAssenza.Checked
        ' Clearing the items drops the selection to -1. The four indices map in CalcoloFoC with
        ' detection on to 0.95, 0.9, 0.9 and 0.8.
        With cboAccensioneSpegnimento
            .Items.Clear()
            .Items.Add("Accensione automatica/regolazione automatica")
            .Items.Add("Accensione e spegnimento automatico")
            .Items.Add("Accensione manuale, regolazione e spegnimento automatico")
            .Items.Add("Accensione manuale e spegnimento automatico")
        End With
    End Sub
    Private Sub chkPresenzaAssenza_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkPresenzaAssenza.Unchecked
        ' Without presence detection only two modes exist; CalcoloFoC maps index 0 to 1 and index
        ' 1 to 0.95.
        With cboAccensioneSpegnimento
            .Items.Clear()
            .Items.Add("Manuale")
            .Items.Add("Manuale + ulteriore segnale di spegnimento generale automatico")
        End With
    End Sub

    ''' <summary>
    ''' Char.IsNumber accepts any Unicode numeric character, not only 0-9. A typed '.' or ',' is
    ''' entered as separatoreDecimale at the caret.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)

        ' Leaving Handled False lets WPF insert the digit normally.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
            Exit Sub
        End If
        If e.Text = "." Or e.Text = "," Then
            Dim tb As TextBox = sender
            tb.SelectedText = separatoreDecimale
            ' Assigning SelectedText leaves the inserted separator selected, so the caret is moved
            ' past it to keep typing from overwriting it.
            tb.CaretIndex = tb.SelectionStart + tb.SelectionLength
            e.Handled = True
            Exit Sub
        End If
        ' Every other character is swallowed, including a minus sign, so negative values cannot be
        ' typed into boxes wired to this handler.
        e.Handled = True
    End Sub

    Private Sub inizializza()
        ' Checking presence detection fires its Checked handler, which fills the switching-mode
        ' combo with the four automatic modes.
        popolaCombo()
        chkPresenzaAssenza.IsChecked = True

        ' All five locks start locked with their boxes disabled; the two parasitic energies get
        ' defaults in both Text and Tag so unlocking and relocking returns to them.
        common.setButtonLock(imgLockFD, True)
        txtFD.IsEnabled = False
        common.setButtonLock(imgLockFA, True)
        txtFA.IsEnabled = False
        common.setButtonLock(imgLockFoC, True)
        txtFOC.IsEnabled = False
        common.setButtonLock(imgLockAuto, True)
        txtEnAuto.IsEnabled = False
        txtEnAuto.Text = "5"
        txtEnAuto.Tag = 5
        common.setButtonLock(imgLockEmerg, True)
        txtEnEmergenza.IsEnabled = False
        txtEnEmergenza.Text = "1"
        txtEnEmergenza.Tag = 1
    End Sub
    ''' <summary>
    ''' Each source combo starts at index 1 (manual). Setting SelectedIndex after the items exist
    ''' fires the SelectionChanged handlers, which lay out grdFC, run LayoutFO and enable the hour
    ''' boxes.
    ''' </summary>
    Private Sub popolaCombo()
        cboFC.Items.Clear()
        With cboFC
            .Items.Add("UNI EN 15193:2008 Appendice E.3")
            .Items.Add("Inserimento manuale")
            .SelectedIndex = 1
        End With

        cboFO.Items.Clear()
        With cboFO
            .Items.Add("UNI EN 15193:2008 Appendice D")
            .Items.Add("Inserimento manuale")
            .SelectedIndex = 1
        End With

        cboOrigineDatiTempi.Items.Clear()
        With cboOrigineDatiTempi
            .Items.Add("UNI/TS 11300:2014 Prospetto D.1")
            .Items.Add("Inserimento manuale")
            .SelectedIndex = 1
        End With

        cboIlluminamento.Items.Clear()
        With cboIlluminamento
            .Items.Add("fino a 300 lux")
            .Items.Add("da 300 a 500 lux")
            .Items.Add("da 500 a 750 lux")
        End With
        ' The room-type list depends on the use category, so it stays empty and disabled until
        ' Loaded finds a valid category.
        cboTipoLocale.IsEnabled = False
        cboTipoLocale.Items.Clear()

        cboPenetrazione.Items.Clear()
        With cboPenetrazione
            .Items.Add("debole")
            .Items.Add("media")
            .Items.Add("forte")
        End With

        cboControllo.Items.Clear()
        With cboControllo
            .Items.Add("Manuale")
            .Items.Add("Automatica, dipendente dalla luce diurna")
        End With
    End Sub
    ''' <summary>
    ''' Returns the form to almost the inizializza state; unlike inizializza, presence detection
    ''' ends unchecked, which, when it was checked, makes its handler load the two manual switching
    ''' modes.
    ''' </summary>
    Private Sub AzzeraCampi()
        txtPn.Text = Nothing
        cboOrigineDatiTempi.SelectedIndex = 1
        txtTn.Text = Nothing
        txtTd.Text = Nothing
        cboFC.SelectedIndex = 1
        txtMF.Text = Nothing
        txtFC.Text = Nothing
        txtFD.Text = Nothing
        cboIlluminamento.SelectedIndex = -1
        cboPenetrazione.SelectedIndex = -1
        cboControllo.SelectedIndex = -1
        ' Index 1 runs LayoutFO, which clears and disables the three FO checkboxes, so the next
        ' three assignments only confirm that state.
        cboFO.SelectedIndex = 1
        chkCentralizzato.IsChecked = False
        chkSalaRiunione.IsChecked = False
        chkArea30.IsChecked = False
        ' Clearing the room type fires its handler, which may write CalcoloFA(-1, …) = 0 into FA
        ' while locked; FA is blanked afterwards so that 0 does not remain.
        cboTipoLocale.SelectedIndex = -1
        chkPresenzaAssenza.IsChecked = False
        txtFA.Text = Nothing
        txtFOC.Text = Nothing
        txtFO.Text = Nothing
        common.setButtonLock(imgLockFD, True)
        txtFD.IsEnabled = False
        common.setButtonLock(imgLockFA, True)
        txtFA.IsEnabled = False
        common.setButtonLock(imgLockFoC, True)
        txtFOC.IsEnabled = False
        common.setButtonLock(imgLockAuto, True)
        txtEnAuto.IsEnabled = False
        txtEnAuto.Text = CStr(5)
        txtEnAuto.Tag = 5
        common.setButtonLock(imgLockEmerg, True)
        txtEnEmergenza.IsEnabled = False
        txtEnEmergenza.Text = CStr(1)
        txtEnEmergenza.Tag = 1
    End Sub
    Private Sub LeggiDati()
        Dim elementoXML As Xml
        ' Nothing is read when the node is missing or has no children, which is also the state
        ' Elimina leaves, so the form keeps its defaults.
        elementoXML = XMLPointerToPath(xmlElemento, "Illuminazione")
        If elementoXML Is Nothing Then Exit Sub
        If elementoXML.NumChildren = 0 Then Exit Sub

        txtPn.Text = LoadNum(XMLValueFromPath(elementoXML, "Potenza_Installata"))
        ' Codice is stored 1-based, hence the minus one. Selecting index 0 fills the table hours
        ' via the handler, and the next two assignments overwrite them with the saved hours.
        cboOrigineDatiTempi.SelectedIndex = LoadNum(XMLValueFromPath(elementoXML, "Tempi_Operativita|Origine_Dei_Dati|Codice")) - 1
        'descr perso
        txtTd.Text = LoadNum(XMLValueFromPath(elementoXML, "Tempi_Operativita|Tempi_Operativita_Diurna"))
        txtTn.Text = LoadNum(XMLValueFromPath(elementoXML, "Tempi_Operativita|Tempi_Operativita_Notturna"))

        cboFC.SelectedIndex = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Illuminamento_Costante_FC|Origine_Dei_Dati|Codice")) - 1
        ' The maintenance factor is restored only when FC was computed; in manual mode the box
        ' stays empty.
        If cboFC.SelectedIndex = 0 Then
            txtMF.Text = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Illuminamento_Costante_FC|Fattore_Manutenzione"))
        End If
        txtFC.Text = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Illuminamento_Costante_FC|FC"))

        ' Codice 1 (ind 0) means FD was computed. In this single-line If both statements before
        ' Else form the Then branch and both after it form the Else branch.
        Dim ind As Integer = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Utilizzo_FD|Origine_Dei_Dati|Codice")) - 1 'descr perso
        If ind = 0 Then common.setButtonLock(imgLockFD, True) : txtFD.IsEnabled = False Else common.setButtonLock(imgLockFD, False) : txtFD.IsEnabled = True
        cboIlluminamento.SelectedIndex = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Utilizzo_FD|Illuminamento_Mantenuto|Codice")) - 1 'descr perso
        cboPenetrazione.SelectedIndex = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Utilizzo_FD|Penetrazione_Luce_Diurna|Codice")) - 1 'descr perso
        cboControllo.SelectedIndex = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Utilizzo_FD|Controllo_Illuminazione_Artificiale|Codice")) - 1 'descr perso
        txtFD.Text = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Utilizzo_FD|FD"))

        ' Setting the FO source runs LayoutFO; index 1 clears and disables the FO checkboxes,
        ' which is why they are restored only in the computed case below.
        cboFO.SelectedIndex = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Origine_Dei_Dati|Codice")) - 1 'descr perso
        If cboFO.SelectedIndex = 0 Then
            ' SalvaDati writes "True" or "False", and the comparison ignores case. The Checked
            ' handlers of earlier boxes clear later ones, so the reading order decides which saved
            ' flags survive.
            chkCentralizzato.IsChecked = IIf(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Illuminazione_Centralizzata") = "True", True, False)
            chkSalaRiunione.IsChecked = IIf(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Sala_Riunione") = "True", True, False)
            chkArea30.IsChecked = IIf(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Area_Maggiore_30") = "True", True, False)
            ' Presence detection must be set before the switching mode because its handler
            ' rebuilds that list; a selection made first would be lost.
            chkPresenzaAssenza.IsChecked = IIf(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Rilevamento_PresenzaAssenza") = "True", True, False)
            cboAccensioneSpegnimento.SelectedIndex = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Accensione_Spegnimento|Codice")) - 1 'descr perso

            ' SalvaDati writes code 1 for a locked (computed) FoC and 2 for a manual one, so 1
            ' minus 1 = 0 selects the locked branch.
            If LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Fattore_FOC|Origine_Dei_Dati|Codice")) - 1 = 0 Then
                common.setButtonLock(imgLockFoC, True)
                txtFOC.IsEnabled = False
            Else
                common.setButtonLock(imgLockFoC, False)
                txtFOC.IsEnabled = True
            End If
            txtFOC.Text = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Fattore_FOC|FOC"))
        End If

        ' A saved index beyond the current list becomes -1. For example, code 6 saved under a
        ' category whose list has three items gives l = 5 > 2, so nothing is selected.
        Dim l As Integer = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Tipo_Locale|Codice")) - 1
        If l <= cboTipoLocale.Items.Count - 1 Then
            ' This fires the room-type handler, which may write a computed FA; the saved FA read
            ' below replaces it.
            cboTipoLocale.SelectedIndex = l
        Else
            cboTipoLocale.SelectedIndex = -1
        End If
        'descr perso
        If LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Fattore_Assenza|Origine_Dei_Dati|Codice")) - 1 = 0 Then
            common.setButtonLock(imgLockFA, True)
            txtFA.IsEnabled = False
        Else
            common.setButtonLock(imgLockFA, False)
            txtFA.IsEnabled = True
        End If
        txtFA.Text = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|Fattore_Assenza|FA"))
        txtFO.Text = LoadNum(XMLValueFromPath(elementoXML, "Fattore_Dipendenza_Occupazione_FO|FO"))

        ' Code 1 means the emergency energy was left on its locked default; in both branches the
        ' saved value is then loaded into the box.
        If LoadNum(XMLValueFromPath(elementoXML, "Energia_Parassita|Illuminazione_Emergenza|Origine_Dei_Dati|Codice")) - 1 = 0 Then
            common.setButtonLock(imgLockEmerg, True)
            txtEnEmergenza.IsEnabled = False
            txtEnEmergenza.Text = txtEnEmergenza.Tag
        Else
            common.setButtonLock(imgLockEmerg, False)
            txtEnEmergenza.IsEnabled = True
        End If
        txtEnEmergenza.Text = LoadNum(XMLValueFromPath(elementoXML, "Energia_Parassita|Illuminazione_Emergenza|Valore"))

        ' Same convention for the automatic-control energy; the saved value is loaded after the
        ' lock state is set.
        If LoadNum(XMLValueFromPath(elementoXML, "Energia_Parassita|Illuminazione_Automatica|Origine_Dei_Dati|Codice")) - 1 = 0 Then
            common.setButtonLock(imgLockAuto, True)
            txtEnAuto.IsEnabled = False
            txtEnAuto.Text = txtEnAuto.Tag
        Else
            common.setButtonLock(imgLockAuto, False)
            txtEnAuto.IsEnabled = True
        End If
        txtEnAuto.Text = LoadNum(XMLValueFromPath(elementoXML, "Energia_Parassita|Illuminazione_Automatica|Valore"))

    End Sub


    ''' <summary>
    ''' Index 0 (computed FO) enables the checkboxes and makes FO read-only; row 6 is hidden when
    ''' centralized or area over 30 is checked, the cases where CalcoloFO returns 1 without FA or
    ''' FoC.
    ''' </summary>
    Private Sub LayoutFO()
        Select Case cboFO.SelectedIndex
            Case 0
                chkCentralizzato.IsEnabled = True
                chkSalaRiunione.IsEnabled = True
                chkArea30.IsEnabled = True
                txtFO.IsEnabled = False
                If chkCentralizzato.IsChecked = True Then
                    grdFO.RowDefinitions(6).Height = New GridLength(0)
                Else
                    If chkArea30.IsChecked = True Then
                        grdFO.RowDefinitions(6).Height = New GridLength(0)
                    Else
                        grdFO.RowDefinitions(6).Height = GridLength.Auto
                    End If
                End If
            Case 1
                ' Clearing a box fires its Unchecked handler, which re-enables the others, so each
                ' box is disabled only after the previous ones are cleared.
                chkCentralizzato.IsChecked = False
                chkCentralizzato.IsEnabled = False
                chkSalaRiunione.IsChecked = False
                chkSalaRiunione.IsEnabled = False
                chkArea30.IsChecked = False
                chkArea30.IsEnabled = False
                grdFO.RowDefinitions(6).Height = New GridLength(0)
                txtFO.IsEnabled = True
        End Select
    End Sub

    ''' <summary>
    ''' The combo is re-enabled on every call so a source that is not the table can be chosen again
    ''' after a category change.
    ''' </summary>
    Private Sub CaricaTempiGiornoNotte()
        cboOrigineDatiTempi.IsEnabled = True
        Dim t_mn, t_mg As Single
        Select Case cboOrigineDatiTempi.SelectedIndex
            Case 0
                txtTd.IsEnabled = False
                txtTn.IsEnabled = False
                ' Day and night hours come from a fixed table per use category; for example,
                ' category 3 gives 2250 day and 250 night. Categories without a row leave both at
                ' 0.
                Select Case cmbDestinazioneUso
                    Case Is <= 1
                        ' Categories up to 1 have no table row, so the source is forced back to
                        ' manual; that assignment re-enters this method through the handler and
                        ' enables the hour boxes before the combo is disabled.
                        cboOrigineDatiTempi.SelectedIndex = 1
                        cboOrigineDatiTempi.IsEnabled = False
                    Case 2
                        t_mg = 3000
                        t_mn = 2000
                    Case 3
                        t_mg = 2250
                        t_mn = 250
                    Case 4
                        t_mg = 3000
                        t_mn = 2000
                    Case 5, 7 ' Bar, pub, sale da ballo, sale da gioco, etc.
                        t_mg = 1250
                        t_mn = 1250
                    Case 6
                        t_mg = 1250
                        t_mn = 250
                    Case 8
                        t_mg = 3000
                        t_mn = 2000
                    Case 9, 10, 11
                        t_mg = 2000
                        t_mn = 2000
                    Case 12
                        t_mg = 1800
                        t_mn = 200
                    Case 13
                        t_mg = 2500
                        t_mn = 1500
                End Select
                txtTd.Text = CStr(t_mg)
                txtTn.Text = CStr(t_mn)
            Case 1
                txtTd.IsEnabled = True
                txtTn.IsEnabled = True
        End Select
    End Sub
    ''' <summary>
    ''' The previous index and first item text are captured before clearing, because Clear resets
    ''' the selection to -1.
    ''' </summary>
    Private Sub CaricaValoriComboLocale()
        Dim v As Integer
        Dim t As String = ""
        v = cboTipoLocale.SelectedIndex
        If cboTipoLocale.Items.Count > 0 Then
            t = cboTipoLocale.Items(0).ToString
        End If
        With cboTipoLocale
            .Items.Clear()
            ' The item order of each list is the tipolocale index that CalcoloFA looks up for the
            ' same category, so the two tables must change together.
            Select Case cmbDestinazioneUso
                Case 2
                    .Items.Add("Ingressi, reception, spazi comuni, bar e assimilabili")
                    .Items.Add("Corridoi e assimilabili")
                    .Items.Add("Sale conferenza, sale riunioni e assimilabili")
                    .Items.Add("Stanze")
                    .Items.Add("Servizi igienici, magazzini e assimilabili")
                Case 3
                    .Items.Add("Ingressi,receptions")
                    .Items.Add("Uffici open-space")
                    .Items.Add("Uffici singoli")
                    .Items.Add("Corridoi e assimilabili")
                    .Items.Add("Sale conferenza, sale riunioni, rest-room e assimilabili")
                    .Items.Add("Servizi igienici, magazzini e assimilabili")
                Case 4
                    .Items.Add("Stanze, corridoi, sale d'aspetto, spazi aperti al pubblico e assimilabili, sale per esami clinici, sale operatorie")
                    .Items.Add("Laboratori")
                    .Items.Add("Magazzini e assimilabili")
                Case 5, 6, 7 ' Bar, pub, sale da ballo, sale da gioco, etc.
                    .Items.Add("Sale, aree aperte al pubblico")
                    .Items.Add("Magazzini e assimilabili")
                    .Items.Add("Servizi igienici")
                Case 8
                    .Items.Add("Aree vendite, aree aperte al pubblico")
                    .Items.Add("Magazzini e assimilabili")
                    .Items.Add("Servizi igienici")
                Case 9, 10, 11
                    .Items.Add("Aree dove si svolgono le attività sportive/ricreative, aree aperte al pubblico, spogliatoi e locali docce")
                    .Items.Add("Magazzini e assimilabili")
                    .Items.Add("Servizi igienici")
                Case 12
                    .Items.Add("Aule e uffici scolastici")
                    .Items.Add("Corridoi e assimilabili")
                    .Items.Add("Sale per insegnanti, laboratori, aule didattiche non regolarmente occupate")
                    .Items.Add("Servizi igienici")
                Case 13
                    .Items.Add("Aree produttive/spazi lavorativi")
                    .Items.Add("Magazzini e assimilabili")
                    .Items.Add("Rest-room e assimilabili")
                    .Items.Add("Servizi igienici")
            End Select
        End With
        ' The old selection is restored only if the rebuilt list starts with the same text,
        ' meaning the same list. Categories 5, 6 and 7 share one list, so moving among them keeps
        ' the room type.
        If cboTipoLocale.Items.Count > 0 AndAlso t = cboTipoLocale.Items(0).ToString Then
            cboTipoLocale.SelectedIndex = v
        End If

    End Sub

    ''' <summary>
    ''' Refreshes only the derived fields whose source is computation, in dependency order: FC, FD,
    ''' then FA and FoC before FO, because CalcoloFO reads FA and FoC back from their boxes. Manual
    ''' (unlocked) fields are left as typed.
    ''' </summary>
    Private Function Calcolo() As Boolean
        If cboFC.SelectedIndex = 0 Then
            txtFC.Text = CStr(CalcoloFC(LoadNum(txtMF.Text)))
        End If
        If getButtonLock(imgLockFD) = True Then
            txtFD.Text = CStr(calcoloFD())
        End If
        If cboFO.SelectedIndex = 0 Then
            ' FA and FoC are recomputed only when their lock is on and FO itself is computed; FO
            ' is then always rebuilt from the boxes' current contents.
            If getButtonLock(imgLockFA) Then txtFA.Text = CStr(CalcoloFA(cboTipoLocale.SelectedIndex, cmbDestinazioneUso))
            If getButtonLock(imgLockFoC) Then txtFOC.Text = CStr(CalcoloFoC(chkPresenzaAssenza.IsChecked, cboAccensioneSpegnimento.SelectedIndex))
            txtFO.Text = CStr(CalcoloFO(chkCentralizzato.IsChecked, chkArea30.IsChecked, chkSalaRiunione.IsChecked, LoadNum(txtFA.Text), LoadNum(txtFOC.Text)))
        End If

        Dim ret As Boolean = True
        Dim wEu As Single
        wEu = LoadNum(txtPn.Text) * LoadNum(txtFC.Text) *
            (LoadNum(txtTd.Text) * LoadNum(txtFO.Text) * LoadNum(txtFD.Text) +
            LoadNum(txtTn.Text) * LoadNum(txtFO.Text)) / 1000
        Return ret
    End Function
    ''' <summary>
    ''' Two-level lookup: category first, then the room-type index in the order
    ''' CaricaValoriComboLocale lists it. For example, category 3 with index 4 (meeting rooms) gives
    ''' 0.5. An unknown category or index -1 returns 0.
    ''' </summary>
    Private Function CalcoloFA(tipolocale As Integer, cdu As Integer) As Single
        Dim v As Single

        Select Case cdu
            Case 2
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0.4
                    Case 2
                        v = 0.5
                    Case 3
                        v = 0.6
                    Case 4
                        v = 0.9
                End Select
            Case 3
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0
                    Case 2
                        v = 0.1
                    Case 3
                        v = 0.4
                    Case 4
                        v = 0.5
                    Case 5
                        v = 0.9
                End Select
            Case 4
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0.2
                    Case 2
                        v = 0.9
                End Select
            Case 5, 6, 7 ' Bar, pub, sale da ballo, sale da gioco, etc.
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0.2
                    Case 2
                        v = 0.9
                End Select
            Case 8
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0.2
                    Case 2
                        v = 0.9
                End Select
            Case 9, 10, 11
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0.2
                    Case 2
                        v = 0.9
                End Select
            Case 12
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0.4
                    Case 2
                        v = 0.5
                    Case 3
                        v = 0.9
                End Select
            Case 13
                Select Case tipolocale
                    Case 0
                        v = 0
                    Case 1
                        v = 0.2
                    Case 2
                        v = 0.5
                    Case 3
                        v = 0.9
                End Select
        End Select
        CalcoloFA = v
    End Function
    Private Function CalcoloFC(mf As Single) As Single
        Dim v As Single
        ' The result is rounded to two decimals by formatting and then converted back to Single on
        ' assignment. For example, mf = 0.8 gives (1 + 0.8) / 2 = 0.9.
        v = Format((1 + mf) / 2, "0.00")
        Return v
    End Function
    ''' <summary>
    ''' FD = 1 − FDS·FDC, rounded to four decimals, with gamma taken from DClimatici.platitudine.
    ''' For example, illuminance index 0, penetration index 0, control index 0 and gamma 45 give FDS
    ''' = 1.2425 − 0.0117·45 = 0.716, FDC = 0.2 and FD = 1 − 0.1432 = 0.8568.
    ''' </summary>
    Private Function calcoloFD() As Single

        Dim gamma As Single = DClimatici.platitudine
        Dim v As Single
        Dim FdShadingIndex As Single = CalcoloFDS(cboIlluminamento.SelectedIndex, cboPenetrazione.SelectedIndex, gamma)
        Dim FdCotrollIndex As Single = CalcoloFDC(cboControllo.SelectedIndex, cboPenetrazione.SelectedIndex)
        v = Format(1 - (FdShadingIndex * FdCotrollIndex), "0.0000")
        Return v
    End Function
    ''' <summary>
    ''' Looked up by control mode and daylight penetration; an index of -1 in either returns 0,
    ''' which makes FD equal to 1.
    ''' </summary>
    Private Function CalcoloFDC(controllo As Integer, Pen As Integer) As Single
        Dim v As Single
        Select Case controllo
            Case 0
                Select Case Pen
                    Case 0
                        v = 0.2
                    Case 1
                        v = 0.3
                    Case 2
                        v = 0.4
                End Select
            Case 1
                Select Case Pen
                    Case 0
                        v = 0.75
                    Case 1
                        v = 0.77
                    Case 2
                        v = 0.85
                End Select
        End Select
        Return v
    End Function
    ''' <summary>
    ''' A linear function of gamma, with slope and intercept chosen by illuminance and penetration;
    ''' when either index is -1 the function returns 0 before the lookup.
    ''' </summary>
    Private Function CalcoloFDS(Ill As Integer, Pen As Integer, gamma As Single) As Single

        Dim k As Single
        Dim o As Single

        Dim v As Single
        If Ill = -1 OrElse Pen = -1 Then Return v
        Select Case Ill
            Case 0
                Select Case Pen
                    Case 0
                        k = 1.2425
                        o = -0.0117
                    Case 1
                        k = 1.3097
                        o = -0.0106
                    Case 2
                        k = 1.2904
                        o = -0.0088
                End Select
            Case 1
                Select Case Pen
                    Case 0
                        k = 0.9432
                        o = -0.0094
                    Case 1
                        k = 1.2425
                        o = -0.0117
                    Case 2
                        k = 1.322
                        o = -0.011
                End Select
            Case 2
                Select Case Pen
                    Case 0
                        k = 0.6692
                        o = -0.0067
                    Case 1
                        k = 1.0054
                        o = -0.0098
                    Case 2
                        k = 1.2812
                        o = -0.0121
                End Select
        End Select
        v = k + o * gamma
        Return (v)

    End Function
    ''' <summary>
    ''' Both flag shortcuts give 1. Otherwise the result is piecewise in fa and rounded to two
    ''' decimals: with FOc = 0.9, fa = 0.1 gives 1 − 0.1·0.1/0.2 = 0.95, fa = 0.4 gives 0.9 + 0.2 −
    ''' 0.4 = 0.7, and fa = 0.95 gives (7 − 9)·(−0.05) = 0.1. An fa outside 0 to 1 returns 0.
    ''' </summary>
    Private Function CalcoloFO(centralizzato As Boolean, area30 As Boolean, salaRiunioni As Boolean, fa As Single, FOc As Single) As Single
        Dim v As Single
        If centralizzato = True Then
            v = 1
        Else
            If area30 = True AndAlso salaRiunioni = False Then
                v = 1
            Else
                If fa >= 0 And fa < 0.2 Then
                    v = Format(CDbl(1 - (1 - FOc) * fa / 0.2), "0.00")
                ElseIf fa >= 0.2 And fa < 0.9 Then
                    v = Format(FOc + 0.2 - fa, "0.00")
                ElseIf fa >= 0.9 And fa <= 1 Then
                    v = Format((7 - 10 * FOc) * (fa - 1), "0.00")
                End If
            End If
        End If
        Return v
    End Function
    ''' <summary>
    ''' The index means different modes depending on presence detection, matching the two lists the
    ''' checkbox handlers load. Any index without an entry, including -1, returns 0.
    ''' </summary>
    Private Function CalcoloFoC(presenzaassenza As Boolean, accensioneSpegnimento As Integer) As Single
        Dim v As Single
        Select Case presenzaassenza
            Case True
                Select Case accensioneSpegnimento
                    Case 0
                        v = 0.95
                    Case 1
                        v = 0.9
                    Case 2
                        v = 0.9
                    Case 3
                        v = 0.8
                End Select
            Case False
                Select Case accensioneSpegnimento
                    Case 0
                        v = 1
                    Case 1
                        v = 0.95
                End Select
        End Select
        Return v
    End Function
    ''' <summary>
    ''' Rebuilds the whole subtree: an existing node is emptied and refilled, a missing one is
    ''' created. Every field is written whatever its source mode, and numeric text goes through
    ''' ReplaceComma before storage.
    ''' </summary>
    Private Sub SalvaDati()
        Dim elementoXML As Xml

        elementoXML = XMLPointerToPath(xmlElemento, "Illuminazione")

        If elementoXML Is Nothing Then
            elementoXML = xmlElemento.NewChild("Illuminazione", "")
        Else
            elementoXML.RemoveAllChildren()
        End If

        elementoXML.NewChild("Potenza_Installata", ReplaceComma(txtPn.Text))

        Dim n_Tempi_Operativita As Xml = elementoXML.NewChild("Tempi_Operativita", "")
        Dim origine As Xml
        origine = n_Tempi_Operativita.NewChild("Origine_Dei_Dati", "")
        ' Codice is SelectedIndex + 1, so no selection is stored as 0, which LeggiDati turns back
        ' into -1.
        origine.NewChild("Codice", CStr(cboOrigineDatiTempi.SelectedIndex + 1))
        ' The combos hold plain strings, so SelectedValue is the item text itself.
        origine.NewChild("Descrizione", cboOrigineDatiTempi.SelectedValue)
        n_Tempi_Operativita.NewChild("Tempi_Operativita_Diurna", ReplaceComma(txtTd.Text))
        n_Tempi_Operativita.NewChild("Tempi_Operativita_Notturna", ReplaceComma(txtTn.Text))

        Dim n_Fattore_Illuminamento_Costante_FC As Xml = elementoXML.NewChild("Fattore_Illuminamento_Costante_FC", "")
        Dim origineCalcolo As Xml
        origineCalcolo = n_Fattore_Illuminamento_Costante_FC.NewChild("Origine_Dei_Dati", "")
        origineCalcolo.NewChild("Codice", cboFC.SelectedIndex + 1)
        origineCalcolo.NewChild("Descrizione", cboFC.SelectedValue)
        n_Fattore_Illuminamento_Costante_FC.NewChild("Fattore_Manutenzione", ReplaceComma(txtMF.Text))
        n_Fattore_Illuminamento_Costante_FC.NewChild("FC", ReplaceComma(txtFC.Text))

        Dim n_Fattore_Utilizzo_FD As Xml = elementoXML.NewChild("Fattore_Utilizzo_FD", "")
        Dim origine_FD As Xml
        origine_FD = n_Fattore_Utilizzo_FD.NewChild("Origine_Dei_Dati", "")
        ' Locked gives 0 + 1 = 1 and unlocked 1 + 1 = 2, the same 1 = computed, 2 = manual codes
        ' written for the other factors.
        origine_FD.NewChild("Codice", CStr(IIf(getButtonLock(imgLockFD), 0, 1) + 1))
        origine_FD.NewChild("Descrizione", "")

        Dim ill As Xml = n_Fattore_Utilizzo_FD.NewChild("Illuminamento_Mantenuto", "")
        ill.NewChild("Codice", cboIlluminamento.SelectedIndex + 1)
        ill.NewChild("Descrizione", cboIlluminamento.SelectedValue)

        Dim pdl As Xml = n_Fattore_Utilizzo_FD.NewChild("Penetrazione_Luce_Diurna", "")
        pdl.NewChild("Codice", cboPenetrazione.SelectedIndex + 1)
        pdl.NewChild("Descrizione", cboPenetrazione.SelectedValue)

        Dim ctr As Xml = n_Fattore_Utilizzo_FD.NewChild("Controllo_Illuminazione_Artificiale", "")
        ctr.NewChild("Codice", cboControllo.SelectedIndex + 1)
        ctr.NewChild("Descrizione", cboControllo.SelectedValue)
        n_Fattore_Utilizzo_FD.NewChild("FD", ReplaceComma(txtFD.Text))

        Dim n_Fattore_Dipendenza_Occupazione_FO As Xml = elementoXML.NewChild("Fattore_Dipendenza_Occupazione_FO", "")
        Dim origine_FO As Xml
        origine_FO = n_Fattore_Dipendenza_Occupazione_FO.NewChild("Origine_Dei_Dati", "")
        origine_FO.NewChild("Codice", cboFO.SelectedIndex + 1)
        origine_FO.NewChild("Descrizione", cboFO.SelectedValue)
        n_Fattore_Dipendenza_Occupazione_FO.NewChild("Illuminazione_Centralizzata", IIf(chkCentralizzato.IsChecked, "True", "False"))
        n_Fattore_Dipendenza_Occupazione_FO.NewChild("Sala_Riunione", IIf(chkSalaRiunione.IsChecked, "True", "False"))
        n_Fattore_Dipendenza_Occupazione_FO.NewChild("Area_Maggiore_30", IIf(chkArea30.IsChecked, "True", "False"))

        Dim tp_loc As Xml = n_Fattore_Dipendenza_Occupazione_FO.NewChild("Tipo_Locale", "")
        tp_loc.NewChild("Codice", cboTipoLocale.SelectedIndex + 1)
        tp_loc.NewChild("Descrizione", cboTipoLocale.SelectedValue)
        n_Fattore_Dipendenza_Occupazione_FO.NewChild("Rilevamento_PresenzaAssenza", IIf(chkPresenzaAssenza.IsChecked, "True", "False"))
        Dim acspg As Xml = n_Fattore_Dipendenza_Occupazione_FO.NewChild("Accensione_Spegnimento", "")
        acspg.NewChild("Codice", cboAccensioneSpegnimento.SelectedIndex + 1)
        acspg.NewChild("Descrizione", cboAccensioneSpegnimento.SelectedValue)

        Dim n_Fattore_Assenza As Xml = n_Fattore_Dipendenza_Occupazione_FO.NewChild("Fattore_Assenza", "")
        Dim orig_fa As Xml = n_Fattore_Assenza.NewChild("Origine_Dei_Dati", "")
        ' Code and description follow the lock state, and LeggiDati only checks whether the code
        ' equals 1.
        orig_fa.NewChild("Codice", CStr(IIf(getButtonLock(imgLockFA), 1, 2)))
        orig_fa.NewChild("Descrizione", CStr(IIf(getButtonLock(imgLockFA), "Da Calcolo", "Inserimento manuale")))
        n_Fattore_Assenza.NewChild("FA", ReplaceComma(txtFA.Text))

        Dim n_Fattore_FOC As Xml = n_Fattore_Dipendenza_Occupazione_FO.NewChild("Fattore_FOC", "")
        Dim orig_FOC As Xml = n_Fattore_FOC.NewChild("Origine_Dei_Dati", "")
        orig_FOC.NewChild("Codice", CStr(IIf(getButtonLock(imgLockFoC), 1, 2)))
        orig_FOC.NewChild("Descrizione", CStr(IIf(getButtonLock(imgLockFoC), "Da Calcolo", "Inserimento manuale")))

        n_Fattore_FOC.NewChild("FOC", ReplaceComma(txtFOC.Text))
        n_Fattore_Dipendenza_Occupazione_FO.NewChild("FO", ReplaceComma(txtFO.Text))

        Dim n_Energia_Parassita As Xml = elementoXML.NewChild("Energia_Parassita", "")
        Dim ill_Emerg As Xml = n_Energia_Parassita.NewChild("Illuminazione_Emergenza", "")
        Dim orig_ie As Xml = ill_Emerg.NewChild("Origine_Dei_Dati", "")
        orig_ie.NewChild("Codice", CStr(IIf(getButtonLock(imgLockEmerg), 1, 2)))
        orig_ie.NewChild("Descrizione", CStr(IIf(getButtonLock(imgLockEmerg), "Da Calcolo", "Inserimento manuale")))
        ill_Emerg.NewChild("Valore", ReplaceComma(txtEnEmergenza.Text))

        Dim ill_aut As Xml = n_Energia_Parassita.NewChild("Illuminazione_Automatica", "")
        Dim orig_au As Xml = ill_aut.NewChild("Origine_Dei_Dati", "")
        orig_au.NewChild("Codice", CStr(IIf(getButtonLock(imgLockAuto), 1, 2)))
        orig_au.NewChild("Descrizione", CStr(IIf(getButtonLock(imgLockAuto), "Da Calcolo", "Inserimento manuale")))

        ill_aut.NewChild("Valore", ReplaceComma(txtEnAuto.Text))

    End Sub
    ''' <summary>
    ''' The "Illuminazione" node is kept but emptied, which makes a later LeggiDati exit early, and
    ''' the fields are reset to defaults.
    ''' </summary>
    Public Function Elimina() As Boolean

        Dim elementoXML As Xml
        elementoXML = XMLPointerToPath(xmlElemento, "Illuminazione")
        If Not elementoXML Is Nothing Then
            elementoXML.RemoveAllChildren()
        End If
        AzzeraCampi()
    End Function
    ''' <summary>
    ''' Resets all highlights, then checks every field without stopping at the first problem, so all
    ''' messages and colored fields show together; the result is True when nothing failed.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim errore As Boolean = False
        Dim wVal As Single
        Dim wMax As Long = 9999999

        ucMsg.CancellaMessaggi()
        txtPn.Background = Brushes.White
        txtTd.Background = Brushes.White
        txtMF.Background = Brushes.White
        txtFC.Background = Brushes.White

        cboIlluminamento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboIlluminamento.BorderThickness = New Thickness(1)
        cboPenetrazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPenetrazione.BorderThickness = New Thickness(1)
        cboControllo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboControllo.BorderThickness = New Thickness(1)
        txtFD.Background = Brushes.White


        cboTipoLocale.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoLocale.BorderThickness = New Thickness(1)
        cboAccensioneSpegnimento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboAccensioneSpegnimento.BorderThickness = New Thickness(1)

        txtFOC.Background = Brushes.White

        txtFA.Background = Brushes.White
        txtFO.Background = Brushes.White
        txtEnEmergenza.Background = Brushes.White
        txtEnAuto.Background = Brushes.White

        'Validazioni
        wVal = LoadNum(txtPn.Text)
        ' Installed power must be greater than 0 and at most wMax; 0, negative and oversized
        ' values are rejected alike.
        If wVal <= 0 Or wVal > wMax Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido nella potenza totale installata per l'illuminazione!")
            txtPn.Background = Brushes.Salmon
            errore = True
        End If
        ' Day hours are checked only when not taken from the table.
        If cboOrigineDatiTempi.SelectedIndex <> 0 Then
            wVal = LoadNum(txtTd.Text)
            If wVal <= 0 Or wVal > wMax Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per i tempi di operatività diurna!")
                txtTd.Background = Brushes.Salmon
                errore = True
            End If
        End If

        ' The maintenance factor is checked only for computed FC and FC only for manual FC; the
        ' two conditions cover each source once.
        If cboFC.SelectedIndex <> 1 Then
            wVal = LoadNum(txtMF.Text)
            If wVal <= 0 Or wVal > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il fattore di manutenzione!")
                txtMF.Background = Brushes.Salmon
                errore = True
            End If
        End If

        If cboFC.SelectedIndex <> 0 Then
            wVal = LoadNum(txtFC.Text)
            If wVal <= 0 Or wVal > wMax Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido FC!")
                txtFC.Background = Brushes.Salmon
                errore = True
            End If
        End If

        If cboIlluminamento.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per l'illuminamento mantenuto!")
            cboIlluminamento.BorderBrush = Brushes.Salmon
            cboIlluminamento.BorderThickness = New Thickness(4)
            errore = True
        End If
        If cboPenetrazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per la penetrazione della luce diurna!")
            cboPenetrazione.BorderBrush = Brushes.Salmon
            cboPenetrazione.BorderThickness = New Thickness(4)
            errore = True
        End If
        If cboControllo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per il controllo illuminazione artificiale!")
            cboControllo.BorderBrush = Brushes.Salmon
            cboControllo.BorderThickness = New Thickness(4)
            errore = True
        End If
        wVal = LoadNum(txtFD.Text)
        ' A locked FD is computed later by Calcolo, so only a typed FD must lie in (0, 1].
        If getButtonLock(imgLockFD) = False AndAlso (wVal <= 0 Or wVal > 1) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore FD!")
            txtFD.Background = Brushes.Salmon
            errore = True
        End If

        ' Category 99 has no FA table, so FA is unlocked and its lock button disabled; this runs
        ' before the FA check below, which therefore always applies to that category.
        If cmbDestinazioneUso = 99 Then
            common.setButtonLock(imgLockFA, False)
            btnLockFA.IsEnabled = False
            txtFA.IsEnabled = True
        Else
            btnLockFA.IsEnabled = True
            If getButtonLock(imgLockFA) Then txtFA.IsEnabled = False
        End If

        ' The room type is required only while FA is computed from it.
        If getButtonLock(imgLockFA) AndAlso cboTipoLocale.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di locale!")
            cboTipoLocale.BorderBrush = Brushes.Salmon
            cboTipoLocale.BorderThickness = New Thickness(4)
            errore = True
        End If

        ' FoC matters only when FO is computed and neither centralized nor area over 30 is
        ' checked, since those flags give FO = 1 without FoC.
        If cboFO.SelectedIndex <> 1 Then
            If chkCentralizzato.IsChecked = False And chkArea30.IsChecked = False Then
                If cboAccensioneSpegnimento.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per accensione / spegnimento!")
                    cboAccensioneSpegnimento.BorderBrush = Brushes.Salmon
                    cboAccensioneSpegnimento.BorderThickness = New Thickness(4)
                    errore = True
                End If
                If getButtonLock(imgLockFoC) = False Then
                    wVal = LoadNum(txtFOC.Text)
                    If wVal <= 0 Or wVal > 1 Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il fattore FoC!")
                        txtFOC.Background = Brushes.Salmon
                        errore = True
                    End If
                End If


            End If
        End If

        ' A manual FA must lie in (0, 1]; 0 is rejected here even though CalcoloFA can produce it.
        wVal = LoadNum(txtFA.Text)
        If getButtonLock(imgLockFA) = False AndAlso (wVal <= 0 Or wVal > 1) Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il fattore di assenza!")
            txtFA.Background = Brushes.Salmon
            errore = True
        End If

        ' FO text is checked only when entered manually.
        If cboFO.SelectedIndex <> 0 Then
            wVal = LoadNum(txtFO.Text)
            If wVal <= 0 Or wVal > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il fattore FoC!")
                txtFO.Background = Brushes.Salmon
                errore = True
            End If
        End If

        If getButtonLock(imgLockEmerg) = False Then
            wVal = LoadNum(txtEnEmergenza.Text)
            ' Unlike the factors, 0 is accepted for both parasitic energies; emergency allows up
            ' to 1 and automatic control up to 5.
            If wVal < 0 Or wVal > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'energia per l'illuminazione d'emergenza!")
                txtEnEmergenza.Background = Brushes.Salmon
                errore = True
            End If
        End If

        If getButtonLock(imgLockAuto) = False Then
            wVal = LoadNum(txtEnAuto.Text)
            If wVal < 0 Or wVal > 5 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per l'energia per i comandi di illuminazione automatici!")
                txtEnAuto.Background = Brushes.Salmon
                errore = True
            End If
        End If

        Return Not errore
    End Function

    Public Sub Salva()
        ' Data is written only after validation passes and the derived fields have been
        ' recomputed; message type 2 marks success, while ValidateForm posts type 0 messages.
        If Applica() Then
            SalvaDati()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    Public Function Applica() As Boolean
        Dim ris = False
        ' Calcolo runs only on valid input, so a failed validation leaves the computed fields
        ' untouched and the highlights visible.
        If ValidateForm() Then
            Calcolo()
            ris = True
        End If
        Return ris
    End Function

    Public Function Azzera() As Boolean
        ' Resets the form only; unlike Elimina, the XML node is not touched.
        AzzeraCampi()
    End Function

End Class
