' Edits one component bordering another space (opaque, transparent or thermal bridge), stored in
' the Chilkat Xml element xmlElemento. CaricaDati fills the controls from that element, and
' creaXMLambientiClimatizzati writes the edited values back to it as child nodes. The caller must
' set xmlElemento and livello before the Loaded event. That event resets the controls, rebuilds
' the data-origin list for the component type, lays out the grid rows with GestioneForm, and then
' loads the saved data. The exposure and data-origin combo boxes decide which rows and frames are
' visible, and thermal bridges are handed to the embedded ucTrasmPT. Option Compare Text makes
' every string comparison here case-insensitive, including the tipoComp checks.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Chilkat

Partial Public Class ucAmbientiAdiacenti

    ''' <summary>
    ''' Shared by both directions: CaricaDati reads it and creaXMLambientiClimatizzati adds children
    ''' to it. inizializza also passes it to ucPT, so it must be assigned before the control loads.
    ''' </summary>
    Public xmlElemento As Xml
    ''' <summary>
    ''' Kept as a string but compared both to "1" (PRO exposure lock) and to the number 0
    ''' (temperatures shown and saved). Both rely on VB implicit conversion, so it should hold a
    ''' numeric text.
    ''' </summary>
    Public livello As String
    ''' <summary>
    ''' Becomes False when CaricaComp runs while bCarica is False, and True again after a successful
    ''' Salva.
    ''' </summary>
    Public bSaved As Boolean = True

    ''' <summary>
    ''' Carries the exposure acronym converted from the selected description, not the combo index.
    ''' </summary>
    Public Event esposizioneCambiata(strEsposizione As String)

    ''' <summary>
    ''' Created once with the control and reused. inizializza clears grdPT before adding it again,
    ''' so Azzera does not stack copies.
    ''' </summary>
    Dim ucPT = New ucTrasmPT

    Private bCarica As Boolean
    ''' <summary>
    ''' Expected to be "Opaco", "Trasparente" or "Ponte termico". It selects the archive section,
    ''' the visible frames and the save path.
    ''' </summary>
    Private tipoComp As String = ""

    ''' <summary>
    ''' tipoComp is only stored here. Everything that depends on it runs later, from the Loaded
    ''' handler.
    ''' </summary>
    Public Sub New(ByVal tipoComponente As String)

        InitializeComponent()

        tipoComp = tipoComponente
    End Sub


    ''' <summary>
    ''' The order matters. inizializza fills the combos before CambiaTipoComponente rebuilds the
    ''' origin list, GestioneForm lays out rows for that list, and CaricaDati runs last so the saved
    ''' values replace the defaults.
    ''' </summary>
    Private Sub ucAmbientiAdiacenti_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        inizializza()

        CambiaTipoComponente()

        GestioneForm()

        AddHandler txtCodiceStruttura.CaricaComponenti, AddressOf CaricaComp
        AddHandler txtCodiceStruttura.CaricaDati, AddressOf CaricaDatiCompN

        CaricaDati()
    End Sub

    ''' <summary>
    ''' PreviewMouseWheel tunnels, so this runs before inner controls take the wheel and scrolls the
    ''' outer viewer instead. A notch with Delta 120 lowers the offset by 120, which scrolls up.
    ''' </summary>
    Private Sub panMain_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles panMain.PreviewMouseWheel
        scr.ScrollToVerticalOffset(scr.ContentVerticalOffset - e.Delta)
    End Sub

    ''' <summary>
    ''' Index 1 is "Divisorio interno" and index 2 is "Vicini assenti", the second only when
    ''' getVicini added it. Both force the origin to "Da progetto" and hide rows 6–7 and the
    ''' temperatures. Setting the origin index can fire GestioneForm, which may show row 7 and the
    ''' temperature frame again, so the hiding has to come after it.
    ''' </summary>
    Private Sub cboEsposizione_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles cboEsposizione.SelectionChanged
        Dim i As Integer

        RaiseEvent esposizioneCambiata(mAltro.ConvertiEsposizioneDaDescrizione(CStr(cboEsposizione.SelectedValue), i))

        Select Case cboEsposizione.SelectedIndex
            Case 1
                If tipoComp = "Ponte termico" Then
                    MsgBox("Impossibile selezionare l'esposizione 'Divisorio interno' se il tipo di componente è un 'ponte termico'!.", MsgBoxStyle.Critical)
                    ' Resetting to 0 re-enters this handler with index 0. That raises the event
                    ' again and restores the rows through Case Else.
                    cboEsposizione.SelectedIndex = 0
                    Exit Sub
                End If

                cmbOrigineDatiIU.IsEnabled = False
                cmbOrigineDatiIU.SelectedIndex = 0

                grdDivisorio.RowDefinitions(6).Height = New GridLength(0)
                grdDivisorio.RowDefinitions(7).Height = New GridLength(0)

                frmTemperature.Visibility = Windows.Visibility.Collapsed
            Case 2
                cmbOrigineDatiIU.IsEnabled = False
                cmbOrigineDatiIU.SelectedIndex = 0

                grdDivisorio.RowDefinitions(6).Height = New GridLength(0)
                grdDivisorio.RowDefinitions(7).Height = New GridLength(0)

                frmTemperature.Visibility = Windows.Visibility.Collapsed
            Case Else
                grdDivisorio.RowDefinitions(6).Height = GridLength.Auto
                grdDivisorio.RowDefinitions(7).Height = GridLength.Auto
                frmTemperature.Visibility = Windows.Visibility.Visible
                cmbOrigineDatiIU.IsEnabled = True
                ' GestioneForm can collapse the temperature frame again when livello is not 0,
                ' overriding the Visible just set.
                GestioneForm()
        End Select
    End Sub

    Private Sub cmbOrigineDatiIU_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles cmbOrigineDatiIU.SelectionChanged
        ' Thermal bridges keep the divisorio frame collapsed, so their row layout is never
        ' recomputed.
        If tipoComp <> "Ponte termico" Then
            GestioneForm()
        End If
    End Sub
    Private Sub cmbUg_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles cmbUg.SelectionChanged
        ' The value is looked up from the glass index and the frame index together, so a change to
        ' either combo refreshes it. The same call runs in the cmbUf handler.
        txtTrasmittanza.Text = mFunction.SelezionaTrasmittanzaTermicaProspettoC3(cmbUg.SelectedIndex, cmbUf.SelectedIndex).ToString("N02")
    End Sub
    Private Sub cmbUf_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles cmbUf.SelectionChanged
        txtTrasmittanza.Text = mFunction.SelezionaTrasmittanzaTermicaProspettoC3(cmbUg.SelectedIndex, cmbUf.SelectedIndex).ToString("N02")
    End Sub

    Private Sub btnProspF1F2_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnProspF1F2.Click
        Dim p As String()
        Dim frmProspetto As New frmProspettoNew

        frmProspetto.NomeFile = "11300-1_ProspettoC3.htm"
        frmProspetto.dimensionaFrm()

        If frmProspetto.ShowDialog Then
            ' The dialog returns one string split on the "?mci?" marker: p(0) is the frame index,
            ' p(1) the glass index and p(2) the transmittance.
            p = frmProspetto.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.None)

            cmbUg.SelectedIndex = mGlobalFunctions.LoadNum(p(1))
            cmbUf.SelectedIndex = mGlobalFunctions.LoadNum(p(0))
            ' Setting the two combos above fires their handlers, which recompute the transmittance
            ' from the table. This line then overwrites it with the value the dialog returned.
            txtTrasmittanza.Text = mGlobalFunctions.LoadNum(p(2)).ToString("N02")
        End If
    End Sub

    Private Sub btnCalcTemperature_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCalcTemperature.Click
        Dim T As Single

        ' All twelve months get the zone's heating set-point temperature. The text is assigned
        ' unformatted until each box loses focus and ValidateTemp runs.
        T = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlzona, "Dati_Generali|Temperatura_Interna|Riscaldamento|Temperatura"))

        txtTGen.Text = T
        txtTFeb.Text = T
        txtTMar.Text = T
        txtTApr.Text = T
        txtTMag.Text = T
        txtTGiu.Text = T
        txtTLug.Text = T
        txtTAgo.Text = T
        txtTSet.Text = T
        txtTOtt.Text = T
        txtTNov.Text = T
        txtTDic.Text = T
    End Sub

    Private Sub txtTGen_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTGen.LostFocus
        ValidateTemp(txtTGen)
    End Sub

    Private Sub txtTFeb_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTFeb.LostFocus
        ValidateTemp(txtTFeb)
    End Sub

    Private Sub txtTMar_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTMar.LostFocus
        ValidateTemp(txtTMar)
    End Sub

    Private Sub txtTApr_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTApr.LostFocus
        ValidateTemp(txtTApr)
    End Sub

    Private Sub txtTMag_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTMag.LostFocus
        ValidateTemp(txtTMag)
    End Sub

    Private Sub txtTGiu_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTGiu.LostFocus
        ValidateTemp(txtTGiu)
    End Sub

    Private Sub txtTLug_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTLug.LostFocus
        ValidateTemp(txtTLug)
    End Sub

    Private Sub txtTAgo_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTAgo.LostFocus
        ValidateTemp(txtTAgo)
    End Sub

    Private Sub txtTSet_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTSet.LostFocus
        ValidateTemp(txtTSet)
    End Sub

    Private Sub txtTOtt_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTOtt.LostFocus
        ValidateTemp(txtTOtt)
    End Sub

    Private Sub txtTNov_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTNov.LostFocus
        ValidateTemp(txtTNov)
    End Sub

    Private Sub txtTDic_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtTDic.LostFocus
        ValidateTemp(txtTDic)
    End Sub

#Region "GESTIONE FORM"

    ''' <summary>
    ''' Returns True only when the structure code exists in the archive section for tipoComp. In
    ''' that case it also copies the transmittance, the description and, for windows, the area into
    ''' the controls. It returns the default False when the code is missing or belongs to a
    ''' non-internal orientation.
    ''' </summary>
    Private Function CaricaDatiCompN() As Boolean
        Dim T As Single
        Dim xmlComp As Xml
        Dim tipoVetro As Integer
        Dim Ag, Af, Ap As Single
        Dim codComp As Integer
        Dim Area As Single
        Dim Str As String

        ' Any other tipoComp leaves Str unassigned, so the lookup below gets Nothing as the
        ' section.
        Select Case tipoComp
            Case "Opaco"
                Str = "Opachi"
            Case "Trasparente"
                Str = "Trasparenti"
            Case "Ponte termico"
                Str = "Ponti_Termici"
        End Select

        ' The lookup fills xmlComp, which every read below depends on.
        If VerificaCodiceEsistente(txtCodiceStruttura.txtBoxCodice.Text, xmlComp, Str) Then
            'controllo che il codice della struttura esista ed è un confinante interno
            codComp = getCodiceGiacitura(txtCodiceStruttura.txtBoxCodice.Text, Str)
            'se trovo il confinante ma non è della lista dei confinanti interni
            If codComp > 0 AndAlso isGiacitura(TipoGiacitura.GIACITURA_INTERNA, codComp) = False Then
                Exit Function
            End If

            If tipoComp = "Opaco" Then
                T = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Trasmittanza_Termica"))
            ElseIf tipoComp = "Trasparente" Then
                T = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Trasmittanza_Termica"))
            ElseIf tipoComp = "Ponte termico" Then
                T = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Trasmittanza_Termica"))
            End If

            txtTrasmittanza.Text = T

            Area = 0

            ' The window area is the sum of glass, frame and panel areas, read from the frame node
            ' that matches the window type code. For example, Ag 1.2, Af 0.3 and Ap 0 give the
            ' formula "1.2+0.3+0" and a surface of 1.5. A code other than 1–3 leaves all three at
            ' 0.
            If tipoComp = "Trasparente" Then
                'Tipo del vetro
                tipoVetro = XMLValueFromPath(xmlComp, "Dati_Componente|Tipo_Serramento|Codice")
                'tip vetro 1) singolo
                Select Case tipoVetro
                    Case 1
                        Ag = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento|Ag"))
                        Af = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento|Af"))
                        Ap = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento|Ap"))
                        'tip vetro 2) con doppio vetro esterno
                    Case 2
                        Ag = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Esterno|Ag"))
                        Af = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Esterno|Af"))
                        Ap = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Esterno|Ap"))
                        'tip vetro 3) con doppio vetro interno
                    Case 3
                        Ag = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Interno|Ag"))
                        Af = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Interno|Af"))
                        Ap = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlComp, "Dati_Componente|Output|Serramento_Interno|Ap"))
                End Select

                txtFormula.IsEnabled = False
                Area = Ag + Af + Ap

                txtFormula.Text = Ag & "+" & Af & "+" & Ap
                txtSuperficie.Text = Area
            Else
                ' For opaque components the surface is not taken from the archive. The formula
                ' stays editable for the user to enter.
                Area = 0

                txtFormula.IsEnabled = True
            End If

            txtDescrizione.Text = getDescrizioneComponente(txtCodiceStruttura.txtBoxCodice.Text, TipoArchivioDati.UTENTE)

            Return True
        End If
    End Function

    ''' <summary>
    ''' Fills the structure-code picker with the non-conditioned entries of the archive section that
    ''' matches tipoComp.
    ''' </summary>
    Private Sub CaricaComp()
        Select Case tipoComp
            Case "Opaco"
                txtCodiceStruttura.caricaNONClimatizzati("Opachi", 1)
            Case "Trasparente"
                txtCodiceStruttura.caricaNONClimatizzati("Trasparenti", 1)
            Case "Ponte termico"
                txtCodiceStruttura.caricaNONClimatizzati("Ponti_Termici", 1)
        End Select

        If bCarica = False Then bSaved = False
    End Sub
    Private Sub inizializza()
        'riempie le combobox
        popolaComboBox()

        cboEsposizione.SelectedIndex = 0
        cmbOrigineDatiIU.SelectedIndex = 0

        txtCodiceStruttura.txtBoxCodice.Text = ""
        txtSuperficie.Text = "0"
        txtFormula.Text = ""
        txtTrasmittanza.Text = 0.ToString("N02")

        txtTGen.Text = ""
        txtTFeb.Text = ""
        txtTMar.Text = ""
        txtTApr.Text = ""
        txtTMag.Text = ""
        txtTGiu.Text = ""
        txtTLug.Text = ""
        txtTAgo.Text = ""
        txtTSet.Text = ""
        txtTOtt.Text = ""
        txtTNov.Text = ""
        txtTDic.Text = ""

        grdPT.Children.Clear()

        ucPT.xmlElemento = xmlElemento
        ucPT.livello = livello

        grdPT.Children.Add(ucPT)

    End Sub

    ''' <summary>
    ''' Returns -1 when there is no plant XML or no Dati_Generali node. Otherwise it returns the
    ''' stored code minus 1, so a stored code of 2 gives 1, which is the only value that adds
    ''' "Vicini assenti".
    ''' </summary>
    Private Function getVicini() As Integer
        'FUNZIONE CHE RESTITUISCE IL CODICE DELL'ESPOSIZIONE 
        'PER LA GESTIONE DEI VICINI, QUALORA IL PROGETTATORE INDICA CHE NON CI SONO.
        'SE VERO RESTITISCE 0, ALTRIMENTI 1

        Dim xmlDatiGen As Xml

        getVicini = -1

        If Not xmlImpianto Is Nothing Then
            xmlDatiGen = xmlImpianto.GetChildWithTag("Dati_Generali")
            If Not xmlDatiGen Is Nothing Then
                getVicini = mGlobalFunctions.LoadNum(XMLValueFromPath(xmlDatiGen, "Dati_12831|Opzioni_Di_Calcolo|Vicini_Assenti|Codice")) - 1
            End If
        End If

        xmlDatiGen = Nothing
    End Function

