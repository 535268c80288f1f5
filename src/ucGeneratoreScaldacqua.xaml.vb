' A WPF user control for editing a water-heater generator stored as a Chilkat XML node. On Loaded
' it fills the combo boxes, resets every field and, if xmlGenera was set, loads that node into the
' controls. The selection handlers chain together: the energy carrier can force the appliance type
' and show or hide grid row 3. The appliance type rebuilds the version list, and type plus version
' give the efficiency shown in txtACSEtaGn. Saving runs Salva, then Applica, then ValidateForm,
' then SalvaXMLScaldacqua, which appends the fields to the node passed in.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Public Class ucGeneratoreScaldacqua
    ''' <summary>
    ''' Node being edited. caricaDati reads it, and ValidateForm reads its guid attribute for the
    ''' uniqueness check on the description.
    ''' </summary>
    Public xmlGenera As Chilkat.Xml
    ''' <summary>
    ''' Description as it was loaded. Uniqueness is checked only when the text differs from it, so a
    ''' record keeping its own name does not clash with itself. Option Compare Text makes that
    ''' comparison case-insensitive.
    ''' </summary>
    Dim oldDesc As String
    ''' <summary>
    ''' Combos are filled before resettaDati because resetting sets cboUtilizzo to index 0, which
    ''' needs items. Loading comes last so stored values replace the defaults.
    ''' </summary>
    Private Sub ucGeneratoreScaldacqua_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        popolaCombo()
        resettaDati()
        If xmlGenera IsNot Nothing Then
            caricaDati()
        End If
    End Sub

    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged

    End Sub

    ''' <summary>
    ''' The selected index, as text, is matched against an "id" node in the project's energy
    ''' carriers, and the sibling id192 is read. If id192 is "0", appliance type 2 is forced, which
    ''' disables the version combo and sets the efficiency to 0,75. Otherwise a type 2 left over
    ''' from before is cleared. With no selection, isIdr stays True.
    ''' </summary>
    Private Sub cboVettoreEnergetico_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVettoreEnergetico.SelectionChanged
        Dim sel As String = cboVettoreEnergetico.SelectedIndex.ToString
        Dim id192 As String
        Dim isIdr As Boolean = True
        id192 = ""
        If cboVettoreEnergetico.SelectedIndex <> -1 Then
            id192 = mFunctionXml.xmlVettoriEnergeticiProgetto.SearchForContent(mFunctionXml.xmlVettoriEnergeticiProgetto, "id", sel).GetParent.FindChild("id192").Content
            isIdr = id192 <> "0"
        End If
        If id192 = "0" Then
            cboTipoApparecchio.SelectedIndex = 2
        Else
            If cboTipoApparecchio.SelectedIndex = 2 Then
                cboTipoApparecchio.SelectedIndex = -1
            End If
        End If
        ' ValidateForm reads this row height to decide whether a subsystem choice is required.
        If isIdr Then
            grdDati.RowDefinitions(3).Height = GridLength.Auto
        Else
            grdDati.RowDefinitions(3).Height = New GridLength(0)
        End If

    End Sub

    Private Sub cboTipoSottosistema_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSottosistema.SelectionChanged

    End Sub

    ''' <summary>
    ''' The version is cleared first, because the rebuilt list no longer matches the old index. When
    ''' the type is -1, no Case applies and the version combo keeps its enabled state. The final
    ''' call then sets the efficiency: 0,75 for type 2, 0,00 for no type, and unchanged for types 0,
    ''' 1 and 3 until a version is picked.
    ''' </summary>
    Private Sub cboTipoApparecchio_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoApparecchio.SelectionChanged
        cboVersione.SelectedIndex = -1
        cambiaArrayVersioneGeneratore(cboTipoApparecchio.SelectedIndex)
        cboVersione.Items.Clear()
        For i = 0 To UBound(gArrayVersioneGenACS)
            cboVersione.Items.Add(gArrayVersioneGenACS(i))
        Next
        Select Case cboTipoApparecchio.SelectedIndex
            Case 0, 1, 3
                cboVersione.IsEnabled = True
            Case 2
                cboVersione.IsEnabled = False
        End Select
        CaricaValoreRendimentoGeneratoreDaCombo()
    End Sub

    Private Sub cboVersione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboVersione.SelectionChanged
        CaricaValoreRendimentoGeneratoreDaCombo()
    End Sub

    ''' <summary>
    ''' On OK the dialog returns three "?mci?"-separated parts: type index, version index and
    ''' efficiency in hundredths, so 77 shows as 0.77 with two decimals. The type must be set before
    ''' the version, because the type handler clears the version. The efficiency is written last,
    ''' replacing the value the handlers just computed.
    ''' </summary>
    Private Sub btnProspetto35_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto35.Click
        Dim frmP As New frmProspettoNew
        frmP.NomeFile = "11300-2_Prospetto_35.htm"
        frmP.dimensionaFrm()
        Dim res As Nullable(Of Boolean) = frmP.ShowDialog()
        '---Caso di una scelta
        If res.HasValue AndAlso res.Value Then
            Dim pIn() As String = frmP.ValoreP.Split({"?mci?"}, StringSplitOptions.None)
            cboTipoApparecchio.SelectedIndex = CInt(LoadNum(pIn(0)))
            cboVersione.SelectedIndex = CInt(LoadNum(pIn(1)))
            txtACSEtaGn.Text = (LoadNum(pIn(2)) / 100).ToString("N02")
        End If
    End Sub
    ''' <summary>
    ''' Digits pass through. A typed '.' or ',' is replaced at the selection by separatoreDecimale
    ''' and the caret moves after it. Every other character, including a minus sign, is rejected.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim sender2 = DirectCast(sender, TextBox)
            sender2.SelectedText = separatoreDecimale
            sender2.CaretIndex = sender2.SelectionStart + sender2.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub
    Private Sub popolaCombo()
        'PopOLO COMBO-----------------------------------------------------------------------------------
        cboUtilizzo.Items.Clear()
        ' The loop bounds are fixed, so gArrayUtilizzoGeneratore needs at least 3 entries and
        ' gArraySottosistemaGenerazioneEdificioRiferimento at least 5.
        For i = 0 To 2
            cboUtilizzo.Items.Add(gArrayUtilizzoGeneratore(i))
        Next
        cboUtilizzo.SelectedIndex = 0

        cboTipoSottosistema.Items.Clear()
        For i = 0 To 4
            cboTipoSottosistema.Items.Add(gArraySottosistemaGenerazioneEdificioRiferimento(i))
        Next
        '--------------------------------------

        cboTipoApparecchio.Items.Clear()
        For i = 0 To UBound(garrayTipoApparecchioGenACS)
            cboTipoApparecchio.Items.Add(garrayTipoApparecchioGenACS(i))
        Next

        '--------------------------------------
        cboVersione.Items.Clear()
        For i = 0 To UBound(gArrayVersioneGenACS)
            cboVersione.Items.Add(gArrayVersioneGenACS(i))
        Next
        '--------------------------------------
        popolaComboVettore(cboVettoreEnergetico)


        '-----------------------------------------------------------------------------------------------
    End Sub
    '-------------------------------------------------------------------------------------------------
    '                                          GESTIONE DATI
    '-------------------------------------------------------------------------------------------------
    Private Sub resettaDati()
        ' Clearing the combos fires their handlers: the energy carrier at -1 shows row 3, and the
        ' type at -1 sets the efficiency to 0,00. The service stays at index 0 and disabled, and
        ' the efficiency box stays read-only, so it only changes through the combos or the dialog.
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = 0
        cboUtilizzo.IsEnabled = False
        cboTipoSottosistema.SelectedIndex = -1
        cboVettoreEnergetico.SelectedIndex = -1
        cboTipoApparecchio.SelectedIndex = -1
        cboVersione.SelectedIndex = -1
        cboVersione.IsEnabled = False
        txtACSEtaGn.Text = "0,00"
        txtACSEtaGn.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Efficiency table by type and version, for example type 1 with version 2 gives "0,75". Type 2
    ''' ignores the version. With no version, or with type 3 and version 1, the text is left as it
    ''' was. The values are literal strings with a comma, whatever the culture.
    ''' </summary>
    Private Sub CaricaValoreRendimentoGeneratoreDaCombo()

        Select Case cboTipoApparecchio.SelectedIndex
            Case 0
                If cboVersione.SelectedIndex <> -1 Then
                    Select Case cboVersione.SelectedIndex
                        Case 0
                            txtACSEtaGn.Text = "0,45"
                        Case 1
                            txtACSEtaGn.Text = "0,77"
                        Case 2
                            txtACSEtaGn.Text = "0,80"
                    End Select
                End If
            Case 1
                If cboVersione.SelectedIndex <> -1 Then
                    Select Case cboVersione.SelectedIndex
                        Case 0
                            txtACSEtaGn.Text = "0,40"
                        Case 1
                            txtACSEtaGn.Text = "0,72"
                        Case 2
                            txtACSEtaGn.Text = "0,75"
                    End Select
                End If
            Case 2
                txtACSEtaGn.Text = "0,75"
            Case 3
                If cboVersione.SelectedIndex <> -1 Then
                    Select Case cboVersione.SelectedIndex
                        Case 0
                            txtACSEtaGn.Text = "0,70"
                        Case 2
                            txtACSEtaGn.Text = "0,90"
                    End Select
                End If
            Case -1
                txtACSEtaGn.Text = "0,00"
        End Select

    End Sub
    ''' <summary>
    ''' An empty node keeps the reset defaults. Codes are stored 1-based, so a Codice of 1 selects
    ''' index 0. The order matters: the carrier goes before the type, because its handler may force
    ''' a type; the type goes before the version, because its handler clears the version; and the
    ''' stored Eta_Gn goes last, replacing the computed value.
    ''' </summary>
    Private Sub caricaDati()
        Dim xD As Chilkat.Xml = xmlGenera
        If xD.NumChildren = 0 Then
            Exit Sub '--esce se il nodo è vuoto!
        End If
        oldDesc = XMLValueFromPath(xD, "Descrizione")
        txtDescrizione.Text = oldDesc
        cboUtilizzo.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xD, "Utilizzo|Codice")) - 1)
        If cboUtilizzo.SelectedIndex = -1 Then
            cboUtilizzo.SelectedIndex = 0
        End If

        cboTipoSottosistema.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xD, "Sottosistema_Generazione_Riferimento|Codice")) - 1)

        Dim xP2 As Chilkat.Xml = xD.FindChild("Vettore_Energetico")
        ' The carrier is matched by its description text, not by code.
        cboVettoreEnergetico.SelectedItem = XMLValueFromPath(xP2, "Tipo_Combustibile|Descrizione")

        Dim xP As Chilkat.Xml = xD.FindChild("Dati_Generali")
        cboTipoApparecchio.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xP, "Tipo_Apparecchio|Codice")) - 1)
        cboVersione.SelectedIndex = CInt(LoadNum(XMLValueFromPath(xP, "Versione_Generatore|Codice")) - 1)
        txtACSEtaGn.Text = LoadNum(XMLValueFromPath(xP, "Eta_Gn")).ToString("N02")

        xP = Nothing
        xD = Nothing
    End Sub
    '----------------------------------------------------------------------------------
    '       SALVATAGGIO GENERATORE ACS
    '-----------------------------------------------------------------------------------
    Private Function ValidateForm() As Boolean
        Dim errore As Boolean = False
        mVariabili.ucMsg.CancellaMessaggi()
        txtDescrizione.Background = Brushes.White
        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)
        cboVettoreEnergetico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVettoreEnergetico.ClearValue(Control.BorderThicknessProperty)
        cboTipoSottosistema.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoSottosistema.ClearValue(Control.BorderThicknessProperty)
        cboTipoApparecchio.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoApparecchio.ClearValue(Control.BorderThicknessProperty)
        cboVersione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVersione.ClearValue(Control.BorderThicknessProperty)

        Dim descrizione As String = Trim(txtDescrizione.Text)                                   '--Descrizione
        If descrizione = "" Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            errore = True
        End If
        ' Only the untrimmed text is compared with oldDesc, but the trimmed text is what is
        ' checked for uniqueness, excluding this node's guid.
        If oldDesc <> txtDescrizione.Text AndAlso (Not xml_check_descrizioneGenerazione(descrizione, xmlGenera.GetAttrValue("guid"))) Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
            txtDescrizione.Background = Brushes.Salmon
            errore = True
        End If
        If cboUtilizzo.SelectedIndex = -1 Then    'Servizio
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            errore = True
        End If
        If cboVettoreEnergetico.SelectedIndex = -1 Then    'Vettore energetico
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Vettore energetico!")
            cboVettoreEnergetico.BorderBrush = Brushes.Salmon
            cboVettoreEnergetico.BorderThickness = New Thickness(4)
            errore = True
        End If

        If grdDati.RowDefinitions(3).Height = GridLength.Auto AndAlso cboTipoSottosistema.SelectedIndex < 0 Then    'Sottosistema di generazione edificio di riferimento
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Sottosistema di generazione edificio di riferimento!")
            cboTipoSottosistema.BorderBrush = Brushes.Salmon
            cboTipoSottosistema.BorderThickness = New Thickness(4)
            errore = True
        End If
        If cboTipoApparecchio.SelectedIndex < 0 Then   'Tipo apparecchio
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare il Tipo di apparecchio!")
            cboTipoApparecchio.BorderBrush = Brushes.Salmon
            cboTipoApparecchio.BorderThickness = New Thickness(4)
            errore = True
        End If
        ' The carrier check runs only when no earlier error was found. It looks the carrier up by
        ' Descrizione text, unlike the handler, which uses the index as id. Type 2 is accepted
        ' only when id192 is "0".
        If Not errore Then
            CaricaValoreRendimentoGeneratoreDaCombo()
            '--controllo scelta vettore energetico----------------
            If cboTipoApparecchio.SelectedIndex = 2 Then
                Dim id192 As String = mFunctionXml.xmlVettoriEnergeticiProgetto.SearchForContent(mFunctionXml.xmlVettoriEnergeticiProgetto, "Descrizione", cboVettoreEnergetico.Text).GetParent.FindChild("id192").Content
                If id192 <> "0" Then
                    mVariabili.ucMsg.NuovoMessaggio(0, "Tipo di apparecchio non compatibile con vettore energetico!")
                    cboTipoApparecchio.BorderBrush = Brushes.Salmon
                    cboTipoApparecchio.BorderThickness = New Thickness(4)
                    errore = True
                End If
            End If
            '-----------------------------------------------------
        End If
        ' Type 2 needs no version. Every other type, or no type, does.
        If cboTipoApparecchio.SelectedIndex <> 2 AndAlso cboVersione.SelectedIndex = -1 Then  ' Versione
            mVariabili.ucMsg.NuovoMessaggio(0, "Indicare la Versione!")
            cboVersione.BorderBrush = Brushes.Salmon
            cboVersione.BorderThickness = New Thickness(4)
            errore = True
        End If
        ' When valid, the efficiency is recomputed, so the saved Eta_Gn comes from the table for
        ' the current combos. This replaces a dialog value, except where the table has no entry.
        If Not errore Then CaricaValoreRendimentoGeneratoreDaCombo()

        Return errore
    End Function

    ''' <summary>
    ''' NewChild appends, so writing twice into the same node adds a second set of children. Codes
    ''' are written 1-based to match caricaDati. A type 2 with no version stores a version Codice of
    ''' "0".
    ''' </summary>
    Private Sub SalvaXMLScaldacqua(xNodeG As Chilkat.Xml)

        Dim xP As Chilkat.Xml

        xNodeG.NewChild("Descrizione", txtDescrizione.Text)
        xP = xNodeG.NewChild("Utilizzo", Nothing)
        xP.NewChild("Codice", CStr(cboUtilizzo.SelectedIndex + 1))
        xP.NewChild("Descrizione", cboUtilizzo.Text)

        xml_write_xVettoreEnergetico(cboVettoreEnergetico.Text, xNodeG)

        xP = xNodeG.NewChild("Sottosistema_Generazione_Riferimento", Nothing)
        ' Without a subsystem, empty Codice and Descrizione nodes are still written, so the
        ' structure stays the same.
        If cboTipoSottosistema.SelectedIndex > -1 Then
            xP.NewChild("Codice", CStr(cboTipoSottosistema.SelectedIndex + 1))
            xP.NewChild("Descrizione", cboTipoSottosistema.Text)
        Else
            xP.NewChild("Codice", Nothing)
            xP.NewChild("Descrizione", Nothing)
        End If

        xP = xNodeG.NewChild("Dati_Generali", Nothing)
        Dim xc As Chilkat.Xml = xP.NewChild("Tipo_Apparecchio", Nothing)
        xc.NewChild("Codice", CStr(cboTipoApparecchio.SelectedIndex + 1))
        xc.NewChild("Descrizione", cboTipoApparecchio.Text)

        Dim xc2 As Chilkat.Xml = xP.NewChild("Versione_Generatore", Nothing)
        xc2.NewChild("Codice", CStr(cboVersione.SelectedIndex + 1))
        xc2.NewChild("Descrizione", cboVersione.Text)
        xP.NewChild("Eta_Gn", ReplaceComma(txtACSEtaGn.Text))
        xP = Nothing
    End Sub


    ''' <summary>
    ''' Writes only when Applica reports the form valid.
    ''' </summary>
    Public Sub Salva(xmlGen As Chilkat.Xml)
        If Applica() Then
            SalvaXMLScaldacqua(xmlGen)
        End If
    End Sub
    ''' <summary>
    ''' Reverses ValidateForm's result, so True here means no errors.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim errore As Boolean = False
        If Not ValidateForm() Then
            errore = True
        End If
        Return errore
    End Function
    ''' <summary>
    ''' Resets the controls only. xmlGenera is left as it is.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub

End Class
