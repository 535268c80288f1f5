' Drives the general-data panel of a project: it fills the procedure, intervention, level,
' transmittance-limit and title-date choices from xmlTabelle_DM_RequisitiMinimi, restores them
' from the Dati_Generali node of a project XML and writes them back. On load the procedure list is
' filled, Azzera applies defaults and Leggi restores a saved project. Salva validates through
' Applica and Validateform, copies the choices into shared globals and rebuilds Dati_Generali.
' Most stored codes are combo positions plus one. Option Compare Text makes the = and <> string
' tests here, such as the "True" checks, ignore case.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Public Class ucGenerale
    Dim mVerificaQR As Boolean
    ''' <summary>
    ''' True only while Leggi runs. It stops cboProcedura_SelectionChanged from calling
    ''' CaricoProcedura as each control is set, so Leggi can call it once, at a known point.
    ''' </summary>
    Dim bCarica As Boolean

    ''' <summary>
    ''' The order matters. The procedure list must exist before Azzera picks its last item, and
    ''' Azzera's defaults must be in place before Leggi overwrites them with saved values.
    ''' </summary>
    Private Sub ucGenerale_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'gestisco metodo da procedura
        mVariabili.ProceduraDiCalcolo = PROCEDURA_DI_CALCOLO.NAZIONALE
        txtDescrizioneProgetto.MaxLength = 96
        txtSPFmin.MaxLength = 9

        popolaCombo()
        ' bCarica is still False here, so the cboProcedura index set by Azzera runs
        ' CaricoProcedura through the selection handler and fills the dependent combos.
        Azzera()
        chkPrestazioneEnergetica.IsChecked = True

        If xmlProgetto IsNot Nothing Then
            Leggi(xmlProgetto)
        End If
        bCarica = False
    End Sub
