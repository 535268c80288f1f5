Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports IXDEZA.My.Enumeration

''' <summary>
''' Editor for the Ventilazione node of a zone or of a room. The caller sets xmlElemento and
''' Ventilazione_Locale before the control loads. Data is read on Loaded and written by Salva.
''' </summary>
Public Class ucVentilazione

#Region "Dichiarazioni"

    ''' <summary>
    ''' A single Run is shared by every label rebuild. An inline can belong to only one collection,
    ''' so Inlines.Clear must always come before it is added again.
    ''' </summary>
    Dim runPortata As New Run() With {.BaselineAlignment = BaselineAlignment.Superscript, .FontSize = 9, .Text = "-3"}

    ''' <summary>
    ''' Label prefixes; the superscript run and " m³/s per persona]:" complete them.
    ''' </summary>
    Private Const PortataEsterna As String = "Portata aria esterna, Qop [10"
    ''' <summary>
    ''' `PortataEsternaEff` replaces `PortataEsterna` only in `cmbAmbiente_SelectionChanged`. Both
    ''' prefixes end with "[10", so the shared raised "-3" run and the " m³/s per persona]:" tail
    ''' follow them directly to form one label.
    ''' </summary>
    Private Const PortataEsternaEff As String = "Portata aria esterna effettiva, Qope [10"

    ''' <summary>
    ''' xmlElemento is the element being edited and written to. xmlelz is the element read from:
    ''' xmlElemento for a zone, or xmlzona when a room takes its zone's ventilation.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' `xmlelz` has no initial value. It stays Nothing until a caller, `ucZonaVentilazione_Loaded`,
    ''' `Inizializza` or `leggiVentilazione` assigns it, so reading it before the control loads
    ''' gives Nothing.
    ''' </summary>
    Public xmlelz As Chilkat.Xml

    ''' <summary>
    ''' True when editing a room: it shows the custom ventilation checkbox and the Area row.
    ''' </summary>
    Public Ventilazione_Locale As Boolean
    ''' <summary>
    ''' `leggiVentilazione` fills these four Singles from Qve, Qve_Des, Qve_Extra and Hveadj, and
    ''' `SalvaXmlVentilazione` writes them back. Because they are Public, whatever a caller stores
    ''' in them before `Salva` is what gets saved.
    ''' </summary>
    Public Qve As Single
    Public QveDes As Single
    Public QveExtra As Single
    Public hveadj As Single
#End Region

