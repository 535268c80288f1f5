' Builds the energy-certificate XML for the form by reading the user control's fields and
' appending them, in a fixed order, as a new ape2015 element under the node the caller passes in,
' followed by a separate Dati_Aggiuntivi element beside it. GeneraXMLApe goes section by section:
' certificate data, general and cadastral data, services, global performance, fuel consumption,
' recommendations, building and plant data, certifier, and extras. Each element is created with
' Chilkat.Xml.NewChild, so the output order follows the order of the calls. Besides the controls,
' it reads class state that must be filled before the call: the building-image node, the fuel-name
' array, the project and results XML, and several computed fields. Option Compare Text makes every
' String comparison in the file case-insensitive.
Option Compare Text

Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl

#Region "XML STAMPA"
    ''' <summary>
    ''' Writes everything into xmlapez1, which must already exist; nothing is returned. Numeric
    ''' arguments such as combo indexes and IIf results reach NewChild through implicit conversion
    ''' to text. Only the three values read from xmlProgetto, the reference-building node and the
    ''' class fields go beyond the control's own controls.
    ''' </summary>
    Private Sub GeneraXMLApe(stampa As Boolean, SguidZ As String, sezione As String, xmlapez1 As Chilkat.Xml)
        ' The node variables act as cursors, one per nesting depth, and are reassigned for each
        ' new section. Reassigning one only drops the local reference; the element it pointed to
        ' stays in the tree.
        Dim xmlApe, xNode, xNode2, xNode3, xNode4, xNode5 As Chilkat.Xml
        ' The root is appended as a new child of the caller's node. Calling the method twice on
        ' the same node would therefore add a second ape2015 element rather than replace the
        ' first.
        xmlApe = xmlapez1.NewChild("ape2015", "")
        xNode = xmlApe.NewChild("info", "")
        xNode.NewChild("copyright", "FORMATO XML APE2015 STANDARD NAZIONALE")
        xNode.NewChild("versione", "8.00")

        xNode = xmlApe.NewChild("datiAttestato", "")
        xNode.NewChild("codiceIdentificativo", txtCodice.Text)
        ' The expiry date goes through ConvertiDataPerXML, the same helper used later for the
        ' issue date and the inspection date.
        xNode.NewChild("dataScadenza", ConvertiDataPerXML(txtValidita.Text))

        xNode = xmlApe.NewChild("datiGenerali", "")
        ' The value is 0 when the residential option is chosen and 1 otherwise. IIf evaluates both
        ' branches, and IsChecked.Value needs the radio button to hold True or False; an
        ' indeterminate Nothing state would throw here.
        xNode.NewChild("destinazioneUso", IIf(optResidenziale.IsChecked.Value = True, 0, 1))
        xNode.NewChild("classificazioneDPR412", lblDestUsoIndex.Content)
        ' An If on a Nullable Boolean treats Nothing as False, so in each option chain below the
        ' first checked button decides the index. When none is checked, the initial 0 remains, the
        ' same as the first option.
        Dim ind As Integer = 0
        If optOggetto1.IsChecked Then
            ind = 0
        ElseIf optOggetto2.IsChecked Then
            ind = 1
        ElseIf optOggetto3.IsChecked Then
            ind = 2
        End If
        xNode.NewChild("oggettoAttestato", ind)
        xNode.NewChild("numeroUnitaImmobiliari", txtNumUnita.Text)
        ind = 0
        ' This chain works the same way. For example, with only the fourth button checked, ind
        ' becomes 3. With nothing checked, the motivation is written as 0.
        If optMotivazione1.IsChecked Then
            ind = 0
        ElseIf optMotivazione2.IsChecked Then
            ind = 1
        ElseIf optMotivazione3.IsChecked Then
            ind = 2
        ElseIf optMotivazione4.IsChecked Then
            ind = 3
        ElseIf optMotivazione5.IsChecked Then
            ind = 4
        ElseIf optMotivazione6.IsChecked Then
            ind = 5
        End If
        xNode.NewChild("motivazione", ind)
        ' The "other motivation" flag is 1 only for the sixth option (ind = 5). Only then is the
        ' free-text description element added, so the flag and the description always agree.
        xNode.NewChild("altraMotivazione", IIf(ind = 5, 1, 0))
        If ind = 5 Then
            xNode.NewChild("descrizioneAltraMotivazione", txtAltro.Text)
        End If

        xNode2 = xNode.NewChild("datiIdentificativi", "")
        xNode3 = xNode2.NewChild("fotoEdificio", "")
        ' The photo content is copied from the immagine child of the stored image node when one
        ' exists. Otherwise an empty immagine element is still written, so the element is present
        ' either way. The format is always declared as JPG, whatever the source.
        If xmlImmagineEdificio IsNot Nothing Then
            xNode3.NewChild("immagine", XMLPointerToPath(xmlImmagineEdificio, "immagine").Content)
        Else
            xNode3.NewChild("immagine", "")
        End If
        xNode3.NewChild("formatoImmagine", "JPG")
        xNode2.NewChild("codiceISTAT", lblIstat.Content)
        xNode2.NewChild("indirizzo", txtIndirizzo.Text)
        xNode2.NewChild("piano", txtPiano.Text)
        xNode2.NewChild("interno", txtInterno.Text)
        ' The coordinates go through ReplaceComma without LoadNum, so the typed text is passed on
        ' with only that conversion applied. The surfaces and volumes below go through LoadNum
        ' first.
        xNode2.NewChild("LatitudineGIS", ReplaceComma(txtLatGis.Text))
        xNode2.NewChild("LongitudineGIS", ReplaceComma(txtLongGIS.Text))
        xNode2.NewChild("zonaClimatica", lblZona.Content)
        xNode2.NewChild("annoCostruzione", txtAnno.Text)
        xNode2.NewChild("superficieUtileRiscaldata", ReplaceComma(LoadNum(lblSURisc.Content)))
        xNode2.NewChild("superficieUtileRaffrescata", ReplaceComma(LoadNum(TxtSuRaff.Text)))
        ' The heated volume comes from lblVolume. The same label feeds volumeRiscaldato in
        ' datiFabbricato, so both elements always carry the same value.
        xNode2.NewChild("volumeLordoRiscaldato", ReplaceComma(LoadNum(lblVolume.Content)))


        xNode2.NewChild("volumeLordoRaffrescato", ReplaceComma(LoadNum(txtVolumeRaff.Text)))
        ' The first datiCatastali block is always written, even when every cadastral field is
        ' empty. Up to two more blocks follow, taken from the Cat1 and Cat2 field sets.
        xNode3 = xNode2.NewChild("catasto", "")
        xNode4 = xNode3.NewChild("datiCatastali", "")
        xNode4.NewChild("codiceCatastale", txtComune.Text)
        xNode4.NewChild("comuneCatastale", lblComune.Content)
        xNode4.NewChild("tipoCatasto", cmbTipoCatasto.SelectedIndex)
        xNode4.NewChild("sezione", txtSezione.Text)
        xNode4.NewChild("foglio", txtfoglio.Text)
        xNode4.NewChild("particella", txtParticella.Text)
        ' Each of the four from/to pairs is written only when its "from" box has text; the "to"
        ' box is copied even if it is empty. The pairs are checked independently. For example,
        ' with txtda1 empty and txtda3 = 5, txtda4 = 9, one pair is written: subDA 5 and subA 9.
        xNode5 = xNode4.NewChild("subalterni", "")
        If txtda1.Text <> "" Then
            xNode5.NewChild("subDA", txtda1.Text)
            xNode5.NewChild("subA", txtda2.Text)
        End If
        If txtda3.Text <> "" Then
            xNode5.NewChild("subDA", txtda3.Text)
            xNode5.NewChild("subA", txtda4.Text)
        End If
        If txtda5.Text <> "" Then
            xNode5.NewChild("subDA", txtda5.Text)
            xNode5.NewChild("subA", txtda6.Text)
        End If
        If txtda7.Text <> "" Then
            xNode5.NewChild("subDA", txtda7.Text)
            xNode5.NewChild("subA", txtda8.Text)
        End If
        ' The loop is used only as a breakable block: the final Exit For ends it after a single
        ' pass. The twenty boxes are read in order and stop at the first empty one. With boxes 1
        ' and 2 filled, box 3 empty and box 4 filled, only two altriSubalterni elements are
        ' written. They go directly under datiCatastali, after subalterni. ind is reused as the
        ' loop counter, so the motivation index stored in it is lost from here on.
        For ind = 0 To 19
            If txtAltriSub1.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub1.Text)
            If txtAltriSub2.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub2.Text)
            If txtAltriSub3.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub3.Text)
            If txtAltriSub4.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub4.Text)
            If txtAltriSub5.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub5.Text)
            If txtAltriSub6.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub6.Text)
            If txtAltriSub7.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub7.Text)
            If txtAltriSub8.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub8.Text)
            If txtAltriSub9.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub9.Text)
            If txtAltriSub10.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub10.Text)
            If txtAltriSub11.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub11.Text)
            If txtAltriSub12.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub12.Text)
            If txtAltriSub13.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub13.Text)
            If txtAltriSub14.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub14.Text)
            If txtAltriSub15.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub15.Text)
            If txtAltriSub16.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub16.Text)
            If txtAltriSub17.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub17.Text)
            If txtAltriSub18.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub18.Text)
            If txtAltriSub19.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub19.Text)
            If txtAltriSub20.Text = "" Then Exit For
            xNode4.NewChild("altriSubalterni", txtAltriSub20.Text)
            Exit For
        Next
        ' The second cadastral block is written only when the municipality-name box of the Cat1
        ' set has text. Its code, type and parcel data come from the Cat1 controls, while the
        ' first block took the municipality name from lblComune.
        If txtNomeComune1.Text <> "" Then
            xNode4 = xNode3.NewChild("datiCatastali", "")
            xNode4.NewChild("codiceCatastale", txtComuneCat1.Text)
            xNode4.NewChild("comuneCatastale", txtNomeComune1.Text)
            xNode4.NewChild("tipoCatasto", cmbTipoCatastoCat1.SelectedIndex)
            xNode4.NewChild("sezione", txtSezioneCat1.Text)
            xNode4.NewChild("foglio", txtfoglioCat1.Text)
            xNode4.NewChild("particella", txtParticellaCat1.Text)
            ' This uses the same rules as the first block: independent from/to pairs gated by the
            ' "from" box, then extra subalterni that stop at the first empty box.
            xNode5 = xNode4.NewChild("subalterni", "")
            ind = 0
            If txtda1Cat1.Text <> "" Then
                xNode5.NewChild("subDA", txtda1Cat1.Text)
                xNode5.NewChild("subA", txtda2Cat1.Text)
            End If
            If txtda3Cat1.Text <> "" Then
                xNode5.NewChild("subDA", txtda3Cat1.Text)
                xNode5.NewChild("subA", txtda4Cat1.Text)
            End If
            If txtda5Cat1.Text <> "" Then
                xNode5.NewChild("subDA", txtda5Cat1.Text)
                xNode5.NewChild("subA", txtda6Cat1.Text)
            End If
            If txtda7Cat1.Text <> "" Then
                xNode5.NewChild("subDA", txtda7Cat1.Text)
                xNode5.NewChild("subA", txtda8Cat1.Text)
            End If
            For ind = 0 To 19
                If txtAltriSub1Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub1Cat1.Text)
                If txtAltriSub2Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub2Cat1.Text)
                If txtAltriSub3Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub3Cat1.Text)
                If txtAltriSub4Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub4Cat1.Text)
                If txtAltriSub5Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub5Cat1.Text)
                If txtAltriSub6Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub6Cat1.Text)
                If txtAltriSub7Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub7Cat1.Text)
                If txtAltriSub8Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub8Cat1.Text)
                If txtAltriSub9Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub9Cat1.Text)
                If txtAltriSub10Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub10Cat1.Text)
                If txtAltriSub11Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub11Cat1.Text)
                If txtAltriSub12Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub12Cat1.Text)
                If txtAltriSub13Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub13Cat1.Text)
                If txtAltriSub14Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub14Cat1.Text)
                If txtAltriSub15Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub15Cat1.Text)
                If txtAltriSub16Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub16Cat1.Text)
                If txtAltriSub17Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub17Cat1.Text)
                If txtAltriSub18Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub18Cat1.Text)
                If txtAltriSub19Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub19Cat1.Text)
                If txtAltriSub20Cat1.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub20Cat1.Text)
                Exit For
            Next
        End If
        ' The third block follows the same pattern for the Cat2 controls and is skipped entirely
        ' when txtNomeComune2 is empty, whatever the other Cat2 fields contain.
        If txtNomeComune2.Text <> "" Then
            xNode4 = xNode3.NewChild("datiCatastali", "")
            xNode4.NewChild("codiceCatastale", txtComuneCat2.Text)
            xNode4.NewChild("comuneCatastale", txtNomeComune2.Text)
            xNode4.NewChild("tipoCatasto", cmbTipoCatastoCat2.SelectedIndex)
            xNode4.NewChild("sezione", txtSezioneCat2.Text)
            xNode4.NewChild("foglio", txtfoglioCat2.Text)
            xNode4.NewChild("particella", txtParticellaCat2.Text)
            xNode5 = xNode4.NewChild("subalterni", "")
            If txtda1Cat2.Text <> "" Then
                xNode5.NewChild("subDA", txtda1Cat2.Text)
                xNode5.NewChild("subA", txtda2Cat2.Text)
            End If
            If txtda3Cat2.Text <> "" Then
                xNode5.NewChild("subDA", txtda3Cat2.Text)
                xNode5.NewChild("subA", txtda4Cat2.Text)
            End If
            If txtda5Cat2.Text <> "" Then
                xNode5.NewChild("subDA", txtda5Cat2.Text)
                xNode5.NewChild("subA", txtda6Cat2.Text)
            End If
            If txtda7Cat2.Text <> "" Then
                xNode5.NewChild("subDA", txtda7Cat2.Text)
                xNode5.NewChild("subA", txtda8Cat2.Text)
            End If
            For ind = 0 To 19
                If txtAltriSub1Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub1Cat2.Text)
                If txtAltriSub2Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub2Cat2.Text)
                If txtAltriSub3Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub3Cat2.Text)
                If txtAltriSub4Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub4Cat2.Text)
                If txtAltriSub5Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub5Cat2.Text)
                If txtAltriSub6Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub6Cat2.Text)
                If txtAltriSub7Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub7Cat2.Text)
                If txtAltriSub8Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub8Cat2.Text)
                If txtAltriSub9Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub9Cat2.Text)
                If txtAltriSub10Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub10Cat2.Text)
                If txtAltriSub11Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub11Cat2.Text)
                If txtAltriSub12Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub12Cat2.Text)
                If txtAltriSub13Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub13Cat2.Text)
                If txtAltriSub14Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub14Cat2.Text)
                If txtAltriSub15Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub15Cat2.Text)
                If txtAltriSub16Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub16Cat2.Text)
                If txtAltriSub17Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub17Cat2.Text)
                If txtAltriSub18Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub18Cat2.Text)
                If txtAltriSub19Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub19Cat2.Text)
                If txtAltriSub20Cat2.Text = "" Then Exit For
                xNode4.NewChild("altriSubalterni", txtAltriSub20Cat2.Text)
                Exit For
            Next
        End If

        xNode2 = xNode.NewChild("serviziEnergeticiPresenti", "")
        xNode2.NewChild("climatizzazioneInvernale", IIf(chk1Risc.IsChecked.Value = True, 1, 0))
        xNode2.NewChild("climatizzazioneEstiva", IIf(chk2Raff.IsChecked.Value = True, 1, 0))
        xNode2.NewChild("ventilazioneMeccanica", IIf(chk3Vent.IsChecked.Value = True, 1, 0))
        xNode2.NewChild("produzioneAcquaCaldaSanitaria", IIf(chk4Acs.IsChecked.Value = True, 1, 0))
        xNode2.NewChild("illuminazione", IIf(chk5Ill.IsChecked.Value = True, 1, 0))
        xNode2.NewChild("trasportoPersoneCose", IIf(chk6Trasp.IsChecked.Value = True, 1, 0))

        xNode = xmlApe.NewChild("prestazioneGlobale", "")
        xNode2 = xNode.NewChild("prestazioneEnergeticaFabbricato", "")
        ind = 0
        ' The summer and winter indicators are read from three images each. The first image whose
        ' Visibility is exactly Hidden gives 0, 1 or 2. Collapsed or Visible images do not count,
        ' and if none is Hidden the result is 0.
        If imgBlknInv1.Visibility = Windows.Visibility.Hidden Then
            ind = 0
        ElseIf imgBlknInv2.Visibility = Windows.Visibility.Hidden Then
            ind = 1
        ElseIf imgBlknInv3.Visibility = Windows.Visibility.Hidden Then
            ind = 2
        End If
        xNode2.NewChild("inverno", ind)
        ind = 0
        If imgBlknEst1.Visibility = Windows.Visibility.Hidden Then
            ind = 0
        ElseIf imgBlknEst2.Visibility = Windows.Visibility.Hidden Then
            ind = 1
        ElseIf imgBlknEst3.Visibility = Windows.Visibility.Hidden Then
            ind = 2
        End If
        xNode2.NewChild("estate", ind)
        xNode2 = xNode.NewChild("prestazioneEnergeticaGlobale", "")
        ' The near-zero-energy flag is 1 only when the box holds X. Because of Option Compare
        ' Text, a lowercase x counts too.
        xNode2.NewChild("edificioEnergiaQuasiZero", IIf(txtZero.Text = "X", 1, 0))
        xNode3 = xNode2.NewChild("classificazione", "")
        xNode3.NewChild("classeEnergetica", txtClasse.Text)
        xNode3.NewChild("epglnren", ReplaceComma(txtEpgl.Text))

        xNode2 = xNode.NewChild("riferimenti", "")
        ' The reference class for new buildings is always written. The one for existing buildings
        ' below is added only when its combo shows some text.
        xNode3 = xNode2.NewChild("classificazioneNuovi", "")
        xNode3.NewChild("classeEnergetica", txtClasseSeNuovi.Text)
        xNode3.NewChild("epglnren", ReplaceComma(txtEpSeNuovi.Text))

        If Len(cmbClasseSeEsistenti.Text) > 0 Then
            xNode3 = xNode2.NewChild("classificazioneEsistenti", "")
            xNode3.NewChild("classeEnergetica", cmbClasseSeEsistenti.Text)
            xNode3.NewChild("epglnren", ReplaceComma(txtEpSeEsistenti.Text))
        End If

        xNode = xmlApe.NewChild("prestazioneImpianti", "")

        ' Each ticked fuel box adds one element whose name is taken from garraycombustibili. Box N
        ' uses index N-1, so the array must hold at least fourteen entries that are valid element
        ' names. The unit is the combo's SelectedIndex, which is -1 when nothing is selected.
        If chkFonti1.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(0), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti1.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm1.SelectedIndex)
        End If
        If chkFonti2.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(1), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti2.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm2.SelectedIndex)
        End If
        If chkFonti3.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(2), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti3.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm3.SelectedIndex)
        End If
        If chkFonti4.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(3), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti4.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm4.SelectedIndex)
        End If

        If chkFonti5.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(4), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti5.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm5.SelectedIndex)
        End If
        If chkFonti6.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(5), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti6.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm6.SelectedIndex)
        End If
        If chkFonti7.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(6), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti7.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm7.SelectedIndex)
        End If
        If chkFonti8.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(7), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti8.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm8.SelectedIndex)
        End If

        If chkFonti9.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(8), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti9.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm9.SelectedIndex)
        End If
        If chkFonti10.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(9), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti10.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm10.SelectedIndex)
        End If
        If chkFonti11.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(10), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti11.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm11.SelectedIndex)
        End If
        If chkFonti12.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(11), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti12.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm12.SelectedIndex)
        End If
        If chkFonti13.IsChecked Then
            xNode2 = xNode.NewChild(garraycombustibili(12), "")
            xNode2.NewChild("consumoAnnuo", ReplaceComma(lblFonti13.Content))
            xNode2.NewChild("consumoAnnuoUM", cmbFontiUm13.SelectedIndex)
        End If
        If chkFonti14.IsChecked Then
            ' For the "other" fuels, one element is added per item in cmbFontiAltro, all with the
            ' name at index 13. The value, unit and description are read at the same index from
            ' cmbFontiVal, cmbFontiUmAltro and cmbFontiAltro, so the three lists must stay
            ' parallel; a shorter value or unit list would fail on Items.Item.
            For ind = 0 To cmbFontiAltro.Items.Count - 1
                xNode2 = xNode.NewChild(garraycombustibili(13), "")
                xNode2.NewChild("consumoAnnuo", ReplaceComma(cmbFontiVal.Items.Item(ind).ToString))
                Dim ind2 As Integer
                ' The unit text maps to a code: Nm³ gives 0, l gives 1, kg gives 2 and kWh gives
                ' 3. ind2 is declared inside the loop without an initializer, so VB keeps its
                ' value between iterations. An unmatched unit therefore repeats the previous
                ' item's code, or gives 0 for the first item.
                Select Case cmbFontiUmAltro.Items.Item(ind)
                    Case "Nm³"
                        ind2 = 0
                    Case "l"
                        ind2 = 1
                    Case "kg"
                        ind2 = 2
                    Case "kWh"
                        ind2 = 3
                End Select
                xNode2.NewChild("consumoAnnuoUM", ind2)
                xNode2.NewChild("descrizioneFonteEnergetica", cmbFontiAltro.Items(ind))
            Next
        End If
        ' The three plant totals are always written, after all the fuel elements. The two EP
        ' values are converted only with ReplaceComma, while CO2 goes through LoadNum first.
        xNode2 = xNode.NewChild("epglnren", ReplaceComma(txtEpglnren.Text))
        xNode2 = xNode.NewChild("epglren", ReplaceComma(txtEpglren.Text))
        xNode2 = xNode.NewChild("emissioniCO2", ReplaceComma(LoadNum(txtCO2.Text)))

        xNode = xmlApe.NewChild("raccomandazioni", "")
        ' Up to six recommended actions are written, each only when its code combo has a
        ' selection, and codice is that combo's index. The major-renovation flag is 1 when the
        ' first entry of the matching cmbRacc combo is selected. Any other entry, or no selection,
        ' gives 0.
        If cmbRen1.SelectedIndex <> -1 Then
            xNode2 = xNode.NewChild("interventoRaccomandato", "")
            xNode2.NewChild("codice", cmbRen1.SelectedIndex)
            xNode2.NewChild("tipoInterventoRaccomandato", txtRen1.Text)
            xNode2.NewChild("ristrutturazioneImportante", IIf(cmbRacc1.SelectedIndex = 0, 1, 0))
            xNode2.NewChild("tempoRitornoInvestimento", ReplaceComma(LoadNum(txtTempo1.Text)))
            xNode3 = xNode2.NewChild("classificazioneRaggiungibile", "")
            xNode3.NewChild("classeEnergetica", cmbClasseRen1.Text)
            xNode3.NewChild("epglnren", ReplaceComma(LoadNum(txtEpglnrenRacc1.Text)))
        End If
        If cmbRen2.SelectedIndex <> -1 Then
            xNode2 = xNode.NewChild("interventoRaccomandato", "")
            xNode2.NewChild("codice", cmbRen2.SelectedIndex)
            xNode2.NewChild("tipoInterventoRaccomandato", txtRen2.Text)
            xNode2.NewChild("ristrutturazioneImportante", IIf(cmbRacc2.SelectedIndex = 0, 1, 0))
            xNode2.NewChild("tempoRitornoInvestimento", ReplaceComma(LoadNum(txtTempo2.Text)))
            xNode3 = xNode2.NewChild("classificazioneRaggiungibile", "")
            xNode3.NewChild("classeEnergetica", cmbClasseRen2.Text)
            xNode3.NewChild("epglnren", ReplaceComma(LoadNum(txtEpglnrenRacc2.Text)))

        End If
        If cmbRen3.SelectedIndex <> -1 Then
            xNode2 = xNode.NewChild("interventoRaccomandato", "")
            xNode2.NewChild("codice", cmbRen3.SelectedIndex)
            xNode2.NewChild("tipoInterventoRaccomandato", txtRen3.Text)
            xNode2.NewChild("ristrutturazioneImportante", IIf(cmbRacc3.SelectedIndex = 0, 1, 0))
            xNode2.NewChild("tempoRitornoInvestimento", ReplaceComma(LoadNum(txtTempo3.Text)))
            xNode3 = xNode2.NewChild("classificazioneRaggiungibile", "")
            xNode3.NewChild("classeEnergetica", cmbClasseRen3.Text)
            xNode3.NewChild("epglnren", ReplaceComma(LoadNum(txtEpglnrenRacc3.Text)))
        End If
        If cmbRen4.SelectedIndex <> -1 Then
            xNode2 = xNode.NewChild("interventoRaccomandato", "")
            xNode2.NewChild("codice", cmbRen4.SelectedIndex)
            xNode2.NewChild("tipoInterventoRaccomandato", txtRen4.Text)
            xNode2.NewChild("ristrutturazioneImportante", IIf(cmbRacc4.SelectedIndex = 0, 1, 0))
            xNode2.NewChild("tempoRitornoInvestimento", ReplaceComma(LoadNum(txtTempo4.Text)))
            xNode3 = xNode2.NewChild("classificazioneRaggiungibile", "")
            xNode3.NewChild("classeEnergetica", cmbClasseRen4.Text)
            xNode3.NewChild("epglnren", ReplaceComma(LoadNum(txtEpglnrenRacc4.Text)))
        End If
        If cmbRen5.SelectedIndex <> -1 Then
            xNode2 = xNode.NewChild("interventoRaccomandato", "")
            xNode2.NewChild("codice", cmbRen5.SelectedIndex)
            xNode2.NewChild("tipoInterventoRaccomandato", txtRen5.Text)
            xNode2.NewChild("ristrutturazioneImportante", IIf(cmbRacc5.SelectedIndex = 0, 1, 0))
            xNode2.NewChild("tempoRitornoInvestimento", ReplaceComma(LoadNum(txtTempo5.Text)))
            xNode3 = xNode2.NewChild("classificazioneRaggiungibile", "")
            xNode3.NewChild("classeEnergetica", cmbClasseRen5.Text)
            xNode3.NewChild("epglnren", ReplaceComma(LoadNum(txtEpglnrenRacc5.Text)))
        End If
        If cmbRen6.SelectedIndex <> -1 Then
            xNode2 = xNode.NewChild("interventoRaccomandato", "")
            xNode2.NewChild("codice", cmbRen6.SelectedIndex)
            xNode2.NewChild("tipoInterventoRaccomandato", txtRen6.Text)
            xNode2.NewChild("ristrutturazioneImportante", IIf(cmbRacc6.SelectedIndex = 0, 1, 0))
            xNode2.NewChild("tempoRitornoInvestimento", ReplaceComma(LoadNum(txtTempo6.Text)))
            xNode3 = xNode2.NewChild("classificazioneRaggiungibile", "")
            xNode3.NewChild("classeEnergetica", cmbClasseRen6.Text)
            xNode3.NewChild("epglnren", ReplaceComma(LoadNum(txtEpglnrenRacc6.Text)))
        End If
        ' The class reachable after all recommendations is written unconditionally, even when no
        ' recommendation was emitted above.
        xNode2 = xNode.NewChild("classificazione", "")
        xNode2.NewChild("classeEnergetica", cmbClasseRen7.Text)
        xNode2.NewChild("epglnren", ReplaceComma(LoadNum(txtEpglRacc.Text)))


        xNode = xmlApe.NewChild("datiEnergetici", "")
        xNode.NewChild("energiaEsportata", lblEnEspo.Content)
        ' The energy-carrier value is always 0, whatever is exported. The exported-energy amount
        ' comes straight from the label content without LoadNum.
        xNode.NewChild("vettoreEnergetico", 0)

        ' These building figures are all read from labels and pass through LoadNum and
        ' ReplaceComma, so they must hold values LoadNum can read.
        xNode = xmlApe.NewChild("datiFabbricato", "")
        xNode.NewChild("volumeRiscaldato", ReplaceComma(LoadNum(lblVolume.Content)))
        xNode.NewChild("superficieDisperdente", ReplaceComma(LoadNum(lblSd.Content)))
        xNode.NewChild("rapportoSV", ReplaceComma(LoadNum(lblSV.Content)))
        xNode.NewChild("ephnd", ReplaceComma(LoadNum(lblEpHnd.Content)))
        xNode.NewChild("rapportoAsolAsupUtile", ReplaceComma(LoadNum(lblASol.Content)))
        xNode.NewChild("yie", ReplaceComma(LoadNum(lblYIE.Content)))

        xNode = xmlApe.NewChild("datiImpianti", "")
        ' Under Option Compare Text, any non-empty text compares greater than "", so this gate
        ' tests for text, not for a selection. An enabled combo with text but SelectedIndex -1
        ' still produces the section with efficiency and performance but no impianto element.
        If cmbTipoImp1.Text > "" Then
            xNode2 = xNode.NewChild("climatizzazioneInvernale", "")
            ' When the heating combo is disabled, the region label decides. For the one region
            ' named in the test, a full impianto from combo 1 is written. Elsewhere only an
            ' impiantoSimulato element is written, holding the combo text, and the second heating
            ' combo is ignored.
            If cmbTipoImp1.IsEnabled = False Then
                If lblRegione.Content = "Emilia-Romagna" Then
                    xNode3 = xNode2.NewChild("impianto", "")
                    xNode3.NewChild("tipoImpianto", cmbTipoImp1.SelectedIndex)
                    xNode3.NewChild("descrizioneImpianto", cmbTipoImp1.Text)
                    xNode3.NewChild("annoInstallazione", txtAnnoInst1.Text)
                    xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto1.Text)
                    xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                    xNode4.NewChild("vettore", cmbVettore1.SelectedIndex)
                    xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom1.Text))
                Else
                    xNode3 = xNode2.NewChild("impiantoSimulato", cmbTipoImp1.Text)
                End If
            Else
                ' When the combo is enabled, combos 1 and 2 each add an impianto only if they have
                ' a selection. With only combo 2 selected, the section contains combo 2's plant
                ' alone.
                If cmbTipoImp1.SelectedIndex > -1 Then
                    xNode3 = xNode2.NewChild("impianto", "")
                    xNode3.NewChild("tipoImpianto", cmbTipoImp1.SelectedIndex)
                    xNode3.NewChild("descrizioneImpianto", cmbTipoImp1.Text)
                    xNode3.NewChild("annoInstallazione", txtAnnoInst1.Text)
                    xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto1.Text)
                    xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                    xNode4.NewChild("vettore", cmbVettore1.SelectedIndex)
                    xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom1.Text))
                End If
                If cmbTipoImp2.SelectedIndex > -1 Then
                    xNode3 = xNode2.NewChild("impianto", "")
                    xNode3.NewChild("tipoImpianto", cmbTipoImp2.SelectedIndex)
                    xNode3.NewChild("descrizioneImpianto", cmbTipoImp2.Text)
                    xNode3.NewChild("annoInstallazione", txtAnnoInst2.Text)
                    xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto2.Text)
                    xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                    xNode4.NewChild("vettore", cmbVettore2.SelectedIndex)
                    xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom2.Text))
                End If
            End If
            ' The heating efficiency passes through LoadNum, but the two performance values below
            ' use only ReplaceComma on the raw label content.
            xNode2.NewChild("efficienza", ReplaceComma(LoadNum(lblEtaH.Content)))
            xNode3 = xNode2.NewChild("prestazione", "")
            xNode3.NewChild("epren", ReplaceComma(lblEPRenH.Content))
            xNode3.NewChild("epnren", ReplaceComma(lblEPnRenH.Content))
        End If
        ' The cooling section is gated by combo 3. The repeated check inside is always true, so
        ' combo 3 always yields an impianto. A selection in combo 4 alone, with combo 3 empty, is
        ' never written.
        If cmbTipoImp3.SelectedIndex > -1 Then
            xNode2 = xNode.NewChild("climatizzazioneEstiva", "")
            If cmbTipoImp3.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp3.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp3.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst3.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto3.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore3.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom3.Text))
            End If
            If cmbTipoImp4.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp4.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp4.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst4.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto4.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore4.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom4.Text))
            End If
            ' Efficiency and both performance values for cooling all pass through LoadNum before
            ' ReplaceComma.
            xNode2.NewChild("efficienza", ReplaceComma(LoadNum(lblEtaC.Content)))
            xNode3 = xNode2.NewChild("prestazione", "")
            xNode3.NewChild("epren", ReplaceComma(LoadNum(lblEPRenC.Content)))
            xNode3.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenC.Content)))
        End If
        If cmbTipoImp5.SelectedIndex > -1 Then
            xNode2 = xNode.NewChild("produzioneACS", "")
            ' Hot-water plants follow the heating rule: a disabled combo in the named region gives
            ' a full impianto, a disabled combo elsewhere gives impiantoSimulato, and an enabled
            ' combo gives an impianto. The outer gate here uses SelectedIndex, so the inner check
            ' at the else branch is always true.
            If cmbTipoImp5.IsEnabled = False Then
                If lblRegione.Content = "Emilia-Romagna" Then
                    xNode3 = xNode2.NewChild("impianto", "")
                    xNode3.NewChild("tipoImpianto", cmbTipoImp5.SelectedIndex)
                    xNode3.NewChild("descrizioneImpianto", cmbTipoImp5.Text)
                    xNode3.NewChild("annoInstallazione", txtAnnoInst5.Text)
                    xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto5.Text)
                    xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                    xNode4.NewChild("vettore", cmbVettore5.SelectedIndex)
                    xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom5.Text))
                Else
                    xNode3 = xNode2.NewChild("impiantoSimulato", cmbTipoImp5.Text)
                End If
            Else
                If cmbTipoImp5.SelectedIndex > -1 Then
                    xNode3 = xNode2.NewChild("impianto", "")
                    xNode3.NewChild("tipoImpianto", cmbTipoImp5.SelectedIndex)
                    xNode3.NewChild("descrizioneImpianto", cmbTipoImp5.Text)
                    xNode3.NewChild("annoInstallazione", txtAnnoInst5.Text)
                    xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto5.Text)
                    xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                    xNode4.NewChild("vettore", cmbVettore5.SelectedIndex)
                    xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom5.Text))
                End If
            End If
            xNode2.NewChild("efficienza", ReplaceComma(LoadNum(lblEtaACS.Content)))
            xNode3 = xNode2.NewChild("prestazione", "")
            xNode3.NewChild("epren", ReplaceComma(LoadNum(lblEpRenW.Content)))
            xNode3.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenW.Content)))
        End If
        ' The combined-plant section holds at most one impianto and, unlike the other plant
        ' sections, no efficiency or performance elements.
        If cmbTipoImp6.SelectedIndex > -1 Then
            xNode2 = xNode.NewChild("impiantiCombinati", "")
            If cmbTipoImp6.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp6.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp6.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst6.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto6.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore6.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom6.Text))
            End If
        End If
        ' Renewable production uses combos 7 and 8. Combo 8 is reached only inside the combo 7
        ' gate, so it is dropped when combo 7 has no selection.
        If cmbTipoImp7.SelectedIndex > -1 Then
            xNode2 = xNode.NewChild("produzioneFontiRinnovabili", "")
            If cmbTipoImp7.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp7.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp7.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst7.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto7.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore7.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom7.Text))
            End If
            If cmbTipoImp8.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp8.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp8.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst8.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto8.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore8.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom8.Text))
            End If
        End If

        ' The ventilation section writes its plant and a performance block but no efficiency
        ' element. Its two performance labels are converted with ReplaceComma only, without
        ' LoadNum.
        If cmbTipoImp9.SelectedIndex > -1 Then
            xNode2 = xNode.NewChild("ventilazioneMeccanica", "")
            If cmbTipoImp9.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp9.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp9.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst9.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto9.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore9.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom9.Text))
            End If
            xNode3 = xNode2.NewChild("prestazione", "")
            xNode3.NewChild("epren", ReplaceComma(lblEpRenVent.Content))
            xNode3.NewChild("epnren", ReplaceComma(lblEPnRenVent.Content))
        End If
        ' The lighting section has one plant slot and a performance block whose values pass
        ' through LoadNum.
        If cmbTipoImp10.SelectedIndex > -1 Then
            xNode2 = xNode.NewChild("illuminazione", "")
            If cmbTipoImp10.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp10.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp10.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst10.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto10.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore10.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom10.Text))
            End If
            xNode3 = xNode2.NewChild("prestazione", "")
            xNode3.NewChild("epren", ReplaceComma(LoadNum(lblEpRenIll.Content)))
            xNode3.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenIll.Content)))
        End If
        ' The transport section mirrors renewables: combo 12 is written only when combo 11 also
        ' has a selection.
        If cmbTipoImp11.SelectedIndex > -1 Then
            xNode2 = xNode.NewChild("trasportoPersoneCose", "")
            If cmbTipoImp11.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp11.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp11.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst11.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto11.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore11.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom11.Text))
            End If
            If cmbTipoImp12.SelectedIndex > -1 Then
                xNode3 = xNode2.NewChild("impianto", "")
                xNode3.NewChild("tipoImpianto", cmbTipoImp12.SelectedIndex)
                xNode3.NewChild("descrizioneImpianto", cmbTipoImp12.Text)
                xNode3.NewChild("annoInstallazione", txtAnnoInst12.Text)
                xNode3.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto12.Text)
                xNode4 = xNode3.NewChild("vettoriEnergeticiUtilizzati", "")
                xNode4.NewChild("vettore", cmbVettore12.SelectedIndex)
                xNode3.NewChild("potenzaNominale", ReplaceComma(txtPotNom12.Text))
            End If
            xNode3 = xNode2.NewChild("prestazione", "")
            xNode3.NewChild("epren", ReplaceComma(LoadNum(lblEPRenT.Content)))
            xNode3.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenT.Content)))
        End If
        ' The improvement notes are stored as the text of a single element, not as child elements.
        xNode = xmlApe.NewChild("informazioniMiglioramento", txtInfo.Text)

        ' The certifier fields are copied from labels filled elsewhere; this method does not
        ' validate them.
        xNode = xmlApe.NewChild("soggettoCertificatore", "")

        ' The later checks override earlier ones, so with several boxes ticked the last one wins:
        ' company over technician over body. With none ticked, 0 is written, the same as the first
        ' option.
        ind = 0
        If chkEnte.IsChecked Then
            ind = 0
        End If
        If chkTecnico.IsChecked Then
            ind = 1
        End If
        If chksocieta.IsChecked Then
            ind = 2
        End If
        xNode.NewChild("tipoSoggettoCertificatore", ind)
        xNode.NewChild("nome", lblNome.Content)
        xNode.NewChild("cognome", lblCognome.Content)
        ' The company-name element is left out only when the result is 1, which happens when the
        ' technician box is ticked and the company box is not.
        If ind <> 1 Then
            xNode.NewChild("denominazione", lblDenominazione.Content)
        End If
        xNode.NewChild("indirizzo", lblIndirizzo.Content)
        xNode.NewChild("email", lblEmail.Content)
        xNode.NewChild("telefono", lbltelefono.Content)
        xNode.NewChild("titolo", lblTitolo.Content)
        xNode.NewChild("ordineIscrizione", lblOrdine.Content)
        xNode.NewChild("dichiarazioneIndipendenza", lblDichiarazioneCodice.Content)
        xNode.NewChild("informazioniAggiuntive", lblInfoagg.Text)

        ' The inspection flag is 1 when the first option of cmbSopralluoghi is selected, and 0 for
        ' any other option or no selection.
        xNode = xmlApe.NewChild("sopralluogoObbligatorio", IIf(cmbSopralluoghi.SelectedIndex = 0, 1, 0))

        ' The software-compliance values are fixed: the results requirement is always 1 and the
        ' simplified calculation is always 0.
        xNode = xmlApe.NewChild("softwareUtilizzato", "")
        xNode.NewChild("requisitiRispondenzaRisultati", 1)
        xNode.NewChild("calcoloSemplificato", 0)

        xNode = xmlApe.NewChild("dataEmissione", ConvertiDataPerXML(txtData.Text))

        ' datiExtra gathers location, climate and software data not held in the sections above.
        ' idCatastale repeats the same txtComune value already written as codiceCatastale in the
        ' first cadastral block.
        xNode = xmlApe.NewChild("datiExtra", "")
        xNode.NewChild("comune", lblComune.Content)
        xNode.NewChild("CAP", txtCAP.Text)
        xNode.NewChild("provincia", lblProvincia.Content)
        xNode.NewChild("regione", lblRegione.Content)
        xNode.NewChild("gradiGiorno", lblGG.Content)
        xNode.NewChild("dataSopralluogo", ConvertiDataPerXML(txtDataSopral.Text))
        ' The software name and certificate number are literal strings, so they change only when
        ' these lines are edited.
        xNode.NewChild("softwareUtilizzato", "IXDEZA v. 3.4.0.10")
        xNode.NewChild("numeroCertificatoSoftware", "75")
        xNode.NewChild("ephndLim", ReplaceComma(lblEphndlim.Content))
        ' EPglnrenRifStandard is taken from a class field, so it must be computed before this
        ' method runs or a stale value is written.
        xNode.NewChild("EPglnrenRifStandard", epglnrenrifStandard)

        xNode.NewChild("idCatastale", txtComune.Text)
        xNode.NewChild("proprietaEdificio", cmbProprieta.SelectedIndex)

        ' These three values are read from xmlProgetto through pipe-separated paths under
        ' Dati_Generali, so the project XML must already be loaded.
        xNode.NewChild("codiceEdificioScolastico", XMLValueFromPath(xmlProgetto, "Dati_Generali|Codice_Edificio_E7"))
        xNode.NewChild("tipologiaEdilizia", XMLValueFromPath(xmlProgetto, "Dati_Generali|Tipologia_Edilizia"))
        xNode.NewChild("tipologiaCostruttiva", XMLValueFromPath(xmlProgetto, "Dati_Generali|Tipologia_Costruttiva"))

        Dim xNodeScala, xNodeReference As Chilkat.Xml
        ' The reference building's Scala node is looked up in the results XML. Its markup is
        ' serialized with GetXml and loaded into a fresh Chilkat.Xml, so the tree inserted below
        ' is a separate object built from that text. If the node is not found, the fresh object is
        ' inserted without being loaded.
        xNodeReference = XMLPointerToPath(xmlResPEr, "Edificio_Riferimento_Standard")
        xNodeScala = New Chilkat.Xml
        xNode = XMLPointerToPath(xNodeReference, "Calcolo_Edificio_Riferimento_Standard|Edificio|Scala")
        If Not xNode Is Nothing Then
            xNodeScala.LoadXml(xNode.GetXml)
        End If

        ' Dati_Aggiuntivi is appended to the caller's node, next to ape2015 rather than inside it,
        ' so consumers of the certificate element alone will not see it.
        xNode = xmlapez1.NewChild("Dati_Aggiuntivi", "")
        xNode.NewChild("Destinazione_Uso", lblDestUso.Text)
        ' InsertChildTreeAfter(0, ...) places the scale tree right after the first child. It
        ' relies on Destinazione_Uso having just been created as child 0; moving that line would
        ' change where the tree lands.
        xNode.InsertChildTreeAfter(0, xNodeScala)

        ' The exported-energy text is empty when the label's numeric value is 0 and the fixed
        ' description otherwise. For example, a label showing 0 gives "", and one showing 12,5
        ' gives the description.
        xNode.NewChild("energiaEsportata", IIf(LoadNum(lblEnEspo.Content) = 0, "", "Energia elettrica"))
        xNode.NewChild("dichiarazioneIndipendenza", lblDichiarazione.Text)

        ' The surface, efficiency and exported-energy values come from class fields that are
        ' computed elsewhere, and they must be current when this method is called.
        xNode.NewChild("superficieUtileACS", ReplaceComma(suACS))
        xNode.NewChild("superficieUtileVentilazione", ReplaceComma(suVentilazione))
        xNode.NewChild("superficieUtileIlluminazione", ReplaceComma(suIlluminazione))
        xNode.NewChild("superficieUtileTrasporto", ReplaceComma(suTrasporto))

        xNode.NewChild("efficienzaIlluminazione", ReplaceComma(etaIlluminazione))
        xNode.NewChild("energiaElettricaEsportata", ReplaceComma(ee_esportata))

        ' The combined-plant flag is written as the literal text True or False, not as 1 or 0 like
        ' the other flags.
        xNode.NewChild("Combinato", IIf(chkCombinatoER, "True", "False"))

        ' Clearing the local references does not remove anything from the document; every element
        ' built above remains in xmlapez1 for the caller.
        xmlApe = Nothing
        xNode5 = Nothing
        xNode4 = Nothing
        xNode3 = Nothing
        xNode2 = Nothing
        xNode = Nothing
    End Sub
#End Region

End Class