#Region "control events"
    ''' <summary>
    ''' Any user change of procedure rebuilds the intervention, transmittance and title-date lists.
    ''' During Leggi the rebuild is left to Leggi's own explicit call.
    ''' </summary>
    Private Sub cboProcedura_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboProcedura.SelectionChanged
        If Not bCarica Then
            CaricoProcedura()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the level list for the chosen procedure and intervention, and toggles grid rows 3
    ''' (level list) and 5 (chkDeroga2 row). Not guarded by bCarica, so it also runs when Leggi or
    ''' CaricoProcedura set the intervention index.
    ''' </summary>
    Private Sub cboTipologiaIntervento_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboTipologiaIntervento.SelectionChanged

        Dim nodeProcedure As Chilkat.Xml
        Dim nodeLivello As Chilkat.Xml

        nodeProcedure = xmlTabelle_DM_RequisitiMinimi.FindChild("Procedure")
        If nodeProcedure IsNot Nothing Then
            ' The procedure is found by matching its id attribute to the combo position. Position
            ' 0 looks for Procedura id="0".
            nodeProcedure = nodeProcedure.SearchForAttribute(nodeProcedure, "Procedura", "id", CStr(cboProcedura.SelectedIndex))
        End If
        If nodeProcedure IsNot Nothing Then           'ho trovato la procedura
            ' The returned child is not kept. The search below starts from nodeProcedure as it
            ' stands after this call.
            nodeProcedure.FindChild2("Interventi")
        End If
        If nodeProcedure IsNot Nothing Then

            ' Intervention ids are one-based. Combo position 4 looks for Intervento id 5.
            nodeProcedure = nodeProcedure.SearchForAttribute(nodeProcedure, "Intervento", "id", cboTipologiaIntervento.SelectedIndex + 1)
        End If

        ' Hiding row 3 also makes Validateform skip the level check, because that check looks at
        ' the row's rendered height. With no selection, xml_write_edificio writes an empty Livello
        ' code.
        If nodeProcedure Is Nothing Then            'qui se non trovato la tipologia intervento e la procedura
            grdGenerale.RowDefinitions(3).Height = New GridLength(0)        'nascondo la riga del listbox

            lstTipologiaIntervento.SelectedIndex = -1
        Else
            grdGenerale.RowDefinitions(3).Height = GridLength.Auto      'mostro la lista
            With lstTipologiaIntervento
                .Items.Clear()
                nodeLivello = nodeProcedure.FindChild("Livello")
                While nodeLivello IsNot Nothing
                    ' Level text in the table holds the two characters \n as line-break markers.
                    ' They become real line breaks for display.
                    .Items.Add(Replace(nodeLivello.Content.TrimEnd, "\n", vbNewLine))
                    nodeLivello = nodeLivello.NextSibling
                End While
                ' The first level is preselected. Leggi sets the saved level afterwards, so this
                ' only matters for a user change.
                .SelectedIndex = 0
            End With
        End If

        grdGenerale.RowDefinitions(5).Height = New GridLength(0)    'nascondo cheked ristrutturazione importante IILIF

        ' Only intervention code 5 (combo position 4) shows the chkDeroga2 row. The same code 5
        ' gates Riqualificazione_Deroga2 in Leggi and xml_write_edificio.
        If cboTipologiaIntervento.SelectedIndex + 1 = 5 Then
            grdGenerale.RowDefinitions(5).Height = GridLength.Auto             'mostro la riga check ristrutturazione importante IILIF
        End If

        nodeLivello = Nothing
        nodeProcedure = Nothing
    End Sub
    Private Sub btnProspettoSPFmin_Click(sender As Object, e As RoutedEventArgs) Handles btnProspettoSPFmin.Click

        Dim r As Boolean?

        Dim m As String()

        Dim frmP = New frmProspettoNew
        frmP.NomeFile = "DM28_SPFmin.htm"
        frmP.dimensionaFrm()
        r = frmP.ShowDialog
        ' A Nullable Boolean that is Nothing counts as False here, so closing the dialog without a
        ' result leaves txtSPFmin unchanged.
        If r Then
            ' ValoreP may carry several values joined by the ?mci? marker. Only the first is used,
            ' formatted with three decimals and group separators, for example 2.8 shown as 2.800.
            m = frmP.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)
            txtSPFmin.Text = LoadNum(m(0)).ToString("N03")
        End If

    End Sub

    Private Sub chkVerificaQR_Checked(sender As Object, e As RoutedEventArgs) Handles chkVerificaQR.Checked
        MostraFER(True)
    End Sub

    Private Sub chkVerificaQR_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkVerificaQR.Unchecked
        MostraFER(False)
    End Sub

    Private Sub chkEdificioQuasiZero_Checked(sender As Object, e As RoutedEventArgs) Handles chkEdificioQuasiZero.Checked
        grdEdificio0.RowDefinitions(1).Height = GridLength.Auto
        grdEdificio0.RowDefinitions(2).Height = GridLength.Auto
        gCalcoloEZero = True
        ' With gCalcoloEZero just set, this branch always runs. It ticks and locks chkVerificaQR,
        ' which fires its Checked handler and so shows the FER rows.
        If gCalcoloEZero Then
            chkVerificaQR.IsChecked = True
            chkVerificaQR.IsEnabled = False
        End If

    End Sub
    Private Sub chkEdificioQuasiZero_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkEdificioQuasiZero.Unchecked
        grdEdificio0.RowDefinitions(1).Height = New GridLength(0)
        grdEdificio0.RowDefinitions(2).Height = New GridLength(0)
        ' Unticking the sub-options here means a later re-check of the near-zero box starts from
        ' both unticked.
        chkEdificioZeroPotenza.IsChecked = False
        chkEdificioZeroPannelli.IsChecked = False
        gCalcoloEZero = False
        ' Unlocks the renewable-share box but leaves its tick as the near-zero choice set it.
        chkVerificaQR.IsEnabled = True
    End Sub


    Private Sub chkAPEConv_Checked(sender As Object, e As RoutedEventArgs) Handles chkAPEConv.Checked
        grdAPEConv.RowDefinitions(1).Height = GridLength.Auto
        grdAPEConv.RowDefinitions(2).Height = GridLength.Auto
        grdAPEConv.RowDefinitions(3).Height = GridLength.Auto
        grdAPEConv.RowDefinitions(4).Height = GridLength.Auto
        grdAPEConv.RowDefinitions(5).Height = GridLength.Auto
        grdAPEConv.RowDefinitions(6).Height = GridLength.Auto
        ' ApeConv runs after the rows are shown so it reads the current checkbox states. The same
        ' call on uncheck resets the sub-options.
        ApeConv()

    End Sub

    Private Sub chkAPEConv_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkAPEConv.Unchecked
        grdAPEConv.RowDefinitions(1).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(2).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(3).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(4).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(5).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(6).Height = New GridLength(0)
        ApeConv()
    End Sub

    ''' <summary>
    ''' Digits pass. For "." or ",", separators already in the text are rewritten to
    ''' separatoreDecimale, and separatoreDecimale is inserted at the caret instead of the typed character.
    ''' Char.IsNumber also accepts non-ASCII numeric characters.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            With CType(sender, TextBox)
                Dim pos As Integer = .SelectionStart
                Dim lung As Integer = .SelectionLength
                ' Only occurrences of the character just typed are rewritten. Typing "," rewrites
                ' existing commas but leaves any periods.
                .Text = Replace(.Text, e.Text, separatoreDecimale)
                ' Assigning Text moves the caret, so the earlier selection is restored first and
                ' then replaced. Example: "12" with the caret at 2 becomes "12" plus
                ' separatoreDecimale, with the caret just after it.
                .Select(pos, lung)
                .SelectedText = separatoreDecimale
                .CaretIndex = pos + separatoreDecimale.Length
            End With
            e.Handled = True

        Else
            e.Handled = True
        End If
    End Sub

    Private Sub GboxApeC_AfterCheck(Checked As Boolean)

    End Sub


#End Region

    ''' <summary>
    ''' Fills the title-date combo from the FER limits of a procedure. A procedure with an id_base
    ''' attribute borrows the scaglioni of that base procedure. The selection is the last scaglione
    ''' marked Default="True", otherwise the last item.
    ''' </summary>
    Private Sub loadComboDataRichiestaTitoloEdilizio(codiceProcedura As String)
        Dim nodeEPBase As Chilkat.Xml
        Dim nodeEP As Chilkat.Xml
        Dim nodeScaglione As Chilkat.Xml
        Dim xmlEpBase As New Chilkat.Xml
        With cboDataRichiestaTitoloEdilizio
            .Items.Clear()
        End With

        ' Called with the integer procedure position, which is matched as text against id_proc.
        nodeEP = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|FER").SearchForAttribute(Nothing, "Procedura", "id_proc", codiceProcedura)
        If nodeEP IsNot Nothing Then
            If nodeEP.HasAttribute("id_base") Then      'libera o basso edificio residenziale
                nodeEPBase = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|FER").SearchForAttribute(Nothing, "Procedura", "id_proc", nodeEP.GetAttrValue("id_base"))
                xmlEpBase = nodeEPBase.FirstChild
            Else
                xmlEpBase = nodeEP.FirstChild                      'libera o basso edificio area tecnica
            End If

            nodeScaglione = XMLPointerToPath(xmlEpBase, "Scaglione")                '   limiti rapporto su superficie disperdente FER
            While nodeScaglione IsNot Nothing
                cboDataRichiestaTitoloEdilizio.Items.Add(nodeScaglione.FindChild("Descrizione").Content)
                ' Each default match overwrites the selection, so with several defaults the last
                ' one wins.
                If LCase(nodeScaglione.GetAttrValue("Default")) = LCase("True") Then

                    cboDataRichiestaTitoloEdilizio.SelectedIndex = cboDataRichiestaTitoloEdilizio.Items.Count - 1
                End If
                nodeScaglione = nodeScaglione.NextSibling
            End While
        End If

        xmlEpBase = Nothing
        ' Fallback when no scaglione is marked default. Three items with no default end up on
        ' position 2.
        If cboDataRichiestaTitoloEdilizio.SelectedIndex = -1 Then
            If cboDataRichiestaTitoloEdilizio.Items.Count > 0 Then
                cboDataRichiestaTitoloEdilizio.SelectedIndex = cboDataRichiestaTitoloEdilizio.Items.Count - 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears the previous highlights and messages, then checks every field without stopping at the
    ''' first error, so all problems are listed together. Focus ends on the last failing control
    ''' that was checked.
    ''' </summary>
    Private Function Validateform() As Boolean
        Dim flgErr As Boolean = False
        Dim spfMinPDC As Single
        mVariabili.ucMsg.CancellaMessaggi()
        txtDescrizioneProgetto.Background = Brushes.White
        cboProcedura.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboProcedura.BorderThickness = New Thickness(1)
        cboTipologiaIntervento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipologiaIntervento.BorderThickness = New Thickness(1)
        cboVerificaU.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboVerificaU.BorderThickness = New Thickness(1)
        lstTipologiaIntervento.Background = Brushes.White
        txtSPFmin.Background = Brushes.White


        If txtDescrizioneProgetto.Text = "" Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire una descrizione per il progetto!")
            txtDescrizioneProgetto.Focus()
            txtDescrizioneProgetto.Background = Brushes.Salmon
            flgErr = True
        End If
        If cboProcedura.SelectedIndex = -1 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la procedura di calcolo!")
            cboProcedura.BorderBrush = Brushes.Salmon
            cboProcedura.BorderThickness = New Thickness(4)
            cboProcedura.Focus()
            flgErr = True
        End If

        If cboTipologiaIntervento.SelectedIndex < 0 Then
            cboTipologiaIntervento.Focus()
            cboTipologiaIntervento.BorderBrush = Brushes.Salmon
            cboTipologiaIntervento.BorderThickness = New Thickness(4)
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la tipologia di intervento!")
            flgErr = True
        Else
            ' Stores the zero-based position. Leggi fills the same variable from the one-based
            ' stored code, and Salva compares it with 3 right after this runs.
            ambitoDiIntervento = cboTipologiaIntervento.SelectedIndex ' Codifica ALLEGATO D
        End If
        ' ActualHeight reflects the row's rendered height, so a level is required only when the
        ' intervention handler has made the list row visible.
        If grdGenerale.RowDefinitions(3).ActualHeight > 0 Then
            If lstTipologiaIntervento.SelectedIndex = -1 Then
                mVariabili.ucMsg.NuovoMessaggio(0, "Inserire la specifica della tipologia di intevento!")
                lstTipologiaIntervento.Focus()
                lstTipologiaIntervento.Background = Brushes.Salmon
                flgErr = True
            End If
        End If

        If cboVerificaU.SelectedIndex < 0 Then
            mVariabili.ucMsg.NuovoMessaggio(0, "Inserire i limiti della verifica trasmittanza!")
            cboVerificaU.Focus()
            cboVerificaU.BorderBrush = Brushes.Salmon
            cboVerificaU.BorderThickness = New Thickness(4)
            flgErr = True
        End If
        spfMinPDC = LoadNum(txtSPFmin.Text)
        ' An SPF outside 1..99 does not set flgErr. The field is highlighted and reset to 2.875
        ' with four decimals, and the save goes on with that value.
        If spfMinPDC < 1 Or spfMinPDC > 99 Then
            txtSPFmin.Background = Brushes.Salmon
            txtSPFmin.Text = Format(2.875, "0.0000")
        End If

        Return Not flgErr
    End Function

    ''' <summary>
    ''' Mirrors chkAPEConv into mAPEConv. Heating is always disabled, so the user cannot change it.
    ''' When unticked, the sub-options reset to heating only. When ticked in the regular version,
    ''' each sub-option is copied into its APEC global.
    ''' </summary>
    Private Sub ApeConv()

        mAPEConv = chkAPEConv.IsChecked
        chkAPEConvRiscaldamento.IsEnabled = False
        If Not chkAPEConv.IsChecked Then
            chkAPEConvRiscaldamento.IsChecked = True
            chkAPEConvAcs.IsChecked = False
            chkAPEConvRaffrescamento.IsChecked = False
            chkAPEConvVentilazione.IsChecked = False
            chkAPEConvIlluminazione.IsChecked = False
            chkAPEConvTrasporto.IsChecked = False

            Exit Sub
        Else
            If regularPROVersion Then
                APECH = IIf(chkAPEConvRiscaldamento.IsChecked, True, False)
                APECW = IIf(chkAPEConvAcs.IsChecked, True, False)
                APECC = IIf(chkAPEConvRaffrescamento.IsChecked, True, False)
                APECV = IIf(chkAPEConvVentilazione.IsChecked, True, False)
                APECT = IIf(chkAPEConvTrasporto.IsChecked, True, False)
                APECL = IIf(chkAPEConvIlluminazione.IsChecked, True, False)
            End If
        End If

    End Sub