#End Region

#Region "FUNZIONI"
    ''' <summary>
    ''' The order of items is significant: the saved Codice is the index + 1, and
    ''' cboEsposizione_SelectionChanged branches on indices 1 and 2.
    ''' </summary>
    Private Sub popolaComboBox()
        Dim i As Integer

        With cboEsposizione
            .Items.Clear()
            .Items.Add("Ambienti a temperatura diversa")
            .Items.Add("Divisorio interno")

            If getVicini() = 1 Then
                .Items.Add("Vicini assenti")
            End If

            If common.regularPROVersion Then
                If livello = "1" Then
                    .IsEnabled = False
                Else
                    .IsEnabled = True
                    ' inizializza sets SelectedIndex to 0 right after this call, so the cleared
                    ' selection does not last.
                    .SelectedIndex = -1
                End If
            Else
                .IsEnabled = False
                .SelectedIndex = 0
            End If
        End With

        With cmbOrigineDatiIU
            .Items.Clear()
            .Items.Add("Da progetto")
            .Items.Add("Inserimento manuale")
        End With

        With cmbUg
            .Items.Clear()
            ' The Ug and Uf positions are the indices passed to the C3 table lookup and saved as
            ' Codice = index + 1, so the array order must stay fixed.
            For i = 0 To UBound(garrayUg)
                .Items.Add(garrayUg(i))
            Next
        End With

        With cmbUf
            .Items.Clear()

            For i = 0 To UBound(garrayUf)
                .Items.Add(garrayUf(i))
            Next
        End With
    End Sub

    ''' <summary>
    ''' Shows either the thermal-bridge frame or the divisorio frame. For the other types it
    ''' rebuilds the origin list: two entries for opaque, plus the C3 table entry for transparent.
    ''' </summary>
    Private Sub CambiaTipoComponente()
        Dim iSelIndex As Integer

        If tipoComp = "Ponte termico" Then
            frmDivisorio.Visibility = Windows.Visibility.Collapsed
            frmPT.Visibility = Windows.Visibility.Visible
            frmTemperature.Visibility = Windows.Visibility.Visible
        Else
            ' The previous index is kept across Items.Clear and restored after the rebuild.
            iSelIndex = cmbOrigineDatiIU.SelectedIndex

            If tipoComp = "Opaco" Then
                With cmbOrigineDatiIU
                    .Items.Clear()
                    .Items.Add("Da progetto")
                    .Items.Add("Inserimento manuale")
                End With

                ' Opaque has no third origin, so a previous C3 selection (index 2) falls back to
                ' "Da progetto".
                If iSelIndex > 1 Then iSelIndex = 0

                lblFormula.Content = "Superficie [m²]:"
                lblTrasmittanza.Content = "Trasmittanza [W/m²K]:"
            Else
                With cmbOrigineDatiIU
                    .Items.Clear()
                    .Items.Add("Da progetto")
                    .Items.Add("Inserimento manuale")
                    .Items.Add("UNI EN ISO 10077-1:2007 prospetto appendice C3")
                End With

                lblFormula.Content = "Superficie [m²]:"
                lblTrasmittanza.Content = "Trasmittanza [W/m²K]:"
            End If

            cmbOrigineDatiIU.SelectedIndex = iSelIndex

            frmDivisorio.Visibility = Windows.Visibility.Visible
            frmPT.Visibility = Windows.Visibility.Collapsed
            frmTemperature.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Rows 1, 3, 4 and 7 of grdDivisorio are shown or hidden by the data origin. Index -1/0 is
    ''' from project (code picker shown), 1 is manual entry (code cleared, transmittance editable),
    ''' 2 is the C3 table (Ug/Uf rows, transparent only). Transmittance is editable only for manual
    ''' entry.
    ''' </summary>
    Private Sub GestioneForm()
        If tipoComp <> "Ponte termico" Then
            If tipoComp = "Trasparente" Then
                grdDivisorio.RowDefinitions(7).Height = New GridLength(0)
            Else
                grdDivisorio.RowDefinitions(7).Height = GridLength.Auto
            End If

            Select Case cmbOrigineDatiIU.SelectedIndex
                Case -1, 0
                    grdDivisorio.RowDefinitions(1).Height = GridLength.Auto
                    grdDivisorio.RowDefinitions(3).Height = New GridLength(0)
                    grdDivisorio.RowDefinitions(4).Height = New GridLength(0)

                    If tipoComp = "Trasparente" Then
                        ' A window's area comes from its frame data in CaricaDatiCompN, so the
                        ' formula is locked.
                        txtFormula.IsEnabled = False
                    Else
                        txtFormula.IsEnabled = True
                    End If

                    txtTrasmittanza.IsEnabled = False
                Case 1
                    grdDivisorio.RowDefinitions(1).Height = New GridLength(0)
                    grdDivisorio.RowDefinitions(3).Height = New GridLength(0)
                    grdDivisorio.RowDefinitions(4).Height = New GridLength(0)
                    txtCodiceStruttura.txtBoxCodice.Text = Nothing

                    txtTrasmittanza.IsEnabled = True
                    txtFormula.IsEnabled = True
                Case 2
                    grdDivisorio.RowDefinitions(1).Height = New GridLength(0)

                    If tipoComp = "Trasparente" Then
                        grdDivisorio.RowDefinitions(3).Height = GridLength.Auto
                        grdDivisorio.RowDefinitions(4).Height = GridLength.Auto
                    Else
                        grdDivisorio.RowDefinitions(3).Height = New GridLength(0)
                        grdDivisorio.RowDefinitions(4).Height = New GridLength(0)
                    End If

                    txtCodiceStruttura.txtBoxCodice.Text = Nothing

                    txtTrasmittanza.IsEnabled = False
                    txtFormula.IsEnabled = True
            End Select

        End If

        ' Monthly temperatures are shown only at level 0. creaXMLambientiClimatizzati applies the
        ' same rule when saving them.
        If livello = 0 Then
            frmTemperature.Visibility = Windows.Visibility.Visible
        Else
            frmTemperature.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub


    ''' <summary>
    ''' Rewrites the box as the number that LoadNum reads, with two decimals. Text that LoadNum
    ''' reads as 0 becomes 0 formatted the same way.
    ''' </summary>
    Private Sub ValidateTemp(txt As System.Windows.Controls.TextBox)
        If mGlobalFunctions.LoadNum(txt.Text) <> 0 Then
            txt.Text = mGlobalFunctions.LoadNum(txt.Text).ToString("N02")
        Else
            txt.Text = 0.ToString("N02")
        End If
    End Sub

