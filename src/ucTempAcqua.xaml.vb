' Provides a WPF control for entering water supply and return temperatures, either by hand or from
' the standard's method (regulation type, design temperatures, terminal-unit data and the
' network's seasonal mean temperature), stored in a Chilkat XML node. Inizializza must run first:
' it fills the shared description arrays, loads the combos from them and resets the fields
' according to bManuale and bControlliACS. CaricaDati then reads xmlTempAcqua into the controls,
' and Salva validates through Applica/ValidateForm before SalvaXMLTemperatureAcqua writes the same
' tags back. Combo selection handlers show or hide rows of grdTemperature and clear dependent
' fields, and the load and reset code depends on these handlers firing in order.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Chilkat

Public Class ucTempAcqua
    'Variabili pubbliche
    Public xmlTempAcqua As Chilkat.Xml
    ''' <summary>
    ''' Read by resettaDati: when True, the origin combo is forced to manual entry (index 1) and
    ''' locked.
    ''' </summary>
    Public bManuale As Boolean
    ''' <summary>
    ''' Read by resettaDati: when True, the default-temperature buttons are enabled and the supply
    ''' and return boxes are prefilled with 40 and 15.
    ''' </summary>
    Public bControlliACS As Boolean

#Region "Eventi pagina"
    Private Sub ucTempAcqua_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
#End Region

