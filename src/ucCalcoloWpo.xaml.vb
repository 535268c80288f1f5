' A WPF user control for editing pump data held in a TipoWpo record: whether pumps are present,
' the operating mode, the data source, the water flow, the head and the electrical power.
' Inizializza fills the combos and resets the fields. AssegnaDatiWpo copies TpWpo into the
' controls, CaricaDatiWpo copies them back, and SalvaXML calls CaricaDatiWpo before writing the
' values under a Chilkat XML node. With data source 0 the power is computed from flow and head by
' CalcolaWpo; with source 1 it is typed directly. ValidateForm highlights bad inputs and returns
' True when any check failed.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives

Public Class ucCalcoloWpo
    ''' <summary>
    ''' AzzeraWpo replaces this with a new instance, discarding any values loaded earlier.
    ''' </summary>
    Public TpWpo As TipoWpo

    Private Sub ucCalcoloWpo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub cboFvPompa_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboFvPompa.SelectionChanged

    End Sub

    Private Sub cboTipoCalcolo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoCalcolo.SelectionChanged
        ' Index 0 shows rows 1 and 2 and locks txtWpo, because CalcolaWpo fills it. Index 1
        ' collapses those rows to zero height and lets the power be typed. Any other index, such
        ' as -1, leaves the layout unchanged.
        Select Case cboTipoCalcolo.SelectedIndex
            Case 0
                grdWpo.RowDefinitions(1).Height = GridLength.Auto
                grdWpo.RowDefinitions(2).Height = GridLength.Auto
                txtWpo.IsEnabled = False
            Case 1
                grdWpo.RowDefinitions(1).Height = New GridLength(0)
                grdWpo.RowDefinitions(2).Height = New GridLength(0)
                txtWpo.IsEnabled = True
        End Select
    End Sub

    Private Sub chkPompe_Checked(sender As Object, e As RoutedEventArgs) Handles chkPompe.Checked
        AbilitaDisabilitaAusiliariPompa(True)
    End Sub

    Private Sub chkPompe_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkPompe.Unchecked
        AbilitaDisabilitaAusiliariPompa(False)
    End Sub

    Private Sub NumericText_Validate(ByVal sender As System.Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)

        ' Typing "." or "," inserts separatoreDecimale at the caret instead; any
        ' other non-digit is blocked.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        Else
            If e.Text = "." Or e.Text = "," Then
                Dim box As TextBox = sender
                Dim pos As Integer = box.SelectionStart
                ' The current selection is replaced by the separator and the caret moves just
                ' after it, so text 12 with the caret at 2 and no selection gets the separator
                ' appended at position 2.
                box.Text = box.Text.Remove(pos, box.SelectionLength).Insert(pos, separatoreDecimale)
                box.CaretIndex = pos + separatoreDecimale.Length
                e.Handled = True
            Else
                e.Handled = True
            End If
        End If
    End Sub

    Public Sub Inizializza()
        ' PopolaCombo must run first, because AzzeraWpo selects index 1 of cboTipoCalcolo, which
        ' exists only once both items have been added.
        PopolaCombo()
        AzzeraWpo()
    End Sub

    Private Sub PopolaCombo()
        cboFvPompa.Items.Clear()
        ' Items are added in array order, so a SelectedIndex is also the index into gArrayFvPompa
        ' and is stored as tipoFunzionamento.
        For i = 0 To UBound(gArrayFvPompa)
            cboFvPompa.Items.Add(gArrayFvPompa(i))
        Next

        cboTipoCalcolo.Items.Clear()
        cboTipoCalcolo.Items.Add(gArrayTipoCalcoloWpo(0))
        cboTipoCalcolo.Items.Add(gArrayTipoCalcoloWpo(1))
    End Sub

    Public Sub AzzeraWpo()
        chkPompe.IsChecked = True
        cboFvPompa.SelectedIndex = -1
        cboTipoCalcolo.SelectedIndex = 1
        txtPortataH2O.Text = "0"
        txtHidr.Text = "0"
        txtWpo.Text = "0"
        ' Setting IsChecked raises Checked only when the value changes, so this explicit call
        ' applies the enabled state in every case.
        AbilitaDisabilitaAusiliariPompa(chkPompe.IsChecked)
        TpWpo = New TipoWpo
    End Sub

    ''' <summary>
    ''' Besides enabling or disabling the controls, this always selects data source 1 and zeroes the
    ''' three fields, so toggling the checkbox discards typed values.
    ''' </summary>
    Private Sub AbilitaDisabilitaAusiliariPompa(abilita As Boolean)
        cboFvPompa.IsEnabled = abilita
        cboTipoCalcolo.IsEnabled = abilita
        txtPortataH2O.IsEnabled = abilita
        txtHidr.IsEnabled = abilita
        txtWpo.IsEnabled = abilita
        cboTipoCalcolo.SelectedIndex = 1
        ' Changing the selection above can run cboTipoCalcolo_SelectionChanged, which enables
        ' txtWpo; this line reapplies the requested state after it.
        txtWpo.IsEnabled = abilita
        txtPortataH2O.Text = "0"
        txtHidr.Text = "0"
        txtWpo.Text = "0"
    End Sub

    Public Sub AssegnaDatiWpo()
        ' A change of IsChecked runs AbilitaDisabilitaAusiliariPompa, which resets the combo and
        ' the texts, so the assignments that follow must come after this one.
        chkPompe.IsChecked = TpWpo.bPresenti
        cboFvPompa.SelectedIndex = TpWpo.tipoFunzionamento
        cboTipoCalcolo.SelectedIndex = TpWpo.origineDati
        ' F00 drops decimals and group separators, so a flow of 1234.4 shows as 1234.
        txtPortataH2O.Text = TpWpo.PortataH2O.ToString("F00")
        ' N02 keeps two decimals with group separators; N00 shows the power rounded to a whole
        ' number.
        txtHidr.Text = TpWpo.prevalenza.ToString("N02")
        txtWpo.Text = TpWpo.Wpo.ToString("N00")
    End Sub

    Public Sub CalcolaWpo()
        ' Only data source 0 computes the power; the raw texts go to CalcoloWpoConH2O and the
        ' result replaces txtWpo.
        If cboTipoCalcolo.SelectedIndex = 0 Then
            txtWpo.Text = CalcoloWpoConH2O(txtPortataH2O.Text, txtHidr.Text).ToString("N00")
        End If
    End Sub

    Public Sub CaricaDatiWpo()
        TpWpo.bPresenti = chkPompe.IsChecked
        TpWpo.tipoFunzionamento = cboFvPompa.SelectedIndex
        TpWpo.origineDati = cboTipoCalcolo.SelectedIndex
        If TpWpo.origineDati = 0 Then
            TpWpo.prevalenza = LoadNum(txtHidr.Text)
            TpWpo.PortataH2O = LoadNum(txtPortataH2O.Text)
            TpWpo.Wpo = LoadNum(txtWpo.Text)
        Else
            ' Under any data source other than 0, flow and head are stored as zero whatever the
            ' boxes contain.
            TpWpo.prevalenza = 0
            TpWpo.PortataH2O = 0
            TpWpo.Wpo = LoadNum(txtWpo.Text)
        End If
    End Sub

    Public Function ValidateForm() As Boolean
        Dim Errore As Boolean = False

        ' Earlier highlights are cleared first, so only the errors from this run stay marked.
        txtPortataH2O.Background = Brushes.White
        txtHidr.Background = Brushes.White
        txtWpo.Background = Brushes.White
        cboFvPompa.BorderBrush = New SolidColorBrush((System.Windows.Media.Color.FromRgb(172, 172, 172)))
        cboTipoCalcolo.BorderBrush = New SolidColorBrush((System.Windows.Media.Color.FromRgb(172, 172, 172)))
        cboFvPompa.ClearValue(Control.BorderThicknessProperty)
        cboTipoCalcolo.ClearValue(Control.BorderThicknessProperty)

        If chkPompe.IsChecked Then
            If cboFvPompa.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Indicare il Tipo di impianto!")
                cboFvPompa.BorderBrush = Brushes.Salmon
                cboFvPompa.BorderThickness = New Thickness(4)
                Errore = True
            End If
        End If

        Dim Valore As Single

        Valore = LoadNum(txtPortataH2O.Text)
        ' Flow and head are checked unless source 1 is selected, so an unselected source (-1)
        ' still requires them; accepted values are nonzero and at most 9999999.
        If cboTipoCalcolo.SelectedIndex <> 1 Then
            If Valore = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Portata d'acqua!")
                txtPortataH2O.Background = Brushes.Salmon
                Errore = True
            ElseIf Valore > 9999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Portata d'acqua!")
                txtPortataH2O.Background = Brushes.Salmon
                Errore = True
            End If
        End If

        Valore = LoadNum(txtHidr.Text)
        If cboTipoCalcolo.SelectedIndex <> 1 Then
            If Valore = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Prevalenza richiesta!")
                txtHidr.Background = Brushes.Salmon
                Errore = True
            ElseIf Valore > 9999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Prevalenza richiesta!")
                txtHidr.Background = Brushes.Salmon
                Errore = True
            End If
        End If
        ' Every failing check posts its own message, so one validation can queue several.
        If cboTipoCalcolo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Tipo di calcolo!")
            cboTipoCalcolo.BorderBrush = Brushes.Salmon
            cboTipoCalcolo.BorderThickness = New Thickness(4)
            Errore = True
        End If

        Valore = LoadNum(txtWpo.Text)
        ' The power is checked whenever pumps are present, whatever the data source.
        If chkPompe.IsChecked Then
            If Valore = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire la Potenza elettrica della pompa!")
                txtWpo.Background = Brushes.Salmon
                Errore = True
            ElseIf Valore > 9999999 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Potenza elettrica della pompa!")
                txtWpo.Background = Brushes.Salmon
                Errore = True
            End If
        End If

        Return Errore

    End Function

    Public Sub SalvaXML(xNode3D As Chilkat.Xml)
        '  Pompe
        xNode3D.NewChild("Ausiliari_Presenti", IIf(chkPompe.IsChecked, "True", "False"))
        Dim xFvPompa As Chilkat.Xml = xNode3D.NewChild("Tipo_Funzionamento", Nothing)
        ' Codes are written one-based, so the first item becomes 1 and an unselected combo becomes
        ' 0.
        xFvPompa.NewChild("Codice", (cboFvPompa.SelectedIndex + 1).ToString)
        xFvPompa.NewChild("Descrizione", cboFvPompa.Text)

        '  Portata d'acqua
        Dim xOrigineDati As Chilkat.Xml = xNode3D.NewChild("Origine_Dei_Dati", Nothing)
        ' This refreshes TpWpo from the controls, so the values written below match what is on
        ' screen.
        CaricaDatiWpo()
        xOrigineDati.NewChild("Codice", (TpWpo.origineDati + 1).ToString)
        xOrigineDati.NewChild("Descrizione", gArrayTipoCalcoloWpo(TpWpo.origineDati))

        ' CStr formats with the current culture before the text is passed to ReplaceComma.
        xNode3D.NewChild("Portata_Acqua", ReplaceComma(CStr(TpWpo.PortataH2O)))

        xNode3D.NewChild("Prevalenza_Richiesta", ReplaceComma(CStr(TpWpo.prevalenza)))
        xNode3D.NewChild("Potenza_Elettrica_Pompa", ReplaceComma(CStr(TpWpo.Wpo)))
    End Sub


End Class
