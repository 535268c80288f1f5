Option Compare Text

Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives

Imports Microsoft.Win32


Imports IXDEZA.mFunctionXml
Imports IXDEZA.mGlobalFunctions

Partial Public Class ucAPEConv
    ''' <summary>
    ''' Appends two elements to xmlapez1: the ape2015 certificate tree and Dati_Aggiuntivi. Child
    ''' order follows the order of the NewChild calls, so moving a block moves its element in the
    ''' output.
    ''' </summary>
    Private Sub GeneraXMLApe(ByVal stampa As Boolean, ByVal SguidZ As String, sezione As String, xmlapez1 As Chilkat.Xml)
        'FORMATO xml2015_v1.0

        Dim i As Integer

        ' The With block targets xmlapez1, but only the first NewChild uses the leading dot. Every
        ' later element is added through a local node reference returned by an earlier NewChild,
        ' so each variable marks the parent that the next children go under. Reassigning rootXml,
        ' dIden, ept or datiCata only moves that insertion point. Nodes already added stay where
        ' they are.
        With xmlapez1
            ' ape2015 gets fourteen direct children, in this order: info, datiAttestato,
            ' datiGenerali, prestazioneGlobale, prestazioneImpianti, datiEnergetici,
            ' datiFabbricato, datiImpianti, informazioniMiglioramento, soggettoCertificatore,
            ' sopralluogoObbligatorio, softwareUtilizzato, dataEmissione and datiExtra.
            Dim ape2015 As Chilkat.Xml = .NewChild("ape2015", "")
            ' info holds only two fixed text values, so its content never depends on the form.
            Dim rootXml As Chilkat.Xml = ape2015.NewChild("info", "")
            rootXml.NewChild("copyright", "FORMATO XML APE DETRAZIONI")
            rootXml.NewChild("versione", "1.00")
            ' datiAttestato receives no children anywhere below, so it is always written as an
            ' empty element in second place.
            rootXml = ape2015.NewChild("datiAttestato", "")
            Dim datiAttestato As Chilkat.Xml = rootXml

            rootXml = ape2015.NewChild("datiGenerali", "")
            Dim datiGenerali As Chilkat.Xml = rootXml

            ' Both boxes checked gives 2 and only non-residential gives 1. Only residential, or
            ' neither, gives 0.
            i = 0
            If optResidenziale.IsChecked Then
                If optNonResidenziale.IsChecked Then
                    i = 2
                Else
                    i = 0
                End If
            ElseIf optNonResidenziale.IsChecked Then
                i = 1
            End If
            ' NewChild takes text content, so the integer code is written as its decimal digits,
            ' for example "2" when both use boxes are checked.
            datiGenerali.NewChild("destinazioneUso", i)
            ' Always 1, whatever the screen shows.
            datiGenerali.NewChild("classificazioneDPR412", 1)

            ' Option 1, 2 or 3 gives 0, 1 or 2. With no option checked the value is 0.
            i = 0
            If optOggetto1.IsChecked Then
                i = 0
            ElseIf optOggetto2.IsChecked Then
                i = 1
            ElseIf optOggetto3.IsChecked Then
                i = 2
            End If
            ' Example: with optOggetto2 checked, the checks stop at the second branch and
            ' oggettoAttestato is written as 1, whatever optOggetto3 shows.
            datiGenerali.NewChild("oggettoAttestato", i)
            ' The unit count is written exactly as typed. Nothing here compares it with what
            ' CaricaUnitaImmobiliari adds next.
            datiGenerali.NewChild("numeroUnitaImmobiliari", txtNumUnita.Text)
            ' CaricaUnitaImmobiliari receives datiGenerali and runs between numeroUnitaImmobiliari
            ' and motivazione. Any children it adds to datiGenerali therefore land in that
            ' position, and moving this call moves them.
            CaricaUnitaImmobiliari(datiGenerali)
            ' SelectedIndex is -1 when nothing is chosen. The description reuses the Text of the
            ' same combo.
            datiGenerali.NewChild("motivazione", txtAltro.SelectedIndex)
            datiGenerali.NewChild("descrizioneAltraMotivazione", txtAltro.Text)

            'datiidentificativi------------------
            Dim dIden As Chilkat.Xml = datiGenerali.NewChild("datiIdentificativi", "")
            'immagine
            Dim f01 As Chilkat.Xml = dIden.NewChild("fotoEdificio", "")
            'immagine
            If Not xmlImmagineEdificio Is Nothing Then
                ' Takes the content of the immagine node. With no image loaded, an empty immagine
                ' element is still written. formatoImmagine is JPG in both cases.
                f01.NewChild("immagine", XMLPointerToPath(xmlImmagineEdificio, "immagine").Content)
            Else
                f01.NewChild("immagine", "")
            End If
            'fine immagine
            f01.NewChild("formatoImmagine", "JPG")

            ' codiceISTAT and zonaClimatica come from label Content, which is an Object converted
            ' to text for NewChild. The address, floor and interior fields are written as typed.
            dIden.NewChild("codiceISTAT", lblIstat.Content)
            dIden.NewChild("indirizzo", txtIndirizzo.Text)
            dIden.NewChild("piano", txtPiano.Text)
            dIden.NewChild("interno", txtInterno.Text)
            ' The coordinates pass through ReplaceComma. The piano, interno and annoCostruzione
            ' fields above and below are written unchanged.
            dIden.NewChild("LatitudineGIS", ReplaceComma(txtLatGis.Text))
            dIden.NewChild("LongitudineGIS", ReplaceComma(txtLongGIS.Text))
            dIden.NewChild("zonaClimatica", lblZona.Content)
            dIden.NewChild("annoCostruzione", txtAnno.Text)
            ' The heated area comes from a label, while the cooled area comes from an editable
            ' box. Both, like the two volumes, pass through ReplaceComma.
            dIden.NewChild("superficieUtileRiscaldata", ReplaceComma(lblSURisc.Content))
            dIden.NewChild("superficieUtileRaffrescata", ReplaceComma(TxtSuRaff.Text))
            dIden.NewChild("volumeLordoRiscaldato", ReplaceComma(lblVolume.Text))
            dIden.NewChild("volumeLordoRaffrescato", ReplaceComma(txtVolumeRaff.Text))


            'primo dati generali
            Dim xCat As Chilkat.Xml = dIden.NewChild("catasto", "")
            ' The first datiCatastali record is written every time, even when all of its boxes are
            ' empty. The second and third records below depend on their comune name boxes.
            Dim datiCata As Chilkat.Xml = xCat.NewChild("datiCatastali", "")
            ' codiceCatastale comes from the txtComune box, while comuneCatastale comes from the
            ' lblComune label, not from a second box.
            datiCata.NewChild("codiceCatastale", txtComune.Text)
            datiCata.NewChild("comuneCatastale", lblComune.Content)
            ' SelectedIndex gives -1 when no cadastre type is chosen.
            datiCata.NewChild("tipoCatasto", cmbTipoCatasto.SelectedIndex)
            datiCata.NewChild("sezione", txtSezione.Text)
            datiCata.NewChild("foglio", txtfoglio.Text)
            datiCata.NewChild("particella", txtParticella.Text)
            ' The subalterni element is created before any range is checked. That is why it exists
            ' even with no range filled, and why it sits ahead of any altriSubalterni siblings.
            Dim subaXml As Chilkat.Xml = datiCata.NewChild("subalterni", "")
            ' A range is written only when its "from" box is filled; its "to" box is written even
            ' when empty. There are at most four pairs, each subDA followed by its subA. An empty
            ' subalterni element remains when no range is filled.
            If txtda1.Text <> "" Then
                ' Example: txtda1 = 3 and txtda2 empty, txtda3 = 10 and txtda4 = 12, txtda5 and
                ' txtda7 empty. The output is subDA 3, subA (empty), subDA 10, subA 12.
                subaXml.NewChild("subDA", txtda1.Text)
                subaXml.NewChild("subA", txtda2.Text)
            End If
            If txtda3.Text <> "" Then
                subaXml.NewChild("subDA", txtda3.Text)
                subaXml.NewChild("subA", txtda4.Text)
            End If
            If txtda5.Text <> "" Then
                subaXml.NewChild("subDA", txtda5.Text)
                subaXml.NewChild("subA", txtda6.Text)
            End If
            If txtda7.Text <> "" Then
                subaXml.NewChild("subDA", txtda7.Text)
                subaXml.NewChild("subA", txtda8.Text)
            End If

            ' Writing stops at the first empty box, so boxes after a gap are never written. The
            ' list must be filled from txtAltriSub1 onward without holes. The same rule holds for
            ' the Cat1 and Cat2 lists.
            For i = 0 To 0
                ' The For loop runs its body exactly once. It exists so that Exit For can cut the
                ' chain at the first empty box. Example: boxes 1 and 2 filled, 3 empty, 4 filled
                ' gives two altriSubalterni elements, and box 4 is dropped. These elements are
                ' children of datiCatastali, placed after subalterni rather than inside it.
                If txtAltriSub1.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub1.Text)
                If txtAltriSub2.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub2.Text)
                If txtAltriSub3.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub3.Text)
                If txtAltriSub4.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub4.Text)
                If txtAltriSub5.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub5.Text)
                If txtAltriSub6.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub6.Text)
                If txtAltriSub7.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub7.Text)
                If txtAltriSub8.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub8.Text)
                If txtAltriSub9.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub9.Text)
                If txtAltriSub10.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub10.Text)
                If txtAltriSub11.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub11.Text)
                If txtAltriSub12.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub12.Text)
                If txtAltriSub13.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub13.Text)
                If txtAltriSub14.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub14.Text)
                If txtAltriSub15.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub15.Text)
                If txtAltriSub16.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub16.Text)
                If txtAltriSub17.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub17.Text)
                If txtAltriSub18.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub18.Text)
                If txtAltriSub19.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub19.Text)
                If txtAltriSub20.Text = "" Then Exit For
                datiCata.NewChild("altriSubalterni", txtAltriSub20.Text)
            Next

            ' The second cadastral record is added only when its comune name is filled. A filled
            ' code box alone does not add it. The third record uses the same rule.
            If txtNomeComune1.Text <> "" Then
                ' datiCata is pointed at the new record so the following calls fill it. xCat keeps
                ' the records in order: first, then the Cat1 record, then the Cat2 record.
                datiCata = xCat.NewChild("datiCatastali", "")
                datiCata.NewChild("codiceCatastale", txtComuneCat1.Text)
                datiCata.NewChild("comuneCatastale", txtNomeComune1.Text)
                datiCata.NewChild("tipoCatasto", cmbTipoCatastoCat1.SelectedIndex)
                datiCata.NewChild("sezione", txtSezioneCat1.Text)
                datiCata.NewChild("foglio", txtfoglioCat1.Text)
                datiCata.NewChild("particella", txtParticellaCat1.Text)
                ' subaXml is reassigned to this record's own subalterni, so the ranges below never
                ' reach the first record's element.
                subaXml = datiCata.NewChild("subalterni", "")
                i = 0
                If txtda1Cat1.Text <> "" Then
                    subaXml.NewChild("subDA", txtda1Cat1.Text)
                    subaXml.NewChild("subA", txtda2Cat1.Text)
                End If
                If txtda3Cat1.Text <> "" Then
                    subaXml.NewChild("subDA", txtda3Cat1.Text)
                    subaXml.NewChild("subA", txtda4Cat1.Text)
                End If
                If txtda5Cat1.Text <> "" Then
                    subaXml.NewChild("subDA", txtda5Cat1.Text)
                    subaXml.NewChild("subA", txtda6Cat1.Text)
                End If
                If txtda7Cat1.Text <> "" Then
                    subaXml.NewChild("subDA", txtda7Cat1.Text)
                    subaXml.NewChild("subA", txtda8Cat1.Text)
                End If
                ' This is the same single-pass loop as for the first record, reading the Cat1
                ' boxes. It also ends at the first empty box.
                For i = 0 To 0
                    If txtAltriSub1Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub1Cat1.Text)
                    If txtAltriSub2Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub2Cat1.Text)
                    If txtAltriSub3Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub3Cat1.Text)
                    If txtAltriSub4Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub4Cat1.Text)
                    If txtAltriSub5Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub5Cat1.Text)
                    If txtAltriSub6Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub6Cat1.Text)
                    If txtAltriSub7Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub7Cat1.Text)
                    If txtAltriSub8Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub8Cat1.Text)
                    If txtAltriSub9Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub9Cat1.Text)
                    If txtAltriSub10Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub10Cat1.Text)
                    If txtAltriSub11Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub11Cat1.Text)
                    If txtAltriSub12Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub12Cat1.Text)
                    If txtAltriSub13Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub13Cat1.Text)
                    If txtAltriSub14Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub14Cat1.Text)
                    If txtAltriSub15Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub15Cat1.Text)
                    If txtAltriSub16Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub16Cat1.Text)
                    If txtAltriSub17Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub17Cat1.Text)
                    If txtAltriSub18Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub18Cat1.Text)
                    If txtAltriSub19Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub19Cat1.Text)
                    If txtAltriSub20Cat1.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub20Cat1.Text)
                Next
            End If

            If txtNomeComune2.Text <> "" Then
                ' This third record reads only the Cat2 controls. It can appear even when the Cat1
                ' record was skipped, and it then becomes the second datiCatastali under catasto.
                datiCata = xCat.NewChild("datiCatastali", "")
                datiCata.NewChild("codiceCatastale", txtComuneCat2.Text)
                datiCata.NewChild("comuneCatastale", txtNomeComune2.Text)
                datiCata.NewChild("tipoCatasto", cmbTipoCatastoCat2.SelectedIndex)
                datiCata.NewChild("sezione", txtSezioneCat2.Text)
                datiCata.NewChild("foglio", txtfoglioCat2.Text)
                datiCata.NewChild("particella", txtParticellaCat2.Text)
                subaXml = datiCata.NewChild("subalterni", "")
                If txtda1Cat2.Text <> "" Then
                    subaXml.NewChild("subDA", txtda1Cat2.Text)
                    subaXml.NewChild("subA", txtda2Cat2.Text)
                End If
                If txtda3Cat2.Text <> "" Then
                    subaXml.NewChild("subDA", txtda3Cat2.Text)
                    subaXml.NewChild("subA", txtda4Cat2.Text)
                End If
                If txtda5Cat2.Text <> "" Then
                    subaXml.NewChild("subDA", txtda5Cat2.Text)
                    subaXml.NewChild("subA", txtda6Cat2.Text)
                End If
                If txtda7Cat2.Text <> "" Then
                    subaXml.NewChild("subDA", txtda7Cat2.Text)
                    subaXml.NewChild("subA", txtda8Cat2.Text)
                End If
                For i = 0 To 0
                    If txtAltriSub1Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub1Cat2.Text)
                    If txtAltriSub2Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub2Cat2.Text)
                    If txtAltriSub3Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub3Cat2.Text)
                    If txtAltriSub4Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub4Cat2.Text)
                    If txtAltriSub5Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub5Cat2.Text)
                    If txtAltriSub6Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub6Cat2.Text)
                    If txtAltriSub7Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub7Cat2.Text)
                    If txtAltriSub8Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub8Cat2.Text)
                    If txtAltriSub9Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub9Cat2.Text)
                    If txtAltriSub10Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub10Cat2.Text)
                    If txtAltriSub11Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub11Cat2.Text)
                    If txtAltriSub12Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub12Cat2.Text)
                    If txtAltriSub13Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub13Cat2.Text)
                    If txtAltriSub14Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub14Cat2.Text)
                    If txtAltriSub15Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub15Cat2.Text)
                    If txtAltriSub16Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub16Cat2.Text)
                    If txtAltriSub17Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub17Cat2.Text)
                    If txtAltriSub18Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub18Cat2.Text)
                    If txtAltriSub19Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub19Cat2.Text)
                    If txtAltriSub20Cat2.Text = "" Then Exit For
                    datiCata.NewChild("altriSubalterni", txtAltriSub20Cat2.Text)
                Next
            End If
            'secondo dati generali
            dIden = datiGenerali.NewChild("serviziEnergeticiPresenti", "")
            ' IsChecked is a nullable Boolean. .Value throws InvalidOperationException if a box is
            ' ever left in the indeterminate state.
            dIden.NewChild("climatizzazioneInvernale", IIf(chk1Risc.IsChecked.Value, 1, 0))
            ' IIf turns each check into 1 or 0, which is written as text. These six flags are
            ' written independently of the datiImpianti sections further down. Those sections are
            ' driven by the plant lists and combo selections, so ticking a service here adds no
            ' impianto element.
            dIden.NewChild("climatizzazioneEstiva", IIf(chk2Raff.IsChecked.Value, 1, 0))
            dIden.NewChild("ventilazioneMeccanica", IIf(chk3Vent.IsChecked.Value, 1, 0))
            dIden.NewChild("produzioneAcquaCaldaSanitaria", IIf(chk4Acs.IsChecked.Value, 1, 0))
            dIden.NewChild("illuminazione", IIf(chk5Ill.IsChecked.Value, 1, 0))
            dIden.NewChild("trasportoPersoneCose", IIf(chk6Trasp.IsChecked.Value, 1, 0))
            'terzo prestazione globale------------------
            rootXml = ape2015.NewChild("prestazioneGlobale", "")
            Dim prestG As Chilkat.Xml = rootXml
            ' prestazioneEnergeticaFabbricato gets exactly two children, inverno and then estate,
            ' each a 0 to 2 code taken from the marker images.
            dIden = prestG.NewChild("prestazioneEnergeticaFabbricato", "")
            Dim ept As Chilkat.Xml
            i = 0
            ' The winter class is the position of the first hidden marker image, so the hidden
            ' image marks the selection. If none is hidden the value stays 0. The summer block
            ' below follows the same rule.
            If imgBlknInv1.Visibility = Windows.Visibility.Hidden Then
                i = 0
            ElseIf imgBlknInv2.Visibility = Windows.Visibility.Hidden Then
                i = 1
            ElseIf imgBlknInv3.Visibility = Windows.Visibility.Hidden Then
                i = 2
            End If
            ' Example: imgBlknInv1 visible and imgBlknInv2 hidden gives inverno 1, whatever
            ' imgBlknInv3 shows. Only Hidden counts, so an image that is Collapsed is treated the
            ' same as a visible one.
            dIden.NewChild("inverno", i)
            i = 0
            If imgBlknEst1.Visibility = Windows.Visibility.Hidden Then
                i = 0
            ElseIf imgBlknEst2.Visibility = Windows.Visibility.Hidden Then
                i = 1
            ElseIf imgBlknEst3.Visibility = Windows.Visibility.Hidden Then
                i = 2
            End If
            dIden.NewChild("estate", i)

            ' dIden is repointed to prestazioneEnergeticaGlobale. That element holds the near-zero
            ' flag first and then the classificazione group.
            dIden = prestG.NewChild("prestazioneEnergeticaGlobale", "")
            ' Option Compare Text makes this check case-insensitive, so "x" also gives 1. Any
            ' other text gives 0, including an X with spaces around it.
            dIden.NewChild("edificioEnergiaQuasiZero", IIf(txtZero.Text = "X", 1, 0))
            ' The class letter is written as typed, and its epglnren passes through ReplaceComma.
            ' Neither is checked against the other.
            ept = dIden.NewChild("classificazione", "")
            ept.NewChild("classeEnergetica", txtClasse.Text)
            ept.NewChild("epglnren", ReplaceComma(txtEpgl.Text))
            ' riferimenti is a sibling of prestazioneEnergeticaGlobale inside prestazioneGlobale,
            ' and it holds only the fixed classificazioneNuovi group.
            dIden = prestG.NewChild("riferimenti", "")
            ept = dIden.NewChild("classificazioneNuovi", "")
            ' The reference class for new buildings is always A1 with 0.
            ept.NewChild("classeEnergetica", "A1")
            ept.NewChild("epglnren", "0")

            rootXml = ape2015.NewChild("prestazioneImpianti", "")
            ' Chilkat.XML and Chilkat.Xml name the same type, because Visual Basic identifiers
            ' ignore case.
            Dim prestImp As Chilkat.XML = rootXml

            ' Each ticked fuel box writes an element named by garraycombustibili at the box number
            ' minus one; for example chkFonti5 uses garraycombustibili(4). Elements appear in box
            ' order, and index 13 is kept for the free-text sources below.
            If chkFonti1.IsChecked Then
                ' If treats an IsChecked of Nothing as False, so an indeterminate box writes
                ' nothing here. consumoAnnuoUM is the unit combo's SelectedIndex, which gives -1
                ' when no unit is chosen. The consumption value comes from the matching lblFonti
                ' label.
                dIden = prestImp.NewChild(garraycombustibili(0), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti1.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm1.SelectedIndex)
            End If
            ' Each numbered checkbox, label and unit combo works as one set. Because the sets are
            ' checked in turn, garraycombustibili must hold at least fourteen names for index 13
            ' below to be valid.
            If chkFonti2.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(1), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti2.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm2.SelectedIndex)
            End If
            If chkFonti3.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(2), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti3.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm3.SelectedIndex)
            End If
            If chkFonti4.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(3), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti4.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm4.SelectedIndex)
            End If
            If chkFonti5.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(4), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti5.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm5.SelectedIndex)
            End If
            If chkFonti6.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(5), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti6.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm6.SelectedIndex)
            End If
            If chkFonti7.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(6), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti7.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm7.SelectedIndex)
            End If
            If chkFonti8.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(7), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti8.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm8.SelectedIndex)
            End If
            If chkFonti9.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(8), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti9.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm9.SelectedIndex)
            End If
            If chkFonti10.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(9), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti10.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm10.SelectedIndex)
            End If
            If chkFonti11.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(10), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti11.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm11.SelectedIndex)
            End If
            If chkFonti12.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(11), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti12.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm12.SelectedIndex)
            End If
            If chkFonti13.IsChecked Then
                dIden = prestImp.NewChild(garraycombustibili(12), "")
                dIden.NewChild("consumoAnnuo", ReplaceComma(lblFonti13.Content))
                dIden.NewChild("consumoAnnuoUM", cmbFontiUm13.SelectedIndex)
            End If
            If chkFonti14.IsChecked Then
                Dim nAlt As Integer
                ' cmbFontiAltro, cmbFontiVal and cmbFontiUmAltro are read as parallel lists by the
                ' same index. The value and unit combos need at least as many items as
                ' cmbFontiAltro. Each entry becomes its own element, named by
                ' garraycombustibili(13).
                For i = 0 To cmbFontiAltro.Items.Count - 1
                    ' With two entries in cmbFontiAltro, two elements with the same tag are added
                    ' in list order, each with its own value, unit and description. If chkFonti14
                    ' is ticked but cmbFontiAltro is empty, nothing is added.
                    dIden = prestImp.NewChild(garraycombustibili(13), "")
                    dIden.NewChild("consumoAnnuo", ReplaceComma(cmbFontiVal.Items(i)))
                    ' Under Option Compare Text the unit match ignores case, so "KG" gives 2. nAlt
                    ' is declared outside the loop. An unmatched unit therefore keeps the previous
                    ' entry's code, or 0 on the first entry.
                    Select Case cmbFontiUmAltro.Items(i)
                        Case "Nm³" : nAlt = 0
                        Case "l" : nAlt = 1
                        Case "kg" : nAlt = 2
                        Case "kWh" : nAlt = 3
                    End Select

                    dIden.NewChild("consumoAnnuoUM", nAlt)
                    ' The description is the cmbFontiAltro item itself, written after the unit
                    ' code.
                    dIden.NewChild("descrizioneFonteEnergetica", cmbFontiAltro.Items(i))
                Next
            End If

            ' The two EP totals follow every fuel element, so all fuel elements stay together at
            ' the start of prestazioneImpianti.
            dIden = prestImp.NewChild("epglnren", ReplaceComma(txtEpglnren.Text))
            dIden = prestImp.NewChild("epglren", ReplaceComma(txtEpglren.Text))
            ' Only the CO2 value passes through LoadNum before ReplaceComma. The two EP values go
            ' through ReplaceComma alone.
            dIden = prestImp.NewChild("emissioniCO2", ReplaceComma(LoadNum(txtCO2.Text)))

            rootXml = ape2015.NewChild("datiEnergetici", "")
            Dim datiEner As Chilkat.Xml = rootXml
            ' energiaEsportata is written from the label without ReplaceComma. The same label also
            ' decides, through LoadNum, the energiaEsportata text in Dati_Aggiuntivi.
            datiEner.NewChild("energiaEsportata", lblEnEspo.Content)
            ' vettoreEnergetico is always 0.
            datiEner.NewChild("vettoreEnergetico", 0)

            rootXml = ape2015.NewChild("datiFabbricato", "")
            Dim datiFabbricato As Chilkat.Xml = rootXml
            ' Uses the same label as volumeLordoRiscaldato.
            datiFabbricato.NewChild("volumeRiscaldato", ReplaceComma(lblVolume.Text))
            ' Each building figure passes through ReplaceComma. lblSd and lblSV are read through
            ' Text, while the remaining figures are read through Content.
            datiFabbricato.NewChild("superficieDisperdente", ReplaceComma(lblSd.Text))
            datiFabbricato.NewChild("rapportoSV", ReplaceComma(lblSV.Text))
            datiFabbricato.NewChild("ephnd", ReplaceComma(lblEpHnd.Content))
            datiFabbricato.NewChild("rapportoAsolAsupUtile", ReplaceComma(lblASol.Content))
            datiFabbricato.NewChild("yie", ReplaceComma(lblYIE.Content))

            rootXml = ape2015.NewChild("datiImpianti", "")
            Dim datiImp As Chilkat.Xml = rootXml
            'climatizzazione invernale


            Dim secH As Chilkat.Xml = datiImp.NewChild("climatizzazioneInvernale", "")
            ' Entries with an empty Impianto are skipped. ImpiantoID and VettoreID are one-based
            ' and are written zero-based, so ImpiantoID 3 gives tipoImpianto 2. Tipo_Impianto is
            ' written unchanged. The prestazione block is written even when no plant is listed.
            For i = 0 To lstRiscaldamento.Count - 1
                ' A list entry whose Impianto text is empty writes nothing at all, so the impianto
                ' elements can be fewer than lstRiscaldamento.Count.
                If lstRiscaldamento(i).Impianto <> "" Then
                    ept = secH.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", (lstRiscaldamento(i).ImpiantoID - 1))

                    ' Tipo_Impianto uses the property that matches the section: ServizioH for
                    ' heating here, ServizioC for cooling and ServizioW for hot water.
                    ept.NewChild("Tipo_Impianto", (lstRiscaldamento(i).ServizioH))
                    ept.NewChild("descrizioneImpianto", lstRiscaldamento(i).Impianto)
                    ept.NewChild("annoInstallazione", lstRiscaldamento(i).Anno)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", lstRiscaldamento(i).Catasto)
                    ' Each list-based plant writes a single vettore inside
                    ' vettoriEnergeticiUtilizzati, taken from VettoreID minus one. For example,
                    ' VettoreID 1 is written as 0.
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", (lstRiscaldamento(i).VettoreID - 1))

                    ' potenzaNominale is the last child of each impianto, after the carrier block,
                    ' and it passes through ReplaceComma.
                    ept.NewChild("potenzaNominale", ReplaceComma(lstRiscaldamento(i).PotNom))
                End If
            Next
            ' prestazione is added after the loop, so it is always the last child of
            ' climatizzazioneInvernale. It holds the heating epren and epnren from the labels.
            ept = secH.NewChild("prestazione", "")
            ept.NewChild("epren", ReplaceComma(lblEPRenH.Content))
            ept.NewChild("epnren", ReplaceComma(lblEPnRenH.Content))
            'raffrescamento
            If lstRaffrescamento.Count > 0 Then
                Dim secC As Chilkat.Xml = datiImp.NewChild("climatizzazioneEstiva", "")
                For i = 0 To lstRaffrescamento.Count - 1
                    If lstRaffrescamento(i).Impianto <> "" Then
                        ept = secC.NewChild("impianto", "")

                        ept.NewChild("tipoImpianto", (lstRaffrescamento(i).ImpiantoID - 1))


                        ept.NewChild("Tipo_Impianto", (lstRaffrescamento(i).ServizioC))

                        ept.NewChild("descrizioneImpianto", lstRaffrescamento(i).Impianto)

                        ept.NewChild("annoInstallazione", lstRaffrescamento(i).Anno)
                        ept.NewChild("codiceCatastoRegionaleImpiantiTermici", lstRaffrescamento(i).Catasto)

                        Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")


                        secX.NewChild("vettore", (lstRaffrescamento(i).VettoreID - 1))

                        ept.NewChild("potenzaNominale", ReplaceComma(lstRaffrescamento(i).PotNom))
                    End If
                Next
                ' The cooling prestazione is added after every cooling impianto. It exists only
                ' inside this block.
                ept = secC.NewChild("prestazione", "")

                ' The cooling values pass through LoadNum before ReplaceComma, unlike the heating
                ' values.
                ept.NewChild("epren", ReplaceComma(LoadNum(lblEPRenC.Content)))
                ept.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenC.Content)))
            End If

            ' Like heating, the hot-water section and its prestazione block are always written,
            ' with blank entries skipped and the IDs shifted down by one.
            Dim secA As Chilkat.Xml = datiImp.NewChild("produzioneACS", "")
            For i = 0 To lstAcs.Count - 1
                If lstAcs(i).Impianto <> "" Then
                    ept = secA.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", (lstAcs(i).ImpiantoID - 1))

                    ept.NewChild("Tipo_Impianto", (lstAcs(i).ServizioW))

                    ept.NewChild("descrizioneImpianto", lstAcs(i).Impianto)

                    ept.NewChild("annoInstallazione", lstAcs(i).Anno)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", lstAcs(i).Catasto)
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", (lstAcs(i).VettoreID - 1))

                    ept.NewChild("potenzaNominale", ReplaceComma(lstAcs(i).PotNom))
                End If
            Next
            ' Like heating, the hot-water prestazione follows all its impianto elements.
            ept = secA.NewChild("prestazione", "")

            ' The hot-water values pass through LoadNum before ReplaceComma, as the cooling values
            ' do.
            ept.NewChild("epren", ReplaceComma(LoadNum(lblEpRenW.Content)))
            ept.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenW.Content)))

            ' For these combo-based plants SelectedIndex is already zero-based, so it is written
            ' without the shift used for list entries. The section appears only when a type is
            ' chosen.
            If cmbTipoImp6.SelectedIndex > -1 Then
                ' Example: cmbTipoImp6 at index 0 gives tipoImpianto 0, with descrizioneImpianto
                ' taken from the combo's Text. The vettore is cmbVettore6.SelectedIndex, so it is
                ' -1 if no carrier was picked, even though the section is written.
                ' impiantiCombinati gets no prestazione block.
                Dim secT As Chilkat.Xml = datiImp.NewChild("impiantiCombinati", "")
                If cmbTipoImp6.SelectedIndex > -1 Then
                    ept = secT.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", cmbTipoImp6.SelectedIndex)
                    ept.NewChild("descrizioneImpianto", cmbTipoImp6.Text)
                    ept.NewChild("annoInstallazione", txtAnnoInst6.Text)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto6.Text)
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", cmbVettore6.SelectedIndex)
                    ept.NewChild("potenzaNominale", ReplaceComma(txtPotNom6.Text))
                End If
            End If
            ' The second renewable plant is only considered inside this block. It is left out
            ' whenever cmbTipoImp7 has no selection. This section has no prestazione block.
            If cmbTipoImp7.SelectedIndex > -1 Then
                Dim secT As Chilkat.Xml = datiImp.NewChild("produzioneFontiRinnovabili", "")

                If cmbTipoImp7.SelectedIndex > -1 Then
                    ept = secT.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", cmbTipoImp7.SelectedIndex)
                    ept.NewChild("descrizioneImpianto", cmbTipoImp7.Text)
                    ept.NewChild("annoInstallazione", txtAnnoInst7.Text)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto7.Text)
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", cmbVettore7.SelectedIndex)
                    ept.NewChild("potenzaNominale", ReplaceComma(txtPotNom7.Text))
                End If
                ' The second renewable plant is added after the first, under the same
                ' produzioneFontiRinnovabili element.
                If cmbTipoImp8.SelectedIndex > -1 Then
                    ept = secT.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", cmbTipoImp8.SelectedIndex)
                    ept.NewChild("descrizioneImpianto", cmbTipoImp8.Text)
                    ept.NewChild("annoInstallazione", txtAnnoInst8.Text)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto8.Text)
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", cmbVettore8.SelectedIndex)
                    ept.NewChild("potenzaNominale", ReplaceComma(txtPotNom8.Text))
                End If
            End If

            If cmbTipoImp9.SelectedIndex > -1 Then
                ' The ventilation section writes at most one impianto, followed by its
                ' prestazione. Its two values use ReplaceComma without LoadNum.
                Dim secV As Chilkat.Xml = datiImp.NewChild("ventilazioneMeccanica", "")
                If cmbTipoImp9.SelectedIndex > -1 Then
                    ept = secV.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", cmbTipoImp9.SelectedIndex)

                    ept.NewChild("descrizioneImpianto", cmbTipoImp9.Text)
                    ept.NewChild("annoInstallazione", txtAnnoInst9.Text)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto9.Text)


                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", cmbVettore9.SelectedIndex)
                    ept.NewChild("potenzaNominale", ReplaceComma(txtPotNom9.Text))
                End If
                ept = secV.NewChild("prestazione", "")

                ept.NewChild("epren", ReplaceComma(lblEpRenVent.Content))
                ept.NewChild("epnren", ReplaceComma(lblEPnRenVent.Content))
            End If

            If cmbTipoImp10.SelectedIndex > -1 Then
                ' The lighting section writes one impianto and then a prestazione whose values
                ' pass through LoadNum, like hot water.
                Dim secI As Chilkat.Xml = datiImp.NewChild("illuminazione", "")
                If cmbTipoImp10.SelectedIndex > -1 Then
                    ept = secI.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", cmbTipoImp10.SelectedIndex)
                    ept.NewChild("descrizioneImpianto", cmbTipoImp10.Text)
                    ept.NewChild("annoInstallazione", txtAnnoInst10.Text)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto10.Text)
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", cmbVettore10.SelectedIndex)
                    ept.NewChild("potenzaNominale", ReplaceComma(txtPotNom10.Text))
                End If
                ept = secI.NewChild("prestazione", "")

                ept.NewChild("epren", ReplaceComma(LoadNum(lblEpRenIll.Content)))
                ept.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenIll.Content)))
            End If

            ' Likewise, the second transport plant is written only when cmbTipoImp11 has a
            ' selection.
            If cmbTipoImp11.SelectedIndex > -1 Then
                Dim secP As Chilkat.Xml = datiImp.NewChild("trasportoPersoneCose", "")
                If cmbTipoImp11.SelectedIndex > -1 Then
                    ept = secP.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", cmbTipoImp11.SelectedIndex)
                    ept.NewChild("descrizioneImpianto", cmbTipoImp11.Text)
                    ept.NewChild("annoInstallazione", txtAnnoInst11.Text)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto11.Text)
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", cmbVettore11.SelectedIndex)
                    ept.NewChild("potenzaNominale", ReplaceComma(txtPotNom11.Text))
                End If
                ' The second transport plant goes after the first and before the shared
                ' prestazione, so the block always ends with prestazione.
                If cmbTipoImp12.SelectedIndex > -1 Then
                    ept = secP.NewChild("impianto", "")
                    ept.NewChild("tipoImpianto", cmbTipoImp12.SelectedIndex)
                    ept.NewChild("descrizioneImpianto", cmbTipoImp12.Text)
                    ept.NewChild("annoInstallazione", txtAnnoInst12.Text)
                    ept.NewChild("codiceCatastoRegionaleImpiantiTermici", txtCatasto12.Text)
                    Dim secX As Chilkat.Xml = ept.NewChild("vettoriEnergeticiUtilizzati", "")

                    secX.NewChild("vettore", cmbVettore12.SelectedIndex)
                    ept.NewChild("potenzaNominale", ReplaceComma(txtPotNom12.Text))
                End If
                ept = secP.NewChild("prestazione", "")

                ept.NewChild("epren", ReplaceComma(LoadNum(lblEPRenT.Content)))
                ept.NewChild("epnren", ReplaceComma(LoadNum(lblEPnRenT.Content)))
            End If

            ' Written empty. It keeps its place between datiImpianti and soggettoCertificatore.
            rootXml = ape2015.NewChild("informazioniMiglioramento", "")
            Dim infoM As Chilkat.Xml = rootXml

            '------------------------
            rootXml = ape2015.NewChild("soggettoCertificatore", "")
            ' The certifier fields below come from labels on the form. Each is written as that
            ' label's Content or Text converted to text.
            Dim scert As Chilkat.Xml = rootXml

            ' The checks run in sequence, so when several boxes are ticked the last one wins:
            ' società over tecnico over ente.
            i = 0
            If chkEnte.IsChecked Then
                i = 0
            End If
            If chkTecnico.IsChecked Then
                i = 1
            End If
            If chksocieta.IsChecked Then
                i = 2
            End If
            ' Example: chkEnte and chkTecnico both ticked, chksocieta clear, gives i = 1. Then 0,
            ' and with it denominazione, is never written.
            scert.NewChild("tipoSoggettoCertificatore", i)
            scert.NewChild("nome", lblNome.Content)
            scert.NewChild("cognome", lblCognome.Content)
            ' The denominazione is left out only for type 1. Nome and cognome are written for
            ' every type.
            If i <> 1 Then
                scert.NewChild("denominazione", lblDenominazione.Content)
            End If
            scert.NewChild("indirizzo", lblIndirizzo.Content)
            scert.NewChild("email", lblEmail.Content)
            scert.NewChild("telefono", lbltelefono.Content)
            scert.NewChild("titolo", lblTitolo.Content)
            scert.NewChild("ordineIscrizione", lblOrdine.Content)
            ' Here dichiarazioneIndipendenza comes from lblDichiarazioneCodice.Content.
            ' Dati_Aggiuntivi writes an element with the same name from lblDichiarazione.Text, so
            ' the two carry different sources.
            scert.NewChild("dichiarazioneIndipendenza", lblDichiarazioneCodice.Content)

            scert.NewChild("informazioniAggiuntive", lblInfoagg.Text)

            'Aggiuntivo q1
            rootXml = ape2015.NewChild("sopralluogoObbligatorio", IIf(cmbSopralluoghi.SelectedIndex = 0, 1, 0))
            Dim SopraL As Chilkat.Xml = rootXml

            rootXml = ape2015.NewChild("softwareUtilizzato", "")
            Dim sftU As Chilkat.Xml = rootXml

            ' Both software flags are always written as these values.
            sftU.NewChild("requisitiRispondenzaRisultati", "1")
            sftU.NewChild("calcoloSemplificato", "0")


            'dataEmissione------------------
            rootXml = ape2015.NewChild("dataEmissione", ConvertiDataPerXML(txtData.Text))

            rootXml = ape2015.NewChild("datiExtra", "")
            Dim extraxml As Chilkat.Xml = rootXml
            ' datiExtra repeats location data. comune uses the same lblComune label as
            ' comuneCatastale in the first cadastral record.
            extraxml.NewChild("comune", lblComune.Content)
            extraxml.NewChild("CAP", txtCAP.Text)
            extraxml.NewChild("provincia", lblProvincia.Content)
            extraxml.NewChild("regione", lblRegione.Content)
            extraxml.NewChild("gradiGiorno", lblGG.Content)
            extraxml.NewChild("dataSopralluogo", ConvertiDataPerXML(txtDataSopral.Text))
            ' Fields are separated by pipes. The timestamp uses Now, which is local time, and in a
            ' .NET custom format T and Z are copied as literal letters.
            extraxml.NewChild("softwareUtilizzato", "Aldenex S.p.A.|Masterclima MC 11300|3.4.0.10|" & Format(Now, "yyyy-MM-ddTHH:mm:ssZ"))
            ' numeroCertificatoSoftware is fixed text. It does not depend on any input.
            extraxml.NewChild("numeroCertificatoSoftware", "75")
            extraxml.NewChild("ephndLim", ReplaceComma(lblEphndlim.Content))
            ' epglnrenrifStandard is written as it is, without the ReplaceComma step that the
            ' nearby ephndLim value gets.
            extraxml.NewChild("EPglnrenRifStandard", epglnrenrifStandard)
            ' Uses the same box as codiceCatastale in the first cadastral record.
            extraxml.NewChild("idCatastale", txtComune.Text)
            ' proprietaEdificio is always 0.
            extraxml.NewChild("proprietaEdificio", 0)
            ' These three values are read from xmlProgetto by pipe-separated paths under
            ' Dati_Generali. That project tree must already be loaded when this method runs.
            extraxml.NewChild("codiceEdificioScolastico", XMLValueFromPath(xmlProgetto, "Dati_Generali|Codice_Edificio_E7"))
            extraxml.NewChild("tipologiaEdilizia", XMLValueFromPath(xmlProgetto, "Dati_Generali|Tipologia_Edilizia"))
            extraxml.NewChild("tipologiaCostruttiva", XMLValueFromPath(xmlProgetto, "Dati_Generali|Tipologia_Costruttiva"))

            Dim EPGLNRENRIF As Chilkat.Xml
            EPGLNRENRIF = XMLPointerToPath(xmlResPEr, "Edificio_Riferimento_Standard")
            ' The subtree is copied through its XML text into a new document, so the node inserted
            ' below is a separate tree from the one held in xmlResPEr.
            Dim xmlCopy As New Chilkat.Xml
            ' The path is looked up relative to the Edificio_Riferimento_Standard node found in
            ' xmlResPEr, not from the root of xmlResPEr.
            Dim XmlTemp As Chilkat.Xml = XMLPointerToPath(EPGLNRENRIF, "Calcolo_Edificio_Riferimento_Standard|Edificio|Scala")
            If Not XmlTemp Is Nothing Then
                ' GetXml produces the subtree's text, and LoadXml parses it into xmlCopy. When
                ' XmlTemp is Nothing this step is skipped and xmlCopy stays empty.
                xmlCopy.LoadXml(XmlTemp.GetXml)
            End If
            ' Dati_Aggiuntivi is created on xmlapez1 itself. It is a sibling of ape2015, not part
            ' of the certificate element.
            XmlTemp = xmlapez1.NewChild("Dati_Aggiuntivi", "")
            ' Destinazione_Uso must be the first child of Dati_Aggiuntivi, because the insertion
            ' that follows is positioned relative to index 0.
            XmlTemp.NewChild("Destinazione_Uso", lblDestUso.Text)
            ' InsertChildTreeAfter(0, ...) puts the reference-building tree after the first child,
            ' so Destinazione_Uso must be created before this call. Adding another child ahead of
            ' it would change where the tree lands. If the Scala path is not found, xmlCopy is
            ' still an empty new document and is inserted as it is.
            XmlTemp.InsertChildTreeAfter(0, xmlCopy)
            ' Written empty when the exported energy is zero. Otherwise it is the fixed text
            ' "Energia elettrica".
            XmlTemp.NewChild("energiaEsportata", IIf(LoadNum(lblEnEspo.Content) = 0, "", "Energia elettrica"))

            XmlTemp.NewChild("dichiarazioneIndipendenza", lblDichiarazione.Text)

            ' The four surfaces and the lighting efficiency come from fields of the class. Each
            ' passes through ReplaceComma before it is written.
            XmlTemp.NewChild("superficieUtileACS", ReplaceComma(suACS))
            XmlTemp.NewChild("superficieUtileVentilazione", ReplaceComma(suVentilazione))
            XmlTemp.NewChild("superficieUtileIlluminazione", ReplaceComma(suIlluminazione))
            XmlTemp.NewChild("superficieUtileTrasporto", ReplaceComma(suTrasporto))
            XmlTemp.NewChild("efficienzaIlluminazione", ReplaceComma(etaIlluminazione))
            'Trasporto Energia Elettrica Esportata 

            XmlTemp.NewChild("energiaElettricaEsportata", ReplaceComma(ee_esportata))
            ' Combinato is written as the literal text "True" or "False", not as 1 or 0 like the
            ' other flags in the certificate.
            XmlTemp.NewChild("Combinato", IIf(chkCombinatoER, "True", "False"))


            ' Setting these locals to Nothing only drops the references. The nodes stay in
            ' xmlapez1.
            ape2015 = Nothing
            subaXml = Nothing
            datiCata = Nothing
            ept = Nothing
            dIden = Nothing
            rootXml = Nothing

        End With

    End Sub


End Class
