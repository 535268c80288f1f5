' Edits, in a WPF form, the cooling generation data kept in a Chilkat XML tree under a
' Raffrescamento node. On load it locates or creates that node, fills the combos, resets fields to
' defaults and reads any saved Generazione data. Handlers show or hide group boxes and grid rows,
' and ValidateForm checks only what is visible, using row heights as switches. Salva validates
' through Applica, which also derives locked Fk values, then rebuilds the Generazione node; Azzera
' clears the form and detaches it. Option Compare Text makes string comparisons here
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' User control whose fields mirror one Generazione XML node. The host assigns xmlElemento before
''' the control is loaded. LeggiDati, Salva, Applica and Azzera are the public entry points;
''' everything else is driven by the control's own events.
''' </summary>
Public Class ucRaffGenerazione
    ''' <summary>
    ''' Created as an empty node so it is not Nothing by default, and the host can replace it before
    ''' Loaded. Loaded and SalvaXMLGenerazione may repoint it from a parent element to its
    ''' Raffrescamento child, so afterwards it refers to the Raffrescamento node rather than the
    ''' object first assigned.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml '' Elemento Raffrescamento a cui fa riferimento
    ''' <summary>
    ''' Stays Nothing until Loaded finds a Generazione child or SalvaXMLGenerazione creates one.
    ''' While it is Nothing, LeggiDati shows nothing. Azzera sets it back to Nothing after detaching
    ''' the node from the tree.
    ''' </summary>
    Private xmlGenerazione As Chilkat.Xml '' Generazione a cui fa riferimento

    ''' <summary>
    ''' Resolves the node pair in three cases. If the element has a Raffrescamento child, the code
    ''' steps into it and takes that child's Generazione child, which stays Nothing when absent. If
    ''' the element already is a Raffrescamento node, xmlGenerazione is not looked up here, so
    ''' nothing is read and the first save finds or creates the Generazione child. Any other tag
    ''' gets a new empty Raffrescamento child.
    ''' </summary>
    Private Sub ucRaffGenerazione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If xmlElemento IsNot Nothing Then
            If xmlElemento.HasChildWithTag("Raffrescamento") Then
                xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                If xmlElemento IsNot Nothing Then
                    xmlGenerazione = xmlElemento.GetChildWithTag("Generazione")
                End If
            ElseIf xmlElemento.Tag <> "Raffrescamento" Then
                ' The new child has no Generazione, so xmlGenerazione stays Nothing and LeggiDati
                ' leaves the defaults in place.
                xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
            End If
        End If

        ' Order matters. resettaDati sets SelectedIndex values that need the items added by
        ' popolaCombo, and LeggiDati runs last so every value absent from the XML keeps the
        ' default just set.
        popolaCombo()
        resettaDati()
        LeggiDati()
    End Sub
    ''' <summary>
    ''' Indices 0 and 1 show the Fk grid, index 2 shows the GUE box and the Cd grid, and no
    ''' selection hides all three. ValidateForm reads these visibilities to decide which of the Fk,
    ''' GUE and Cd checks to run.
    ''' </summary>
    Private Sub cboTipoCircuito_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoCircuito.SelectionChanged
        Select Case cboTipoCircuito.SelectedIndex
            Case 0
                ''ARIA - ARIA
                gboxGUE.Visibility = Windows.Visibility.Collapsed
                gboxFk.Visibility = Windows.Visibility.Visible
                gboxCd.Visibility = Windows.Visibility.Collapsed
            Case 1
                ''ACQUA - ARIA
                gboxGUE.Visibility = Windows.Visibility.Collapsed
                gboxFk.Visibility = Windows.Visibility.Visible
                gboxCd.Visibility = Windows.Visibility.Collapsed
            Case 2
                ''Assorbimento a gas
                gboxGUE.Visibility = Windows.Visibility.Visible
                gboxFk.Visibility = Windows.Visibility.Collapsed
                gboxCd.Visibility = Windows.Visibility.Visible
                ' Setting index 0 raises cboModalitaFunzionamento_SelectionChanged, which now sees
                ' circuit 2 and, while the Cd lock is on, writes the first default Cd row.
                If cboModalitaFunzionamento.SelectedIndex < 0 Then
                    cboModalitaFunzionamento.SelectedIndex = 0
                End If
            Case Else
                gboxGUE.Visibility = Windows.Visibility.Collapsed
                gboxFk.Visibility = Windows.Visibility.Collapsed
                gboxCd.Visibility = Windows.Visibility.Collapsed
        End Select
    End Sub
    ''' <summary>
    ''' Writes default Cd values only for circuit index 2, and only while the Cd lock icon reads as
    ''' locked; when it is unlocked, user-entered values are left alone. Index 0 gets the first row
    ''' of values; any other index, including -1, gets the second. LeggiDati overwrites these if the
    ''' saved Cd string has at least ten entries.
    ''' </summary>
    Private Sub cboModalitaFunzionamento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboModalitaFunzionamento.SelectionChanged
        'se tipo generatore ad assorbimento, imposta coefficienti cd
        If cboTipoCircuito.SelectedIndex = 2 Then
            ' getButtonLock returns True in the locked state, which is the state resettaDati sets.
            If getButtonLock(imgLockCd) = True Then
                If cboModalitaFunzionamento.SelectedIndex = 0 Then
                    ' The strings are literal and use a comma as decimal separator, whatever
                    ' separatoreDecimale holds.
                    txtCd10.Text = "0,68"
                    txtCd20.Text = "0,77"
                    txtCd30.Text = "0,84"
                    txtCd40.Text = "0,89"
                    txtCd50.Text = "0,92"
                    txtCd60.Text = "0,95"
                    txtCd70.Text = "0,97"
                    txtCd80.Text = "0,99"
                    txtCd90.Text = "1"
                    txtCd100.Text = "1"
                Else
                    txtCd10.Text = "0,72"
                    txtCd20.Text = "0,81"
                    txtCd30.Text = "0,88"
                    txtCd40.Text = "0,93"
                    txtCd50.Text = "0,97"
                    txtCd60.Text = "0,99"
                    txtCd70.Text = "1"
                    txtCd80.Text = "1"
                    txtCd90.Text = "1"
                    txtCd100.Text = "1"
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Index 1 makes row 1 of grdCondensa visible, and ValidateForm checks
    ''' cboTemperaturaIngressoCondensatore (18 to 32) only while that row height is Auto; every
    ''' other index hides it. The correction-coefficient layout depends on both this combo and
    ''' cboSorgenteFredda, so it is rebuilt on every change.
    ''' </summary>
    Private Sub cboPozzoCaldo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPozzoCaldo.SelectionChanged
        '' AGGIORNA GRID
        Select Case cboPozzoCaldo.SelectedIndex
            Case 0
                grdCondensa.RowDefinitions(1).Height = New GridLength(0)
            Case 1
                grdCondensa.RowDefinitions(1).Height = GridLength.Auto
            Case Else
                grdCondensa.RowDefinitions(1).Height = New GridLength(0)
        End Select
        '' Setup coefficienti correzione
        setupCoefficientiCorrezione()
    End Sub
    Private Sub cboTemperaturaIngressoCondensatore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTemperaturaIngressoCondensatore.SelectionChanged
    End Sub
    ''' <summary>
    ''' Index 0 shows row 2, which gates the indoor wet-bulb air check (16 to 22), and hides row 1.
    ''' Index 1 does the reverse, with row 1 gating the evaporator outlet water check (4 to 10). No
    ''' selection hides both, so neither temperature is validated.
    ''' </summary>
    Private Sub cboSorgenteFredda_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSorgenteFredda.SelectionChanged
        '' AGGIORNA GRID
        Select Case cboSorgenteFredda.SelectedIndex
            Case 0
                grdEvapora.RowDefinitions(1).Height = New GridLength(0)
                grdEvapora.RowDefinitions(2).Height = GridLength.Auto
            Case 1
                grdEvapora.RowDefinitions(1).Height = GridLength.Auto
                grdEvapora.RowDefinitions(2).Height = New GridLength(0)
            Case Else
                grdEvapora.RowDefinitions(1).Height = New GridLength(0)
                grdEvapora.RowDefinitions(2).Height = New GridLength(0)
        End Select
        '' Setup coefficienti correzione
        setupCoefficientiCorrezione()
    End Sub
    Private Sub cboTemperaturaAcquaUscitaEvaporatore_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTemperaturaAcquaUscitaEvaporatore.SelectionChanged
    End Sub
    Private Sub cboTemperaturaAriaInterna_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTemperaturaAriaInterna.SelectionChanged
    End Sub
    ''' <summary>
    ''' The lock state is kept in the icon; SalvaXMLGenerazione reads it from the icon's Kind.
    ''' Clicking while locked sets the icon unlocked and enables the box (bFlag True); clicking
    ''' while unlocked locks it and disables the box. A locked box is read-only and
    ''' CalcoloGrigliaEERFK overwrites it from the 25 % value, while an unlocked one keeps what the
    ''' user types. The other Fk lock buttons repeat this pattern.
    ''' </summary>
    Private Sub btnLockFk20_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFk20.Click
        Dim bFlag As Boolean = getButtonLock(imgLockFk20)
        setButtonLock(imgLockFk20, Not bFlag)
        txtFk20.IsEnabled = bFlag
    End Sub
    Private Sub btnLockFk15_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFk15.Click
        Dim bFlag As Boolean = getButtonLock(imgLockFk15)
        setButtonLock(imgLockFk15, Not bFlag)
        txtFk15.IsEnabled = bFlag
    End Sub
    Private Sub btnLockFk10_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFk10.Click
        Dim bFlag As Boolean = getButtonLock(imgLockFk10)
        setButtonLock(imgLockFk10, Not bFlag)
        txtFk10.IsEnabled = bFlag
    End Sub
    Private Sub btnLockFk5_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFk5.Click
        Dim bFlag As Boolean = getButtonLock(imgLockFk5)
        setButtonLock(imgLockFk5, Not bFlag)
        txtFk5.IsEnabled = bFlag
    End Sub
    Private Sub btnLockFk2_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFk2.Click
        Dim bFlag As Boolean = getButtonLock(imgLockFk2)
        setButtonLock(imgLockFk2, Not bFlag)
        txtFk2.IsEnabled = bFlag
    End Sub
    Private Sub btnLockFk1_Click(sender As Object, e As RoutedEventArgs) Handles btnLockFk1.Click
        Dim bFlag As Boolean = getButtonLock(imgLockFk1)
        setButtonLock(imgLockFk1, Not bFlag)
        txtFk1.IsEnabled = bFlag
    End Sub
    ''' <summary>
    ''' One lock governs all ten Cd boxes together. While it is locked they are disabled, and
    ''' cboModalitaFunzionamento_SelectionChanged rewrites them with its default rows.
    ''' </summary>
    Private Sub btnLockCd_Click(sender As Object, e As RoutedEventArgs) Handles btnLockCd.Click
        Dim bFlag As Boolean = getButtonLock(imgLockCd)
        setButtonLock(imgLockCd, Not bFlag)
        txtCd10.IsEnabled = bFlag
        txtCd20.IsEnabled = bFlag
        txtCd30.IsEnabled = bFlag
        txtCd40.IsEnabled = bFlag
        txtCd50.IsEnabled = bFlag
        txtCd60.IsEnabled = bFlag
        txtCd70.IsEnabled = bFlag
        txtCd80.IsEnabled = bFlag
        txtCd90.IsEnabled = bFlag
        txtCd100.IsEnabled = bFlag
    End Sub
    Private Sub cboVelocitaVentilatoreUnitaInterna_D1_D5_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVelocitaVentilatoreUnitaInterna_D1_D5.SelectionChanged
    End Sub
    Private Sub cboLunghezzaEquivalenteAspirazione_D2_D6_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboLunghezzaEquivalenteAspirazione_D2_D6.SelectionChanged
    End Sub
    Private Sub cboPortataUnitaInterna_D3_D7_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPortataUnitaInterna_D3_D7.SelectionChanged
    End Sub
    ''' <summary>
    ''' Row 4 gates the D4/D14 range check in ValidateForm. setupCoefficientiCorrezione also sets
    ''' this row for each pozzo/sorgente pairing, so whichever of the two runs last decides its
    ''' visibility.
    ''' </summary>
    Private Sub chkUsoSettiInsonorizzanti_Checked(sender As Object, e As RoutedEventArgs) Handles chkUsoSettiInsonorizzanti.Checked
        '' Visualizza D15
        grdCorrezione.RowDefinitions(4).Height = GridLength.Auto
    End Sub
    ''' <summary>
    ''' Collapsing row 4 also drops the D4/D14 check from ValidateForm.
    ''' </summary>
    Private Sub chkUsoSettiInsonorizzanti_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkUsoSettiInsonorizzanti.Unchecked
        '' Nasconde D15
        grdCorrezione.RowDefinitions(4).Height = New GridLength(0)
    End Sub
    Private Sub cboPortataUnitaEsterna_D4_D14_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPortataUnitaEsterna_D4_D14.SelectionChanged
    End Sub
    ''' <summary>
    ''' Hides rows whose checks then drop out of ValidateForm. With cold source index 0 these are
    ''' rows 6, 8 and 10 (D8, D9/D20, D10/D21); otherwise, including no selection, rows 8, 10 and 13
    ''' (D9/D20, D10/D21, D19). setupCoefficientiCorrezione does not read this checkbox, so a later
    ''' pozzo or sorgente change sets these rows again from the pairing alone.
    ''' </summary>
    Private Sub chkValvolaPressostatica_Checked(sender As Object, e As RoutedEventArgs) Handles chkValvolaPressostatica.Checked
        If cboSorgenteFredda.SelectedIndex = 0 Then
            '' ARIA
            grdCorrezione.RowDefinitions(6).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(8).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(10).Height = New GridLength(0)
        Else
            '' ACQUA
            grdCorrezione.RowDefinitions(8).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(10).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(13).Height = New GridLength(0)
        End If
    End Sub
    ''' <summary>
    ''' Restores the same rows to Auto for the current cold source without consulting the
    ''' pozzo/sorgente pairing. Their ValidateForm checks then run again until
    ''' setupCoefficientiCorrezione next sets the rows.
    ''' </summary>
    Private Sub chkValvolaPressostatica_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkValvolaPressostatica.Unchecked
        If cboSorgenteFredda.SelectedIndex = 0 Then
            '' ARIA
            grdCorrezione.RowDefinitions(6).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(8).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(10).Height = GridLength.Auto
        Else
            '' ACQUA
            grdCorrezione.RowDefinitions(8).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(10).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(13).Height = GridLength.Auto
        End If
    End Sub
    Private Sub cboVariazionePortataAcqua_D8_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVariazionePortataAcqua_D8.SelectionChanged
    End Sub
    Private Sub cboDTevaporatore_D11_D16_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDTevaporatore_D11_D16.SelectionChanged
    End Sub
    Private Sub cboFattoreSporcamento_Condensatore_D9_D20_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFattoreSporcamento_Condensatore_D9_D20.SelectionChanged
    End Sub
    Private Sub cboFattoreSporcamento_Evaporatore_D12_D17_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFattoreSporcamento_Evaporatore_D12_D17.SelectionChanged
    End Sub
    Private Sub cboPercentualeGlicoleEvaporatore_D13_D18_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPercentualeGlicoleEvaporatore_D13_D18.SelectionChanged
    End Sub
    Private Sub cboPercentualeGlicoleCondensatore_D10_D21_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPercentualeGlicoleCondensatore_D10_D21.SelectionChanged
    End Sub
    Private Sub cboLunghezzaEquivalenteMandata_D15_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboLunghezzaEquivalenteMandata_D15.SelectionChanged
    End Sub
    Private Sub cboDTcondensatore_D19_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboDTcondensatore_D19.SelectionChanged
    End Sub
    Private Sub cboVettoreEnergetico_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged
    End Sub
    ''' <summary>
    ''' Filters typed characters only. Digits pass, and anything other than '.' or ',' is dropped.
    ''' A separator keystroke is entered as separatoreDecimale at the caret. ValidateForm still
    ''' range-checks the values.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs) Handles txtPotenzaNominale.PreviewTextInput, txtFk100.PreviewTextInput, txtFk75.PreviewTextInput, txtFk50.PreviewTextInput, txtFk25.PreviewTextInput, txtFk20.PreviewTextInput, txtFk15.PreviewTextInput, txtFk10.PreviewTextInput, txtFk5.PreviewTextInput, txtFk2.PreviewTextInput, txtFk1.PreviewTextInput, txtGUE.PreviewTextInput, txtCd10.PreviewTextInput, txtCd20.PreviewTextInput, txtCd30.PreviewTextInput, txtCd40.PreviewTextInput, txtCd50.PreviewTextInput, txtCd60.PreviewTextInput, txtCd70.PreviewTextInput, txtCd80.PreviewTextInput, txtCd90.PreviewTextInput, txtCd100.PreviewTextInput, txtPotenzaAusiliari.PreviewTextInput
        ' Char.IsNumber accepts any Unicode numeric character, not just 0 to 9, and only the first
        ' character of e.Text is tested.
        If Char.IsNumber(e.Text, 0) Then
            '' Number
            e.Handled = False
        Else
            ' Either '.' or ',' inserts separatoreDecimale in place of the current selection, so
            ' the key pressed does not matter. e.Handled then stops the original character from
            ' also being inserted.
            If (e.Text = "." Or e.Text = ",") Then
                Dim tNum As TextBox = CType(sender, TextBox)
                tNum.SelectedText = separatoreDecimale
                ' Assigning SelectedText leaves the inserted text selected, so the caret is moved
                ' to its end; otherwise the next keystroke would replace the separator.
                tNum.CaretIndex = tNum.SelectionStart + tNum.SelectionLength
                e.Handled = True
            Else
                '' Fail
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears each combo before adding items, so running again on a later Loaded does not duplicate
    ''' entries. The item lists fix what resettaDati's indexes mean, and their first and last
    ''' entries equal the bounds ValidateForm uses, e.g. 18 and 32 for the condenser inlet
    ''' temperature.
    ''' </summary>
    Private Sub popolaCombo()
        '' POPOLA COMBO ''

        cboPozzoCaldo.Items.Clear()
        ' cboPozzoCaldo and cboSorgenteFredda share one list. setupCoefficientiCorrezione joins
        ' their selected texts and recognises only the words aria and acqua.
        For Each t As Object In gArrayMacroTipologiaMacchineFrigorifere
            cboPozzoCaldo.Items.Add(t)
        Next
        cboTemperaturaIngressoCondensatore.Items.Clear()
        For Each t As String In {"18", "22", "26", "30", "32"}
            cboTemperaturaIngressoCondensatore.Items.Add(t)
        Next
        cboSorgenteFredda.Items.Clear()
        For Each t As Object In gArrayMacroTipologiaMacchineFrigorifere
            cboSorgenteFredda.Items.Add(t)
        Next
        cboTemperaturaAcquaUscitaEvaporatore.Items.Clear()
        ' Yields the seven items 4 to 10, so resettaDati's index 3 selects "7".
        For t As Integer = 4 To 10
            cboTemperaturaAcquaUscitaEvaporatore.Items.Add(CStr(t))
        Next
        cboTemperaturaAriaInterna.Items.Clear()
        For Each t As String In {"16", "18", "19", "20", "22"}
            cboTemperaturaAriaInterna.Items.Add(t)
        Next
        cboTipoCircuito.Items.Clear()
        For Each t As Object In gArrayTipoCircuitoPdC
            cboTipoCircuito.Items.Add(t)
        Next
        cboModalitaFunzionamento.Items.Clear()
        For Each t As Object In gArrayModalitaFunzionamentoPompeCalore
            cboModalitaFunzionamento.Items.Add(t)
        Next
        cboVelocitaVentilatoreUnitaInterna_D1_D5.Items.Clear()
        For Each t As Object In gArrayVelocitaVentilatoreUnitaInterna
            cboVelocitaVentilatoreUnitaInterna_D1_D5.Items.Add(t)
        Next

        cboLunghezzaEquivalenteAspirazione_D2_D6.Items.Clear()
        For Each t As String In {"3", "7.5", "10", "15", "20", "30", "40", "50"}
            ' The source strings use '.' and go through LoadNum. ToString("N01") then shows each
            ' with one decimal in the current culture, so the displayed separator follows the
            ' culture rather than the literal.
            cboLunghezzaEquivalenteAspirazione_D2_D6.Items.Add(LoadNum(t).ToString("N01"))
        Next
        cboPortataUnitaInterna_D3_D7.Items.Clear()
        For Each t As String In {"80", "90", "100", "110", "120"}
            cboPortataUnitaInterna_D3_D7.Items.Add(t)
        Next
        cboPortataUnitaEsterna_D4_D14.Items.Clear()
        For Each t As String In {"80", "90", "100", "110", "120"}
            cboPortataUnitaEsterna_D4_D14.Items.Add(t)
        Next
        cboVariazionePortataAcqua_D8.Items.Clear()
        For Each t As String In {"65", "100", "130"}
            cboVariazionePortataAcqua_D8.Items.Add(t)
        Next
        cboFattoreSporcamento_Condensatore_D9_D20.Items.Clear()
        For Each t As String In {"0.02202", "0.04403", "0.08806", "0.13209", "0.17612"}
            ' N05 keeps five decimals. ValidateForm's bounds, 0.02202 and 0.17612, are the first
            ' and last entries of this list.
            cboFattoreSporcamento_Condensatore_D9_D20.Items.Add(LoadNum(t).ToString("N05"))
        Next
        cboPercentualeGlicoleCondensatore_D10_D21.Items.Clear()
        For Each t As String In {"0", "10", "20", "30"}
            cboPercentualeGlicoleCondensatore_D10_D21.Items.Add(t)
        Next
        cboDTevaporatore_D11_D16.Items.Clear()
        For Each t As String In {"4", "5", "6", "7"}
            cboDTevaporatore_D11_D16.Items.Add(t)
        Next
        cboFattoreSporcamento_Evaporatore_D12_D17.Items.Clear()
        For Each t As String In {"0.02202", "0.04403", "0.08806", "0.13209", "0.17612"}
            cboFattoreSporcamento_Evaporatore_D12_D17.Items.Add(LoadNum(t).ToString("N05"))
        Next
        cboPercentualeGlicoleEvaporatore_D13_D18.Items.Clear()
        For Each t As String In {"0", "10", "20", "30"}
            cboPercentualeGlicoleEvaporatore_D13_D18.Items.Add(t)
        Next
        cboLunghezzaEquivalenteMandata_D15.Items.Clear()
        For Each t As String In {"10", "15", "20", "30", "40", "50"}
            cboLunghezzaEquivalenteMandata_D15.Items.Add(t)
        Next
        cboDTcondensatore_D19.Items.Clear()
        ' Yields the eight items 3 to 10, so resettaDati's index 2 selects "5".
        For t As Integer = 3 To 10
            cboDTcondensatore_D19.Items.Add(CStr(t))
        Next

        '' Popola Vettore Energetico ''
        popolaVettore()
    End Sub

    ''' <summary>
    ''' Rebuilds the energy-carrier combo from the children of xmlVettoriEnergeticiProgetto, adding
    ''' each Descrizione in document order. The current SelectedValue is captured before Clear, and
    ''' the item whose id child equals it is selected again. On first load nothing is selected yet,
    ''' so nothing is restored.
    ''' </summary>
    Private Sub popolaVettore()
        Dim tmpId As String = Nothing
        If cboVettoreEnergetico.SelectedIndex <> -1 Then
            tmpId = CStr(cboVettoreEnergetico.SelectedValue)
        End If

        '' POPOLA COMBO ''

        cboVettoreEnergetico.Items.Clear()

        If xmlVettoriEnergeticiProgetto IsNot Nothing Then
            ' GetSelf returns a separate cursor on the same node, so FirstChild2 and NextSibling2
            ' move this cursor without moving the shared xmlVettoriEnergeticiProgetto reference.
            Dim xmlCursor As Chilkat.Xml = xmlVettoriEnergeticiProgetto.GetSelf()
            If xmlCursor.NumChildren > 0 Then
                xmlCursor.FirstChild2()
                ' NextSibling2 returns false after the last child. The cursor is then set to
                ' Nothing, which ends the loop.
                Do Until xmlCursor Is Nothing
                    ' Entries whose id is *99* are not offered in the combo.
                    If xmlCursor.FindChild("id").Content = "*99*" Then
                        '' Salta
                    Else
                        cboVettoreEnergetico.Items.Add(xmlCursor.FindChild("Descrizione").Content)
                        If xmlCursor.FindChild("id").Content = tmpId Then
                            ' Selecting while items are still being added works because the item
                            ' just added is always the last one.
                            cboVettoreEnergetico.SelectedIndex = cboVettoreEnergetico.Items.Count - 1
                        End If
                    End If

                    If xmlCursor.NextSibling2() = 0 Then
                        xmlCursor = Nothing
                    End If
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts every field back to its default. The SelectedIndex assignments raise the selection
    ''' handlers as they go: for example, cboPozzoCaldo = -1 calls setupCoefficientiCorrezione,
    ''' whose key becomes "-" and collapses the coefficient group. The two checkboxes are not
    ''' touched here.
    ''' </summary>
    Private Sub resettaDati()
        '' RESETTA DATI ''

        txtDescrizione.Text = ""
        txtPotenzaNominale.Text = ""
        txtGUE.Text = ""
        ' Index -1 sends cboTipoCircuito_SelectionChanged to Case Else, hiding the Fk, GUE and Cd
        ' groups before the explicit collapses below.
        cboTipoCircuito.SelectedIndex = -1
        cboModalitaFunzionamento.SelectedIndex = -1
        cboPozzoCaldo.SelectedIndex = -1
        cboSorgenteFredda.SelectedIndex = -1
        ' These indexes refer to the lists built in popolaCombo: 3 is "30" here, 3 is "7" for the
        ' evaporator outlet, and 2 is "19" for the indoor air.
        cboTemperaturaIngressoCondensatore.SelectedIndex = 3 ''30°C;
        cboTemperaturaAcquaUscitaEvaporatore.SelectedIndex = 3 ''7°C;
        cboTemperaturaAriaInterna.SelectedIndex = 2 ''19°C b.u.;
        cboVelocitaVentilatoreUnitaInterna_D1_D5.SelectedIndex = 0 '' Alta [Be = 1]              ;
        cboLunghezzaEquivalenteAspirazione_D2_D6.Text = "" '' devono essere direttamente digitabili dall’utente;
        cboPortataUnitaInterna_D3_D7.SelectedIndex = 2 ''100 %
        cboPortataUnitaEsterna_D4_D14.SelectedIndex = 2 ''100 %
        cboVariazionePortataAcqua_D8.SelectedIndex = 1 ''100 %;
        cboFattoreSporcamento_Condensatore_D9_D20.SelectedIndex = 1 ''[Rfo = 0,04]                       ;
        cboPercentualeGlicoleCondensatore_D10_D21.SelectedIndex = 0 ''0 %;
        cboDTevaporatore_D11_D16.SelectedIndex = 1 ''5°C;
        cboFattoreSporcamento_Evaporatore_D12_D17.SelectedIndex = 1 ''[Rfo = 0,04]                       ;
        cboPercentualeGlicoleEvaporatore_D13_D18.SelectedIndex = 0 ''0 %;
        cboLunghezzaEquivalenteMandata_D15.Text = ""
        cboDTcondensatore_D19.SelectedIndex = 2 ''5°C.
        txtPotenzaAusiliari.Text = ""


        txtFk100.Text = ""
        txtFk75.Text = ""
        txtFk50.Text = ""
        txtFk25.Text = ""
        txtFk20.Text = ""
        ' Every derived Fk box starts locked and disabled, so CalcoloGrigliaEERFK fills it unless
        ' the user unlocks it. The 100, 75, 50 and 25 % boxes have no lock and stay editable.
        setButtonLock(imgLockFk20, True)
        txtFk20.IsEnabled = False
        txtFk15.Text = ""
        setButtonLock(imgLockFk15, True)
        txtFk15.IsEnabled = False
        txtFk10.Text = ""
        setButtonLock(imgLockFk10, True)
        txtFk10.IsEnabled = False
        txtFk5.Text = ""
        setButtonLock(imgLockFk5, True)
        txtFk5.IsEnabled = False
        txtFk2.Text = ""
        setButtonLock(imgLockFk2, True)
        txtFk2.IsEnabled = False
        txtFk1.Text = ""
        setButtonLock(imgLockFk1, True)
        txtFk1.IsEnabled = False
        ' The Cd lock starts on, so the default Cd rows are written as soon as absorption and a
        ' mode are chosen.
        setButtonLock(imgLockCd, True)
        txtCd10.Text = ""
        txtCd10.IsEnabled = False
        txtCd20.Text = ""
        txtCd20.IsEnabled = False
        txtCd30.Text = ""
        txtCd30.IsEnabled = False
        txtCd40.Text = ""
        txtCd40.IsEnabled = False
        txtCd50.Text = ""
        txtCd50.IsEnabled = False
        txtCd60.Text = ""
        txtCd60.IsEnabled = False
        txtCd70.Text = ""
        txtCd70.IsEnabled = False
        txtCd80.Text = ""
        txtCd80.IsEnabled = False
        txtCd90.Text = ""
        txtCd90.IsEnabled = False
        txtCd100.Text = ""
        txtCd100.IsEnabled = False
        ' With -1 no energy carrier is selected, and ValidateForm reports it until one is chosen.
        cboVettoreEnergetico.SelectedIndex = -1

        gboxFk.Visibility = Windows.Visibility.Collapsed
        gboxGUE.Visibility = Windows.Visibility.Collapsed
        gboxCd.Visibility = Windows.Visibility.Collapsed
        gboxCoefficientiCorrezione.Visibility = Windows.Visibility.Collapsed

        ' Hiding these rows turns off the temperature checks in ValidateForm until a pozzo or
        ' sorgente is chosen.
        grdCondensa.RowDefinitions(1).Height = New GridLength(0)
        grdEvapora.RowDefinitions(1).Height = New GridLength(0)
        grdEvapora.RowDefinitions(2).Height = New GridLength(0)
    End Sub

    ''' <summary>
    ''' Builds a key from the two selected texts, trimmed and lower-cased (e.g. "acqua-aria"), and
    ''' picks one of four layouts of grdCorrezione's 14 rows plus the group header. A row set to
    ''' Auto enables its check in ValidateForm: row 0 D1/D5, 1 D2/D6, 2 D3/D7, 4 D4/D14, 6 D8, 7
    ''' D11/D16, 8 D9/D20, 9 D12/D17, 10 D10/D21, 11 D13/D18, and 13 D19. Rows 3, 5 and 12 have no
    ''' check.
    ''' </summary>
    Private Sub setupCoefficientiCorrezione()
        ' CStr of a missing selection gives an empty string, so a pairing with one empty side
        ' never matches any of the four keys.
        Dim tmp As String = LCase(Trim(CStr(cboPozzoCaldo.SelectedValue))) & "-" & LCase(Trim(CStr(cboSorgenteFredda.SelectedValue)))
        If tmp = "aria-aria" Then
            gboxCoefficientiCorrezione.Header = " D.1 Macchine ad espansione diretta ""aria-aria"" (raffreddate ad aria)"
            gboxCoefficientiCorrezione.Visibility = Windows.Visibility.Visible

            ' aria-aria shows rows 0 to 4, so D1/D5, D2/D6, D3/D7 and D4/D14 are validated.
            grdCorrezione.RowDefinitions(0).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(2).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(3).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(4).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(5).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(6).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(7).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(8).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(9).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(10).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(11).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(12).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(13).Height = New GridLength(0)
        ElseIf tmp = "acqua-aria" Then
            gboxCoefficientiCorrezione.Header = " D.2 Macchine ad espansione diretta ""acqua-aria"" (raffreddate ad acqua)"
            gboxCoefficientiCorrezione.Visibility = Windows.Visibility.Visible

            ' acqua-aria shows rows 0, 1, 2, 5, 6, 8 and 10, so D1/D5, D2/D6, D3/D7, D8, D9/D20
            ' and D10/D21 are validated.
            grdCorrezione.RowDefinitions(0).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(1).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(2).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(3).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(4).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(5).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(6).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(7).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(8).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(9).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(10).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(11).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(12).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(13).Height = New GridLength(0)
        ElseIf tmp = "aria-acqua" Then
            gboxCoefficientiCorrezione.Header = " D.3 Sistemi idronici ""aria-acqua"" (gruppi di refrigerazione acqua raffreddati ad aria)"
            gboxCoefficientiCorrezione.Visibility = Windows.Visibility.Visible

            ' aria-acqua shows rows 3, 4, 7, 9, 11 and 12, so D4/D14, D11/D16, D12/D17 and D13/D18
            ' are validated.
            grdCorrezione.RowDefinitions(0).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(1).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(2).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(3).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(4).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(5).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(6).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(7).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(8).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(9).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(10).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(11).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(12).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(13).Height = New GridLength(0)
        ElseIf tmp = "acqua-acqua" Then
            gboxCoefficientiCorrezione.Header = " D.4 Sistemi idronici ""acqua-acqua"" (gruppi di refrigerazione acqua raffreddati ad acqua)"
            gboxCoefficientiCorrezione.Visibility = Windows.Visibility.Visible

            ' acqua-acqua shows rows 5, 7 to 11 and 13, so D11/D16, D9/D20, D12/D17, D10/D21,
            ' D13/D18 and D19 are validated.
            grdCorrezione.RowDefinitions(0).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(1).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(2).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(3).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(4).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(5).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(6).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(7).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(8).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(9).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(10).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(11).Height = GridLength.Auto
            grdCorrezione.RowDefinitions(12).Height = New GridLength(0)
            grdCorrezione.RowDefinitions(13).Height = GridLength.Auto
        Else
            ' Any other key, including one with an empty side, collapses the group.
            gboxCoefficientiCorrezione.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Fills the form from xmlGenerazione when it has children; otherwise the defaults stay. Codes
    ''' are stored 1-based, so a saved Codice of 3 gives SelectedIndex 2. Each SelectedIndex
    ''' assignment raises its handler, so circuit type, pozzo and sorgente set the visible groups
    ''' and rows before the values that depend on them are filled.
    ''' </summary>
    Public Sub LeggiDati()
        '' LEGGI ''

        If xmlGenerazione IsNot Nothing Then
            If xmlGenerazione.NumChildren > 0 Then
                txtDescrizione.Text = XMLValueFromPath(xmlGenerazione, "Descrizione")
                ' Selecting circuit index 2 while no mode is set makes its handler choose mode 0,
                ' which writes the default Cd row. The saved mode, set next, and the saved Cd
                ' values further down replace these defaults.
                cboTipoCircuito.SelectedIndex = LoadNum(XMLValueFromPath(xmlGenerazione, "Tipo_Circuito|Codice")) - 1
                ' F2 formats with two decimals and no group separators in the current culture,
                ' e.g. 1234.5 shows as "1234,50" under an Italian culture.
                txtPotenzaNominale.Text = LoadNum(XMLValueFromPath(xmlGenerazione, "Potenza_Nominale")).ToString("F2")
                ' Restoring the mode raises cboModalitaFunzionamento_SelectionChanged again, so
                ' for absorption the default Cd row for the saved mode is written before the saved
                ' Cd values are read.
                cboModalitaFunzionamento.SelectedIndex = LoadNum(XMLValueFromPath(xmlGenerazione, "Modalita_Funzionamento|Codice")) - 1
                ''
                Dim xmlCondiRiferimento As Chilkat.Xml = XMLPointerToPath(xmlGenerazione, "Condizioni_di_Riferimento|Condensatore")
                cboPozzoCaldo.SelectedIndex = LoadNum(XMLValueFromPath(xmlCondiRiferimento, "Pozzo_Caldo|Codice")) - 1
                ' N02 formats with two decimals in the current culture, so the combo text can
                ' differ from the integer item strings added in popolaCombo.
                cboTemperaturaIngressoCondensatore.Text = LoadNum(XMLValueFromPath(xmlCondiRiferimento, "Temperatura_Acqua_Ingresso")).ToString("N02")
                xmlCondiRiferimento = XMLPointerToPath(xmlGenerazione, "Condizioni_di_Riferimento|Evaporatore")
                cboSorgenteFredda.SelectedIndex = LoadNum(XMLValueFromPath(xmlCondiRiferimento, "Sorgente_Fredda|Codice")) - 1
                cboTemperaturaAcquaUscitaEvaporatore.Text = LoadNum(XMLValueFromPath(xmlCondiRiferimento, "Temperatura_Acqua_Uscita")).ToString("N02")
                cboTemperaturaAriaInterna.Text = LoadNum(XMLValueFromPath(xmlCondiRiferimento, "Temperatura_Bu_Aria_Interna")).ToString("N02")
                ''
                txtGUE.Text = LoadNum(XMLValueFromPath(xmlGenerazione, "GUE")).ToString("N04")
                ''
                Dim xmlPrestCaricoRidotto As Chilkat.Xml = XMLPointerToPath(xmlGenerazione, "Prestazioni_Carico_Ridotto")
                ' The branch follows the circuit index just restored. Absorption (index 2) reads
                ' the Cd node and every other index reads the Fk node, mirroring
                ' SalvaXMLGenerazione.
                If xmlPrestCaricoRidotto IsNot Nothing Then
                    If cboTipoCircuito.SelectedIndex <> 2 Then
                        Dim xmlCorrezione As Chilkat.Xml = XMLPointerToPath(xmlPrestCaricoRidotto, "Fattore_Correzione_Dichiarato_Macchine_Compressione")
                        If xmlCorrezione IsNot Nothing Then
                            ' F children are read by position: 0 to 9 hold 100, 75, 50, 25, 20,
                            ' 15, 10, 5, 2 and 1 %, the order in which SalvaXMLGenerazione writes
                            ' them. The Valore child is not consulted, so that order alone ties
                            ' each value to its box.
                            Dim xmlF As Chilkat.Xml = xmlCorrezione.GetChild(0)
                            ' Each value is shown with N04, four decimals in the current culture.
                            txtFk100.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")

                            xmlF = xmlCorrezione.GetChild(1)
                            txtFk75.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")

                            xmlF = xmlCorrezione.GetChild(2)
                            txtFk50.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")

                            xmlF = xmlCorrezione.GetChild(3)
                            txtFk25.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")

                            xmlF = xmlCorrezione.GetChild(4)
                            ' The Locked flag is read only for positions 4 to 9. IsEnabled is then
                            ' taken from the restored icon, so box and icon agree.
                            setButtonLock(imgLockFk20, LoadBool(xmlF.FindChild("Locked").Content))
                            txtFk20.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")
                            txtFk20.IsEnabled = Not getButtonLock(imgLockFk20)

                            xmlF = xmlCorrezione.GetChild(5)
                            setButtonLock(imgLockFk15, LoadBool(xmlF.FindChild("Locked").Content))
                            txtFk15.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")
                            txtFk15.IsEnabled = Not getButtonLock(imgLockFk15)

                            xmlF = xmlCorrezione.GetChild(6)
                            setButtonLock(imgLockFk10, LoadBool(xmlF.FindChild("Locked").Content))
                            txtFk10.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")
                            txtFk10.IsEnabled = Not getButtonLock(imgLockFk10)

                            xmlF = xmlCorrezione.GetChild(7)
                            setButtonLock(imgLockFk5, LoadBool(xmlF.FindChild("Locked").Content))
                            txtFk5.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")
                            txtFk5.IsEnabled = Not getButtonLock(imgLockFk5)

                            xmlF = xmlCorrezione.GetChild(8)
                            setButtonLock(imgLockFk2, LoadBool(xmlF.FindChild("Locked").Content))
                            txtFk2.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")
                            txtFk2.IsEnabled = Not getButtonLock(imgLockFk2)

                            xmlF = xmlCorrezione.GetChild(9)
                            setButtonLock(imgLockFk1, LoadBool(xmlF.FindChild("Locked").Content))
                            txtFk1.Text = LoadNum(xmlF.FindChild("EER").Content).ToString("N04")
                            txtFk1.IsEnabled = Not getButtonLock(imgLockFk1)
                        End If
                    Else
                        Dim xmlCorrezione As Chilkat.Xml = XMLPointerToPath(xmlPrestCaricoRidotto, "Fattore_Correzione_Dichiarato_Macchine_Assorbimento")
                        If xmlCorrezione IsNot Nothing Then
                            ' SalvaXMLGenerazione ends every Cd value with ';', so ten values
                            ' split into eleven parts with an empty last one, and only the first
                            ' ten are used. With fewer than ten parts the boxes keep what the mode
                            ' handler wrote.
                            Dim aCd() As String = Split(xmlCorrezione.FindChild("Cd").Content, ";")
                            If aCd.Count >= 10 Then
                                txtCd10.Text = LoadNum(aCd(0)).ToString("N02")
                                txtCd20.Text = LoadNum(aCd(1)).ToString("N02")
                                txtCd30.Text = LoadNum(aCd(2)).ToString("N02")
                                txtCd40.Text = LoadNum(aCd(3)).ToString("N02")
                                txtCd50.Text = LoadNum(aCd(4)).ToString("N02")
                                txtCd60.Text = LoadNum(aCd(5)).ToString("N02")
                                txtCd70.Text = LoadNum(aCd(6)).ToString("N02")
                                txtCd80.Text = LoadNum(aCd(7)).ToString("N02")
                                txtCd90.Text = LoadNum(aCd(8)).ToString("N02")
                                txtCd100.Text = LoadNum(aCd(9)).ToString("N02")
                            End If
                            ' The Cd lock is restored even when the value list was too short. All
                            ' ten boxes are enabled only when the lock is off.
                            setButtonLock(imgLockCd, LoadBool(xmlCorrezione.FindChild("Locked").Content))
                            txtCd10.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd20.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd30.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd40.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd50.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd60.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd70.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd80.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd90.IsEnabled = Not getButtonLock(imgLockCd)
                            txtCd100.IsEnabled = Not getButtonLock(imgLockCd)
                        End If
                    End If
                End If
                ''
                Dim xmlCoeffCorrezione As Chilkat.Xml = XMLPointerToPath(xmlGenerazione, "Coefficienti_Di_Correzione")
                If xmlCoeffCorrezione IsNot Nothing Then
                    ' Each D_n stores its value in the attribute that SalvaXMLGenerazione writes
                    ' as z, and GetAttributeValue(0) reads the first attribute. Only one code of
                    ' each shared pair is read (D_1 not D_5, D_2 not D_6, and so on), because both
                    ' codes are written from the same combo. D_1 holds a 1-based index.
                    cboVelocitaVentilatoreUnitaInterna_D1_D5.SelectedIndex = LoadNum(xmlCoeffCorrezione.FindChild("D_1").GetAttributeValue(0)) - 1
                    ' D2/D6 is shown here with two decimals, while popolaCombo lists its items
                    ' with one.
                    cboLunghezzaEquivalenteAspirazione_D2_D6.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_2").GetAttributeValue(0)).ToString("N02")
                    cboPortataUnitaInterna_D3_D7.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_3").GetAttributeValue(0)).ToString("N02")
                    cboPortataUnitaEsterna_D4_D14.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_4").GetAttributeValue(0)).ToString("N02")
                    cboVariazionePortataAcqua_D8.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_8").GetAttributeValue(0)).ToString("N02")
                    cboFattoreSporcamento_Condensatore_D9_D20.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_9").GetAttributeValue(0)).ToString("N05")
                    cboPercentualeGlicoleCondensatore_D10_D21.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_10").GetAttributeValue(0)).ToString("N00")
                    cboDTevaporatore_D11_D16.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_11").GetAttributeValue(0)).ToString("N02")
                    cboFattoreSporcamento_Evaporatore_D12_D17.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_12").GetAttributeValue(0)).ToString("N05")
                    cboPercentualeGlicoleEvaporatore_D13_D18.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_13").GetAttributeValue(0)).ToString("N00")
                    cboLunghezzaEquivalenteMandata_D15.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_15").GetAttributeValue(0)).ToString("N00")
                    cboDTcondensatore_D19.Text = LoadNum(xmlCoeffCorrezione.FindChild("D_19").GetAttributeValue(0)).ToString("N02")
                    ' Setting IsChecked raises Checked or Unchecked when the value changes, so the
                    ' saved checkbox states re-apply their row changes after
                    ' setupCoefficientiCorrezione has run for the restored pairing.
                    chkUsoSettiInsonorizzanti.IsChecked = LoadBool(xmlCoeffCorrezione.FindChild("Setti_Insonorizzanti").GetAttributeValue(0))
                    chkValvolaPressostatica.IsChecked = LoadBool(xmlCoeffCorrezione.FindChild("Valvola_Pressostatica").GetAttributeValue(0))
                End If
                ''
                Dim xmlVettoreEnergetico As Chilkat.Xml = xmlGenerazione.FindChild("Vettore_Energetico")
                ' The combo is selected through SelectedValue using the saved Tipo_Combustibile
                ' Codice. popolaVettore has already filled it during popolaCombo.
                cboVettoreEnergetico.SelectedValue = XMLValueFromPath(xmlVettoreEnergetico, "Tipo_Combustibile|Codice")
                ' Format with "0" shows the auxiliary power with no decimals, rounding the number
                ' LoadNum returns.
                txtPotenzaAusiliari.Text = Format(LoadNum(XMLValueFromPath(xmlGenerazione, "Potenza_Ausiliari")), "0")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True when at least one check failed and False when the form passes; Applica tests
    ''' for False. It first clears earlier messages and highlights, then runs every check without
    ''' stopping. Each failing field gets its own message and either a Salmon background or a Salmon
    ''' border of thickness 4, and optional checks run only for visible groups and rows.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bErr As Boolean = False

        '' BEGIN VALIDAZIONE ''
        ucMsg.CancellaMessaggi()

        '' VALIDA FORM
        txtDescrizione.Background = Brushes.White
        txtPotenzaNominale.Background = Brushes.White
        txtGUE.Background = Brushes.White
        txtPotenzaAusiliari.Background = Brushes.White

        ' Grey 172,172,172 with thickness 1 is the neutral border restored before the checks
        ' re-mark failing combos.
        cboTipoCircuito.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoCircuito.BorderThickness = New Thickness(1)
        cboModalitaFunzionamento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboModalitaFunzionamento.BorderThickness = New Thickness(1)
        cboPozzoCaldo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPozzoCaldo.BorderThickness = New Thickness(1)
        cboTemperaturaIngressoCondensatore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTemperaturaIngressoCondensatore.BorderThickness = New Thickness(1)
        cboSorgenteFredda.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboSorgenteFredda.BorderThickness = New Thickness(1)
        cboTemperaturaAcquaUscitaEvaporatore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTemperaturaAcquaUscitaEvaporatore.BorderThickness = New Thickness(1)
        cboTemperaturaAriaInterna.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTemperaturaAriaInterna.BorderThickness = New Thickness(1)
        cboVelocitaVentilatoreUnitaInterna_D1_D5.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVelocitaVentilatoreUnitaInterna_D1_D5.BorderThickness = New Thickness(1)
        cboLunghezzaEquivalenteAspirazione_D2_D6.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboLunghezzaEquivalenteAspirazione_D2_D6.BorderThickness = New Thickness(1)
        cboPortataUnitaInterna_D3_D7.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPortataUnitaInterna_D3_D7.BorderThickness = New Thickness(1)
        cboPortataUnitaEsterna_D4_D14.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPortataUnitaEsterna_D4_D14.BorderThickness = New Thickness(1)
        cboVariazionePortataAcqua_D8.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVariazionePortataAcqua_D8.BorderThickness = New Thickness(1)
        cboDTevaporatore_D11_D16.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDTevaporatore_D11_D16.BorderThickness = New Thickness(1)
        cboFattoreSporcamento_Condensatore_D9_D20.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboFattoreSporcamento_Condensatore_D9_D20.BorderThickness = New Thickness(1)
        cboFattoreSporcamento_Evaporatore_D12_D17.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboFattoreSporcamento_Evaporatore_D12_D17.BorderThickness = New Thickness(1)
        cboPercentualeGlicoleCondensatore_D10_D21.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPercentualeGlicoleCondensatore_D10_D21.BorderThickness = New Thickness(1)
        cboPercentualeGlicoleEvaporatore_D13_D18.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPercentualeGlicoleEvaporatore_D13_D18.BorderThickness = New Thickness(1)
        cboDTcondensatore_D19.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDTcondensatore_D19.BorderThickness = New Thickness(1)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.BorderThickness = New Thickness(1)

        Dim tmpNum As Single
        ' Trim makes a description of only spaces count as empty.
        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione del sottosistema!")
            txtDescrizione.Background = Brushes.Salmon
            bErr = True
        End If
        tmpNum = LoadNum(txtPotenzaNominale.Text)
        ' Accepts only values above 0 and up to 999999. For example, 0 or a negative power fails
        ' and 1500 passes.
        If tmpNum <= 0 Or tmpNum > 999999.0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza nominale!")
            txtPotenzaNominale.Background = Brushes.Salmon
            bErr = True
        End If
        If cboTipoCircuito.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo di circuito!")
            cboTipoCircuito.BorderBrush = Brushes.Salmon
            cboTipoCircuito.BorderThickness = New Thickness(4)
            bErr = True
        End If
        If cboModalitaFunzionamento.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare la Modalità di funzionamento!")
            cboModalitaFunzionamento.BorderBrush = Brushes.Salmon
            cboModalitaFunzionamento.BorderThickness = New Thickness(4)
            bErr = True
        End If
        If cboPozzoCaldo.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Pozzo caldo!")
            cboPozzoCaldo.BorderBrush = Brushes.Salmon
            cboPozzoCaldo.BorderThickness = New Thickness(4)
            bErr = True
        End If
        ' GridLength equality compares value and unit type, so a row set to Auto matches here and
        ' one set to New GridLength(0) does not. Hidden rows therefore skip their checks.
        If grdCondensa.RowDefinitions(1).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboTemperaturaIngressoCondensatore.Text)
            If tmpNum < 18 Or tmpNum > 32 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Temperatura acqua in ingresso!")
                cboTemperaturaIngressoCondensatore.BorderBrush = Brushes.Salmon
                cboTemperaturaIngressoCondensatore.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If cboSorgenteFredda.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare la Sorgente fredda!")
            cboSorgenteFredda.BorderBrush = Brushes.Salmon
            cboSorgenteFredda.BorderThickness = New Thickness(4)
            bErr = True
        End If
        If grdEvapora.RowDefinitions(1).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboTemperaturaAcquaUscitaEvaporatore.Text)
            If tmpNum < 4 Or tmpNum > 10 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Temperatura acqua in uscita!")
                cboTemperaturaAcquaUscitaEvaporatore.BorderBrush = Brushes.Salmon
                cboTemperaturaAcquaUscitaEvaporatore.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdEvapora.RowDefinitions(2).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboTemperaturaAriaInterna.Text)
            If tmpNum < 16 Or tmpNum > 22 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Temperatura a bulbo umido aria interna!")
                cboTemperaturaAriaInterna.BorderBrush = Brushes.Salmon
                cboTemperaturaAriaInterna.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If gboxGUE.Visibility = Windows.Visibility.Visible Then
            tmpNum = LoadNum(txtGUE.Text)
            ' GUE must be above 0 and at most 20. It is checked only while its group is visible,
            ' which the circuit handler allows for index 2.
            If tmpNum <= 0 Or tmpNum > 20.0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per G.U.E. efficienza di utilizzo del gas!")
                txtGUE.Background = Brushes.Salmon
                bErr = True
            End If
        End If
        If gboxFk.Visibility = Windows.Visibility.Visible Then
            ''
            tmpNum = 1
            ' Multiplying the four declared values turns any zero into a zero product; for
            ' example, 3.1 × 2.8 × 0 × 2.2 = 0 fails. The lower-load boxes are not checked,
            ' because CalcoloGrigliaEERFK fills the locked ones after validation.
            tmpNum = tmpNum * LoadNum(txtFk100.Text)
            tmpNum = tmpNum * LoadNum(txtFk75.Text)
            tmpNum = tmpNum * LoadNum(txtFk50.Text)
            tmpNum = tmpNum * LoadNum(txtFk25.Text)
            If tmpNum = 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare correttamente i dati della griglia Fattori di correzione (Fk) ai carichi parziali!")
                bErr = True
            End If
        End If
        If gboxCd.Visibility = Windows.Visibility.Visible Then
            ' bOk stays True only while every Cd value is at most 0, and a single positive entry
            ' clears it. The error therefore appears only when all ten are zero or negative.
            Dim bOk As Boolean = True
            tmpNum = 0
            If LoadNum(txtCd10.Text) > 0 Then bOk = False
            If LoadNum(txtCd20.Text) > 0 Then bOk = False
            If LoadNum(txtCd30.Text) > 0 Then bOk = False
            If LoadNum(txtCd40.Text) > 0 Then bOk = False
            If LoadNum(txtCd50.Text) > 0 Then bOk = False
            If LoadNum(txtCd60.Text) > 0 Then bOk = False
            If LoadNum(txtCd70.Text) > 0 Then bOk = False
            If LoadNum(txtCd80.Text) > 0 Then bOk = False
            If LoadNum(txtCd90.Text) > 0 Then bOk = False
            If LoadNum(txtCd100.Text) > 0 Then bOk = False
            If bOk = True Then
                '' Fail
                ucMsg.NuovoMessaggio(0, "Indicare almeno un valore per i Fattori di correzione (Cd) ai carichi parziali!")
                bErr = True
            End If
        End If
        ' Each coefficient check below runs only when setupCoefficientiCorrezione or a checkbox
        ' left its row at Auto. Its bounds are the first and last items popolaCombo loaded, e.g. 3
        ' to 50 for D2/D6 and 80 to 120 for D3/D7.
        If grdCorrezione.RowDefinitions(0).Height = GridLength.Auto Then
            If cboVelocitaVentilatoreUnitaInterna_D1_D5.SelectedIndex < 0 Then
                ucMsg.NuovoMessaggio(0, "Indicare la Velocità del ventilatore dell'unità interna (D.1/D.5)!")
                cboVelocitaVentilatoreUnitaInterna_D1_D5.BorderBrush = Brushes.Salmon
                cboVelocitaVentilatoreUnitaInterna_D1_D5.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(1).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboLunghezzaEquivalenteAspirazione_D2_D6.Text)
            If tmpNum < 3 Or tmpNum > 50 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Lunghezza equivalente della tubazione di aspirazione (D.2/D.6)!")
                cboLunghezzaEquivalenteAspirazione_D2_D6.BorderBrush = Brushes.Salmon
                cboLunghezzaEquivalenteAspirazione_D2_D6.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(2).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboPortataUnitaInterna_D3_D7.Text)
            If tmpNum < 80 Or tmpNum > 120 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Portata dei canali (sulla nominale) dell'unità interna (D.3/D.7)!")
                cboPortataUnitaInterna_D3_D7.BorderBrush = Brushes.Salmon
                cboPortataUnitaInterna_D3_D7.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(4).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboPortataUnitaEsterna_D4_D14.Text)
            If tmpNum < 80 Or tmpNum > 120 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Portata dei canali (sulla nominale) dell'unità esterna (D.4/D.14)!")
                cboPortataUnitaEsterna_D4_D14.BorderBrush = Brushes.Salmon
                cboPortataUnitaEsterna_D4_D14.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(6).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboVariazionePortataAcqua_D8.Text)
            If tmpNum < 65 Or tmpNum > 130 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Portata acqua rispetto alla nominale (D.8)!")
                cboVariazionePortataAcqua_D8.BorderBrush = Brushes.Salmon
                cboVariazionePortataAcqua_D8.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(7).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboDTevaporatore_D11_D16.Text)
            If tmpNum < 4 Or tmpNum > 7 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per il Delta T dell'acqua all'evaporatore diverso dal riferimento (D.11/D.16)!")
                cboDTevaporatore_D11_D16.BorderBrush = Brushes.Salmon
                cboDTevaporatore_D11_D16.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(8).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboFattoreSporcamento_Condensatore_D9_D20.Text)
            If tmpNum < 0.02202 Or tmpNum > 0.17612 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per il Fattore di sporcamento al condensatore (D.9/D.20)!")
                cboFattoreSporcamento_Condensatore_D9_D20.BorderBrush = Brushes.Salmon
                cboFattoreSporcamento_Condensatore_D9_D20.BorderThickness = New Thickness(4)
                bErr = True
            End If

        End If
        If grdCorrezione.RowDefinitions(9).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboFattoreSporcamento_Evaporatore_D12_D17.Text)
            If tmpNum < 0.02202 Or tmpNum > 0.17612 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per il Fattore di sporcamento all'evaporatore (D.12/D.17)!")
                cboFattoreSporcamento_Evaporatore_D12_D17.BorderBrush = Brushes.Salmon
                cboFattoreSporcamento_Evaporatore_D12_D17.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(10).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboPercentualeGlicoleCondensatore_D10_D21.Text)
            If tmpNum < 0 Or tmpNum > 30 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Percentuale di glicole aggiunto all'acqua del condensatore (D.10/D.21)!")
                cboPercentualeGlicoleCondensatore_D10_D21.BorderBrush = Brushes.Salmon
                cboPercentualeGlicoleCondensatore_D10_D21.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(11).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboPercentualeGlicoleEvaporatore_D13_D18.Text)
            If tmpNum < 0 Or tmpNum > 30 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per la Percentuale di glicole aggiunto all'acqua dell'evaporatore (D.13/D.18)!")
                cboPercentualeGlicoleEvaporatore_D13_D18.BorderBrush = Brushes.Salmon
                cboPercentualeGlicoleEvaporatore_D13_D18.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        If grdCorrezione.RowDefinitions(13).Height = GridLength.Auto Then
            tmpNum = LoadNum(cboDTcondensatore_D19.Text)
            If tmpNum < 3 Or tmpNum > 10 Then
                ucMsg.NuovoMessaggio(0, "Indicare un valore valido per Delta T dell'acqua al condensatore diverso dal riferimento (D.19)!")
                cboDTcondensatore_D19.BorderBrush = Brushes.Salmon
                cboDTcondensatore_D19.BorderThickness = New Thickness(4)
                bErr = True
            End If
        End If
        ' Only an upper bound is applied to the auxiliary power.
        If LoadNum(txtPotenzaAusiliari.Text) > 999999.0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica assorbita!")
            txtPotenzaAusiliari.Background = Brushes.Salmon
            bErr = True
        End If
        ' With a carrier chosen, the Descrizione node matching the combo text is found, and id192
        ' is read from its parent record and compared with "0". Circuit index 0 requires "0", and
        ' any higher index rejects it. When no record matches, or no circuit type is chosen, no
        ' compatibility error is raised.
        If cboVettoreEnergetico.SelectedIndex < 0 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            bErr = True
        Else
            '' Fix per controllo se Vettore Energetico è compatibile con tipo generatore 
            Dim xmlFound As Chilkat.Xml = xmlVettoriEnergeticiProgetto.SearchForContent(xmlVettoriEnergeticiProgetto, "Descrizione", cboVettoreEnergetico.Text)
            If cboTipoCircuito.SelectedIndex = 0 Then
                ''scelto "generatore_elettrico" come vettore energetico
                If xmlFound IsNot Nothing Then
                    Dim xmlTMP As Chilkat.Xml = xmlFound.GetParent()
                    If XMLValueFromPath(xmlTMP, "id192") <> "0" Then 'vettore energetico diverso da generatore_elettrico. si dà errore
                        ucMsg.NuovoMessaggio(0, "Vettore energetico non compatibile con tipo generatore!")
                        cboVettoreEnergetico.BorderBrush = Brushes.Salmon
                        cboVettoreEnergetico.BorderThickness = New Thickness(4)
                        bErr = True
                    End If
                End If
            ElseIf cboTipoCircuito.SelectedIndex > 0 Then
                '' Agli altri tipi generatore va escluso generatore_elettrico
                If xmlFound IsNot Nothing Then
                    Dim xmlTMP As Chilkat.Xml = xmlFound.GetParent()
                    If XMLValueFromPath(xmlTMP, "id192") = "0" Then
                        ucMsg.NuovoMessaggio(0, "Vettore energetico non compatibile con tipo generatore!")
                        cboVettoreEnergetico.BorderBrush = Brushes.Salmon
                        cboVettoreEnergetico.BorderThickness = New Thickness(4)
                        bErr = True
                    End If
                End If
            End If
        End If

        Return bErr
    End Function
    ''' <summary>
    ''' Rebuilds the Generazione node from the form. If no node is held yet, an Impianto element is
    ''' first moved to its Raffrescamento child (created if missing), then the Generazione child is
    ''' found or created under xmlElemento. If a node is held, all its children are removed and
    ''' written again, so repeated saves do not duplicate entries. Codes are written as
    ''' SelectedIndex + 1, so a missing selection is stored as 0.
    ''' </summary>
    Private Sub SalvaXMLGenerazione()
        '' SALVATAGGIO ''

        If xmlGenerazione Is Nothing Then
            If xmlElemento IsNot Nothing Then
                ' Only an Impianto element is stepped into here; any other element is used
                ' directly as the parent of Generazione.
                If xmlElemento.Tag = "Impianto" Then
                    If xmlElemento.HasChildWithTag("Raffrescamento") = False Then
                        xmlElemento = xmlElemento.NewChild("Raffrescamento", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Raffrescamento")
                    End If
                End If
                ''sposto qui di seguito il blocco if realativo al "Generazione", inadeguatamente allocato, alla fine della
                ''sezione "If" originale
                If xmlElemento.HasChildWithTag("Generazione") Then
                    xmlGenerazione = xmlElemento.GetChildWithTag("Generazione")
                Else
                    xmlGenerazione = xmlElemento.NewChild("Generazione", "")
                End If
            End If
        Else
            ' RemoveAllChildren keeps the node itself and its position in the tree; only its
            ' contents are rewritten below.
            If xmlGenerazione.NumChildren > 0 Then
                xmlGenerazione.RemoveAllChildren()
            End If
        End If
        Dim xmlCurrent As Chilkat.Xml
        ' Still Nothing only when xmlElemento was Nothing, in which case nothing is written.
        If xmlGenerazione IsNot Nothing Then
            xmlGenerazione.NewChild("Descrizione", txtDescrizione.Text)
            xmlCurrent = xmlGenerazione.NewChild("Tipo_Circuito", Nothing)
            xmlCurrent.NewChild("Codice", cboTipoCircuito.SelectedIndex + 1)
            xmlCurrent.NewChild("Descrizione", cboTipoCircuito.Text)
            xmlCurrent = xmlGenerazione.NewChild("Potenza_Nominale", ReplaceComma(txtPotenzaNominale.Text))
            xmlCurrent = xmlGenerazione.NewChild("Modalita_Funzionamento", Nothing)
            xmlCurrent.NewChild("Codice", cboModalitaFunzionamento.SelectedIndex + 1)
            xmlCurrent.NewChild("Descrizione", cboModalitaFunzionamento.Text)
            ''
            xmlCurrent = xmlGenerazione.NewChild("Condizioni_di_Riferimento", Nothing)
            Dim xmlCondensatore As Chilkat.Xml = xmlCurrent.NewChild("Condensatore", Nothing)
            Dim xmlPozzo As Chilkat.Xml = xmlCondensatore.NewChild("Pozzo_Caldo", Nothing)
            xmlPozzo.NewChild("Codice", cboPozzoCaldo.SelectedIndex + 1)
            xmlPozzo.NewChild("Descrizione", cboPozzoCaldo.Text)
            xmlCondensatore.NewChild("Temperatura_Acqua_Ingresso", ReplaceComma(cboTemperaturaIngressoCondensatore.Text))
            Dim xmlEvaporatore As Chilkat.Xml = xmlCurrent.NewChild("Evaporatore", Nothing)
            Dim xmlSorgente As Chilkat.Xml = xmlEvaporatore.NewChild("Sorgente_Fredda", "")
            xmlSorgente.NewChild("Codice", cboSorgenteFredda.SelectedIndex + 1)
            xmlSorgente.NewChild("Descrizione", cboSorgenteFredda.Text)
            xmlEvaporatore.NewChild("Temperatura_Acqua_Uscita", ReplaceComma(cboTemperaturaAcquaUscitaEvaporatore.Text))
            xmlEvaporatore.NewChild("Temperatura_Bu_Aria_Interna", ReplaceComma(cboTemperaturaAriaInterna.Text))
            ''
            xmlCurrent = xmlGenerazione.NewChild("GUE", ReplaceComma(txtGUE.Text))
            ''
            xmlCurrent = xmlGenerazione.NewChild("Prestazioni_Carico_Ridotto", Nothing)
            ' Only one of the two correction nodes is written per save, chosen by the same
            ' circuit-index test LeggiDati uses to read them.
            If cboTipoCircuito.SelectedIndex <> 2 Then
                Dim xmlCorrezione As Chilkat.Xml = xmlCurrent.NewChild("Fattore_Correzione_Dichiarato_Macchine_Compressione", Nothing)

                ' The four declared values have no lock button, so their Locked flag is always
                ' written as True. LeggiDati does not read it back for them.
                Dim xmlF As Chilkat.Xml = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "100")
                xmlF.NewChild("EER", ReplaceComma(txtFk100.Text))
                xmlF.NewChild("Locked", "True")

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "75")
                xmlF.NewChild("EER", ReplaceComma(txtFk75.Text))
                xmlF.NewChild("Locked", "True")

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "50")
                xmlF.NewChild("EER", ReplaceComma(txtFk50.Text))
                xmlF.NewChild("Locked", "True")

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "25")
                xmlF.NewChild("EER", ReplaceComma(txtFk25.Text))
                xmlF.NewChild("Locked", "True")

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "20")
                xmlF.NewChild("EER", ReplaceComma(txtFk20.Text))
                ' Locked records whether the icon shows PackIconKind.Lock, which is what LeggiDati
                ' later uses to restore the lock.
                xmlF.NewChild("Locked", CType(IIf(imgLockFk20.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock, "True", "False"), String))

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "15")
                xmlF.NewChild("EER", ReplaceComma(txtFk15.Text))
                xmlF.NewChild("Locked", CType(IIf(imgLockFk15.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock, "True", "False"), String))

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "10")
                xmlF.NewChild("EER", ReplaceComma(txtFk10.Text))
                xmlF.NewChild("Locked", CType(IIf(imgLockFk10.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock, "True", "False"), String))

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "5")
                xmlF.NewChild("EER", ReplaceComma(txtFk5.Text))
                xmlF.NewChild("Locked", CType(IIf(imgLockFk5.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock, "True", "False"), String))

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "2")
                xmlF.NewChild("EER", ReplaceComma(txtFk2.Text))
                xmlF.NewChild("Locked", CType(IIf(imgLockFk2.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock, "True", "False"), String))

                xmlF = xmlCorrezione.NewChild("F", Nothing)
                xmlF.NewChild("Valore", "1")
                xmlF.NewChild("EER", ReplaceComma(txtFk1.Text))
                xmlF.NewChild("Locked", CType(IIf(imgLockFk1.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock, "True", "False"), String))
            Else
                Dim tmp As String = ""
                Dim CurXMLDati As Chilkat.Xml = xmlCurrent.NewChild("Fattore_Correzione_Dichiarato_Macchine_Assorbimento", Nothing)

                CurXMLDati.NewChild("Locked", IIf(imgLockCd.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock, "True", "False"))
                ' Fk lists the ten load percentages in the same order as the Cd values, so
                ' position i of one pairs with position i of the other. LeggiDati reads only Cd.
                tmp = "10" & ";" & "20" & ";" & "30" & ";" & "40" & ";" & "50" & ";" & "60" & ";" & "70" & ";" & "80" & ";" & "90" & ";" & "100"
                CurXMLDati.NewChild("Fk", tmp)

                tmp = ""
                ' Every value, the last one included, is followed by ';', which is why LeggiDati
                ' expects at least ten parts rather than exactly ten.
                tmp = ReplaceComma(txtCd10.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd20.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd30.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd40.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd50.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd60.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd70.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd80.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd90.Text) & ";"
                tmp = tmp & ReplaceComma(txtCd100.Text) & ";"
                ''
                CurXMLDati.NewChild("Cd", tmp)
            End If
            '' Coefficienti di Correzione
            xmlCurrent = xmlGenerazione.NewChild("Coefficienti_Di_Correzione", Nothing)
            ' Shared combos are written under both of their codes; e.g.
            ' cboVelocitaVentilatoreUnitaInterna_D1_D5 goes to D_1 and D_5. All 21 codes are
            ' written whatever the pairing, hidden rows included. D_1 and D_5 store the 1-based
            ' index, and the rest store the combo text.
            xmlCurrent.NewChild("D_1", Nothing).AddAttribute("z", CStr(cboVelocitaVentilatoreUnitaInterna_D1_D5.SelectedIndex + 1))
            xmlCurrent.NewChild("D_2", Nothing).AddAttribute("z", ReplaceComma(cboLunghezzaEquivalenteAspirazione_D2_D6.Text))
            xmlCurrent.NewChild("D_3", Nothing).AddAttribute("z", ReplaceComma(cboPortataUnitaInterna_D3_D7.Text))
            xmlCurrent.NewChild("D_4", Nothing).AddAttribute("z", ReplaceComma(cboPortataUnitaEsterna_D4_D14.Text))
            xmlCurrent.NewChild("D_5", Nothing).AddAttribute("z", CStr(cboVelocitaVentilatoreUnitaInterna_D1_D5.SelectedIndex + 1))
            xmlCurrent.NewChild("D_6", Nothing).AddAttribute("z", ReplaceComma(cboLunghezzaEquivalenteAspirazione_D2_D6.Text))
            xmlCurrent.NewChild("D_7", Nothing).AddAttribute("z", ReplaceComma(cboPortataUnitaInterna_D3_D7.Text))
            xmlCurrent.NewChild("D_8", Nothing).AddAttribute("z", ReplaceComma(cboVariazionePortataAcqua_D8.Text))
            xmlCurrent.NewChild("D_9", Nothing).AddAttribute("z", ReplaceComma(cboFattoreSporcamento_Condensatore_D9_D20.Text))
            xmlCurrent.NewChild("D_10", Nothing).AddAttribute("z", ReplaceComma(cboPercentualeGlicoleCondensatore_D10_D21.Text))
            xmlCurrent.NewChild("D_11", Nothing).AddAttribute("z", ReplaceComma(cboDTevaporatore_D11_D16.Text))
            xmlCurrent.NewChild("D_12", Nothing).AddAttribute("z", ReplaceComma(cboFattoreSporcamento_Evaporatore_D12_D17.Text))
            xmlCurrent.NewChild("D_13", Nothing).AddAttribute("z", ReplaceComma(cboPercentualeGlicoleEvaporatore_D13_D18.Text))
            xmlCurrent.NewChild("D_14", Nothing).AddAttribute("z", ReplaceComma(cboPortataUnitaEsterna_D4_D14.Text))
            xmlCurrent.NewChild("D_15", Nothing).AddAttribute("z", ReplaceComma(cboLunghezzaEquivalenteMandata_D15.Text))
            xmlCurrent.NewChild("D_16", Nothing).AddAttribute("z", ReplaceComma(cboDTevaporatore_D11_D16.Text))
            xmlCurrent.NewChild("D_17", Nothing).AddAttribute("z", ReplaceComma(cboFattoreSporcamento_Evaporatore_D12_D17.Text))
            xmlCurrent.NewChild("D_18", Nothing).AddAttribute("z", ReplaceComma(cboPercentualeGlicoleEvaporatore_D13_D18.Text))
            xmlCurrent.NewChild("D_19", Nothing).AddAttribute("z", ReplaceComma(cboDTcondensatore_D19.Text))
            xmlCurrent.NewChild("D_20", Nothing).AddAttribute("z", ReplaceComma(cboFattoreSporcamento_Condensatore_D9_D20.Text))
            xmlCurrent.NewChild("D_21", Nothing).AddAttribute("z", ReplaceComma(cboPercentualeGlicoleCondensatore_D10_D21.Text))
            ' Checkbox states are stored as the strings True or False in the z attribute and read
            ' back with LoadBool.
            xmlCurrent.NewChild("Setti_Insonorizzanti", Nothing).AddAttribute("z", CType(IIf(chkUsoSettiInsonorizzanti.IsChecked, "True", "False"), String))
            xmlCurrent.NewChild("Valvola_Pressostatica", Nothing).AddAttribute("z", CType(IIf(chkValvolaPressostatica.IsChecked, "True", "False"), String))
            ''
            xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xmlGenerazione)
            xmlCurrent = xmlGenerazione.NewChild("Potenza_Ausiliari", ReplaceComma(txtPotenzaAusiliari.Text))
        End If
        xmlCurrent = Nothing
    End Sub
    ''' <summary>
    ''' Writes the XML only when Applica succeeds. On failure the messages and highlights from
    ''' ValidateForm remain and the tree is left unchanged.
    ''' </summary>
    Public Sub Salva()
        If Applica() = True Then
            SalvaXMLGenerazione()

            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub
    ''' <summary>
    ''' Validates the form. For compression circuits (types 0 and 1) it then fills the locked
    ''' lower-load Fk boxes from the 25 % value. Returns True only when the form is valid, and Salva
    ''' writes the XML only then, so the derived values are always saved together with their inputs.
    ''' </summary>
    Public Function Applica() As Boolean
        ' ValidateForm returns True when it found errors, so False here means the form passed.
        Dim bOK As Boolean = False
        If ValidateForm() = False Then
            If cboTipoCircuito.SelectedIndex <> 2 Then
                ' Absorption circuits (index 2) have no Fk grid, so nothing is derived for them.
                CalcoloGrigliaEERFK()
            End If
            bOK = True
        End If
        Return bOK
    End Function
    ''' <summary>
    ''' Derives the six lower-load Fk values as the 25 % value times a fixed factor per load. Cold
    ''' source index 1 (SelectedIndex + 1 = 2) selects the first factor set, and any other index
    ''' selects the second. Results are rounded to four decimals and written only into boxes whose
    ''' lock is on. Example with cold source index 0 and Fk25 = 2.5: 2.5 × 0.94 gives 2.35 for the
    ''' 20 % box, and 2.5 × 0.14 gives 0.35 for the 1 % box.
    ''' </summary>
    Private Sub CalcoloGrigliaEERFK()
        '' Da Tabella 3 --> FK(EER)
        Dim Fk() As Single = New Single(5) {}
        Dim xFk25 As Double
        If cboSorgenteFredda.SelectedIndex + 1 = 2 Then
            '' FK non dichiarati
            '' Fk(aria-acqua) riportati in tabella 4.7 pag. 98 
            Fk = New Single() {0.95, 0.94, 0.87, 0.71, 0.46, 0.29}  ''Fk(aria-acqua) riportati in tabella 3
        Else
            Fk = New Single() {0.94, 0.85, 0.73, 0.5, 0.26, 0.14}   ''Fk(aria-aria) riportati in tabella 3
        End If
        ''Da notificare che giacchè  , nel momento in cui si effettua il calcolo, tutti i campi immessi sono certamente numerici, 
        ''il comando LoadNum di "mGlobalFunction" di fatto definisce un ulteriore elemento di controllo formale essendo deputato,
        ''anche, a controllare sia la lunghezza delle stringhe e sia la loro vera natura di numeri.
        xFk25 = LoadNum(txtFk25.Text)
        ' A zero 25 % value writes "0" into all six boxes, locked or not, and returns before the
        ' factors are used.
        If xFk25 = 0 Then
            txtFk20.Text = CStr(0)
            txtFk15.Text = CStr(0)
            txtFk10.Text = CStr(0)
            txtFk5.Text = CStr(0)
            txtFk2.Text = CStr(0)
            txtFk1.Text = CStr(0)
            Exit Sub
        End If
        ''
        If getButtonLock(imgLockFk20) Then txtFk20.Text = (Math.Round(xFk25 * Fk(0), 4))
        If getButtonLock(imgLockFk15) Then txtFk15.Text = (Math.Round(xFk25 * Fk(1), 4))
        If getButtonLock(imgLockFk10) Then txtFk10.Text = (Math.Round(xFk25 * Fk(2), 4))
        If getButtonLock(imgLockFk5) Then txtFk5.Text = (Math.Round(xFk25 * Fk(3), 4))
        If getButtonLock(imgLockFk2) Then txtFk2.Text = (Math.Round(xFk25 * Fk(4), 4))
        If getButtonLock(imgLockFk1) Then txtFk1.Text = (Math.Round(xFk25 * Fk(5), 4))
    End Sub
    ''' <summary>
    ''' Resets the form, then removes the Generazione node from the XML tree and forgets it. The
    ''' next SalvaXMLGenerazione therefore takes its Nothing branch and finds or creates a
    ''' Generazione child under xmlElemento again.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()

        If xmlGenerazione IsNot Nothing Then
            xmlGenerazione.RemoveFromTree()
            xmlGenerazione = Nothing
        End If
    End Sub
End Class
