' Edits and stores the project's climate data. On load the control reads the municipality list,
' the weather stations and the reference tables from XML files under PercorsoDatiClimatici. It
' then fills the fields from the project's Dati_Climatici node. Salva runs Applica/Validateform,
' whose ISTAT lookup sets m_gradienteVerticaleTemperatura, then CreateXMLParametriClimatici, which
' uses that gradient, then checkParametriRegione, and finally xml_write_dati_climatici, in that
' order. State is shared through globals (xmlProgetto, xmlParametriClimatici, DClimatici,
' ZonaClimatica) and through the guidPref and gradient fields. Option Compare Text makes every =,
' <>, > and Mid comparison on strings here case-insensitive.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Chilkat
Imports IXDEZA.mCalcolo

''' <summary>
''' Climate-data panel that binds table lookups, the project XML and the favourites XML
''' (xmlDatiClimatici) to one set of input controls; the same controls are read back when writing
''' either XML.
''' </summary>
Public Class ucClimatici
    ''' <summary>
    ''' File names resolved against PercorsoDatiClimatici: PROSPETTO4 feeds the station list and the
    ''' nearest-station search, PROSPETTO9 the winter design temperature, PROSPETTO42 the summer
    ''' reference data, PROSPETTO5 the vertical gradient, PROSPETTO8 the wind data, PROSPETTO3 the
    ''' two irradiation references and PROSPETTOG4 the G4 reference list.
    ''' </summary>
    Const PROSPETTO3 = "p2-prospetto3.xml"
    Const PROSPETTO4 = "p1-prospetto4.xml"
    Const PROSPETTO5 = "p1-prospetto5.xml"
    Const PROSPETTO8 = "p1-prospetto8.xml" '' Velocità Vento
    Const PROSPETTO9 = "p2-prospetto9.xml"
    Const PROSPETTO42 = "p2-prospetto4.xml"
    Const PROSPETTOG4 = "p4-prospettoG4.xml"

    ''' <summary>
    ''' Used only by openZipDatiClimatici.
    ''' </summary>
    Private zdaticlimatici As New Chilkat.Zip
    Private DClimaticiListas As New ObservableCollection(Of DClimaticiLista)
    ''' <summary>
    ''' Monthly rows rebuilt by xml_read_dati_climatici from Dati_Calcolo_Dinamico and written back
    ''' by xml_write_dati_climatici as one element per row.
    ''' </summary>
    Private DatiClimaMensili As New ObservableCollection(Of CDatiClimaD)
    ''' <summary>
    ''' GUID of the favourites record last loaded by LeggiDatiClimaticiDaTabelle; empty means the
    ''' next add to favourites creates a new Dati_Climatici node. LeggiDatiClimatici resets it to
    ''' empty.
    ''' </summary>
    Dim guidPref As String = ""
    ''' <summary>
    ''' Set by LeggiDatiClimatici to 1/N from a "1/N" table value, or to 0 when the municipality has
    ''' no PROSPETTO5 row; at 0 the winter design temperature ignores the altitude difference.
    ''' </summary>
    Private m_gradienteVerticaleTemperatura As Double ''Gradiente verticale temperatura
    ''' <summary>
    ''' When True, txtEstLatitudine is disabled and follows txtLatitudine; Azzera puts it back to
    ''' True.
    ''' </summary>
    Private bLockLatitudine As Boolean = True

    ''' <summary>
    ''' Load order matters: the lists must be filled before Azzera and xml_read_dati_climatici
    ''' select items in them. The optional tabs are collapsed first and shown only for the
    ''' calculations enabled by the global flags.
    ''' </summary>
    Private Sub ucClimatici_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded


        '' abilita e disabilita i calcoli dinamici
        tabDinamico.Visibility = Visibility.Collapsed
        tab12831.Visibility = Visibility.Collapsed
        tabCarrier.Visibility = Visibility.Collapsed
        If gCalcoloDinamico Then tabDinamico.Visibility = Visibility.Visible
        If gCalcoloInvernale Then tab12831.Visibility = Visibility.Visible
        If gCalcoloEstivo Then tabCarrier.Visibility = Visibility.Visible

        ' The "tasks" resource collects one entry per municipality for the picker bound to it.
        Dim Tasks As Tasks = CType(Resources("tasks"), Tasks)
        Dim xnodeC As Chilkat.Xml

        getTabella_Elenco_Comuni_Italiani(xmlCodiciISTAT)
        xnodeC = xmlCodiciISTAT.FirstChild
        If xnodeC IsNot Nothing Then
            ' The first child is skipped, so the table's first row is never listed.
            xnodeC = xnodeC.NextSibling
            Do While xnodeC IsNot Nothing
                ' Column mapping for each entry: z10 region, z11 province, z5 municipality, z4
                ' ISTAT code.
                Tasks.Add(New DClimaticiLista() With {
                    .Regione = xnodeC.GetAttrValue("z10"),
                                    .Provincia = xnodeC.GetAttrValue("z11"),
                                    .Comune = xnodeC.GetAttrValue("z5"),
                                    .CodiceISTAT = xnodeC.GetAttrValue("z4")
                                })
                xnodeC = xnodeC.NextSibling
            Loop
        End If

        ' Runs before the combos are filled. Azzera and xml_read_dati_climatici below reset and
        ' reload the same fields, so what survives from this call is guidPref.
        CaricaDatiClimaticiDaTabelle()

        caricaElencoStazioniRilevazione()
        caricaElencoRiferimenti()
        popolaCombo()
        ' Azzera fires the origin-combo handlers, which set enable states and clear dependent
        ' fields before the project values are loaded.
        Azzera()

        '' CARICO DATI COMPELTI DAL PROGETTO, SE NE è GIA STATO SCELTO UNO
        xml_read_dati_climatici(xmlProgetto)

        xnodeC = Nothing

    End Sub

    Private Sub btnAggiungiPreferiti_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiPreferiti.Click

        ' guidPref is copied before Validateform, because validation runs LeggiDatiClimatici,
        ' which clears guidPref. guidPref itself is not set back here, so each later click with it
        ' empty adds another record.
        Dim guid = guidPref
        If Not Validateform() Then Exit Sub

        If xmlDatiClimatici Is Nothing Then Exit Sub

        If guid = "" Then
            ' The new node only carries the GUID attribute, so that xml_write_dati_climatici can
            ' find it with GetChildWithAttr and fill it.
            Dim xnode As Chilkat.Xml = xmlDatiClimatici.NewChild("Dati_Climatici", "")
            guid = getGUID()
            xnode.AddAttribute("GUID", guid)
        End If

        xml_write_dati_climatici(xmlDatiClimatici, guid)

        ''Ora è pronto per il salvataggio
        xmlDatiClimatici.SaveXml(datiUtentiPath & "\Daticlimatici.xml")


    End Sub

    Private Sub btnStazione_Click(sender As Object, e As RoutedEventArgs) Handles btnStazione.Click
        CercaStazione()
    End Sub

    ''' <summary>
    ''' Index 0 means manual speed and direction. Index 1 means a speed derived from the wind zone,
    ''' which calcoloVelocitaVento computes only for indexes of 1 or more. Other indexes leave the
    ''' enable states unchanged.
    ''' </summary>
    Private Sub cboWindSpeed_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboWindSpeed.SelectionChanged

        Select Case cboWindSpeed.SelectedIndex

            Case 0
                cboZonaVento.IsEnabled = False
                btnZoneVento.IsEnabled = False
                cboDirezionePrevalenteVento.IsEnabled = True
                txtVelocitaVento.IsEnabled = True

            Case 1
                cboZonaVento.IsEnabled = True
                btnZoneVento.IsEnabled = True
                cboDirezionePrevalenteVento.IsEnabled = False
                txtVelocitaVento.IsEnabled = False
        End Select

    End Sub

    ''' <summary>
    ''' Maps the soil category index to a conductivity: 0 gives 1.5, 1 gives 2, 2 gives 3.5. With no
    ''' selection (-1) Lambda stays 0 and the text becomes "0".
    ''' </summary>
    Private Sub cmbCategoriaTerreno_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbCategoriaTerreno.SelectionChanged

        Dim Lambda As Single

        Select Case cmbCategoriaTerreno.SelectedIndex

            Case 0
                Lambda = 1.5
            Case 1
                Lambda = 2
            Case 2
                Lambda = 3.5
        End Select

        txtConduttivitaTerreno.Text = Math.Round(Lambda, 2)

    End Sub

    ''' <summary>
    ''' Index 0 lets the user type the altitude. Index 1 restores the altitude that
    ''' LeggiDatiClimatici stored in txtHslm.Tag from the municipality table.
    ''' </summary>
    Private Sub cmbOrigineAltezzaLivelloMare_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineAltezzaLivelloMare.SelectionChanged

        Select Case cmbOrigineAltezzaLivelloMare.SelectedIndex

            Case 0
                txtHslm.IsEnabled = True

            Case 1
                txtHslm.IsEnabled = False
                txtHslm.Text = txtHslm.Tag
        End Select

    End Sub

    ''' <summary>
    ''' Index 0 derives conductivity from the soil category. Manual input (1) and no selection (-1)
    ''' clear the category instead.
    ''' </summary>
    Private Sub cmbOrigineConduttivitaTerreno_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineConduttivitaTerreno.SelectionChanged

        Select Case cmbOrigineConduttivitaTerreno.SelectedIndex

            Case 0
                cmbCategoriaTerreno.IsEnabled = True
                txtConduttivitaTerreno.IsEnabled = False
                btnCategoriaTerreno.IsEnabled = True
                ' Cleared so that a stale value is not kept until a category is chosen.
                txtConduttivitaTerreno.Text = Nothing

            Case -1, 1
                ' Clearing the category fires its handler, which writes "0" into the conductivity
                ' box; the assignment below then empties it again.
                cmbCategoriaTerreno.SelectedIndex = -1
                cmbCategoriaTerreno.IsEnabled = False
                txtConduttivitaTerreno.IsEnabled = True
                txtConduttivitaTerreno.Text = Nothing
                btnCategoriaTerreno.IsEnabled = False
        End Select

    End Sub

    ''' <summary>
    ''' Index 0 means degree-days entered or taken from the municipality table. Index 1 leaves them
    ''' to calcoloGradiGiorno in CreateXMLParametriClimatici. CaricaGGDPR412 refills the field for 0
    ''' and empties it for anything else.
    ''' </summary>
    Private Sub cmbOrigineGradiGiorno_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbOrigineGradiGiorno.SelectionChanged

        Select Case cmbOrigineGradiGiorno.SelectedIndex
            Case 0
                txtGradiGiorno.IsEnabled = True
                btnResetGradiGiorno.IsEnabled = True
            Case 1
                txtGradiGiorno.IsEnabled = False
                btnResetGradiGiorno.IsEnabled = False
        End Select

        CaricaGGDPR412()

    End Sub

    Private Sub btnResetGradiGiorno_Click(sender As Object, e As RoutedEventArgs) Handles btnResetGradiGiorno.Click
        CaricaGGDPR412()
    End Sub

    ''' <summary>
    ''' Index 1 copies the value that calcoloTemperaturaProgettoInvernale last stored in the Tag;
    ''' before any calculation the Tag may be empty.
    ''' </summary>
    Private Sub cboOrigineTemperaturaEsterna_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineTemperaturaEsterna.SelectionChanged

        Select Case cboOrigineTemperaturaEsterna.SelectedIndex

            Case 0
                txtTemperaturaEsternaProgettoInvernale.IsEnabled = True
            Case 1
                txtTemperaturaEsternaProgettoInvernale.IsEnabled = False
                txtTemperaturaEsternaProgettoInvernale.Text = txtTemperaturaEsternaProgettoInvernale.Tag
        End Select

    End Sub

    ''' <summary>
    ''' The row is found by z0 = index + 1, so z0 must number the PROSPETTO4 rows from 1 in the same
    ''' order caricaElencoStazioniRilevazione listed them.
    ''' </summary>
    Private Sub cboRilevazione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboRilevazione.SelectionChanged

        Dim xnode As New Chilkat.Xml

        If cboRilevazione.SelectedIndex >= 0 Then
            xnode.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTO4)
            xnode = xnode.SearchForAttribute(xnode, "row", "z0", (cboRilevazione.SelectedIndex + 1).ToString)
            caricaDatiStazioneDiRilevazione(xnode)
        End If

    End Sub

    ''' <summary>
    ''' The dialog returns "value?mci?index". The value goes into the conductivity box first, but
    ''' setting the category index afterwards fires cmbCategoriaTerreno_SelectionChanged. When the
    ''' index changes, that handler replaces the text with its own table value. The reply needs both
    ''' parts, or msgV(1) does not exist.
    ''' </summary>
    Private Sub btnCategoriaTerreno_Click(sender As Object, e As RoutedEventArgs) Handles btnCategoriaTerreno.Click

        Dim frmP As New frmProspettoNew

        '' CHIAMO LA PAGINA DI CARICAMENTO
        frmP.NomeFile = "13370_Tabella1.htm"

        frmP.dimensionaFrm()
        '' VISUALIZZAZIONE da visualizzaFrmProspetto
        If frmP.ShowDialog Then
            Dim Msg As String = frmP.ValoreP
            If Msg <> "" Then
                Dim msgV = Msg.Split(New String() {"?mci?"}, StringSplitOptions.RemoveEmptyEntries)
                txtConduttivitaTerreno.Text = LoadNum(msgV(0))
                cmbCategoriaTerreno.SelectedIndex = LoadNum(msgV(1))
            End If
        End If

    End Sub

    ''' <summary>
    ''' The dialog's reply is matched against the zone items "1" to "4" that popolaCombo adds.
    ''' </summary>
    Private Sub btnZoneVento_Click(sender As Object, e As RoutedEventArgs) Handles btnZoneVento.Click

        Dim frmP As New frmProspettoNew

        '' CHIAMO LA PAGINA DI CARICAMENTO
        frmP.NomeFile = "10349_Prospetto_III.htm"

        frmP.dimensionaFrm()
        '' VISUALIZZAZIONE da visualizzaFrmProspetto
        If frmP.ShowDialog Then

            Dim Msg As String = frmP.ValoreP

            If Msg <> "" Then

                cboZonaVento.SelectedValue = Msg
            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies the province name into the five reference combos, so that a reference named like the
    ''' province is selected without searching.
    ''' </summary>
    Private Sub btnProv_Click(sender As Object, e As RoutedEventArgs) Handles btnProv.Click

        If txtProvincia.Text > "" Then
            cbo10349p9.SelectedValue = txtProvincia.Text
            cbo10349p4.SelectedValue = txtProvincia.Text
            cbo113004g4.SelectedValue = txtProvincia.Text
            cboSubitoGrande.SelectedValue = txtProvincia.Text
            cboSubitoPiccola.SelectedValue = txtProvincia.Text
        End If

    End Sub

    Private Sub btnDefaultFatEsp_Click(sender As Object, e As RoutedEventArgs) Handles btnDefaultFatEsp.Click
        reset12831()
    End Sub

    ''' <summary>
    ''' Toggles the link between summer and project latitude; relinking copies the project latitude
    ''' straight away.
    ''' </summary>
    Private Sub btnEstLockLatitudine_Click(sender As Object, e As RoutedEventArgs) Handles btnEstLockLatitudine.Click
        If bLockLatitudine Then
            bLockLatitudine = False
        Else
            bLockLatitudine = True
        End If
        statoLockLatitudine()
        If bLockLatitudine Then
            txtEstLatitudine.Text = txtLatitudine.Text
        End If
    End Sub

    ''' <summary>
    ''' Summer reference data are reloaded only while the summer tab is visible.
    ''' </summary>
    Private Sub cbo10349p4_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cbo10349p4.SelectionChanged
        If tabCarrier.Visibility = Visibility.Visible Then CaricoDatiCarrier()
    End Sub

    Private Sub grdDatiClimaticiMensili_Loaded(sender As Object, e As RoutedEventArgs) Handles grdDatiClimaticiMensili.Loaded
        grdDatiClimaticiMensili.ColumnHeaders.Rows(0).Height = 40
    End Sub

    ''' <summary>
    ''' Forwards the wheel to the outer scroll viewer so that the grid does not capture page
    ''' scrolling. A wheel step up (Delta +120) moves the offset back by 120 units.
    ''' </summary>
    Private Sub grdDatiClimaticiMensili_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles grdDatiClimaticiMensili.PreviewMouseWheel
        scrDinam.ScrollToVerticalOffset(scrDinam.ContentVerticalOffset - e.Delta)
    End Sub

    ''' <summary>
    ''' Text-input filter: a digit passes through to the box, and every other character is consumed.
    ''' </summary>
    Sub NumericText_Validate(ByVal sender As Object, ByVal e As TextCompositionEventArgs)

        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txtS As TextBox = CType(sender, TextBox)
            ' A typed "." or "," is entered as separatoreDecimale at the caret. Any other
            ' non-digit, the minus sign included, is rejected.
            txtS.SelectedText = separatoreDecimale
            ' Assigning SelectedText leaves the inserted separator selected, so the caret is moved
            ' past it; otherwise the next keystroke would replace it.
            txtS.CaretIndex = txtS.SelectionStart + txtS.SelectionLength
            e.Handled = True
        Else
            e.Handled = True

        End If

    End Sub


    Private Sub btnCarrier_Click(sender As Object, e As RoutedEventArgs) Handles btnCarrier.Click
        CaricoDatiCarrier()
    End Sub

    ''' <summary>
    ''' The order of the items fixes the meaning of the indexes: the handlers treat 0 as user input
    ''' and 1 as computed, and xml_write_dati_climatici stores index + 1 as each Codice.
    ''' </summary>
    Private Sub popolaCombo()


        '' ORIGINE TEMPERATURA ESTERNO
        cboOrigineTemperaturaEsterna.Items.Clear()
        For I = 0 To UBound(gArrayOrigineDatiAutomatici)
            cboOrigineTemperaturaEsterna.Items.Add(gArrayOrigineDatiAutomatici(I))
        Next

        '' ORIGINE GRADI GIORNO
        cmbOrigineGradiGiorno.Items.Clear()
        For I = 0 To UBound(gArrayOrigineDatiAutomatici)
            cmbOrigineGradiGiorno.Items.Add(gArrayOrigineDatiAutomatici(I))
        Next

        '' ORIGINE ALTEZZA SUL LIVELLO DEL MARE
        cmbOrigineAltezzaLivelloMare.Items.Clear()
        For I = 0 To UBound(gArrayOrigineDatiAutomatici)
            cmbOrigineAltezzaLivelloMare.Items.Add(gArrayOrigineDatiAutomatici(I))
        Next

        ''ORIGINE CONDUTTIVITà TERRENO
        cmbOrigineConduttivitaTerreno.Items.Clear()
        For I = 0 To UBound(gArrayOrigineConduttivitaTermicaTerreno)
            cmbOrigineConduttivitaTerreno.Items.Add(gArrayOrigineConduttivitaTermicaTerreno(I))
        Next

        ''CATEGORIA PER CONDUTTIVità Termica
        cmbCategoriaTerreno.Items.Clear()
        For I = 0 To UBound(gArrayCategoriaTerreno)
            cmbCategoriaTerreno.Items.Add(gArrayCategoriaTerreno(I))
        Next

        cboWindSpeed.Items.Clear()
        For I = 0 To UBound(gArrayOrigineVento)
            cboWindSpeed.Items.Add(gArrayOrigineVento(I))
        Next

        cboZonaVento.Items.Clear()
        ' The zones are strings, so that SelectedValue set from XML or from the zone dialog
        ' matches them and LoadNum turns them into the zone number.
        cboZonaVento.Items.Add("1")
        cboZonaVento.Items.Add("2")
        cboZonaVento.Items.Add("3")
        cboZonaVento.Items.Add("4")

        cboDirezionePrevalenteVento.Items.Clear()
        ' Direction codes saved by xml_write_dati_climatici are 1 to 8 in this order, N = 1
        ' through NW = 8.
        Dim arrExpL = Split("N,NE,E,SE,S,SW,W,NW", ",", , CompareMethod.Text)
        For I = 0 To UBound(arrExpL)
            cboDirezionePrevalenteVento.Items.Add(arrExpL(I))
        Next
    End Sub

    ''' <summary>
    ''' Each item reads "[z1] - z2", for example "[XY] - name". Other methods recover the station
    ''' code with Mid(text, 2, n), so this layout must not change.
    ''' </summary>
    Private Sub caricaElencoStazioniRilevazione()

        Dim xml As New Chilkat.Xml, xnode As Chilkat.Xml

        cboRilevazione.Items.Clear()
        xml.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTO4)
        xnode = xml.FirstChild

        Do While xnode IsNot Nothing
            cboRilevazione.Items.Add("[" & xnode.GetAttrValue("z1") & "] - " & xnode.GetAttrValue("z2"))
            ' NextSibling2 moves the same object forward and returns False after the last row,
            ' which ends the loop.
            If Not xnode.NextSibling2 Then xnode = Nothing
        Loop

    End Sub

    ''' <summary>
    ''' Fills the four reference lists from their tables; both irradiation combos share the
    ''' PROSPETTO3 list.
    ''' </summary>
    Private Sub caricaElencoRiferimenti()

        Dim xnRoot As New Chilkat.Xml, xnode As Chilkat.Xml

        xnRoot.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTO9)
        cbo10349p9.Items.Clear()
        xnode = xnRoot.FirstChild

        Do While xnode IsNot Nothing

            cbo10349p9.Items.Add(xnode.GetAttrValue("z1"))

            If Not xnode.NextSibling2 Then xnode = Nothing

        Loop

        xnRoot.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTO42)
        cbo10349p4.Items.Clear()

        xnode = xnRoot.FirstChild

        Do While xnode IsNot Nothing

            cbo10349p4.Items.Add(xnode.GetAttrValue("z1"))

            If Not xnode.NextSibling2 Then xnode = Nothing

        Loop

        xnRoot.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTOG4)
        cbo113004g4.Items.Clear()

        xnode = xnRoot.FirstChild

        Do While xnode IsNot Nothing

            cbo113004g4.Items.Add(xnode.GetAttrValue("descrizione"))

            If Not xnode.NextSibling2 Then xnode = Nothing

        Loop

        xnRoot.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTO3)
        cboSubitoGrande.Items.Clear()
        cboSubitoPiccola.Items.Clear()

        xnode = xnRoot.FirstChild

        Do While xnode IsNot Nothing

            cboSubitoGrande.Items.Add(xnode.GetAttrValue("z1"))
            cboSubitoPiccola.Items.Add(xnode.GetAttrValue("z1"))

            If Not xnode.NextSibling2 Then xnode = Nothing

        Loop

    End Sub

    ''' <summary>
    ''' Nearest-station search. It converts the project coordinates to radians and computes the
    ''' great-circle distance to each PROSPETTO4 station. It keeps a copy of the closest row, then
    ''' selects the matching combo item and loads that station's data.
    ''' </summary>
    Private Sub CercaStazione()

        Dim dSecondi = 0
        Dim pClId = 0
        Dim pV As New Chilkat.Xml
        Dim xnode As Chilkat.Xml
        Dim xnodeS As New Chilkat.Xml

        Dim latit As Double
        Dim longit As Double
        Dim distance As Double
        Dim diff As Double
        Dim dDDTemp As Double
        Dim dGradi As Integer
        Dim dMinuti As Integer

        ' Latitude must lie in (0, 90] and longitude in (0, 180]; zero, southern and western
        ' coordinates show the message and stop.
        If CDbl(LoadNum(txtLatitudine.Text)) <= 0 Or CDbl(LoadNum(txtLatitudine.Text)) > 90 Or _
            CDbl(LoadNum(txtLongitudine.Text)) <= 0 Or CDbl(LoadNum(txtLongitudine.Text)) > 180 Then
            MsgBox("Inserire latitudine e longitudine!", vbExclamation)
            Exit Sub
        End If

        xnodeS.Clear()

        ' Starts far above any distance on a 6371 km sphere, so the first station always becomes
        ' the best one.
        Dim Best As Double = 999999
        Dim R = 6371 ' Radius of the earth in km

        latit = LoadNum(txtLatitudine.Text) * Math.PI / 180
        longit = LoadNum(txtLongitudine.Text) * Math.PI / 180

        pV.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTO4)

        xnode = pV.FirstChild

        Do While xnode IsNot Nothing

            ''latitudine
            dGradi = xnode.GetAttrValue("z6")
            dMinuti = xnode.GetAttrValue("z7")
            dSecondi = xnode.GetAttrValue("z8")
            convDMStoDD(dGradi, dMinuti, dSecondi, dDDTemp)
            Dim latitS = dDDTemp * Math.PI / 180
            ''longitudine
            dGradi = xnode.GetAttrValue("z3")
            dMinuti = xnode.GetAttrValue("z4")
            pClId = xnode.GetAttrValue("z5")
            convDMStoDD(dGradi, dMinuti, pClId, dDDTemp)
            Dim longitS = dDDTemp * Math.PI / 180

            diff = longitS - longit

            Dim diffLat = latitS - latit

            ' Haversine formula. For two points 1 degree apart in latitude on the same meridian,
            ' diffLat = 0.017453, a = 7.615e-5, c = 0.017453 and distance = 6371 * 0.017453, about
            ' 111.2 km.
            Dim a = Math.Sin(diffLat / 2) * Math.Sin(diffLat / 2) + _
                Math.Cos(latit) * Math.Cos(latitS) * _
                Math.Sin(diff / 2) * Math.Sin(diff / 2)
            Dim c = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1 - a))
            distance = R * c 'distanza in km tra i due punti

            ' The comparison is strict, so with equal distances the earlier row in the file wins.
            If distance < Best Then
                Best = distance
                ' A copy is needed because NextSibling2 moves xnode itself, and a plain reference
                ' would end up at the last row.
                xnodeS.LoadXml(xnode.GetXml)
            End If
            If Not xnode.NextSibling2 Then xnode = Nothing

        Loop

        '' AFFIDO AL PRIMO ELEMENTO METEO IL RECORD PIù VICINO

        If xnodeS.NumAttributes > 0 Then
            ' ''infine cerco nel prospetto
            Dim cTemp = xnodeS.GetAttrValue("z1")
            ' pClId now holds the length of the station code.
            pClId = Len(cTemp)

            If pClId > 0 Then
                For AI = 0 To cboRilevazione.Items.Count - 1
                    ' Compares the characters after "[" with the code, without regard to case. A
                    ' code that is a prefix of a longer one matches whichever item comes first.
                    If Mid(cboRilevazione.Items(AI), 2, pClId) = cTemp Then
                        cboRilevazione.SelectedIndex = AI
                        Exit For
                    End If
                Next
                ' When SelectedIndex changed, its handler has already loaded the same fields from
                ' PROSPETTO4; this call also covers a code that matched no item.
                caricaDatiStazioneDiRilevazione(xnodeS)
            End If

        End If

        pV = Nothing
        xnodeS = Nothing

    End Sub

    ''' <summary>
    ''' Fills the station altitude (z9) and latitude. The latitude is converted from DMS and shown
    ''' with up to seven decimals.
    ''' </summary>
    Private Sub caricaDatiStazioneDiRilevazione(pXML As Chilkat.Xml)

        txtQuotaRilevazione.Text = pXML.GetAttrValue("z9")

        '' DATO FORNITO IN DMS
        Dim dGradi As Integer = pXML.GetAttrValue("z6")
        Dim dMinuti As Integer = pXML.GetAttrValue("z7")
        Dim dSecondi As Integer = pXML.GetAttrValue("z8")
        Dim DDtime As Double
        convDMStoDD(dGradi, dMinuti, dSecondi, DDtime)
        txtLatitudineRilevazione.Text = Format(DDtime, "0.#######")

    End Sub

    ''' <summary>
    ''' Example: 45.5125 gives Pd = 45, minutes Fix(2730.75 Mod 60) = 30, seconds 163845 Mod 60 =
    ''' 45. Seconds use the absolute value, so for negative input only degrees and minutes keep the
    ''' sign.
    ''' </summary>
    Private Sub convDDtoDMS(pDD As Double, ByRef Pd As Integer, ByRef pM As Integer, ByRef ps As Integer)


        Pd = Fix(pDD)
        pM = Fix((pDD * 60) Mod 60)
        ps = Math.Abs(pDD) * 3600 Mod 60

    End Sub

    ''' <summary>
    ''' Fills the summer inputs from the PROSPETTO42 row named in cbo10349p4. z4 gives dry bulb, z6
    ''' relative humidity, z5 the daily excursion rounded to whole degrees. The annual excursion is
    ''' that rounded value minus the winter design temperature: z5 = 11.6 with a winter temperature
    ''' of -5 gives 12 and 17. Wet bulb is then recomputed.
    ''' </summary>
    Private Sub CaricoDatiCarrier()

        Dim xmlProspetto As New Chilkat.Xml

        If cbo10349p4.SelectedIndex >= 0 Then

            getProspettoDatiClimatici(xmlProspetto, PROSPETTO42)
            Dim xnode = xmlProspetto.SearchForAttribute(xmlProspetto, "row", "z1", cbo10349p4.Text)
            If xnode IsNot Nothing Then

                txtEstTbs.Text = Format(LoadNum(xnode.GetAttrValue("z4")), "0")
                txtEstUr.Text = Format(LoadNum(xnode.GetAttrValue("z6")), "0")

                Dim Temp As Single = Math.Round(LoadNum(xnode.GetAttrValue("z5")), 0)
                Dim TempEstInv As Single = LoadNum(txtTemperaturaEsternaProgettoInvernale.Text)

                txtEstEscursioneGiornaliera.Text = Temp
                txtEstEscursioneAnnuale.Text = Temp - TempEstInv
                ' Keeps the summer latitude tied to the project latitude while the lock is on.
                If bLockLatitudine Then txtEstLatitudine.Text = txtLatitudine.Text

                calcoloTemperaturaBulboUmido()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Example: 45, 30, 45 gives 45 + 0.5 + 0.0125 = 45.5125, rounded to seven decimals.
    ''' </summary>
    Private Sub convDMStoDD(Pd As Integer, pM As Integer, ps As Integer, ByRef pDD As Double)
        pDD = Math.Round((Pd + pM / 60 + ps / 3600), 7)
    End Sub

    '' Legge dati climatici presenti nel progetto
    Private Sub CaricaDatiClimaticiDaTabelle()
        Dim xmlDC = xmlProgetto.FindChild("Dati_Climatici")
        LeggiDatiClimaticiDaTabelle(xmlDC)
    End Sub

    ''x GUID Lettura da tabelle
    Public Sub LeggiDatiClimaticiDaTabelle(xmlDC As Chilkat.Xml)

        If xmlDC Is Nothing Then Exit Sub

        ' An empty node leaves the form as it is.
        If xmlDC.NumChildren = 0 Then Exit Sub

        If Not xmlDC.HasAttribute("GUID") Then
            guidPref = ""
        Else
            guidPref = xmlDC.GetAttrValue("GUID")
        End If

        txtCodiceIstat.Text = XMLValueFromPath(xmlDC, "Codice_Istat")
        txtRegione.Tag = xmlDC.GetChildContent("Codice_Regione")
        txtRegione.Text = xmlDC.GetChildContent("Regione")
        txtProvincia.Text = xmlDC.GetChildContent("Provincia")
        txtComune.Text = xmlDC.GetChildContent("Comune")
        txtQuota.Text = LoadNum(CStr(xmlDC.GetChildContent("Hslm")))
        txtLatitudine.Text = Format(LoadNum(CStr(xmlDC.GetChildContent("Latitudine_Progetto"))), "0.0000000")
        txtLongitudine.Text = Format(LoadNum(CStr(xmlDC.GetChildContent("Longitudine_Progetto"))), "0.0000000")

        If xmlDC.FindChild("Stazione_di_Rilevazione") IsNot Nothing Then
            cboRilevazione.SelectedValue = XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Descrizione")
            txtQuotaRilevazione.Text = XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Hslm")
            txtLatitudineRilevazione.Text = Format(LoadNum(XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Latitudine")), "0.0000000")
            txtGradienteVerticaleRilevazione.Text = XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Gradiente_Verticale_Temperatura")
        End If

        cboSubitoGrande.SelectedValue = xmlDC.GetChildContent("Riferimento_Irradiazione_1")
        cboSubitoPiccola.SelectedValue = xmlDC.GetChildContent("Riferimento_Irradiazione_2")
        cbo10349p9.SelectedValue = xmlDC.GetChildContent("Riferimento_hslm")
        cbo10349p4.SelectedValue = xmlDC.GetChildContent("Riferimento_Estivo")
        cbo113004g4.SelectedValue = xmlDC.GetChildContent("Riferimento_TMedia_Escursione")
        DClimatici.LocRif = cbo113004g4.SelectedValue

        cmbOrigineAltezzaLivelloMare.SelectedValue = xmlDC.GetChildContent("Origine_Hslm")
        txtHslm.Text = xmlDC.GetChildContent("Hslm_Progetto")

        ' Codice is stored 1-based. A missing value gives Val("") = 0, and the index becomes -1,
        ' clearing the selection.
        cboOrigineTemperaturaEsterna.SelectedIndex = Val(XMLValueFromPath(xmlDC, "Temperatura_Progetto_Invernale|Origine_Dei_Dati|Codice")) - 1
        txtTemperaturaEsternaProgettoInvernale.Text = Format(Val(XMLValueFromPath(xmlDC, "Temperatura_Progetto_Invernale|Valore")), "0.00")

        ' Without a station node the degree-day origin is forced to 0, the user-entered choice.
        If xmlDC.FindChild("Stazione_di_Rilevazione") Is Nothing Then
            cmbOrigineGradiGiorno.SelectedIndex = 0
        Else
            cmbOrigineGradiGiorno.SelectedValue = xmlDC.GetChildContent("Origine_Gradi_Giorno")
        End If
        txtGradiGiorno.Text = LoadNum(xmlDC.GetChildContent("Gradi_Giorno"))
        ZonaClimatica = xmlDC.GetChildContent("Zona_Climatica")

        Dim xmlDC1 = xmlDC.FindChild("Correzione_per_esposizione")
        If xmlDC1 IsNot Nothing Then

            txtFatEspN.Text = LoadNum(xmlDC1.GetAttrValue("N"))
            txtFatEspNE.Text = LoadNum(xmlDC1.GetAttrValue("NE"))
            txtFatEspE.Text = LoadNum(xmlDC1.GetAttrValue("E"))
            txtFatEspSE.Text = LoadNum(xmlDC1.GetAttrValue("SE"))
            txtFatEspS.Text = LoadNum(xmlDC1.GetAttrValue("S"))
            txtFatEspSO.Text = LoadNum(xmlDC1.GetAttrValue("SO"))
            txtFatEspO.Text = LoadNum(xmlDC1.GetAttrValue("O"))
            txtFatEspNO.Text = LoadNum(xmlDC1.GetAttrValue("NO"))

        End If

        cmbOrigineConduttivitaTerreno.SelectedIndex = Val(XMLValueFromPath(xmlDC, "Conduttivita_Terreno|Origine_Dei_Dati|Codice")) - 1
        cmbCategoriaTerreno.SelectedIndex = Val(XMLValueFromPath(xmlDC, "Conduttivita_Terreno|Categoria_Terreno|Codice")) - 1
        txtConduttivitaTerreno.Text = Format(LoadNum(XMLValueFromPath(xmlDC, "Conduttivita_Terreno|Valore")), "0.00")

        cboWindSpeed.SelectedIndex = LoadNum(XMLValueFromPath(xmlDC, "Velocita_Vento|Origine_Dei_Dati|Codice")) - 1
        cboZonaVento.SelectedValue = XMLValueFromPath(xmlDC, "Velocita_Vento|Zona_Di_Vento")
        cboDirezionePrevalenteVento.SelectedIndex = LoadNum(XMLValueFromPath(xmlDC, "Velocita_Vento|Direzione_Prevalente|Codice")) - 1
        txtVelocitaVento.Text = Format(LoadNum(XMLValueFromPath(xmlDC, "Velocita_Vento|Valore")), "0.00")


        ' '' prospetto4bis
        xmlDC1 = xmlDC.FindChild("Raffrescamento")
        If xmlDC1 IsNot Nothing Then

            txtEstTbs.Text = LoadNum(XMLValueFromPath(xmlDC1, "BS")).ToString("N02")
            txtEstTbu.Text = LoadNum(XMLValueFromPath(xmlDC1, "BU")).ToString("N02")
            txtEstUr.Text = LoadNum(XMLValueFromPath(xmlDC1, "UR")).ToString("N02")
            txtEstLatitudine.Text = LoadNum(XMLValueFromPath(xmlDC1, "Latitudine")).ToString("N04")
            txtEstEscursioneGiornaliera.Text = LoadNum(XMLValueFromPath(xmlDC1, "Escursione_Termica_Giornaliera")).ToString("N02")
            txtEstEscursioneAnnuale.Text = LoadNum(XMLValueFromPath(xmlDC1, "Escursione_Termica_Annuale")).ToString("N02")
            txtEstFattorefoschia.Text = LoadNum(XMLValueFromPath(xmlDC1, "Fattore_Foschia")).ToString("N02")
            Dim lStimeIndex As Integer = LoadNum(XMLValueFromPath(xmlDC1, "Mese_di_calcolo|Indice")) - 1
            '' Se non ho dati o anno bisestile
            If lStimeIndex < 0 Then lStimeIndex = 4
            cboEstMeseCalcolo.SelectedIndex = lStimeIndex

        End If

        xmlDC1 = Nothing

    End Sub


    ''SALVA TUTTO IN UN NODO XML
    Public Sub xml_write_dati_climatici(ByVal xmlP As Chilkat.Xml, guid As String)

        Dim xNode As Chilkat.Xml
        Dim iNode As Chilkat.Xml
        Dim ixNode As Chilkat.Xml

        If guid = "" Then
            xNode = XMLPointerToPath(xmlP, "Dati_Climatici")
        Else
            xNode = xmlP.GetChildWithAttr("Dati_Climatici", "GUID", guid)
        End If

        If xNode IsNot Nothing Then
            xNode.RemoveAllChildren()
        Else
            xNode = xmlP.NewChild("Dati_Climatici", "")
        End If

        'dati generali 
        xNode.NewChild("Codice_Istat", Trim(txtCodiceIstat.Text))
        ' The Tag values (region code, province sigla) come from LeggiDatiClimatici or from a
        ' previous read.
        xNode.NewChild("Codice_Regione", txtRegione.Tag)
        xNode.NewChild("Regione", txtRegione.Text)
        xNode.NewChild("Provincia", txtProvincia.Text)
        xNode.NewChild("Sigla", txtProvincia.Tag)
        xNode.NewChild("Comune", txtComune.Text)
        xNode.NewChild("Hslm", Trim(txtQuota.Text))
        xNode.NewChild("Latitudine_Progetto", ReplaceComma(txtLatitudine.Text))
        xNode.NewChild("Longitudine_Progetto", ReplaceComma(txtLongitudine.Text))

        ' Latitudine repeats the project latitude next to Latitudine_Progetto.
        xNode.NewChild("Latitudine", ReplaceComma(txtLatitudine.Text))

        '' STAZIONE DI RILEVAZIONE
        iNode = xNode.NewChild("Stazione_di_Rilevazione", Nothing)
        ' The code is the two characters after "[" in the station text, the same key
        ' CreateXMLParametriClimatici and calcoloVelocitaVento use; with no station it is empty.
        iNode.NewChild("Codice", Mid(cboRilevazione.Text, 2, 2))
        iNode.NewChild("Descrizione", cboRilevazione.Text)
        iNode.NewChild("Hslm", Trim(txtQuotaRilevazione.Text))
        iNode.NewChild("Latitudine", ReplaceComma(txtLatitudineRilevazione.Text))
        iNode.NewChild("Gradiente_Verticale_Temperatura", ReplaceComma(txtGradienteVerticaleRilevazione.Text))

        xNode.NewChild("Riferimento_Irradiazione_1", cboSubitoGrande.Text)
        xNode.NewChild("Riferimento_Irradiazione_2", cboSubitoPiccola.Text)
        xNode.NewChild("Riferimento_hslm", cbo10349p9.Text)
        xNode.NewChild("Riferimento_Estivo", cbo10349p4.Text)
        xNode.NewChild("Riferimento_TMedia_Escursione", cbo113004g4.Text)
        xNode.NewChild("Origine_Hslm", cmbOrigineAltezzaLivelloMare.Text)
        xNode.NewChild("Hslm_Progetto", txtHslm.Text)
        iNode = xNode.NewChild("Temperatura_Progetto_Invernale", Nothing)
        ixNode = iNode.NewChild("Origine_Dei_Dati", Nothing)
        ' index + 1, so no selection is saved as 0 and read back as index -1.
        ixNode.NewChild("Codice", CStr(cboOrigineTemperaturaEsterna.SelectedIndex + 1))
        ixNode.NewChild("Descrizione", cboOrigineTemperaturaEsterna.Text)
        iNode.NewChild("Valore", ReplaceComma(txtTemperaturaEsternaProgettoInvernale.Text))

        xNode.NewChild("Origine_Gradi_Giorno", cmbOrigineGradiGiorno.Text)
        xNode.NewChild("Gradi_Giorno", txtGradiGiorno.Text)
        xNode.NewChild("Zona_Climatica", ZonaClimatica)
        iNode = xNode.NewChild("Correzione_per_esposizione", Nothing)
        iNode.AddAttribute("N", ReplaceComma(txtFatEspN.Text))
        iNode.AddAttribute("NE", ReplaceComma(txtFatEspNE.Text))
        iNode.AddAttribute("E", ReplaceComma(txtFatEspE.Text))
        iNode.AddAttribute("SE", ReplaceComma(txtFatEspSE.Text))
        iNode.AddAttribute("S", ReplaceComma(txtFatEspS.Text))
        iNode.AddAttribute("SO", ReplaceComma(txtFatEspSO.Text))
        iNode.AddAttribute("O", ReplaceComma(txtFatEspO.Text))
        iNode.AddAttribute("NO", ReplaceComma(txtFatEspNO.Text))

        iNode = xNode.NewChild("Conduttivita_Terreno", "")
        ixNode = iNode.NewChild("Origine_Dei_Dati", "")
        ixNode.NewChild("Codice", CStr(cmbOrigineConduttivitaTerreno.SelectedIndex + 1))
        ixNode.NewChild("Descrizione", cmbOrigineConduttivitaTerreno.Text)
        ixNode = iNode.NewChild("Categoria_Terreno", "")
        ixNode.NewChild("Codice", CStr(cmbCategoriaTerreno.SelectedIndex + 1))
        ixNode.NewChild("Descrizione", cmbCategoriaTerreno.Text)
        iNode.NewChild("Valore", ReplaceComma(txtConduttivitaTerreno.Text))
        iNode = xNode.NewChild("Velocita_Vento", "")
        ixNode = iNode.NewChild("Origine_Dei_Dati", "")
        ixNode.NewChild("Codice", CStr(cboWindSpeed.SelectedIndex + 1))
        ixNode.NewChild("Descrizione", cboWindSpeed.Text)
        iNode.NewChild("Zona_Di_Vento", cboZonaVento.Text)
        ixNode = iNode.NewChild("Direzione_Prevalente", "")
        ixNode.NewChild("Codice", CStr(cboDirezionePrevalenteVento.SelectedIndex + 1))
        ixNode.NewChild("Descrizione", cboDirezionePrevalenteVento.Text)
        iNode.NewChild("Valore", ReplaceComma(txtVelocitaVento.Text))

        '' SALVO DATI CLIMATICI
        xmlParametriClimatici.UpdateChildContent("LambdaG", ReplaceComma(txtConduttivitaTerreno.Text))
        xmlParametriClimatici.UpdateChildContent("Velocita_Vento", ReplaceComma(txtVelocitaVento.Text))
        DClimatici.LambdaG = LoadNum(txtConduttivitaTerreno.Text)
        DClimatici.VVento = LoadNum(txtVelocitaVento.Text)

        iNode = xNode.NewChild("Raffrescamento", Nothing)

        iNode.NewChild("BS", ReplaceComma(txtEstTbs.Text))
        iNode.NewChild("BU", ReplaceComma(txtEstTbu.Text))
        iNode.NewChild("UR", ReplaceComma(txtEstUr.Text))
        iNode.NewChild("Latitudine", ReplaceComma(txtEstLatitudine.Text))
        iNode.NewChild("Escursione_Termica_Giornaliera", ReplaceComma(txtEstEscursioneGiornaliera.Text))
        iNode.NewChild("Escursione_Termica_Annuale", ReplaceComma(txtEstEscursioneAnnuale.Text))
        iNode.NewChild("Fattore_Foschia", ReplaceComma(txtEstFattorefoschia.Text))
        ixNode = iNode.NewChild("Mese_di_calcolo", Nothing)
        ixNode.NewChild("Indice", CStr(cboEstMeseCalcolo.SelectedIndex + 1))
        ' Indice is index + 1 and Codice is index + 3, the month number Azzera passed to
        ' LongMonthDesc; index 4 gives Indice 5 and Codice 7.
        ixNode.NewChild("Codice", CStr(cboEstMeseCalcolo.SelectedIndex + 3))
        ixNode.NewChild("Descrizione", cboEstMeseCalcolo.Text)

        iNode = xNode.NewChild("Dati_Calcolo_Dinamico", Nothing)

        ' Each month row becomes an element named after its mese value, so that value must be a
        ' valid XML name.
        For AI = 0 To DatiClimaMensili.Count - 1
            Dim X = iNode.NewChild(DatiClimaMensili.Item(AI).mese, "")
            X.AddAttribute("Temperatura_Media_Mensile", ReplaceComma(LoadNum(CStr(DatiClimaMensili.Item(AI).tempmediamensile))))
            X.AddAttribute("Escursione", ReplaceComma(LoadNum(CStr(DatiClimaMensili.Item(AI).escursione))))
            X.AddAttribute("Temperatura_Minima", ReplaceComma(LoadNum(CStr(DatiClimaMensili.Item(AI).tempminima))))
            X.AddAttribute("Temperatura_Massima", ReplaceComma(LoadNum(CStr(DatiClimaMensili.Item(AI).tempmassima))))
        Next

        ' The totals go in a "Totale" element, which xml_read_dati_climatici recognises by tag and
        ' keeps out of the monthly rows.
        Dim X1 = iNode.NewChild("Totale", "")
        X1.AddAttribute("Temp_Media", ReplaceComma(LoadNum(txtTempMedia.Text)))
        X1.AddAttribute("Temperatura_Minima", ReplaceComma(LoadNum(txtTempMin.Text)))
        X1.AddAttribute("Temperatura_Massima", ReplaceComma(LoadNum(txtTempMax.Text)))

        iNode = xNode.NewChild("Valori", "")
        ' Each top-level parameter node is copied in document order.
        Dim node = xmlParametriClimatici.FirstChild
        Do While node IsNot Nothing
            XMLCopyTree(node, iNode)
            If node.NextSibling2 = False Then node = Nothing
        Loop

        xNode = Nothing
        iNode = Nothing

    End Sub

    ''' <summary>
    ''' Default exposure correction factors: 1.20 for N and NE, 1.00 for S, the others between them.
    ''' LoadNum turns each literal into a number, so the text shows the local separator.
    ''' </summary>
    Private Sub reset12831()
        txtFatEspN.Text = LoadNum("1.20")
        txtFatEspNE.Text = LoadNum("1.20")
        txtFatEspE.Text = LoadNum("1.15")
        txtFatEspSE.Text = LoadNum("1.10")
        txtFatEspS.Text = LoadNum("1.00")
        txtFatEspSO.Text = LoadNum("1.05")
        txtFatEspO.Text = LoadNum("1.10")
        txtFatEspNO.Text = LoadNum("1.15")
    End Sub

    ''' <summary>
    ''' Keeps the enable state and the link icon in step with bLockLatitudine.
    ''' </summary>
    Private Sub statoLockLatitudine()
        If bLockLatitudine Then
            txtEstLatitudine.IsEnabled = False
            imgLockLatitudine.Kind = MaterialDesignThemes.Wpf.PackIconKind.Link
        Else
            txtEstLatitudine.IsEnabled = True
            imgLockLatitudine.Kind = MaterialDesignThemes.Wpf.PackIconKind.LinkOff
        End If
    End Sub

    ''' <summary>
    ''' Resets every input. Origin combos go to index 1, the computed source, and firing their
    ''' handlers disables or clears the dependent fields. The month list is rebuilt with the eight
    ''' months LongMonthDesc(3) to LongMonthDesc(10), and index 4 is selected.
    ''' </summary>
    Public Sub Azzera()

        txtCodiceIstat.Text = Nothing
        txtRegione.Text = Nothing
        txtProvincia.Text = Nothing
        txtComune.Text = Nothing
        txtHslm.Text = Nothing
        txtLatitudine.Text = Nothing
        txtLongitudine.Text = Nothing

        cboRilevazione.SelectedIndex = -1
        txtQuota.Text = Nothing
        txtLatitudineRilevazione.Text = Nothing
        txtGradienteVerticaleRilevazione.Text = Nothing
        cbo10349p9.SelectedIndex = -1
        cbo10349p4.SelectedIndex = -1
        cbo113004g4.SelectedIndex = -1
        cboSubitoGrande.SelectedIndex = -1
        cboSubitoPiccola.SelectedIndex = -1

        cmbOrigineAltezzaLivelloMare.SelectedIndex = 1
        txtHslm.Text = Nothing
        cboOrigineTemperaturaEsterna.SelectedIndex = 1
        txtTemperaturaEsternaProgettoInvernale.Text = Nothing
        cmbOrigineGradiGiorno.SelectedIndex = 1
        txtGradiGiorno.Text = Nothing
        cmbOrigineConduttivitaTerreno.SelectedIndex = 1
        cmbCategoriaTerreno.SelectedIndex = -1
        txtConduttivitaTerreno.Text = Nothing
        cboWindSpeed.SelectedIndex = 1
        cboZonaVento.SelectedIndex = -1
        cboDirezionePrevalenteVento.SelectedIndex = -1
        txtVelocitaVento.Text = Nothing
        reset12831()
        txtEstTbs.Text = ""
        txtEstTbu.Text = ""
        txtEstUr.Text = ""
        txtEstLatitudine.Text = ""
        bLockLatitudine = True
        txtEstEscursioneGiornaliera.Text = ""
        txtEstEscursioneAnnuale.Text = ""
        txtEstFattorefoschia.Text = 1
        ' Rebuilt on every call, so the saved month index always refers to this same eight-item
        ' list.
        cboEstMeseCalcolo.Items.Clear()
        For I = 3 To 10
            cboEstMeseCalcolo.Items.Add(LongMonthDesc(I))
        Next
        cboEstMeseCalcolo.SelectedIndex = 4
        statoLockLatitudine()

    End Sub

    ''' <summary>
    ''' The wind speed is computed before validation, so the field is updated even when validation
    ''' fails. Returns the result of Validateform.
    ''' </summary>
    Function Applica() As Boolean

        Dim Valid As Boolean = False

        calcoloVelocitaVento()

        If Validateform() Then Valid = True

        Return Valid

    End Function

    ''' <summary>
    ''' Saves only when Applica passes. When the dynamic calculation is on, a missing hourly profile
    ''' for the province stops the save before anything is written to the project. Parameters and
    ''' energy carriers have already been updated by then.
    ''' </summary>
    Sub Salva()

        If Applica() Then

            ''ORA TROVARE ZONA CLIMATICA E GRADO GIORNO
            CreateXMLParametriClimatici()
            checkParametriRegione()
            ''Dinamico
            If gCalcoloDinamico Then
                ''' controlla file esistenza
                Dim percorsoProfilo As String = My.Application.Info.DirectoryPath & "\db\Profili Climatici Orari\" & txtProvincia.Text & ".xml"

                If Not System.IO.File.Exists(percorsoProfilo) Then
                    MsgBox("Provincia non trovata", vbOKOnly)
                    Me.grdDatiClimaticiMensili.ItemsSource = Nothing
                    Exit Sub
                End If
                ''XMLProfiloOrario - carica il file
                Dim xmlP As New Chilkat.Xml
                xmlP.LoadXmlFile(percorsoProfilo)
                ''carico i dati
                If xmlP IsNot Nothing Then

                    mDinamico.ImportaDatiClimaticiOrari(xmlP)

                    Me.grdDatiClimaticiMensili.ItemsSource = Nothing
                    Me.grdDatiClimaticiMensili.ItemsSource = TempMedieMensiliCollection()

                    ' Fills the totals from TempEsterna_List: mean rounded to one decimal, maximum
                    ' and minimum unrounded.
                    txtTempMedia.Text = Math.Round(TempEsterna_List.Average, 1)
                    txtTempMax.Text = TempEsterna_List.Max
                    txtTempMin.Text = TempEsterna_List.Min
                End If
            End If

            ''x Guid
            xml_write_dati_climatici(xmlProgetto, "")


            ''aggiorna dati particolari
            mVersioni.LeggiVariabiliGlobali()
            ucMsg.NuovoMessaggio(MsgType.Conferma, "Dati salvati correttamente!")

        End If

    End Sub

    ''' <summary>
    ''' Syncs the two energy-carrier records (J = 0 and 1) with the archive. The project record is
    ''' found by id "0"/"1" or, failing that, "ER.00"/"ER.01". The archive record is the regional
    ''' variant only when the region is Emilia-Romagna. An existing project record gets each child's
    ''' content copied by tag; otherwise the archive record is appended with its id set to idE.
    ''' </summary>
    Private Sub checkParametriRegione()

        For J = 0 To 1

            Dim idE As String = IIf(J = 0, "0", "1")
            Dim idP As String
            Dim xnode As Chilkat.Xml = Nothing
            ' SearchForContent finds the id element; GetParent then gives the whole record.
            xnode = xmlVettoriEnergeticiProgetto.SearchForContent(xmlVettoriEnergeticiProgetto, "id", idE)

            If xnode Is Nothing Then
                idE = IIf(J = 0, "ER.00", "ER.01")
                xnode = xmlVettoriEnergeticiProgetto.SearchForContent(xmlVettoriEnergeticiProgetto, "id", idE)
            End If


            If xnode IsNot Nothing Then xnode = xnode.GetParent()

            If LCase(txtRegione.Text) <> "emilia-romagna" Then
                idP = IIf(J = 0, "0", "1")
            Else
                idP = IIf(J = 0, "ER.00", "ER.01")
            End If


            Dim xpnode As Chilkat.Xml = Nothing

            xpnode = xmlVettoriEnergeticiArchivio.SearchForContent(xmlVettoriEnergeticiArchivio, "id", idP)

            If xpnode IsNot Nothing Then xpnode = xpnode.GetParent

            If xnode IsNot Nothing Then

                If xpnode IsNot Nothing Then

                    Dim xf As Chilkat.Xml
                    For I = 0 To xnode.NumChildren - 1
                        xf = xnode.GetChild(I)
                        ' Each child of the project record is looked up in the archive record by
                        ' tag name.
                        xf.Content = xpnode.FindChild(xf.Tag).Content
                    Next

                End If

            Else

                XMLCopyTree(xpnode, xmlVettoriEnergeticiProgetto)
                ' idE still holds the ER.* form here, because both searches above failed.
                xmlVettoriEnergeticiProgetto.LastChild.FindChild("id").Content = idE


            End If

        Next

    End Sub

    ''' <summary>
    ''' Loads the project's Dati_Climatici into the form after Azzera. Unlike
    ''' LeggiDatiClimaticiDaTabelle, it sets combos by Text, reads Sigla and the monthly dynamic
    ''' data, and leaves guidPref untouched.
    ''' </summary>
    Private Sub xml_read_dati_climatici(xmlP As Chilkat.Xml)

        Dim xmlDC As Chilkat.Xml
        Dim xmlDC1 As Chilkat.Xml
        If xmlP Is Nothing Then Exit Sub

        Azzera()
        ''Carica Dati da progetto
        xmlDC = xmlP.FindChild("Dati_Climatici")

        If xmlDC Is Nothing Then Exit Sub
        If xmlDC.NumChildren = 0 Then Exit Sub

        If xmlDC IsNot Nothing Then
            txtCodiceIstat.Text = XMLValueFromPath(xmlDC, "Codice_Istat")
            txtRegione.Tag = xmlDC.GetChildContent("Codice_Regione")
            txtRegione.Text = xmlDC.GetChildContent("Regione")
            txtProvincia.Text = xmlDC.GetChildContent("Provincia")
            txtProvincia.Tag = xmlDC.GetChildContent("Sigla")
            txtComune.Text = xmlDC.GetChildContent("Comune")


            txtQuota.Text = LoadNum(xmlDC.GetChildContent("Hslm"))
            txtLatitudine.Text = Format(LoadNum(xmlDC.GetChildContent("Latitudine_Progetto")), "0.0000000")
            txtLongitudine.Text = Format(LoadNum(xmlDC.GetChildContent("Longitudine_Progetto")), "0.0000000")

            If xmlDC.FindChild("Stazione_di_Rilevazione") IsNot Nothing Then
                cboRilevazione.Text = XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Descrizione")
                txtQuotaRilevazione.Text = XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Hslm")
                txtLatitudineRilevazione.Text = Format(LoadNum(XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Latitudine")), "0.0000000")
                txtGradienteVerticaleRilevazione.Text = XMLValueFromPath(xmlDC, "Stazione_di_Rilevazione|Gradiente_Verticale_Temperatura")
            End If

            cboSubitoGrande.Text = xmlDC.GetChildContent("Riferimento_Irradiazione_1")
            cboSubitoPiccola.Text = xmlDC.GetChildContent("Riferimento_Irradiazione_2")
            cbo10349p9.Text = xmlDC.GetChildContent("Riferimento_hslm")
            cbo10349p4.Text = xmlDC.GetChildContent("Riferimento_Estivo")
            cbo113004g4.Text = xmlDC.GetChildContent("Riferimento_TMedia_Escursione")
            ' LocRif takes the selected G4 item, or Nothing when the text matched none.
            DClimatici.LocRif = cbo113004g4.SelectedValue

            cmbOrigineAltezzaLivelloMare.Text = xmlDC.GetChildContent("Origine_Hslm")
            txtHslm.Text = xmlDC.GetChildContent("Hslm_Progetto")

            cboOrigineTemperaturaEsterna.SelectedIndex = Val(XMLValueFromPath(xmlDC, "Temperatura_Progetto_Invernale|Origine_Dei_Dati|Codice")) - 1
            txtTemperaturaEsternaProgettoInvernale.Text = Format(Val(XMLValueFromPath(xmlDC, "Temperatura_Progetto_Invernale|Valore")), "0.00")

            If xmlDC.FindChild("Stazione_di_Rilevazione") Is Nothing Then
                cmbOrigineGradiGiorno.SelectedIndex = 0
            Else
                ' A station is saved with every write, so project data normally take this branch
                ' and restore the saved origin text.
                cmbOrigineGradiGiorno.Text = xmlDC.GetChildContent("Origine_Gradi_Giorno")
            End If
            txtGradiGiorno.Text = LoadNum(xmlDC.GetChildContent("Gradi_Giorno"))
            ZonaClimatica = xmlDC.GetChildContent("Zona_Climatica")

            xmlDC1 = xmlDC.FindChild("Correzione_per_esposizione")
            If xmlDC1 IsNot Nothing Then

                txtFatEspN.Text = LoadNum(xmlDC1.GetAttrValue("N"))
                txtFatEspNE.Text = LoadNum(xmlDC1.GetAttrValue("NE"))
                txtFatEspE.Text = LoadNum(xmlDC1.GetAttrValue("E"))
                txtFatEspSE.Text = LoadNum(xmlDC1.GetAttrValue("SE"))
                txtFatEspS.Text = LoadNum(xmlDC1.GetAttrValue("S"))
                txtFatEspSO.Text = LoadNum(xmlDC1.GetAttrValue("SO"))
                txtFatEspO.Text = LoadNum(xmlDC1.GetAttrValue("O"))
                txtFatEspNO.Text = LoadNum(xmlDC1.GetAttrValue("NO"))


            End If

            cmbOrigineConduttivitaTerreno.SelectedIndex = Val(XMLValueFromPath(xmlDC, "Conduttivita_Terreno|Origine_Dei_Dati|Codice")) - 1
            cmbCategoriaTerreno.SelectedIndex = Val(XMLValueFromPath(xmlDC, "Conduttivita_Terreno|Categoria_Terreno|Codice")) - 1
            txtConduttivitaTerreno.Text = Format(LoadNum(XMLValueFromPath(xmlDC, "Conduttivita_Terreno|Valore")), "0.00")

            cboWindSpeed.SelectedIndex = LoadNum(XMLValueFromPath(xmlDC, "Velocita_Vento|Origine_Dei_Dati|Codice")) - 1
            cboZonaVento.SelectedValue = XMLValueFromPath(xmlDC, "Velocita_Vento|Zona_Di_Vento")
            cboDirezionePrevalenteVento.SelectedIndex = LoadNum(XMLValueFromPath(xmlDC, "Velocita_Vento|Direzione_Prevalente|Codice")) - 1
            txtVelocitaVento.Text = Format(LoadNum(XMLValueFromPath(xmlDC, "Velocita_Vento|Valore")), "0.00")

            xmlDC1 = xmlDC.FindChild("Raffrescamento")
            If xmlDC1 IsNot Nothing Then
                txtEstTbs.Text = LoadNum(XMLValueFromPath(xmlDC1, "BS")).ToString("N02")
                txtEstTbu.Text = LoadNum(XMLValueFromPath(xmlDC1, "BU")).ToString("N02")
                txtEstUr.Text = LoadNum(XMLValueFromPath(xmlDC1, "UR")).ToString("N02")
                txtEstLatitudine.Text = LoadNum(XMLValueFromPath(xmlDC1, "Latitudine")).ToString("N04")
                txtEstEscursioneGiornaliera.Text = LoadNum(XMLValueFromPath(xmlDC1, "Escursione_Termica_Giornaliera")).ToString("N02")
                txtEstEscursioneAnnuale.Text = LoadNum(XMLValueFromPath(xmlDC1, "Escursione_Termica_Annuale")).ToString("N02")
                txtEstFattorefoschia.Text = LoadNum(XMLValueFromPath(xmlDC1, "Fattore_Foschia")).ToString("N02")
                Dim lStimeIndex As Long = LoadNum(XMLValueFromPath(xmlDC1, "Mese_di_calcolo|Indice")) - 1
                '' Se non ho dati o anno bisestile
                If lStimeIndex < 0 Then lStimeIndex = 4
                cboEstMeseCalcolo.SelectedIndex = lStimeIndex
            End If

            ' The grid is unbound first and rebound only when Dati_Calcolo_Dinamico exists, so
            ' without it the grid stays empty.
            Me.grdDatiClimaticiMensili.ItemsSource = Nothing
            DatiClimaMensili.Clear()
            xmlDC1 = xmlDC.FindChild("Dati_Calcolo_Dinamico")
            If xmlDC1 IsNot Nothing Then
                For I = 0 To xmlDC1.NumChildren - 1
                    Dim CO As New CDatiClimaD
                    Dim xmlDC2 = xmlDC1.GetChild(I)
                    ' Tag comparison ignores case under Option Compare Text.
                    If xmlDC2.Tag = "Totale" Then
                        txtTempMedia.Text = LoadNum(xmlDC2.GetAttrValue("Temp_Media"))
                        txtTempMax.Text = LoadNum(xmlDC2.GetAttrValue("Temperatura_Massima"))
                        txtTempMin.Text = LoadNum(xmlDC2.GetAttrValue("Temperatura_Minima"))
                    Else
                        CO.mese = xmlDC2.Tag
                        CO.tempmediamensile = LoadNum(xmlDC2.GetAttrValue("Temperatura_Media_Mensile"))
                        CO.escursione = LoadNum(xmlDC2.GetAttrValue("Escursione"))
                        CO.tempminima = LoadNum(xmlDC2.GetAttrValue("Temperatura_Minima"))
                        CO.tempmassima = LoadNum(xmlDC2.GetAttrValue("Temperatura_Massima"))

                        DatiClimaMensili.Add(CO)
                    End If
                Next
                Me.grdDatiClimaticiMensili.ItemsSource = DatiClimaMensili
            End If

        End If

        xmlDC = Nothing
        xmlDC1 = Nothing

    End Sub

#Region "XML"

    ''' <summary>
    ''' Empties the passed object and loads the municipality table into it; the Loaded handler
    ''' passes xmlCodiciISTAT.
    ''' </summary>
    Public Sub getTabella_Elenco_Comuni_Italiani(ByRef xmlFile As Chilkat.Xml)

        xmlFile.Clear()
        xmlFile.LoadXmlFile(PercorsoDatiClimatici & "\elenco-comuni-italiani.xml.")

    End Sub

    ''' <summary>
    ''' True only when the zip opens and its password verifies; And evaluates both calls.
    ''' </summary>
    Public Function openZipDatiClimatici() As Boolean

        openZipDatiClimatici = False
        zdaticlimatici.UnlockComponent("CHILKAT_UNLOCK_CODE")
        zdaticlimatici.SetPassword("ZIP_PASSWORD")
        openZipDatiClimatici = zdaticlimatici.OpenZip(PercorsoTabelle & "\dati_climatici.zip") And _
            zdaticlimatici.VerifyPassword
    End Function


#End Region

#Region "FormLogic"

    ''' <summary>
    ''' Looks the ISTAT code up in three tables: the municipality row (z4), the statistical row (z1)
    ''' and the PROSPETTO5 row keyed by that municipality's z13. The first two are required and
    ''' return False when missing. A missing PROSPETTO5 row only warns and leaves the gradient
    ''' editable. LeggiDatiClimatici then receives Nothing and sets the gradient to 0.
    ''' </summary>
    Private Function LeggiaDaISTAT() As Boolean

        ''LINK
        'http://www.istat.it/it/archivio/6789
        Dim xnodeS As Chilkat.Xml, zona As String

        '' Legge dati generali dalla tabella xmlCodiciISTAT
        xnodeS = xmlCodiciISTAT.SearchForAttribute(xmlCodiciISTAT, "row", "z4", txtCodiceIstat.Text)
        If xnodeS Is Nothing Then Return False
        '' dato della colonna 13
        zona = xnodeS.GetAttrValue("z13")

        Dim xmlDatiComune = New Chilkat.Xml

        xmlDatiComune.LoadXmlFile(PercorsoDatiClimatici & "\classificazioni_statistiche_comuni.xml.")
        Dim xnodeComune = xmlDatiComune.SearchForAttribute(xmlDatiComune, "row", "z1", txtCodiceIstat.Text)
        If xnodeComune Is Nothing Then Return False
        ' The same object is reloaded with PROSPETTO5 after xnodeComune has been taken from it.
        xmlDatiComune.LoadXmlFile(PercorsoDatiClimatici & "\" & PROSPETTO5 & ".")
        Dim xnodeS1 = xmlDatiComune.SearchForAttribute(xmlDatiComune, "row", "z1", zona)
        If xnodeS1 Is Nothing Then

            ucMsg.NuovoMessaggio(MsgType.Warning, "Attenzione: la provincia " & xnodeS.GetAttrValue("z11") & _
                                 " non è presente tra le province del prospetto 5 della UNI 10349. Impossibile caricare il gradiente verticale di temperatura.")
            '' LO FACCIO DA INSERIRE è ABILITATO
            txtGradienteVerticaleRilevazione.IsEnabled = True
        Else
            ''OPPURE SI
            Me.txtGradienteVerticaleRilevazione.IsEnabled = False
        End If
        LeggiDatiClimatici(xnodeS, xnodeComune, xnodeS1)

        Return True

    End Function

    ''' <summary>
    ''' Clears every highlight and message, then runs all checks without stopping at the first
    ''' failure, so every problem is reported together. Side effects: the ISTAT lookup rewrites the
    ''' location fields, altitude, gradient and guidPref, and a valid dry-bulb value recomputes wet
    ''' bulb.
    ''' </summary>
    Private Function Validateform() As Boolean

        Validateform = True

        ucMsg.CancellaMessaggi()
        txtCodiceIstat.Background = brushes.White
        txtRegione.Background = brushes.White
        txtProvincia.Background = brushes.White
        txtComune.Background = brushes.White
        txtLatitudine.Background = brushes.White
        txtLongitudine.Background = brushes.White
        cboRilevazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboRilevazione.BorderThickness = New Thickness(1)
        txtQuota.Background = brushes.White
        txtLatitudineRilevazione.Background = brushes.White
        txtGradienteVerticaleRilevazione.Background = brushes.White
        cbo10349p9.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cbo10349p9.BorderThickness = New Thickness(1)
        cbo10349p4.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cbo10349p4.BorderThickness = New Thickness(1)
        cbo113004g4.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cbo113004g4.BorderThickness = New Thickness(1)
        cboSubitoGrande.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboSubitoGrande.BorderThickness = New Thickness(1)
        cboSubitoPiccola.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboSubitoPiccola.BorderThickness = New Thickness(1)
        cmbOrigineAltezzaLivelloMare.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cmbOrigineAltezzaLivelloMare.BorderThickness = New Thickness(1)
        cboOrigineTemperaturaEsterna.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineTemperaturaEsterna.BorderThickness = New Thickness(1)
        cmbOrigineGradiGiorno.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cmbOrigineGradiGiorno.BorderThickness = New Thickness(1)
        cmbOrigineConduttivitaTerreno.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cmbOrigineConduttivitaTerreno.BorderThickness = New Thickness(1)
        cboWindSpeed.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboWindSpeed.BorderThickness = New Thickness(1)
        txtEstTbs.Background = brushes.White
        txtEstLatitudine.Background = brushes.White
        txtEstEscursioneGiornaliera.Background = brushes.White
        txtEstFattorefoschia.Background = brushes.White
        cboEstMeseCalcolo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboEstMeseCalcolo.BorderThickness = New Thickness(1)


        If txtCodiceIstat.Text = "" Then
            ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire il codice ISTAT.")
            txtCodiceIstat.Background = brushes.Salmon
            Validateform = False
        Else
            ' Runs LeggiaDaISTAT, so a valid code also overwrites region, province, municipality
            ' and altitude before they are checked below.
            If Not LeggiaDaISTAT() Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un codice ISTAT valido.")
                txtCodiceIstat.Background = brushes.Salmon
                Validateform = False
            End If
        End If

        If txtRegione.Text = Nothing Then
            ucMsg.NuovoMessaggio(MsgType.Warning, "Nessun valore per la REGIONE, controllare il codice ISTAT.")
            txtRegione.Background = brushes.Salmon
            Validateform = False
        End If

        If txtProvincia.Text = Nothing Then
            ucMsg.NuovoMessaggio(MsgType.Warning, "Nessun valore per la PROVINCIA, controllare il codice ISTAT.")
            txtProvincia.Background = brushes.Salmon
            Validateform = False
        End If
        If txtComune.Text = Nothing Then
            ucMsg.NuovoMessaggio(MsgType.Warning, "Nessun valore per il COMUNE, controllare il codice ISTAT.")
            txtComune.Background = brushes.Salmon
            Validateform = False
        End If

        If txtLatitudine.Text = "" Then
            ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore valido per la LATITUDINE.")
            txtLatitudine.Background = brushes.Salmon
            Validateform = False
        End If

        If txtLongitudine.Text = "" Then
            ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore valido per la LONGITUDINE.")
            txtLongitudine.Background = brushes.Salmon
            Validateform = False
        End If
        ' The station-dependent and reference checks run only when a station is selected;
        ' otherwise only its own message appears.
        If cboRilevazione.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire una località valida per la stazione di rilevazione dei parametri climatici.")
            cboRilevazione.BorderBrush = brushes.Salmon
            cboRilevazione.BorderThickness = New Thickness(4)
            Validateform = False
        Else
            If txtQuota.Text = "" Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Nessun valore per la QUOTA della stazione di rilevazione, controllare la LOCALITA?.")
                txtQuota.Background = brushes.Salmon
                Validateform = False
            End If

            If txtLatitudineRilevazione.Text = "" Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Nessun valore per la LATITUDINE della stazione di rilevazione, controllare la LOCALITA?.")
                txtLatitudineRilevazione.Background = brushes.Salmon
                Validateform = False
            End If
            If txtGradienteVerticaleRilevazione.Text = "" Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Nessun valore per il GRADIENTE della stazione di rilevazione, controllare la LOCALITA?.")
                txtGradienteVerticaleRilevazione.Background = brushes.Salmon
                Validateform = False
            End If
            If cbo10349p9.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore valido del capoluogo di riferimento del prospetto 9.")
                cbo10349p9.BorderBrush = brushes.Salmon
                cbo10349p9.BorderThickness = New Thickness(4)
                Validateform = False
            End If

            If cbo10349p4.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore valido del capoluogo di riferimento del prospetto 4.")
                cbo10349p4.BorderBrush = brushes.Salmon
                cbo10349p4.BorderThickness = New Thickness(4)
                Validateform = False
            End If

            If cbo113004g4.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore valido del capoluogo di riferimento del prospetto g4.")
                cbo113004g4.BorderBrush = brushes.Salmon
                cbo113004g4.BorderThickness = New Thickness(4)
                Validateform = False
            End If


            If cboSubitoGrande.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire una località con latitudine subito più grande.")
                cboSubitoGrande.BorderBrush = brushes.Salmon
                cboSubitoGrande.BorderThickness = New Thickness(4)
                Validateform = False
            End If
            If cboSubitoPiccola.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire una località con latitudine subito più piccola.")
                cboSubitoPiccola.BorderBrush = brushes.Salmon
                cboSubitoPiccola.BorderThickness = New Thickness(4)
                Validateform = False


            End If
            If cmbOrigineAltezzaLivelloMare.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Indicare l'origine dei dati per la definizione dell'altezza sul livello del mare.")
                cmbOrigineAltezzaLivelloMare.BorderBrush = brushes.Salmon
                cmbOrigineAltezzaLivelloMare.BorderThickness = New Thickness(4)
                Validateform = False
            End If

            If cboOrigineTemperaturaEsterna.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Indicare l'origine dei dati per la definizione della temperatura dell'aria esterna.")
                cboOrigineTemperaturaEsterna.BorderBrush = brushes.Salmon
                cboOrigineTemperaturaEsterna.BorderThickness = New Thickness(4)
                Validateform = False
            End If
            If cmbOrigineGradiGiorno.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Indicare l'origine dei dati per la definizione dei gradi giorno.")
                cmbOrigineGradiGiorno.BorderBrush = brushes.Salmon
                cmbOrigineGradiGiorno.BorderThickness = New Thickness(4)
                Validateform = False

            End If
            If cmbOrigineConduttivitaTerreno.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Indicare l'origine dei dati per la definizione della conduttività del terreno.")
                cmbOrigineConduttivitaTerreno.BorderBrush = brushes.Salmon
                cmbOrigineConduttivitaTerreno.BorderThickness = New Thickness(4)
                Validateform = False
            End If
            If cboWindSpeed.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(MsgType.Warning, "Indicare l'origine dei dati per la definizione della velocità del vento.")
                cboWindSpeed.BorderBrush = brushes.Salmon
                cboWindSpeed.BorderThickness = New Thickness(4)
                Validateform = False
            End If


            '' Estivi
            If gCalcoloDinamico Then
                '' carico cs dinamici gestiti separatamente 
            End If
            ' Summer inputs are checked only when the summer calculation is enabled: dry bulb 20
            ' to 100, latitude 0 to 90, daily excursion above 0 up to 100, haze factor 0.85 to
            ' 1.0, and a chosen month.
            If gCalcoloEstivo Then
                If txtEstTbs.Value < 20 Or txtEstTbs.Value > 100 Then
                    ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore corretto per la temperatura a bulbo secco.")
                    txtEstTbs.Background = brushes.Salmon
                    Validateform = False
                Else
                    calcoloTemperaturaBulboUmido()

                End If
                Dim Lat As Single = LoadNum(txtEstLatitudine.Text)
                If Lat < 0 Or Lat > 90 Then
                    ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore corretto per la latitudine Nord.")
                    txtEstLatitudine.Background = brushes.Salmon
                    Validateform = False
                End If
                If LoadNum(txtEstEscursioneGiornaliera.Text) <= 0 Or LoadNum(txtEstEscursioneGiornaliera.Text) > 100 Then
                    ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore corretto per l'escursione termica giornaliera.")
                    txtEstEscursioneGiornaliera.Background = brushes.Salmon
                    Validateform = False
                End If

                Lat = LoadNum(txtEstFattorefoschia.Text)
                If Lat < 0.85 Or Lat > 1.0 Then
                    ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un valore corretto per il fattore di foschia.")
                    txtEstFattorefoschia.Background = brushes.Salmon
                    Validateform = False
                End If

                If cboEstMeseCalcolo.SelectedIndex < 0 Then
                    ucMsg.NuovoMessaggio(MsgType.Warning, "Inserire un mese di calcolo per il metodo Carrier.")
                    cboEstMeseCalcolo.BorderBrush = brushes.Salmon
                    cboEstMeseCalcolo.BorderThickness = New Thickness(4)
                    Validateform = False
                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Rebuilds xmlParametriClimatici. Each table step runs only if the previous one returned True,
    ''' so one failure skips the steps after it, including degree-days and climate zone. CLatRif is
    ''' the station code, the two characters after "[".
    ''' </summary>
    Private Sub CreateXMLParametriClimatici()

        Dim quotaReale As Single

        Call InitXMLParametriClimatici()

        DClimatici.Regione = txtRegione.Text

        ' Runs before the table chain so the winter temperature Text and Tag are current when
        ' written at Temperatura_Progetto_Invernale.
        calcoloTemperaturaProgettoInvernale()

        quotaReale = LoadNum(txtHslm.Text)

        Dim CLatRif = Mid(cboRilevazione.Text, 2, 2)

        If calcoloIrradiazione10349(CLatRif, LoadNum(txtLatitudineRilevazione.Text), xmlParametriClimatici) Then
            xmlParametriClimatici.NewChild("Latitudine", ReplaceComma(txtLatitudineRilevazione.Text))
            xmlParametriClimatici.NewChild("Latitudine_Progetto", ReplaceComma(txtLatitudine.Text))
            DClimatici.platitudine = LoadNum(txtLatitudineRilevazione.Text)
            DClimatici.platitudinePrj = LoadNum(txtLatitudine.Text)

            xmlParametriClimatici.NewChild("Temperatura_Progetto_Invernale", ReplaceComma(txtTemperaturaEsternaProgettoInvernale.Text))
            DClimatici.temperaturaEsternaProgettoInvernale = LoadNum(txtTemperaturaEsternaProgettoInvernale.Text)

            If calcoloTemperaturaAriaEsterna10349(CLatRif, LoadNum(txtHslm.Text), LoadNum(txtQuotaRilevazione.Text), cbo10349p4.Text, xmlParametriClimatici) Then
                If calcoloPressioneAriaEsterna10349(CLatRif, xmlParametriClimatici) Then
                    If calcoloMeseMassimaInsolazioneEstiva(xmlParametriClimatici) Then
                        ''Interp. Lineare
                        Dim Inter As New cInterpolazioneLineare
                        ' Altitude to ventilation coefficient: 750 m lies between 500 (1.06) and
                        ' 1000 (1.12), giving 1.06 + 0.5 * 0.06 = 1.09.
                        Inter.AddItem(0, 1)
                        Inter.AddItem(500, 1.06)
                        Inter.AddItem(1000, 1.12)
                        Inter.AddItem(1500, 1.18)
                        Inter.AddItem(2000, 1.25)
                        Inter.AddItem(2500, 1.31)
                        Inter.AddItem(3000, 1.38)
                        Inter.LimitToInterpolation(True)
                        ''Calcolo
                        Dim ValX As Double = Math.Round(Inter.ResValue(quotaReale), 3)
                        xmlParametriClimatici.NewChild("Coefficiente_correttivo_ventilazione", ReplaceComma(ValX))
                        DClimatici.CoeffCorrVent = ValX
                        ''
                        Dim Gradigiorno = calcoloGradiGiorno(xmlParametriClimatici)
                        ' A computed origin writes the calculated degree-days into the field; the
                        ' user-entered origin (0) keeps the typed value.
                        If cmbOrigineGradiGiorno.SelectedIndex <> 0 Then
                            txtGradiGiorno.Text = Gradigiorno
                            DClimatici.gradigiorno = Gradigiorno
                        Else
                            DClimatici.gradigiorno = txtGradiGiorno.Text
                        End If

                        ' The zone comes from whichever degree-day value was kept above.
                        ZonaClimatica = GetZonaClimatica(DClimatici.gradigiorno)
                        DClimatici.pZonaClimatica = ZonaClimatica
                        calcoloDurataRiscaldamento(ZonaClimatica)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Winter design temperature = reference temperature z3 + (z2 - project altitude) * gradient.
    ''' For z2 = 239, z3 = -8, altitude 739 and gradient 1/200: -8 - 500 * 0.005 = -10.5. With no
    ''' matching row TP stays 0, and with no reference selected nothing changes.
    ''' </summary>
    Private Sub calcoloTemperaturaProgettoInvernale()

        Dim xmlProspetto As New Chilkat.Xml
        Dim xnode As Chilkat.Xml

        Dim z2, C2, dt2, TP As Double
        If cbo10349p9.SelectedIndex >= 0 Then

            TP = 0
            getProspettoDatiClimatici(xmlProspetto, PROSPETTO9)
            xnode = xmlProspetto.SearchForAttribute(xmlProspetto, "row", "z1", cbo10349p9.Text)
            If xnode IsNot Nothing Then
                z2 = LoadNum(xnode.GetAttrValue("z2"))
                C2 = LoadNum(txtHslm.Text) 'altezza sul livello del mare
                dt2 = -(C2 - z2) * m_gradienteVerticaleTemperatura 'gradiente verticale di temperatura/quota
                TP = LoadNum(xnode.GetAttrValue("z3")) + dt2
                TP = Math.Round(TP, 2)
            End If
            txtTemperaturaEsternaProgettoInvernale.Tag = Format(TP, "0.00")
            ' The value is stored in the Tag in every case, but copied into the field only when
            ' the origin is not user input.
            If cboOrigineTemperaturaEsterna.SelectedIndex <> 0 Then
                txtTemperaturaEsternaProgettoInvernale.Text = txtTemperaturaEsternaProgettoInvernale.Tag
            End If

            DClimatici.temperaturaEsternaProgettoInvernale = Math.Round(TP, 2)

        End If

    End Sub

    ''' <summary>
    ''' Recomputes the wet-bulb temperature from dry bulb, relative humidity and the pressure at the
    ''' project altitude. The code takes a True return from either Mollier call as failure: a failed
    ''' pressure conversion leaves the field unchanged, and a failed psychrometric call writes 0.
    ''' </summary>
    Private Sub calcoloTemperaturaBulboUmido()

        Dim pp As Single
        Dim T1 As Double

        If Mollier.ConvPressioneAltezza(pp, LoadNum(txtHslm.Text), 0) Then
            Exit Sub
        End If
        Dim AW As common.AriaUmida
        ' Nothing is computed unless dry bulb and humidity are both positive.
        If txtEstTbs.Value > 0 And txtEstUr.Value > 0 Then
            If Mollier.Psdbrh(pp, txtEstTbs.Value, txtEstUr.Value, AW) Then
                T1 = 0
            Else
                T1 = AW.wb
            End If
            txtEstTbu.Text = T1.ToString("N02")
        End If
    End Sub


    ''' <summary>
    ''' Degree-day thresholds: up to 600 gives A, 900 B, 1400 C, 2100 D, 3000 E, and above that F.
    ''' For example 2100 gives D and 2101 gives E.
    ''' </summary>
    Public Function GetZonaClimatica(Gradi_Giorno As Integer) As String
        Select Case Gradi_Giorno
            Case Is <= 600
                GetZonaClimatica = "A"
            Case Is <= 900
                GetZonaClimatica = "B"
            Case Is <= 1400
                GetZonaClimatica = "C"
            Case Is <= 2100
                GetZonaClimatica = "D"
            Case Is <= 3000
                GetZonaClimatica = "E"
            Case Else
                GetZonaClimatica = "F"
        End Select
    End Function


    ''' <summary>
    ''' c1 is longitude and c2 latitude; the nearest station is searched straight away.
    ''' </summary>
    Public Sub ImportaCoordinate(c1 As Double, c2 As Double)

        txtLongitudine.Text = c1
        txtLatitudine.Text = c2
        CercaStazione()
    End Sub

    '' Legge dati generali dalla tabella xmlCodiciISTAT
    Public Function LeggiDatiClimatici(xnode0 As Chilkat.Xml, xnode1 As Chilkat.Xml, xnode2 As Chilkat.Xml) As Boolean

        Dim GGTemp As Chilkat.Xml = Nothing

        guidPref = ""
        If xnode0 Is Nothing Then Exit Function

        txtCodiceIstat.Text = xnode0.GetAttrValue("z4")
        txtRegione.Tag = xnode0.GetAttrValue("z0")
        txtRegione.Text = xnode0.GetAttrValue("z10")
        txtProvincia.Text = xnode0.GetAttrValue("z11")
        txtComune.Text = xnode0.GetAttrValue("z5")
        txtProvincia.Tag = xnode0.GetAttrValue("z13")

        If xnode1 Is Nothing Then
            txtQuota.Text = "0"
        Else
            txtQuota.Text = Replace(xnode1.GetAttrValue("z7"), ".", Nothing)
        End If
        ' The Tag keeps the table altitude for when the altitude origin is switched back to
        ' computed.
        txtHslm.Tag = txtQuota.Text
        If cmbOrigineAltezzaLivelloMare.SelectedIndex <> 0 Then
            txtHslm.Text = txtQuota.Text
        End If

        If txtGradiGiorno.Text = "" AndAlso cmbOrigineGradiGiorno.SelectedIndex = 0 Then
            Dim xnodeT = xmlTABE.FindChild("comuni")
            If xnodeT IsNot Nothing Then
                GGTemp = xnodeT.SearchForAttribute(GGTemp, "comune", "nome", txtComune.Text)
                If GGTemp IsNot Nothing Then
                    txtGradiGiorno.Text = GGTemp.GetAttrValue("gradi_giorno")
                Else
                    txtGradiGiorno.Text = ""
                End If
            Else
                txtGradiGiorno.Text = ""
            End If
        End If
        m_gradienteVerticaleTemperatura = 0
        If xnode2 IsNot Nothing Then
            ' "1/N" gives 1/N; for example "1/200" gives 0.005 per metre.
            m_gradienteVerticaleTemperatura = 1 / CDbl(Replace(xnode2.GetAttrValue("z15"), "1/", Nothing))
            txtGradienteVerticaleRilevazione.Text = xnode2.GetAttrValue("z15")
        End If

        Return True

    End Function

    ''' <summary>
    ''' Origin 0 fills degree-days from the municipality's entry in xmlTABE, looked up by name; any
    ''' other origin, or no entry, empties the field.
    ''' </summary>
    Private Sub CaricaGGDPR412()

        Dim GGTemp As Chilkat.Xml

        If cmbOrigineGradiGiorno.SelectedIndex = 0 Then
            Dim xnodeT = xmlTABE.FindChild("comuni")
            If xnodeT IsNot Nothing Then
                GGTemp = xnodeT.SearchForAttribute(GGTemp, "comune", "nome", txtComune.Text)
                If GGTemp IsNot Nothing Then
                    txtGradiGiorno.Text = GGTemp.GetAttrValue("gradi_giorno")
                Else
                    txtGradiGiorno.Text = ""
                End If
            Else
                txtGradiGiorno.Text = ""
            End If
        Else

            txtGradiGiorno.Text = ""

        End If

    End Sub

    ''' <summary>
    ''' Runs only for the zone-derived origin (index 1 or more), with a station and a zone chosen.
    ''' It reads the station's PROSPETTO8 row: speed z14, direction z16, station zone z15 (0 means
    ''' use the chosen zone). It then scales the speed by the factor for that zone pair, for example
    ''' station zone 2 to zone 3 gives 1.56, turning 3.0 into 4.68. Zones outside 1 to 4 keep factor
    ''' 1.
    ''' </summary>
    Private Sub calcoloVelocitaVento()

        Dim VVento As Single
        Dim fcorr As Single
        If cboWindSpeed.SelectedIndex < 1 Then Exit Sub
        If cboRilevazione.Text = "" Then Exit Sub
        If cboZonaVento.SelectedValue = "" Then Exit Sub


        Dim xmlP As New Chilkat.Xml
        Dim xnode As Chilkat.Xml
        Dim CLatRif = Mid(cboRilevazione.Text, 2, 2)
        Dim zC As Integer, zV As Integer

        '' leggo velocità vento
        getProspettoDatiClimatici(xmlP, PROSPETTO8)
        xnode = xmlP
        xnode = xmlP.SearchForAttribute(xnode, "row", "z1", CLatRif) '' cerco il numerico
        If xnode IsNot Nothing Then

            ''Vel Vento

            zC = LoadNum(xnode.GetAttrValue("z15"))
            ''fine vel vento
            zV = LoadNum(cboZonaVento.SelectedValue)

            ' With no zone in the table the station zone equals the chosen one, so the factor is
            ' 1.
            If zC = 0 Then
                zC = zV
            End If

            ' The direction is overwritten from the table even though the combo is disabled for
            ' this origin.
            cboDirezionePrevalenteVento.Text = xnode.GetAttrValue("z16")
            VVento = Val(xnode.GetAttrValue("z14"))
            fcorr = 1

            ' The factors for a pair and its reverse are about reciprocal, for example 1.78 and
            ' 0.562, or 4 and 0.25.
            Select Case zC
                Case 1
                    Select Case zV
                        Case 1
                            fcorr = 1
                        Case 2
                            fcorr = 1.78
                        Case 3
                            fcorr = 2.78
                        Case 4
                            fcorr = 4
                    End Select
                Case 2
                    Select Case zV
                        Case 1
                            fcorr = 0.562
                        Case 2
                            fcorr = 1
                        Case 3
                            fcorr = 1.56
                        Case 4
                            fcorr = 2.25
                    End Select
                Case 3
                    Select Case zV
                        Case 1
                            fcorr = 0.36
                        Case 2
                            fcorr = 0.64
                        Case 3
                            fcorr = 1
                        Case 4
                            fcorr = 1.44
                    End Select
                Case 4
                    Select Case zV
                        Case 1
                            fcorr = 0.25
                        Case 2
                            fcorr = 0.445
                        Case 3
                            fcorr = 0.694
                        Case 4
                            fcorr = 1.0
                    End Select
            End Select

            VVento = fcorr * VVento

            txtVelocitaVento.Text = Format(VVento, "0.00")


        End If

    End Sub

#End Region
End Class