#Region "Initialized"

    ''' <summary>
    ''' Inizializza must run first: it fills the combos, resets the fields and, for a room, chooses
    ''' xmlelz.
    ''' </summary>
    Private Sub ucZonaVentilazione_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' The dynamic-calculation tab is hidden first and shown only when `gCalcoloDinamico` is
        ' set. Each Loaded therefore recomputes its visibility from the global flag instead of
        ' keeping the state from an earlier load.
        tabDinamico.Visibility = Visibility.Hidden
        If gCalcoloDinamico Then
            tabDinamico.Visibility = Visibility.Visible
        End If
        Inizializza()

        ' For a zone, the element edited is also the element read. For a room, the choice of
        ' `xmlelz` made inside `Inizializza` is left in place, because this assignment is skipped.
        If Not Ventilazione_Locale Then
            xmlelz = xmlElemento
        End If

        ' ZonaNC is evaluated on `xmlelz`, so when a room reads its zone's data the test is made
        ' on the zone. The handlers call `SiamoInZonaNC` on `xmlElemento` instead.
        leggiVentilazione(SiamoInZonaNC(xmlelz), RecuperaTipoVentilazione())

    End Sub

    ''' <summary>
    ''' A new use rebuilds both the ambiente list and the origin list. Clearing a list raises its
    ''' SelectionChanged with no selection before the new items arrive. Use 11 has no ambiente list.
    ''' </summary>
    Private Sub cmbDestinazioneUso_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbDestinazioneUso.SelectionChanged

        ' `Items.Clear` further down drops the selection to -1, so the origin index is captured
        ' first and restored once both the origin and the ambiente lists have been rebuilt for the
        ' new use.
        Dim OrigineDatoSelected As Integer = cmbOrigineDatoQve.SelectedIndex

        cmbAmbiente.Items.Clear()
        cmbAmbiente.IsEnabled = True
        cmbAmbiente.Visibility = Visibility.Visible
        ' Row 4 of the reference grid holds the Area field. This handler only collapses it. It
        ' reappears for a room only when `cmbOrigineDatoQve_SelectionChanged` or
        ' `cmbAmbiente_SelectionChanged` next runs and sets it back to Auto.
        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
        txtArea.IsEnabled = False
        resetTxtRisultati()

        ' When an origin was selected, clearing the list raises its SelectionChanged with index
        ' -1. That handler therefore runs once here with nothing chosen, applying only its common
        ' opening defaults.
        cmbOrigineDatoQve.Items.Clear()
        With cmbOrigineDatoQve
            ' Any index other than 0 (natural), including -1, gets the Prospetti list.
            If cmbTipoVentilazione.SelectedIndex <> 0 Then

                For i As Integer = 0 To UBound(garrayOrigineDatoQveProspetti)
                    .Items.Add(garrayOrigineDatoQveProspetti(i))
                Next

            Else
                For i As Integer = 0 To UBound(garrayOrigineDatoQveUniTS)
                    .Items.Add(garrayOrigineDatoQveUniTS(i))
                Next

            End If

        End With

        With cmbAmbiente
            ' Each branch loads one global array into `cmbAmbiente`. Use 11, no use (-1) and any
            ' index without a case leave the list empty, and `leggiVentilazione` then skips
            ' restoring the ambiente because the list has no items.
            Select Case cmbDestinazioneUso.SelectedIndex
                ' Uses 0, 1 and 13 share the residential list. For natural ventilation the origin
                ' list is reloaded with the same UniTS items chosen above, so the restore below
                ' indexes that list.
                Case 0, 1, 13 'residenziale
                    For i As Integer = 0 To UBound(garrayResidenze)
                        .Items.Add(garrayResidenze(i))
                    Next

                    If cmbTipoVentilazione.SelectedIndex = 0 Then
                        cmbOrigineDatoQve.Items.Clear()

                        With cmbOrigineDatoQve
                            For i As Integer = 0 To UBound(garrayOrigineDatoQveUniTS)
                                .Items.Add(garrayOrigineDatoQveUniTS(i))
                            Next
                        End With
                    End If

                Case 2 'albergo
                    For i As Integer = 0 To UBound(garrayAlberghi)
                        .Items.Add(garrayAlberghi(i))
                    Next

                Case 3 'uffici
                    For i As Integer = 0 To UBound(garrayUffici)
                        .Items.Add(garrayUffici(i))
                    Next

                Case 4 'ospedale
                    For i As Integer = 0 To UBound(garrayOspedali)
                        .Items.Add(garrayOspedali(i))
                    Next

                Case 5 'Cinema
                    For i As Integer = 0 To UBound(garrayCinema)
                        .Items.Add(garrayCinema(i))
                    Next

                Case 6 'Mostre
                    For i As Integer = 0 To UBound(garrayMostre)
                        .Items.Add(garrayMostre(i))
                    Next

                Case 7 'Bar
                    For i As Integer = 0 To UBound(garrayBar)
                        .Items.Add(garrayBar(i))
                    Next

                Case 8 'AttivitàCommerciali
                    For i As Integer = 0 To UBound(garrayAttivitaCommerciali)
                        .Items.Add(garrayAttivitaCommerciali(i))
                    Next

                Case 9 'Piscine
                    For i As Integer = 0 To UBound(garrayPiscine)
                        .Items.Add(garrayPiscine(i))
                    Next

                Case 10 'Palestre
                    For i As Integer = 0 To UBound(garrayPalestre)
                        .Items.Add(garrayPalestre(i))
                    Next

                Case 12 'Scuole
                    For i As Integer = 0 To UBound(garrayScuole)
                        .Items.Add(garrayScuole(i))
                    Next
            End Select
        End With

        ' Restores the origin chosen before the rebuild. When that index is one past the end of
        ' the new list, the last item is taken.
        If OrigineDatoSelected = cmbOrigineDatoQve.Items.Count Then
            cmbOrigineDatoQve.SelectedIndex = OrigineDatoSelected - 1
        Else
            cmbOrigineDatoQve.SelectedIndex = OrigineDatoSelected
        End If

        ' Uses 11 and -1, and use 13 unless ventilation is natural, force origin 1 and lock the
        ' combo. The same block closes cmbTipoVentilazione_SelectionChanged, so the two must stay
        ' in step.
        If cmbDestinazioneUso.SelectedIndex = 11 Then
            ' Each forced index raises `cmbOrigineDatoQve_SelectionChanged` when it changes the
            ' selection. That handler's layout for origin 1 is therefore applied before this
            ' handler goes on to fve,t and the 12831 list.
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbOrigineDatoQve.IsEnabled = False
        ElseIf cmbDestinazioneUso.SelectedIndex = 13 And cmbTipoVentilazione.SelectedIndex <> 0 Then
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbOrigineDatoQve.IsEnabled = False
        ElseIf cmbDestinazioneUso.SelectedIndex = -1 Then
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbOrigineDatoQve.IsEnabled = False
        Else
            cmbOrigineDatoQve.IsEnabled = True
        End If

        ' cmbAmbiente was just cleared, so the index is -1 and only the use-level values of fve,t
        ' apply. Per-ambiente cases fall to their default.
        FattoreDiCorrezione(cmbDestinazioneUso.SelectedIndex, cmbAmbiente.SelectedIndex)

        ' The 12831 origin list depends on both use and type, so it is rebuilt after every use
        ' change. Its ZonaNC test uses `xmlElemento`, not `xmlelz`.
        Me.AbilitaCombo12831(SiamoInZonaNC(xmlElemento))

    End Sub

    ''' <summary>
    ''' Shows or hides reference and effective rows by type, then reloads the origin list and
    ''' restores the origin, clamped as in the use handler.
    ''' </summary>
    Private Sub cmbTipoVentilazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbTipoVentilazione.SelectionChanged

        ' The origin index is captured before the origin list is cleared further down, for the
        ' same restore-and-clamp step used by the use handler. The rows decided just below are
        ' based on the origin selected at this moment.
        Dim OrigineDatoSelected As Integer = cmbOrigineDatoQve.SelectedIndex

        If cmbTipoVentilazione.SelectedIndex = 0 Then

            ' The reference rows are hidden here only when origin 0 is selected at the moment the
            ' type becomes natural. For any other origin they keep the layout that
            ' `cmbOrigineDatoQve_SelectionChanged` last set.
            If cmbOrigineDatoQve.SelectedIndex = 0 Then
                grdCondRiferimento.RowDefinitions(1).Height = New GridLength(0)

                ' Residential natural ventilation prefills n = 0.30 and fve,t = 0.60, formatted
                ' "N02" in the current culture.
                If cmbDestinazioneUso.SelectedIndex = 0 Or cmbDestinazioneUso.SelectedIndex = 1 Then
                    txtTassoRicambio.Text = (0.3).ToString("N02")
                    txtFvet.Text = (0.6).ToString("N02")
                End If

                grdDatiRiferimento.RowDefinitions(0).Height = New GridLength(0)
                grdDatiRiferimento.RowDefinitions(1).Height = New GridLength(0)
                grdDatiRiferimento.RowDefinitions(2).Height = New GridLength(0)

            End If
        Else
            ' Mechanical, hybrid and no type (-1) all show the ambiente row and the three
            ' reference rows. Showing row 1 of `grdCondRiferimento` also makes `ValidateForm`
            ' require an ambiente.
            grdCondRiferimento.RowDefinitions(1).Height = GridLength.Auto
            grdDatiRiferimento.RowDefinitions(0).Height = GridLength.Auto
            grdDatiRiferimento.RowDefinitions(1).Height = GridLength.Auto
            grdDatiRiferimento.RowDefinitions(2).Height = GridLength.Auto

        End If

        ' ZonaNC is evaluated once and used both to rebuild the 12831 list and to hide the 12831
        ' tab below.
        Dim ZonaNC As Boolean = SiamoInZonaNC(xmlElemento)

        Me.AbilitaCombo12831(ZonaNC)

        ' These elements have no UNI EN 12831 tab, and the 12831 origin is fixed to 1.
        If ZonaNC = True Then
            tab12831.Visibility = Visibility.Hidden
            ' Index 1 is the manual-entry item in every list `AbilitaCombo12831` builds. Setting
            ' it raises `cboOrigineDati12831_SelectionChanged` when the selection actually
            ' changes.
            cboOrigineDati12831.SelectedIndex = 1
        End If

        ' Every type starts from the Prospetti origin list, and only natural ventilation swaps it
        ' for the UniTS list below. Both lists are matched against the same `OrigineDatoQve`
        ' values in `cmbOrigineDatoQve_SelectionChanged`, so their item positions must agree.
        cmbOrigineDatoQve.Items.Clear()
        With cmbOrigineDatoQve
            For i As Integer = 0 To UBound(garrayOrigineDatoQveProspetti)
                .Items.Add(garrayOrigineDatoQveProspetti(i))
            Next

        End With

        ' Case -1 hides both groups. Because -1 is not greater than Naturale, the block after the
        ' Select leaves them hidden and leaves `txtBve` in its current state.
        Select Case cmbTipoVentilazione.SelectedIndex
            Case -1
                grpFreeCool.Visibility = Visibility.Hidden
                grpCondEffettive.Visibility = Visibility.Hidden

            Case My.Enumeration.TipoVentilazione.Naturale
                grpCondEffettive.Visibility = Visibility.Hidden
                grpFreeCool.Visibility = Visibility.Hidden

                cmbOrigineDatoQve.Items.Clear()
                With cmbOrigineDatoQve
                    For i As Integer = 0 To UBound(garrayOrigineDatoQveUniTS)
                        .Items.Add(garrayOrigineDatoQveUniTS(i))
                    Next
                End With

                ' Natural ventilation fixes bve at 1 and locks it; only mechanical or hybrid types
                ' enable it again.
                txtBve.IsEnabled = False
                ' bve is reset to 1 every time natural ventilation is selected, so a value typed
                ' while the type was mechanical or hybrid is lost when switching back to natural.
                txtBve.Value = 1

            Case My.Enumeration.TipoVentilazione.Meccanica
                grpCondEffettive.Visibility = Visibility.Visible

                ' Row 4, the natural air change with the plant off, is shown only for hybrid
                ' ventilation.
                grdDatiEffettivi.RowDefinitions(4).Height = New GridLength(0)

            Case My.Enumeration.TipoVentilazione.Ibrida
                grpCondEffettive.Visibility = Visibility.Visible

                grdDatiEffettivi.RowDefinitions(4).Height = GridLength.Auto

        End Select

        ' SelectedIndex is compared with TipoVentilazione values, so the enum members must keep
        ' the positions of the items added in popolaCombo.
        If cmbTipoVentilazione.SelectedIndex > My.Enumeration.TipoVentilazione.Naturale Then
            ' This block repeats the group visibility set in the Select and also shows free
            ' cooling. Mechanical and hybrid types therefore both end with `grpCondEffettive` and
            ' `grpFreeCool` visible.
            grpCondEffettive.Visibility = Visibility.Visible
            grpFreeCool.Visibility = Visibility.Visible

            cmbOrigineDatoQve.IsEnabled = True

            ' This is the only place in the control that re-enables `txtBve` after the natural
            ' branch locked it.
            txtBve.IsEnabled = True

            If cmbDestinazioneUso.SelectedIndex = 11 Or cmbDestinazioneUso.SelectedIndex = 13 Then
                cmbOrigineDatoQve.SelectedIndex = 1
                cmbOrigineDatoQve.IsEnabled = False
            End If

        End If

        ' This is the same clamp as in the use handler: if the saved index equals the item count
        ' of the new list, the last item is chosen instead.
        If OrigineDatoSelected = cmbOrigineDatoQve.Items.Count Then

            cmbOrigineDatoQve.SelectedIndex = OrigineDatoSelected - 1
        Else
            cmbOrigineDatoQve.SelectedIndex = OrigineDatoSelected

        End If

        ' The lock rules of the use handler are repeated here because the index restore just above
        ' raises `cmbOrigineDatoQve_SelectionChanged`, whose Tabella2 and NonDefinita branch can
        ' re-enable the combo.
        If cmbDestinazioneUso.SelectedIndex = 11 Then
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbOrigineDatoQve.IsEnabled = False
        ElseIf cmbDestinazioneUso.SelectedIndex = 13 And cmbTipoVentilazione.SelectedIndex <> 0 Then
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbOrigineDatoQve.IsEnabled = False
        ElseIf cmbDestinazioneUso.SelectedIndex = -1 Then
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbOrigineDatoQve.IsEnabled = False
        Else
            cmbOrigineDatoQve.IsEnabled = True
        End If

    End Sub

    ''' <summary>
    ''' Shows the inputs that belong to the chosen origin. With the tables the values are looked up.
    ''' With Tabella2 or NonDefinita the rate is typed. With Progetto, Qop, Qos and ns are typed.
    ''' </summary>
    Private Sub cmbOrigineDatoQve_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineDatoQve.SelectionChanged

        ' Every origin starts from the same state: Qop, Qos and ns disabled, the ambiente enabled
        ' unless no use is chosen, and the 13789 button off. Only the Tabella2 and NonDefinita
        ' branch can turn that button back on.
        txtQop.IsEnabled = False
        txtQos.IsEnabled = False
        txtIndiceAffollamento.IsEnabled = False
        cmbAmbiente.IsEnabled = True
        If cmbDestinazioneUso.SelectedIndex = -1 Then
            cmbAmbiente.IsEnabled = False
        End If

        btnRicambioAria13789.IsEnabled = False

        ' `SelectedIndex` is matched against `OrigineDatoQve` members. In both the UniTS and the
        ' Prospetti lists, each item's position must therefore equal the enum value it stands for.
        Select Case cmbOrigineDatoQve.SelectedIndex
            Case My.Enumeration.OrigineDatoQve.UNI_TS_11300_1_2008_Prospetto12e13

                txtTassoRicambio.IsEnabled = False

                txtQop.IsEnabled = False
                txtQos.IsEnabled = False
                txtIndiceAffollamento.IsEnabled = False

                ' Residential uses with natural or no ventilation fix n = 0.50 and fve,t = 0.60
                ' and need no ambiente.
                If cmbDestinazioneUso.SelectedIndex = 0 Or cmbDestinazioneUso.SelectedIndex = 1 Or cmbDestinazioneUso.SelectedIndex = 13 Then

                    ' The test is <= 0, so no type (-1) is handled like natural ventilation and
                    ' gets the fixed n and fve,t.
                    If cmbTipoVentilazione.SelectedIndex <= 0 Then
                        txtTassoRicambio.Text = (0.5).ToString("N02")
                        txtFvet.Text = (0.6).ToString("N02")

                        ' Deselecting the ambiente raises `cmbAmbiente_SelectionChanged` when one
                        ' was selected. At -1 that handler only clears Qop, Qos and ns, so the
                        ' rate and fve,t written just above survive.
                        cmbAmbiente.SelectedIndex = -1

                        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        txtArea.IsEnabled = False


                        cmbAmbiente.IsEnabled = False

                        ' Collapsing row 1 of `grdCondRiferimento` hides the ambiente and removes
                        ' it from the required checks in `ValidateForm`.
                        grdCondRiferimento.RowDefinitions(1).Height = New GridLength(0)

                        grdDatiRiferimento.RowDefinitions(0).Height = New GridLength(0)
                        grdDatiRiferimento.RowDefinitions(1).Height = New GridLength(0)
                        grdDatiRiferimento.RowDefinitions(2).Height = New GridLength(0)

                    Else
                        grdCondRiferimento.RowDefinitions(1).Height = GridLength.Auto

                        grdDatiRiferimento.RowDefinitions(0).Height = GridLength.Auto
                        grdDatiRiferimento.RowDefinitions(1).Height = GridLength.Auto
                        grdDatiRiferimento.RowDefinitions(2).Height = GridLength.Auto


                        ' Mechanical or hybrid residential use needs an ambiente to look up the
                        ' table, so the combo is enabled and its row is shown, which
                        ' `ValidateForm` then enforces.
                        cmbAmbiente.IsEnabled = True

                        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        txtArea.IsEnabled = False

                        ' The Area row is hidden, then shown again only for a room; the field
                        ' itself stays disabled.
                        If Ventilazione_Locale Then
                            grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                        End If

                    End If
                Else
                    ' Non-residential uses always show the ambiente and reference rows under this
                    ' origin, whatever the type. The Area row appears only for a room.
                    grdCondRiferimento.RowDefinitions(1).Height = GridLength.Auto

                    grdDatiRiferimento.RowDefinitions(0).Height = GridLength.Auto
                    grdDatiRiferimento.RowDefinitions(1).Height = GridLength.Auto
                    grdDatiRiferimento.RowDefinitions(2).Height = GridLength.Auto

                    grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                    txtArea.IsEnabled = False

                    If Ventilazione_Locale Then
                        grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                    End If

                End If

            Case My.Enumeration.OrigineDatoQve.UNI_TS_11300_1_2008_Tabella2, My.Enumeration.OrigineDatoQve.NonDefinita
                ' The ambiente is dropped because this origin takes a typed rate rather than a
                ' table row. The resulting `cmbAmbiente_SelectionChanged` at -1 already empties
                ' Qop, Qos and ns before the lines below clear them again.
                cmbAmbiente.SelectedIndex = -1

                txtTassoRicambio.IsEnabled = True

                ' Reformats what is already typed to two decimals.
                txtTassoRicambio.Text = LoadNum(txtTassoRicambio.Text).ToString("N02")

                ' Collapsing the ambiente row means `ValidateForm` no longer asks for an ambiente
                ' while this origin is selected.
                grdCondRiferimento.RowDefinitions(1).Height = New GridLength(0)

                txtQop.Text = ""
                txtQos.Text = ""
                txtIndiceAffollamento.Text = ""

                grdDatiRiferimento.RowDefinitions(0).Height = New GridLength(0)
                grdDatiRiferimento.RowDefinitions(1).Height = New GridLength(0)
                grdDatiRiferimento.RowDefinitions(2).Height = New GridLength(0)


                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                txtArea.IsEnabled = False


                ' Without an element the hierarchy checks below cannot run.
                If xmlElemento Is Nothing Then
                    Me.btnRicambioAria13789.IsEnabled = False
                    Exit Sub
                End If

                'Siamo in ventilazione di un locale
                If XMLValueFromPath(xmlElemento, "Dati_Generali|Zona_Climatizzata") = "" Then
                    'Ho iniziaizzato il locale da zona climatizzata
                    If xmlElemento.GetParent.GetParent.GetAttrValue("guid") = "1000" Then
                        'Locale di tipo spazio
                        'Set OrigineDatoQve to DatoProgetto
                        cmbOrigineDatoQve.SelectedIndex = 1
                        ' When the guid attribute of the element two levels up matches, origin 1
                        ' is forced and locked, as in the Zona_Climatizzata "False" case below.
                        ' The 13789 table button becomes the way to fill the rate.
                        cmbOrigineDatoQve.IsEnabled = False
                        Me.btnRicambioAria13789.IsEnabled = True
                    Else
                        'Posso modificare l'origine del dato per qve
                        cmbOrigineDatoQve.IsEnabled = True
                        Me.btnRicambioAria13789.IsEnabled = False

                    End If
                Else
                    ' A Zona_Climatizzata of "False" forces origin 1, locks the combo and enables
                    ' the 13789 table button. Setting SelectedIndex here raises this handler again
                    ' for the new index before this call ends.
                    If XMLValueFromPath(xmlElemento, "Dati_Generali|Zona_Climatizzata") = "False" Then
                        ' Option Compare Text makes the "False" test above ignore case, so "false"
                        ' or "FALSE" also forces origin 1 and enables the 13789 button.
                        cmbOrigineDatoQve.SelectedIndex = 1
                        cmbOrigineDatoQve.IsEnabled = False
                        Me.btnRicambioAria13789.IsEnabled = True
                    Else
                        Me.btnRicambioAria13789.IsEnabled = False
                    End If
                End If

            Case My.Enumeration.OrigineDatoQve.Progetto

                ' Under Progetto the rate field is locked; when loaded, `leggiVentilazione` shows
                ' it as "CALC". Only the three design inputs become editable.
                txtTassoRicambio.IsEnabled = False

                txtQop.IsEnabled = True
                txtQos.IsEnabled = True
                txtIndiceAffollamento.IsEnabled = True

                ' Progetto clears Qop, Qos and ns so they are typed rather than inherited from a
                ' table.
                txtQop.Text = Nothing
                txtQos.Text = Nothing
                txtIndiceAffollamento.Text = Nothing

                If cmbDestinazioneUso.SelectedIndex = 0 Or cmbDestinazioneUso.SelectedIndex = 1 Or cmbDestinazioneUso.SelectedIndex = 13 Then

                    ' This is the same residential, natural-or-no-type gate as in the
                    ' Prospetto12e13 branch, with the same fixed n of 0.50 and fve,t of 0.60.
                    If cmbTipoVentilazione.SelectedIndex <= 0 Then

                        txtTassoRicambio.Text = (0.5).ToString("N02")
                        txtFvet.Text = (0.6).ToString("N02")

                        cmbAmbiente.SelectedIndex = -1

                        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        txtArea.IsEnabled = False


                        grdCondRiferimento.RowDefinitions(1).Height = New GridLength(0)

                        grdDatiRiferimento.RowDefinitions(0).Height = New GridLength(0)
                        grdDatiRiferimento.RowDefinitions(1).Height = New GridLength(0)
                        grdDatiRiferimento.RowDefinitions(2).Height = New GridLength(0)

                    Else

                        ' Unlike the Prospetto12e13 branch, Progetto keeps the ambiente row
                        ' collapsed even for mechanical or hybrid residential use. The combo is
                        ' enabled, but `ValidateForm` does not require an ambiente here.
                        grdCondRiferimento.RowDefinitions(1).Height = New GridLength(0)

                        grdDatiRiferimento.RowDefinitions(0).Height = GridLength.Auto
                        grdDatiRiferimento.RowDefinitions(1).Height = GridLength.Auto
                        grdDatiRiferimento.RowDefinitions(2).Height = GridLength.Auto

                        cmbAmbiente.IsEnabled = True


                        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        txtArea.IsEnabled = False

                        If Ventilazione_Locale Then
                            grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                        End If

                    End If
                Else

                    ' For non-residential uses under Progetto every reference row is collapsed. A
                    ' room still shows its disabled Area row.
                    grdCondRiferimento.RowDefinitions(1).Height = New GridLength(0)

                    grdDatiRiferimento.RowDefinitions(0).Height = New GridLength(0)
                    grdDatiRiferimento.RowDefinitions(1).Height = New GridLength(0)
                    grdDatiRiferimento.RowDefinitions(2).Height = New GridLength(0)


                    grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                    txtArea.IsEnabled = False
                    If Ventilazione_Locale Then
                        grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                    End If

                End If
        End Select
    End Sub

    ''' <summary>
    ''' This handler runs on every ambiente change, including the -1 raised when
    ''' `cmbDestinazioneUso_SelectionChanged` clears the list. A real selection relabels Qop, fills
    ''' the reference fields through `CalcolaQve`, sets fve,t and refreshes the 12831 rate.
    ''' </summary>
    Private Sub cmbAmbiente_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbAmbiente.SelectionChanged
        resetTxtRisultati()

        ' Runs only for a real selection; the -1 raised when the list is cleared just empties the
        ' result fields.
        If cmbAmbiente.SelectedIndex <> -1 Then
            ' The rate is blanked before `CalcolaQve` runs, because a pair with no table row
            ' writes nothing. Example: use 2 with ambiente 3 only sets dervalue, so outside
            ' NonDefinita the field stays empty instead of keeping the previous pair's rate.
            txtTassoRicambio.Text = ""

            ' Under Tabella2 the label keeps its last text and Qop, Qos and ns are emptied, since
            ' the rate is typed instead of taken from a table.
            If cmbOrigineDatoQve.SelectedIndex = My.Enumeration.OrigineDatoQve.UNI_TS_11300_1_2008_Tabella2 Then
                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                txtQop.Text = ""
                txtQos.Text = ""
                txtIndiceAffollamento.Text = ""
            Else
                Select Case cmbDestinazioneUso.SelectedIndex
                    Case 0, 1
                        ' For uses 0 and 1, only ambiente 2 gets the effective label. Ambienti 0,
                        ' 1, 5 and all others get the standard one.
                        Select Case cmbAmbiente.SelectedIndex
                            Case 0, 1
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")

                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)

                            Case 2
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsternaEff)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If

                            Case 5
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If

                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")

                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)

                        End Select
                    ' The "effettiva" label is used for exactly the use and ambiente pairs where
                    ' CalcolaQve sets setnodati and shows Qop as "CALC". The two tables must
                    ' change together.
                    Case 2
                        Select Case cmbAmbiente.SelectedIndex
                            Case 1
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsternaEff)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        End Select

                    Case 3
                        Select Case cmbAmbiente.SelectedIndex
                            Case 2
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsternaEff)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        End Select

                    ' Uses 4, 8 and 12 always get the standard label, whatever the ambiente.
                    Case 4
                        lblPortataAriaEsterna.Inlines.Clear()
                        lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                        lblPortataAriaEsterna.Inlines.Add(runPortata)
                        lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                    Case 5
                        Select Case cmbAmbiente.SelectedIndex
                            ' Use 5 is inverted: ambienti 0, 4 and 6 get the standard label, and
                            ' every other index, including 1, 2, 3 and 5, gets the effective one.
                            Case 0, 4, 6
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsternaEff)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                        End Select
                    Case 6
                        Select Case cmbAmbiente.SelectedIndex
                            ' For use 6, ambienti 0, 1 and 3 get the effective label. Ambiente 2
                            ' and the rest get the standard one.
                            Case 0, 1, 3
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsternaEff)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case 2
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        End Select

                    Case 7
                        Select Case cmbAmbiente.SelectedIndex
                            ' Use 7 gives the effective label only to ambiente 3. Ambiente 4 and
                            ' the rest get the standard label.
                            Case 3
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsternaEff)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case 4
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        End Select

                    Case 8
                        lblPortataAriaEsterna.Inlines.Clear()
                        lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                        lblPortataAriaEsterna.Inlines.Add(runPortata)
                        lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                    Case 9
                        Select Case cmbAmbiente.SelectedIndex
                            ' Use 9 gets the standard label in both branches. The branches differ
                            ' only in the row 4 height, which the lines after the Select replace
                            ' anyway.
                            Case 0, 2
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        End Select
                    Case 10
                        Select Case cmbAmbiente.SelectedIndex
                            ' Use 10 gives the effective label to ambienti 2 and 3, and the
                            ' standard label to the rest.
                            Case 2, 3
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsternaEff)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                                txtArea.IsEnabled = False
                                If Ventilazione_Locale Then
                                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                                End If
                            Case Else
                                lblPortataAriaEsterna.Inlines.Clear()
                                lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                                lblPortataAriaEsterna.Inlines.Add(runPortata)
                                lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                        End Select
                    Case 12
                        lblPortataAriaEsterna.Inlines.Clear()
                        lblPortataAriaEsterna.Inlines.Add(PortataEsterna)
                        lblPortataAriaEsterna.Inlines.Add(runPortata)
                        lblPortataAriaEsterna.Inlines.Add(" m³/s per persona]:")
                        grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                End Select

                ' Replaces whatever the cases above set for row 4. The Area row is visible only
                ' for a room, and the field always stays disabled.
                grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
                txtArea.IsEnabled = False

                If Ventilazione_Locale Then
                    grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
                End If

            End If

            ' CalcolaQve must run before ScriviRicambio12831, which copies the rate text it has
            ' just written.
            CalcolaQve(0, cmbAmbiente.SelectedIndex, cmbDestinazioneUso.SelectedIndex, cmbOrigineDatoQve.SelectedIndex)

            ' fve,t is overwritten with the table value for the new pair, discarding any typed or
            ' loaded value. Example: use 3 with ambiente 2 gives 0.51, while use 3 with ambiente 4
            ' falls into Case Else and gives 0.
            FattoreDiCorrezione(cmbDestinazioneUso.SelectedIndex, cmbAmbiente.SelectedIndex)

            ScriviRicambio12831()

        End If

    End Sub

    Private Sub cboPortata_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPortata.SelectionChanged


    End Sub

    ''' <summary>
    ''' Index 1 is always manual entry. Index 0 is the NA.7 table for residential natural
    ''' ventilation and an automatic copy of the reference rate otherwise. "CALC" is a placeholder
    ''' and is cleared when the value must be typed.
    ''' </summary>
    Private Sub cboOrigineDati12831_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati12831.SelectionChanged

        ' The cases are: no use (-1); residential uses 0 and 1, whose index 0 means the NA.7 table
        ' under natural ventilation; and all other uses, whose index 0 is the automatic copy.
        Select Case cmbDestinazioneUso.SelectedIndex
            Case -1
                ' With no use, the reference rate is copied only for ZonaNC elements on index 0.
                ' Any other element without a use changes nothing here.
                If SiamoInZonaNC(xmlElemento) = True AndAlso cboOrigineDati12831.SelectedIndex = 0 Then
                    txtRicambio12831.Text = txtTassoRicambio.Text
                End If
            Case 0, 1
                If cmbTipoVentilazione.SelectedIndex = 0 Then
                    Select Case cboOrigineDati12831.SelectedIndex
                        Case 0 'Da UNI EN 12831:2006 - Prospetto NA.7
                            btnProspettoNA7.IsEnabled = True
                            txtRicambio12831.IsEnabled = False
                            ' The "CALC" placeholder is cleared so the NA.7 value can be filled in
                            ' by `btnProspettoNA7_Click`. Any other text already in the field is
                            ' kept.
                            If txtRicambio12831.Text = "CALC" Then txtRicambio12831.Text = Nothing
                        Case 1 'Inserimento manuale
                            btnProspettoNA7.IsEnabled = False
                            txtRicambio12831.IsEnabled = True
                            If txtRicambio12831.Text = "CALC" Then txtRicambio12831.Text = Nothing
                    End Select
                Else
                    If cmbTipoVentilazione.SelectedIndex <> 0 Then
                        Select Case cboOrigineDati12831.SelectedIndex
                            Case 0 'Automatico (da ventilazione di riferimento)
                                btnProspettoNA7.IsEnabled = False
                                txtRicambio12831.IsEnabled = False
                                ' The copy is the text as shown, so it may be "CALC" or "---".
                                txtRicambio12831.Text = txtTassoRicambio.Text
                            Case 1 'Inserimento manuale
                                btnProspettoNA7.IsEnabled = False
                                txtRicambio12831.IsEnabled = True
                                If txtRicambio12831.Text = "CALC" Then txtRicambio12831.Text = Nothing
                        End Select
                    Else
                        btnProspettoNA7.IsEnabled = False
                        txtRicambio12831.IsEnabled = False
                        ScriviRicambio12831()
                    End If
                End If

            Case Else
                ' For uses above 1, index 0 copies the reference rate as shown and locks the
                ' field, while index 1 unlocks it for typing.
                Select Case cboOrigineDati12831.SelectedIndex
                    Case 0 'Automatico (da ventilazione di riferimento)
                        btnProspettoNA7.IsEnabled = False
                        txtRicambio12831.IsEnabled = False
                        txtRicambio12831.Text = txtTassoRicambio.Text

                    Case 1 'Inserimento manuale
                        btnProspettoNA7.IsEnabled = False
                        txtRicambio12831.IsEnabled = True
                        If txtRicambio12831.Text = "CALC" Then txtRicambio12831.Text = Nothing

                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Each table button opens frmProspettoNew on an HTML table and applies ValoreP only on a True
    ''' result; cancelling or closing leaves the field unchanged.
    ''' </summary>
    Private Sub btnRicambioAria13789_Click(sender As Object, e As RoutedEventArgs) Handles btnRicambioAria13789.Click

        Dim myRes As Nullable(Of Boolean)

        Dim frmProspetto As New frmProspettoNew()
        ' `NomeFile` is set and `dimensionaFrm` is called before `ShowDialog`, which blocks until
        ' the dialog closes. Every table button here follows this same order.
        frmProspetto.NomeFile = "13789_Tabella2.htm"

        frmProspetto.dimensionaFrm()

        myRes = frmProspetto.ShowDialog

        ' `ShowDialog` returns a nullable Boolean, so both `HasValue` and `Value` are tested. The
        ' picked value goes through `LoadNum` and is shown with two decimals; for example, 0.5
        ' appears as "0.50" in a culture with a point separator.
        If myRes.HasValue AndAlso myRes.Value Then txtTassoRicambio.Text = LoadNum(frmProspetto.ValoreP).ToString("N02")

    End Sub

    Private Sub btnProspetto12e13_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto12e13.Click

        Dim myRes As Nullable(Of Boolean)

        Dim frmProspetto As New frmProspettoNew()
        frmProspetto.NomeFile = "11300-1_Prospetto_12e13.htm"

        frmProspetto.dimensionaFrm()

        myRes = frmProspetto.ShowDialog

        If myRes.HasValue AndAlso myRes.Value Then

            ' This fills the natural air change used with the plant off, the value
            ' `leggiVentilazione` reads only for hybrid ventilation.
            txtRicambiNaturale.Text = LoadNum(frmProspetto.ValoreP).ToString("N02")

        End If

    End Sub

    Private Sub btnE_Click(sender As Object, e As RoutedEventArgs) Handles btnE.Click

        Dim myRes As Nullable(Of Boolean)
        Dim arVal() As String

        Dim frmProspetto As New frmProspettoNew()
        frmProspetto.NomeFile = "11300-1_Prospetto_10.htm"

        frmProspetto.dimensionaFrm()

        myRes = frmProspetto.ShowDialog

        If myRes.HasValue AndAlso myRes.Value Then

            ' ValoreP for table 10 carries e and f separated by "?mci?". It must contain the
            ' separator, because arVal(1) is read unconditionally.
            arVal = frmProspetto.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)

            ' Both parts are shown with two decimals. For example, parts read as 0.07 and 15
            ' appear as "0.07" and "15.00" in a point-separator culture.
            txtE.Text = LoadNum(arVal(0)).ToString("N02")
            txtF.Text = LoadNum(arVal(1)).ToString("N02")

        End If

    End Sub

    Private Sub btnFCve_Click(sender As Object, e As RoutedEventArgs) Handles btnFCve.Click

        Dim myRes As Nullable(Of Boolean)

        Dim frmProspetto As New frmProspettoNew()
        frmProspetto.NomeFile = "11300-1_Prospetto_11.htm"

        frmProspetto.dimensionaFrm()

        myRes = frmProspetto.ShowDialog

        If myRes.HasValue AndAlso myRes.Value Then

            ' This sets FCve, which `ValidateForm` accepts for mechanical and hybrid types when it
            ' is greater than 0 and at most 100.
            txtFCve.Text = LoadNum(frmProspetto.ValoreP).ToString("N02")

        End If

    End Sub

    Private Sub btnN50_Click(sender As Object, e As RoutedEventArgs) Handles btnN50.Click

        Dim myRes As Nullable(Of Boolean)

        Dim frmProspetto As New frmProspettoNew()
        frmProspetto.NomeFile = "11300-1_Prospetto_9.htm"

        frmProspetto.dimensionaFrm()

        myRes = frmProspetto.ShowDialog

        If myRes.HasValue AndAlso myRes.Value Then

            ' This sets n50, validated for mechanical and hybrid types in the range above 0 up to
            ' 100.
            txtN50.Text = LoadNum(frmProspetto.ValoreP).ToString("N02")

        End If
    End Sub

    Private Sub btnProspettoNA7_Click(sender As Object, e As RoutedEventArgs) Handles btnProspettoNA7.Click

        Dim myRes As Nullable(Of Boolean)

        Dim frmProspetto As New frmProspettoNew()
        frmProspetto.NomeFile = "12831_Prospetto_NA7.htm"

        frmProspetto.dimensionaFrm()

        myRes = frmProspetto.ShowDialog

        If myRes.HasValue AndAlso myRes.Value Then

            ' This button is the only way to fill the 12831 rate from NA.7.
            ' `cboOrigineDati12831_SelectionChanged` enables it for residential natural
            ' ventilation on index 0.
            txtRicambio12831.Text = LoadNum(frmProspetto.ValoreP).ToString("N02")

        End If
    End Sub

    Private Sub btnFveT_Click(sender As Object, e As RoutedEventArgs) Handles btnFveT.Click

        Dim myRes As Nullable(Of Boolean)

        Dim frmProspetto As New frmProspettoNew()
        frmProspetto.NomeFile = "11300-1_Prospetto_E2.htm"

        frmProspetto.dimensionaFrm()

        myRes = frmProspetto.ShowDialog

        If myRes.HasValue AndAlso myRes.Value Then

            ' fve,t set here replaces the value `FattoreDiCorrezione` put there. The next ambiente
            ' or use change overwrites it again from the table.
            txtFvet.Text = LoadNum(frmProspetto.ValoreP).ToString("N02")

        End If

    End Sub

    ''' <summary>
    ''' CaricaVentilazioneDiZona also sets panTutto.IsEnabled; the lines after it run later and
    ''' decide the final state.
    ''' </summary>
    Private Sub chkVentilazione_Checked(sender As Object, e As RoutedEventArgs) Handles chkVentilazione.Checked

        CaricaVentilazioneDiZona(SiamoInZonaNC(xmlElemento))

        panTutto.IsEnabled = True
        panTutto.Visibility = Visibility.Visible

    End Sub

    Private Sub chkVentilazione_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkVentilazione.Unchecked

        ' Unchecking reloads the zone context and hides the panel, so the room shows no editable
        ' data. `SalvaXmlVentilazione` then stores only the `Ventilazione_Personalizzata` flag for
        ' it.
        CaricaVentilazioneDiZona(SiamoInZonaNC(xmlElemento))

        panTutto.IsEnabled = False
        panTutto.Visibility = Visibility.Hidden

    End Sub
    Private Sub chkVentilazioneNotturna_Checked(sender As Object, e As RoutedEventArgs) Handles chkVentilazioneNotturna.Checked

        ' Row 1 holds the night rate. It is validated only when this box is ticked and the type is
        ' mechanical or hybrid.
        grdVentilNotturna.RowDefinitions(1).Height = GridLength.Auto
        txtRicambioAriaExtra.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Clearing the rate means the hidden night value is saved as whatever LoadNum makes of empty
    ''' text.
    ''' </summary>
    Private Sub chkVentilazioneNotturna_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkVentilazioneNotturna.Unchecked

        grdVentilNotturna.RowDefinitions(1).Height = New GridLength(0)
        txtRicambioAriaExtra.IsEnabled = False
        txtRicambioAriaExtra.Text = Nothing

    End Sub
    Private Sub chk12831Personalizzata_Checked(sender As Object, e As RoutedEventArgs) Handles chk12831Personalizzata.Checked

        ' The 12831 grid is shown. While the box is ticked and the winter calculation flag is set,
        ' `ValidateForm` also requires a 12831 origin and, for manual entry, a rate above 0.
        grd12831.Visibility = Visibility.Visible

    End Sub
    Private Sub chk12831Personalizzata_Unchecked(sender As Object, e As RoutedEventArgs) Handles chk12831Personalizzata.Unchecked

        grd12831.Visibility = Visibility.Hidden

    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Digits pass. Char.IsNumber also accepts other Unicode numerals such as "²", while "-" is
    ''' rejected, so negative values cannot be typed. A typed "." or "," is entered as
    ''' SeparatoreDecimale at the caret.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        ' Setting `Handled` to False lets the character reach the TextBox; setting it to True
        ' blocks it.
        If (Char.IsNumber(e.Text, 0)) Then
            e.Handled = False
        Else
            If e.Text = "." Or e.Text = "," Then
                ' `sender` is converted to TextBox, so this handler must only be attached to the
                ' text input of TextBox controls.
                Dim txtbox As TextBox = sender
                ' Setting `SelectedText` replaces any selected text with `SeparatoreDecimale`, so
                ' both "." and "," insert the same separator. The original key is then blocked so
                ' it is not inserted as well.
                txtbox.SelectedText = SeparatoreDecimale
                ' After `SelectedText` is set, the inserted text is left selected, so the caret is
                ' moved to its end. Example: with "12" and the caret after it, typing "," leaves
                ' the caret after the separator, ready for the next digit.
                txtbox.CaretIndex = txtbox.SelectionStart + txtbox.SelectionLength
                e.Handled = True
            Else
                e.Handled = True

            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the combos, clears the fields and sets the default layout. ZonaNC for the 12831 tab
    ''' comes from xmlzona, while the 12831 combo uses xmlElemento.
    ''' </summary>
    Private Sub Inizializza()
        ' `popolaCombo` must come before `AzzeraCampi`, whose SelectedIndex = -1 assignments raise
        ' handlers that read and rebuild these lists.
        popolaCombo()

        AzzeraCampi()

        Dim ZonaNC As Boolean = SiamoInZonaNC(xmlzona)

        grdCondRiferimento.RowDefinitions(1).Height = New GridLength(0)

        ' Origin 1 is the default on a new form. `leggiVentilazione` replaces it only when saved
        ' data exist.
        cmbOrigineDatoQve.SelectedIndex = 1

        grpCondEffettive.Visibility = Visibility.Hidden

        ' The 12831 tab appears only when the zone is not ZonaNC and the winter calculation flag
        ' is set.
        If ZonaNC = False Then
            If gCalcoloInvernale Then
                tab12831.Visibility = Visibility.Visible
            Else
                tab12831.Visibility = Visibility.Hidden
            End If
        Else
            tab12831.Visibility = Visibility.Hidden
        End If

        Me.AbilitaCombo12831(SiamoInZonaNC(xmlElemento))

        grpFreeCool.Visibility = Visibility.Hidden

        Dim DestUso As Integer

        ' A room reads its zone's data when its own Ventilazione node is empty or marked not
        ' custom. Otherwise it reads its own data and ticks the checkbox, which raises
        ' chkVentilazione_Checked. Without a Ventilazione node xmlelz stays xmlElemento.
        If Ventilazione_Locale Then
            chkVentilazione.Visibility = Visibility.Visible
            chkVentilazione.Content = "Ventilazione personalizzata (solo ventilazione naturale)"

            ' The box is unchecked and the zone context loaded before `xmlelz` is chosen. Ticking
            ' it below raises `chkVentilazione_Checked`, which reloads the zone context and
            ' enables the panel.
            chkVentilazione.IsChecked = False
            CaricaVentilazioneDiZona(False)

            xmlelz = xmlElemento
            Dim xmlZonaVenilazione As Chilkat.Xml
            ' Without a Ventilazione node the room keeps `xmlelz = xmlElemento` and the checkbox
            ' stays unchecked.
            xmlZonaVenilazione = XMLPointerToPath(xmlElemento, "Ventilazione")
            If xmlZonaVenilazione IsNot Nothing Then
                If xmlZonaVenilazione.NumChildren = 0 Then
                    xmlelz = xmlzona
                Else
                    ' Under Option Compare Text the "False" test ignores case. Any other text
                    ' ticks the checkbox and keeps the room reading its own node.
                    If xmlZonaVenilazione.GetChildContent("Ventilazione_Personalizzata") = "False" Then
                        'mi preparo per dati da zona risetto a ventilazione personalizzata
                        xmlelz = xmlzona
                    Else
                        chkVentilazione.IsChecked = True
                    End If

                End If
            End If

            ' Row 3 of the main grid and the Area row are shown for a room and collapsed for a
            ' zone. The Area field stays disabled in both cases.
            grdPrincipale.RowDefinitions(3).Height = GridLength.Auto
            grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
            txtArea.IsEnabled = False
        Else
            chkVentilazione.Visibility = Visibility.Hidden

            ' The string "0" is converted to the Double 0.
            grdPrincipale.RowDefinitions(3).Height = New GridLength("0")
            grdDatiRiferimento.RowDefinitions(4).Height = GridLength.Auto
        End If

        ' The zone's use is read even for ZonaNC elements but applied only to the others.
        DestUso = RecuperaDestinazioneUso()
        If ZonaNC = False Then
            ' A use is only preset when none is selected; 99 from RecuperaDestinazioneUso becomes
            ' index 0.
            If cmbDestinazioneUso.SelectedIndex = -1 Then cmbDestinazioneUso.SelectedIndex = IIf(DestUso = 99, 0, DestUso)
        End If

        ' These elements are fixed to natural ventilation with origin 1, and use, type, origin and
        ' fve,t are locked.
        If ZonaNC = True Then
            ' The type is set before the origin because its SelectionChanged reloads the origin
            ' list. Origin 1 then indexes the new list instead of being lost in the reload.
            cmbTipoVentilazione.SelectedIndex = My.Enumeration.TipoVentilazione.Naturale
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbDestinazioneUso.IsEnabled = False

            cmbTipoVentilazione.IsEnabled = False
            cmbOrigineDatoQve.IsEnabled = False
            txtFvet.IsEnabled = False
            btnFveT.IsEnabled = False
        End If

    End Sub

    ''' <summary>
    ''' Item order defines the codes saved (index + 1). The type items must match the
    ''' TipoVentilazione values compared elsewhere.
    ''' </summary>
    Private Sub popolaCombo()
        ' Every list is cleared before it is filled, so a second Loaded does not duplicate items.
        ' Clearing also drops each selection to -1.
        cmbDestinazioneUso.Items.Clear()
        cmbTipoVentilazione.Items.Clear()
        cmbOrigineDatoQve.Items.Clear()
        cboPortata.Items.Clear()

        For i As Integer = 0 To UBound(garrayDestUso)
            cmbDestinazioneUso.Items.Add(garrayDestUso(i))
        Next

        ' The three types sit at indexes 0, 1 and 2 and are saved as codes 1, 2 and 3.
        cmbTipoVentilazione.Items.Add("Naturale")
        cmbTipoVentilazione.Items.Add("Meccanica")
        cmbTipoVentilazione.Items.Add("Ibrida")

        For i As Integer = 0 To UBound(garrayOrigineDatoQveUniTS)
            cmbOrigineDatoQve.Items.Add(garrayOrigineDatoQveUniTS(i))
        Next

        ' The three flow types are saved as codes 1 to 3. `ValidateForm` requires one for
        ' mechanical and hybrid ventilation.
        cboPortata.Items.Add("Estrazione")
        cboPortata.Items.Add("Immissione")
        cboPortata.Items.Add("Estrazione - Immissione")

    End Sub

    ''' <summary>
    ''' The use and ambiente handlers call this so that Qop, Qos and ns never show values left over
    ''' from a previous selection.
    ''' </summary>
    Private Sub resetTxtRisultati()
        txtQop.Text = ""
        txtQos.Text = ""
        txtIndiceAffollamento.Text = ""
    End Sub

    ''' <summary>
    ''' Reads the saved ventilation from xmlelz into the controls. The order of the steps matters
    ''' because each SelectionChanged handler rebuilds the list the next step indexes into. Setting
    ''' the use fills cmbAmbiente, and setting the type reloads cmbOrigineDatoQve. So the use is set
    ''' before the type, the type before the origin, and the origin before the ambiente.
    ''' </summary>
    Private Sub leggiVentilazione(ZonaNC As Boolean, tipo As Integer)

        If Ventilazione_Locale = False Then xmlelz = xmlElemento

        ' `GetChildWithTag` looks only at the direct children of `xmlelz`. When a room reads its
        ' zone, this returns the zone's node, and the room's own Ventilazione node is not read.
        Dim xmlVentilazione As Chilkat.Xml = xmlelz.GetChildWithTag("Ventilazione")
        Dim xnodeV As Chilkat.Xml
        Dim xNode12831 As Chilkat.Xml
        Dim oldval As Nullable(Of Boolean)
        ' With no Ventilazione node, or an empty one, the defaults set by Inizializza stay on
        ' screen.
        If xmlVentilazione Is Nothing Then Exit Sub
        ' A node that exists but has no children is treated like a missing one.
        If Not (xmlVentilazione.NumChildren > 0) Then Exit Sub

        If ZonaNC = True Then
            cmbDestinazioneUso.SelectedIndex = -1
        Else
            ' Codes are stored as SelectedIndex + 1 by SalvaXmlVentilazione, so 1 is subtracted
            ' here; a stored 0 comes back as -1, no selection.
            cmbDestinazioneUso.SelectedIndex = LoadNum(XMLValueFromPath(xmlVentilazione, "Destinazione_Uso|Codice")) - 1
        End If
        txtDescrizione.Text = xmlVentilazione.GetChildContent("Descrizione")



        If Not Ventilazione_Locale Then
            ' For a zone the checkbox is hidden but still loaded from
            ' `Ventilazione_Personalizzata`. A change raises its Checked or Unchecked handler,
            ' which calls `CaricaVentilazioneDiZona`.
            chkVentilazione.IsChecked = LoadBool(XMLValueFromPath(xmlVentilazione, "Ventilazione_Personalizzata"))
            ' The N02 format adds group separators, unlike the "0.00" format used for a room
            ' below.
            txtVolume.Text = LoadNum(XMLValueFromPath(xmlElemento, "Dati_Generali|Volume")).ToString("N02")

            ' The type is set after the use, so its handler sees the loaded use when it rebuilds
            ' the 12831 list and locks the origin for uses 11 and 13.
            cmbTipoVentilazione.SelectedIndex = LoadNum(XMLValueFromPath(xmlVentilazione, "Tipo_Ventilazione|Codice")) - 1
        Else
            If ZonaNC = True Then
                cmbTipoVentilazione.SelectedIndex = My.Enumeration.TipoVentilazione.Naturale
            Else
                cmbTipoVentilazione.SelectedIndex = LoadNum(XMLValueFromPath(xmlVentilazione, "Tipo_Ventilazione|Codice")) - 1


                ' oldval is a nullable Boolean; when it holds no value the comparison below is not
                ' True, so the branch is skipped.
                oldval = chkVentilazione.IsChecked
                If oldval = False Then
                    xnodeV = XMLPointerToPath(xmlElemento, "Ventilazione")
                    ' SalvaXmlVentilazione writes only the Ventilazione_Personalizzata child for a
                    ' room whose custom ventilation is off, so fewer than two children means the
                    ' room has no data of its own and the zone's values are loaded.
                    If xnodeV.NumChildren < 2 Then
                        CaricaVentilazioneDiZona(ZonaNC)
                        If cmbDestinazioneUso.SelectedIndex = -1 Then
                            ' Presence is tested on the room's own Dati_Generali code, while the
                            ' index is taken from `xmlzona`'s code. Under Option Compare Text, any
                            ' non-empty string compares greater than "".
                            If XMLValueFromPath(xmlElemento, "Dati_Generali|Destinazione_Uso|Codice") > "" Then cmbDestinazioneUso.SelectedIndex = LoadNum(XMLValueFromPath(xmlzona, "Dati_Generali|Destinazione_Uso|Codice")) - 1
                        End If
                    End If
                End If
            End If

            ' Format with "0.00" adds no group separator. A volume of 1234.5 shows as "1234.50",
            ' where N02 would add a culture-dependent group separator.
            txtVolume.Text = Format(LoadNum(XMLValueFromPath(xmlElemento, "Dati_Generali|Volume")), "0.00")

            txtArea.Text = Format(LoadNum(XMLValueFromPath(xmlElemento, "Dati_Generali|Area")), "0.00")
        End If

        ' This branch shows fixed values and reads only the air change rate from XML: zeros for
        ' area, Qop, Qos and ns, and 1 for fve,t and bve.
        If ZonaNC = True Then
            ' Origin 1 is set after the type, since the type handler has just reloaded the origin
            ' list.
            cmbOrigineDatoQve.SelectedIndex = 1
            cmbAmbiente.SelectedIndex = -1

            txtArea.Text = (0).ToString("N02")

            txtTassoRicambio.Text = LoadNum(xmlVentilazione.GetChildContent("Tasso_Ricambio_Aria")).ToString("N02")

            txtQop.Text = (0).ToString("N02")
            txtQos.Text = (0).ToString("N02")
            txtIndiceAffollamento.Text = (0).ToString("N02")
            txtFvet.Text = "1"
            txtBve.Value = 1

        Else
            txtBve.Value = LoadNum(xmlVentilazione.GetChildContent("Bve"))
            ' The origin is restored after the type handler has loaded the list this index refers
            ' to, and before the ambiente, whose handler reads the origin.
            cmbOrigineDatoQve.SelectedIndex = LoadNum(XMLValueFromPath(xmlVentilazione, "Origine_Tasso_Ricambio|Codice")) - 1
            If cmbOrigineDatoQve.SelectedIndex <> OrigineDatoQve.Progetto Then
                ' Under Progetto the ambiente is not restored, and it is also skipped when the use
                ' has no ambiente list, as for use 11. Setting it raises
                ' `cmbAmbiente_SelectionChanged`, which already runs `CalcolaQve` and
                ' `FattoreDiCorrezione`.
                If cmbAmbiente.Items.Count > 0 Then cmbAmbiente.SelectedIndex = LoadNum(XMLValueFromPath(xmlVentilazione, "Ambiente|Codice")) - 1
            End If
            If Ventilazione_Locale = True Then txtArea.Text = LoadNum(XMLValueFromPath(xmlElemento, "Dati_Generali|Area")).ToString("N02")

            ' Under Progetto the rate is not stored but shown as the placeholder "CALC".
            If cmbOrigineDatoQve.SelectedIndex = OrigineDatoQve.Progetto Then
                txtTassoRicambio.Text = "CALC"
            Else
                txtTassoRicambio.Text = LoadNum(xmlVentilazione.GetChildContent("Tasso_Ricambio_Aria")).ToString("N02")
            End If


            txtQop.Text = LoadNum(xmlVentilazione.GetChildContent("Qop")).ToString("N02")
            txtQos.Text = LoadNum(xmlVentilazione.GetChildContent("Qos")).ToString("N02")
            txtIndiceAffollamento.Text = LoadNum(xmlVentilazione.GetChildContent("Ns")).ToString("N02")
            ' fve,t is read after the ambiente is restored, so the stored value replaces the table
            ' value the ambiente handler has just set.
            txtFvet.Text = LoadNum(xmlVentilazione.GetChildContent("Fvet")).ToString("N02")

            ' CalcolaQve overwrites Qop, Qos, ns and the rate just read with the table values for
            ' the chosen use and ambiente, so for these origins the stored numbers are only kept
            ' when the pair matches no table row.
            If cmbOrigineDatoQve.SelectedIndex <> OrigineDatoQve.Progetto Then
                CalcolaQve(0, cmbAmbiente.SelectedIndex, cmbDestinazioneUso.SelectedIndex, cmbOrigineDatoQve.SelectedIndex)
            End If
        End If

        If gCalcoloInvernale Then

            ' When the node is missing, the 12831 checkbox is unticked and the 12831 origin and
            ' rate keep the values `AzzeraCampi` left.
            xNode12831 = XMLPointerToPath(xmlVentilazione, "Dati_12831")
            If xNode12831 Is Nothing Then
                chk12831Personalizzata.IsChecked = False

            Else
                ' The 12831 custom flag comes from Dati_Personalizzati only when that is "True";
                ' otherwise it follows Ventilazione_Personalizzata of the parent node.
                If XMLValueFromPath(xNode12831, "Dati_Personalizzati") = "True" Then
                    chk12831Personalizzata.IsChecked = LoadBool(XMLValueFromPath(xNode12831, "Dati_Personalizzati"))
                Else
                    chk12831Personalizzata.IsChecked = LoadBool(XMLValueFromPath(xmlVentilazione, "Ventilazione_Personalizzata"))
                End If


                ' The 12831 list was rebuilt by `AbilitaCombo12831` when the use and type were
                ' set, so this index refers to that list. A stored code of 2 gives index 1, manual
                ' entry.
                cboOrigineDati12831.SelectedIndex = LoadNum(XMLValueFromPath(xNode12831, "Origine_Dei_Dati|Codice")) - 1

                txtRicambio12831.Text = LoadNum(XMLValueFromPath(xNode12831, "Tasso_Ricambio_Aria")).ToString("N02")

            End If
        End If

        If ZonaNC Then
            ' ZonaNC elements get fixed effective-ventilation values instead of stored ones: no
            ' flow type, zeros and FCve "1".
            cboPortata.SelectedIndex = -1
            txtN50.Text = "0"
            txtE.Text = "0"
            txtF.Text = "0"
            txtFCve.Text = "1"
            txtRicambiNaturale.Text = "0"
        Else
            If cmbTipoVentilazione.SelectedIndex > 0 Then

                ' xNode12831 is reused here for the Ventilazione_Meccanica node; the night
                ' ventilation block below reads from it and runs under the same type > 0
                ' condition.
                xNode12831 = XMLPointerToPath(xmlVentilazione, "Ventilazione_Meccanica")

                ' Codes are stored as index + 1, so a stored 0 gives -1, which `ValidateForm`
                ' rejects for mechanical and hybrid types.
                cboPortata.SelectedIndex = LoadNum(XMLValueFromPath(xNode12831, "Tipo_Portata|Codice")) - 1

                txtN50.Text = LoadNum(XMLValueFromPath(xNode12831, "Ricambi_50")).ToString("N02")
                txtE.Text = LoadNum(XMLValueFromPath(xNode12831, "Coefficiente_e")).ToString("N02")
                txtF.Text = LoadNum(XMLValueFromPath(xNode12831, "Coefficiente_f")).ToString("N02")
                txtFCve.Text = LoadNum(XMLValueFromPath(xNode12831, "Fcve")).ToString("N02")

                ' Index 2 is Ibrida, the only type for which the natural air change with the plant
                ' off is read.
                If cmbTipoVentilazione.SelectedIndex = 2 Then
                    txtRicambiNaturale.Text = LoadNum(XMLValueFromPath(xNode12831, "Ricambi_Naturale")).ToString("N02")
                End If

            End If
        End If

        If ZonaNC Then
            chkVentilazioneNotturna.IsChecked = False
            txtRicambioAriaExtra.Text = "0"
        Else
            If cmbTipoVentilazione.SelectedIndex > 0 Then
                ' Under Option Compare Text, "true" also matches. Any other state unticks the box,
                ' and the Unchecked handler, raised when the box was ticked, clears the night rate
                ' field.
                If XMLValueFromPath(xNode12831, "Ventilazione_Notturna|Stato") = "True" Then
                    chkVentilazioneNotturna.IsChecked = True
                    txtRicambioAriaExtra.Text = LoadNum(XMLValueFromPath(xNode12831, "Ventilazione_Notturna|Tasso_Ricambio_Aria")).ToString("N02")
                Else
                    chkVentilazioneNotturna.IsChecked = False
                End If
            End If

            ' These public fields are only carried through: they are read here and written back by
            ' SalvaXmlVentilazione, rounded to 3 decimals. The ZonaNC branch leaves them as they
            ' were.
            QveDes = LoadNum(XMLValueFromPath(xmlVentilazione, "Qve_Des"))
            QveExtra = LoadNum(XMLValueFromPath(xmlVentilazione, "Qve_Extra"))

            Qve = LoadNum(xmlVentilazione.GetChildContent("Qve"))
            hveadj = LoadNum(xmlVentilazione.GetChildContent("Hveadj"))

        End If

    End Sub

    ''' <summary>
    ''' Sets fve,t from a fixed table by use and ambiente. Assigning a Double to Text converts it
    ''' with the current culture and no padding, so 0.51 shows as "0,51" under an Italian culture
    ''' and 1 as "1". The default of 0 fails ValidateForm, which requires 0 &lt; fve,t ≤ 1 outside
    ''' ZonaNC, so it must be replaced before saving.
    ''' </summary>
    Private Sub FattoreDiCorrezione(cdu As Integer, IndexAmbiente As Integer)

        ' A use of -1, or one without a case, leaves `txtFvet` with its current text. Uses 9, 10,
        ' 11 and 13 get a single value whatever the ambiente.
        Select Case cdu
            Case 0, 1
                Select Case cmbTipoVentilazione.SelectedIndex
                    ' For uses 0 and 1 with natural ventilation the ambiente is ignored.
                    Case My.Enumeration.TipoVentilazione.Naturale
                        ' Example: use 0 with natural ventilation gives 0.6 for every ambiente,
                        ' shown as "0.6" or "0,6" depending on culture.
                        txtFvet.Text = 0.6
                    Case Else 'Meccanica/Ibrida
                        Select Case IndexAmbiente
                            Case 0, 1
                                txtFvet.Text = 0.6
                            Case 2
                                ' Example: use 1 with mechanical ventilation and ambiente 2 gives
                                ' 0.51, while ambiente 5 falls into Case Else and gives 0.
                                txtFvet.Text = 0.51
                            Case 3, 4
                                txtFvet.Text = 0.6
                            Case 6
                                txtFvet.Text = 0.08
                            Case Else 'Range 0 -> 0.02
                                ' Case Else is also reached with ambiente -1. After a use change
                                ' with mechanical or hybrid ventilation, fve,t therefore reads 0
                                ' until an ambiente is picked.
                                txtFvet.Text = 0
                        End Select
                End Select

            Case 2
                Select Case IndexAmbiente
                    Case 0
                        txtFvet.Text = 1
                    Case 1
                        txtFvet.Text = 0.47
                    Case 3
                        txtFvet.Text = 0.34
                    Case 4
                        txtFvet.Text = 0.26
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 3
                Select Case IndexAmbiente
                    Case 0
                        txtFvet.Text = 0.59
                    Case 1
                        txtFvet.Text = 0.59
                    Case 2

                        txtFvet.Text = 0.51

                    Case 3
                        txtFvet.Text = 0.59
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 4
                Select Case IndexAmbiente
                    Case 0
                        txtFvet.Text = 1
                    Case 1
                        txtFvet.Text = 1
                    Case 3
                        txtFvet.Text = 1
                    Case 4
                        txtFvet.Text = 1
                    Case 5
                        txtFvet.Text = 0.51
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 5
                Select Case IndexAmbiente
                    Case 0
                        txtFvet.Text = 1
                    Case 1
                        txtFvet.Text = 1
                    Case 3
                        txtFvet.Text = 1
                    Case 4
                        txtFvet.Text = 1
                    Case 5
                        txtFvet.Text = 0.51
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 6
                Select Case IndexAmbiente
                    Case 0
                        txtFvet.Text = 1
                    Case 1
                        txtFvet.Text = 0.51
                    Case 3
                        txtFvet.Text = 0.34
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 7
                Select Case IndexAmbiente
                    Case 0
                        txtFvet.Text = 0.55
                    Case 1
                        txtFvet.Text = 0.47
                    Case 2
                        txtFvet.Text = 0.34
                    Case 3
                        txtFvet.Text = 0.43
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 8
                Select Case IndexAmbiente
                    Case 0
                        txtFvet.Text = 0.47
                    Case 1
                        txtFvet.Text = 0.51
                    Case 2
                        txtFvet.Text = 0.51
                    Case 3
                        txtFvet.Text = 0.51
                    Case 4, 5
                        txtFvet.Text = 0.51

                    Case 6
                        txtFvet.Text = 0.55
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 9
                txtFvet.Text = 0.34

            Case 10
                txtFvet.Text = 0.18

            Case 11
                txtFvet.Text = 0.43

            Case 12

                Select Case IndexAmbiente
                    Case 0, 1, 2, 3
                        txtFvet.Text = 0.47
                    Case 4, 6
                        txtFvet.Text = 0.51
                    Case 7, 8, 9
                        txtFvet.Text = 0.43
                    Case 10
                        txtFvet.Text = 0.47
                    Case Else 'Range 0 -> 0.02
                        txtFvet.Text = 0
                End Select

            Case 13
                txtFvet.Text = 0.51

        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the 12831 origin list by use and type and then reapplies the index held before the
    ''' rebuild. Index 1 always means manual entry.
    ''' </summary>
    Private Sub AbilitaCombo12831(ZonaNC As Boolean)

        ' The whole rebuild is skipped when the winter calculation is off, leaving the 12831 list
        ' as it was.
        If gCalcoloInvernale Then
            ' `Items.Clear` drops the selection, so the index is kept here and reapplied at the
            ' end.
            Dim exIndex As Integer = cboOrigineDati12831.SelectedIndex
            Select Case cmbDestinazioneUso.SelectedIndex
                Case -1
                    ' A use of -1 rebuilds the list only for ZonaNC elements. For other elements
                    ' the old items and index stay.
                    If ZonaNC Then
                        cboOrigineDati12831.Items.Clear()
                        cboOrigineDati12831.Items.Add("Automatico (da ventilazione di riferimento)")
                        cboOrigineDati12831.Items.Add("Inserimento manuale")

                        ' This 0 lasts only until `exIndex` is reapplied at the end, but the
                        ' change already runs `cboOrigineDati12831_SelectionChanged` once with
                        ' index 0.
                        cboOrigineDati12831.SelectedIndex = 0
                    End If

                Case 0, 1
                    Select Case cmbTipoVentilazione.SelectedIndex
                        Case -1
                            ' With no type, the list keeps its items and is only disabled.
                            cboOrigineDati12831.IsEnabled = False

                        Case My.Enumeration.TipoVentilazione.Naturale
                            cboOrigineDati12831.Items.Clear()
                            cboOrigineDati12831.Items.Add("Da UNI EN 12831:2006 - Prospetto NA.7")
                            cboOrigineDati12831.Items.Add("Inserimento manuale")
                            cboOrigineDati12831.IsEnabled = True
                            ' The NA.7 button is made visible for natural residential use, and no
                            ' branch in this method hides it again.
                            btnProspettoNA7.Visibility = Visibility.Visible

                        Case Else
                            cboOrigineDati12831.Items.Clear()
                            cboOrigineDati12831.Items.Add("Automatico (da ventilazione di riferimento)")
                            cboOrigineDati12831.Items.Add("Inserimento manuale")
                            cboOrigineDati12831.IsEnabled = True
                    End Select
                Case Else
                    Select Case cmbTipoVentilazione.SelectedIndex
                        Case -1
                            cboOrigineDati12831.IsEnabled = False
                        Case Else
                            cboOrigineDati12831.Items.Clear()
                            cboOrigineDati12831.Items.Add("Automatico (da ventilazione di riferimento)")
                            cboOrigineDati12831.Items.Add("Inserimento manuale")
                            cboOrigineDati12831.IsEnabled = True
                    End Select

            End Select
            ' A manual choice survives every rebuild. Example: with `exIndex` 1, switching from
            ' natural to mechanical keeps manual entry. With `exIndex` 0, the same switch turns
            ' the NA.7 item into the automatic copy.
            cboOrigineDati12831.SelectedIndex = exIndex
        End If

    End Sub

    ''' <summary>
    ''' RecuperaTipoVentilazione gives the zone's type. Above 0 the panel is disabled, which matches
    ''' the checkbox text limiting custom room data to natural ventilation. At 0 or below, natural
    ''' ventilation is forced and locked. Volume and area always come from xmlElemento's
    ''' Dati_Generali.
    ''' </summary>
    Private Sub CaricaVentilazioneDiZona(ZonaNC As Boolean)

        ' The type comes from `RecuperaTipoVentilazione`, not from `cmbTipoVentilazione`, so the
        ' panel state does not depend on what is shown in the type combo.
        Dim TipoVent As Integer = RecuperaTipoVentilazione()

        cmbDestinazioneUso.IsEnabled = False

        ' Above 1, the checkbox is enabled only under the winter calculation flag. At 1 or below,
        ' its enabled state is left as it was.
        If TipoVent > 1 Then
            chkVentilazione.IsEnabled = gCalcoloInvernale
            chkVentilazione.Content = "Ventilazione personalizzata (solo ventilazione naturale)"
        End If

        ' An `IsChecked` of Nothing counts as not checked here, so the panel is disabled.
        If chkVentilazione.IsChecked Then
            panTutto.IsEnabled = True
            ResetPerLocale()
        Else
            panTutto.IsEnabled = False

        End If

        ' Example: `TipoVent` 1 or 2 disables the panel even when the box is ticked. `TipoVent` 0
        ' leaves the panel as the checkbox set it and locks the type to natural.
        If TipoVent > 0 Then
            panTutto.IsEnabled = False
        End If

        If TipoVent <= 0 Then
            cmbTipoVentilazione.SelectedIndex = 0
            cmbTipoVentilazione.IsEnabled = False
        End If

        ' Volume and area are reformatted with "0.00" every time this runs, whatever they showed
        ' before.
        txtVolume.Text = Format(LoadNum(XMLValueFromPath(xmlElemento, "Dati_Generali|Volume")), "0.00")
        txtArea.Text = Format(LoadNum(XMLValueFromPath(xmlElemento, "Dati_Generali|Area")), "0.00")

    End Sub

    ''' <summary>
    ''' This is called only when the room checkbox is ticked. For a room it shows the checkbox row
    ''' and collapses the Area row; for a zone it hides both.
    ''' </summary>
    Private Sub ResetPerLocale()
        If Ventilazione_Locale = True Then
            chkVentilazione.Visibility = Visibility.Visible
            chkVentilazione.Content = "Ventilazione personalizzata (solo ventilazione naturale)"
            grdPrincipale.RowDefinitions(3).Height = GridLength.Auto
            txtVolume.IsEnabled = False
            grdDatiRiferimento.RowDefinitions(4).Height = New GridLength("0")
            txtArea.IsEnabled = False
        Else
            chkVentilazione.Visibility = Visibility.Hidden
            grdPrincipale.RowDefinitions(3).Height = New GridLength(0)
            grdDatiRiferimento.RowDefinitions(4).Height = New GridLength(0)
        End If

    End Sub

    ''' <summary>
    ''' Resets every highlight to the default grey or white first, then runs every check instead of
    ''' stopping at the first, so all errors are listed and highlighted together.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim ret As Boolean
        Dim Err As Boolean = False
        Dim myval As Single
        ' `maxval` is the upper bound shared by the reference rate, the 12831 rate, the night
        ' rate, Qop and Qos checks.
        Dim maxval As Double = 9999999
        Dim ZonaNC As Boolean = SiamoInZonaNC(xmlElemento)

        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White

        ' Each combo's border is reset to thickness 1, so only the controls failing this run end
        ' with the thickness-4 salmon border.
        cmbTipoVentilazione.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cmbTipoVentilazione.BorderThickness = New Thickness(1)

        cmbOrigineDatoQve.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cmbOrigineDatoQve.BorderThickness = New Thickness(1)

        cmbAmbiente.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cmbAmbiente.BorderThickness = New Thickness(1)

        cboPortata.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cboPortata.BorderThickness = New Thickness(1)

        cboOrigineDati12831.BorderBrush = New SolidColorBrush(Color.FromRgb(&HAC, &HAC, &HAC))
        cboOrigineDati12831.BorderThickness = New Thickness(1)

        txtTassoRicambio.Background = Brushes.White
        txtRicambio12831.Background = Brushes.White
        txtRicambioAriaExtra.Background = Brushes.White
        txtN50.Background = Brushes.White
        txtE.Background = Brushes.White
        txtF.Background = Brushes.White
        txtFCve.Background = Brushes.White
        txtRicambiNaturale.Background = Brushes.White
        txtFvet.Background = Brushes.White
        txtQop.Background = Brushes.White
        txtQos.Background = Brushes.White
        txtIndiceAffollamento.Background = Brushes.White

        ' A room without custom data passes untouched, since only the flag is saved for it.
        If Ventilazione_Locale = True Then
            ' An `IsChecked` of Nothing is not equal to False, so an indeterminate box goes on to
            ' the full checks.
            If chkVentilazione.IsChecked = False Then
                Err = False
                ret = (Err = False)
                Return ret
            End If
        End If


        ' Trim makes a description made only of spaces count as empty.
        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire una DESCRIZIONE.")
            txtDescrizione.Background = Brushes.Salmon
            Err = True
        End If

        If cmbTipoVentilazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il tipo di ventilazione.")
            cmbTipoVentilazione.BorderBrush = Brushes.Salmon
            cmbTipoVentilazione.BorderThickness = New Thickness(4)
            Err = True
        End If

        If cmbOrigineDatoQve.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per l'origine del dato della portata di ventilazione in condizioni di riferimento.")
            cmbOrigineDatoQve.BorderBrush = Brushes.Salmon
            cmbOrigineDatoQve.BorderThickness = New Thickness(4)
            Err = True
        End If

        ' The ambiente is required only while its row is visible, so the row heights set by the
        ' handlers also decide what is validated.
        If grdCondRiferimento.RowDefinitions(1).Height = GridLength.Auto Then
            If cmbAmbiente.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per l'ambiente per il calcolo della portata di ventilazione in condizioni di riferimento.")
                cmbAmbiente.BorderBrush = Brushes.Salmon
                cmbAmbiente.BorderThickness = New Thickness(4)
                Err = True
            End If
        End If

        ' Mechanical and hybrid types require a flow type in `cboPortata`; natural ventilation
        ' ignores it.
        If cmbTipoVentilazione.SelectedIndex > My.Enumeration.TipoVentilazione.Naturale AndAlso cboPortata.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di portata per il calcolo della portata di ventilazione in condizioni effettive.")
            cboPortata.BorderBrush = Brushes.Salmon
            cboPortata.BorderThickness = New Thickness(4)
            Err = True
        End If

        If gCalcoloInvernale = True Then
            ' An unticked or indeterminate 12831 box skips the 12831 origin check.
            If chk12831Personalizzata.IsChecked Then
                If cboOrigineDati12831.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per l'origine del dato per il tasso di ricambio d'aria per il calcolo secondo UNI EN 12831 .")
                    cboOrigineDati12831.BorderBrush = Brushes.Salmon
                    cboOrigineDati12831.BorderThickness = New Thickness(4)
                    Err = True
                End If
            End If

        End If

        ' The rate is checked only for origins after NonDefinita, which relies on the
        ' OrigineDatoQve order. Accepted values are greater than 0 and at most maxval.
        If cmbOrigineDatoQve.SelectedIndex > OrigineDatoQve.NonDefinita Then
            myval = LoadNum(txtTassoRicambio.Text)
            If myval <= 0 Or myval > maxval Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il tasso di ricambio d'aria pe ril calcolo della portata di ventilazione in condizioni di riferimento.")
                txtTassoRicambio.Background = Brushes.Salmon
                Err = True
            End If
        End If

        If gCalcoloInvernale = True Then
            If chk12831Personalizzata.IsChecked Then
                ' Only manual entry checks the 12831 rate. The other index is not validated here.
                If cboOrigineDati12831.SelectedIndex = 1 Then
                    myval = LoadNum(txtRicambio12831.Text)
                    If myval <= 0 Or myval > maxval Then
                        ucMsg.NuovoMessaggio(0, "Inserire un valore per l'origine del dato per il tasso di ricambio d'aria per il calcolo secondo UNI EN 12831 .")
                        txtRicambio12831.Background = Brushes.Salmon
                        Err = True
                    End If
                End If
            End If
        End If

        ' Night ventilation is validated only for types at or above Meccanica, the same set that
        ' the tests greater than Naturale select.
        If cmbTipoVentilazione.SelectedIndex >= My.Enumeration.TipoVentilazione.Meccanica Then

            If chkVentilazioneNotturna.IsChecked Then
                myval = LoadNum(txtRicambioAriaExtra.Text)
                If myval <= 0 Or myval > maxval Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per il tasso di ricambio d'aria della ventilazione notturna.")
                    txtRicambioAriaExtra.Background = Brushes.Salmon
                    Err = True
                End If
            End If
        End If

        ' Ranges for mechanical and hybrid types: n50, f and FCve must be greater than 0 and at
        ' most 100; e must be greater than 0 and at most 1.
        If cmbTipoVentilazione.SelectedIndex > My.Enumeration.TipoVentilazione.Naturale Then

            myval = LoadNum(txtN50.Text)
            ' Example: an n50 of 0 or 150 fails and 4.5 passes. For e, 1.2 fails and 0.07 passes.
            If myval <= 0 Or myval > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il tasso di ricambio d'aria da un adifferenza tra interno e esterno di 50 Pa .")
                txtN50.Background = Brushes.Salmon
                Err = True
            End If
            myval = LoadNum(txtE.Text)
            If myval <= 0 Or myval > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il coefficiente e di esposizione al vento.")
                txtE.Background = Brushes.Salmon
                Err = True
            End If
            myval = LoadNum(txtF.Text)
            If myval <= 0 Or myval > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il coefficiente f di esposizione al vento.")
                txtF.Background = Brushes.Salmon
                Err = True
            End If
            myval = LoadNum(txtFCve.Text)
            If myval <= 0 Or myval > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il fattore di efficienza della regolazione dell'impianto.")
                txtFCve.Background = Brushes.Salmon
                Err = True
            End If
        End If

        If cmbTipoVentilazione.SelectedIndex = My.Enumeration.TipoVentilazione.Ibrida Then
            myval = LoadNum(txtRicambiNaturale.Text)
            If myval <= 0 Or myval > 100 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il ricambio d'aria naturale quando l'impianto è spento.")
                txtRicambiNaturale.Background = Brushes.Salmon
                Err = True
            End If
        End If

        ' ZonaNC elements show fve,t as "1" with the field locked, so it is not checked for them.
        If Not ZonaNC Then
            myval = LoadNum(txtFvet.Text)
            If myval <= 0 Or myval > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il fattore di correzione fve,t.")
                txtFvet.Background = Brushes.Salmon
                Err = True
            End If
        End If


        ' Qop and Qos may be 0; ns must lie between 0 and 1.
        If cmbOrigineDatoQve.SelectedIndex = OrigineDatoQve.Progetto Then
            myval = LoadNum(txtQop.Text)
            ' Progetto accepts a Qop or Qos of 0 but not a negative value.
            If myval < 0 Or myval > maxval Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per la portata d'aria esterna.")
                txtQop.Background = Brushes.Salmon
                Err = True
            End If
        End If

        If cmbOrigineDatoQve.SelectedIndex = OrigineDatoQve.Progetto Then
            myval = LoadNum(txtQos.Text)
            If myval < 0 Or myval > maxval Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per la portata d'aria di estrazione.")
                txtQos.Background = Brushes.Salmon
                Err = True
            End If
        End If

        If cmbOrigineDatoQve.SelectedIndex = OrigineDatoQve.Progetto Then
            myval = LoadNum(txtIndiceAffollamento.Text)
            If myval < 0 Or myval > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per l'indice di affollamento.")
                txtIndiceAffollamento.Background = Brushes.Salmon
                Err = True
            End If
        End If

        ret = (Err = False)

        Return ret

    End Function

    ''' <summary>
    ''' Rebuilds the Ventilazione node from scratch: an existing node loses all its children and is
    ''' refilled. Codes are SelectedIndex + 1, so an empty combo saves 0. SelectedValue is the item
    ''' string, since no SelectedValuePath is set.
    ''' </summary>
    Private Sub SalvaXmlVentilazione(xnodezona As Chilkat.Xml)

        Dim xchildnode As Chilkat.Xml
        Dim xchild1, xchild2 As Chilkat.Xml
        Dim xNodeChildDES As Chilkat.Xml
        Dim xNotturna As Chilkat.Xml
        Dim xdatiRicambio12831 As Chilkat.Xml
        Dim xOrigineDati As Chilkat.Xml

        ' An existing Ventilazione child is reused. Otherwise a new empty one is appended to
        ' `xnodezona`.
        xchild1 = XMLPointerToPath(xnodezona, "Ventilazione")
        If xchild1 Is Nothing Then
            xchild1 = xnodezona.NewChild("Ventilazione", "")
        Else
            ' Removing only the children keeps the node itself, so its position among
            ' `xnodezona`'s children does not change.
            xchild1.RemoveAllChildren()

        End If
        If Ventilazione_Locale = True Then
            ' For a room the flag is always written first, so a non-custom room's node holds
            ' exactly one child.
            xchild1.NewChild("Ventilazione_Personalizzata", IIf(chkVentilazione.IsChecked, "True", "False"))
            ' A non-custom room stores only this flag; leggiVentilazione recognises that by the
            ' child count.
            If chkVentilazione.IsChecked = False Then Exit Sub
        End If
        ' Both flags are written as "True" for every saved node that goes past the room check.
        xchild1.NewChild("Riscaldamento", "True")
        xchild1.NewChild("Raffrescamento", "True")

        'Descrizione
        xchild1.NewChild("Descrizione", txtDescrizione.Text)
        'Destinazione uso
        xNodeChildDES = xchild1.NewChild("Destinazione_Uso", "")
        ' Codes are the index plus 1. For example, use index 3 is saved as 4 and read back as 3 by
        ' `leggiVentilazione`.
        xNodeChildDES.NewChild("Codice", cmbDestinazioneUso.SelectedIndex + 1)
        xNodeChildDES.NewChild("Descrizione", cmbDestinazioneUso.SelectedValue)
        'Fattore Bve
        xchild1.NewChild("Bve", ReplaceComma(LoadNum(txtBve.Value.ToString)))

        ' Origine dati Qve
        xchildnode = xchild1.NewChild("Origine_Tasso_Ricambio", "")
        xchildnode.NewChild("Codice", cmbOrigineDatoQve.SelectedIndex + 1)
        xchildnode.NewChild("Descrizione", cmbOrigineDatoQve.SelectedValue)

        ' With no ambiente selected, the Ambiente node is omitted entirely.
        If Not cmbAmbiente.SelectedIndex = -1 Then
            xchildnode = xchild1.NewChild("Ambiente", "")
            xchildnode.NewChild("Codice", cmbAmbiente.SelectedIndex + 1)
            xchildnode.NewChild("Descrizione", cmbAmbiente.SelectedValue)
        End If

        xchild1.NewChild("Area", ReplaceComma(LoadNum(txtArea.Text)))
        xchild1.NewChild("Tasso_Ricambio_Aria", ReplaceComma(LoadNum(txtTassoRicambio.Text)))
        xchild1.NewChild("Fvet", ReplaceComma(LoadNum(txtFvet.Text)))
        xchild1.NewChild("Qop", ReplaceComma(LoadNum(txtQop.Text)))
        xchild1.NewChild("Qos", ReplaceComma(LoadNum(txtQos.Text)))
        xchild1.NewChild("Ns", ReplaceComma(LoadNum(txtIndiceAffollamento.Text)))

        ' Dati_12831 is written only under regularPROVersion. Its rate is written from the raw
        ' text, and leggiVentilazione passes it through LoadNum when reading back.
        If regularPROVersion = True Then
            ' The 12831 origin is saved as index + 1, so manual entry is saved as 2.
            xdatiRicambio12831 = xchild1.NewChild("Dati_12831", "")

            xOrigineDati = xdatiRicambio12831.NewChild("Origine_Dei_Dati", "")
            xOrigineDati.NewChild("Codice", cboOrigineDati12831.SelectedIndex + 1)
            xOrigineDati.NewChild("Descrizione", cboOrigineDati12831.SelectedValue)

            xdatiRicambio12831.NewChild("Tasso_Ricambio_Aria", ReplaceComma(txtRicambio12831.Text))

        End If

        xchildnode = xchild1.NewChild("Tipo_Ventilazione", "")
        xchildnode.NewChild("Codice", cmbTipoVentilazione.SelectedIndex + 1)
        xchildnode.NewChild("Descrizione", cmbTipoVentilazione.SelectedValue)

        ' This node is written for every type; leggiVentilazione reads it only when the type index
        ' is above 0.
        xchildnode = xchild1.NewChild("Ventilazione_Meccanica", "")
        xchild2 = xchildnode.NewChild("Tipo_Portata", "")
        xchild2.NewChild("Codice", cboPortata.SelectedIndex + 1)
        xchild2.NewChild("Descrizione", cboPortata.SelectedValue)

        xchildnode.NewChild("Ricambi_50", ReplaceComma(LoadNum(txtN50.Text)))
        xchildnode.NewChild("Coefficiente_e", ReplaceComma(LoadNum(txtE.Text)))
        xchildnode.NewChild("Coefficiente_f", ReplaceComma(LoadNum(txtF.Text)))
        xchildnode.NewChild("Ricambi_Naturale", ReplaceComma(LoadNum(txtRicambiNaturale.Text)))
        xchildnode.NewChild("Fcve", ReplaceComma(LoadNum(txtFCve.Text)))

        xNotturna = xchildnode.NewChild("Ventilazione_Notturna", "")

        ' The comparison with True writes "False" for both an unticked and an indeterminate box.
        ' `leggiVentilazione` ticks the box again only on "True".
        xNotturna.NewChild("Stato", IIf(chkVentilazioneNotturna.IsChecked = True, "True", "False"))
        xNotturna.NewChild("Tasso_Ricambio_Aria", ReplaceComma(LoadNum(txtRicambioAriaExtra.Text)))

        ' Rounded to 3 decimals, for example 12.34567 becomes 12.346, and turned into text in the
        ' current culture.
        xchild1.NewChild("Qve_Des", ReplaceComma(Math.Round(QveDes, 3).ToString))
        xchild1.NewChild("Qve_Extra", ReplaceComma(Math.Round(QveExtra, 3).ToString))
        xchild1.NewChild("Qve", ReplaceComma(Math.Round(Qve, 3).ToString))
        xchild1.NewChild("Hveadj", ReplaceComma(Math.Round(hveadj, 3).ToString))

    End Sub

    ''' <summary>
    ''' Copies the reference rate to the 12831 rate when the 12831 origin is 0. Outside ZonaNC this
    ''' happens only for uses above 1 or non-natural types. For uses 0 and 1 with natural
    ''' ventilation, origin 0 means the NA.7 table and nothing is copied.
    ''' </summary>
    Private Sub ScriviRicambio12831()

        ' Both tests in the Else branch can hold at once, for example use 5 with mechanical
        ' ventilation. The copy then simply runs twice with the same text.
        If SiamoInZonaNC(xmlElemento) = True Then
            If cboOrigineDati12831.SelectedIndex = 0 Then
                txtRicambio12831.Text = txtTassoRicambio.Text
            End If
        Else
            ' Example: use 0 with natural ventilation copies nothing, use 0 with mechanical
            ' ventilation copies through the type test, and use 5 with natural ventilation copies
            ' through this test.
            If cmbDestinazioneUso.SelectedIndex > 1 Then
                If cboOrigineDati12831.SelectedIndex = 0 Then
                    txtRicambio12831.Text = txtTassoRicambio.Text
                End If
            End If

            If cmbTipoVentilazione.SelectedIndex > 0 Then
                If cboOrigineDati12831.SelectedIndex = 0 Then
                    txtRicambio12831.Text = txtTassoRicambio.Text
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the reference fields from a fixed table indexed by use and ambiente. ricambiovalore
    ''' goes to the crowding index ns, ripvalore to Qop, and ripestrazione to Qos or to the rate.
    ''' dervalue marks a pair with no tabulated rate, setestrazione a pair sized on extraction, and
    ''' setnodati a pair whose Qop is shown as "CALC". A pair with no matching case leaves every
    ''' flag False and both values 0, so nothing is written.
    ''' </summary>
    Private Sub CalcolaQve(PercentualeNs As Integer, ambienteLindex As Integer, DestUsoLindex As Integer, OrigineDatoQveLIndex As Integer)
        ' The flags start False and the values 0 on every call, so only the matched case sets
        ' anything.
        Dim dervalue As Boolean
        Dim setestrazione As Boolean
        Dim ripvalore As Single = 0
        Dim ripestrazione As Single = 0
        Dim ricambiovalore As Single
        Dim setnodati As Boolean

        ' Uses 11 and 13 and no use (-1) have no case, so nothing is written for them. Use 13
        ' still shows a residential ambiente list in `cmbAmbiente`.
        Select Case DestUsoLindex
            Case 0, 1
                Select Case ambienteLindex
                    Case 0
                        ricambiovalore = 0.04
                        ripvalore = 11
                    Case 1
                        ' With `setestrazione` the extraction value becomes the rate itself: 4 is
                        ' shown as "4.00", and Qop and Qos read "Estrazioni".
                        setestrazione = True
                        ripestrazione = 4

                    Case 2
                        ricambiovalore = 0.6
                        ripvalore = 9
                        setnodati = True
                    Case 3
                        ricambiovalore = 0.1
                        ripvalore = 11

                    Case 4
                        ricambiovalore = 0.05
                        ripvalore = 11

                    Case 5
                        ' `ripestrazione` without `setestrazione` takes the ElseIf branch below.
                        ' Qos shows "16.50", Qop "---" and the rate "CALC".
                        ripestrazione = 16.5

                    Case 6
                        setestrazione = True
                        ripestrazione = 4

                End Select

            Case 2 'Alberghi
                Select Case ambienteLindex
                    Case 0
                        ricambiovalore = 0.2
                        ripvalore = 11

                    Case 1
                        ricambiovalore = 0.6
                        ripvalore = 5.5
                        setnodati = True
                    Case 2
                        ' With dervalue and setnodati but no values, only NonDefinita writes
                        ' anything, putting "---" in every field. Other origins leave the fields
                        ' as they were.
                        setnodati = True
                        dervalue = True
                    Case 3
                        dervalue = True

                    Case 4
                        ricambiovalore = 0.05
                        ripvalore = 11

                    Case 5
                        dervalue = True
                End Select

            Case 3
                Select Case ambienteLindex
                    Case 0
                        ricambiovalore = 0.06
                        ripvalore = 11

                    Case 1
                        ricambiovalore = 0.12
                        ripvalore = 11

                    Case 2
                        ricambiovalore = 0.6
                        ripvalore = 10

                        setnodati = True

                    Case 3
                        ricambiovalore = 0.08
                        ripvalore = 7

                    Case 4
                        setestrazione = True
                        ripestrazione = 8

                End Select

            Case 4
                Select Case ambienteLindex
                    Case 0
                        ricambiovalore = 0.08
                        ripvalore = 11

                    Case 1
                        ricambiovalore = 0.12
                        ripvalore = 11

                    Case 2
                        ricambiovalore = 0.08
                        ripvalore = 11

                    Case 3
                        dervalue = True

                    Case 4
                        ricambiovalore = 0.2
                        ripvalore = 8.5

                    Case 5
                        ricambiovalore = 0.2
                        ripvalore = 11

                    Case 6
                        dervalue = True

                    Case 7
                        setestrazione = True
                        ripestrazione = 8

                End Select

            Case 5
                Select Case ambienteLindex
                    Case 0
                        dervalue = True
                    Case 1
                        ricambiovalore = 1.5
                        ripvalore = 5.5
                        setnodati = True

                    Case 2
                        ricambiovalore = 1.5
                        ripvalore = 12.5
                        setnodati = True

                    Case 3
                        ricambiovalore = 1.5
                        ripvalore = 10
                        setnodati = True

                    Case 4
                        setestrazione = True
                        ripestrazione = 8

                    Case 5
                        ricambiovalore = 0.5
                        ripvalore = 10
                        setnodati = True

                    Case 6
                        setestrazione = True
                        ripestrazione = 8
                End Select

            Case 6
                Select Case ambienteLindex
                    Case 0
                        ricambiovalore = 0.3
                        ripvalore = 6
                        setnodati = True

                    Case 1
                        ricambiovalore = 0.3
                        ripvalore = 5.5
                        setnodati = True

                    Case 2
                        ripestrazione = 1.5

                    Case 3
                        ricambiovalore = 0.8
                        ripvalore = 6
                        setnodati = True

                    Case 4
                        setestrazione = True
                        ripestrazione = 8
                End Select

            Case 7
                Select Case ambienteLindex
                    Case 0
                        ricambiovalore = 0.8
                        ripvalore = 11

                    Case 1
                        ricambiovalore = 0.8
                        ripvalore = 6

                    Case 2
                        ricambiovalore = 0.6
                        ripvalore = 10

                    Case 3
                        ricambiovalore = 1
                        ripvalore = 16.5
                        setnodati = True

                    Case 4
                        ripestrazione = 16.5

                    Case 5
                        setestrazione = True
                        ripestrazione = 8
                End Select

            Case 8
                Select Case ambienteLindex
                    Case 0
                        dervalue = True

                    Case 1
                        ricambiovalore = 0.25
                        ripvalore = 6.5

                    Case 2
                        ricambiovalore = 0.2
                        ripvalore = 14

                    Case 3
                        ricambiovalore = 0.1
                        ripvalore = 11.5

                    Case 4
                        ricambiovalore = 0.1
                        ripvalore = 9

                    Case 5
                        ricambiovalore = 0.2
                        ripvalore = 9

                    Case 6
                        ricambiovalore = 0.2
                        ripvalore = 10

                End Select

            Case 9
                Select Case ambienteLindex
                    Case 0
                        ripestrazione = 2.5

                    Case 1
                        setestrazione = True
                        ripestrazione = 8

                    Case 2
                        ripestrazione = 2.5

                End Select

            Case 10
                Select Case ambienteLindex
                    Case 0
                        dervalue = True

                    Case 1
                        ricambiovalore = 0.6
                        ripvalore = 10

                    Case 2
                        ricambiovalore = 0.2
                        ripvalore = 16.5
                        setnodati = True

                    Case 3
                        ricambiovalore = 1.5
                        ripvalore = 6.5
                        setnodati = True

                    Case 4, 5
                        setestrazione = True
                        ripestrazione = 8

                End Select

            Case 12
                Select Case ambienteLindex
                    Case 0
                        ricambiovalore = 0.4
                        ripvalore = 4

                    Case 1
                        ricambiovalore = 0.45
                        ripvalore = 5

                    Case 2
                        ricambiovalore = 0.45
                        ripvalore = 6

                    Case 3
                        ricambiovalore = 0.45
                        ripvalore = 7

                    Case 4
                        ricambiovalore = 0.6
                        ripvalore = 7

                    Case 5
                        dervalue = True

                    Case 6
                        setestrazione = True
                        ripestrazione = 8

                    Case 7
                        ripvalore = 6
                        dervalue = True

                    Case 8
                        ricambiovalore = 0.5
                        ripvalore = 7

                    Case 9
                        ricambiovalore = 0.3
                        ripvalore = 7

                    Case 10

                        ricambiovalore = 0.3
                        ripvalore = 6
                End Select

        End Select

        ' A pair without a tabulated rate is an error only when the origin is NonDefinita; the
        ' fields are set to "---" and nothing else is filled.
        If dervalue = True And OrigineDatoQveLIndex = OrigineDatoQve.NonDefinita Then
            ucMsg.NuovoMessaggio(0, "Tasso di ricambio d'aria non disponibile. Inserire il valore manualmente.")
            txtQop.Text = "---"
            txtQos.Text = "---"
            txtIndiceAffollamento.Text = "---"
            txtTassoRicambio.Text = "---"

            ' Focus is only moved when the combo can take it.
            If cmbOrigineDatoQve.Visibility = Visibility.Visible And cmbOrigineDatoQve.IsEnabled Then
                cmbOrigineDatoQve.Focus()
            End If
            Exit Sub
        End If

        'Compilo i dati
        If setestrazione = True Then
            ' Format uses the current culture, so 8 shows as "8.00" or "8,00".
            txtTassoRicambio.Text = Format(ripestrazione, "0.00")
            txtQop.Text = "Estrazioni"
            txtQos.Text = "Estrazioni"
            txtIndiceAffollamento.Text = "---"
            Exit Sub
        End If

        ' Example: use 3, ambiente 0 gives Qop "11.00", ns "0.06", Qos "---" and the rate "CALC".
        ' Use 12, ambiente 7 has ripvalore 6 with dervalue, so outside NonDefinita it shows Qop 6
        ' and ns 0.
        If ripvalore > 0 Then
            If setnodati Then
                txtQop.Text = "CALC"
            Else
                ' Example: use 8 with ambiente 2 gives Qop "14.00" and ns "0.20". Use 2 with
                ' ambiente 1 sets setnodati, so Qop shows "CALC" and ns "0.60".
                txtQop.Text = Format(ripvalore, "0.00")
            End If
            txtIndiceAffollamento.Text = Format(ricambiovalore, "0.00")
            txtQos.Text = "---"
            txtTassoRicambio.Text = "CALC"
        ElseIf ripestrazione > 0 Then

            txtTassoRicambio.Text = "CALC"

            If setnodati Then
                txtQop.Text = "CALC"
            Else
                txtQop.Text = "---"
            End If
            txtIndiceAffollamento.Text = "---"

            txtQos.Text = Format(ripestrazione, "0.00")
        End If
    End Sub

    ''' <summary>
    ''' Clears all inputs. Setting the indexes to -1 raises the SelectionChanged handlers. The 12831
    ''' checkbox is offered only for a room; a zone shows the 12831 grid directly.
    ''' </summary>
    Private Sub AzzeraCampi()

        ' Unchecking first raises `chkVentilazione_Unchecked` when the box was ticked, which
        ' reloads the zone context before the fields are cleared.
        If Ventilazione_Locale Then chkVentilazione.IsChecked = False

        txtDescrizione.Text = ""
        ' The use is cleared before the origin and the ambiente because its handler rebuilds both
        ' lists. Clearing them afterwards leaves all three at -1.
        cmbDestinazioneUso.SelectedIndex = -1
        cmbOrigineDatoQve.SelectedIndex = -1
        cmbAmbiente.SelectedIndex = -1
        txtArea.Text = ""
        txtTassoRicambio.Text = ""
        txtQop.Text = ""
        txtQos.Text = ""
        txtIndiceAffollamento.Text = ""
        txtE.Text = Nothing
        txtF.Text = Nothing
        txtFCve.Text = Nothing
        txtFvet.Text = Nothing
        txtN50.Text = Nothing


        ' The type is cleared last among the combos. When a type was selected, its handler runs
        ' here with no use, and its closing rules select origin 1 and lock the combo.
        cmbTipoVentilazione.SelectedIndex = -1

        chk12831Personalizzata.IsChecked = False
        ' The 12831 origin is cleared and its rate emptied. `AbilitaCombo12831` rebuilds the list
        ' later, when use and type are set again.
        cboOrigineDati12831.SelectedIndex = -1
        txtRicambio12831.Text = Nothing

        ' For a room, the checkbox is visible and the grid hidden until it is ticked. For a zone,
        ' the checkbox is hidden and the grid shown.
        If Ventilazione_Locale Then
            chk12831Personalizzata.Visibility = Visibility.Visible
            grd12831.Visibility = Visibility.Hidden
        Else
            chk12831Personalizzata.Visibility = Visibility.Hidden
            grd12831.Visibility = Visibility.Visible

        End If

    End Sub

    ''' <summary>
    ''' After clearing, ZonaNC elements get the fixed natural setup and a room takes its use from
    ''' its own Dati_Generali.
    ''' </summary>
    Public Sub ResetForm()
        AzzeraCampi()
        Dim ZonaNC As Boolean = SiamoInZonaNC(xmlElemento)

        If ZonaNC Then
            cmbDestinazioneUso.SelectedIndex = -1
            cmbDestinazioneUso.IsEnabled = False
            txtFvet.IsEnabled = False
            btnFveT.IsEnabled = False
            ' The type is set before the origin because the type handler reloads the origin list
            ' and closes by forcing origin 1 when there is no use.
            cmbTipoVentilazione.SelectedIndex = 0
            cmbTipoVentilazione.IsEnabled = False
            cmbOrigineDatoQve.IsEnabled = False
            cmbOrigineDatoQve.SelectedIndex = 1
        Else
            cmbDestinazioneUso.IsEnabled = True
            cmbOrigineDatoQve.IsEnabled = True
            cmbTipoVentilazione.IsEnabled = True
            cmbDestinazioneUso.SelectedIndex = -1
            txtFvet.IsEnabled = True
            btnFveT.IsEnabled = True
        End If
        ' The ambiente is disabled last, after any handler raised above may have enabled it.
        cmbAmbiente.IsEnabled = False

        If ZonaNC = False Then
            If Ventilazione_Locale = True Then
                ' Under Option Compare Text any non-empty code compares greater than "". The room
                ' takes its own Dati_Generali use code minus 1, for example code 3 gives index 2.
                If XMLValueFromPath(xmlElemento, "Dati_Generali|Destinazione_Uso|Codice") > "" Then
                    cmbDestinazioneUso.SelectedIndex = LoadNum(XMLValueFromPath(xmlElemento, "Dati_Generali|Destinazione_Uso|Codice")) - 1
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Nothing is written when validation fails. ScriviRicambio12831 runs after Applica so it
    ''' copies the rate CalcolaQve has just produced.
    ''' </summary>
    Public Sub Salva()
        ' Validation and recomputation happen in `Applica`. A False result leaves the XML
        ' untouched and keeps the messages posted by `ValidateForm` on screen.
        If Applica() Then
            ScriviRicambio12831()
            ' The data are written to `xmlElemento`, never to `xmlelz`. A room that was showing
            ' its zone's data therefore saves into its own node.
            SalvaXmlVentilazione(xmlElemento)
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If

    End Sub

    ''' <summary>
    ''' Origins before Progetto are recomputed from the table, which replaces table-driven values
    ''' shown on screen. The comparison relies on the OrigineDatoQve order.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim ret As Boolean = False

        If ValidateForm() Then
            If cmbOrigineDatoQve.SelectedIndex < My.Enumeration.OrigineDatoQve.Progetto Then
                ' The table values are written after `ValidateForm` has checked the screen, so
                ' `Salva` stores the recomputed Qop, Qos, ns and rate fields.
                CalcolaQve(0, cmbAmbiente.SelectedIndex, cmbDestinazioneUso.SelectedIndex, cmbOrigineDatoQve.SelectedIndex)
            End If

            ret = True
        End If

        Return ret
    End Function

    Public Function Azzera() As Boolean
        ResetForm()
    End Function

#End Region

End Class