#End Region

#Region "CONTROLLI"
    ''' <summary>
    ''' Does nothing when xmlElemento is Nothing. Exposure is set first, and its handler may force
    ''' the origin to index 0. The origin read next then overrides that. Codice values are stored
    ''' 1-based, so each one is decreased by 1 to give the combo index.
    ''' </summary>
    Public Sub CaricaDati()
        Dim xmlFiglio As Xml
        Dim xmlTmp As Xml

        If Not xmlElemento Is Nothing Then
            'Esposizione
            xmlTmp = xmlElemento.GetChildWithTag("Esposizione")
            If Not xmlTmp Is Nothing Then
                cboEsposizione.SelectedIndex = mGlobalFunctions.LoadNum(xmlTmp.GetChildContent("Codice")) - 1
            End If

            'Origine Dati
            xmlTmp = xmlElemento.GetChildWithTag("Origine_Dei_Dati")
            If Not xmlTmp Is Nothing Then
                ' The origin is matched by its description text, so it must equal one of the items
                ' added by CambiaTipoComponente.
                cmbOrigineDatiIU.SelectedValue = xmlTmp.GetChildContent("Descrizione")
            End If

            'Codice Struttura
            txtCodiceStruttura.txtBoxCodice.Text = xmlElemento.GetChildContent("Codice_Struttura")

            'Descrizione
            txtDescrizione.Text = xmlElemento.GetChildContent("Descrizione")

            xmlTmp = xmlElemento.GetChildWithTag("Abaco")
            If Not xmlTmp Is Nothing Then
                xmlFiglio = xmlTmp.GetChildWithTag("Tipo_Vetro")
                If Not xmlFiglio Is Nothing Then
                    cmbUg.SelectedIndex = mGlobalFunctions.LoadNum(xmlFiglio.GetChildContent("Codice")) - 1
                End If

                xmlFiglio = xmlTmp.GetChildWithTag("Tipo_Telaio")
                If Not xmlFiglio Is Nothing Then
                    cmbUf.SelectedIndex = mGlobalFunctions.LoadNum(xmlFiglio.GetChildContent("Codice")) - 1
                End If
            End If


            'Formula
            txtFormula.Text = mGlobalFunctions.LoadSeparatoreDecimale(xmlElemento.GetChildContent("Formula"))

            'Risultato
            txtSuperficie.Text = mGlobalFunctions.LoadNum(xmlElemento.GetChildContent("Risultato")).ToString("N02")

            'Trasmittanza termica
            txtTrasmittanza.Text = mGlobalFunctions.LoadNum(xmlElemento.GetChildContent("Trasmittanza_Termica")).ToString("N03")

            ' Only the exact text "True" checks the box, compared case-insensitively under Option
            ' Compare Text.
            If xmlElemento.GetChildContent("Edificio_Riferimento") = "True" Then
                chkERif.IsChecked = True
            Else
                chkERif.IsChecked = False
            End If

            'TEMPERATURE INVERNALI
            xmlTmp = xmlElemento.GetChildWithTag("Temperatura_Media_Mensile")
            ' The attribute names read here must match the gMonthDesc names that
            ' creaXMLambientiClimatizzati writes.
            If Not xmlTmp Is Nothing Then
                txtTGen.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("gen")).ToString("N02")
                txtTFeb.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("feb")).ToString("N02")
                txtTMar.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("mar")).ToString("N02")
                txtTApr.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("apr")).ToString("N02")
                txtTMag.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("mag")).ToString("N02")
                txtTGiu.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("giu")).ToString("N02")
                txtTLug.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("lug")).ToString("N02")
                txtTAgo.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("ago")).ToString("N02")
                txtTSet.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("set")).ToString("N02")
                txtTOtt.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("ott")).ToString("N02")
                txtTNov.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("nov")).ToString("N02")
                txtTDic.Text = mGlobalFunctions.LoadNum(xmlTmp.GetAttrValue("dic")).ToString("N02")
            End If

            xmlFiglio = Nothing
            xmlTmp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Collects every error instead of stopping at the first one. Each failing field is marked
    ''' Salmon and gets a message, and the function returns False if any check failed. Thermal
    ''' bridges are validated only by ucPT.
    ''' </summary>
    Private Function ValidateField() As Boolean
        Dim bErr As Boolean = False

        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtCodiceStruttura.txtBoxCodice.Background = Brushes.White

        txtFormula.Background = Brushes.White
        txtTrasmittanza.Background = Brushes.White

        If tipoComp = "Ponte termico" Then
            If Not ucPT.validateform Then
                bErr = True
            End If
        Else
            If Trim(txtDescrizione.Text) = "" Then
                ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")

                txtDescrizione.Background = Brushes.Salmon

                bErr = True
            End If

            If cmbOrigineDatiIU.SelectedIndex = 0 Then
                ' For project data it reloads the component from the archive. This also refreshes
                ' the transmittance, description and window area before they are checked below.
                If Not CaricaDatiCompN() Then
                    ucMsg.NuovoMessaggio(0, "Codice struttura non valido!")

                    txtCodiceStruttura.txtBoxCodice.Background = Brushes.Salmon

                    bErr = True
                End If
            End If

            If Trim(txtFormula.Text) = "" Then
                ucMsg.NuovoMessaggio(0, "La formula inserita non è valida!")

                txtFormula.Background = Brushes.Salmon

                bErr = True
            Else
                ' The surface is always recomputed from the formula before saving, replacing any
                ' earlier value.
                txtSuperficie.Text = mAltro.CalcoloFormula(txtFormula.Text)
            End If

            If cmbOrigineDatiIU.SelectedIndex <> 2 Then
                Dim sngTrasm As Single = mGlobalFunctions.LoadNum(txtTrasmittanza.Text)

                ' Transmittance must lie in (0, 7], so 0 and 7.5 fail while 7 passes. The C3
                ' origin skips this check because the table supplies the value.
                If sngTrasm <= 0 Or sngTrasm > 7 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la trasmittanza!")

                    txtTrasmittanza.Background = Brushes.Salmon
                    bErr = True
                End If
            End If
        End If

        ValidateField = Not bErr
    End Function


    ''' <summary>
    ''' Adds the edited values as new children of xmlElemento, with 1-based codes for each combo.
    ''' Thermal bridges write only through ucPT. Monthly temperatures and the exposure consistency
    ''' check apply at level 0 for every type.
    ''' </summary>
    Public Function creaXMLambientiClimatizzati()

        Dim cI As Integer
        Dim cR As Integer
        Dim xmlOrigDati As Xml
        Dim xmlAbaco As Xml
        Dim xmlValore As Xml
        Dim xmlTempMensile As Xml
        Dim vaus As Xml
        Dim i As Integer

        ' 1 or 0 multipliers from the element's heating and cooling flags. A surface of 12.5 with
        ' heating on and cooling off gives Riscaldamento 12.5 and Raffrescamento 0.
        cI = IIf(LoadBool(XMLValueFromPath(xmlElemento, "Riscaldamento")), 1, 0)
        cR = IIf(LoadBool(XMLValueFromPath(xmlElemento, "Raffrescamento")), 1, 0)

        If tipoComp = "Ponte termico" Then
            ucPT.creaXMLPontiTermici()
        Else
            'aggiunge il tag "Esposizione"
            vaus = xmlElemento.NewChild("Esposizione", "")
            vaus.NewChild("Codice", cboEsposizione.SelectedIndex + 1)
            vaus.NewChild("Descrizione", cboEsposizione.SelectedValue)
            vaus.NewChild("Acronimo", mAltro.ConvertiEsposizioneDaDescrizione(CStr(cboEsposizione.SelectedValue), i))

            xmlOrigDati = xmlElemento.NewChild("Origine_Dei_Dati", "")
            xmlOrigDati.NewChild("Codice", cmbOrigineDatiIU.SelectedIndex + 1)
            xmlOrigDati.NewChild("Descrizione", cmbOrigineDatiIU.SelectedValue)

            xmlElemento.NewChild("Codice_Struttura", txtCodiceStruttura.txtBoxCodice.Text)
            xmlElemento.NewChild("Descrizione", txtDescrizione.Text)

            xmlElemento.NewChild("Formula", ReplaceSeparatoreDecimale(txtFormula.Text))
            xmlElemento.NewChild("Unita_Misura", IIf(tipoComp = "PT", "m", "m²"))

            xmlElemento.NewChild("Risultato", ReplaceComma(txtSuperficie.Text))

            xmlValore = xmlElemento.NewChild("Valore", "")

            xmlValore.NewChild("Riscaldamento", ReplaceComma(mGlobalFunctions.LoadNum(txtSuperficie.Text) * cI))
            xmlValore.NewChild("Raffrescamento", ReplaceComma(mGlobalFunctions.LoadNum(txtSuperficie.Text) * cR))

            Select Case cmbOrigineDatiIU.SelectedIndex
                Case 0
                Case 1
                Case 2
                    ' An Abaco node is created for the C3 origin whatever the type. Only
                    ' transparent components get glass and frame children in it.
                    xmlAbaco = xmlElemento.NewChild("Abaco", "")
                    If tipoComp = "Trasparente" Then
                        Dim vetro = xmlAbaco.NewChild("Tipo_Vetro", "")
                        vetro.NewChild("Codice", cmbUg.SelectedIndex + 1)
                        vetro.NewChild("Descrizione", cmbUg.SelectedValue)

                        Dim telaio = xmlAbaco.NewChild("Tipo_Telaio", "")
                        telaio.NewChild("Codice", cmbUf.SelectedIndex + 1)
                        telaio.NewChild("Descrizione", cmbUf.SelectedValue)
                    End If
            End Select

            'Trasmittanza  
            xmlElemento.NewChild("Trasmittanza_Termica", ReplaceComma(txtTrasmittanza.Text))
            'Edificio di riferimento
            xmlElemento.NewChild("Edificio_Riferimento", IIf(chkERif.IsChecked, "True", "False"))
        End If

        'TEMPERATURE MEDIE MENSILI
        If livello = 0 AndAlso LoadNum(XMLValueFromPath(xmlElemento, "Esposizione|Codice")) <> 2 Then
            ' The saved exposure Codice 2 (Divisorio interno) is excluded, matching the hidden
            ' temperature frame. For thermal bridges the code is whatever ucPT wrote.
            xmlTempMensile = xmlElemento.NewChild("Temperatura_Media_Mensile", "")
            xmlTempMensile.AddAttribute(gMonthDesc(0), ReplaceComma(txtTGen.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(1), ReplaceComma(txtTFeb.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(2), ReplaceComma(txtTMar.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(3), ReplaceComma(txtTApr.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(4), ReplaceComma(txtTMag.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(5), ReplaceComma(txtTGiu.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(6), ReplaceComma(txtTLug.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(7), ReplaceComma(txtTAgo.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(8), ReplaceComma(txtTSet.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(9), ReplaceComma(txtTOtt.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(10), ReplaceComma(txtTNov.Text))
            xmlTempMensile.AddAttribute(gMonthDesc(11), ReplaceComma(txtTDic.Text))

            xmlElemento.NewChild("Invernale", "")
            xmlElemento.NewChild("Estivo", "")
        End If

        If livello = 0 Then
            ' Runs only at level 0, with the fixed argument 4 and the exposure code as index + 1.
            Call ControllaCongruenzaEsposizione(xmlElemento, 4, cboEsposizione.SelectedIndex + 1)
        End If

    End Function

    ''' <summary>
    ''' Returns False without writing anything if validation fails. Otherwise SalvaXmlTVW runs
    ''' before the component XML is built, and the control is then marked saved.
    ''' </summary>
    Public Function Salva(xn0 As Xml, confTmp As AmbienteConfinante, TipoC As String) As Boolean
        Salva = False

        If Applica() Then
            Call SalvaXmlTVW(xn0, confTmp, TipoC)
            creaXMLambientiClimatizzati()

            bSaved = True

            Return True
        End If
    End Function

    Public Function Applica() As Boolean
        ' Returns True only when ValidateField passes, and the default False otherwise.
        If ValidateField() Then Return True
    End Function

    Public Sub Azzera()
        ' Resets the controls and re-embeds ucPT without reloading xmlElemento, so saved values
        ' are not restored.
        inizializza()
    End Sub


#End Region

End Class
