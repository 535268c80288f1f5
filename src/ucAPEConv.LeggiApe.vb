' Copies a loaded energy-certificate XML tree (the Chilkat Xml held in xmlAPE) into the controls
' of this user control in one pass. LeggiApe reads each value through the path helpers
' XMLValueFromPath and XMLPointerToPath, whose paths name nested elements separated by "|". It
' turns the numbers through LoadNum and LoadBool and sets check boxes, labels, text boxes, combo
' indexes and images section by section. Heating, cooling and hot-water systems become new
' ObservableCollection lists of cImpiantoConv bound to grids, while the other system kinds go into
' fixed rows of controls. The method also reads sibling data from xmlAPE's parent into the su*,
' etaIlluminazione fields and lblDestUso. Option Compare Text makes every string comparison below
' (=, <>, >) ignore case, including tag checks and the lookup-table matches.
Option Compare Text

Imports Chilkat
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows.Media

Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Works top to bottom, in the order of the XML sections, and overwrites controls in place
    ''' rather than rebuilding the form. Many controls are reset before being set, so a missing
    ''' element clears them. Others are written only when their element is found and keep whatever
    ''' they showed before. Any later code that reads lstRiscaldamento, lstRaffrescamento, lstAcs or
    ''' the su* fields sees the values left by the most recent call.
    ''' </summary>
    Private Sub LeggiApe()
        Dim xmlTmp As Xml
        Dim xmlImm As Xml
        Dim xmlImm1 As Xml
        Dim xmlSubs As Xml
        Dim xmlSub As Xml
        Dim xmlAggs As Xml

        Dim garray As String() = Nothing
        Dim gArrayC As String() = Nothing
        Dim gArrayW As String() = Nothing
        Dim gArrayI As String() = Nothing

        Dim dUso As Integer
        Dim i1 As Integer
        Dim xAttributi As String

        Dim npat As Integer

        ' With no tree, or a root without children, the method returns before touching any
        ' control, so the form keeps its previous contents.
        If xmlAPE Is Nothing OrElse xmlAPE.NumChildren = 0 Then Exit Sub
        dUso = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|destinazioneUso"))
        ' Both options are cleared first so that the Select below decides them alone: 0 checks
        ' residential, 1 non-residential, 2 both, and any other value leaves both unchecked.
        optResidenziale.IsChecked = False
        optNonResidenziale.IsChecked = False
        Select Case dUso
            Case 0
                optResidenziale.IsChecked = True
            Case 1
                optNonResidenziale.IsChecked = True
            Case 2
                optResidenziale.IsChecked = True
                optNonResidenziale.IsChecked = True
        End Select
        ' Read from xmlAPE's parent, not xmlAPE, so the Dati_Aggiuntivi element is expected beside
        ' the certificate element under a common parent. The same parent is read again at the end
        ' of the method.
        lblDestUso.Text = XMLValueFromPath(xmlAPE.GetParent(), "Dati_Aggiuntivi|Destinazione_Uso")
        dUso = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|oggettoAttestato"))
        ' Unlike the use options above, the three object options are not cleared first. A value
        ' outside 0 to 2 leaves whichever option was already checked.
        Select Case dUso
            Case 0
                optOggetto1.IsChecked = True
            Case 1
                optOggetto2.IsChecked = True
            Case 2
                optOggetto3.IsChecked = True
        End Select
        txtNumUnita.Text = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|numeroUnitaImmobiliari"))
        dUso = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|motivazione"))
        txtAltro.Text = XMLValueFromPath(xmlAPE, "datiGenerali|descrizioneAltraMotivazione")
        ' Cleared before the lookup, so a certificate without fotoEdificio, or with an empty or
        ' unsavable image, shows no photo rather than the previous one.
        imgFoto.Source = Nothing
        xmlTmp = XMLPointerToPath(xmlAPE, "datiGenerali|datiIdentificativi|fotoEdificio")
        If xmlTmp IsNot Nothing Then
            xmlImm = XMLPointerToPath(xmlTmp, "immagine")
            ' GetTempFileName creates an empty .tmp file, which is removed at once. The image is
            ' written to the same name ending in .jpg, and that file is removed after loading.
            xAttributi = Path.GetTempFileName
            IO.File.Delete(xAttributi)
            xAttributi = xAttributi.Replace(".tmp", ".jpg")
            ' The checks short-circuit left to right, so SaveBinaryContent runs only when the
            ' immagine node exists and has content. With both flags False and no password, Chilkat
            ' decodes the node's content and writes it to the file without unzipping or
            ' decrypting. The image is loaded only if that write reports success.
            If xmlImm IsNot Nothing AndAlso xmlImm.Content <> "" AndAlso xmlImm.SaveBinaryContent(xAttributi, False, False, "") Then
                Dim converter As New ImageSourceConverter
                imgFoto.Source = Nothing
                ' The file is read back as a byte array and handed to ImageSourceConverter, which
                ' builds the image source from the bytes themselves.
                imgFoto.Source = converter.ConvertFrom(IO.File.ReadAllBytes(xAttributi))
            End If
            ' Runs whether or not the save succeeded. File.Delete does not throw when the file
            ' does not exist, so a skipped save needs no separate branch.
            IO.File.Delete(xAttributi)
        End If

        lblRegione.Content = XMLValueFromPath(xmlAPE, "datiExtra|regione")
        lblProvincia.Content = XMLValueFromPath(xmlAPE, "datiExtra|provincia")
        lblComune.Content = XMLValueFromPath(xmlAPE, "datiExtra|comune")
        lblGG.Content = XMLValueFromPath(xmlAPE, "datiExtra|gradiGiorno")
        ' The two reference values go through LoadNum before being shown, while the location
        ' labels above show the raw element text.
        lblEphndlim.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiExtra|ephndLim"))
        lblepglnrif.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiExtra|epglnrRif"))
        txtCAP.Text = XMLValueFromPath(xmlAPE, "datiExtra|CAP")
        txtIndirizzo.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|indirizzo")
        txtPiano.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|piano")
        txtInterno.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|interno")
        ' Coordinates are rounded to six decimals before the implicit conversion to text. For
        ' example, 45.12345678 becomes 45.123457.
        txtLatGis.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|LatitudineGIS")), 6)
        txtLongGIS.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|LongitudineGIS")), 6)
        lblZona.Content = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|zonaClimatica")
        txtAnno.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|annoCostruzione")
        ' The heated surface goes to a label, but the cooled surface on the next line goes to an
        ' editable text box.
        lblSURisc.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata"))
        TxtSuRaff.Text = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|superficieUtileRaffrescata"))
        ' The volume is rounded to a whole number. Math.Round uses round-half-to-even, so 1200.5
        ' shows as 1200 and 1201.5 as 1202.
        txtVolumeRaff.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|volumeLordoRaffrescato")), 0)

        xmlTmp = XMLPointerToPath(xmlAPE, "datiGenerali|datiIdentificativi|catasto")
        ' The upper bound is the child count minus one. When catasto is absent the bound is 0 - 1
        ' = -1 and the loop body never runs. With two children, i1 takes 0 and 1.
        For i1 = 0 To If(xmlTmp Is Nothing, 0, xmlTmp.NumChildren) - 1
            xmlImm = xmlTmp.GetChild(i1)
            ' Only the first three cadastral children have controls: index 0 fills the base
            ' fields, 1 the Cat1 fields and 2 the Cat2 fields. A fourth or later child is visited
            ' but matches no Case.
            Select Case i1
                Case 0
                    txtComune.Text = XMLValueFromPath(xmlImm, "codiceCatastale")
                    ' The tipoCatasto number is used directly as the combo index, so it must fall
                    ' within the combo's item range.
                    cmbTipoCatasto.SelectedIndex = LoadNum(XMLValueFromPath(xmlImm, "tipoCatasto"))
                    txtSezione.Text = XMLValueFromPath(xmlImm, "sezione")
                    txtfoglio.Text = XMLValueFromPath(xmlImm, "foglio")
                    txtParticella.Text = XMLValueFromPath(xmlImm, "particella")
                    xmlSubs = XMLPointerToPath(xmlImm, "subalterni")
                    ' npat counts the children of subalterni in document order, starting from
                    ' FirstChild and moving by NextSibling until none is left.
                    npat = 0
                    If Not xmlSubs Is Nothing Then
                        xmlSub = xmlSubs.FirstChild()
                        While xmlSub IsNot Nothing
                            ' Only the first eight children have text boxes. Later ones still
                            ' advance npat and the walk, but match no Case.
                            Select Case npat
                                Case 0
                                    txtda1.Text = xmlSub.Content
                                Case 1
                                    txtda2.Text = xmlSub.Content
                                Case 2
                                    txtda3.Text = xmlSub.Content
                                Case 3
                                    txtda4.Text = xmlSub.Content
                                Case 4
                                    txtda5.Text = xmlSub.Content
                                Case 5
                                    txtda6.Text = xmlSub.Content
                                Case 6
                                    txtda7.Text = xmlSub.Content
                                Case 7
                                    txtda8.Text = xmlSub.Content
                            End Select
                            npat = npat + 1
                            xmlSub = xmlSub.NextSibling
                        End While
                    End If
                    ' Unlike subalterni, this walk starts at the altriSubalterni element itself
                    ' and follows its next siblings, reading each node's own Content without
                    ' checking its tag.
                    xmlSubs = XMLPointerToPath(xmlImm, "altriSubalterni")
                    If xmlSubs IsNot Nothing Then
                        npat = 0
                        While xmlSubs IsNot Nothing
                            ' Twenty slots: the element found is slot 1, the next sibling slot 2,
                            ' and so on. A twenty-first node or later is walked past without being
                            ' shown.
                            Select Case npat
                                Case 0
                                    txtAltriSub1.Text = xmlSubs.Content
                                Case 1
                                    txtAltriSub2.Text = xmlSubs.Content
                                Case 2
                                    txtAltriSub3.Text = xmlSubs.Content
                                Case 3
                                    txtAltriSub4.Text = xmlSubs.Content
                                Case 4
                                    txtAltriSub5.Text = xmlSubs.Content
                                Case 5
                                    txtAltriSub6.Text = xmlSubs.Content
                                Case 6
                                    txtAltriSub7.Text = xmlSubs.Content
                                Case 7
                                    txtAltriSub8.Text = xmlSubs.Content
                                Case 8
                                    txtAltriSub9.Text = xmlSubs.Content
                                Case 9
                                    txtAltriSub10.Text = xmlSubs.Content
                                Case 10
                                    txtAltriSub11.Text = xmlSubs.Content
                                Case 11
                                    txtAltriSub12.Text = xmlSubs.Content
                                Case 12
                                    txtAltriSub13.Text = xmlSubs.Content
                                Case 13
                                    txtAltriSub14.Text = xmlSubs.Content
                                Case 14
                                    txtAltriSub15.Text = xmlSubs.Content
                                Case 15
                                    txtAltriSub16.Text = xmlSubs.Content
                                Case 16
                                    txtAltriSub17.Text = xmlSubs.Content
                                Case 17
                                    txtAltriSub18.Text = xmlSubs.Content
                                Case 18
                                    txtAltriSub19.Text = xmlSubs.Content
                                Case 19
                                    txtAltriSub20.Text = xmlSubs.Content
                            End Select
                            npat = npat + 1
                            xmlSubs = xmlSubs.NextSibling
                        End While
                    End If
                ' The second cadastral entry fills the Cat1 controls in the same way as the first
                ' and also shows comuneCatastale, which entry 0 does not read.
                Case 1
                    txtComuneCat1.Text = XMLValueFromPath(xmlImm, "codiceCatastale")
                    txtNomeComune1.Text = XMLValueFromPath(xmlImm, "comuneCatastale")
                    cmbTipoCatastoCat1.SelectedIndex = LoadNum(XMLValueFromPath(xmlImm, "tipoCatasto"))
                    txtSezioneCat1.Text = XMLValueFromPath(xmlImm, "sezione")
                    txtfoglioCat1.Text = XMLValueFromPath(xmlImm, "foglio")
                    txtParticellaCat1.Text = XMLValueFromPath(xmlImm, "particella")
                    ' Same eight-slot child walk as for entry 0, writing to the Cat1 boxes.
                    xmlSubs = XMLPointerToPath(xmlImm, "subalterni")
                    npat = 0
                    If Not xmlSubs Is Nothing Then
                        xmlSub = xmlSubs.FirstChild()
                        While xmlSub IsNot Nothing
                            Select Case npat
                                Case 0
                                    txtda1Cat1.Text = xmlSub.Content
                                Case 1
                                    txtda2Cat1.Text = xmlSub.Content
                                Case 2
                                    txtda3Cat1.Text = xmlSub.Content
                                Case 3
                                    txtda4Cat1.Text = xmlSub.Content
                                Case 4
                                    txtda5Cat1.Text = xmlSub.Content
                                Case 5
                                    txtda6Cat1.Text = xmlSub.Content
                                Case 6
                                    txtda7Cat1.Text = xmlSub.Content
                                Case 7
                                    txtda8Cat1.Text = xmlSub.Content
                            End Select
                            npat = npat + 1

                            xmlSub = xmlSub.NextSibling
                        End While
                    End If
                    ' Same twenty-slot sibling walk as for entry 0, starting at this entry's
                    ' altriSubalterni.
                    xmlSubs = XMLPointerToPath(xmlImm, "altriSubalterni")
                    If xmlSubs IsNot Nothing Then
                        npat = 0
                        While xmlSubs IsNot Nothing
                            Select Case npat
                                Case 0
                                    txtAltriSub1Cat1.Text = xmlSubs.Content
                                Case 1
                                    txtAltriSub2Cat1.Text = xmlSubs.Content
                                Case 2
                                    txtAltriSub3Cat1.Text = xmlSubs.Content
                                Case 3
                                    txtAltriSub4Cat1.Text = xmlSubs.Content
                                Case 4
                                    txtAltriSub5Cat1.Text = xmlSubs.Content
                                Case 5
                                    txtAltriSub6Cat1.Text = xmlSubs.Content
                                Case 6
                                    txtAltriSub7Cat1.Text = xmlSubs.Content
                                Case 7
                                    txtAltriSub8Cat1.Text = xmlSubs.Content
                                Case 8
                                    txtAltriSub9Cat1.Text = xmlSubs.Content
                                Case 9
                                    txtAltriSub10Cat1.Text = xmlSubs.Content
                                Case 10
                                    txtAltriSub11Cat1.Text = xmlSubs.Content
                                Case 11
                                    txtAltriSub12Cat1.Text = xmlSubs.Content
                                Case 12
                                    txtAltriSub13Cat1.Text = xmlSubs.Content
                                Case 13
                                    txtAltriSub14Cat1.Text = xmlSubs.Content
                                Case 14
                                    txtAltriSub15Cat1.Text = xmlSubs.Content
                                Case 15
                                    txtAltriSub16Cat1.Text = xmlSubs.Content
                                Case 16
                                    txtAltriSub17Cat1.Text = xmlSubs.Content
                                Case 17
                                    txtAltriSub18Cat1.Text = xmlSubs.Content
                                Case 18
                                    txtAltriSub19Cat1.Text = xmlSubs.Content
                                Case 19
                                    txtAltriSub20Cat1.Text = xmlSubs.Content
                            End Select
                            npat = npat + 1
                            xmlSubs = xmlSubs.NextSibling
                        End While
                    End If
                ' The third cadastral entry mirrors entry 1 field for field, writing to the Cat2
                ' controls.
                Case 2
                    txtComuneCat2.Text = XMLValueFromPath(xmlImm, "codiceCatastale")
                    txtNomeComune2.Text = XMLValueFromPath(xmlImm, "comuneCatastale")
                    cmbTipoCatastoCat2.SelectedIndex = LoadNum(XMLValueFromPath(xmlImm, "tipoCatasto"))
                    txtSezioneCat2.Text = XMLValueFromPath(xmlImm, "sezione")
                    txtfoglioCat2.Text = XMLValueFromPath(xmlImm, "foglio")
                    txtParticellaCat2.Text = XMLValueFromPath(xmlImm, "particella")
                    xmlSubs = XMLPointerToPath(xmlImm, "subalterni")
                    npat = 0
                    If Not xmlSubs Is Nothing Then
                        xmlSub = xmlSubs.FirstChild()
                        While xmlSub IsNot Nothing
                            Select Case npat
                                Case 0
                                    txtda1Cat2.Text = xmlSub.Content
                                Case 1
                                    txtda2Cat2.Text = xmlSub.Content
                                Case 2
                                    txtda3Cat2.Text = xmlSub.Content
                                Case 3
                                    txtda4Cat2.Text = xmlSub.Content
                                Case 4
                                    txtda5Cat2.Text = xmlSub.Content
                                Case 5
                                    txtda6Cat2.Text = xmlSub.Content
                                Case 6
                                    txtda7Cat2.Text = xmlSub.Content
                                Case 7
                                    txtda8Cat2.Text = xmlSub.Content
                            End Select
                            npat = npat + 1
                            xmlSub = xmlSub.NextSibling
                        End While
                    End If
                    xmlSubs = XMLPointerToPath(xmlImm, "altriSubalterni")
                    If xmlSubs IsNot Nothing Then
                        npat = 0
                        While xmlSubs IsNot Nothing
                            Select Case npat
                                Case 0
                                    txtAltriSub1Cat2.Text = xmlSubs.Content
                                Case 1
                                    txtAltriSub2Cat2.Text = xmlSubs.Content
                                Case 2
                                    txtAltriSub3Cat2.Text = xmlSubs.Content
                                Case 3
                                    txtAltriSub4Cat2.Text = xmlSubs.Content
                                Case 4
                                    txtAltriSub5Cat2.Text = xmlSubs.Content
                                Case 5
                                    txtAltriSub6Cat2.Text = xmlSubs.Content
                                Case 6
                                    txtAltriSub7Cat2.Text = xmlSubs.Content
                                Case 7
                                    txtAltriSub8Cat2.Text = xmlSubs.Content
                                Case 8
                                    txtAltriSub9Cat2.Text = xmlSubs.Content
                                Case 9
                                    txtAltriSub10Cat2.Text = xmlSubs.Content
                                Case 10
                                    txtAltriSub11Cat2.Text = xmlSubs.Content
                                Case 11
                                    txtAltriSub12Cat2.Text = xmlSubs.Content
                                Case 12
                                    txtAltriSub13Cat2.Text = xmlSubs.Content
                                Case 13
                                    txtAltriSub14Cat2.Text = xmlSubs.Content
                                Case 14
                                    txtAltriSub15Cat2.Text = xmlSubs.Content
                                Case 15
                                    txtAltriSub16Cat2.Text = xmlSubs.Content
                                Case 16
                                    txtAltriSub17Cat2.Text = xmlSubs.Content
                                Case 17
                                    txtAltriSub18Cat2.Text = xmlSubs.Content
                                Case 18
                                    txtAltriSub19Cat2.Text = xmlSubs.Content
                                Case 19
                                    txtAltriSub20Cat2.Text = xmlSubs.Content
                            End Select
                            npat = npat + 1
                            xmlSubs = xmlSubs.NextSibling
                        End While
                    End If
            End Select
        Next

        ' Each present-service flag is converted by LoadBool and assigned straight to IsChecked.
        chk1Risc.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneInvernale"))
        chk2Raff.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneEstiva"))
        chk3Vent.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|ventilazioneMeccanica"))
        chk4Acs.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|produzioneAcquaCaldaSanitaria"))
        chk5Ill.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|illuminazione"))
        chk6Trasp.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|trasportoPersoneCose"))

        ' All six cover images are made visible first. The Select below then hides at most one per
        ' season, which reveals the matching level.
        imgBlknInv1.Visibility = Windows.Visibility.Visible
        imgBlknInv2.Visibility = Windows.Visibility.Visible
        imgBlknInv3.Visibility = Windows.Visibility.Visible
        imgBlknEst1.Visibility = Windows.Visibility.Visible
        imgBlknEst2.Visibility = Windows.Visibility.Visible
        imgBlknEst3.Visibility = Windows.Visibility.Visible
        ' Example: inverno = 1 hides imgBlknInv2 and leaves imgBlknInv1 and imgBlknInv3 visible. A
        ' value outside 0 to 2 hides none.
        dUso = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaFabbricato|inverno"))
        Select Case dUso
            Case 0
                imgBlknInv1.Visibility = Windows.Visibility.Hidden
            Case 1
                imgBlknInv2.Visibility = Windows.Visibility.Hidden
            Case 2
                imgBlknInv3.Visibility = Windows.Visibility.Hidden
        End Select
        ' Summer uses the same scheme with the Est images.
        dUso = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaFabbricato|estate"))
        Select Case dUso
            Case 0
                imgBlknEst1.Visibility = Windows.Visibility.Hidden
            Case 1
                imgBlknEst2.Visibility = Windows.Visibility.Hidden
            Case 2
                imgBlknEst3.Visibility = Windows.Visibility.Hidden
        End Select
        dUso = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaGlobale|edificioEnergiaQuasiZero"))
        ' txtZero is marked only when the flag is 1. Any other value clears it.
        If dUso = 1 Then
            txtZero.Text = "X"
        Else
            txtZero.Text = ""
        End If
        ' The class is shown as the raw text of classeEnergetica, while the index on the next line
        ' goes through LoadNum.
        txtClasse.Text = XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaGlobale|classificazione|classeEnergetica")
        txtEpgl.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaGlobale|classificazione|epglnren"))


        ' garraycombustibili supplies the element name for each fuel slot. The slot is treated as
        ' used exactly when that element exists, and then its consumption and unit index are
        ' shown.
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(0)) Is Nothing Then
            chkFonti1.IsChecked = True
            lblFonti1.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(0) & "|consumoAnnuo"))
            ' Like consumoAnnuo, consumoAnnuoUM is passed through LoadNum before becoming the index.
            cmbFontiUm1.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(0) & "|consumoAnnuoUM"))
        Else
            ' When the fuel element is missing, the row is fully reset: unchecked, empty value, no
            ' unit selected. A previous certificate therefore leaves nothing behind.
            chkFonti1.IsChecked = False
            lblFonti1.Content = ""
            cmbFontiUm1.SelectedIndex = -1
        End If
        ' Slots 1 to 12 repeat the slot 0 pattern, each with its own numbered check box, label and
        ' unit combo, indexed by garraycombustibili(1) to garraycombustibili(12).
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(1)) Is Nothing Then
            chkFonti2.IsChecked = True
            lblFonti2.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(1) & "|consumoAnnuo"))
            cmbFontiUm2.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(1) & "|consumoAnnuoUM"))
        Else
            chkFonti2.IsChecked = False
            lblFonti2.Content = ""
            cmbFontiUm2.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(2)) Is Nothing Then
            chkFonti3.IsChecked = True
            lblFonti3.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(2) & "|consumoAnnuo"))
            cmbFontiUm3.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(2) & "|consumoAnnuoUM"))
        Else
            chkFonti3.IsChecked = False
            lblFonti3.Content = ""
            cmbFontiUm3.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(3)) Is Nothing Then
            chkFonti4.IsChecked = True
            lblFonti4.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(3) & "|consumoAnnuo"))
            cmbFontiUm4.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(3) & "|consumoAnnuoUM"))
        Else
            chkFonti4.IsChecked = False
            lblFonti4.Content = ""
            cmbFontiUm4.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(4)) Is Nothing Then
            chkFonti5.IsChecked = True
            lblFonti5.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(4) & "|consumoAnnuo"))
            cmbFontiUm5.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(4) & "|consumoAnnuoUM"))
        Else
            chkFonti5.IsChecked = False
            lblFonti5.Content = ""
            cmbFontiUm5.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(5)) Is Nothing Then
            chkFonti6.IsChecked = True
            lblFonti6.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(5) & "|consumoAnnuo"))
            cmbFontiUm6.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(5) & "|consumoAnnuoUM"))
        Else
            chkFonti6.IsChecked = False
            lblFonti6.Content = ""
            cmbFontiUm6.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(6)) Is Nothing Then
            chkFonti7.IsChecked = True
            lblFonti7.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(6) & "|consumoAnnuo"))
            cmbFontiUm7.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(6) & "|consumoAnnuoUM"))
        Else
            chkFonti7.IsChecked = False
            lblFonti7.Content = ""
            cmbFontiUm7.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(7)) Is Nothing Then
            chkFonti8.IsChecked = True
            lblFonti8.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(7) & "|consumoAnnuo"))
            cmbFontiUm8.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(7) & "|consumoAnnuoUM"))
        Else
            chkFonti8.IsChecked = False
            lblFonti8.Content = ""
            cmbFontiUm8.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(8)) Is Nothing Then
            chkFonti9.IsChecked = True
            lblFonti9.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(8) & "|consumoAnnuo"))
            cmbFontiUm9.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(8) & "|consumoAnnuoUM"))
        Else
            chkFonti9.IsChecked = False
            lblFonti9.Content = ""
            cmbFontiUm9.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(9)) Is Nothing Then
            chkFonti10.IsChecked = True
            lblFonti10.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(9) & "|consumoAnnuo"))
            cmbFontiUm10.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(9) & "|consumoAnnuoUM"))
        Else
            chkFonti10.IsChecked = False
            lblFonti10.Content = ""
            cmbFontiUm10.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(10)) Is Nothing Then
            chkFonti11.IsChecked = True
            lblFonti11.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(10) & "|consumoAnnuo"))
            cmbFontiUm11.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(10) & "|consumoAnnuoUM"))
        Else
            chkFonti11.IsChecked = False
            lblFonti11.Content = ""
            cmbFontiUm11.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(11)) Is Nothing Then
            chkFonti12.IsChecked = True
            lblFonti12.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(11) & "|consumoAnnuo"))
            cmbFontiUm12.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(11) & "|consumoAnnuoUM"))
        Else
            chkFonti12.IsChecked = False
            lblFonti12.Content = ""
            cmbFontiUm12.SelectedIndex = -1
        End If
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(12)) Is Nothing Then
            chkFonti13.IsChecked = True
            lblFonti13.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(12) & "|consumoAnnuo"))
            cmbFontiUm13.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(12) & "|consumoAnnuoUM"))
        Else
            chkFonti13.IsChecked = False
            lblFonti13.Content = ""
            cmbFontiUm13.SelectedIndex = -1
        End If
        ' The free-text source goes into the item lists of three combos rather than a selection.
        ' The lists are cleared first, then enabled and filled, or disabled in the Else branch.
        cmbFontiAltro.Items.Clear()
        cmbFontiVal.Items.Clear()
        cmbFontiUmAltro.Items.Clear()
        ' Slot 13 uses the last name read from garraycombustibili. It shows its description and
        ' unit as free text items instead of selecting an index.
        If Not XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13)) Is Nothing Then
            chkFonti14.IsChecked = True
            cmbFontiAltro.IsEnabled = True
            cmbFontiVal.IsEnabled = True
            cmbFontiUmAltro.IsEnabled = True
            cmbFontiAltro.Items.Add(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13) & "|descrizioneFonteEnergetica"))
            ' Only the consumption value goes through LoadNum. The description and the unit are
            ' added as raw strings.
            cmbFontiVal.Items.Add(LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13) & "|consumoAnnuo")))
            cmbFontiUmAltro.Items.Add(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13) & "|consumoAnnuoUM"))
        Else
            chkFonti14.IsChecked = False
            cmbFontiAltro.IsEnabled = False
            cmbFontiVal.IsEnabled = False
            cmbFontiUmAltro.IsEnabled = False
            ' The item lists were already cleared above, so these assignments only make sure no
            ' selection remains.
            cmbFontiAltro.SelectedIndex = -1
            cmbFontiVal.SelectedIndex = -1
            cmbFontiUmAltro.SelectedIndex = -1
        End If

        ' The two global indices come from prestazioneImpianti, a different element from the
        ' epglnren read earlier under prestazioneGlobale.
        txtEpglnren.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|epglnren"))
        txtEpglren.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|epglren"))


        'interventi
        xmlTmp = XMLPointerToPath(xmlAPE, "raccomandazioni|interventoRaccomandato")
        ' The recommendations element is looked up first, and the exported energy is read relative
        ' to it and rounded to a whole number.
        lblEnEspo.Content = Math.Round(LoadNum(XMLValueFromPath(xmlTmp, "datiEnergetici|energiaEsportata")), 0)
        ' The carrier label depends on the rounded value read back from lblEnEspo. For example,
        ' 0.4 rounds to 0 and leaves the label empty, while 3.6 becomes 4 and shows "Energia
        ' elettrica".
        lblVettoreEspo.Content = IIf(LoadNum(lblEnEspo.Content) > 0, "Energia elettrica", "")

        ' The building geometry is rounded to different precisions: volume to units, dispersing
        ' surface to two decimals and the surface-to-volume ratio to four, so 0.456789 shows as
        ' 0.4568.
        lblVolume.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|volumeRiscaldato")), 0)
        lblSd.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|superficieDisperdente")), 2)
        lblSV.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|rapportoSV")), 4)

        ' The carrier combos of rows 6 to 12 are reset here because the sections below set them
        ' only when an impianto element is found. Without this, an absent section would keep the
        ' previous certificate's carrier.
        cmbVettore6.SelectedIndex = -1
        cmbVettore7.SelectedIndex = -1
        cmbVettore8.SelectedIndex = -1
        cmbVettore9.SelectedIndex = -1
        cmbVettore10.SelectedIndex = -1
        cmbVettore11.SelectedIndex = -1
        cmbVettore12.SelectedIndex = -1

        ' Four lookup tables come from cImpiantoConv: one service list per heating, cooling and
        ' hot-water section, plus a shared plant-description list. Text from the XML is turned
        ' into an index by its position in these arrays.
        garray = cImpiantoConv.GetServizioH()
        gArrayC = cImpiantoConv.GetServizioC()
        gArrayW = cImpiantoConv.GetServizioW()
        gArrayI = cImpiantoConv.GetImpianto()

        ' focusChanged and textValue are reset before the grids receive new item sources below.
        focusChanged = False
        textValue = ""
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|climatizzazioneInvernale|impianto")
        ' Each call creates a new collection, so the grid bound below never mixes rows from an
        ' earlier certificate.
        lstRiscaldamento = New ObservableCollection(Of cImpiantoConv)
        If Not xmlTmp Is Nothing Then
            While xmlTmp IsNot Nothing
                ' XMLPointerToPath returns the first impianto element, and the walk continues
                ' through all of its siblings. The tag check skips siblings with other tags, such
                ' as prestazione. Under Option Compare Text it ignores case.
                If xmlTmp.Tag = "impianto" Then
                    Dim gImpiantoConv As New cImpiantoConv
                    Dim Tipo_Imp As String
                    Dim Tipo_Des As String
                    Dim iTipo_Imp As Integer
                    Dim iTipo_Des As Integer
                    Tipo_Imp = XMLValueFromPath(xmlTmp, "Tipo_Impianto")
                    Tipo_Des = XMLValueFromPath(xmlTmp, "descrizioneImpianto")
                    iTipo_Imp = 0
                    iTipo_Des = 0
                    ' Linear search for the first array entry equal to Tipo_Impianto, ignoring
                    ' case. When nothing matches, iTipo_Imp stays 0, so an unknown type shows as
                    ' the first table entry rather than failing.
                    For i1 = 0 To garray.Count - 1
                        If Tipo_Imp = garray(i1) Then
                            iTipo_Imp = i1
                            Exit For
                        End If
                    Next
                    ' The description is matched the same way against the shared gArrayI table,
                    ' again falling back to index 0.
                    For i1 = 0 To gArrayI.Count - 1
                        If Tipo_Des = gArrayI(i1) Then
                            iTipo_Des = i1
                            Exit For
                        End If
                    Next
                    gImpiantoConv.ServizioHID = iTipo_Imp
                    gImpiantoConv.ImpiantoID = iTipo_Des
                    gImpiantoConv.Anno = LoadNum(XMLValueFromPath(xmlTmp, "annoInstallazione"))
                    gImpiantoConv.Catasto = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                    ' The vettore number is stored one higher than in the XML, so vettore 0
                    ' becomes VettoreID 1. The fixed-row carrier combos further down take the raw
                    ' value instead.
                    gImpiantoConv.VettoreID = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore")) + 1
                    gImpiantoConv.PotNom = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                    lstRiscaldamento.Add(gImpiantoConv)
                End If
                xmlTmp = xmlTmp.NextSibling()
            End While
        End If
        ' Only the heating performance values are rounded, to two decimals. The cooling, hot-water
        ' and other sections show LoadNum's result unrounded.
        lblEPRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneInvernale|prestazione|epren")), 2)
        lblEPnRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneInvernale|prestazione|epnren")), 2)

        ' The grid is bound only after the collection is filled, so it displays the whole list
        ' when it takes the new source.
        grdRiscaldamento.ItemsSource = lstRiscaldamento

        ' Cooling repeats the heating walk but matches Tipo_Impianto against gArrayC and stores
        ' the index in ServizioCID.
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|climatizzazioneEstiva|impianto")
        lstRaffrescamento = New ObservableCollection(Of cImpiantoConv)
        If Not xmlTmp Is Nothing Then
            While xmlTmp IsNot Nothing
                If xmlTmp.Tag = "impianto" Then
                    Dim gImpiantoConv As New cImpiantoConv
                    Dim Tipo_Imp As String
                    Dim Tipo_Des As String
                    Dim iTipo_Imp As Integer
                    Dim iTipo_Des As Integer
                    Tipo_Imp = XMLValueFromPath(xmlTmp, "Tipo_Impianto")
                    Tipo_Des = XMLValueFromPath(xmlTmp, "descrizioneImpianto")
                    iTipo_Imp = 0
                    iTipo_Des = 0
                    For i1 = 0 To gArrayC.Count - 1
                        If Tipo_Imp = gArrayC(i1) Then
                            iTipo_Imp = i1
                            Exit For
                        End If
                    Next
                    For i1 = 0 To gArrayI.Count - 1
                        If Tipo_Des = gArrayI(i1) Then
                            iTipo_Des = i1
                            Exit For
                        End If
                    Next
                    gImpiantoConv.ServizioCID = iTipo_Imp
                    gImpiantoConv.ImpiantoID = iTipo_Des
                    gImpiantoConv.Anno = LoadNum(XMLValueFromPath(xmlTmp, "annoInstallazione"))
                    gImpiantoConv.Catasto = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                    gImpiantoConv.VettoreID = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore")) + 1
                    gImpiantoConv.PotNom = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                    lstRaffrescamento.Add(gImpiantoConv)
                End If
                xmlTmp = xmlTmp.NextSibling()
            End While
        End If
        lblEPRenC.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneEstiva|prestazione|epren"))
        lblEPnRenC.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneEstiva|prestazione|epnren"))

        grdRaffrescamento.ItemsSource = lstRaffrescamento

        ' Hot water repeats the walk with gArrayW and stores the index in ServizioWID.
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|produzioneACS|impianto")
        lstAcs = New ObservableCollection(Of cImpiantoConv)
        If Not xmlTmp Is Nothing Then
            While xmlTmp IsNot Nothing
                If xmlTmp.Tag = "impianto" Then
                    Dim gImpiantoConv As New cImpiantoConv
                    Dim Tipo_Imp As String
                    Dim Tipo_Des As String
                    Dim iTipo_Imp As Integer
                    Dim iTipo_Des As Integer
                    Tipo_Imp = XMLValueFromPath(xmlTmp, "Tipo_Impianto")
                    Tipo_Des = XMLValueFromPath(xmlTmp, "descrizioneImpianto")
                    iTipo_Imp = 0
                    iTipo_Des = 0
                    For i1 = 0 To gArrayW.Count - 1
                        If Tipo_Imp = gArrayW(i1) Then
                            iTipo_Imp = i1
                            Exit For
                        End If
                    Next
                    For i1 = 0 To gArrayI.Count - 1
                        If Tipo_Des = gArrayI(i1) Then
                            iTipo_Des = i1
                            Exit For
                        End If
                    Next
                    gImpiantoConv.ServizioWID = iTipo_Imp
                    gImpiantoConv.ImpiantoID = iTipo_Des
                    gImpiantoConv.Anno = LoadNum(XMLValueFromPath(xmlTmp, "annoInstallazione"))
                    gImpiantoConv.Catasto = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                    gImpiantoConv.VettoreID = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore")) + 1
                    gImpiantoConv.PotNom = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                    lstAcs.Add(gImpiantoConv)
                End If
                xmlTmp = xmlTmp.NextSibling()
            End While
        End If
        lblEpRenW.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|produzioneACS|prestazione|epren"))
        lblEPnRenW.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|produzioneACS|prestazione|epnren"))

        grdAcs.ItemsSource = lstAcs

        'impiantiCombinati
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|impiantiCombinati|impianto")
        If Not xmlTmp Is Nothing Then
            ' All combined plants write to the same row 6 controls, so when several impianto
            ' elements exist, the last one's values are the ones shown.
            i1 = 5
            While xmlTmp IsNot Nothing
                If xmlTmp.Tag = "impianto" Then
                    cmbTipoImp6.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "tipoImpianto"))
                    txtAnnoInst6.Text = XMLValueFromPath(xmlTmp, "annoInstallazione")
                    txtCatasto6.Text = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                    ' Here the vettore number becomes the combo index unchanged, unlike VettoreID
                    ' in the grid rows.
                    cmbVettore6.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom6.Text = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                End If
                xmlTmp = xmlTmp.NextSibling()
                i1 = i1 + 1
            End While
        End If
        'produzioneFontiRinnovabili
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|produzioneFontiRinnovabili|impianto")
        If Not xmlTmp Is Nothing Then
            ' Renewable plants map to two rows by counter: the first sibling to row 7 and the
            ' second to row 8. Any later sibling has no Case and is skipped.
            i1 = 6
            While xmlTmp IsNot Nothing
                If xmlTmp.Tag = "impianto" Then
                    Select Case i1
                        Case 6
                            cmbTipoImp7.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "tipoImpianto"))
                            txtAnnoInst7.Text = XMLValueFromPath(xmlTmp, "annoInstallazione")
                            txtCatasto7.Text = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore7.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom7.Text = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                        Case 7
                            cmbTipoImp8.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "tipoImpianto"))
                            txtAnnoInst8.Text = XMLValueFromPath(xmlTmp, "annoInstallazione")
                            txtCatasto8.Text = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore8.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom8.Text = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                    End Select
                End If
                xmlTmp = xmlTmp.NextSibling()
                ' The counter advances for every sibling, tagged impianto or not. A non-impianto
                ' sibling between two plants therefore uses up a row position.
                i1 = i1 + 1
            End While
        End If
        'ventilazioneMeccanica
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|ventilazioneMeccanica|impianto")
        If Not xmlTmp Is Nothing Then
            i1 = 8
            ' Ventilation plants are shown only when APECV is set. Each one overwrites row 9, so
            ' the last impianto wins.
            If APECV Then
                While xmlTmp IsNot Nothing
                    If xmlTmp.Tag = "impianto" Then
                        cmbTipoImp9.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "tipoImpianto"))
                        txtAnnoInst9.Text = XMLValueFromPath(xmlTmp, "annoInstallazione")
                        txtCatasto9.Text = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                        cmbVettore9.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore"))
                        txtPotNom9.Text = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                    End If
                    xmlTmp = xmlTmp.NextSibling()
                End While
            End If
        End If
        ' The performance labels are filled whether or not APECV allowed the plant rows.
        lblEpRenVent.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|ventilazioneMeccanica|prestazione|epren"))
        lblEPnRenVent.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|ventilazioneMeccanica|prestazione|epnren"))
        'illuminazione
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|illuminazione|impianto")
        If Not xmlTmp Is Nothing Then
            i1 = 9
            ' Lighting follows the same rule as ventilation, gated by APECL, with the last
            ' impianto in row 10.
            If APECL Then
                While xmlTmp IsNot Nothing
                    If xmlTmp.Tag = "impianto" Then
                        cmbTipoImp10.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "tipoImpianto"))
                        txtAnnoInst10.Text = XMLValueFromPath(xmlTmp, "annoInstallazione")
                        txtCatasto10.Text = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                        cmbVettore10.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore"))
                        txtPotNom10.Text = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                    End If
                    xmlTmp = xmlTmp.NextSibling()
                End While
            End If
        End If
        lblEpRenIll.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|illuminazione|prestazione|epren"))
        lblEPnRenIll.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|illuminazione|prestazione|epnren"))
        'trasporto
        xmlTmp = XMLPointerToPath(xmlAPE, "datiImpianti|trasportoPersoneCose|impianto")
        If Not xmlTmp Is Nothing Then
            i1 = 10
            ' Transport plants are gated by APECT. As with the renewables, a counter that advances
            ' for every sibling chooses row 11 or 12.
            If APECT Then
                While xmlTmp IsNot Nothing
                    If xmlTmp.Tag = "impianto" Then
                        Select Case i1
                            Case 10
                                cmbTipoImp11.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "tipoImpianto"))
                                txtAnnoInst11.Text = XMLValueFromPath(xmlTmp, "annoInstallazione")
                                txtCatasto11.Text = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                                cmbVettore11.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore"))
                                txtPotNom11.Text = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                            Case 11
                                cmbTipoImp12.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "tipoImpianto"))
                                txtAnnoInst12.Text = XMLValueFromPath(xmlTmp, "annoInstallazione")
                                txtCatasto12.Text = XMLValueFromPath(xmlTmp, "codiceCatastoRegionaleImpiantiTermici")
                                cmbVettore12.SelectedIndex = LoadNum(XMLValueFromPath(xmlTmp, "vettoriEnergeticiUtilizzati|vettore"))
                                txtPotNom12.Text = LoadNum(XMLValueFromPath(xmlTmp, "potenzaNominale"))
                        End Select
                    End If
                    xmlTmp = xmlTmp.NextSibling()
                    i1 = i1 + 1
                End While
            End If
        End If
        lblEPRenT.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|trasportoPersoneCose|prestazione|epren"))
        lblEPnRenT.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|trasportoPersoneCose|prestazione|epnren"))


        'Soggetto certificatore
        chkEnte.IsChecked = False
        chkTecnico.IsChecked = False
        chksocieta.IsChecked = False
        npat = -1
        npat = LoadNum(XMLValueFromPath(xmlAPE, "soggettoCertificatore|tipoSoggettoCertificatore"))
        Select Case npat
            Case 0
                chkEnte.IsChecked = True
            Case 1
                chkTecnico.IsChecked = True
            Case 2
                chksocieta.IsChecked = True
        End Select

        ' The certifier's details are copied as raw text, with no conversion.
        lblNome.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|nome")
        lblCognome.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|cognome")
        lblDenominazione.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|denominazione")
        lblIndirizzo.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|indirizzo")
        lblEmail.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|email")
        lbltelefono.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|telefono")
        lblTitolo.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|titolo")
        lblOrdine.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|ordineIscrizione")
        lblInfoagg.Text = XMLValueFromPath(xmlAPE, "soggettoCertificatore|informazioniAggiuntive")

        'ulteriori informazioni
        cmbSopralluoghi.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlAPE, "sopralluogoObbligatorio")) = 0, 1, 0)
        xAttributi = XMLValueFromPath(xmlAPE, "datiExtra|dataSopralluogo")
        ' Under text comparison, any non-empty string sorts after "", so this means the element
        ' has text. When it is empty, txtDataSopral keeps what it showed before.
        If xAttributi > "" Then
            ' CDate parses the same string three times, using the current culture. Day, month and
            ' year are passed to AllineaCodice with widths 2, 2 and 4 and joined with "/". A
            ' non-empty string that CDate cannot parse raises an InvalidCastException.
            txtDataSopral.Text = mFunctionCalc1.AllineaCodice(Day(CDate(xAttributi)), 2) & "/" & mFunctionCalc1.AllineaCodice(Month(CDate(xAttributi)), 2) & "/" & mFunctionCalc1.AllineaCodice(Year(CDate(xAttributi)), 4)
        End If

        'software
        cmbSoftware.SelectedIndex = 0
        cmbSemplificato.SelectedIndex = 1

        'data
        xAttributi = XMLValueFromPath(xmlAPE, "dataEmissione")
        ' The emission date follows the same non-empty check and day/month/year assembly as the
        ' inspection date.
        If xAttributi > "" Then
            txtData.Text = mFunctionCalc1.AllineaCodice(Day(CDate(xAttributi)), 2) & "/" & mFunctionCalc1.AllineaCodice(Month(CDate(xAttributi)), 2) & "/" & mFunctionCalc1.AllineaCodice(Year(CDate(xAttributi)), 4)
        End If
        txtCodice.Text = XMLValueFromPath(xmlAPE, "datiAttestato|codiceIdentificativo")


        ' These fields are read from Dati_Aggiuntivi under xmlAPE's parent and kept on the
        ' control, outside the UI, for later use by other members of the class.
        suACS = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileACS"))
        suVentilazione = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileVentilazione"))
        suIlluminazione = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileIlluminazione"))
        suTrasporto = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileTrasporto"))
        etaIlluminazione = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|efficienzaIlluminazione"))
        ' The node references are dropped at the end, so none of them outlives the call.
        xmlTmp = Nothing
        xmlSub = Nothing
        xmlImm = Nothing
        xmlImm1 = Nothing
        xmlSubs = Nothing
        xmlAggs = Nothing
    End Sub

End Class
