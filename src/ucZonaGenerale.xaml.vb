' Edits the general data of one thermal zone in a WPF user control, backed by the Chilkat XML node
' held in xmlElemento. On load the combos are filled, the form is reset by Azzera and then
' refilled by LeggiDatiZonaGenerale, which either loads building defaults through
' CaricaDefaultZona or reads the saved Dati_Generali node. Check box and toggle handlers keep
' enablement and row visibility consistent, mostly through visualizzaCheck and statoTemperature,
' while the uc12831 and ucCarrier child controls receive the selected destination index and the
' cooling temperature. Salva checks the destination, validates the fields and then rebuilds the
' XML in SalvaDatiZonagenerale. Option Compare Text makes string comparisons such as = "True"
' case-insensitive.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class ucZonaGenerale

    ''' <summary>
    ''' Zone node read on load and rewritten on save; SalvaDatiZonagenerale empties and recreates
    ''' its Dati_Generali child, and uc12831 reads its own data from this same node.
    ''' </summary>
    Public xmlElemento As Chilkat.Xml = New Chilkat.Xml()
    ''' <summary>
    ''' Decides which layout visualizzaCheck and Azzera show; on load it also overrides the
    ''' Zona_Climatizzata value read into chkClimatizzato.
    ''' </summary>
    Public bZonaClimatizzata As Boolean
    ''' <summary>
    ''' Set to False while LeggiDatiZonaGenerale reads a saved zone and back to True when that read
    ''' completes; the path for a new, empty zone leaves it unchanged.
    ''' </summary>
    Public VisualizzaMessaggioAmbienteClimatizzato As Boolean

    ''' <summary>
    ''' True when the heating temperature is entered by hand: the text box is unlocked,
    ''' CaricaTemperaturaDaDestinazione leaves it alone, and it is saved as origin Codice 2 instead
    ''' of 1. bOriginManualeRaff plays the same role for cooling.
    ''' </summary>
    Private bOriginManualeRisc As Boolean = False
    Private bOriginManualeRaff As Boolean = False

    ''' <summary>
    ''' Raised by btnRename_Click with the new zone name, after it has been copied into
    ''' txtDescrizione.
    ''' </summary>
    Public Event Rinomina(ByVal s As String)

    ''' <summary>
    ''' The order matters: bZonaClimatizzata must be set before Azzera and visualizzaCheck read it,
    ''' the combos must hold their items before LeggiDatiZonaGenerale assigns SelectedIndex values,
    ''' and the child controls are initialised before they are asked to read data.
    ''' </summary>
    Private Sub ucZonaGenerale_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        bZonaClimatizzata = Not SiamoInZonaNC(xmlzona)
        uc12831.inizializza()
        ucCarrier.inizializza()
        popolaCombo()
        Azzera()
        LeggiDatiZonaGenerale(xmlElemento)
        ' chkClimatizzato is set after the read, so the value computed from SiamoInZonaNC wins
        ' over the stored Zona_Climatizzata flag.
        If bZonaClimatizzata Then
            chkClimatizzato.IsChecked = True
        Else
            chkClimatizzato.IsChecked = False
        End If
        statoTemperature()
        visualizzaCheck()

        ' The APE row is shown only when both regularPROVersion and mAPEConv are True.
        If regularPROVersion Then
            If mAPEConv Then
                MostraApeC(True)
            Else
                MostraApeC(False)
            End If
        Else
            MostraApeC(False)
        End If

    End Sub

    ''' <summary>
    ''' Flips the heating origin between manual and automatic, refreshes the lock icon and then
    ''' reapplies destination defaults; locking again therefore replaces a hand-typed value with the
    ''' default, while unlocking keeps the current text.
    ''' </summary>
    Private Sub btnLockRisc_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnLockRisc.Click
        If bOriginManualeRisc Then
            bOriginManualeRisc = False
        Else
            bOriginManualeRisc = True
        End If
        statoTemperature()
        CaricaTemperaturaDaDestinazione()
    End Sub

    Private Sub btnLockRaff_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnLockRaff.Click
        If bOriginManualeRaff Then
            bOriginManualeRaff = False
        Else
            bOriginManualeRaff = True
        End If
        statoTemperature()
        CaricaTemperaturaDaDestinazione()
    End Sub

    ''' <summary>
    ''' Keeps ucCarrier's default temperature in step with the cooling text box, but only when the
    ''' summer calculation is active; each text change re-applies it.
    ''' </summary>
    Private Sub txtTempRaff_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtTempRaff.TextChanged
        If gCalcoloEstivo Then
            ucCarrier.tempDefault = LoadNum(txtTempRaff.Text)
            ucCarrier.ImpostaTemperatura()
        End If
    End Sub

    ''' <summary>
    ''' A service's share text box is enabled only when both its toggle and chkCalcoloEnerg are on;
    ''' with chkCalcoloEnerg off the box stays disabled because that check box's Unchecked handler
    ''' already disabled it.
    ''' </summary>
    Private Sub tglRiscaldamento_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglRiscaldamento.Checked
        chkSimulatoH.IsEnabled = True
        chkDedicatoH.IsEnabled = True
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiH.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' With chkCalcoloEnerg off the share boxes are already disabled, so only the sub-options need
    ''' switching off here.
    ''' </summary>
    Private Sub tglRiscaldamento_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglRiscaldamento.Unchecked
        chkSimulatoH.IsEnabled = False
        chkDedicatoH.IsEnabled = False
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiH.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Cooling and ventilation have no simulated-system option, so only the dedicated check box
    ''' follows the toggle.
    ''' </summary>
    Private Sub tglRaffrescamento_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglRaffrescamento.Checked
        chkDedicatoC.IsEnabled = True
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiC.IsEnabled = True
        End If
    End Sub

    Private Sub tglRaffrescamento_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglRaffrescamento.Unchecked
        chkDedicatoC.IsEnabled = False
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiC.IsEnabled = False
        End If
    End Sub

    Private Sub tglacs_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglAcs.Checked
        chkSimulatoW.IsEnabled = True
        chkDedicatoW.IsEnabled = True
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiW.IsEnabled = True
        End If
    End Sub

    Private Sub tglAcs_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglAcs.Unchecked
        chkSimulatoW.IsEnabled = False
        chkDedicatoW.IsEnabled = False
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiW.IsEnabled = False
        End If
    End Sub

    Private Sub tglVentilazione_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglVentilazione.Checked
        chkDedicatoV.IsEnabled = True
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiV.IsEnabled = True
        End If
    End Sub

    Private Sub tglVentilazione_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglVentilazione.Unchecked
        chkDedicatoV.IsEnabled = False
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiV.IsEnabled = False
        End If
    End Sub

    Private Sub tglIlluminazione_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglIlluminazione.Checked
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiL.IsEnabled = True
        End If
    End Sub

    Private Sub tglIlluminazione_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglIlluminazione.Unchecked
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiL.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Transport also has the popup button that computes its share, and both follow the toggle only
    ''' while chkCalcoloEnerg is on.
    ''' </summary>
    Private Sub tglTrasporto_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglTrasporto.Checked
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiT.IsEnabled = True
            btnMillesimiT.IsEnabled = True
        End If
    End Sub

    Private Sub tglTrasporto_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tglTrasporto.Unchecked
        If chkCalcoloEnerg.IsChecked Then
            txtMillesimiT.IsEnabled = False
            btnMillesimiT.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Re-enables the share text box of each service that is currently on, then widens the fifth
    ''' column of grdServizi to 120 and shows the geometric fields needed for the energy
    ''' calculation.
    ''' </summary>
    Private Sub chkCalcoloEnerg_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkCalcoloEnerg.Checked

        If tglRiscaldamento.IsChecked Then
            txtMillesimiH.IsEnabled = True
        End If
        If tglRaffrescamento.IsChecked Then
            txtMillesimiC.IsEnabled = True
        End If
        If tglAcs.IsChecked Then
            txtMillesimiW.IsEnabled = True
        End If
        If tglVentilazione.IsChecked Then
            txtMillesimiV.IsEnabled = True
        End If
        If tglIlluminazione.IsChecked Then
            txtMillesimiL.IsEnabled = True
        End If
        If tglTrasporto.IsChecked Then
            txtMillesimiT.IsEnabled = True
            btnMillesimiT.IsEnabled = True
        End If
        grdServizi.ColumnDefinitions(4).Width = New GridLength(120)
        grdGeometrici.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Disables all share inputs regardless of the toggles and collapses the same column and grid;
    ''' LeggiDatiZonaGenerale repeats these steps when Classificazione is not True.
    ''' </summary>
    Private Sub chkCalcoloEnerg_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkCalcoloEnerg.Unchecked

        txtMillesimiH.IsEnabled = False
        txtMillesimiC.IsEnabled = False
        txtMillesimiW.IsEnabled = False
        txtMillesimiV.IsEnabled = False
        txtMillesimiL.IsEnabled = False

        txtMillesimiT.IsEnabled = False
        btnMillesimiT.IsEnabled = False
        grdServizi.ColumnDefinitions(4).Width = New GridLength(0)
        grdGeometrici.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Whether the destination row is shown depends on this box, so visualizzaCheck is rerun on
    ''' both transitions.
    ''' </summary>
    Private Sub chkPersonalizzata_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkPersonalizzata.Checked
        visualizzaCheck()
    End Sub

    Private Sub chkPersonalizzata_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkPersonalizzata.Unchecked
        visualizzaCheck()
    End Sub

    ''' <summary>
    ''' Opens the popup that collects the four values used by CalcoloMillesimiTrasporto and puts the
    ''' cursor in the first one.
    ''' </summary>
    Private Sub btnMillesimiT_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnMillesimiT.Click
        popMillesimiT.IsOpen = True
        txtMillPropr.Focus()
    End Sub

    ''' <summary>
    ''' Also runs when code assigns SelectedIndex, as in Azzera, CaricaDefaultZona and
    ''' LeggiDatiZonaGenerale, so each such assignment re-initialises uc12831 and may overwrite
    ''' temperatures whose origin is automatic.
    ''' </summary>
    Private Sub cboDestinazione_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDestinazione.SelectionChanged

        visualizzaCheck()

        ' Indices above 1 unlock ACS, lighting and transport. For index 0, 1 or no selection
        ' chkCollegi decides: when it is on the same three are unlocked; when off, ACS is forced
        ' on and locked, lighting forced off and locked, and transport switched off.
        If cboDestinazione.SelectedIndex > 1 Then
            tglAcs.IsEnabled = True
            tglIlluminazione.IsEnabled = True
            tglTrasporto.IsEnabled = True
        Else
            If chkCollegi.IsChecked Then
                tglAcs.IsEnabled = True
                tglIlluminazione.IsEnabled = True
                tglTrasporto.IsEnabled = True
            Else
                tglAcs.IsEnabled = False
                tglAcs.IsChecked = True
                tglIlluminazione.IsEnabled = False
                tglIlluminazione.IsChecked = False
                tglTrasporto.IsEnabled = True
                tglTrasporto.IsChecked = False
            End If
        End If

        ' uc12831 needs the new index before inizializza and LeggiDati12831; the temperatures are
        ' then reset from the destination unless their origin is manual.
        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        uc12831.inizializza()
        uc12831.LeggiDati12831(xmlElemento)
        CaricaTemperaturaDaDestinazione()
    End Sub

    ''' <summary>
    ''' Shows the lookup table in a dialog; only an OK result (ShowDialog returning True) changes
    ''' txtCorrezione.
    ''' </summary>
    Private Sub btnFindCorrezione_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnFindCorrezione.Click
        Dim frmProspetto As New frmProspettoNew
        frmProspetto.NomeFile = "11300-1_Prospetto_7.htm"
        frmProspetto.dimensionaFrm()
        Dim sResult As Nullable(Of Boolean) = frmProspetto.ShowDialog()

        If sResult.HasValue AndAlso sResult.Value = True Then
            ' ValoreP may carry several parts joined by the "?mci?" marker; only the first is
            ' used, and it is written back with two decimals.
            Dim sSplit() As String = frmProspetto.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            txtCorrezione.Text = LoadNum(sSplit(0)).ToString("N02")
        End If
    End Sub

    Private Sub chkSerra_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkSerra.Checked
        visualizzaCheck()
    End Sub

    Private Sub chkSerra_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkSerra.Unchecked
        visualizzaCheck()
    End Sub

    Private Sub butPopChiudi_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles butPopChiudi.Click
        popMillesimiT.IsOpen = False
    End Sub

    ''' <summary>
    ''' InputBox returns an empty string on Cancel, so cancelling or clearing the field leaves the
    ''' name unchanged and raises no event.
    ''' </summary>
    Private Sub btnRename_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnRename.Click

        Dim sTestoDialogo As String = InputBox("Inserisci il nome della zona", "Rinomina zona", txtDescrizione.Text)

        If sTestoDialogo <> "" Then
            txtDescrizione.Text = sTestoDialogo
            RaiseEvent Rinomina(sTestoDialogo)
        End If

    End Sub

    ''' <summary>
    ''' Without the Collegi option heating and ACS are forced on and locked, and lighting and
    ''' transport are locked in their current state.
    ''' </summary>
    Private Sub chkCollegi_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkCollegi.Unchecked

        tglRiscaldamento.IsEnabled = False
        tglAcs.IsEnabled = False
        tglRiscaldamento.IsChecked = True
        tglAcs.IsChecked = True

        tglIlluminazione.IsEnabled = False
        tglTrasporto.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Recomputes the transport share from the four popup fields; the formula is in
    ''' CalcoloMillesimiTrasporto.
    ''' </summary>
    Private Sub butPopCalcola_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles butPopCalcola.Click
        txtMillesimiT.Text = CalcoloMillesimiTrasporto(LoadNum(txtMillPropr.Text), LoadNum(txtMillAltezza.Text), LoadNum(txtMillTotPropr.Text), LoadNum(txtMillTotAltezza.Text))
    End Sub

    ''' <summary>
    ''' Digits pass and everything else is blocked, except "." and ",". Those are entered as
    ''' separatoreDecimale at the caret. Char.IsNumber also accepts Unicode numeric characters
    ''' other than 0-9.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)

        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            ' Any selected text is replaced by the separator and the caret is moved just past it,
            ' so "," and "." both produce separatoreDecimale; setting Handled stops the typed
            ' character from being inserted as well.
            Dim t As TextBox = DirectCast(sender, TextBox)
            t.SelectedText = separatoreDecimale
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' The combos are cleared first so that a second call does not duplicate items; items are added
    ''' in array order, so the saved Codice (SelectedIndex + 1) is the 1-based position in
    ''' garrayDestUso or garrayDistribuzioneEdRif.
    ''' </summary>
    Private Sub popolaCombo()

        cboDestinazione.Items.Clear()
        cboDistribuzione.Items.Clear()
        cboSerra.Items.Clear()

        For i As Integer = 0 To garrayDestUso.Count - 1
            cboDestinazione.Items.Add(garrayDestUso(i))
        Next

        For i = 0 To garrayDistribuzioneEdRif.Count - 1
            cboDistribuzione.Items.Add(garrayDistribuzioneEdRif(i))
        Next

        ' The greenhouse combo has two fixed entries and starts on the first; the saved Tipo_Serra
        ' Codice is its index plus 1.
        cboSerra.Items.Add("Addossata")
        cboSerra.Items.Add("Incorporata")
        cboSerra.SelectedIndex = 0
        cboSerra.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Makes the two temperature boxes and lock icons mirror the origin flags: manual means enabled
    ''' with an open lock, automatic means disabled with a closed lock.
    ''' </summary>
    Private Sub statoTemperature()
        If bOriginManualeRisc Then
            txtTempRisc.IsEnabled = True
            imgLockRisc.Kind = MaterialDesignThemes.Wpf.PackIconKind.LockOpen
        Else
            txtTempRisc.IsEnabled = False
            imgLockRisc.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock
        End If

        If bOriginManualeRaff Then
            txtTempRaff.IsEnabled = True
            imgLockRaff.Kind = MaterialDesignThemes.Wpf.PackIconKind.LockOpen
        Else
            txtTempRaff.IsEnabled = False
            imgLockRaff.Kind = MaterialDesignThemes.Wpf.PackIconKind.Lock
        End If
    End Sub

    ''' <summary>
    ''' Default interior temperatures by destination index when the origin is automatic. Example:
    ''' index 10 gives 18 for heating and 24 for cooling, index 13 gives 18 and 26, index 9 gives 28
    ''' for both, and any other index, including -1, gives 20 and 26.
    ''' </summary>
    Private Sub CaricaTemperaturaDaDestinazione()
        Select Case bOriginManualeRisc
            Case False
                Select Case cboDestinazione.SelectedIndex
                    Case 9
                        txtTempRisc.Text = 28
                    Case 10, 13
                        txtTempRisc.Text = 18
                    Case Else
                        txtTempRisc.Text = 20
                End Select
            ' A manual origin keeps whatever the user typed.
            Case True
        End Select
        Select Case bOriginManualeRaff
            Case False
                Select Case cboDestinazione.SelectedIndex
                    Case 9
                        txtTempRaff.Text = 28
                    Case 10
                        txtTempRaff.Text = 24
                    Case Else
                        txtTempRaff.Text = 26
                End Select
            Case True
        End Select


    End Sub

    ''' <summary>
    ''' Loads the building-wide destination from the given node (the callers pass xmlImpianto) and
    ''' forwards it to uc12831 and ucCarrier. Returns False without changing anything when
    ''' Dati_Generali is missing or empty or has no Destinazione_Uso|Codice; the callers in this
    ''' class ignore the result.
    ''' </summary>
    Private Function CaricaDefaultZona(ByVal xmlD As Chilkat.Xml) As Boolean
        Dim bResult As Boolean = True

        Dim xnodeGenerali As Chilkat.Xml = XMLPointerToPath(xmlD, "Dati_Generali")

        If xnodeGenerali Is Nothing Then
            Return False
        End If

        If xnodeGenerali.NumChildren = 0 Then
            Return False
        End If

        If XMLValueFromPath(xnodeGenerali, "Destinazione_Uso|Codice") Is Nothing Then
            Return False
        End If

        ' Collegi is set before the destination so that the SelectionChanged handler, triggered by
        ' the index below, already sees the right value when deciding which service toggles to
        ' lock.
        chkCollegi.IsChecked = IIf(XMLValueFromPath(xnodeGenerali, "Destinazione_Uso|Collegi") = "True", True, False)
        ' Codice is 1-based: a Codice of 3 selects index 2, and a Codice that loads as 0 clears
        ' the selection (index -1).
        cboDestinazione.SelectedIndex = LoadNum(XMLValueFromPath(xnodeGenerali, "Destinazione_Uso|Codice")) - 1

        uc12831.idxDestinazione = cboDestinazione.SelectedIndex
        uc12831.CaricaDefault12831()

        ucCarrier.CaricaDefaultCarrier(xmlD)

        Return bResult
    End Function

    ''' <summary>
    ''' Shows either the climatised or the non-climatised layout, chosen by bZonaClimatizzata rather
    ''' than by chkClimatizzato.
    ''' </summary>
    Private Sub visualizzaCheck()

        If bZonaClimatizzata Then

            grdClima.Visibility = Windows.Visibility.Visible

            ' The destination row appears only for a personalised destination, and the Collegi row
            ' only when, in addition, the first destination is selected.
            If chkPersonalizzata.IsChecked Then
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

            grdNoClima.Visibility = Windows.Visibility.Collapsed
            rowSerra.Height = New GridLength(0)

            ' Tabs are only made visible here; Azzera and the non-climatised branch are where they
            ' get collapsed.
            If gCalcoloInvernale Then
                tab12831.Visibility = Windows.Visibility.Visible
            End If

            If gCalcoloEstivo Then
                tabCarrier.Visibility = Windows.Visibility.Visible
            End If

        Else

            ' For a non-climatised zone the greenhouse type row follows chkSerra.
            grdNoClima.Visibility = Windows.Visibility.Visible
            If chkSerra.IsChecked Then
                rowSerra.Height = GridLength.Auto
            Else
                rowSerra.Height = New GridLength(0)
            End If

            grdClima.Visibility = Windows.Visibility.Collapsed

            rowDestinazione.Height = New GridLength(0)
            rowCollegi.Height = New GridLength(0)
            tab12831.Visibility = Windows.Visibility.Collapsed
            tabCarrier.Visibility = Windows.Visibility.Collapsed

        End If
    End Sub

    ''' <summary>
    ''' Clears the messages and highlights, then runs every check without stopping at the first
    ''' failure, marking each bad field in salmon and adding a message, so all errors are reported
    ''' together. For climatised zones the child controls' own validation is added. Returns True
    ''' only when no check failed.
    ''' </summary>
    Private Function ValidateField() As Boolean


        Dim bError As Boolean = False

        'reset dei messaggi
        ucMsg.CancellaMessaggi()
        txtTempRisc.Background = Brushes.White
        txtTempRaff.Background = Brushes.White
        txtTempRaff.Background = Brushes.White
        cboDestinazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDestinazione.BorderThickness = New Thickness(1)
        cboDistribuzione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDistribuzione.BorderThickness = New Thickness(1)
        txtCorrezione.Background = Brushes.White
        txtVolume.Background = Brushes.White
        txtSupUtile.Background = Brushes.White
        txtSupUtile.Background = Brushes.White


        Dim d As Single

        ' A temperature is rejected when it loads as 0 or exceeds 99; for example 20 passes and
        ' 120 fails.
        d = LoadNum(txtTempRisc.Text)
        If d = 0 Or d > 99 Then
            ucMsg.NuovoMessaggio(0, "Inserire una temperatura valida per il servizio di riscaldamento")
            txtTempRisc.Background = Brushes.Salmon
            bError = True
        End If
        d = LoadNum(txtTempRaff.Text)
        If d = 0 Or d > 99 Then
            ucMsg.NuovoMessaggio(0, "Inserire una temperatura valida per il servizio di raffrescamento")
            txtTempRaff.Background = Brushes.Salmon
            bError = True
        End If

        ' A destination is required only for a personalised zone.
        If chkPersonalizzata.IsChecked.GetValueOrDefault AndAlso cboDestinazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per la categoria di destinazione d'uso!")
            cboDestinazione.BorderBrush = Brushes.Salmon
            cboDestinazione.BorderThickness = New Thickness(4)
            bError = True
        End If

        ' Climatised zones need a distribution type; non-climatised ones need a correction factor
        ' instead.
        If chkClimatizzato.IsChecked.GetValueOrDefault Then
            If cboDistribuzione.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di distribuzione dell'edificio di riferimento!")
                cboDistribuzione.BorderBrush = Brushes.Salmon
                cboDistribuzione.BorderThickness = New Thickness(4)
                bError = True
            End If
        Else
            'controllo obbligatorietà solo se è stato selezionato un valore da prospetto 7 (già disabilitat al maggiore/uguale di 0)
            d = LoadNum(txtCorrezione.Text)
            ' The factor must lie between 0 and 1 inclusive; 0.8 passes, 1.2 fails.
            If d < 0 Or d > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire il fattore btrx per la zona non climatizzata selezionandolo da prospetto!")
                txtCorrezione.Background = Brushes.Salmon
                bError = True
            End If
        End If

        'Valori obbligatori per il calcolo in ixdeza

        If chkCalcoloEnerg.IsChecked Then

            ' Geometry is checked only when the energy calculation is on: the volume must be above
            ' 0 and at most 9999999.
            d = LoadNum(txtVolume.Text)

            If d <= 0 Or d > 9999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il volume lordo della zona!")
                txtVolume.Background = Brushes.Salmon
                bError = True
            End If


            ' The useful area may be 0; in that case the text box is set to "Auto" before anything
            ' is saved.
            d = LoadNum(txtSupUtile.Text)
            If d < 0 Or d > 9999999 Then

                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la superficie utile della zona!")
                txtSupUtile.Background = Brushes.Salmon
                bError = True

            End If

            If d = 0 Then txtSupUtile.Text = "Auto"

        End If

        ' uc12831 is given the current destination index before it validates, as it is before
        ' reading and saving.
        If bZonaClimatizzata Then
            If gCalcoloInvernale Then
                uc12831.idxDestinazione = cboDestinazione.SelectedIndex
                If Not uc12831.ValidateForm Then bError = True
            End If

            If gCalcoloEstivo Then
                If Not ucCarrier.ValidateForm() Then bError = True
            End If
        End If

        Return Not bError

    End Function

    ''' <summary>
    ''' Writes the form into xmlElemento when ControllaChkZonaNC returns True for it, otherwise
    ''' reloads the form from that node.
    ''' </summary>
    Private Sub SalvaXml()

        'se non sono in zona non climatizzata devo salvare quella corrente e cancellare dalle altre
        'cambio di tipologia di ambiente
        If ControllaChkZonaNC(xmlElemento) Then
            SalvaDatiZonagenerale(xmlElemento)
        Else
            LeggiDatiZonaGenerale(xmlElemento)
        End If

    End Sub

    ''' <summary>
    ''' Only a climatised zone with no destination selected fails; its message stays visible because
    ''' Salva stops before ValidateField clears the messages.
    ''' </summary>
    Private Function ControlloDestinazioneUso() As Boolean

        Dim bControllo As Boolean = True

        If Not chkClimatizzato.IsChecked Then
        Else
            If cboDestinazione.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Nessuna categoria di destinazione definita per questa zona. Indicare una categoria per l'edificio oppure selezionarne una personalizzata per la zona!")
                bControllo = False
            End If
        End If

        Return bControllo

    End Function

    Public Function ControllaChkZonaNC(ByVal xmlZ As Chilkat.Xml) As Boolean

        Dim bContr As Boolean
        bContr = IIf(XMLValueFromPath(xmlZ, "Dati_Generali|Zona_Climatizzata") = "True", True, False)

        Return True

    End Function

    ''' <summary>
    ''' A Dati_Generali node with at most one child is treated as a new zone: the form is reset,
    ''' named from the zone's id attribute and filled from the building defaults. Otherwise each
    ''' saved value is read back into the controls, and the child controls then read their own
    ''' parts.
    ''' </summary>
    Public Sub LeggiDatiZonaGenerale(ByVal xmlZona As Chilkat.Xml)

        Dim Elemento As Chilkat.Xml = xmlZona.FindChild("Dati_Generali")

        If Elemento.NumChildren <= 1 Then
            Azzera()
            txtDescrizione.Text = xmlZona.GetAttrValue("id")
            CaricaDefaultZona(xmlImpianto)
        Else

            VisualizzaMessaggioAmbienteClimatizzato = False

            Dim xnodeTermico As Chilkat.Xml

            Azzera()
            txtDescrizione.Text = xmlZona.GetChildContent("Descrizione")


            ' Only non-climatised zones read btrx and the greenhouse data; climatised ones read
            ' the block below instead.
            chkClimatizzato.IsChecked = IIf(Elemento.GetChildContent("Zona_Climatizzata") = "True", True, False)
            If Not chkClimatizzato.IsChecked.GetValueOrDefault Then
                txtCorrezione.Text = LoadNum(Elemento.GetChildContent("btrx"))
                chkSerra.IsChecked = IIf(Elemento.GetChildContent("Serra_Solare") = "True", True, False)
                ' Math.Max keeps the greenhouse combo on its first entry when the stored Codice
                ' loads as 0 or less, instead of clearing the selection.
                cboSerra.SelectedIndex = Math.Max(0, LoadNum(XMLValueFromPath(Elemento, "Tipo_Serra|Codice")) - 1)

                'Correzione manuale
            End If

            ' Distribution, APE flag, temperatures, destination and services are read only for
            ' climatised zones.
            If chkClimatizzato.IsChecked Then

                'distribuzione
                cboDistribuzione.SelectedIndex = LoadNum(XMLValueFromPath(Elemento, "Distribuzione_ERIF|Codice")) - 1
                chkAPEConv.IsChecked = IIf(XMLValueFromPath(Elemento, "ApeConvenzionale") = "True", True, False)
                txtQMElettrico.Text = LoadNum(XMLValueFromPath(Elemento, "QM_XEl"))

                'ORIGINE DATI TEMPERATURA INTERNA
                bOriginManualeRisc = IIf(LoadNum(XMLValueFromPath(Elemento, "Temperatura_Interna|Riscaldamento|Origine_Dei_Dati|Codice")) = 1, False, True)
                ' Origin Codice 1 means automatic and any other code unlocks the box, for both
                ' heating and cooling; statoTemperature must follow so the boxes' enabled state
                ' matches the flags.
                bOriginManualeRaff = IIf(LoadNum(XMLValueFromPath(Elemento, "Temperatura_Interna|Raffrescamento|Origine_Dei_Dati|Codice")) = 1, False, True)
                statoTemperature()
                ' Temperatures are shown with two decimals; a later destination change fires
                ' SelectionChanged, which overwrites them when their origin is automatic.
                txtTempRisc.Text = Format(LoadNum(XMLValueFromPath(Elemento, "Temperatura_Interna|Riscaldamento|Temperatura")), "0.00")
                txtTempRaff.Text = Format(LoadNum(XMLValueFromPath(Elemento, "Temperatura_Interna|Raffrescamento|Temperatura")), "0.00")

                'Destinazione Uso

                chkPersonalizzata.IsChecked = IIf(XMLValueFromPath(Elemento, "Dati_Personalizzati") = "True", True, False)
                ' A personalised zone reads its own destination and Collegi flag; otherwise the
                ' building's destination is loaded through CaricaDefaultZona.
                If chkPersonalizzata.IsChecked Then
                    cboDestinazione.SelectedIndex = LoadNum(XMLValueFromPath(Elemento, "Destinazione_Uso|Codice")) - 1
                    chkCollegi.IsChecked = IIf(XMLValueFromPath(Elemento, "Destinazione_Uso|Collegi") = "True", True, False)
                Else
                    CaricaDefaultZona(xmlImpianto)
                End If

                Dim bCalcEn As Boolean

                tglRiscaldamento.IsChecked = IIf(XMLValueFromPath(Elemento, "Classificazione") = "True", True, False)
                bCalcEn = IIf(XMLValueFromPath(Elemento, "Classificazione") = "True", True, False)

                ' The text of Classificazione decides whether the energy-calculation inputs are
                ' shown and whether shares and geometry are read.
                chkCalcoloEnerg.IsChecked = bCalcEn
                If bCalcEn Then
                    txtVolume.Text = LoadNum(XMLValueFromPath(Elemento, "Classificazione|Volume_Lordo"))
                    txtSupUtile.Text = LoadNum(XMLValueFromPath(Elemento, "Classificazione|Superficie_Utile"))
                    txtSupExt.Text = LoadNum(XMLValueFromPath(Elemento, "Classificazione|Superficie_Disperdente"))

                Else
                    txtMillesimiH.IsEnabled = False
                    txtMillesimiC.IsEnabled = False
                    txtMillesimiW.IsEnabled = False
                    txtMillesimiV.IsEnabled = False
                    txtMillesimiL.IsEnabled = False
                    txtMillesimiT.IsEnabled = False
                    btnMillesimiT.IsEnabled = False
                    grdServizi.ColumnDefinitions(4).Width = New GridLength(0)
                    grdGeometrici.Visibility = Windows.Visibility.Collapsed
                End If

                ' Without a Servizi_Inclusi node, every service except heating is switched off.
                xnodeTermico = Elemento.FindChild("Servizi_Inclusi")

                If xnodeTermico IsNot Nothing Then

                    'SERVIZIO RISCALDAMENTO
                    tglRiscaldamento.IsChecked = True

                    If tglRiscaldamento.IsChecked.GetValueOrDefault Then
                        chkSimulatoH.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Riscaldamento|Impianto_Simulato") = "True", True, False)
                        chkDedicatoH.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Riscaldamento|Impianto_Autonomo") = "True", True, False)

                        If bCalcEn Then
                            ' A share that loads as 0 is shown as "Auto", matching
                            ' SalvaDatiZonagenerale, which stores a share that loads as 0 as
                            ' "Auto".
                            txtMillesimiH.Text = IIf(LoadNum(XMLValueFromPath(xnodeTermico, "Riscaldamento|Quota_Millesimale")) = 0, "Auto", LoadNum(XMLValueFromPath(xnodeTermico, "Riscaldamento|Quota_Millesimale")))
                        Else
                            txtMillesimiH.Text = Nothing
                        End If

                    Else
                        txtMillesimiH.Text = Nothing

                    End If

                    'SERVIZIO RAFFRESCAMENTO

                    tglRaffrescamento.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Raffrescamento|Presente") = "True", True, False)

                    If tglRaffrescamento.IsChecked.GetValueOrDefault Then
                        chkDedicatoC.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Raffrescamento|Impianto_Autonomo") = "True", True, False)

                        If bCalcEn Then
                            txtMillesimiC.Text = IIf(LoadNum(XMLValueFromPath(xnodeTermico, "Raffrescamento|Quota_Millesimale")) = 0, "Auto", LoadNum(XMLValueFromPath(xnodeTermico, "Raffrescamento|Quota_Millesimale")))
                        Else
                            txtMillesimiC.Text = Nothing
                        End If

                    Else
                        txtMillesimiC.Text = Nothing
                    End If

                    'SERVIZIO ACS
                    tglAcs.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Acqua_Calda_Sanitaria|Presente") = "True", True, False)

                    If tglAcs.IsChecked.GetValueOrDefault Then
                        chkSimulatoW.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Acqua_Calda_Sanitaria|Impianto_Simulato") = "True", True, False)
                        chkDedicatoW.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Acqua_Calda_Sanitaria|Impianto_Autonomo") = "True", True, False)

                        If bCalcEn Then
                            txtMillesimiW.Text = IIf(LoadNum(XMLValueFromPath(xnodeTermico, "Acqua_Calda_Sanitaria|Quota_Millesimale")) = 0, "Auto", LoadNum(XMLValueFromPath(xnodeTermico, "Acqua_Calda_Sanitaria|Quota_Millesimale")))
                        Else
                            txtMillesimiW.Text = Nothing
                        End If

                    Else
                        txtMillesimiW.Text = Nothing
                    End If

                    'SERVIZIO VENTILAZIONE
                    tglVentilazione.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Ventilazione|Presente") = "True", True, False)

                    If tglVentilazione.IsChecked.GetValueOrDefault Then
                        chkDedicatoV.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Ventilazione|Impianto_Autonomo") = "True", True, False)

                        If bCalcEn Then
                            txtMillesimiV.Text = IIf(LoadNum(XMLValueFromPath(xnodeTermico, "Ventilazione|Quota_Millesimale")) = 0, "Auto", LoadNum(XMLValueFromPath(xnodeTermico, "Ventilazione|Quota_Millesimale")))
                        Else
                            txtMillesimiV.Text = Nothing
                        End If

                    Else
                        txtMillesimiV.Text = Nothing
                    End If

                    'SERVIZIO ILLUMINAZIONE
                    tglIlluminazione.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Illuminazione|Presente") = "True", True, False)

                    If tglIlluminazione.IsChecked.GetValueOrDefault Then

                        If bCalcEn Then
                            txtMillesimiL.Text = IIf(LoadNum(XMLValueFromPath(xnodeTermico, "Illuminazione|Quota_Millesimale")) = 0, "Auto", LoadNum(XMLValueFromPath(xnodeTermico, "Illuminazione|Quota_Millesimale")))
                        Else
                            txtMillesimiL.Text = Nothing
                        End If

                    Else
                        txtMillesimiL.Text = Nothing
                    End If

                    'SERVIZIO TRASPORTO PERSONE
                    tglTrasporto.IsChecked = IIf(XMLValueFromPath(xnodeTermico, "Trasporto|Presente") = "True", True, False)

                    If tglTrasporto.IsChecked.GetValueOrDefault Then

                        If bCalcEn Then
                            ' Transport has no "Auto" mapping; its share and the four popup inputs
                            ' are loaded as numbers.
                            txtMillesimiT.Text = LoadNum(XMLValueFromPath(xnodeTermico, "Trasporto|Quota_Millesimale"))
                            txtMillPropr.Text = LoadNum(XMLValueFromPath(xnodeTermico, "Trasporto|Calcolo_Millesimi|Quota_Millesimi"))
                            txtMillAltezza.Text = LoadNum(XMLValueFromPath(xnodeTermico, "Trasporto|Calcolo_Millesimi|Quota_Altezza"))
                            txtMillTotPropr.Text = LoadNum(XMLValueFromPath(xnodeTermico, "Trasporto|Calcolo_Millesimi|Totale_Millesimi"))
                            txtMillTotAltezza.Text = LoadNum(XMLValueFromPath(xnodeTermico, "Trasporto|Calcolo_Millesimi|Totale_Altezza"))
                        Else
                            txtMillesimiT.Text = Nothing
                        End If

                    Else
                        txtMillesimiT.Text = Nothing
                    End If

                Else
                    tglRaffrescamento.IsChecked = False
                    tglAcs.IsChecked = False
                    tglVentilazione.IsChecked = False
                    tglIlluminazione.IsChecked = False
                    tglTrasporto.IsChecked = False
                End If

            End If

            ' uc12831 and ucCarrier read after the zone fields so they get the final destination
            ' index and cooling temperature.
            uc12831.idxDestinazione = cboDestinazione.SelectedIndex
            uc12831.LeggiDati12831(xmlElemento)

            ' ucCarrier gets its default temperature before it reads, and only when the summer
            ' calculation is active.
            If gCalcoloEstivo Then

                ucCarrier.tempDefault = LoadNum(txtTempRaff.Text)
                ucCarrier.LeggiDatiCarrier(xmlZona)

            End If

            ' temporaneo finché non a cambiamento del tipo di edificio
            xnodeTermico = Nothing
            Elemento = Nothing
            VisualizzaMessaggioAmbienteClimatizzato = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the zone's data from the controls. Dati_Generali is emptied and refilled, so any
    ''' child not written here is dropped, and the order of NewChild calls sets the element order.
    ''' Climatised zones also get temperatures, destination, services and the 12831 block, and their
    ''' destination is copied to non-personalised rooms; the summer block is written whenever the
    ''' summer calculation is active.
    ''' </summary>
    Private Sub SalvaDatiZonagenerale(ByVal xnodezona As Chilkat.Xml)

        Dim xnodegs As Chilkat.Xml, xnodetermico As Chilkat.Xml, ambienti As Chilkat.Xml, Elemento As Chilkat.Xml
        Dim xn As Chilkat.Xml
        Dim xdestuso As Chilkat.Xml, xPers As Chilkat.Xml

        'Dati Generali di zona
        xnodegs = XMLPointerToPath(xnodezona, "Dati_Generali")

        'aggiorno o creo il nodo dati generali
        If xnodegs Is Nothing Then
            xnodegs = xnodezona.NewChild("Dati_Generali", "")
        Else
            xnodegs.RemoveAllChildren()
        End If

        ' Descrizione sits directly under the zone node, outside Dati_Generali, so it is updated
        ' in place or created rather than rebuilt.
        xn = XMLPointerToPath(xnodezona, "Descrizione")
        If xn Is Nothing Then

            xnodezona.NewChild("Descrizione", txtDescrizione.Text)
        Else
            xnodezona.UpdateChildContent("Descrizione", txtDescrizione.Text)
        End If

        xnodegs.NewChild("Zona_Climatizzata", IIf(chkClimatizzato.IsChecked, "True", "False"))


        ' Non-climatised zones store btrx and greenhouse data, and the children of
        ' Capacita_Termica, Acqua_Calda_Sanitaria and Emissione_Regolazione under xmlElemento are
        ' cleared.
        If Not chkClimatizzato.IsChecked Then
            xnodegs.NewChild("btrx", ReplaceComma(txtCorrezione.Text))
            xnodegs.NewChild("Serra_Solare", IIf(chkSerra.IsChecked, "True", "False"))
            xn = xnodegs.NewChild("Tipo_Serra", "")
            xn.NewChild("Codice", cboSerra.SelectedIndex + 1)
            xn.NewChild("Descrizione", cboSerra.SelectedValue)

            Dim xCapTerm As Chilkat.Xml = XMLPointerToPath(xmlElemento, "Capacita_Termica")
            Dim xACS As Chilkat.Xml = XMLPointerToPath(xmlElemento, "Acqua_Calda_Sanitaria")
            Dim xEmRe As Chilkat.Xml = XMLPointerToPath(xmlElemento, "Emissione_Regolazione")

            If Not xCapTerm Is Nothing Then xCapTerm.RemoveAllChildren()
            If Not xACS Is Nothing Then xACS.RemoveAllChildren()
            If Not xEmRe Is Nothing Then xEmRe.RemoveAllChildren()

        End If

        If chkClimatizzato.IsChecked Then

            'Temperatura interna

            xnodetermico = xnodegs.NewChild("Temperatura_Interna", "")

            Dim TempInt As Chilkat.Xml = xnodetermico.NewChild("Riscaldamento", "")
            Dim RifM As Chilkat.Xml = TempInt.NewChild("Origine_Dei_Dati", "")
            ' Origin Codice is 2 for manual and 1 for automatic, matching LeggiDatiZonaGenerale,
            ' which reads 1 as automatic.
            RifM.NewChild("Codice", IIf(bOriginManualeRisc, 2, 1))
            RifM.NewChild("Descrizione", IIf(bOriginManualeRisc, "Inserimento manuale", "UNI/TS 11300-1:2014  8.1.1 "))
            TempInt.NewChild("Temperatura", ReplaceComma(txtTempRisc.Text))

            Dim tempInt2 As Chilkat.Xml = xnodetermico.NewChild("Raffrescamento", "")
            Dim rifM2 As Chilkat.Xml = tempInt2.NewChild("Origine_Dei_Dati", "")
            rifM2.NewChild("Codice", IIf(bOriginManualeRaff, 2, 1))
            rifM2.NewChild("Descrizione", IIf(bOriginManualeRaff, "Inserimento manuale", "UNI/TS 11300-1:2014  8.1.2 "))
            tempInt2.NewChild("Temperatura", ReplaceComma(txtTempRaff.Text))


            'se il controllo dello scopo è manuale devo accendere il flag sui dati personalizzati
            xnodegs.NewChild("Dati_Personalizzati", IIf(chkPersonalizzata.IsChecked, "True", "False"))

            'controlli presenza di valori
            xn = xnodegs.NewChild("Destinazione_Uso", "")
            ' Codice is the combo index plus 1, so no selection is written as 0 and reads back as
            ' index -1; Descrizione takes SelectedValue.
            xn.NewChild("Codice", cboDestinazione.SelectedIndex + 1)
            xn.NewChild("Descrizione", cboDestinazione.SelectedValue)
            xn.NewChild("Collegi", IIf(chkCollegi.IsChecked, "True", "False"))

            xn = xnodegs.NewChild("Distribuzione_ERIF", "")
            xn.NewChild("Codice", cboDistribuzione.SelectedIndex + 1)
            xn.NewChild("Descrizione", cboDistribuzione.SelectedValue)

            xnodegs.NewChild("QM_XEl", ReplaceComma(txtQMElettrico.Text))
            xnodegs.NewChild("ApeConvenzionale", IIf(chkAPEConv.IsChecked, "True", "False"))

            'nodo parametri 12831

            xn = xnodegs.NewChild("Dati_12831", "")
            ' uc12831 needs the current destination index before it writes its block.
            uc12831.idxDestinazione = cboDestinazione.SelectedIndex
            uc12831.SalvaDati12831(xn)

            ' cosa devo salvare in 11300
            xnodetermico = xnodegs.NewChild("Classificazione", IIf(chkCalcoloEnerg.IsChecked, "True", "False"))
            ' Classificazione holds the energy-calculation flag as its text plus the geometry; the
            ' same geometry is repeated in each service node below.
            xnodetermico.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            xnodetermico.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))
            xnodetermico.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))

            '******************* Andranno soppresse in versione definitiva: INIZIO *******************
            xnodegs.NewChild("Superficie_Utile", txtSupUtile.Text)
            '******************* Andranno soppresse in versione definitiva: FINE *******************

            'IXDEZA - PARTE COMUNE DA NODO SERVIZI_INCLUSI   INIZIO  *******
            xnodetermico = xnodegs.NewChild("Servizi_Inclusi", Nothing)

            ' One node per service, each with Presente, its options and Quota_Millesimale.
            Dim HNodeC As Chilkat.Xml = xnodetermico.NewChild("Riscaldamento", "")
            HNodeC.NewChild("Presente", IIf(tglRiscaldamento.IsChecked, "True", "False"))
            HNodeC.NewChild("Impianto_Simulato", IIf(chkSimulatoH.IsChecked, "True", "False"))
            HNodeC.NewChild("Impianto_Autonomo", IIf(chkDedicatoH.IsChecked, "True", "False"))
            ' A share that loads as 0 is saved as "Auto"; LeggiDatiZonaGenerale shows such a value
            ' as "Auto" again.
            HNodeC.NewChild("Quota_Millesimale", IIf(LoadNum(txtMillesimiH.Text) = 0, "Auto", ReplaceComma(txtMillesimiH.Text)))

            '***************** Molti nodi sono doppioni che andranno soppressi
            '***************** dall'area condivisa con 11300 lasciando solo i presenti e i millesimali
            '***************** in versione definitiva, forse anche questi nodi ripetuti qui dentro, in questa versione di pre-ortogonalizzazione
            '***************** verranno spostati nella versione finale del file DB zona
            HNodeC.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            HNodeC.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            HNodeC.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))


            Dim HNodeP As Chilkat.Xml = xnodetermico.NewChild("Raffrescamento", "")
            HNodeP.NewChild("Presente", IIf(tglRaffrescamento.IsChecked, "True", "False"))
            HNodeP.NewChild("Impianto_Autonomo", IIf(chkDedicatoC.IsChecked, "True", "False"))
            HNodeP.NewChild("Quota_Millesimale", IIf(LoadNum(txtMillesimiC.Text) = 0, "Auto", ReplaceComma(txtMillesimiC.Text)))

            HNodeP.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            HNodeP.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            HNodeP.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))


            Dim HNodeW As Chilkat.Xml = xnodetermico.NewChild("Acqua_Calda_Sanitaria", "")
            HNodeW.NewChild("Presente", IIf(tglAcs.IsChecked, "True", "False"))
            HNodeW.NewChild("Impianto_Simulato", IIf(chkSimulatoW.IsChecked, "True", "False"))
            HNodeW.NewChild("Impianto_Autonomo", IIf(chkDedicatoW.IsChecked, "True", "False"))
            HNodeW.NewChild("Quota_Millesimale", IIf(LoadNum(txtMillesimiW.Text) = 0, "Auto", ReplaceComma(txtMillesimiW.Text)))

            HNodeW.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            HNodeW.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            HNodeW.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))

            Dim HNodeV As Chilkat.Xml = xnodetermico.NewChild("Ventilazione", "")
            HNodeV.NewChild("Presente", IIf(tglVentilazione.IsChecked, "True", "False"))
            HNodeV.NewChild("Impianto_Autonomo", IIf(chkDedicatoV.IsChecked, "True", "False"))
            HNodeV.NewChild("Quota_Millesimale", IIf(LoadNum(txtMillesimiV.Text) = 0, "Auto", ReplaceComma(txtMillesimiV.Text)))

            HNodeV.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            HNodeV.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            HNodeV.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))

            Dim HNodeL As Chilkat.Xml = xnodetermico.NewChild("Illuminazione", "")
            HNodeL.NewChild("Presente", IIf(tglIlluminazione.IsChecked, "True", "False"))
            ' Lighting and transport have no dedicated-system option, so Impianto_Autonomo is
            ' written as "False" for both.
            HNodeL.NewChild("Impianto_Autonomo", "False")
            HNodeL.NewChild("Quota_Millesimale", IIf(LoadNum(txtMillesimiL.Text) = 0, "Auto", ReplaceComma(txtMillesimiL.Text)))

            HNodeL.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            HNodeL.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            HNodeL.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))

            Dim HNodeT As Chilkat.Xml = xnodetermico.NewChild("Trasporto", "")
            HNodeT.NewChild("Presente", IIf(tglTrasporto.IsChecked, "True", "False"))
            HNodeT.NewChild("Impianto_Autonomo", "False")
            ' Transport stores the share text as is, together with the four popup inputs needed to
            ' recompute it later.
            HNodeT.NewChild("Quota_Millesimale", ReplaceComma(txtMillesimiT.Text))

            Dim HNodeTM As Chilkat.Xml = HNodeT.NewChild("Calcolo_Millesimi", "")
            HNodeTM.NewChild("Quota_Millesimi", ReplaceComma(txtMillPropr.Text))
            HNodeTM.NewChild("Quota_Altezza", ReplaceComma(txtMillAltezza.Text))
            HNodeTM.NewChild("Totale_Millesimi", ReplaceComma(txtMillTotPropr.Text))
            HNodeTM.NewChild("Totale_Altezza", ReplaceComma(txtMillTotAltezza.Text))


            HNodeT.NewChild("Volume_Lordo", ReplaceComma(txtVolume.Text))
            HNodeT.NewChild("Superficie_Disperdente", ReplaceComma(txtSupExt.Text))
            HNodeT.NewChild("Superficie_Utile", ReplaceComma(txtSupUtile.Text))


            ' Runs after the service nodes have been rebuilt, passing the zone node and the two
            ' simulated-system check boxes.
            mSimulazioneImpianto.simulazioneImpiantoTermico(xnodezona, chkSimulatoW.IsChecked, chkSimulatoH.IsChecked)

            '*******************Ok funziona : INIZIO *******************
            ambienti = XMLPointerToPath(xnodezona, "Ambienti|Ambiente")

            ' Walks the Ambiente siblings under Ambienti; NextSibling returns Nothing after the
            ' last one, which ends the loop.
            Do Until ambienti Is Nothing

                'Corretto come qui sotto, ma va fatta una comparazione che sfrutti l'id tra dati sopra
                'e quelli dell'ambiente, uno a uno, ora è troppo "brute force"

                Elemento = XMLPointerToPath(ambienti, "Dati_Generali")

                ' Only rooms with non-personalised data receive the zone's destination code, combo
                ' text and Collegi flag; personalised rooms keep their own.
                If Elemento.NumChildren > 0 Then
                    If XMLValueFromPath(Elemento, "Dati_Personalizzati") = "False" Then
                        xdestuso = Elemento.FindChild("Destinazione_Uso")

                        If xdestuso IsNot Nothing Then
                            xdestuso.UpdateChildContent("Codice", cboDestinazione.SelectedIndex + 1)
                            xdestuso.UpdateChildContent("Descrizione", cboDestinazione.Text)
                            xdestuso.UpdateChildContent("Collegi", IIf(chkCollegi.IsChecked, "True", "False"))
                        End If
                    End If
                End If

                ambienti = ambienti.NextSibling()

            Loop

            '*******************Ok funziona : INIZIO *******************
        End If

        ' The summer data lives in a Potenza_Estiva node outside Dati_Generali, reused and emptied
        ' if present, and it is written for non-climatised zones too.
        If gCalcoloEstivo Then
            ' potenza Estiva in nodo diverso
            Dim xPot As Chilkat.Xml = XMLPointerToPath(xnodezona, "Potenza_Estiva")
            If xPot Is Nothing Then
                xPot = xnodezona.NewChild("Potenza_Estiva", "")
            Else
                xPot.RemoveAllChildren()
            End If
            ucCarrier.SalvaDatiCarrier(xPot)
        End If

        xdestuso = Nothing
        xPers = Nothing
        Elemento = Nothing
        xnodetermico = Nothing
        ambienti = Nothing

        xnodegs = Nothing

    End Sub

    ''' <summary>
    ''' Shows or collapses the third row of grdAltro.
    ''' </summary>
    Public Sub MostraApeC(ByVal mostra As Boolean)
        If mostra Then
            grdAltro.RowDefinitions(2).Height = GridLength.Auto
        Else
            grdAltro.RowDefinitions(2).Height = New GridLength(0)
        End If
    End Sub

    ''' <summary>
    ''' With Collegi on, heating stays on and locked, while ACS, lighting and transport become
    ''' editable.
    ''' </summary>
    Private Sub chkCollegi_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles chkCollegi.Checked
        tglRiscaldamento.IsEnabled = False
        tglRiscaldamento.IsChecked = True
        tglAcs.IsEnabled = True
        tglIlluminazione.IsEnabled = True
        tglTrasporto.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Transport share as the sum of two halves: 500 times the owned share over the total share,
    ''' plus 500 times the height over the total height, rounded to two decimals. Example: 50 of
    ''' 1000 and 3 of 12 give 25 + 125 = 150. A zero height gives 0 outright.
    ''' </summary>
    Private Function CalcoloMillesimiTrasporto(ByVal Millesimi As Single, ByVal Altezza As Single, ByVal TOTMillesimi As Single, ByVal TOTAltezza As Single) As Single

        Dim r As Single
        Dim a, b As Single

        If Altezza = 0 Then
            r = 0
        Else

            ' A zero total turns its half into 0 instead of dividing by zero; the same guard
            ' applies to the total height.
            If TOTMillesimi = 0 Then a = 0 Else a = (500 * Millesimi) / TOTMillesimi

            If TOTAltezza = 0 Then
                b = 0
            Else
                b = (500 * Altezza) / TOTAltezza
            End If

            r = Math.Round(a + b, 2)
        End If

        CalcoloMillesimiTrasporto = r

    End Function

    ''' <summary>
    ''' Save path: destination check, field validation through Applica, write to XML, then a
    ''' confirmation message; a failed check stops before anything is written.
    ''' </summary>
    Public Sub Salva()
        If Not ControlloDestinazioneUso() Then
            Exit Sub
        End If

        ' SalvaXml runs only when validation passed.
        If Applica() Then
            SalvaXml()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If

    End Sub

    ''' <summary>
    ''' Validation only, without touching the XML, so callers can check the form without saving it.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bApplica As Boolean = False

        If ValidateField() Then
            bApplica = True
        End If

        Return bApplica
    End Function
    ''' <summary>
    ''' Restores the form to defaults and resets both child controls. Many assignments here fire
    ''' Checked, Unchecked or SelectionChanged handlers, so enablement is updated as a side effect.
    ''' </summary>
    Public Sub Azzera()

        ' Tabs are collapsed first and reopened only for climatised zones with the matching
        ' calculation active.
        tab12831.Visibility = Windows.Visibility.Collapsed
        tabCarrier.Visibility = Windows.Visibility.Collapsed
        If bZonaClimatizzata Then
            If gCalcoloInvernale Then
                tab12831.Visibility = Windows.Visibility.Visible
            End If

            If gCalcoloEstivo Then
                tabCarrier.Visibility = Windows.Visibility.Visible
            End If
        End If

        chkPersonalizzata.IsChecked = False
        cboDestinazione.SelectedIndex = -1
        chkCollegi.IsChecked = False

        ' Default temperatures are 20 and 26 with both boxes locked; the origin flags themselves
        ' are not changed here.
        txtTempRisc.Text = 20
        txtTempRaff.Text = 26
        txtTempRaff.IsEnabled = False
        txtTempRisc.IsEnabled = False

        ' Heating is on and locked; the other services start from the global presence defaults.
        tglRiscaldamento.IsChecked = True
        tglRiscaldamento.IsEnabled = False

        tglRaffrescamento.IsChecked = RaffrescamentoPresente
        tglAcs.IsChecked = AcsPresente
        tglVentilazione.IsChecked = VentilazionePresente
        tglIlluminazione.IsChecked = IlluminiazionePresente
        tglTrasporto.IsChecked = TrasportoPresente

        chkSimulatoH.IsChecked = False
        chkSimulatoW.IsChecked = False
        chkDedicatoH.IsChecked = False
        chkDedicatoC.IsChecked = False
        chkDedicatoW.IsChecked = False
        chkDedicatoV.IsChecked = False
        chkCalcoloEnerg.IsChecked = False

        txtMillesimiH.Text = ""
        txtMillesimiC.Text = ""
        txtMillesimiW.Text = ""
        txtMillesimiV.Text = ""
        txtMillesimiL.Text = ""
        txtMillesimiT.Text = ""

        ' The distribution combo starts at TipoDistribuzioneIdx rather than with no selection.
        cboDistribuzione.SelectedIndex = TipoDistribuzioneIdx

        grdServizi.ColumnDefinitions(4).Width = New GridLength(0)
        grdGeometrici.Visibility = Windows.Visibility.Collapsed

        uc12831.Azzera()

        ucCarrier.Azzera()

    End Sub


End Class
