' Fills the ucAQE form from the XML tree held in xmlAQE, one section after another: general data
' and building identification, cadastral sub-units, energy services present, envelope figures,
' energy indices, plant rows by service, the qualified technician and the issue and expiry dates.
' Each value is fetched with XMLValueFromPath or XMLPointerToPath using pipe-separated element
' paths. Where a control shows a figure, the value passes through LoadNum, and often Math.Round to
' two decimals. Plant rows are positional: each service section writes to its own fixed block of
' numbered controls, and the hot water row also consults xmlProgetto. Option Compare Text makes
' the string comparisons below case-insensitive, so a tag "Impianto" or a value "TRUE" still
' matches.
Option Compare Text

Imports IXDEZA.mFunctionEnumFontiEnergetiche
Imports IXDEZA.mFunctionEnumServiziEnergetici
Imports IXDEZA.mFunctionEnumTipoApparecchiScalda
Imports System.Linq
Imports System.Windows.Media
Imports Chilkat
Imports _4API.Classes
Imports System.Xml
Imports System.IO

Partial Class ucAQE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Reads the whole xmlAQE tree into the controls in a single pass. Most text fields and combos
    ''' are only assigned when their source data leads to an assignment, so they are not all cleared
    ''' first; values left from an earlier load can remain where the new tree yields nothing for
    ''' them.
    ''' </summary>
    Private Sub LeggiAqe()
        ' With no tree, or a root without children, nothing on the form is touched. NumChildren is
        ' the Chilkat count of direct child elements.
        If xmlAQE Is Nothing OrElse xmlAQE.NumChildren = 0 Then Return

        Dim pXmlT As Chilkat.Xml, pXmlC As Chilkat.Xml, PXmlI As Chilkat.Xml,
        pXml As Chilkat.Xml, pComp As Chilkat.Xml, i As Integer, s As String

        ' Zero selects residential use; any other number, including whatever LoadNum yields for a
        ' missing element, selects non-residential.
        Dim nVal As Integer = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|destinazioneUso"))
        If nVal = 0 Then
            optResidenziale.IsChecked = True
        Else
            optNonResidenziale.IsChecked = True
        End If

        lblDestUso.Text = XMLValueFromPath(xmlAQE, "datiGenerali|classificazioneDPR412")
        lblDestUsoCodice.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|classificazioneDPR412Codice"))

        ' Only 0, 1 and 2 select an option; any other value leaves the three options as they were.
        ' The number of units is read only for the third case.
        nVal = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|oggettoAttestato"))
        Select Case nVal
            Case 0
                optOggetto1.IsChecked = True
            Case 1
                optOggetto2.IsChecked = True
            Case 2
                optOggetto3.IsChecked = True
                txtNumUnita.Text = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|numeroUnitaImmobiliari"))
        End Select

        ' Values 0 to 5 map in order to the six reason options; only the last one also loads the
        ' free-text description. Other values leave the options unchanged.
        nVal = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|motivazione"))

        Select Case nVal
            Case 0
                optMotivazione1.IsChecked = True
            Case 1
                optMotivazione2.IsChecked = True
            Case 2
                optMotivazione3.IsChecked = True
            Case 3
                optMotivazione4.IsChecked = True
            Case 4
                optMotivazione5.IsChecked = True
            Case 5
                optMotivazione6.IsChecked = True
                txtAltro.Text = XMLValueFromPath(xmlAQE, "datiGenerali|descrizioneAltraMotivazione")
        End Select

        ' The picture is cleared first, so a tree without a photo, or with one that fails to save,
        ' shows no image instead of the previous one.
        imgFoto.Source = Nothing
        pXml = XMLPointerToPath(xmlAQE, "datiGenerali|datiIdentificativi|fotoEdificio")
        If pXml IsNot Nothing Then
            pXmlC = XMLPointerToPath(pXml, "immagine")
            ' GetTempFileName creates an empty file with a unique name. It is deleted at once and
            ' only the name is kept, with its extension changed to .jpg, as the target for the
            ' decoded photo bytes.
            s = IO.Path.GetTempFileName
            IO.File.Delete(s)
            s = s.Replace(".tmp", ".jpg")
            ' The save is attempted only when the image element exists and has content.
            ' SaveBinaryContent is called with both the unzip and decrypt flags false, so the
            ' bytes are written as stored; a False result skips the display.
            If pXmlC IsNot Nothing AndAlso pXmlC.Content <> "" AndAlso pXmlC.SaveBinaryContent(s, False, False, "") Then
                ' The converter decodes the picture from the bytes of the file just written.
                Dim ic = New ImageSourceConverter()
                imgFoto.Source = Nothing
                imgFoto.Source = ic.ConvertFrom(IO.File.ReadAllBytes(s))
            End If
            ' The temporary file is removed whether or not the picture was shown, because its
            ' bytes have already been read into memory by then.
            IO.File.Delete(s)
        End If

        lblRegione.Content = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|regione")
        lblComune.Content = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|comune")
        txtIndirizzo.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|indirizzo")
        txtPiano.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|piano")
        txtInterno.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|interno")
        ' Coordinates are shown rounded to two decimals; for example 45.4678 is displayed as
        ' 45.47.
        txtLatGis.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|LatitudineGIS")), 2)
        txtLongGIS.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|LongitudineGIS")), 2)
        lblZona.Content = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|zonaClimatica")
        txtAnno.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|annoCostruzione")
        lblSURisc.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata"))
        txtSuRaff.Text = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|superficieUtileRaffrescata"))
        lblVRisc.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|volumeLordoRiscaldato"))
        txtVolumeRaff.Text = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|volumeLordoRaffrescato"))
        txtComune.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|catasto|datiCatastali|codiceCatastale")
        txtSezione.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|catasto|datiCatastali|sezione")
        txtfoglio.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|catasto|datiCatastali|foglio")
        txtParticella.Text = XMLValueFromPath(xmlAQE, "datiGenerali|datiIdentificativi|catasto|datiCatastali|particella")

        ' pXmlC points at the outer subalterni element and is reused below to find both the inner
        ' subalterni list and altriSubalterni.
        pXmlC = XMLPointerToPath(xmlAQE, "datiGenerali|datiIdentificativi|catasto|datiCatastali|subalterni")
        pXml = XMLPointerToPath(pXmlC, "subalterni")
        If pXml IsNot Nothing Then
            nVal = 0
            ' The children of the inner list are walked in document order. The first eight fill
            ' txtda1 to txtda8; further children are still visited but match no case and are
            ' dropped.
            pComp = pXml.FirstChild
            While (pComp IsNot Nothing)
                Select Case nVal
                    Case 0
                        txtda1.Text = pComp.Content
                    Case 1
                        txtda2.Text = pComp.Content
                    Case 2
                        txtda3.Text = pComp.Content
                    Case 3
                        txtda4.Text = pComp.Content
                    Case 4
                        txtda5.Text = pComp.Content
                    Case 5
                        txtda6.Text = pComp.Content
                    Case 6
                        txtda7.Text = pComp.Content
                    Case 7
                        txtda8.Text = pComp.Content
                End Select
                nVal += 1
                pComp = pComp.NextSibling
            End While
        End If
        ' Unlike the loop above, this one starts on the altriSubalterni element itself and moves
        ' through its following siblings, not its children. Each sibling in turn fills the next of
        ' the twenty fields, whatever its tag, so a list like altriSubalterni, altriSubalterni, X
        ' fills three fields. Anything past the twentieth sibling is ignored.
        pXml = XMLPointerToPath(pXmlC, "altriSubalterni")
        If pXml IsNot Nothing Then
            nVal = 0
            While pXml IsNot Nothing
                Select Case nVal
                    Case 0
                        txtAltriSub1.Text = pXml.Content
                    Case 1
                        txtAltriSub2.Text = pXml.Content
                    Case 2
                        txtAltriSub3.Text = pXml.Content
                    Case 3
                        txtAltriSub4.Text = pXml.Content
                    Case 4
                        txtAltriSub5.Text = pXml.Content
                    Case 5
                        txtAltriSub6.Text = pXml.Content
                    Case 6
                        txtAltriSub7.Text = pXml.Content
                    Case 7
                        txtAltriSub8.Text = pXml.Content
                    Case 8
                        txtAltriSub9.Text = pXml.Content
                    Case 9
                        txtAltriSub10.Text = pXml.Content
                    Case 10
                        txtAltriSub11.Text = pXml.Content
                    Case 11
                        txtAltriSub12.Text = pXml.Content
                    Case 12
                        txtAltriSub13.Text = pXml.Content
                    Case 13
                        txtAltriSub14.Text = pXml.Content
                    Case 14
                        txtAltriSub15.Text = pXml.Content
                    Case 15
                        txtAltriSub16.Text = pXml.Content
                    Case 16
                        txtAltriSub17.Text = pXml.Content
                    Case 17
                        txtAltriSub18.Text = pXml.Content
                    Case 18
                        txtAltriSub19.Text = pXml.Content
                    Case 19
                        txtAltriSub20.Text = pXml.Content

                End Select
                nVal += 1
                pXml = pXml.NextSibling
            End While

        End If

        ' Each service flag is checked when its number is non-zero. For example, a value of 1
        ' checks the box and 0 clears it.
        chk1Risc.IsChecked = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneInvernale")) <> 0
        chk2Raff.IsChecked = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneEstiva")) <> 0
        chk3Vent.IsChecked = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|serviziEnergeticiPresenti|ventilazioneMeccanica")) <> 0
        chk4Acs.IsChecked = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|serviziEnergeticiPresenti|produzioneAcquaCaldaSanitaria")) <> 0
        chk5Ill.IsChecked = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|serviziEnergeticiPresenti|illuminazione")) <> 0
        chk6Trasp.IsChecked = LoadNum(XMLValueFromPath(xmlAQE, "datiGenerali|serviziEnergeticiPresenti|trasportoPersoneCose")) <> 0

        txtCopertura.Text = XMLValueFromPath(xmlAQE, "datiFabbricato|copertura")
        txtSTruttura.Text = XMLValueFromPath(xmlAQE, "datiFabbricato|struttura")
        txtTelaio.Text = XMLValueFromPath(xmlAQE, "datiFabbricato|telaio")
        txtTelaioMetri.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|telaioMetri")), 2)
        txtVetro.Text = XMLValueFromPath(xmlAQE, "datiFabbricato|vetro")
        txtVetroMetri.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|vetroMetri")), 2)
        txtOmbreggiatura.Text = XMLValueFromPath(xmlAQE, "datiFabbricato|ombreggiatura")
        txtOmbreggiaturaMetri.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|ombreggiaturaMetri")), 2)

        ' Surfaces, volumes, ratios and indices below are all shown rounded to two decimals.
        Me.TxtSUH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|superficieUtileRiscaldata")), 2)
        Me.TxtSUC.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|superficieUtileRaffrescata")), 2)

        txtSUTot.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|superficieUtileTotale")), 2)
        txtVolH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|volumeRiscaldato")), 2)
        txtVolC.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|volumeLordoRaffrescato")), 2)
        txtSD.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|superficieDisperdente")), 2)
        txtSV.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|rapportoSV")), 2)
        txtEPHnd.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|ephnd")), 2)
        txtAsol.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|rapportoAsolAsupUtile")), 2)
        txtYIE.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiFabbricato|yie")), 2)

        txtEpglnren.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiEnergetici|epglnren")), 2)
        txtEpglRen.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiEnergetici|epglren")), 2)
        txtEpglTot.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiEnergetici|epgltot")), 2)
        txtENEspo.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiEnergetici|energiaEsportata")), 2)
        ' The exported energy is read back from the label just set. Any positive amount shows the
        ' electric carrier text; zero or a negative amount leaves the label empty.
        txtVettoreEspo.Content = IIf(LoadNum(txtENEspo.Content) > 0, "Energia elettrica", "")

        ' All twelve carrier combos are deselected before the plant sections run, so a service
        ' with no plant in this tree shows no carrier. The other row fields are not reset here.
        cmbVettore1.SelectedIndex = -1
        cmbVettore2.SelectedIndex = -1
        cmbVettore3.SelectedIndex = -1
        cmbVettore4.SelectedIndex = -1
        cmbVettore5.SelectedIndex = -1
        cmbVettore6.SelectedIndex = -1
        cmbVettore7.SelectedIndex = -1
        cmbVettore8.SelectedIndex = -1
        cmbVettore9.SelectedIndex = -1
        cmbVettore10.SelectedIndex = -1
        cmbVettore11.SelectedIndex = -1
        cmbVettore12.SelectedIndex = -1

        'climatizzazione invernale
        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|climatizzazioneInvernale|impianto")
        ' Winter plants fill rows 1 and 2. The counter i advances on every sibling, not only on
        ' impianto elements, so a sibling with another tag placed between two plants uses up a row
        ' slot.
        If pXmlT IsNot Nothing Then
            i = 0
            While Not pXmlT Is Nothing
                ' Siblings of the first impianto can be other elements of the section, such as
                ' efficienza or prestazione; the tag check skips them.
                If pXmlT.Tag = "impianto" Then
                    nVal = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                    Select Case i
                        Case 0
                            ' The type index is applied only when the combo has more items than
                            ' the index. For example, with 4 items, index 3 is selected and index
                            ' 4 is ignored, leaving the earlier selection. The carrier index below
                            ' is not checked in this way.
                            If cmbTipoImp1.Items.Count > nVal Then cmbTipoImp1.SelectedIndex = nVal
                            txtAnnoInst1.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto1.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore1.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom1.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                        Case 1
                            If cmbTipoImp2.Items.Count > nVal Then cmbTipoImp2.SelectedIndex = nVal
                            txtAnnoInst2.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto2.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore2.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom2.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                    End Select
                End If
                pXmlT = pXmlT.NextSibling
                i += 1
            End While
        End If

        ' Section totals are read from the service element itself, not from any impianto, so they
        ' load even when the section has no plant.
        lblEtaH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|climatizzazioneInvernale|efficienza")), 2)
        lblEPRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|climatizzazioneInvernale|prestazione|epren")), 2)
        lblEPnRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|climatizzazioneInvernale|prestazione|epnren")), 2)

        'climatizzazione estiva
        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|climatizzazioneEstiva|impianto")
        If pXmlT IsNot Nothing Then
            ' The counter starts at 2 so that the cases match the summer block of rows, 3 and 4. A
            ' third summer plant gets i = 4 and matches no case.
            i = 2
            While Not pXmlT Is Nothing
                If pXmlT.Tag = "impianto" Then
                    Select Case i
                        Case 2
                            ' Unlike the winter rows, the type index is assigned without the
                            ' item-count check.
                            cmbTipoImp3.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                            txtAnnoInst3.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto3.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore3.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom3.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                        Case 3
                            cmbTipoImp4.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                            txtAnnoInst4.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto4.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore4.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom4.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                    End Select
                End If

                pXmlT = pXmlT.NextSibling
                i += 1
            End While
        End If

        ' Summer, hot water, ventilation, lighting and transport results are shown as LoadNum
        ' returns them, without the two-decimal rounding used for winter.
        lblEtaC.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|climatizzazioneEstiva|efficienza"))
        lblEPRenC.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|climatizzazioneEstiva|prestazione|epren"))
        lblEPnRenC.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|climatizzazioneEstiva|prestazione|epnren"))

        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|produzioneACS|impianto")
        If pXmlT IsNot Nothing Then
            ' i is advanced but never read in this loop. Every impianto writes to row 5, so with
            ' several plants the last one in document order wins.
            i = 4
            While Not pXmlT Is Nothing
                If pXmlT.Tag = "impianto" Then
                    ' The simulated-plant flag comes from the project tree xmlProgetto, not from
                    ' xmlAQE. It is read again for each impianto, with the same result each time.
                    pXml = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria")
                    ' For a simulated plant, the type combo is locked and its items are replaced
                    ' with a single explanatory entry. The other row 5 fields are not filled in
                    ' that case.
                    If XMLValueFromPath(pXml, "Impianto_Simulato") = "True" Then
                        Me.cmbTipoImp5.IsEnabled = False
                        cmbTipoImp5.Items.Clear()
                        cmbTipoImp5.Items.Add("SIMULATO IN QUANTO ASSENTE")
                        cmbTipoImp5.SelectedIndex = 0
                    Else
                        nVal = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                        If cmbTipoImp5.Items.Count > nVal Then cmbTipoImp5.SelectedIndex = nVal
                        txtAnnoInst5.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                        txtCatasto5.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                        cmbVettore5.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                        txtPotNom5.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                    End If
                End If
                pXmlT = pXmlT.NextSibling
                i += 1
            End While
        End If
        lblEtaACS.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|produzioneACS|efficienza"))
        lblEpRenW.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|produzioneACS|prestazione|epren"))
        lblEPnRenW.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|produzioneACS|prestazione|epnren"))

        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|impiantiCombinati|impianto")
        If pXmlT IsNot Nothing Then
            ' Combined plants all write to row 6; the counter is not used, so the last impianto is
            ' the one shown.
            i = 5
            While Not pXmlT Is Nothing
                If pXmlT.Tag = "impianto" Then

                    cmbTipoImp6.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                    txtAnnoInst6.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                    txtCatasto6.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                    cmbVettore6.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom6.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))

                End If
                pXmlT = pXmlT.NextSibling
                i += 1
            End While
        End If

        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|produzioneFontiRinnovabili|impianto")
        If pXmlT IsNot Nothing Then
            ' Starting at 6 makes the first two renewable plants fill rows 7 and 8; any further
            ' ones match no case.
            i = 6
            While Not pXmlT Is Nothing
                If pXmlT.Tag = "impianto" Then
                    Select Case i
                        Case 6
                            cmbTipoImp7.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                            txtAnnoInst7.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto7.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore7.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom7.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                        Case 7
                            cmbTipoImp8.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                            txtAnnoInst8.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto8.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore8.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom8.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                    End Select
                End If

                pXmlT = pXmlT.NextSibling
                i += 1
            End While
        End If

        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|ventilazioneMeccanica|impianto")
        If pXmlT IsNot Nothing Then
            ' Ventilation has a single row, 9; each impianto overwrites it, so the last one
            ' remains.
            i = 8
            While Not pXmlT Is Nothing
                If pXmlT.Tag = "impianto" Then
                    cmbTipoImp9.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                    txtAnnoInst9.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                    txtCatasto9.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                    cmbVettore9.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom9.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                End If
                pXmlT = pXmlT.NextSibling
                i += 1
            End While
        End If
        lblEpRenVent.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|ventilazioneMeccanica|prestazione|epren"))
        lblEPnRenVent.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|ventilazioneMeccanica|prestazione|epnren"))

        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|illuminazione|impianto")
        If pXmlT IsNot Nothing Then
            ' Lighting has a single row, 10, and every impianto overwrites it. The counter is set
            ' but never advanced or read in this loop.
            i = 9
            While Not pXmlT Is Nothing
                If pXmlT.Tag = "impianto" Then
                    cmbTipoImp10.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                    txtAnnoInst10.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                    txtCatasto10.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                    cmbVettore10.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom10.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                End If
                pXmlT = pXmlT.NextSibling
            End While
        End If
        lblEpRenIll.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|illuminazione|prestazione|epren"))
        lblEPnRenIll.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|illuminazione|prestazione|epnren"))

        pXmlT = XMLPointerToPath(xmlAQE, "datiImpianti|trasportoPersoneCose|impianto")
        If pXmlT IsNot Nothing Then
            ' Starting at 10 maps the first two transport plants to rows 11 and 12; later ones are
            ' ignored.
            i = 10
            While Not pXmlT Is Nothing
                If pXmlT.Tag = "impianto" Then
                    Select Case i
                        Case 10
                            cmbTipoImp11.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                            txtAnnoInst11.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto11.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore11.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom11.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                        Case 11
                            cmbTipoImp12.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "tipoImpianto"))
                            txtAnnoInst12.Text = XMLValueFromPath(pXmlT, "annoInstallazione")
                            txtCatasto12.Text = XMLValueFromPath(pXmlT, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore12.SelectedIndex = LoadNum(XMLValueFromPath(pXmlT, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom12.Text = LoadNum(XMLValueFromPath(pXmlT, "potenzaNominale"))
                    End Select
                End If
                pXmlT = pXmlT.NextSibling
                i += 1
            End While
        End If
        lblEPRenT.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|trasportoPersoneCose|prestazione|epren"))
        lblEPnRenT.Content = LoadNum(XMLValueFromPath(xmlAQE, "datiImpianti|trasportoPersoneCose|prestazione|epnren"))

        txtInfo.Text = XMLValueFromPath(xmlAQE, "informazioniMiglioramento")

        txtNomeP.Content = XMLValueFromPath(xmlAQE, "Tecnico_Abilitato|nome")
        txtIndirizzoP.Content = XMLValueFromPath(xmlAQE, "Tecnico_Abilitato|indirizzo")
        txtEmailP.Content = XMLValueFromPath(xmlAQE, "Tecnico_Abilitato|email")
        txtTelefonoP.Content = XMLValueFromPath(xmlAQE, "Tecnico_Abilitato|telefono")
        txtTitoloP.Content = XMLValueFromPath(xmlAQE, "Tecnico_Abilitato|titolo")
        txtOrdineP.Content = XMLValueFromPath(xmlAQE, "Tecnico_Abilitato|ordineIscrizione")
        txtInfoP.Text = XMLValueFromPath(xmlAQE, "Tecnico_Abilitato|informazioniAggiuntive")

        ' Under Option Compare Text, s > "" is true for any non-empty string. Day, Month and Year
        ' then convert the string to a Date, and the parts are joined as day/month/year, passed
        ' through AllineaCodice with widths 2, 2 and 4.
        s = XMLValueFromPath(xmlAQE, "dataEmissione")
        If s > "" Then txtData.Text = AllineaCodice(Day(s), 2) & "/" & AllineaCodice(Month(s), 2) & "/" & AllineaCodice(Year(s), 4)
        txtCodice.Text = XMLValueFromPath(xmlAQE, "datiAttestato|codiceIdentificativo")
        ' The expiry date is turned into the same day/month/year form as the issue date, and only
        ' when the element has a value.
        s = XMLValueFromPath(xmlAQE, "datiAttestato|dataScadenza")
        If s > "" Then txtValidita.Text = AllineaCodice(Day(s), 2) & "/" & AllineaCodice(Month(s), 2) & "/" & AllineaCodice(Year(s), 4)

        ' The local node references are released once the form has been filled.
        pXml = Nothing
        pXmlC = Nothing
        PXmlI = Nothing
        pXmlT = Nothing

    End Sub

End Class