#Region "Eventi Controlli"

    ''' <summary>
    ''' Any change of origin first clears every entry field, so values from the previous source
    ''' never carry over. Resetting cboTipoRegolazione to -1 fires its own handler first, which
    ''' touches only rows 1 to 3. The row layout below is applied afterwards, so it wins. Index 0 or
    ''' no selection shows only row 3; index 1 (manual entry) shows rows 1 and 2 and hides rows 3 to
    ''' 12. Row 0 is never changed.
    ''' </summary>
    Private Sub cboOrigineTemperatureAcqua_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineTemperatureAcqua.SelectionChanged
        txtTempMandata.Text = ""
        txtTempRitorno.Text = ""
        cboTipoRegolazione.SelectedIndex = -1
        txtEsponenteCurvaCaratt.Text = ""
        txtTempMandataProgetto.Text = ""
        txtTempRitornoProgetto.Text = ""
        txtTempSetPoint.Text = ""
        txtPotTermicaUnitaTerminali.Text = ""
        txtTempAmbiente.Text = ""
        txtTempMediaStagionaleRete.Text = ""
        Select Case cboOrigineTemperatureAcqua.SelectedIndex
            Case 0, -1
                grdTemperature.RowDefinitions(1).Height = New GridLength(0)
                grdTemperature.RowDefinitions(2).Height = New GridLength(0)
                grdTemperature.RowDefinitions(3).Height = GridLength.Auto
                grdTemperature.RowDefinitions(4).Height = New GridLength(0)
                grdTemperature.RowDefinitions(5).Height = New GridLength(0)
                grdTemperature.RowDefinitions(6).Height = New GridLength(0)
                grdTemperature.RowDefinitions(7).Height = New GridLength(0)
                grdTemperature.RowDefinitions(8).Height = New GridLength(0)
                grdTemperature.RowDefinitions(9).Height = New GridLength(0)
                grdTemperature.RowDefinitions(10).Height = New GridLength(0)
                grdTemperature.RowDefinitions(11).Height = New GridLength(0)
                grdTemperature.RowDefinitions(12).Height = New GridLength(0)
            Case 1
                grdTemperature.RowDefinitions(1).Height = GridLength.Auto
                grdTemperature.RowDefinitions(2).Height = GridLength.Auto
                grdTemperature.RowDefinitions(3).Height = New GridLength(0)
                grdTemperature.RowDefinitions(4).Height = New GridLength(0)
                grdTemperature.RowDefinitions(5).Height = New GridLength(0)
                grdTemperature.RowDefinitions(6).Height = New GridLength(0)
                grdTemperature.RowDefinitions(7).Height = New GridLength(0)
                grdTemperature.RowDefinitions(8).Height = New GridLength(0)
                grdTemperature.RowDefinitions(9).Height = New GridLength(0)
                grdTemperature.RowDefinitions(10).Height = New GridLength(0)
                grdTemperature.RowDefinitions(11).Height = New GridLength(0)
                grdTemperature.RowDefinitions(12).Height = New GridLength(0)
        End Select
    End Sub
    ''' <summary>
    ''' Fills the default supply temperature with a comma as decimal separator; the button is
    ''' enabled only when bControlliACS was set at reset.
    ''' </summary>
    Private Sub btnTempMandata_Click(sender As Object, e As RoutedEventArgs) Handles btnTempMandata.Click
        txtTempMandata.Text = "40,00"
    End Sub

    ''' <summary>
    ''' Same as the supply button, with 15,00 for the return temperature.
    ''' </summary>
    Private Sub btnTempRitorno_Click(sender As Object, e As RoutedEventArgs) Handles btnTempRitorno.Click
        txtTempRitorno.Text = "15,00"
    End Sub

    ''' <summary>
    ''' Rows 1 and 2 are always hidden and row 3 always shown. Rows 4 to 12 depend on the regulation
    ''' type: 0 shows 4, 5, 6, 11 and 12; 1 shows 7 to 10 and 12; 2 shows only 4 and 5. With no
    ''' selection (-1), rows 4 to 12 keep their previous heights. ValidateForm checks a different
    ''' set of fields for each of these three indices.
    ''' </summary>
    Private Sub cboTipoRegolazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoRegolazione.SelectionChanged
        grdTemperature.RowDefinitions(1).Height = New GridLength(0)
        grdTemperature.RowDefinitions(2).Height = New GridLength(0)
        grdTemperature.RowDefinitions(3).Height = GridLength.Auto
        Select Case cboTipoRegolazione.SelectedIndex
            Case 0
                grdTemperature.RowDefinitions(4).Height = GridLength.Auto
                grdTemperature.RowDefinitions(5).Height = GridLength.Auto
                grdTemperature.RowDefinitions(6).Height = GridLength.Auto
                grdTemperature.RowDefinitions(7).Height = New GridLength(0)
                grdTemperature.RowDefinitions(8).Height = New GridLength(0)
                grdTemperature.RowDefinitions(9).Height = New GridLength(0)
                grdTemperature.RowDefinitions(10).Height = New GridLength(0)
                grdTemperature.RowDefinitions(11).Height = GridLength.Auto
                grdTemperature.RowDefinitions(12).Height = GridLength.Auto
            Case 1
                grdTemperature.RowDefinitions(4).Height = New GridLength(0)
                grdTemperature.RowDefinitions(5).Height = New GridLength(0)
                grdTemperature.RowDefinitions(6).Height = New GridLength(0)
                grdTemperature.RowDefinitions(7).Height = GridLength.Auto
                grdTemperature.RowDefinitions(8).Height = GridLength.Auto
                grdTemperature.RowDefinitions(9).Height = GridLength.Auto
                grdTemperature.RowDefinitions(10).Height = GridLength.Auto
                grdTemperature.RowDefinitions(11).Height = New GridLength(0)
                grdTemperature.RowDefinitions(12).Height = GridLength.Auto
            Case 2
                grdTemperature.RowDefinitions(4).Height = GridLength.Auto
                grdTemperature.RowDefinitions(5).Height = GridLength.Auto
                grdTemperature.RowDefinitions(6).Height = New GridLength(0)
                grdTemperature.RowDefinitions(7).Height = New GridLength(0)
                grdTemperature.RowDefinitions(8).Height = New GridLength(0)
                grdTemperature.RowDefinitions(9).Height = New GridLength(0)
                grdTemperature.RowDefinitions(10).Height = New GridLength(0)
                grdTemperature.RowDefinitions(11).Height = New GridLength(0)
                grdTemperature.RowDefinitions(12).Height = New GridLength(0)
        End Select
    End Sub

    ''' <summary>
    ''' Shows the lookup window for the named HTML table as a modal dialog. The exponent is replaced
    ''' only when ShowDialog returns True. A False or Nothing result counts as false in the If, so
    ''' cancelling leaves the field unchanged. The returned ValoreP goes through LoadNum and is
    ''' shown with two decimals in the current culture's format.
    ''' </summary>
    Private Sub btnEsponente_Click(sender As Object, e As RoutedEventArgs) Handles btnEsponente.Click
        Dim frmProspo As New frmProspettoNew
        frmProspo.NomeFile = "Esponente_Curva_Caratteristica.htm"
        frmProspo.dimensionaFrm()
        Dim bResult As Boolean? = frmProspo.ShowDialog
        If bResult Then
            txtEsponenteCurvaCaratt.Text = LoadNum(frmProspo.ValoreP).ToString("N02")
        End If
    End Sub
    ''' <summary>
    ''' The network type is cleared first; for -1 no case below matches, so the type handler writes
    ''' nothing. Index 0 (table A.1) enables the type combo and its button and locks the value box,
    ''' because the value then comes from cboTipoReti. Index 1 (manual) does the reverse. Both clear
    ''' the value. A -1 selection only clears the type.
    ''' </summary>
    Private Sub cboOrigineTempReti_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineTempReti.SelectionChanged
        cboTipoReti.SelectedIndex = -1
        Select Case cboOrigineTempReti.SelectedIndex
            Case 0
                cboTipoReti.IsEnabled = True
                btnProspA1.IsEnabled = True
                txtTempMediaStagionaleRete.IsEnabled = False
                txtTempMediaStagionaleRete.Text = ""
            Case 1
                cboTipoReti.IsEnabled = False
                cboTipoReti.SelectedIndex = -1
                btnProspA1.IsEnabled = False
                txtTempMediaStagionaleRete.IsEnabled = True
                txtTempMediaStagionaleRete.Text = ""
        End Select
    End Sub

    ''' <summary>
    ''' Maps each entry of garrayTipoReti, in order, to a fixed seasonal mean temperature. For
    ''' example, index 2 ("Ventilconvettori") writes "38". No selection leaves the text as it was.
    ''' CaricaDati later overwrites this text with the stored value.
    ''' </summary>
    Private Sub cboTipoReti_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoReti.SelectionChanged
        Select Case cboTipoReti.SelectedIndex
            Case 0
                txtTempMediaStagionaleRete.Text = "52"
            Case 1
                txtTempMediaStagionaleRete.Text = "46"
            Case 2
                txtTempMediaStagionaleRete.Text = "38"
            Case 3
                txtTempMediaStagionaleRete.Text = "27"
            Case 4
                txtTempMediaStagionaleRete.Text = "70"
        End Select
    End Sub

    Private Sub btnProspA1_Click(sender As Object, e As RoutedEventArgs) Handles btnProspA1.Click
        MsgBox("Manca prospetto")
    End Sub
    ''' <summary>
    ''' Hooked through PreviewTextInput in the XAML. Digits pass through and any other character is
    ''' blocked. A typed '.' or ',' is entered as common.separatoreDecimale at the caret.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        ' Only the first character of the composition is checked. Char.IsNumber accepts any
        ' Unicode numeric character, not only 0 to 9.
        If (Char.IsNumber(e.Text, 0)) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim tbx As TextBox = sender
            ' Replacing SelectedText overwrites any selected text with the separator. WPF leaves
            ' the inserted text selected, so the caret is moved past it; otherwise the next
            ' keystroke would overwrite the separator.
            tbx.SelectedText = common.separatoreDecimale
            tbx.CaretIndex = tbx.SelectionStart + tbx.SelectionLength
            ' Marking the event handled stops the typed '.' or ',' from being inserted as well as
            ' the separator.
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub
#End Region