#Region "read write"
    ''' <summary>
    ''' Restores the panel from Dati_Generali. Nothing changes when that node is missing or has no
    ''' children.
    ''' </summary>
    Sub Leggi(xmlP As Chilkat.Xml)
        Dim ndGenerale As Chilkat.Xml
        Dim ndIntervento As Chilkat.Xml
        Dim deroga2IILIF As Boolean
        Dim spfMinPDC As Single
        Dim idSPF As Integer
        bCarica = True
        ndGenerale = xmlP.FindChild("Dati_Generali")
        If ndGenerale IsNot Nothing Then
            If ndGenerale IsNot Nothing AndAlso ndGenerale.NumChildren > 0 Then
                txtDescrizioneProgetto.Text = ndGenerale.GetChildContent("Nome")
                ProceduraDiCalcolo = LoadNum(ndGenerale.FindChild("Calcolo_Prestazione_Energetica|Codice").Content)
                ' Whatever code the file holds, the calculation procedure global ends as
                ' NAZIONALE. Only the combo position follows the stored code.
                ProceduraDiCalcolo = PROCEDURA_DI_CALCOLO.NAZIONALE
                cboProcedura.SelectedIndex = LoadNum(ndGenerale.FindChild("Calcolo_Prestazione_Energetica|Codice").Content)
                ' Called explicitly because bCarica suppressed the selection handler. It must run
                ' before the intervention, transmittance and title-date indexes are set, since it
                ' fills those lists.
                CaricoProcedura()
                ambitoDiIntervento = LoadNum(ndGenerale.FindChild("Ambito_Intervento|Codice").Content)
                If ambitoDiIntervento < 1 Then
                    ambitoDiIntervento = 1
                End If
                If Not regularPROVersion Then
                    ' Outside the regular version every project is treated as code 99, shown as
                    ' combo position 5, which matches what CaricoProcedura forces.
                    ambitoDiIntervento = 99
                End If
                If ambitoDiIntervento = 99 Then     'se sono codificati vecchi edifici sul pro vecchio
                    cboTipologiaIntervento.SelectedIndex = 5
                Else

                    ' Setting this index rebuilds the level list through the intervention handler
                    ' and selects level 0. The stored level is applied on the next line, so the
                    ' order must stay. Example: code 3 gives position 2.
                    cboTipologiaIntervento.SelectedIndex = ambitoDiIntervento - 1
                End If
                lstTipologiaIntervento.SelectedIndex = LoadNum(ndGenerale.FindChild("Livello|Codice").Content) - 1
                If lstTipologiaIntervento.SelectedIndex <> -1 Then
                    lstTipologiaIntervento.ScrollIntoView(lstTipologiaIntervento.Items(lstTipologiaIntervento.SelectedIndex))
                End If

                ' Codes 1 to 3 use Edificio_Riferimento. Salva reaches the same split from the
                ' zero-based position by testing below 3.
                If ambitoDiIntervento <= 3 Then
                    TAG_ED = "Edificio_Riferimento"
                Else
                    TAG_ED = "Edificio_Esistente"
                End If
                idSPF = LoadNum(XMLValueFromPath(ndGenerale, "Livello|Codice"))
                If ambitoDiIntervento = 5 Then
                    deroga2IILIF = XMLValueFromPath(ndGenerale, "Riqualificazione_Deroga2") = "True"
                Else
                    deroga2IILIF = False
                End If

                chkDeroga2.IsChecked = IIf(deroga2IILIF, True, False)

                ' The stored code is position plus one. Id_Procedura_Trasm takes SelectedValue,
                ' which for these plain string items is the selected description.
                cboVerificaU.SelectedIndex = LoadNum(XMLValueFromPath(ndGenerale, "Verifica_Trasmittanza_Termica|Codice")) - 1
                Id_Procedura_Trasm = cboVerificaU.SelectedValue
                ' A string compared with Nothing equals the empty string, so a missing or empty
                ' tag takes the Else branch and leaves the box unticked.
                If ndGenerale.GetChildContent("Edificio_Pubblico") <> Nothing Then
                    chkEdificioPubblico.IsChecked = IIf(ndGenerale.GetChildContent("Edificio_Pubblico") = "True", True, False)
                Else
                    chkEdificioPubblico.IsChecked = False
                End If
                If ndGenerale.GetChildContent("Edificio_Centro_Storico") <> Nothing Then
                    chkEdificioCentroStorico.IsChecked = IIf(ndGenerale.GetChildContent("Edificio_Centro_Storico") = "True", True, False)
                Else
                    chkEdificioCentroStorico.IsChecked = False
                End If
                If ndGenerale.GetChildContent("Edificio_Energia_Quasi_Zero") <> Nothing Then
                    chkEdificioQuasiZero.IsChecked = IIf(ndGenerale.GetChildContent("Edificio_Energia_Quasi_Zero") = "True", True, False)
                Else
                    chkEdificioQuasiZero.IsChecked = False
                End If
                If ndGenerale.GetChildContent("Potenza") <> Nothing Then
                    chkEdificioZeroPotenza.IsChecked = IIf(ndGenerale.GetChildContent("Potenza") = "True", True, False)
                Else
                    chkEdificioZeroPotenza.IsChecked = False
                End If
                If ndGenerale.GetChildContent("Pannelli") <> Nothing Then
                    chkEdificioZeroPannelli.IsChecked = IIf(ndGenerale.GetChildContent("Pannelli") = "True", True, False)
                Else
                    chkEdificioZeroPannelli.IsChecked = False
                End If

                Dim apeConvIncluso As Boolean

                If regularPROVersion Then
                    ' Two stored forms are accepted: "True"/"False" as the tag's own text, or an
                    ' Incluso child. xml_write_edificio writes the Incluso form, whose own text is
                    ' empty, so that case falls through to the ElseIf.
                    If ndGenerale.HasChildWithTag("ApeConvenzionale") Then
                        apeConvIncluso = False
                        If ndGenerale.GetChildContent("ApeConvenzionale") <> Nothing Then
                            apeConvIncluso = IIf(ndGenerale.GetChildContent("ApeConvenzionale") = "True", True, False)
                        ElseIf XMLValueFromPath(ndGenerale, "ApeConvenzionale|Incluso") <> Nothing Then
                            apeConvIncluso = IIf(XMLValueFromPath(ndGenerale, "ApeConvenzionale|Incluso") = "True", True, False)
                        End If


                        If apeConvIncluso Then
                            ' Ticking here fires chkAPEConv_Checked, and ApeConv copies the
                            ' sub-options before they are loaded. The APEC globals are copied
                            ' again below once the boxes hold the saved values.
                            chkAPEConv.IsChecked = True
                            ndIntervento = ndGenerale.GetChildWithTag("ApeConvenzionale")
                            chkAPEConvRiscaldamento.IsChecked = IIf(XMLValueFromPath(ndIntervento, "Riscaldamento") = "True", True, False)
                            chkAPEConvAcs.IsChecked = IIf(XMLValueFromPath(ndIntervento, "Acqua_Calda_Sanitaria") = "True", True, False)
                            chkAPEConvRaffrescamento.IsChecked = IIf(XMLValueFromPath(ndIntervento, "Raffrescamento") = "True", True, False)
                            chkAPEConvVentilazione.IsChecked = IIf(XMLValueFromPath(ndIntervento, "Ventilazione") = "True", True, False)
                            chkAPEConvIlluminazione.IsChecked = IIf(XMLValueFromPath(ndIntervento, "Illuminazione") = "True", True, False)
                            chkAPEConvTrasporto.IsChecked = IIf(XMLValueFromPath(ndIntervento, "Trasporto") = "True", True, False)
                            APECH = IIf(chkAPEConvRiscaldamento.IsChecked, True, False)
                            APECW = IIf(chkAPEConvAcs.IsChecked, True, False)
                            APECC = IIf(chkAPEConvRaffrescamento.IsChecked, True, False)
                            APECV = IIf(chkAPEConvVentilazione.IsChecked, True, False)
                            APECT = IIf(chkAPEConvTrasporto.IsChecked, True, False)
                            APECL = IIf(chkAPEConvIlluminazione.IsChecked, True, False)
                        Else
                            chkAPEConv.IsChecked = False
                        End If
                    End If
                End If
                ' Setting the box fires its handler, which shows or hides the FER rows. The
                ' title-date index is restored only when the check is on, using code minus one.
                chkVerificaQR.IsChecked = IIf(XMLValueFromPath(ndGenerale, "Quota_Rinnovabile|Verifica") = "True", True, False)
                If chkVerificaQR.IsChecked Then
                    cboDataRichiestaTitoloEdilizio.SelectedIndex = LoadNum(XMLValueFromPath(ndGenerale, "Quota_Rinnovabile|Codice")) - 1
                End If
                spfMinPDC = 0
                ' Data-origin codes 1 and 3 select fixed SPF values. Any other code uses the
                ' stored SPF_MIN_PDC_DM28. Four decimals are shown, so 2.527 appears as 2.5270
                ' with the culture's separator.
                Select Case LoadNum(XMLValueFromPath(ndGenerale, "Rendimento_Trasformazione_SPF|Origine_Dei_Dati|Codice"))
                    Case 1
                        spfMinPDC = 2.875
                    Case 3
                        spfMinPDC = 2.527
                    Case Else
                        spfMinPDC = LoadNum(XMLValueFromPath(ndGenerale, "SPF_MIN_PDC_DM28"))
                End Select

                txtSPFmin.Text = Format(spfMinPDC, "0.0000")
                If regularPROVersion Then
                    ' Restores the module checkboxes and mirrors them into the gCalcolo globals. A
                    ' missing Metodo_Dinamico tag means the dynamic method is off.
                    ndIntervento = ndGenerale.FindChild("Moduli_Attivi")
                    If ndIntervento IsNot Nothing Then
                        chkPrestazioneEnergetica.IsChecked = IIf(ndIntervento.GetChildContent("Prestazione_Energetica") = "True", True, False)
                        chkPotenzaInvernale.IsChecked = IIf(ndIntervento.GetChildContent("Progetto_Invernale") = "True", True, False)
                        chkPotenzaEstiva.IsChecked = IIf(ndIntervento.GetChildContent("Progetto_Estivo") = "True", True, False)
                        If ndIntervento.HasChildWithTag("Metodo_Dinamico") Then
                            chkMetodoDinamico.IsChecked = IIf(ndIntervento.GetChildContent("Metodo_Dinamico") = "True", True, False)
                        Else
                            chkMetodoDinamico.IsChecked = False
                        End If
                        gCalcoloInvernale = chkPotenzaInvernale.IsChecked
                        gCalcoloEstivo = chkPotenzaEstiva.IsChecked
                        gCalcoloDinamico = chkMetodoDinamico.IsChecked

                    End If
                End If

            End If
        End If

        ndIntervento = Nothing
        ndGenerale = Nothing
        bCarica = False
    End Sub
    ''' <summary>
    ''' Lists only procedures with Active and ListEP both "True". Because other code looks up a
    ''' procedure by id equal to its combo position, the listed procedures' ids must run 0, 1, 2 in
    ''' document order for the lookups to match.
    ''' </summary>
    Private Sub popolaCombo()
        Dim nodeProcedura As Chilkat.Xml
        Dim nodo As Chilkat.Xml

        nodo = New Chilkat.Xml

        cboProcedura.Items.Clear()
        nodeProcedura = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Procedure|Procedura")

        While nodeProcedura IsNot Nothing
            If (nodeProcedura.GetAttrValue("Active") = "True") And (nodeProcedura.GetAttrValue("ListEP") = "True") Then
                cboProcedura.Items.Add(nodeProcedura.GetAttrValue("Descrizione"))
            End If
            nodeProcedura = nodeProcedura.NextSibling
        End While
        nodeProcedura = Nothing
    End Sub

    ''' <summary>
    ''' Refills the intervention list, the transmittance limits (selecting the second entry whenever
    ''' any exist) and the title-date combo for the selected procedure. Nothing happens without a
    ''' procedure selection.
    ''' </summary>
    Private Sub CaricoProcedura()
        Dim nodeProcedure As Chilkat.Xml
        Dim nodeTipologia As Chilkat.Xml
        Dim nodeLimiti As Chilkat.Xml

        nodeTipologia = New Chilkat.Xml
        If cboProcedura.SelectedIndex >= 0 Then
            nodeProcedure = xmlTabelle_DM_RequisitiMinimi.FindChild("Procedure")
            If nodeProcedure IsNot Nothing Then
                nodeProcedure = nodeProcedure.SearchForAttribute(nodeProcedure, "Procedura", "id", cboProcedura.SelectedIndex)
            End If
            cboTipologiaIntervento.Items.Clear()
            nodeTipologia = XMLPointerToPath(nodeProcedure, "Interventi|Intervento")

            While nodeTipologia IsNot Nothing

                cboTipologiaIntervento.Items.Add(nodeTipologia.GetAttrValue("Descrizione"))
                nodeTipologia = nodeTipologia.NextSibling
            End While

            cboVerificaU.Items.Clear()
            With cboVerificaU
                nodeLimiti = XMLPointerToPath(nodeProcedure, "Limiti|Scaglione")

                While nodeLimiti IsNot Nothing

                    cboVerificaU.Items.Add(nodeLimiti.GetAttrValue("Descrizione"))
                    nodeLimiti = nodeLimiti.NextSibling
                End While
                If cboVerificaU.Items.Count > 0 Then
                    cboVerificaU.SelectedIndex = 1
                End If

                loadComboDataRichiestaTitoloEdilizio(cboProcedura.SelectedIndex)

            End With
            ' Outside the regular version the intervention is fixed at position 5 and locked, with
            ' ambitoDiIntervento set to 99.
            If regularPROVersion = False Then
                cboTipologiaIntervento.SelectedIndex = 5
                cboTipologiaIntervento.IsEnabled = False
                ambitoDiIntervento = 99
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds Dati_Generali from the controls. Existing children are removed and written again in
    ''' a fixed order; fotoEdificio is the one child carried over.
    ''' </summary>
    Sub xml_write_edificio(xmlP As Chilkat.Xml)
        Dim nodeDatiGenerali As Chilkat.Xml

        Dim nodeX As Chilkat.Xml
        Dim deroga2IILIF As Boolean
        Dim nodoQuotaRinnovabili As Chilkat.Xml
        Dim flagPerEdificiNC As Boolean?
        Dim vQR As Boolean


        'scrive il tag Dati_Generali
        nodeDatiGenerali = XMLPointerToPath(xmlP, "Dati_Generali")
        If nodeDatiGenerali IsNot Nothing Then
            ' The photo child is saved before RemoveAllChildren and reattached after the rebuild,
            ' so it survives the rewrite.
            xmlImmagineEdificio = nodeDatiGenerali.FindChild("fotoEdificio")
            nodeDatiGenerali.RemoveAllChildren()
        Else
            nodeDatiGenerali = xmlP.NewChild("Dati_Generali", Nothing)
        End If


        With nodeDatiGenerali
            .NewChild("Nome", txtDescrizioneProgetto.Text)
            nodeX = .NewChild("Calcolo_Prestazione_Energetica", Nothing)
            nodeX.NewChild("Codice", cboProcedura.SelectedIndex)
            nodeX.NewChild("Descrizione", cboProcedura.Text)
            ' Level data is written only when an intervention is chosen. An empty level selection
            ' gives empty Codice and Descrizione tags.
            If cboTipologiaIntervento.SelectedIndex > -1 Then    'rimetto il +1 così come è la codifica dell'allegato D di scelta livello di prestazione
                nodeX = .NewChild("Ambito_Intervento", Nothing)

                nodeX.NewChild("Codice", cboTipologiaIntervento.SelectedIndex + 1)  'aggiungo uno perchè nelle combo inzio da 0 nel DM è su 1
                nodeX.NewChild("Descrizione", cboTipologiaIntervento.Text)
                nodeX = .NewChild("Livello", Nothing)
                If lstTipologiaIntervento.SelectedIndex = -1 Then
                    nodeX.NewChild("Codice", Nothing)
                    nodeX.NewChild("Descrizione", Nothing)
                Else
                    'qui non metto -1 perchè il livello intervento al codice 1. E' associato allo 0 nella listbox
                    nodeX.NewChild("Codice", LoadNum(lstTipologiaIntervento.SelectedIndex) + 1)
                    nodeX.NewChild("Descrizione", lstTipologiaIntervento.SelectedValue)
                End If
            End If

            nodeX = .NewChild("Verifica_Trasmittanza_Termica", Nothing)
            If cboVerificaU.SelectedIndex = -1 Then
                ' With no selection the code is written as -1. Otherwise the code is position plus
                ' one.
                nodeX.NewChild("Codice", cboVerificaU.SelectedIndex)
                nodeX.NewChild("Descrizione", Nothing)
            Else
                nodeX.NewChild("Codice", cboVerificaU.SelectedIndex + 1)
                nodeX.NewChild("Descrizione", cboVerificaU.Text)
                Id_Procedura_Trasm = cboVerificaU.SelectedValue
            End If

            deroga2IILIF = False
            If cboTipologiaIntervento.SelectedIndex >= 0 Then
                ' The deroga flag is kept only for intervention code 5. For any other intervention
                ' it is written as False even if the box is ticked.
                If cboTipologiaIntervento.SelectedIndex + 1 = 5 Then deroga2IILIF = IIf(chkDeroga2.IsChecked, "True", "False")
            End If
            nodeX = .NewChild("Riqualificazione_Deroga2", IIf(deroga2IILIF, "True", "False"))
            nodeX = .NewChild("Edificio_Pubblico", IIf(chkEdificioPubblico.IsChecked, "True", "False"))
            nodeX = .NewChild("Edificio_Centro_Storico", IIf(chkEdificioCentroStorico.IsChecked, "True", "False"))
            nodeX = .NewChild("Edificio_Energia_Quasi_Zero", IIf(chkEdificioQuasiZero.IsChecked, "True", "False"))
            nodeX = .NewChild("Potenza", IIf(chkEdificioZeroPotenza.IsChecked, "True", "False"))
            nodeX = .NewChild("Pannelli", IIf(chkEdificioZeroPannelli.IsChecked, "True", "False"))

            ' Newer projects store the flag as the Incluso child, with the tag's own text left
            ' empty. Leggi reads both this form and flag text stored directly in the tag.
            nodeX = .NewChild("ApeConvenzionale", "")      'Produce un tag vuoto
            nodeX.NewChild("Incluso", IIf(chkAPEConv.IsChecked, "True", "False"))

            nodeX.NewChild("Riscaldamento", IIf(chkAPEConvRiscaldamento.IsChecked, "True", "False"))
            nodeX.NewChild("Acqua_Calda_Sanitaria", IIf(chkAPEConvAcs.IsChecked, "True", "False"))
            nodeX.NewChild("Raffrescamento", IIf(chkAPEConvRaffrescamento.IsChecked, "True", "False"))
            nodeX.NewChild("Ventilazione", IIf(chkAPEConvVentilazione.IsChecked, "True", "False"))
            nodeX.NewChild("Illuminazione", IIf(chkAPEConvIlluminazione.IsChecked, "True", "False"))
            nodeX.NewChild("Trasporto", IIf(chkAPEConvTrasporto.IsChecked, "True", "False"))


            'scrive il flag della verifica delle quote rinnovabili 
            nodoQuotaRinnovabili = .NewChild("Quota_Rinnovabile", Nothing)
            vQR = IIf(chkVerificaQR.IsChecked, True, False)
            ' In the regular version this flag is cleared, so the user's choice is written as is.
            ' Otherwise the check is forced off unless the near-zero box is ticked. Example:
            ' non-regular, near-zero unticked, check ticked gives Verifica False.
            flagPerEdificiNC = Not chkEdificioQuasiZero.IsChecked
            If regularPROVersion Then
                flagPerEdificiNC = False
            End If
            If flagPerEdificiNC Then
                vQR = False
            End If
            nodoQuotaRinnovabili.NewChild("Verifica", IIf(vQR, "True", "False"))
            If vQR Then
                nodoQuotaRinnovabili.NewChild("Codice", cboDataRichiestaTitoloEdilizio.SelectedIndex + 1)
                nodoQuotaRinnovabili.NewChild("Descrizione", cboDataRichiestaTitoloEdilizio.Text)
            Else
                nodoQuotaRinnovabili.NewChild("Codice", Nothing)
                nodoQuotaRinnovabili.NewChild("Descrizione", Nothing)
            End If
            .NewChild("SPF_MIN_PDC_DM28", ReplaceComma(txtSPFmin.Text))
            nodeX = .NewChild("Moduli_Attivi", Nothing)
            ' The non-regular version always writes the same fixed module set and no
            ' Metodo_Dinamico tag.
            If Not regularPROVersion Then
                nodeX.NewChild("Prestazione_Energetica", "True")
                nodeX.NewChild("Progetto_Invernale", "False")
                nodeX.NewChild("Progetto_Estivo", "False")
            Else
                'scrive la lista modelli attivi nel DOM x leggerla con l'XSLT
                nodeX.NewChild("Prestazione_Energetica", IIf(chkPrestazioneEnergetica.IsChecked, "True", "False"))
                nodeX.NewChild("Progetto_Invernale", IIf(chkPotenzaInvernale.IsChecked, "True", "False"))
                nodeX.NewChild("Progetto_Estivo", IIf(chkPotenzaEstiva.IsChecked, "True", "False"))
                nodeX.NewChild("Metodo_Dinamico", IIf(chkMetodoDinamico.IsChecked, "True", "False"))
                gCalcoloInvernale = chkPotenzaInvernale.IsChecked
                gCalcoloEstivo = chkPotenzaEstiva.IsChecked
                gCalcoloDinamico = chkMetodoDinamico.IsChecked

            End If

        End With
        ' Reattaches the photo node that was saved before the children were cleared.
        nodeDatiGenerali.AddChildTree(xmlImmagineEdificio)

        xmlImmagineEdificio = nodeDatiGenerali.FindChild("fotoEdificio")        'questo per non perdere immagine edificio su partenza di nuovo progetto

        nodeDatiGenerali = Nothing
    End Sub
