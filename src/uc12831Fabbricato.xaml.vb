' A WPF user control that edits, loads, saves and validates the winter heating inputs for a
' building, zone or room: an internal temperature and a recovery factor, each either picked from a
' catalog or typed by hand. The combo-box handlers keep the layout and the derived text boxes in
' step. LeggiDati12831 and CaricaDefault12831 fill the controls from Chilkat XML nodes, and
' SalvaDati12831 writes them back. After a building or zone save, the same values are pushed into
' every zone or room that does not use its own data. The caller must set TipoElemento and
' idxDestinazione before calling inizializza, because inizializza fills the combos and then resets
' them through Azzera.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class uc12831Fabbricato
    ''' <summary>
    ''' Starts at -1, which matches no case in inizializza, so the header and the main grid stay as
    ''' designed until a real element type is set.
    ''' </summary>
    Private m_TipoElemento As Integer = -1
    ''' <summary>
    ''' Drives both catalog choices: above 2 it enables the building-mass combo and picks table
    ''' NA11a, below 3 it picks NA11b, and -1 makes the recovery-factor table button do nothing.
    ''' popolaCombo also reads it when it fills the temperature-drop combo.
    ''' </summary>
    Public idxDestinazione As Integer
    ''' <summary>
    ''' Assigning the property has no side effect beyond storing the value; the layout only changes
    ''' when inizializza and Azzera read it.
    ''' </summary>
    Public Property TipoElemento() As Integer
        Get
            Return m_TipoElemento
        End Get
        Set(ByVal value As Integer)
            If value <> m_TipoElemento Then
                m_TipoElemento = value
            End If
        End Set
    End Property

    Private Sub uc12831Fabbricato_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
    ''' <summary>
    ''' Checking the box shows both data groups; they stay visible until it is unchecked or Azzera
    ''' runs.
    ''' </summary>
    Private Sub chk12831Personalizzata_Checked(sender As Object, e As RoutedEventArgs) Handles chk12831Personalizzata.Checked
        Me.gboxTemp12831.Visibility = Visibility.Visible
        Me.gboxFR.Visibility = Visibility.Visible
    End Sub
    Private Sub chk12831Personalizzata_Unchecked(sender As Object, e As RoutedEventArgs) Handles chk12831Personalizzata.Unchecked
        Me.gboxTemp12831.Visibility = Visibility.Collapsed
        Me.gboxFR.Visibility = Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Index 0 is catalog mode: the temperature is then filled from the room-type combo, so the
    ''' text box is locked and the row holding that combo is shown. Manual mode, or no selection,
    ''' clears the room type, unlocks the text and collapses the row.
    ''' </summary>
    Private Sub cbo12831_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbo12831.SelectionChanged
        Select Case cbo12831.SelectedIndex
            Case 0
                Me.txtTemp12831.IsEnabled = False
                Me.grdTemp12831.RowDefinitions(1).Height = GridLength.Auto
            Case 1, -1
                ' Clearing to -1 fires cboAmbiente_SelectionChanged, but -1 matches no case there,
                ' so the text typed so far is kept.
                Me.cboAmbiente.SelectedIndex = -1
                Me.txtTemp12831.IsEnabled = True
                Me.grdTemp12831.RowDefinitions(1).Height = New GridLength(0)
        End Select
    End Sub
    ''' <summary>
    ''' Maps the selected room type to the temperature text. For example, index 7 writes "22" and
    ''' index 11 writes "15". Any other index, including -1, leaves the text unchanged.
    ''' </summary>
    Private Sub cboAmbiente_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboAmbiente.SelectionChanged
        Select Case cboAmbiente.SelectedIndex
            Case 0
                Me.txtTemp12831.Text = "20"
            Case 1
                Me.txtTemp12831.Text = "20"
            Case 2
                Me.txtTemp12831.Text = "20"
            Case 3
                Me.txtTemp12831.Text = "20"
            Case 4
                Me.txtTemp12831.Text = "20"
            Case 5
                Me.txtTemp12831.Text = "20"
            Case 6
                Me.txtTemp12831.Text = "20"
            Case 7
                Me.txtTemp12831.Text = "22"
            Case 8
                Me.txtTemp12831.Text = "16"
            Case 9
                Me.txtTemp12831.Text = "20"
            Case 10
                Me.txtTemp12831.Text = "24"
            Case 11
                Me.txtTemp12831.Text = "15"
            Case 12
                Me.txtTemp12831.Text = "16"
        End Select
    End Sub
    ''' <summary>
    ''' Opens the table page, and on acceptance reads back a room-type index and a temperature
    ''' joined by "?mci?". A reply of "7?mci?22.5" selects index 7 and then shows 22.5 with two
    ''' decimals.
    ''' </summary>
    Private Sub btnProspettoNA2_Click(sender As Object, e As RoutedEventArgs) Handles btnProspettoNA2.Click
        Dim frm As New frmProspettoNew
        Dim values() As String

        frm.NomeFile = "12831_Prospetto_NA2.htm"
        frm.dimensionaFrm()

        ' ShowDialog returns a nullable Boolean, and a Nothing result is treated as False, so a
        ' cancelled dialog changes nothing.
        If frm.ShowDialog Then
            values = frm.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            ' Setting the index first makes cboAmbiente_SelectionChanged write its table value.
            ' The next line must come after it so that the dialog's own temperature wins.
            Me.cboAmbiente.SelectedIndex = LoadNum(values(0))
            Me.txtTemp12831.Text = LoadNum(values(1)).ToString("N02")
        End If
    End Sub

    ''' <summary>
    ''' Mirrors cbo12831_SelectionChanged for the recovery factor. Catalog mode locks txtFR and
    ''' shows rows 1 to 3 of grdFR, which hold the three input combos. Manual mode or no selection
    ''' unlocks txtFR, clears the combos and collapses the rows.
    ''' </summary>
    Private Sub cboOrigineDatiFR_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiFR.SelectionChanged
        Select Case cboOrigineDatiFR.SelectedIndex
            Case 0
                Me.txtFR.IsEnabled = False
                ' The building-mass input only takes part for values of idxDestinazione above 2.
                ' For lower values it keeps whatever enabled state it had, which Azzera sets to
                ' disabled.
                If idxDestinazione > 2 Then Me.cboMassaEdificio.IsEnabled = True
                Me.grdFR.RowDefinitions(1).Height = GridLength.Auto
                Me.grdFR.RowDefinitions(2).Height = GridLength.Auto
                Me.grdFR.RowDefinitions(3).Height = GridLength.Auto
            Case 1, -1
                Me.txtFR.IsEnabled = True
                Me.cboMassaEdificio.IsEnabled = False
                ' Each clearing fires that combo's SelectionChanged handler, which recomputes
                ' txtFR from the now partly empty selection.
                Me.cboCadutaTemperatura.SelectedIndex = -1
                Me.cboTempoRipresa.SelectedIndex = -1
                If idxDestinazione > 2 Then Me.cboMassaEdificio.SelectedIndex = -1
                Me.grdFR.RowDefinitions(1).Height = New GridLength(0)
                Me.grdFR.RowDefinitions(2).Height = New GridLength(0)
                Me.grdFR.RowDefinitions(3).Height = New GridLength(0)
        End Select
    End Sub
    ''' <summary>
    ''' All three factor combos recompute txtFR from the full set of four inputs, so changing any
    ''' one of them refreshes the value at once.
    ''' </summary>
    Private Sub cboTempoRipresa_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTempoRipresa.SelectionChanged
        Me.txtFR.Text = CaricaFattoreRipresa(Me.idxDestinazione, cboTempoRipresa.SelectedIndex, cboCadutaTemperatura.SelectedIndex, cboMassaEdificio.SelectedIndex)
    End Sub
    Private Sub cboCadutaTemperatura_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboCadutaTemperatura.SelectionChanged
        Me.txtFR.Text = CaricaFattoreRipresa(Me.idxDestinazione, cboTempoRipresa.SelectedIndex, cboCadutaTemperatura.SelectedIndex, cboMassaEdificio.SelectedIndex)
    End Sub
    Private Sub cboMassaEdificio_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboMassaEdificio.SelectionChanged
        Me.txtFR.Text = CaricaFattoreRipresa(Me.idxDestinazione, cboTempoRipresa.SelectedIndex, cboCadutaTemperatura.SelectedIndex, cboMassaEdificio.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Picks the table page from idxDestinazione and, on acceptance, expects four "?mci?"-separated
    ''' parts: recovery-time index, temperature-drop index, building-mass index and the factor
    ''' value.
    ''' </summary>
    Private Sub btnProspettoFR_Click(sender As Object, e As RoutedEventArgs) Handles btnProspettoFR.Click
        Dim values() As String


        If idxDestinazione <> -1 Then
            Dim frm As New frmProspettoNew
            If idxDestinazione < 3 Then
                frm.NomeFile = "12831_Prospetto_NA11b.htm"
            Else
                frm.NomeFile = "12831_Prospetto_NA11a.htm"
            End If
            frm.dimensionaFrm()
            If frm.ShowDialog Then
                values = frm.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
                Me.cboTempoRipresa.SelectedIndex = LoadNum(values(0))
                Me.cboCadutaTemperatura.SelectedIndex = LoadNum(values(1))
                Me.cboMassaEdificio.SelectedIndex = LoadNum(values(2))
                Me.txtFR.Text = LoadNum(values(3)).ToString("N02")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Digits pass. Char.IsNumber also accepts other Unicode numeric characters, and minus is
    ''' rejected, so negatives cannot be typed. A typed '.' or ',' is entered as separatoreDecimale
    ''' at the caret.
    ''' </summary>
    Public Sub NumericText_Validate(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txtBox As TextBox

            txtBox = CType(sender, TextBox)
            ' Assigning SelectedText replaces any highlighted text with the separator rather than
            ' appending it.
            txtBox.SelectedText = separatoreDecimale
            ' Moves the caret to the end of the current selection, so typing continues right after
            ' the inserted separator.
            txtBox.CaretIndex = txtBox.SelectionStart + txtBox.SelectionLength
            ' The original '.' or ',' keystroke is consumed so that only the separator reaches the
            ' box.
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Sets the header and the layout for the element type, then fills every combo and resets the
    ''' inputs. Azzera must run after popolaCombo because it selects index 1 in combos that only
    ''' have items once they are filled.
    ''' </summary>
    Public Sub inizializza()
        Select Case TipoElemento
            Case mVariabili.EnTipoElemento.bene
                gboxMain.Header = "Dati 12831"
                ' At building level, row 0 of the main grid is collapsed and the calculation panel
                ' is shown. Zones and rooms show row 0 and hide the panel instead.
                Me.grdMain.RowDefinitions(0).Height = New GridLength(0)
                Me.panCalcolo.Visibility = Windows.Visibility.Visible
            Case mVariabili.EnTipoElemento.zona
                gboxMain.Header = "Zona personalizzata"
                Me.grdMain.RowDefinitions(0).Height = GridLength.Auto
                Me.panCalcolo.Visibility = Windows.Visibility.Collapsed
            Case mVariabili.EnTipoElemento.ambiente
                gboxMain.Header = "Ambiente personalizzato"
                Me.grdMain.RowDefinitions(0).Height = GridLength.Auto
                Me.panCalcolo.Visibility = Windows.Visibility.Collapsed
        End Select
        popolaCombo()
        Azzera()
    End Sub
    ''' <summary>
    ''' Empties and refills all seven combos on each call, so calling inizializza again does not
    ''' duplicate items. Each origin combo always gets the same two entries: index 0 for the catalog
    ''' and index 1 for manual entry.
    ''' </summary>
    Private Sub popolaCombo()
        Me.cbo12831.Items.Clear()
        Me.cboAmbiente.Items.Clear()
        Me.cboOrigineDatiFR.Items.Clear()
        Me.cboTempoRipresa.Items.Clear()
        Me.cboCadutaTemperatura.Items.Clear()
        Me.cboMassaEdificio.Items.Clear()
        Me.cboVicini.Items.Clear()

        Dim index(), ti, i As Integer

        Me.cbo12831.Items.Add("UNI EN 12831:2006 - Prospetto NA.2")
        Me.cbo12831.Items.Add("Inserimento manuale")
        For i = 0 To UBound(gArrayAmbienteXTemp12831)
            Me.cboAmbiente.Items.Add(gArrayAmbienteXTemp12831(i))
        Next i

        Me.cboOrigineDatiFR.Items.Add("UNI EN 12831:2006 - Prospetto NA.11b")
        Me.cboOrigineDatiFR.Items.Add("Inserimento manuale")
        For i = 0 To UBound(gArrayFRTempoRipresa12831)
            Me.cboTempoRipresa.Items.Add(gArrayFRTempoRipresa12831(i))
        Next i
        For i = 0 To UBound(gArrayFRCadutaTemperatura12831)
            ' Each table entry is parsed as a number and shown as an integer. When idxDestinazione
            ' is 3 or more it is shown one higher, so an entry of "2" appears as "2" or as "3".
            ti = LoadNum(gArrayFRCadutaTemperatura12831(i))
            If idxDestinazione < 3 Then
                Me.cboCadutaTemperatura.Items.Add(ti.ToString)
            Else
                ti += 1
                Me.cboCadutaTemperatura.Items.Add(ti.ToString)
            End If
        Next i

        For i = 0 To UBound(gArrayFRMassaEdificio12831)
            Me.cboMassaEdificio.Items.Add(gArrayFRMassaEdificio12831(i))
        Next i

        ' Index 0 and index 1 here are stored as Codice 1 and 2 under
        ' Opzioni_Di_Calcolo|Vicini_Assenti.
        Me.cboVicini.Items.Add("Vicini presenti")
        Me.cboVicini.Items.Add("Vicini assenti")
    End Sub

    ''' <summary>
    ''' Fills the controls from the plant-level Dati_Generali|Dati_12831 node of xmlImpianto;
    ''' LeggiDati12831 uses this when an element's own Dati_12831 node has no children. Stored codes
    ''' are 1-based, so each one is reduced by 1 to get the combo index; Codice 1 selects index 0.
    ''' </summary>
    Sub CaricaDefault12831()
        Dim N, N1 As Chilkat.Xml
        Dim r As Boolean

        N = XMLPointerToPath(xmlImpianto, "Dati_Generali")
        Me.cbo12831.SelectedIndex = LoadNum(XMLValueFromPath(N, "Dati_12831|Temperatura|Origine_Dei_Dati|Codice")) - 1
        ' The room type is only read in catalog mode. Setting it fires
        ' cboAmbiente_SelectionChanged, whose text is then replaced by the stored Valore on the
        ' next line.
        If Me.cbo12831.SelectedIndex = 0 Then
            Me.cboAmbiente.SelectedIndex = LoadNum(XMLValueFromPath(N, "Dati_12831|Temperatura|Ambiente|Codice")) - 1
        End If
        txtTemp12831.Text = LoadNum(XMLValueFromPath(N, "Dati_12831|Temperatura|Valore")).ToString("N02")
        Me.cboOrigineDatiFR.SelectedIndex = LoadNum(XMLValueFromPath(N, "Dati_12831|Fattore_Di_Ripresa|Origine_Dei_Dati|Codice")) - 1
        ' Setting the three factor combos recomputes txtFR each time. The stored Valore written
        ' afterwards is what the box finally shows.
        If Me.cboOrigineDatiFR.SelectedIndex = 0 Then
            Me.cboTempoRipresa.SelectedIndex = LoadNum(XMLValueFromPath(N, "Dati_12831|Fattore_Di_Ripresa|Tempo_Di_Ripresa|Codice")) - 1
            Me.cboCadutaTemperatura.SelectedIndex = LoadNum(XMLValueFromPath(N, "Dati_12831|Fattore_Di_Ripresa|Caduta_Di_Temperatura|Codice")) - 1
            Me.cboMassaEdificio.SelectedIndex = LoadNum(XMLValueFromPath(N, "Dati_12831|Fattore_Di_Ripresa|Massa_edificio|Codice")) - 1
        End If
        txtFR.Text = LoadNum(XMLValueFromPath(N, "Dati_12831|Fattore_Di_Ripresa|Valore")).ToString("N02")
    End Sub

    ''' <summary>
    ''' Loads this element's saved inputs from xnE's Dati_Generali|Dati_12831 node, but only when
    ''' the winter calculation is active. Unlike CaricaDefault12831, it also sets the
    ''' personalization box and clears the dependent combos in manual mode. At building level it
    ''' also loads the neighbours option.
    ''' </summary>
    Public Sub LeggiDati12831(ByVal xnE As Chilkat.Xml)
        Dim N, N1 As Chilkat.Xml
        Dim r As Boolean

        If gCalcoloInvernale Then
            N = xnE.GetChildWithTag("Dati_Generali")
            N1 = XMLPointerToPath(N, "Dati_12831")
            If Not N1 Is Nothing Then
                ' An existing but empty Dati_12831 node means no values of its own were saved, so
                ' the plant defaults are loaded instead.
                If N1.NumChildren = 0 Then
                    CaricaDefault12831()
                Else
                    ' The personalization flag inside Dati_12831 takes priority. When it is
                    ' absent, the flag stored directly under Dati_Generali is used; the update
                    ' routines below read the same flags in the same order.
                    If N1.HasChildWithTag("Dati_Personalizzati") Then
                        Me.chk12831Personalizzata.IsChecked = LoadBool(N1.GetChildContent("Dati_Personalizzati"))
                    Else
                        Me.chk12831Personalizzata.IsChecked = LoadBool(N.GetChildContent("Dati_Personalizzati"))
                    End If

                    Me.cbo12831.SelectedIndex = LoadNum(XMLValueFromPath(N1, "Temperatura|Origine_Dei_Dati|Codice")) - 1
                    If Me.cbo12831.SelectedIndex = 0 Then
                        Me.cboAmbiente.SelectedIndex = LoadNum(XMLValueFromPath(N1, "Temperatura|Ambiente|Codice")) - 1
                    Else
                        Me.cboAmbiente.SelectedIndex = -1
                    End If
                    txtTemp12831.Text = LoadNum(XMLValueFromPath(N1, "Temperatura|Valore")).ToString("N02")

                    Me.cboOrigineDatiFR.SelectedIndex = LoadNum(XMLValueFromPath(N1, "Fattore_Di_Ripresa|Origine_Dei_Dati|Codice")) - 1
                    If Me.cboOrigineDatiFR.SelectedIndex = 0 Then
                        Me.cboTempoRipresa.SelectedIndex = LoadNum(XMLValueFromPath(N1, "Fattore_Di_Ripresa|Tempo_Di_Ripresa|Codice")) - 1
                        Me.cboCadutaTemperatura.SelectedIndex = LoadNum(XMLValueFromPath(N1, "Fattore_Di_Ripresa|Caduta_Di_Temperatura|Codice")) - 1
                        Me.cboMassaEdificio.SelectedIndex = LoadNum(XMLValueFromPath(N1, "Fattore_Di_Ripresa|Massa_edificio|Codice")) - 1
                    Else
                        Me.cboTempoRipresa.SelectedIndex = -1
                        Me.cboCadutaTemperatura.SelectedIndex = -1
                        Me.cboMassaEdificio.SelectedIndex = -1
                    End If
                    txtFR.Text = LoadNum(XMLValueFromPath(N1, "Fattore_Di_Ripresa|Valore")).ToString("N02")

                    If Me.TipoElemento = EnTipoElemento.bene Then
                        Me.cboVicini.SelectedIndex = LoadNum(XMLValueFromPath(N1, "Opzioni_Di_Calcolo|Vicini_Assenti|Codice")) - 1
                        ' A missing or zero code yields -1, and the combo then falls back to index
                        ' 0, the first neighbours option.
                        If Me.cboVicini.SelectedIndex = -1 Then
                            Me.cboVicini.SelectedIndex = 0
                        End If
                    End If
                End If
            End If
        End If

        N1 = Nothing
        N = Nothing
    End Sub
    ''' <summary>
    ''' Writes the current inputs as new children of xnE. Each choice is stored as Codice (the combo
    ''' index plus 1) and Descrizione (the combo text), which LeggiDati12831 reverses by subtracting
    ''' 1. The node is taken ByRef, but only children are added; xnE itself is not replaced. Because
    ''' NewChild always adds, calling this twice on the same node produces repeated tags.
    ''' </summary>
    Public Sub SalvaDati12831(ByRef xnE As Chilkat.Xml)
        Dim N, N1 As Chilkat.Xml
        If gCalcoloInvernale Then
            ' Written as a Boolean whether or not the element is personalized; the reading code
            ' falls back to this tag's counterpart under Dati_Generali when it is missing.
            N = xnE.NewChild("Dati_Personalizzati", IIf(Me.chk12831Personalizzata.IsChecked.Value, True, False))
            N = xnE.NewChild("Temperatura", "")
            N1 = N.NewChild("Origine_Dei_Dati", "")
            N1.NewChild("Codice", Me.cbo12831.SelectedIndex + 1)
            N1.NewChild("Descrizione", Me.cbo12831.Text)

            ' The Ambiente node only exists for catalog temperatures.
            ' AggiornaZoneNonPersonalizzate and AggiornaAmbientiNonPersonalizzate then find no
            ' such node to update in elements saved in manual mode.
            If Me.cbo12831.SelectedIndex = 0 Then
                N1 = N.NewChild("Ambiente", "")
                N1.NewChild("Codice", Me.cboAmbiente.SelectedIndex + 1)
                N1.NewChild("Descrizione", Me.cboAmbiente.Text)
            End If
            ' ReplaceComma is applied to the text before it is stored as Valore, both here and in
            ' the update routines.
            N.NewChild("Valore", ReplaceComma(txtTemp12831.Text))

            N = xnE.NewChild("Fattore_Di_Ripresa", "")
            N1 = N.NewChild("Origine_Dei_Dati", "")
            N1.NewChild("Codice", Me.cboOrigineDatiFR.SelectedIndex + 1)
            N1.NewChild("Descrizione", Me.cboOrigineDatiFR.Text)

            ' The three factor inputs are stored only in catalog mode; in manual mode only the
            ' origin and Valore are written.
            If Me.cboOrigineDatiFR.SelectedIndex = 0 Then
                Dim N2 As Chilkat.Xml
                N1 = N.NewChild("Tempo_Di_Ripresa", "")
                N1.NewChild("Codice", Me.cboTempoRipresa.SelectedIndex + 1)
                N1.NewChild("Descrizione", Me.cboTempoRipresa.Text)

                N2 = N.NewChild("Caduta_Di_Temperatura", "")
                N2.NewChild("Codice", Me.cboCadutaTemperatura.SelectedIndex + 1)
                N2.NewChild("Descrizione", Me.cboCadutaTemperatura.Text)

                N2 = N.NewChild("Massa_edificio", "")
                N2.NewChild("Codice", Me.cboMassaEdificio.SelectedIndex + 1)
                N2.NewChild("Descrizione", Me.cboMassaEdificio.Text)
            End If
            N.NewChild("Valore", ReplaceComma(txtFR.Text))

            ' After saving, the new values are pushed down one level: from the building into the
            ' zones under xmlImpianto, or from a zone into the rooms under xmlzona. Nothing is
            ' pushed when the element is a room.
            If Me.TipoElemento = EnTipoElemento.bene Then
                N = xnE.NewChild("Opzioni_Di_Calcolo", "")
                N1 = N.NewChild("Vicini_Assenti", "")
                N1.NewChild("Codice", Me.cboVicini.SelectedIndex + 1)
                N1.NewChild("Descrizione", Me.cboVicini.Text)

                AggiornaZoneNonPersonalizzate(xmlImpianto)
            ElseIf Me.TipoElemento = EnTipoElemento.zona Then
                AggiornaAmbientiNonPersonalizzate(xmlzona)
            End If
        End If

        N = Nothing
    End Sub
    ''' <summary>
    ''' Walks every zone of the plant and overwrites the temperature and recovery-factor data of
    ''' each zone that does not use its own data. For each personalized zone it skips that zone's
    ''' rooms, and otherwise it updates the rooms that do not use their own data. Only nodes that
    ''' already exist are updated; FindChild returning Nothing simply skips that part, so no missing
    ''' tag is ever created.
    ''' </summary>
    Private Sub AggiornaZoneNonPersonalizzate(ByVal xmlI As Chilkat.Xml)
        Dim zne, amb, N, N1, N2, N_D As Chilkat.Xml
        Dim r As Boolean
        Dim pers = False

        zne = XMLPointerToPath(xmlI, "Zone|Zona")
        Do Until zne Is Nothing
            r = False
            N = XMLPointerToPath(zne, "Dati_Generali")
            ' A zone whose Dati_General has no children is left as it is, and r stays False, so
            ' its rooms are still visited.
            If N.NumChildren > 0 Then
                ' pers is True when the element inherits, meaning it is not personalized. It
                ' starts from the flag under Dati_Generali and is overridden by the flag inside
                ' Dati_12831 when that tag exists.
                pers = Not LoadBool(N.GetChildContent("Dati_Personalizzati"))
                N_D = N.FindChild("Dati_12831")
                If Not N_D Is Nothing Then
                    If N_D.HasChildWithTag("Dati_Personalizzati") Then
                        pers = Not LoadBool(N_D.GetChildContent("Dati_Personalizzati"))
                    End If
                    If pers Then
                        N1 = N_D.FindChild("Temperatura")
                        If Not N1 Is Nothing Then
                            N2 = N1.FindChild("Origine_Dei_Dati")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cbo12831.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cbo12831.Text)
                            End If
                            N2 = N1.FindChild("Ambiente")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboAmbiente.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboAmbiente.Text)
                            End If
                            N1.UpdateChildContent("Valore", ReplaceComma(Me.txtTemp12831.Text))
                        End If

                        N1 = N_D.FindChild("Fattore_Di_Ripresa")
                        If Not N1 Is Nothing Then
                            N2 = N1.FindChild("Origine_Dei_Dati")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboOrigineDatiFR.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboOrigineDatiFR.Text)
                            End If
                            N2 = N1.FindChild("Tempo_Di_Ripresa")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboTempoRipresa.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboTempoRipresa.Text)
                            End If
                            N2 = N1.FindChild("Caduta_Di_Temperatura")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboCadutaTemperatura.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboCadutaTemperatura.Text)
                            End If
                            N2 = N1.FindChild("Massa_edificio")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboMassaEdificio.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboMassaEdificio.Text)
                            End If
                            N1.UpdateChildContent("Valore", ReplaceComma(Me.txtFR.Text))
                        End If
                    End If
                End If
                ' r is True only for a personalized zone; the room walk that follows is skipped
                ' for such zones.
                r = Not pers
            End If

            ' The room loop is skipped inside a personalized zone, whose rooms that are not
            ' personalized keep the zone values.
            N1 = XMLPointerToPath(zne, "Ambienti|Ambiente")
            If r Then N1 = Nothing
            Do Until N1 Is Nothing
                N2 = XMLPointerToPath(N1, "Dati_Generali")
                If N2.NumChildren > 0 Then
                    ' The room flag is read with XMLValueFromPath and follows the same priority as
                    ' the zone flag: the tag inside Dati_12831, when present, decides.
                    pers = Not LoadBool(XMLValueFromPath(N2, "Dati_Personalizzati"))
                    N_D = N2.FindChild("Dati_12831")
                    If Not N_D Is Nothing Then
                        If N_D.HasChildWithTag("Dati_Personalizzati") Then
                            pers = Not LoadBool(N_D.GetChildContent("Dati_Personalizzati"))
                        End If
                        If pers Then
                            amb = N_D.FindChild("Temperatura")
                            If Not amb Is Nothing Then
                                N = amb.FindChild("Origine_Dei_Dati")
                                If Not N Is Nothing Then
                                    N.UpdateChildContent("Codice", Me.cbo12831.SelectedIndex + 1)
                                    N.UpdateChildContent("Descrizione", Me.cbo12831.Text)
                                End If
                                N = amb.FindChild("Ambiente")
                                If Not N Is Nothing Then
                                    N.UpdateChildContent("Codice", Me.cboAmbiente.SelectedIndex + 1)
                                    N.UpdateChildContent("Descrizione", Me.cboAmbiente.Text)
                                End If
                                amb.UpdateChildContent("Valore", ReplaceComma(Me.txtTemp12831.Text))
                            End If

                            amb = N_D.FindChild("Fattore_Di_Ripresa")
                            If Not amb Is Nothing Then
                                N = amb.FindChild("Origine_Dei_Dati")
                                If Not N Is Nothing Then
                                    N.UpdateChildContent("Codice", Me.cboOrigineDatiFR.SelectedIndex + 1)
                                    N.UpdateChildContent("Descrizione", Me.cboOrigineDatiFR.Text)
                                End If
                                N = amb.FindChild("Tempo_Di_Ripresa")
                                If Not N Is Nothing Then
                                    N.UpdateChildContent("Codice", Me.cboTempoRipresa.SelectedIndex + 1)
                                    N.UpdateChildContent("Descrizione", Me.cboTempoRipresa.Text)
                                End If
                                N = amb.FindChild("Caduta_Di_Temperatura")
                                If Not N Is Nothing Then
                                    N.UpdateChildContent("Codice", Me.cboCadutaTemperatura.SelectedIndex + 1)
                                    N.UpdateChildContent("Descrizione", Me.cboCadutaTemperatura.Text)
                                End If
                                N = amb.FindChild("Massa_edificio")
                                If Not N Is Nothing Then
                                    N.UpdateChildContent("Codice", Me.cboMassaEdificio.SelectedIndex + 1)
                                    N.UpdateChildContent("Descrizione", Me.cboMassaEdificio.Text)
                                End If
                                amb.UpdateChildContent("Valore", ReplaceComma(Me.txtFR.Text))
                            End If
                        End If
                    End If
                End If

                ' NextSibling returns Nothing after the last node, which ends the room loop; the
                ' zone loop ends the same way.
                N1 = N1.NextSibling
            Loop

            zne = zne.NextSibling
        Loop

        N2 = Nothing
        N_D = Nothing
        N = Nothing
        N1 = Nothing
        amb = Nothing
        zne = Nothing
    End Sub
    ''' <summary>
    ''' Same inheritance update as AggiornaZoneNonPersonalizzate, applied to the rooms of a single
    ''' zone node. Rooms whose Dati_Generali is empty, or whose flags mark them as personalized,
    ''' keep their values.
    ''' </summary>
    Private Sub AggiornaAmbientiNonPersonalizzate(ByVal xmlZ As Chilkat.Xml)
        Dim amb, N, N1, N2 As Chilkat.Xml
        Dim r As Boolean
        Dim pers = False

        r = False
        amb = XMLPointerToPath(xmlZ, "Ambienti|Ambiente")
        Do Until amb Is Nothing
            ' N2 first holds the room's Dati_Generali and is then reused for each inner node. This
            ' is harmless because the loop moves on through amb, not N2.
            N2 = XMLPointerToPath(amb, "Dati_Generali")
            If N2.NumChildren > 0 Then
                pers = Not LoadBool(XMLValueFromPath(N2, "Dati_Personalizzati"))
                N1 = N2.FindChild("Dati_12831")
                If Not N1 Is Nothing Then
                    If N1.HasChildWithTag("Dati_Personalizzati") Then
                        pers = Not LoadBool(N1.GetChildContent("Dati_Personalizzati"))
                    End If
                    If pers Then
                        N = N1.FindChild("Temperatura")
                        If Not N Is Nothing Then
                            N2 = N.FindChild("Origine_Dei_Dati")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cbo12831.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cbo12831.Text)
                            End If
                            N2 = N.FindChild("Ambiente")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboAmbiente.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboAmbiente.Text)
                            End If
                            N.UpdateChildContent("Valore", ReplaceComma(Me.txtTemp12831.Text))
                        End If

                        N = N1.FindChild("Fattore_Di_Ripresa")
                        If Not N Is Nothing Then
                            N2 = N.FindChild("Origine_Dei_Dati")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboOrigineDatiFR.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboOrigineDatiFR.Text)
                            End If
                            N2 = N.FindChild("Tempo_Di_Ripresa")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboTempoRipresa.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboTempoRipresa.Text)
                            End If
                            N2 = N.FindChild("Caduta_Di_Temperatura")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboCadutaTemperatura.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboCadutaTemperatura.Text)
                            End If
                            N2 = N.FindChild("Massa_edificio")
                            If Not N2 Is Nothing Then
                                N2.UpdateChildContent("Codice", Me.cboMassaEdificio.SelectedIndex + 1)
                                N2.UpdateChildContent("Descrizione", Me.cboMassaEdificio.Text)
                            End If
                            N.UpdateChildContent("Valore", ReplaceComma(Me.txtFR.Text))
                        End If
                    End If
                End If
            End If

            amb = amb.NextSibling
        Loop

        N2 = Nothing
        N1 = Nothing
        N = Nothing
        amb = Nothing
    End Sub

    ''' <summary>
    ''' Returns False if any required input is missing or out of range. It keeps checking after the
    ''' first failure, so every faulty control is posted to ucMsg and highlighted in one pass.
    ''' </summary>
    Public Function ValidateForm() As Boolean
        Dim r As Boolean = True
        Dim bPerso As Boolean = False
        Dim n As Single = 0

        ' All borders and backgrounds are first reset to the neutral grey or white, so highlights
        ' from an earlier failed pass disappear once a value is fixed.
        Me.cbo12831.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        Me.cbo12831.BorderThickness = New Thickness(1)

        Me.cboAmbiente.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        Me.cboAmbiente.BorderThickness = New Thickness(1)

        Me.cboOrigineDatiFR.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        Me.cboOrigineDatiFR.BorderThickness = New Thickness(1)

        Me.cboTempoRipresa.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        Me.cboTempoRipresa.BorderThickness = New Thickness(1)

        Me.cboCadutaTemperatura.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        Me.cboCadutaTemperatura.BorderThickness = New Thickness(1)

        Me.cboMassaEdificio.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        Me.cboMassaEdificio.BorderThickness = New Thickness(1)

        Me.txtTemp12831.Background = Brushes.White
        Me.txtFR.Background = Brushes.White

        If gCalcoloInvernale Then
            ' A building's values are always checked; a zone's or room's only when its
            ' personalization box is checked, since otherwise its values come from the level
            ' above. A null IsChecked counts as unchecked.
            If TipoElemento = EnTipoElemento.bene Then
                bPerso = True
            Else
                If Me.chk12831Personalizzata.IsChecked Then
                    bPerso = True
                End If
            End If
            If bPerso Then
                'Origine del  dato temperatura interna
                If Me.cbo12831.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore per origine del dato della temperatura interna!")
                    Me.cbo12831.BorderBrush = Brushes.Salmon
                    Me.cbo12831.BorderThickness = New Thickness(4)
                    r = False
                End If

                ' Only a hand-typed temperature is range-checked: 0 fails, 20 passes, 99 passes
                ' and 100 fails. A catalog temperature is not checked here.
                If Me.cbo12831.SelectedIndex = 1 Then
                    'Valore della temperatura interna
                    n = LoadNum(Me.txtTemp12831.Text)
                    If n <= 0 Or n > 99 Then
                        ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore valido per la temperatura interna!")
                        Me.txtTemp12831.Background = Brushes.Salmon
                        r = False
                    End If
                End If
                ' A hand-typed recovery factor only has an upper limit: 99 passes and 99.5 fails.
                ' There is no lower bound in this check.
                If Me.cboOrigineDatiFR.SelectedIndex = 1 Then
                    'Valore del fattore di ripresa
                    n = LoadNum(Me.txtFR.Text)
                    If n > 99 Then
                        ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore valido per il fattore di ripresa!")
                        Me.txtFR.Background = Brushes.Salmon
                        r = False
                    End If
                End If

                If Me.cbo12831.SelectedIndex = 0 AndAlso Me.cboAmbiente.SelectedIndex = -1 Then
                    'ambiente uni en 12831 prospetto na.2 
                    ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore per l'ambiente!")
                    Me.cboAmbiente.BorderBrush = Brushes.Salmon
                    Me.cboAmbiente.BorderThickness = New Thickness(4)
                    r = False
                End If

                'origine del dato fattore di ripresa
                If Me.cboOrigineDatiFR.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore per origine del dato fattore di ripresa!")
                    Me.cboOrigineDatiFR.BorderBrush = Brushes.Salmon
                    Me.cboOrigineDatiFR.BorderThickness = New Thickness(4)
                    r = False
                End If

                ' In catalog mode all three factor inputs must be chosen, even when the
                ' building-mass combo is disabled for values of idxDestinazione up to 2.
                If Me.cboOrigineDatiFR.SelectedIndex = 0 Then
                    'tempo di ripresa
                    If Me.cboTempoRipresa.SelectedIndex = -1 Then
                        ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore per il tempo di ripresa!")
                        Me.cboTempoRipresa.BorderBrush = Brushes.Salmon
                        Me.cboTempoRipresa.BorderThickness = New Thickness(4)
                        r = False
                    End If
                    'caduta di temperatura per attenuazione 
                    If Me.cboCadutaTemperatura.SelectedIndex = -1 Then
                        ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore per la caduta di temperatura per attenuazione!")
                        Me.cboCadutaTemperatura.BorderBrush = Brushes.Salmon
                        Me.cboCadutaTemperatura.BorderThickness = New Thickness(4)
                        r = False
                    End If
                    'massa dell'edificio 
                    If Me.cboMassaEdificio.SelectedIndex = -1 Then
                        ucMsg.NuovoMessaggio(0, "Calcolo 12831: Inserire una valore per la massa dell'edificio!")
                        Me.cboMassaEdificio.BorderBrush = Brushes.Salmon
                        Me.cboMassaEdificio.BorderThickness = New Thickness(4)
                        r = False
                    End If
                End If
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Resets every input to manual entry with empty values. It sets the layout directly because
    ''' assigning an index a combo already has does not fire SelectionChanged, so the handlers
    ''' cannot be relied on to do it.
    ''' </summary>
    Public Sub Azzera()
        Me.cbo12831.SelectedIndex = 1
        Me.cboOrigineDatiFR.SelectedIndex = 1
        Me.cboAmbiente.SelectedIndex = -1
        Me.cboTempoRipresa.SelectedIndex = -1
        Me.cboCadutaTemperatura.SelectedIndex = -1
        Me.cboMassaEdificio.SelectedIndex = -1
        ' The texts are cleared after the combos change, so any value the SelectionChanged
        ' handlers wrote is also wiped.
        Me.txtTemp12831.Text = ""
        Me.txtFR.Text = ""
        If TipoElemento = EnTipoElemento.bene Then
            Me.cboVicini.SelectedIndex = 0
            Me.txtTemp12831.IsEnabled = True
            Me.grdTemp12831.RowDefinitions(1).Height = New GridLength(0)
            Me.txtFR.IsEnabled = True
            Me.cboMassaEdificio.IsEnabled = False
            Me.grdFR.RowDefinitions(1).Height = New GridLength(0)
            Me.grdFR.RowDefinitions(2).Height = New GridLength(0)
            Me.grdFR.RowDefinitions(3).Height = New GridLength(0)
        Else
            ' Unchecking only fires the Unchecked handler if the box was checked, so the two
            ' groups are also collapsed explicitly below.
            Me.chk12831Personalizzata.IsChecked = False
            Me.txtTemp12831.IsEnabled = True
            Me.grdTemp12831.RowDefinitions(1).Height = New GridLength(0)
            Me.txtFR.IsEnabled = True
            Me.cboMassaEdificio.IsEnabled = False
            Me.grdFR.RowDefinitions(1).Height = New GridLength(0)
            Me.grdFR.RowDefinitions(2).Height = New GridLength(0)
            Me.grdFR.RowDefinitions(3).Height = New GridLength(0)
            Me.gboxTemp12831.Visibility = Visibility.Collapsed
            Me.gboxFR.Visibility = Visibility.Collapsed
        End If
    End Sub

End Class