#Region "I/O Xml"
    ''' <summary>
    ''' The order matters: popolaCombo reads the arrays that initStrings creates, and resettaDati
    ''' selects indices that need the combo items to exist. bManuale and bControlliACS must be set
    ''' before this call.
    ''' </summary>
    Public Sub Inizializza()
        initStrings()
        popolaCombo()
        resettaDati()
    End Sub
    ''' <summary>
    ''' Each array's index equals its combo's index. SalvaXMLTemperatureAcqua stores index+1 as
    ''' Codice and the array text as Descrizione, so reordering these entries changes the meaning of
    ''' saved codes.
    ''' </summary>
    Private Sub initStrings()
        garrayRegolazioneMandataRitorno = New String() {"Regolazione in base alla temperatura esterna", "Regolazione con valvole termostatiche", "Regolazione in base alla temperatura ambiente"}
        garrayOrigineTempAcquaMandRit = New String() {"UNI/TS 11300-2:2014 ", "Inserimento manuale"}
        garrayOrigineTempMediaReti = New String() {"UNI/TS 11300-2:2014 prospetto A.1", "Inserimento manuale"}
        garrayTipoReti = New String() {"Radiatori alta temperatura", "Radiatori bassa temperatura", "Ventilconvettori", "Pannelli radianti annegati", "Circuiti primari a temperatura costante"}
    End Sub
    ''' <summary>
    ''' Items are cleared before being added, so calling Inizializza again does not duplicate
    ''' entries.
    ''' </summary>
    Private Sub popolaCombo()
        cboTipoRegolazione.Items.Clear()
        For i As Integer = 0 To UBound(garrayRegolazioneMandataRitorno)
            cboTipoRegolazione.Items.Add(garrayRegolazioneMandataRitorno(i))
        Next
        cboOrigineTemperatureAcqua.Items.Clear()
        For i As Integer = 0 To UBound(garrayOrigineTempAcquaMandRit)
            cboOrigineTemperatureAcqua.Items.Add(garrayOrigineTempAcquaMandRit(i))
        Next
        cboOrigineTempReti.Items.Clear()
        For i As Integer = 0 To UBound(garrayOrigineTempMediaReti)
            cboOrigineTempReti.Items.Add(garrayOrigineTempMediaReti(i))
        Next
        cboTipoReti.Items.Clear()
        For i As Integer = 0 To UBound(garrayTipoReti)
            cboTipoReti.Items.Add(garrayTipoReti(i))
        Next
    End Sub

    ''' <summary>
    ''' Origin is set to 0 first. If the index actually changes, the origin handler lays out the
    ''' rows for the standard case and clears the fields. The flags below then decide the final
    ''' state.
    ''' </summary>
    Private Sub resettaDati()
        cboOrigineTemperatureAcqua.SelectedIndex = 0
        cboTipoRegolazione.SelectedIndex = -1
        cboOrigineTempReti.SelectedIndex = -1
        cboTipoReti.SelectedIndex = -1
        txtTempMandata.Text = ""
        txtTempRitorno.Text = ""
        txtTempMandataProgetto.Text = ""
        txtTempRitornoProgetto.Text = ""
        txtEsponenteCurvaCaratt.Text = ""
        txtTempSetPoint.Text = ""
        txtTempMediaStagionaleRete.Text = ""
        txtPotTermicaUnitaTerminali.Text = ""
        txtTempAmbiente.Text = ""
        ' Switching to index 1 fires the origin handler, which clears every entry box again.
        If bManuale Then
            cboOrigineTemperatureAcqua.SelectedIndex = 1
            cboOrigineTemperatureAcqua.IsEnabled = False
        Else
            cboOrigineTemperatureAcqua.SelectedIndex = 0
            cboOrigineTemperatureAcqua.IsEnabled = True
        End If

        ' The prefill comes after the origin switch because the origin handler would otherwise
        ' wipe these values.
        If bControlliACS Then
            btnTempMandata.IsEnabled = True
            btnTempRitorno.IsEnabled = True
            txtTempMandata.Text = "40"
            txtTempRitorno.Text = "15"
        Else
            btnTempMandata.IsEnabled = False
            btnTempRitorno.IsEnabled = False
        End If

    End Sub
    ''' <summary>
    ''' Codice values are stored 1-based and turned into combo indices by subtracting 1. A saved "0"
    ''' (nothing selected) therefore comes back as -1. Each SelectedIndex assignment fires its
    ''' handler, which clears or sets dependent fields, so every value is written after the combo
    ''' that controls it.
    ''' </summary>
    Public Sub CaricaDati()

        If xmlTempAcqua Is Nothing Then Return

        If xmlTempAcqua IsNot Nothing Then
            Dim sxmlN0 As Chilkat.Xml
            Dim sxmlN1 As Chilkat.Xml
            Dim result() As Single
            ' Twelve entries, matching the twelve values SalvaXMLTemperatureAcqua builds for each
            ' manual temperature. Only entry 1 is shown.
            ReDim result(11)

            sxmlN0 = xmlTempAcqua.GetChildWithTag("Origine_Dei_Dati")
            ' Setting the origin first lets its handler clear all fields and set the rows before
            ' any loaded value is written.
            cboOrigineTemperatureAcqua.SelectedIndex = sxmlN0.GetChildContent("Codice") - 1

            SPLITStr(xmlTempAcqua.GetChildContent("Temperatura_Mandata"), result, ";")
            txtTempMandata.Text = result(1).ToString("N02")
            SPLITStr(xmlTempAcqua.GetChildContent("Temperatura_Ritorno"), result, ";")
            txtTempRitorno.Text = result(1).ToString("N02")
            ' With manual origin, every standard-method field is blanked and the remaining XML
            ' children are not read.
            If cboOrigineTemperatureAcqua.SelectedIndex = 1 Then
                cboTipoRegolazione.SelectedIndex = -1
                txtEsponenteCurvaCaratt.Text = ""
                txtTempMandataProgetto.Text = ""
                txtTempRitornoProgetto.Text = ""
                txtTempSetPoint.Text = ""
                txtPotTermicaUnitaTerminali.Text = ""
                txtTempMediaStagionaleRete.Text = ""
                cboOrigineTempReti.SelectedIndex = -1
                cboTipoReti.SelectedIndex = -1
                txtTempAmbiente.Text = ""
            Else

                ' SearchForTag with Nothing searches the tree from its start instead of taking
                ' only a direct child. Setting the index fires the regulation handler, which shows
                ' the rows for the stored type.
                sxmlN0 = xmlTempAcqua.SearchForTag(Nothing, "Tipo_Regolazione")
                cboTipoRegolazione.SelectedIndex = sxmlN0.GetChildContent("Codice") - 1
                txtEsponenteCurvaCaratt.Text = LoadNum(xmlTempAcqua.GetChildContent("Esponente_Curva_Caratteristica")).ToString("N02")
                txtTempMandataProgetto.Text = LoadNum(xmlTempAcqua.GetChildContent("Temperatura_Mandata_Progetto")).ToString("N02")
                txtTempRitornoProgetto.Text = LoadNum(xmlTempAcqua.GetChildContent("Temperatura_Ritorno_Progetto")).ToString("N02")
                txtTempSetPoint.Text = LoadNum(xmlTempAcqua.GetChildContent("Temperatura_Setpoint")).ToString("N02")

                txtPotTermicaUnitaTerminali.Text = LoadNum(xmlTempAcqua.GetChildContent("Potenza_Termica_Unita_Terminali")).ToString("N02")

                sxmlN0 = xmlTempAcqua.GetChildWithTag("Temperatura_Media_Stagionale_Della_Rete")
                sxmlN1 = sxmlN0.GetChildWithTag("Origine_Dei_Dati")
                ' This fires the network-origin handler, which clears the type and the value. That
                ' is why the type and value are set only afterwards.
                cboOrigineTempReti.SelectedIndex = sxmlN1.GetChildContent("Codice") - 1
                sxmlN1 = sxmlN0.GetChildWithTag("Tipo_Di_Rete")
                ' Selecting the type writes its table value. For example, code 3 gives index 2 and
                ' the text "38". The next line then replaces it with the stored Valore, so the
                ' saved number always wins.
                cboTipoReti.SelectedIndex = sxmlN1.GetChildContent("Codice") - 1
                txtTempMediaStagionaleRete.Text = LoadNum(sxmlN0.GetChildContent("Valore")).ToString("N02")

                txtTempAmbiente.Text = LoadNum(xmlTempAcqua.GetChildContent("Temperatura_Ambiente_Progetto")).ToString("N02")
            End If

            sxmlN1 = Nothing
            sxmlN0 = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns True when any check fails, and Applica inverts the result. Previous messages and
    ''' highlights are cleared first. Every check in the chosen branch runs, so all faulty fields
    ''' are flagged together rather than only the first one. With standard origin and no regulation
    ''' type selected, nothing is checked and the result is False.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim bErr As Boolean = False
        Dim snVal As Single
        ucMsg.CancellaMessaggi()

        txtTempMandata.Background = Brushes.White
        txtTempRitorno.Background = Brushes.White
        txtEsponenteCurvaCaratt.Background = Brushes.White
        txtTempMandataProgetto.Background = Brushes.White
        txtTempRitornoProgetto.Background = Brushes.White
        txtTempSetPoint.Background = Brushes.White
        txtPotTermicaUnitaTerminali.Background = Brushes.White
        txtTempAmbiente.Background = Brushes.White
        txtTempMediaStagionaleRete.Background = Brushes.White

        If cboOrigineTemperatureAcqua.SelectedIndex = 1 Then
            snVal = LoadNum(txtTempMandata.Text)
            ' Zero also covers empty or unparsable text, since the value is read back as a number.
            If snVal = 0 Or snVal > 999 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura di mandata!")
                txtTempMandata.Background = Brushes.Salmon
                bErr = True
            End If
            snVal = LoadNum(txtTempRitorno.Text)
            If snVal = 0 Or snVal > 999 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura di ritorno!")
                txtTempRitorno.Background = Brushes.Salmon
                bErr = True
            ElseIf snVal > LoadNum(txtTempMandata.Text) And LoadNum(txtTempMandata.Text) > 0 Then
                ucMsg.NuovoMessaggio(Nothing, "Attenzione! La temperatura di ritorno non può essere maggiore della temperatura di mandata!")
                txtTempRitorno.Background = Brushes.Salmon
                bErr = True
            End If
        ElseIf cboTipoRegolazione.SelectedIndex = 0 Then 'Temperatura esterna
            snVal = LoadNum(txtTempMandataProgetto.Text)
            If snVal < 20 Or snVal > 999 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura di mandata di progetto!")
                txtTempMandataProgetto.Background = Brushes.Salmon
                bErr = True
            ElseIf snVal < LoadNum(txtTempRitornoProgetto.Text) And LoadNum(txtTempRitornoProgetto.Text) > 0 Then
                ucMsg.NuovoMessaggio(Nothing, "Attenzione! La temperatura di mandata non può essere inferiore della temperatura di ritorno!")
                txtTempMandataProgetto.Background = Brushes.Salmon
                bErr = True
            End If
            snVal = LoadNum(txtTempRitornoProgetto.Text)
            If snVal < 20 Or snVal > 999 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura di ritorno di progetto!")
                txtTempRitornoProgetto.Background = Brushes.Salmon
                bErr = True
            End If

            snVal = LoadNum(txtEsponenteCurvaCaratt.Text)
            If snVal = 0 Or snVal > 10 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per Esponente della curva caratteristica del terminale di erogazione!")
                txtEsponenteCurvaCaratt.Background = Brushes.Salmon
                bErr = True
            End If
            snVal = LoadNum(txtPotTermicaUnitaTerminali.Text)
            If snVal = 0 Or snVal > 999 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Potenza termica di progetto delle unità terminali!")
                txtPotTermicaUnitaTerminali.Background = Brushes.Salmon
                bErr = True
            End If
            snVal = LoadNum(txtTempAmbiente.Text)
            If snVal = 0 Or snVal > 30 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura ambiente di progetto!")
                txtTempAmbiente.Background = Brushes.Salmon
                bErr = True
            End If
        ElseIf cboTipoRegolazione.SelectedIndex = 1 Then
            snVal = LoadNum(txtTempSetPoint.Text)
            If snVal = 0 Or snVal > 999 Or (snVal < LoadNum(txtTempMediaStagionaleRete.Text) And LoadNum(txtTempMediaStagionaleRete.Text) > 0) Then
                ucMsg.NuovoMessaggio(Nothing, "Attenzione! La temperatura di point non può essere inferiore alla temperatura media stagionale della rete!")
                txtTempSetPoint.Background = Brushes.Salmon
                bErr = True
            End If

            snVal = LoadNum(txtTempMediaStagionaleRete.Text)
            If snVal = 0 Or snVal > 100 Or (snVal > LoadNum(txtTempSetPoint.Text) And LoadNum(txtTempSetPoint.Text) > 0) Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura media stagionale della rete!")
                txtTempMediaStagionaleRete.Background = Brushes.Salmon
                bErr = True
            End If

            snVal = LoadNum(txtTempAmbiente.Text)
            If snVal = 0 Or snVal > 30 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura ambiente di progetto!")
                txtTempAmbiente.Background = Brushes.Salmon
                bErr = True
            End If
        ElseIf cboTipoRegolazione.SelectedIndex = 2 Then 'Temperatura Ambiente
            snVal = LoadNum(txtTempMandataProgetto.Text)
            If snVal < 20 Or snVal > 999 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura di mandata di progetto!")
                txtTempMandataProgetto.Background = Brushes.Salmon
                bErr = True
            ElseIf snVal < LoadNum(txtTempRitornoProgetto.Text) And LoadNum(txtTempRitornoProgetto.Text) > 0 Then
                ucMsg.NuovoMessaggio(Nothing, "Attenzione! La temperatura di mandata non può essere inferiore della temperatura di ritorno!")
                txtTempMandataProgetto.Background = Brushes.Salmon
                bErr = True
            End If
            snVal = LoadNum(txtTempRitornoProgetto.Text)
            If snVal < 20 Or snVal > 999 Then
                ucMsg.NuovoMessaggio(Nothing, "Inserire un valore valido per la Temperatura di ritorno di progetto!")
                txtTempRitornoProgetto.Background = Brushes.Salmon
                bErr = True
            End If

        End If

        Return bErr
    End Function
    ''' <summary>
    ''' Writes children under xNode0 with the same tags CaricaDati reads, so a saved node loads back
    ''' into the same state. Every field is written whatever the regulation type, using its current
    ''' text with ReplaceComma applied.
    ''' </summary>
    Private Sub SalvaXMLTemperatureAcqua(xNode0 As Chilkat.Xml)
        Dim sxmlN0 As Chilkat.Xml
        Dim listt As New List(Of Single)
        Dim listr As New List(Of Single)
        Dim sTempMandata, sTempRitorno As String
        Dim nCod2, nCod3, nCod4, nCod5 As String
        Dim sDescr2, sDescr3, sDescr4, sDescr5 As String
        ' In manual mode each temperature becomes a list of twelve identical values, joined by
        ' JOINStr into one string.
        If cboOrigineTemperatureAcqua.SelectedIndex = 1 Then
            For cc As Integer = 0 To 11
                listt.Add(LoadNum(txtTempMandata.Text))
                listr.Add(LoadNum(txtTempRitorno.Text))
            Next
            JOINStr(listt.ToArray, sTempMandata)
            JOINStr(listr.ToArray, sTempRitorno)
        End If


        ' Defaults for unselected combos: Codice "0" with an empty Descrizione, which CaricaDati
        ' reads back as index -1.
        nCod2 = "0"
        sDescr2 = ""
        nCod3 = "0"
        sDescr3 = ""
        nCod4 = "0"
        sDescr4 = ""
        nCod5 = "0"
        sDescr5 = ""
        If cboTipoRegolazione.SelectedIndex <> -1 Then
            ' The index+1 integer is converted implicitly to the string code. For example,
            ' thermostatic valves (index 1) are saved as "2".
            nCod2 = cboTipoRegolazione.SelectedIndex + 1
            sDescr2 = garrayRegolazioneMandataRitorno(cboTipoRegolazione.SelectedIndex)
        End If
        If cboOrigineTemperatureAcqua.SelectedIndex <> -1 Then
            nCod3 = cboOrigineTemperatureAcqua.SelectedIndex + 1
            sDescr3 = garrayOrigineTempAcquaMandRit(cboOrigineTemperatureAcqua.SelectedIndex)
        End If
        If cboOrigineTempReti.SelectedIndex <> -1 Then
            nCod4 = cboOrigineTempReti.SelectedIndex + 1
            sDescr4 = garrayOrigineTempMediaReti(cboOrigineTempReti.SelectedIndex)
        End If
        If cboTipoReti.SelectedIndex <> -1 Then
            nCod5 = cboTipoReti.SelectedIndex + 1
            sDescr5 = garrayTipoReti(cboTipoReti.SelectedIndex)
        End If




        sxmlN0 = xNode0
        'Add child nodes.
        Dim sxmlN1 As Chilkat.Xml
        Dim sxmlN2 As Chilkat.Xml
        Dim sxmlN3 As Chilkat.Xml

        sxmlN1 = sxmlN0.NewChild("Origine_Dei_Dati", "")
        sxmlN1.NewChild("Codice", nCod3)
        sxmlN1.NewChild("Descrizione", sDescr3)

        ' Outside manual mode both temperature tags are still written, but empty.
        If cboOrigineTemperatureAcqua.SelectedIndex = 1 Then
            sxmlN0.NewChild("Temperatura_Mandata", sTempMandata)
            sxmlN0.NewChild("Temperatura_Ritorno", sTempRitorno)
        Else
            sxmlN0.NewChild("Temperatura_Mandata", "")
            sxmlN0.NewChild("Temperatura_Ritorno", "")
        End If
        sxmlN1 = sxmlN0.NewChild("Tipo_Regolazione", "")
        sxmlN1.NewChild("Codice", nCod2)
        sxmlN1.NewChild("Descrizione", sDescr2)

        sxmlN0.NewChild("Esponente_Curva_Caratteristica", ReplaceComma(txtEsponenteCurvaCaratt.Text))
        sxmlN0.NewChild("Temperatura_Mandata_Progetto", ReplaceComma(txtTempMandataProgetto.Text))
        sxmlN0.NewChild("Temperatura_Ritorno_Progetto", ReplaceComma(txtTempRitornoProgetto.Text))
        sxmlN0.NewChild("Temperatura_Setpoint", ReplaceComma(txtTempSetPoint.Text))

        ' The network origin and type are nested under this node, so this Origine_Dei_Dati is
        ' separate from the top-level one.
        sxmlN1 = sxmlN0.NewChild("Temperatura_Media_Stagionale_Della_Rete", "")

        sxmlN2 = sxmlN1.NewChild("Origine_Dei_Dati", "")
        sxmlN2.NewChild("Codice", nCod4)
        sxmlN2.NewChild("Descrizione", sDescr4)

        sxmlN3 = sxmlN1.NewChild("Tipo_Di_Rete", "")
        sxmlN3.NewChild("Codice", nCod5)
        sxmlN3.NewChild("Descrizione", sDescr5)

        sxmlN1.NewChild("Valore", ReplaceComma(txtTempMediaStagionaleRete.Text))
        sxmlN0.NewChild("Potenza_Termica_Unita_Terminali", ReplaceComma(txtPotTermicaUnitaTerminali.Text))

        sxmlN0.NewChild("Temperatura_Ambiente_Progetto", ReplaceComma(txtTempAmbiente.Text))

        sxmlN0 = Nothing
    End Sub
    ''' <summary>
    ''' Writes to the node only when validation passes. On failure, the messages and highlights from
    ''' ValidateForm stay visible and xn0 is untouched.
    ''' </summary>
    Public Sub Salva(xn0 As Chilkat.Xml)
        If Applica() = True Then
            SalvaXMLTemperatureAcqua(xn0)
        End If
    End Sub
    ''' <summary>
    ''' True means no validation errors. Calling it also refreshes the error messages and field
    ''' highlights.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bretVal As Boolean = False
        If Not ValidateForm() Then
            bretVal = True
        End If
        Return bretVal
    End Function
    ''' <summary>
    ''' Resets the fields using the current values of bManuale and bControlliACS without reloading
    ''' the combo items, so Inizializza must have run before.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

#End Region

End Class