#End Region
    Private Sub MostraFER(mostra As Boolean)


        If mostra Then
            ' Fixed pixel heights here, where other sections use Auto, so the FER rows keep a set
            ' size when shown.
            grdFER.RowDefinitions(1).Height = New GridLength(32)
            grdFER.RowDefinitions(2).Height = New GridLength(35)
        Else
            grdFER.RowDefinitions(1).Height = New GridLength(0)
            grdFER.RowDefinitions(2).Height = New GridLength(0)
        End If
    End Sub

    ''' <summary>
    ''' Resets the panel and the shared gCalcolo flags to new-project defaults. The procedure list
    ''' must already be filled, because the last procedure is selected and its dependent lists are
    ''' loaded from it.
    ''' </summary>
    Public Sub Azzera()
        gCalcoloPE = True   'il default è il calcolo prestazione energetica
        gCalcoloInvernale = False
        gCalcoloEstivo = False
        gCalcoloDinamico = False
        mVerificaQR = True  'il default è la verifica su quota rinnovabili

        If Not regularPROVersion Then
            gCalcoloInvernale = False
            gCalcoloEstivo = False
            mVerificaQR = False
        End If

        txtDescrizioneProgetto.Text = ""
        ' The last listed procedure is the default. When called from the Loaded handler, this
        ' selection fills the intervention and transmittance lists through the handler.
        cboProcedura.SelectedIndex = cboProcedura.Items.Count - 1
        If regularPROVersion Then
            cboTipologiaIntervento.SelectedIndex = -1
        End If

        lstTipologiaIntervento.SelectedIndex = -1
        cboVerificaU.SelectedIndex = 1


        chkDeroga2.IsChecked = False
        chkEdificioPubblico.IsChecked = False
        chkEdificioCentroStorico.IsChecked = False

        chkPrestazioneEnergetica.IsChecked = True
        chkPrestazioneEnergetica.IsEnabled = False
        chkEdificioQuasiZero.IsChecked = False
        chkAPEConv.IsChecked = False
        chkPotenzaInvernale.IsChecked = False
        chkPotenzaEstiva.IsChecked = False

        chkMetodoDinamico.IsChecked = False

        ' Unchecked fires only if the box was ticked, so MostraFER is also called directly to hide
        ' the FER rows in every case.
        chkVerificaQR.IsChecked = False
        MostraFER(False)        'nascondo la sezione FER

        cboDataRichiestaTitoloEdilizio.SelectedIndex = 2

        ' Formats to 2.8750, the same SPF shown for data-origin code 1 in Leggi.
        txtSPFmin.Text = Format(2.8749999999999996, "0.0000")

        chkAPEConvAcs.IsChecked = False
        chkAPEConvRaffrescamento.IsChecked = False
        chkAPEConvVentilazione.IsChecked = False
        chkAPEConvIlluminazione.IsChecked = False
        chkAPEConvTrasporto.IsChecked = False
        grdGenerale.RowDefinitions(5).Height = New GridLength(0)    'nascondo il check ristrutturazione IILIF
        'gestisco visibilità flag solo se PRO vecchio /vecchio con scenari / regolare
        If regularPROVersion Then
            grdDefaultPRO.RowDefinitions(1).Height = GridLength.Auto
            grdDefaultPRO.RowDefinitions(2).Height = GridLength.Auto
            gboxAPEConv.Visibility = Visibility.Visible
            chkVerificaQR.Visibility = Visibility.Visible
            GBoxFer.Visibility = Visibility.Visible
        Else
            grdDefaultPRO.RowDefinitions(1).Height = New GridLength(0)
            grdDefaultPRO.RowDefinitions(2).Height = New GridLength(0)
            gboxAPEConv.Visibility = Visibility.Collapsed
            chkVerificaQR.Visibility = Visibility.Collapsed
            GBoxFer.Visibility = Visibility.Collapsed
        End If


        grdEdificio0.RowDefinitions(1).Height = New GridLength(0)
        grdEdificio0.RowDefinitions(2).Height = New GridLength(0)

        grdAPEConv.RowDefinitions(1).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(2).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(3).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(4).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(5).Height = New GridLength(0)
        grdAPEConv.RowDefinitions(6).Height = New GridLength(0)
    End Sub

    ''' <summary>
    ''' Returns the validation result. Validation replaces the message list and may reset an
    ''' out-of-range SPF field before the result is returned.
    ''' </summary>
    Public Function Applica() As Boolean
        If Not Validateform() Then
            Applica = False
        Else
            Applica = True
        End If
    End Function

    ''' <summary>
    ''' Saves only after validation passes. The APEC, near-zero and dynamic-method globals are then
    ''' taken from the checkboxes whatever the version.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            APECH = IIf(chkAPEConvRiscaldamento.IsChecked, True, False)
            APECW = IIf(chkAPEConvAcs.IsChecked, True, False)
            APECC = IIf(chkAPEConvRaffrescamento.IsChecked, True, False)
            APECV = IIf(chkAPEConvVentilazione.IsChecked, True, False)
            APECT = IIf(chkAPEConvTrasporto.IsChecked, True, False)
            APECL = IIf(chkAPEConvIlluminazione.IsChecked, True, False)
            gCalcoloEZero = IIf(chkEdificioQuasiZero.IsChecked, True, False)
            gCalcoloDinamico = IIf(chkMetodoDinamico.IsChecked, True, False)
            ' ambitoDiIntervento here is the zero-based position set by Validateform. Positions 0
            ' to 2 (codes 1 to 3) select Edificio_Riferimento, which matches Leggi's one-based
            ' test of 3 or less.
            If ambitoDiIntervento < 3 Then
                TAG_ED = "Edificio_Riferimento"
            Else
                TAG_ED = "Edificio_Esistente"
            End If
            ' Writes into the shared xmlProgetto document. The success message uses type 2, while
            ' the validation errors use type 0.
            xml_write_edificio(xmlProgetto)
            'inserisce le informazioni per il messaggio
            mVariabili.ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

End Class
