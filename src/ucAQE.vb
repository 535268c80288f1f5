' Builds the XML form of an energy performance certificate from the values currently shown in this
' user control's fields, labels, option buttons and combo boxes. A single method appends an
' aqe2015 element to the Chilkat XML node it is given, then fills general data, identification and
' land-registry data, building and energy figures, one block per installed system, software data,
' technician data and the issue date. It keeps no state of its own, and it writes nothing to the
' controls. The caller owns the XML node and decides what to do with the tree afterwards. Option
' Compare Text makes the string comparisons here case-insensitive, including the region check and
' the empty-text tests.
Option Compare Text

Imports System.Globalization.CultureInfo
Imports System.Windows.Threading

Imports IXDEZA.xUtilita

Imports System.Windows.Media.Animation
Imports System.Net.Mail
Imports System.Windows

Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Writes the whole certificate as children of xmlaQez1, in the order the NewChild calls run,
    ''' because each call appends after the siblings already present. Moving a block therefore
    ''' changes the element order in the output. The variables item through item4 are reused as
    ''' cursors: each one is reassigned to whatever parent the next group of children belongs to, so
    ''' a maintainer must check which node a variable holds before adding children to it. Integer
    ''' and Object values passed as element content depend on VB implicit conversion to String, so 0
    ''' is written as "0".
    ''' </summary>
    Private Sub GeneraXMLAqe(stampa As Boolean, SguidZ As String, sezione As String, ByVal xmlaQez1 As Chilkat.Xml)

        '6.1.1 Pagina iniziale 
        Dim item As Chilkat.Xml
        Dim item1 As Chilkat.Xml
        Dim item2 As Chilkat.Xml
        Dim item3 As Chilkat.Xml
        Dim item4 As Chilkat.Xml


        ' Root of the certificate. Most sections hang directly from item. The exceptions are
        ' datiIdentificativi and serviziEnergeticiPresenti, which are nested under datiGenerali
        ' through item1.
        item = xmlaQez1.NewChild("aqe2015", "")

        item2 = item.NewChild("datiAttestato", "")
        item2.NewChild("codiceIdentificativo", txtCodice.Text)
        item2.NewChild("dataScadenza", ConvertiDataPerXML(txtValidita.Text))

        '6.1.2 Pagina 3   Sezione 1. Dati generali 
        item1 = item.NewChild("datiGenerali", "")


        ' IsChecked is a nullable Boolean, so .Value requires the option button to hold True or
        ' False. Residential writes 0 and any other state writes 1.
        item1.NewChild("destinazioneUso", IIf(optResidenziale.IsChecked.Value = True, 0, 1))
        ' The description comes from a TextBlock's Text, while the code below comes from a Label's
        ' Content, an Object that is converted to String on assignment.
        Dim stringa As String = lblDestUso.Text
        item1.NewChild("classificazioneDPR412", stringa)
        stringa = lblDestUsoCodice.Content
        item1.NewChild("classificazioneDPR412Codice", stringa)
        ' The first checked option wins, giving 0, 1 or 2. If none is checked, or IsChecked is
        ' Nothing (treated as False in an If), the value stays 0.
        Dim i As Integer = 0
        If optOggetto1.IsChecked = True Then
            i = 0
        ElseIf optOggetto2.IsChecked = True Then
            i = 1
        ElseIf optOggetto3.IsChecked = True Then
            i = 2
        End If
        item1.NewChild("oggettoAttestato", i)

        item1.NewChild("numeroUnitaImmobiliari", txtNumUnita.Text)
        ' The reset is needed because i still holds the previous index. The mapping works the same
        ' way: the first checked of six options gives 0 to 5, and the default is 0.
        i = 0
        If optMotivazione1.IsChecked = True Then
            i = 0
        ElseIf optMotivazione2.IsChecked = True Then
            i = 1
        ElseIf optMotivazione3.IsChecked = True Then
            i = 2
        ElseIf optMotivazione4.IsChecked = True Then
            i = 3
        ElseIf optMotivazione5.IsChecked = True Then
            i = 4
        ElseIf optMotivazione6.IsChecked = True Then
            i = 5
        End If
        ' When the sixth option is chosen, i is 5, so altraMotivazione is written as 1 and the
        ' free-text description follows. For any other choice it is written as 0 and no
        ' description element exists.
        item1.NewChild("motivazione", i)
        item1.NewChild("altraMotivazione", IIf(i = 5, 1, 0))
        If i = 5 Then item1.NewChild("descrizioneAltraMotivazione", txtAltro.Text)

        '6.1.3 Pagina 4 Sezione 2. Dati identificativi
        item2 = item1.NewChild("datiIdentificativi", "")
        ' The photo is read from the separate xmlImmagineEdificio document through
        ' XMLPointerToPath. The format is always written as JPG, whatever the stored image
        ' actually is.
        item3 = item2.NewChild("fotoEdificio", "")

        item3.NewChild("immagine", XMLPointerToPath(xmlImmagineEdificio, "immagine").Content)
        item3.NewChild("formatoImmagine", "JPG")

        item2.NewChild("regione", lblRegione.Content)
        item2.NewChild("comune", lblComune.Content)
        item2.NewChild("indirizzo", txtIndirizzo.Text)
        item2.NewChild("piano", txtPiano.Text)
        item2.NewChild("interno", txtInterno.Text)
        ' Coordinates are typed free text that passes through ReplaceComma before being written.
        item2.NewChild("LatitudineGIS", ReplaceComma(txtLatGis.Text))
        item2.NewChild("LongitudineGIS", ReplaceComma(txtLongGIS.Text))
        item2.NewChild("zonaClimatica", lblZona.Content)

        item2.NewChild("annoCostruzione", txtAnno.Text)
        ' Heated surface and volume come from computed labels (Content), while the cooled ones
        ' come from editable text boxes (Text).
        item2.NewChild("superficieUtileRiscaldata", ReplaceComma(lblSURisc.Content))
        item2.NewChild("superficieUtileRaffrescata", ReplaceComma(txtSuRaff.Text))
        item2.NewChild("volumeLordoRiscaldato", ReplaceComma(lblVRisc.Content))
        item2.NewChild("volumeLordoRaffrescato", ReplaceComma(txtVolumeRaff.Text))

        'DATI CATASTALI
        item3 = item2.NewChild("catasto", "")
        item2 = item3.NewChild("datiCatastali", "")

        item2.NewChild("codiceCatastale", txtComune.Text)
        item2.NewChild("sezione", txtSezione.Text)
        item2.NewChild("foglio", txtfoglio.Text)
        item2.NewChild("particella", txtParticella.Text)
        ' Each of the four subaltern ranges is written only when its "from" box is non-empty. The
        ' "to" box is written even if it is blank. The pairs are independent: an empty first pair
        ' does not suppress the later ones.
        item3 = item2.NewChild("subalterni", "")
        If Not txtda1.Text = "" Then
            item3.NewChild("subDA", txtda1.Text)
            item3.NewChild("subA", txtda2.Text)
        End If
        If Not txtda3.Text = "" Then
            item3.NewChild("subDA", txtda3.Text)
            item3.NewChild("subA", txtda4.Text)
        End If
        If Not txtda5.Text = "" Then
            item3.NewChild("subDA", txtda5.Text)
            item3.NewChild("subA", txtda6.Text)
        End If
        If Not txtda7.Text = "" Then
            item3.NewChild("subDA", txtda7.Text)
            item3.NewChild("subA", txtda8.Text)
        End If
        ' The loop reuses i and stops at the first empty box, so later boxes are ignored even if
        ' filled. For example, if boxes 1, 2 and 4 are filled and box 3 is empty, only two
        ' altriSubalterni elements are written. These go under datiCatastali, not under
        ' subalterni.
        For i = 0 To 19
            Select Case i
                Case 0
                    If txtAltriSub1.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub1.Text)
                Case 1
                    If txtAltriSub2.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub2.Text)
                Case 2
                    If txtAltriSub3.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub3.Text)
                Case 3
                    If txtAltriSub4.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub4.Text)
                Case 4
                    If txtAltriSub5.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub5.Text)
                Case 5
                    If txtAltriSub6.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub6.Text)
                Case 6
                    If txtAltriSub7.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub7.Text)
                Case 7
                    If txtAltriSub8.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub8.Text)
                Case 8
                    If txtAltriSub9.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub9.Text)
                Case 9
                    If txtAltriSub10.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub10.Text)
                Case 10
                    If txtAltriSub11.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub11.Text)
                Case 11
                    If txtAltriSub12.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub12.Text)
                Case 12
                    If txtAltriSub13.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub13.Text)
                Case 13
                    If txtAltriSub14.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub14.Text)
                Case 14
                    If txtAltriSub15.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub15.Text)
                Case 15
                    If txtAltriSub16.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub16.Text)
                Case 16
                    If txtAltriSub17.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub17.Text)
                Case 17
                    If txtAltriSub18.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub18.Text)
                Case 18
                    If txtAltriSub19.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub19.Text)
                Case 19
                    If txtAltriSub20.Text = "" Then Exit For
                    item2.NewChild("altriSubalterni", txtAltriSub20.Text)
            End Select

        Next

        'Servizi energetici presenti 
        item2 = item1.NewChild("serviziEnergeticiPresenti", "")
        item2.NewChild("climatizzazioneInvernale", IIf(chk1Risc.IsChecked.Value = True, 1, 0))
        item2.NewChild("climatizzazioneEstiva", IIf(chk2Raff.IsChecked.Value = True, 1, 0))
        item2.NewChild("ventilazioneMeccanica", IIf(chk3Vent.IsChecked.Value = True, 1, 0))
        item2.NewChild("produzioneAcquaCaldaSanitaria", IIf(chk4Acs.IsChecked.Value = True, 1, 0))
        item2.NewChild("illuminazione", IIf(chk5Ill.IsChecked.Value = True, 1, 0))
        item2.NewChild("trasportoPersoneCose", IIf(chk6Trasp.IsChecked.Value = True, 1, 0))

        ' The building section reads mostly from computed labels. Only the window, shading and
        ' total-surface values and the cooled volume come from editable text boxes.
        item2 = item.NewChild("datiFabbricato", "")
        item2.NewChild("copertura", txtCopertura.Text)
        item2.NewChild("struttura", txtSTruttura.Text)
        item2.NewChild("telaio", txtTelaio.Text)
        item2.NewChild("telaioMetri", ReplaceComma(txtTelaioMetri.Text))
        item2.NewChild("vetro", txtVetro.Text)
        item2.NewChild("vetroMetri", ReplaceComma(txtVetroMetri.Text))
        item2.NewChild("ombreggiatura", txtOmbreggiatura.Text)
        item2.NewChild("ombreggiaturaMetri", ReplaceComma(txtOmbreggiaturaMetri.Text))
        item2.NewChild("superficieUtileRiscaldata", ReplaceComma(TxtSUH.Content))
        item2.NewChild("superficieUtileRaffrescata", ReplaceComma(TxtSUC.Content))
        item2.NewChild("superficieUtileTotale", ReplaceComma(txtSUTot.Text))

        item2.NewChild("volumeRiscaldato", ReplaceComma(txtVolH.Content))
        item2.NewChild("volumeLordoRaffrescato", ReplaceComma(txtVolC.Text))
        item2.NewChild("superficieDisperdente", ReplaceComma(txtSD.Content))
        item2.NewChild("rapportoSV", ReplaceComma(txtSV.Content))
        item2.NewChild("ephnd", ReplaceComma(txtEPHnd.Content))
        item2.NewChild("rapportoAsolAsupUtile", ReplaceComma(txtAsol.Content))
        item2.NewChild("yie", ReplaceComma(txtYIE.Content))

        ' The energy totals are all label contents. The energy carrier is written as shown,
        ' without ReplaceComma.
        item2 = item.NewChild("datiEnergetici", "")
        item2.NewChild("epglnren", ReplaceComma(txtEpglnren.Content))
        item2.NewChild("epglren", ReplaceComma(txtEpglRen.Content))
        item2.NewChild("epgltot", ReplaceComma(txtEpglTot.Content))
        item2.NewChild("energiaEsportata", ReplaceComma(txtENEspo.Content))
        item2.NewChild("vettoreEnergetico", txtVettoreEspo.Content)


        '6.1.4 Pagina 8 Sezione 4. Dati Impianti 
        item2 = item.NewChild("datiImpianti", "")
        ' Heating is tested on non-empty Text, unlike the other sections, which test
        ' SelectedIndex. A disabled combo is treated as a simulated system.
        If cmbTipoImp1.Text > "" Then
            item1 = item2.NewChild("climatizzazioneInvernale", "")
            'SIMULATO                                
            If cmbTipoImp1.IsEnabled = False Then
                ' The comparison ignores case because of Option Compare Text. For this region a
                ' simulated heating system is still written as a full impianto from slot 1.
                ' Elsewhere only its description is written, as impiantoSimulato.
                If lblRegione.Content = "Emilia-Romagna" Then
                    item4 = item1.NewChild("impianto", "")
                    item4.NewChild("tipoImpianto", cmbTipoImp1.SelectedIndex)
                    item4.NewChild("descrizioneImpianto", cmbTipoImp1.Text)
                    item4.NewChild("annoInstallazione", txtAnnoInst1.Text)
                    item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto1.Text)
                    item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                    item3.NewChild("vettore", cmbVettore1.SelectedIndex)
                    item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom1.Text))
                Else
                    item1.NewChild("impiantoSimulato", cmbTipoImp1.Text)
                End If
            Else
                ' When the combo is enabled, up to two heating generators are written, from slots
                ' 1 and 2. Each is skipped when its combo has no selection.
                If cmbTipoImp1.SelectedIndex > -1 Then
                    item4 = item1.NewChild("impianto", "")
                    item4.NewChild("tipoImpianto", cmbTipoImp1.SelectedIndex)
                    item4.NewChild("descrizioneImpianto", cmbTipoImp1.Text)
                    item4.NewChild("annoInstallazione", txtAnnoInst1.Text)
                    item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto1.Text)
                    item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                    item3.NewChild("vettore", cmbVettore1.SelectedIndex)
                    item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom1.Text))
                End If

                If cmbTipoImp2.SelectedIndex > -1 Then
                    item4 = item1.NewChild("impianto", "")
                    item4.NewChild("tipoImpianto", cmbTipoImp2.SelectedIndex)
                    item4.NewChild("descrizioneImpianto", cmbTipoImp2.Text)
                    item4.NewChild("annoInstallazione", txtAnnoInst2.Text)
                    item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto2.Text)
                    item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                    item3.NewChild("vettore", cmbVettore2.SelectedIndex)
                    item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom2.Text))
                End If
            End If
            ' Heating efficiency passes through LoadNum before ReplaceComma, but the heating epren
            ' and epnren values below are written without LoadNum.
            item1.NewChild("efficienza", ReplaceComma(LoadNum(lblEtaH.Content)))

            item4 = item1.NewChild("prestazione", "")
            item4.NewChild("epren", ReplaceComma(lblEPRenH.Content))
            item4.NewChild("epnren", ReplaceComma(lblEPnRenH.Content))


        End If

        ' Cooling writes up to two systems, from slots 3 and 4. It is followed by efficiency and
        ' performance values, which all pass through LoadNum.
        If cmbTipoImp3.SelectedIndex > -1 Then
            item1 = item2.NewChild("climatizzazioneEstiva", "")
            If cmbTipoImp3.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp3.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp3.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst3.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto3.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore3.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom3.Text))
            End If
            If cmbTipoImp4.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp4.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp4.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst4.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto4.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore4.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom4.Text))
            End If

            item1.NewChild("efficienza", ReplaceComma(LoadNum(lblEtaC.Content)))
            item4 = item1.NewChild("prestazione", "")
            item4.NewChild("epren", ReplaceComma(LoadNum(lblEPRenC.Content)))
            item4.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenC.Content)))

        End If

        ' For hot water, a disabled combo always produces impiantoSimulato, regardless of region.
        ' An enabled combo produces a single impianto from slot 5.
        If cmbTipoImp5.SelectedIndex > -1 Then
            item1 = item2.NewChild("produzioneACS", "")

            i = 4
            If cmbTipoImp5.IsEnabled = False Then
                item1.NewChild("impiantoSimulato", cmbTipoImp5.Text)
            Else
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp5.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp5.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst5.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto5.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore5.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom5.Text))
            End If

            item1.NewChild("efficienza", ReplaceComma(LoadNum(lblEtaACS.Content)))
            item4 = item1.NewChild("prestazione", "")
            item4.NewChild("epren", ReplaceComma(LoadNum(lblEpRenW.Content)))
            item4.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenW.Content)))

        End If


        ' The combined-systems section has only an impianto child, from slot 6. It has no
        ' efficiency or performance element.
        If cmbTipoImp6.SelectedIndex > -1 Then
            item1 = item2.NewChild("impiantiCombinati", "")
            If cmbTipoImp6.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp6.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp6.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst6.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto6.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore6.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom6.Text))
            End If

        End If


        ' Renewables write up to two systems, from slots 7 and 8. They have no efficiency or
        ' performance element.
        If cmbTipoImp7.SelectedIndex > -1 Then
            item1 = item2.NewChild("produzioneFontiRinnovabili", "")

            If cmbTipoImp7.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp7.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp7.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst7.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto7.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore7.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom7.Text))
            End If

            If cmbTipoImp8.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp8.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp8.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst8.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto8.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore8.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom8.Text))
            End If

        End If


        ' Ventilation writes one system, from slot 9. Its performance values skip LoadNum, unlike
        ' lighting and transport.
        If cmbTipoImp9.SelectedIndex > -1 Then
            item1 = item2.NewChild("ventilazioneMeccanica", "")
            If cmbTipoImp9.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp9.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp9.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst9.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto9.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore9.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom9.Text))
            End If
            item4 = item1.NewChild("prestazione", "")
            item4.NewChild("epren", ReplaceComma(lblEpRenVent.Content))
            item4.NewChild("epnren", ReplaceComma(lblEPnRenVent.Content))
        End If

        ' Lighting writes one system, from slot 10, and its performance values pass through
        ' LoadNum.
        If cmbTipoImp10.SelectedIndex > -1 Then
            item1 = item2.NewChild("illuminazione", "")
            If cmbTipoImp10.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp10.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp10.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst10.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto10.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore10.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom10.Text))
            End If
            item4 = item1.NewChild("prestazione", "")
            item4.NewChild("epren", ReplaceComma(LoadNum(lblEpRenIll.Content)))
            item4.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenIll.Content)))
        End If

        ' Transport writes up to two systems, from slots 11 and 12, and its performance values
        ' pass through LoadNum.
        If cmbTipoImp11.SelectedIndex > -1 Then
            item1 = item2.NewChild("trasportoPersoneCose", "")
            If cmbTipoImp11.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp11.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp11.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst11.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto11.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore11.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom11.Text))
            End If
            If cmbTipoImp12.SelectedIndex > -1 Then
                item4 = item1.NewChild("impianto", "")
                item4.NewChild("tipoImpianto", cmbTipoImp12.SelectedIndex)
                item4.NewChild("descrizioneImpianto", cmbTipoImp12.Text)
                item4.NewChild("annoInstallazione", txtAnnoInst12.Text)
                item4.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto12.Text)
                item3 = item4.NewChild("vettoriEnergeticiUtilizzati", "")
                item3.NewChild("vettore", cmbVettore12.SelectedIndex)
                item4.NewChild("potenzaNominale", ReplaceComma(txtPotNom12.Text))
            End If
            item4 = item1.NewChild("prestazione", "")
            item4.NewChild("epren", ReplaceComma(LoadNum(lblEPRenT.Content)))
            item4.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenT.Content)))
        End If

        ' The section and its first child share the name softwareUtilizzato. Name and producer
        ' come from labels, and the declaration comes from a text box.
        item2 = item.NewChild("softwareUtilizzato", "")
        item2.NewChild("softwareUtilizzato", txtNomeSw.Content)
        item2.NewChild("produttoreSW", txtProduttore.Content)
        item2.NewChild("CertificatoSoftware", txtDichiarazioneSW.Text)
        ' Improvement information is written as the element's own text content, with no children.
        item2 = item.NewChild("informazioniMiglioramento", txtInfo.Text)
        ' dati prof incarico
        item2 = item.NewChild("Tecnico_Abilitato", "")
        item2.NewChild("nome", txtNomeP.Content)
        item2.NewChild("indirizzo", txtIndirizzoP.Content)
        item2.NewChild("email", txtEmailP.Content)
        item2.NewChild("telefono", txtTelefonoP.Content)
        item2.NewChild("titolo", txtTitoloP.Content)
        item2.NewChild("ordineIscrizione", txtOrdineP.Content)
        item2.NewChild("informazioniAggiuntive", txtInfoP.Text)

        ' The issue date is appended last and, like dataScadenza, is converted through
        ' ConvertiDataPerXML.
        item2 = item.NewChild("dataEmissione", ConvertiDataPerXML(txtData.Text))


    End Sub

End Class
