Option Compare Text

Imports C1.WPF
Imports System.Windows.Media

Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Fills every control on the screen from the certificate node xmlAPE. Some additional values
    ''' are read from the Dati_Aggiuntivi element under xmlAPE's parent. A control whose element is
    ''' absent usually keeps what it already held, unless a step below resets it first.
    ''' </summary>
    Private Sub LeggiApe()

        ' Returning here leaves every control as the previous load left it, including the photo,
        ' the option groups and the fields that later steps reset before filling. An empty
        ' certificate node therefore still shows the last building's data.
        If xmlAPE Is Nothing OrElse xmlAPE.NumChildren = 0 Then Exit Sub

        ' These Chilkat references are reused from section to section. xmlOut walks the current
        ' run of sibling nodes, xmlOut1 holds the photo element or one catasto child, xmlOut2
        ' holds an image, subalterni or altriSubalterni node, and xmlOutChild holds one subalterni
        ' entry.
        Dim xmlOut As Chilkat.Xml, xmlOut1 As Chilkat.Xml, xmlOut2 As Chilkat.Xml, xmlOut3 As Chilkat.Xml, xmlOutChild As Chilkat.Xml, pathfile As String
        ' i and j are walk positions that also choose which row of controls is filled. esiste and
        ' intval hold the number just read, ahead of a Select or a bound check. valore holds date
        ' text.
        Dim i As Integer, j As Integer, esiste As Integer, intval As Integer, valore As String, xmlpath As String

        ' Only 0 selects residential. Any other value, including one LoadNum gives for a missing
        ' element, selects non-residential.
        esiste = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|destinazioneUso"))
        If esiste = 0 Then
            optResidenziale.IsChecked = True
        Else
            optNonResidenziale.IsChecked = True
        End If
        ' This value comes from Dati_Aggiuntivi, which sits under the parent of xmlAPE, not inside
        ' the certificate node.
        lblDestUso.Text = XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|Destinazione_Uso")

        ' The number is shown as read, with no lookup into a description list.
        lblDestUsoIndex.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|classificazioneDPR412"))

        ' intval is reused for every small coded value below. Each use reads it right after it is
        ' assigned, so no value carries over from one section to the next.
        intval = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|oggettoAttestato"))
        ' A value outside 0 to 2 changes no option, so the previous choice stays checked.
        Select Case intval
            Case 0
                optOggetto1.IsChecked = True
            Case 1
                optOggetto2.IsChecked = True
            Case 2
                optOggetto3.IsChecked = True
        End Select

        ' The value reaches the box through LoadNum and Visual Basic's implicit conversion, so the
        ' box shows LoadNum's result as text, not the element's raw characters. The same holds
        ' wherever a LoadNum result is put into Text or Content below.
        txtNumUnita.Text = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|numeroUnitaImmobiliari"))

        ' The six codes, 0 to 5, map one to one onto the six motivation options in order.
        intval = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|motivazione"))
        ' A value outside 0 to 5 changes no option and leaves txtAltro as it was.
        Select Case intval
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
                ' The free-text reason is read only for the sixth choice. For the others, txtAltro
                ' is left untouched.
                txtAltro.Text = XMLValueFromPath(xmlAPE, "datiGenerali|descrizioneAltraMotivazione")
        End Select

        ' The ownership code is used directly as the list position, so the items in cmbProprieta
        ' must be ordered by the stored codes. No range check is made here.
        cmbProprieta.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "datiExtra|proprietaEdificio"))

        ' Cleared first so a certificate without a photo does not keep showing the previous
        ' building's image.
        imgFoto.Source = Nothing
        ' The photo sits under datiIdentificativi. If that element is missing, the image cleared
        ' just above stays empty and no temp file is touched.
        xmlOut1 = XMLPointerToPath(xmlAPE, "datiGenerali|datiIdentificativi|fotoEdificio")
        If xmlOut1 IsNot Nothing Then
            ' The picture data is read from the immagine child, not from fotoEdificio itself.
            xmlOut2 = XMLPointerToPath(xmlOut1, "immagine")
            ' GetTempFileName creates an empty .tmp file, which is removed at once. Only the name
            ' with the .jpg extension is written below, and that file is removed after loading.
            pathfile = System.IO.Path.GetTempFileName()
            System.IO.File.Delete(pathfile)
            ' For example, a temp name such as tmp3F2A.tmp becomes tmp3F2A.jpg in the same temp
            ' folder. That file does not exist yet, and SaveBinaryContent creates it.
            pathfile = pathfile.Replace(".tmp", ".jpg")
            ' An empty immagine element writes no file, and the photo stays blank.
            If xmlOut2 IsNot Nothing AndAlso Not xmlOut2.Content = "" Then
                ' Chilkat decodes the element's Base64 content and writes the bytes to the file,
                ' with no unzip and no decryption. The image is only loaded when the write reports
                ' success.
                If (xmlOut2.SaveBinaryContent(pathfile, False, False, "") = True) Then
                    Dim imageSrouceConverter = New ImageSourceConverter()
                    imgFoto.Source = Nothing
                    ' ReadAllBytes opens the temp file, reads it whole into memory and closes it
                    ' before the conversion. This lets the delete that follows remove the file
                    ' even though the image is still shown.
                    imgFoto.Source = imageSrouceConverter.ConvertFrom(System.IO.File.ReadAllBytes(pathfile))
                End If
            End If
            ' This runs after both Ifs, so the temp name is removed whether the write succeeded,
            ' failed or was never tried. File.Delete does nothing when no file exists at the path.
            System.IO.File.Delete(pathfile)
        End If

        ' Region, province and town go to labels as raw text, while the two limit values below
        ' pass through LoadNum first.
        lblRegione.Content = XMLValueFromPath(xmlAPE, "datiExtra|regione")
        lblProvincia.Content = XMLValueFromPath(xmlAPE, "datiExtra|provincia")
        lblComune.Content = XMLValueFromPath(xmlAPE, "datiExtra|comune")
        ' Degree-days are kept as the element's text and are not passed through LoadNum.
        lblGG.Content = XMLValueFromPath(xmlAPE, "datiExtra|gradiGiorno")
        ' ephndLim and epglnrRif are shown as LoadNum returns them, with no rounding.
        lblEphndlim.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiExtra|ephndLim"))
        lblepglnrif.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiExtra|epglnrRif"))
        ' The CAP is handled as text, so any leading zeros in the element reach the box unchanged.
        txtCAP.Text = XMLValueFromPath(xmlAPE, "datiExtra|CAP")

        ' Address, floor and unit number are copied as plain text, with no numeric conversion.
        txtIndirizzo.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|indirizzo")
        txtPiano.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|piano")
        txtInterno.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|interno")
        ' Rounded to six decimals, for example 45.46420351 becomes 45.464204.
        txtLatGis.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|LatitudineGIS")), 6)
        ' Longitude uses the same six-decimal rounding as latitude.
        txtLongGIS.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|LongitudineGIS")), 6)
        ' The climate zone is shown exactly as read, with no conversion or lookup.
        lblZona.Content = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|zonaClimatica")
        ' The construction year is copied as text and is neither checked nor converted here.
        txtAnno.Text = XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|annoCostruzione")
        ' The heated useful area goes to a label, and the cooled area on the next line goes to a
        ' text box. Both pass through LoadNum, and neither is rounded.
        lblSURisc.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata"))
        TxtSuRaff.Text = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|superficieUtileRaffrescata"))
        ' The heated gross volume is shown unrounded, unlike the cooled volume that follows.
        lblVRisc.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|volumeLordoRiscaldato"))
        ' Rounded to two decimals, for example 1234.567 becomes 1234.57.
        txtVolumeRaff.Text = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiGenerali|datiIdentificativi|volumeLordoRaffrescato")), 2)


        ' Only the first three catasto children are used: 0 is the main parcel and 1 and 2 are the
        ' extra ones. With no children the loop body never runs.
        xmlOut = XMLPointerToPath(xmlAPE, "datiGenerali|datiIdentificativi|catasto")

        ' Without a catasto element, the whole cadastral block, including every subalterni box,
        ' keeps its previous contents, because none of those controls is cleared beforehand.
        If xmlOut IsNot Nothing Then
        ' Children are taken by position with GetChild and their tags are not checked, so any
        ' child element of catasto, whatever its name, takes one of the three parcel slots.
        For i = 0 To xmlOut.NumChildren - 1

            ' xmlOut1 is the current parcel node, and every path in the Case blocks below is read
            ' relative to it.
            xmlOut1 = xmlOut.GetChild(i)

            Select Case i
                ' The main parcel has no comuneCatastale field on screen, so that element is not
                ' read for it.
                Case 0
                    ' The cadastral code, section, sheet and parcel number are copied as plain
                    ' text.
                    txtComune.Text = XMLValueFromPath(xmlOut1, "codiceCatastale")
                    ' The cadastre type code is used directly as the combo position, with no bound
                    ' check.
                    cmbTipoCatasto.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut1, "tipoCatasto"))
                    txtSezione.Text = XMLValueFromPath(xmlOut1, "sezione")
                    txtfoglio.Text = XMLValueFromPath(xmlOut1, "foglio")
                    txtParticella.Text = XMLValueFromPath(xmlOut1, "particella")

                    ' subalterni is looked up under the current parcel, so each parcel has its own
                    ' list of subalterni.
                    xmlOut2 = XMLPointerToPath(xmlOut1, "subalterni")
                    ' j counts subalterni children, and only the first eight reach a text box.
                    ' Later children are walked but not shown.
                    j = 0
                    ' When subalterni is missing, none of the eight boxes is written, and they
                    ' keep their earlier values.
                    If xmlOut2 IsNot Nothing Then
                        xmlOutChild = xmlOut2.FirstChild()

                        ' FirstChild returns Nothing when subalterni is empty, so no box is
                        ' touched.
                        While xmlOutChild IsNot Nothing
                            ' For example, with ten subalterni children, j runs from 0 to 9.
                            ' Positions 0 to 7 fill txtda1 to txtda8, and positions 8 and 9 match
                            ' no Case.
                            Select Case j
                                Case 0
                                    txtda1.Text = xmlOutChild.Content
                                Case 1
                                    txtda2.Text = xmlOutChild.Content
                                Case 2
                                    txtda3.Text = xmlOutChild.Content
                                Case 3
                                    txtda4.Text = xmlOutChild.Content
                                Case 4
                                    txtda5.Text = xmlOutChild.Content
                                Case 5
                                    txtda6.Text = xmlOutChild.Content
                                Case 6
                                    txtda7.Text = xmlOutChild.Content
                                Case 7
                                    txtda8.Text = xmlOutChild.Content
                            End Select

                            ' Stepping to the sibling of the current child visits the remaining
                            ' subalterni children in document order until NextSibling returns
                            ' Nothing.
                            xmlOutChild = xmlOutChild.NextSibling

                            ' j advances for every child, so the box a child lands in depends only
                            ' on its position, not on its tag.
                            j = j + 1
                        End While
                    End If

                    ' Unlike subalterni, this walks the altriSubalterni element itself and then
                    ' its following siblings, not its children. Each sibling after it, whatever
                    ' its tag, fills the next box, up to 20.
                    xmlOut2 = XMLPointerToPath(xmlOut1, "altriSubalterni")
                    ' j is reset only when altriSubalterni exists. Otherwise it keeps the count
                    ' left by the subalterni walk, but nothing reads it in that case.
                    If xmlOut2 IsNot Nothing Then
                        j = 0

                        ' For example, if altriSubalterni is followed by two more elements, j
                        ' takes the values 0, 1 and 2. txtAltriSub1 gets altriSubalterni's own
                        ' content, and txtAltriSub2 and txtAltriSub3 get the two siblings.
                        While xmlOut2 IsNot Nothing
                            Select Case j
                                Case 0
                                    txtAltriSub1.Text = xmlOut2.Content
                                Case 1
                                    txtAltriSub2.Text = xmlOut2.Content
                                Case 2
                                    txtAltriSub3.Text = xmlOut2.Content
                                Case 3
                                    txtAltriSub4.Text = xmlOut2.Content
                                Case 4
                                    txtAltriSub5.Text = xmlOut2.Content
                                Case 5
                                    txtAltriSub6.Text = xmlOut2.Content
                                Case 6
                                    txtAltriSub7.Text = xmlOut2.Content
                                Case 7
                                    txtAltriSub8.Text = xmlOut2.Content
                                Case 8
                                    txtAltriSub9.Text = xmlOut2.Content
                                Case 9
                                    txtAltriSub10.Text = xmlOut2.Content
                                Case 10
                                    txtAltriSub11.Text = xmlOut2.Content
                                Case 11
                                    txtAltriSub12.Text = xmlOut2.Content
                                Case 12
                                    txtAltriSub13.Text = xmlOut2.Content
                                Case 13
                                    txtAltriSub14.Text = xmlOut2.Content
                                Case 14
                                    txtAltriSub15.Text = xmlOut2.Content
                                Case 15
                                    txtAltriSub16.Text = xmlOut2.Content
                                Case 16
                                    txtAltriSub17.Text = xmlOut2.Content
                                Case 17
                                    txtAltriSub18.Text = xmlOut2.Content
                                Case 18
                                    txtAltriSub19.Text = xmlOut2.Content
                                Case 19
                                    txtAltriSub20.Text = xmlOut2.Content
                            End Select
                            ' The walk ends at the parcel's last child, so it never moves outside
                            ' the parcel node. Siblings after the twentieth are visited but not
                            ' shown.
                            xmlOut2 = xmlOut2.NextSibling
                            j = j + 1
                        End While
                    End If

                ' The second parcel reads the same elements as the main one, plus comuneCatastale,
                ' into the controls suffixed Cat1.
                Case 1
                    txtComuneCat1.Text = XMLValueFromPath(xmlOut1, "codiceCatastale")
                    txtNomeComune1.Text = XMLValueFromPath(xmlOut1, "comuneCatastale")
                    ' As for the main parcel, the type code becomes the combo position without a
                    ' bound check.
                    cmbTipoCatastoCat1.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut1, "tipoCatasto"))
                    txtSezioneCat1.Text = XMLValueFromPath(xmlOut1, "sezione")
                    txtfoglioCat1.Text = XMLValueFromPath(xmlOut1, "foglio")
                    txtParticellaCat1.Text = XMLValueFromPath(xmlOut1, "particella")

                    ' This is the same subalterni walk as for the main parcel, writing to the Cat1
                    ' boxes. Boxes with no matching child keep their earlier text.
                    xmlOut2 = XMLPointerToPath(xmlOut1, "subalterni")
                    j = 0
                    If xmlOut2 IsNot Nothing Then
                        xmlOutChild = xmlOut2.FirstChild()

                        While xmlOutChild IsNot Nothing
                            Select Case j
                                Case 0
                                    txtda1Cat1.Text = xmlOutChild.Content
                                Case 1
                                    txtda2Cat1.Text = xmlOutChild.Content
                                Case 2
                                    txtda3Cat1.Text = xmlOutChild.Content
                                Case 3
                                    txtda4Cat1.Text = xmlOutChild.Content
                                Case 4
                                    txtda5Cat1.Text = xmlOutChild.Content
                                Case 5
                                    txtda6Cat1.Text = xmlOutChild.Content
                                Case 6
                                    txtda7Cat1.Text = xmlOutChild.Content
                                Case 7
                                    txtda8Cat1.Text = xmlOutChild.Content
                            End Select

                            xmlOutChild = xmlOutChild.NextSibling

                            j = j + 1
                        End While
                    End If

                    ' This is the same sibling walk from altriSubalterni as for the main parcel,
                    ' filling up to twenty Cat1 boxes.
                    xmlOut2 = XMLPointerToPath(xmlOut1, "altriSubalterni")
                    If xmlOut2 IsNot Nothing Then
                        j = 0

                        While xmlOut2 IsNot Nothing
                            Select Case j
                                Case 0
                                    txtAltriSub1Cat1.Text = xmlOut2.Content
                                Case 1
                                    txtAltriSub2Cat1.Text = xmlOut2.Content
                                Case 2
                                    txtAltriSub3Cat1.Text = xmlOut2.Content
                                Case 3
                                    txtAltriSub4Cat1.Text = xmlOut2.Content
                                Case 4
                                    txtAltriSub5Cat1.Text = xmlOut2.Content
                                Case 5
                                    txtAltriSub6Cat1.Text = xmlOut2.Content
                                Case 6
                                    txtAltriSub7Cat1.Text = xmlOut2.Content
                                Case 7
                                    txtAltriSub8Cat1.Text = xmlOut2.Content
                                Case 8
                                    txtAltriSub9Cat1.Text = xmlOut2.Content
                                Case 9
                                    txtAltriSub10Cat1.Text = xmlOut2.Content
                                Case 10
                                    txtAltriSub11Cat1.Text = xmlOut2.Content
                                Case 11
                                    txtAltriSub12Cat1.Text = xmlOut2.Content
                                Case 12
                                    txtAltriSub13Cat1.Text = xmlOut2.Content
                                Case 13
                                    txtAltriSub14Cat1.Text = xmlOut2.Content
                                Case 14
                                    txtAltriSub15Cat1.Text = xmlOut2.Content
                                Case 15
                                    txtAltriSub16Cat1.Text = xmlOut2.Content
                                Case 16
                                    txtAltriSub17Cat1.Text = xmlOut2.Content
                                Case 17
                                    txtAltriSub18Cat1.Text = xmlOut2.Content
                                Case 18
                                    txtAltriSub19Cat1.Text = xmlOut2.Content
                                Case 19
                                    txtAltriSub20Cat1.Text = xmlOut2.Content
                            End Select
                            xmlOut2 = xmlOut2.NextSibling
                            j = j + 1
                        End While
                    End If

                ' The third parcel mirrors the second and writes to the Cat2 controls. A fourth or
                ' later catasto child matches no Case and is ignored.
                Case 2
                    txtComuneCat2.Text = XMLValueFromPath(xmlOut1, "codiceCatastale")
                    txtNomeComune2.Text = XMLValueFromPath(xmlOut1, "comuneCatastale")
                    cmbTipoCatastoCat2.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut1, "tipoCatasto"))
                    txtSezioneCat2.Text = XMLValueFromPath(xmlOut1, "sezione")
                    txtfoglioCat2.Text = XMLValueFromPath(xmlOut1, "foglio")
                    txtParticellaCat2.Text = XMLValueFromPath(xmlOut1, "particella")

                    ' The subalterni of the third parcel fill txtda1Cat2 to txtda8Cat2 by
                    ' position.
                    xmlOut2 = XMLPointerToPath(xmlOut1, "subalterni")
                    j = 0
                    If xmlOut2 IsNot Nothing Then
                        xmlOutChild = xmlOut2.FirstChild()

                        While xmlOutChild IsNot Nothing
                            Select Case j
                                Case 0
                                    txtda1Cat2.Text = xmlOutChild.Content
                                Case 1
                                    txtda2Cat2.Text = xmlOutChild.Content
                                Case 2
                                    txtda3Cat2.Text = xmlOutChild.Content
                                Case 3
                                    txtda4Cat2.Text = xmlOutChild.Content
                                Case 4
                                    txtda5Cat2.Text = xmlOutChild.Content
                                Case 5
                                    txtda6Cat2.Text = xmlOutChild.Content
                                Case 6
                                    txtda7Cat2.Text = xmlOutChild.Content
                                Case 7
                                    txtda8Cat2.Text = xmlOutChild.Content
                            End Select

                            xmlOutChild = xmlOutChild.NextSibling

                            j = j + 1
                        End While
                    End If

                    ' altriSubalterni and the siblings after it fill txtAltriSub1Cat2 to
                    ' txtAltriSub20Cat2 by position.
                    xmlOut2 = XMLPointerToPath(xmlOut1, "altriSubalterni")
                    If xmlOut2 IsNot Nothing Then
                        j = 0

                        While xmlOut2 IsNot Nothing
                            Select Case j
                                Case 0
                                    txtAltriSub1Cat2.Text = xmlOut2.Content
                                Case 1
                                    txtAltriSub2Cat2.Text = xmlOut2.Content
                                Case 2
                                    txtAltriSub3Cat2.Text = xmlOut2.Content
                                Case 3
                                    txtAltriSub4Cat2.Text = xmlOut2.Content
                                Case 4
                                    txtAltriSub5Cat2.Text = xmlOut2.Content
                                Case 5
                                    txtAltriSub6Cat2.Text = xmlOut2.Content
                                Case 6
                                    txtAltriSub7Cat2.Text = xmlOut2.Content
                                Case 7
                                    txtAltriSub8Cat2.Text = xmlOut2.Content
                                Case 8
                                    txtAltriSub9Cat2.Text = xmlOut2.Content
                                Case 9
                                    txtAltriSub10Cat2.Text = xmlOut2.Content
                                Case 10
                                    txtAltriSub11Cat2.Text = xmlOut2.Content
                                Case 11
                                    txtAltriSub12Cat2.Text = xmlOut2.Content
                                Case 12
                                    txtAltriSub13Cat2.Text = xmlOut2.Content
                                Case 13
                                    txtAltriSub14Cat2.Text = xmlOut2.Content
                                Case 14
                                    txtAltriSub15Cat2.Text = xmlOut2.Content
                                Case 15
                                    txtAltriSub16Cat2.Text = xmlOut2.Content
                                Case 16
                                    txtAltriSub17Cat2.Text = xmlOut2.Content
                                Case 17
                                    txtAltriSub18Cat2.Text = xmlOut2.Content
                                Case 18
                                    txtAltriSub19Cat2.Text = xmlOut2.Content
                                Case 19
                                    txtAltriSub20Cat2.Text = xmlOut2.Content
                            End Select
                            xmlOut2 = xmlOut2.NextSibling
                            j = j + 1
                        End While
                    End If

            End Select
        Next
        End If

        ' Each service flag is turned into a Boolean by LoadBool and written straight to its
        ' checkbox. Unlike the cadastral fields, these six boxes are set on every load.
        chk1Risc.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneInvernale"))
        chk2Raff.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneEstiva"))
        chk3Vent.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|ventilazioneMeccanica"))
        chk4Acs.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|produzioneAcquaCaldaSanitaria"))
        chk5Ill.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|illuminazione"))
        chk6Trasp.IsChecked = LoadBool(XMLValueFromPath(xmlAPE, "datiGenerali|serviziEnergeticiPresenti|trasportoPersoneCose"))

        ' All six covers are made visible first. Then at most one per season is hidden, so a value
        ' outside 0 to 2 leaves every cover in place.
        imgBlknInv1.Visibility = Windows.Visibility.Visible
        imgBlknInv2.Visibility = Windows.Visibility.Visible
        imgBlknInv3.Visibility = Windows.Visibility.Visible
        imgBlknEst1.Visibility = Windows.Visibility.Visible
        imgBlknEst2.Visibility = Windows.Visibility.Visible
        imgBlknEst3.Visibility = Windows.Visibility.Visible

        ' The winter value picks one of three covers to hide. For example, 1 hides imgBlknInv2 and
        ' leaves imgBlknInv1 and imgBlknInv3 visible.
        intval = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaFabbricato|inverno"))
        Select Case intval
            Case 0
                imgBlknInv1.Visibility = Windows.Visibility.Hidden
            Case 1
                imgBlknInv2.Visibility = Windows.Visibility.Hidden
            Case 2
                imgBlknInv3.Visibility = Windows.Visibility.Hidden
        End Select
        ' The summer value works the same way on the three Est covers, independently of the winter
        ' result.
        intval = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaFabbricato|estate"))
        Select Case intval
            Case 0
                imgBlknEst1.Visibility = Windows.Visibility.Hidden
            Case 1
                imgBlknEst2.Visibility = Windows.Visibility.Hidden
            Case 2
                imgBlknEst3.Visibility = Windows.Visibility.Hidden
        End Select

        ' This flag is read from the global performance block, separate from the building's
        ' seasonal performance above.
        intval = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaGlobale|edificioEnergiaQuasiZero"))
        ' The mark is only ever set here. Any value other than 1 clears it.
        If intval = 1 Then
            txtZero.Text = "X"
        Else
            txtZero.Text = ""
        End If
        ' The energy class is copied as text, while the index on the next line goes through
        ' LoadNum.
        txtClasse.Text = XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaGlobale|classificazione|classeEnergetica")
        txtEpgl.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|prestazioneEnergeticaGlobale|classificazione|epglnren"))

        'Riferimenti
        txtClasseSeNuovi.Text = XMLValueFromPath(xmlAPE, "prestazioneGlobale|riferimenti|classificazioneNuovi|classeEnergetica")
        ' The reference index for a new building goes through LoadNum and is shown unrounded.
        txtEpSeNuovi.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|riferimenti|classificazioneNuovi|epglnren"))
        ' Selected by the class text itself, so a class not present in the list's values leaves
        ' nothing selected.
        cmbClasseSeEsistenti.SelectedValue = XMLValueFromPath(xmlAPE, "prestazioneGlobale|riferimenti|classificazioneEsistenti|classeEnergetica")
        ' The reference index for an existing building is read the same way as the one for a new
        ' building.
        txtEpSeEsistenti.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneGlobale|riferimenti|classificazioneEsistenti|epglnren"))


        '********************************** Combustibili ***********************************

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(0)) IsNot Nothing Then
            chkFonti1.IsChecked = True
            ' The annual consumption goes through LoadNum into the label, unrounded.
            lblFonti1.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(0) & "|consumoAnnuo"))
            ' Like consumoAnnuo, the unit is passed through LoadNum before becoming the index.
            cmbFontiUm1.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(0) & "|consumoAnnuoUM"))
        Else
            ' The Else branch clears the checkbox, the label and the unit together, so a fuel
            ' absent from this certificate does not keep the values shown for the previous one.
            chkFonti1.IsChecked = False
            lblFonti1.Content = ""
            cmbFontiUm1.SelectedIndex = -1
        End If

        ' The same pattern repeats for each later index, and each fuel index maps to the controls
        ' numbered one higher. For example, garraycombustibili(1) fills chkFonti2, lblFonti2 and
        ' cmbFontiUm2.
        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(1)) IsNot Nothing Then
            chkFonti2.IsChecked = True
            lblFonti2.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(1) & "|consumoAnnuo"))
            cmbFontiUm2.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(1) & "|consumoAnnuoUM"))
        Else
            chkFonti2.IsChecked = False
            lblFonti2.Content = ""
            cmbFontiUm2.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(2)) IsNot Nothing Then
            chkFonti3.IsChecked = True
            lblFonti3.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(2) & "|consumoAnnuo"))
            cmbFontiUm3.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(2) & "|consumoAnnuoUM"))
        Else
            chkFonti3.IsChecked = False
            lblFonti3.Content = ""
            cmbFontiUm3.SelectedIndex = -1
        End If

        ' Index 3 fills the fourth row of fuel controls, with the same clear-on-absence rule.
        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(3)) IsNot Nothing Then
            chkFonti4.IsChecked = True
            lblFonti4.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(3) & "|consumoAnnuo"))
            cmbFontiUm4.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(3) & "|consumoAnnuoUM"))
        Else
            chkFonti4.IsChecked = False
            lblFonti4.Content = ""
            cmbFontiUm4.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(4)) IsNot Nothing Then
            chkFonti5.IsChecked = True
            lblFonti5.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(4) & "|consumoAnnuo"))
            cmbFontiUm5.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(4) & "|consumoAnnuoUM"))
        Else
            chkFonti5.IsChecked = False
            lblFonti5.Content = ""
            cmbFontiUm5.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(5)) IsNot Nothing Then
            chkFonti6.IsChecked = True
            lblFonti6.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(5) & "|consumoAnnuo"))
            cmbFontiUm6.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(5) & "|consumoAnnuoUM"))
        Else
            chkFonti6.IsChecked = False
            lblFonti6.Content = ""
            cmbFontiUm6.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(6)) IsNot Nothing Then
            chkFonti7.IsChecked = True
            lblFonti7.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(6) & "|consumoAnnuo"))
            cmbFontiUm7.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(6) & "|consumoAnnuoUM"))
        Else
            chkFonti7.IsChecked = False
            lblFonti7.Content = ""
            cmbFontiUm7.SelectedIndex = -1
        End If

        ' Index 7 fills the eighth row.
        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(7)) IsNot Nothing Then
            chkFonti8.IsChecked = True
            lblFonti8.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(7) & "|consumoAnnuo"))
            cmbFontiUm8.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(7) & "|consumoAnnuoUM"))
        Else
            chkFonti8.IsChecked = False
            lblFonti8.Content = ""
            cmbFontiUm8.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(8)) IsNot Nothing Then
            chkFonti9.IsChecked = True
            lblFonti9.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(8) & "|consumoAnnuo"))
            cmbFontiUm9.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(8) & "|consumoAnnuoUM"))
        Else
            chkFonti9.IsChecked = False
            lblFonti9.Content = ""
            cmbFontiUm9.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(9)) IsNot Nothing Then
            chkFonti10.IsChecked = True
            lblFonti10.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(9) & "|consumoAnnuo"))
            cmbFontiUm10.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(9) & "|consumoAnnuoUM"))
        Else
            chkFonti10.IsChecked = False
            lblFonti10.Content = ""
            cmbFontiUm10.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(10)) IsNot Nothing Then
            chkFonti11.IsChecked = True
            lblFonti11.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(10) & "|consumoAnnuo"))
            cmbFontiUm11.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(10) & "|consumoAnnuoUM"))
        Else
            chkFonti11.IsChecked = False
            lblFonti11.Content = ""
            cmbFontiUm11.SelectedIndex = -1
        End If

        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(11)) IsNot Nothing Then
            chkFonti12.IsChecked = True
            lblFonti12.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(11) & "|consumoAnnuo"))
            cmbFontiUm12.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(11) & "|consumoAnnuoUM"))
        Else
            chkFonti12.IsChecked = False
            lblFonti12.Content = ""
            cmbFontiUm12.SelectedIndex = -1
        End If

        ' Index 12, the thirteenth entry, is the last fuel that uses the fixed checkbox, label and
        ' unit layout.
        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(12)) IsNot Nothing Then
            chkFonti13.IsChecked = True
            lblFonti13.Content = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(12) & "|consumoAnnuo"))
            cmbFontiUm13.SelectedIndex = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(12) & "|consumoAnnuoUM"))
        Else
            chkFonti13.IsChecked = False
            lblFonti13.Content = ""
            cmbFontiUm13.SelectedIndex = -1
        End If

        ' The fourteenth fuel is the free-text "other" source. It goes into three lists, which are
        ' cleared first. The If branch enables them and adds one entry each, and the Else branch
        ' disables them.
        cmbFontiAltro.Items.Clear()
        cmbFontiVal.Items.Clear()
        cmbFontiUmAltro.Items.Clear()
        ' This is index 13, the fourteenth entry of garraycombustibili.
        If XMLPointerToPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13)) IsNot Nothing Then
            chkFonti14.IsChecked = True
            cmbFontiAltro.IsEnabled = True
            cmbFontiVal.IsEnabled = True
            cmbFontiUmAltro.IsEnabled = True
            ' The values are added as new items, not looked up among existing entries, because the
            ' three lists were emptied just above.
            cmbFontiAltro.Items.Add(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13) & "|descrizioneFonteEnergetica"))
            ' The consumption goes through LoadNum before becoming an item. The unit on the next
            ' line is added as text, unlike the first thirteen rows, where the unit is converted
            ' by LoadNum.
            cmbFontiVal.Items.Add(LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13) & "|consumoAnnuo")))
            cmbFontiUmAltro.Items.Add(XMLValueFromPath(xmlAPE, "prestazioneImpianti|" & garraycombustibili(13) & "|consumoAnnuoUM"))
        Else
            chkFonti14.IsChecked = False
            cmbFontiAltro.IsEnabled = False
            cmbFontiVal.IsEnabled = False
            cmbFontiUmAltro.IsEnabled = False

            ' The lists were emptied above, so -1 here matches their having no entries.
            cmbFontiAltro.SelectedIndex = -1
            cmbFontiVal.SelectedIndex = -1
            cmbFontiUmAltro.SelectedIndex = -1
        End If

        ' The system-level non-renewable index, renewable index and CO2 emissions each go through
        ' LoadNum and are shown unrounded.
        txtEpglnren.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|epglnren"))
        txtEpglren.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|epglren"))
        txtCO2.Text = LoadNum(XMLValueFromPath(xmlAPE, "prestazioneImpianti|emissioniCO2"))


        'Raccomandazioni
        xmlOut = XMLPointerToPath(xmlAPE, "raccomandazioni|interventoRaccomandato")

        ' i advances for every sibling, not only matching ones. A sibling with another tag still
        ' uses up one of the six rows, and the row after it is filled from the next match.
        i = 0
        ' None of the six recommendation rows is cleared first. With two recommendations, rows
        ' three to six keep whatever they showed before.
        While xmlOut IsNot Nothing

            ' Option Compare Text makes this tag comparison case-insensitive.
            If xmlOut.Tag = "interventoRaccomandato" Then

                ' For example, with eight recommendations i reaches 7. Positions 6 and 7 match no
                ' Case and are skipped.
                Select Case i
                    Case 0
                        ' The intervention code is used directly as the combo position, with no
                        ' range check.
                        cmbRen1.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "codice"))
                        ' The intervention type is copied as plain text.
                        txtRen1.Text = XMLValueFromPath(xmlOut, "tipoInterventoRaccomandato")
                        ' A zero value compares equal to False and selects item 1. Any non-zero
                        ' value selects item 0.
                        cmbRacc1.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlOut, "ristrutturazioneImportante")) = False, 1, 0)
                        ' The payback time goes through LoadNum and is shown unrounded.
                        txtTempo1.Text = LoadNum(XMLValueFromPath(xmlOut, "tempoRitornoInvestimento"))
                        ' The class is written as combo text, so a value not in the list still
                        ' appears as typed.
                        cmbClasseRen1.Text = XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|classeEnergetica")
                        ' The reachable index goes through LoadNum, while the class on the line
                        ' above stays text.
                        txtEpglnrenRacc1.Text = LoadNum(XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|epglnren"))

                    ' Rows two to six repeat the first row, writing to the controls suffixed 2 to
                    ' 6.
                    Case 1
                        cmbRen2.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "codice"))
                        txtRen2.Text = XMLValueFromPath(xmlOut, "tipoInterventoRaccomandato")
                        cmbRacc2.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlOut, "ristrutturazioneImportante")) = False, 1, 0)
                        txtTempo2.Text = LoadNum(XMLValueFromPath(xmlOut, "tempoRitornoInvestimento"))
                        cmbClasseRen2.Text = XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|classeEnergetica")
                        txtEpglnrenRacc2.Text = LoadNum(XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|epglnren"))

                    Case 2
                        cmbRen3.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "codice"))
                        txtRen3.Text = XMLValueFromPath(xmlOut, "tipoInterventoRaccomandato")
                        cmbRacc3.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlOut, "ristrutturazioneImportante")) = False, 1, 0)
                        txtTempo3.Text = LoadNum(XMLValueFromPath(xmlOut, "tempoRitornoInvestimento"))
                        cmbClasseRen3.Text = XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|classeEnergetica")
                        txtEpglnrenRacc3.Text = LoadNum(XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|epglnren"))

                    Case 3
                        cmbRen4.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "codice"))
                        txtRen4.Text = XMLValueFromPath(xmlOut, "tipoInterventoRaccomandato")
                        cmbRacc4.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlOut, "ristrutturazioneImportante")) = False, 1, 0)
                        txtTempo4.Text = LoadNum(XMLValueFromPath(xmlOut, "tempoRitornoInvestimento"))
                        cmbClasseRen4.Text = XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|classeEnergetica")
                        txtEpglnrenRacc4.Text = LoadNum(XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|epglnren"))

                    Case 4
                        cmbRen5.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "codice"))
                        txtRen5.Text = XMLValueFromPath(xmlOut, "tipoInterventoRaccomandato")
                        cmbRacc5.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlOut, "ristrutturazioneImportante")) = False, 1, 0)
                        txtTempo5.Text = LoadNum(XMLValueFromPath(xmlOut, "tempoRitornoInvestimento"))
                        cmbClasseRen5.Text = XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|classeEnergetica")
                        txtEpglnrenRacc5.Text = LoadNum(XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|epglnren"))

                    Case 5
                        cmbRen6.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "codice"))
                        txtRen6.Text = XMLValueFromPath(xmlOut, "tipoInterventoRaccomandato")
                        cmbRacc6.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlOut, "ristrutturazioneImportante")) = False, 1, 0)
                        txtTempo6.Text = LoadNum(XMLValueFromPath(xmlOut, "tempoRitornoInvestimento"))
                        cmbClasseRen6.Text = XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|classeEnergetica")
                        txtEpglnrenRacc6.Text = LoadNum(XMLValueFromPath(xmlOut, "classificazioneRaggiungibile|epglnren"))

                End Select


            End If
            ' The next sibling is taken whether or not the tag matched. This is what lets a
            ' foreign sibling use up a row position.
            xmlOut = xmlOut.NextSibling
            i = i + 1
        End While
        'Classificazione
        cmbClasseRen7.Text = XMLValueFromPath(xmlAPE, "raccomandazioni|classificazione|classeEnergetica")
        ' The matching index goes through LoadNum and is shown unrounded.
        txtEpglRacc.Text = LoadNum(XMLValueFromPath(xmlAPE, "raccomandazioni|classificazione|epglnren"))

        'Prestazione energia esportata
        lblEnEspo.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiEnergetici|energiaEsportata")), 0)
        ' The test uses the rounded label value. For example, 0.4 rounds to 0 and leaves the
        ' carrier blank. Math.Round defaults to round-half-to-even, so 0.5 also gives 0 while 1.5
        ' gives 2.
        lblVettoreEspo.Content = IIf(LoadNum(lblEnEspo.Content) > 0, "Energia elettrica", "")

        'dati fabbricati
        lblVolume.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|volumeRiscaldato")), 0)
        lblSd.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|superficieDisperdente")), 0)
        ' Ratios keep more decimals than the volumes. For example, 0.45678 shows as 0.457 here and
        ' 0.4568 in the next-but-one line.
        lblSV.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|rapportoSV")), 3)
        ' EPhnd keeps two decimals. For example, 12.3456 shows as 12.35.
        lblEpHnd.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|ephnd")), 2)
        lblASol.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|rapportoAsolAsupUtile")), 4)
        ' yie is also kept to two decimals.
        lblYIE.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiFabbricato|yie")), 2)

        '***********************************climatizzazione inverno

        cmbVettore1.SelectedIndex = -1
        cmbVettore2.SelectedIndex = -1
        cmbVettore3.SelectedIndex = -1
        cmbVettore4.SelectedIndex = -1
        cmbVettore5.SelectedIndex = -1
        cmbVettore6.SelectedIndex = -1
        cmbVettore7.SelectedIndex = -1
        cmbVettore8.SelectedIndex = -1
        cmbVettore9.SelectedIndex = -1
        ' cmbvettore10 and cmbVettore10 name the same control, because Visual Basic identifiers
        ' are case-insensitive.
        cmbvettore10.SelectedIndex = -1
        cmbVettore11.SelectedIndex = -1
        cmbVettore12.SelectedIndex = -1

        ' A missing heating section skips the loop, so rows 1 and 2 keep their earlier values
        ' except for the carriers reset above.
        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|climatizzazioneInvernale|impianto")

        If xmlOut IsNot Nothing Then

            ' i counts every sibling, not only impianto elements, and it chooses the row below.
            i = 0
            While xmlOut IsNot Nothing

                ' Option Compare Text makes this tag comparison case-insensitive.
                If xmlOut.Tag = "impianto" Then

                    ' Only heating and ACS check the type index against the list size before
                    ' selecting. The other sections assign it directly.
                    esiste = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))

                    ' Only the first two heating systems have rows, and any further impianto is
                    ' skipped.
                    Select Case i
                        Case 0
                            ' For example, with three items and tipoImpianto 3, the test 3 > 3 is
                            ' false and the earlier selection stays. With tipoImpianto 2, the
                            ' third item is selected.
                            If cmbTipoImp1.Items.Count > esiste Then cmbTipoImp1.SelectedIndex = esiste
                            txtAnnoInst1.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto1.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            ' Only the path vettoriEnergeticiUtilizzati|vettore is read, so each
                            ' row shows a single carrier, used directly as the combo position.
                            cmbVettore1.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            ' The nominal power goes through LoadNum and is not rounded.
                            txtPotNom1.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))

                        Case 1
                            If cmbTipoImp2.Items.Count > esiste Then cmbTipoImp2.SelectedIndex = esiste
                            txtAnnoInst2.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto2.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore2.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom2.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))
                    End Select

                End If
                ' i advances here, outside the tag test, so a sibling that is not impianto still
                ' uses a row position.
                xmlOut = xmlOut.NextSibling
                i = i + 1
            End While
        End If

        ' Heating values are rounded to two decimals. The cooling, ACS and other sections below
        ' show LoadNum's result unrounded.
        lblEtaH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneInvernale|efficienza")), 2)
        lblEPRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneInvernale|prestazione|epren")), 2)
        lblEPnRenH.Content = Math.Round(LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneInvernale|prestazione|epnren")), 2)

        '*********************************************climatizzazione estate
        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|climatizzazioneEstiva|impianto")

        If xmlOut IsNot Nothing Then

            ' i starts at the row after the heating rows. Cooling systems fill rows 3 and 4, so
            ' each control's suffix is i + 1, as in every section below.
            i = 2
            While xmlOut IsNot Nothing

                If xmlOut.Tag = "impianto" Then

                    ' For example, a third cooling system gives i = 4, which matches no Case and
                    ' is skipped.
                    Select Case i
                        Case 2
                            cmbTipoImp3.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                            txtAnnoInst3.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto3.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore3.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom3.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))

                        Case 3
                            cmbTipoImp4.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                            txtAnnoInst4.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto4.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore4.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom4.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))

                    End Select


                End If
                xmlOut = xmlOut.NextSibling
                i = i + 1
            End While

        End If

        ' These are the section totals under climatizzazioneEstiva itself, not values of any one
        ' impianto.
        lblEtaC.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneEstiva|efficienza"))
        lblEPRenC.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneEstiva|prestazione|epren"))
        lblEPnRenC.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|climatizzazioneEstiva|prestazione|epnren"))


        '**************************************** ACS
        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|produzioneACS|impianto")
        ' There is no Select here, so every impianto writes to row 5 and the last one in the
        ' document is what stays shown. i is not read in this loop.
        If xmlOut IsNot Nothing Then

            i = 4
            While xmlOut IsNot Nothing

                If xmlOut.Tag = "impianto" Then

                    ' esiste is reused here as the type index for the bound check on the next
                    ' line.
                    esiste = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))

                    ' For example, with five items, a tipoImpianto of 7 fails the test and leaves
                    ' the current selection in place.
                    If cmbTipoImp5.Items.Count > esiste Then cmbTipoImp5.SelectedIndex = esiste

                    txtAnnoInst5.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                    txtCatasto5.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                    cmbVettore5.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom5.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))
                End If

                xmlOut = xmlOut.NextSibling
                i = i + 1
            End While

        End If

        ' The ACS totals are read from produzioneACS itself, after the system rows.
        lblEtaACS.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|produzioneACS|efficienza"))
        lblEpRenW.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|produzioneACS|prestazione|epren"))
        lblEPnRenW.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|produzioneACS|prestazione|epnren"))

        ' Like ACS, each impianto overwrites row 6, so the last one wins.
        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|impiantiCombinati|impianto")
        ' If impiantiCombinati is absent, row 6 keeps its earlier type, year, code and power. Only
        ' its carrier was reset above.
        If xmlOut IsNot Nothing Then

            i = 5
            While xmlOut IsNot Nothing

                If xmlOut.Tag = "impianto" Then

                    cmbTipoImp6.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                    txtAnnoInst6.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                    txtCatasto6.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                    cmbVettore6.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom6.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))
                End If

                xmlOut = xmlOut.NextSibling
                i = i + 1
            End While

        End If

        '*************************************** Produzione da fonti rinnovabili
        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|produzioneFontiRinnovabili|impianto")

        If xmlOut IsNot Nothing Then

            ' Starting at 6 makes Cases 6 and 7 map to rows 7 and 8.
            i = 6
            While xmlOut IsNot Nothing
                If xmlOut.Tag = "impianto" Then

                    ' Renewable production uses rows 7 and 8, and any further impianto is skipped.
                    Select Case i
                        Case 6
                            cmbTipoImp7.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                            txtAnnoInst7.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto7.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore7.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom7.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))

                        Case 7
                            cmbTipoImp8.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                            txtAnnoInst8.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto8.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore8.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom8.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))
                    End Select

                End If
                xmlOut = xmlOut.NextSibling
                i = i + 1
            End While
        End If


        '*****************************Ventilazione meccanica

        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|ventilazioneMeccanica|impianto")

        ' Row 9 is overwritten by each impianto, and i is neither read nor advanced in this loop.
        If xmlOut IsNot Nothing Then

            i = 8
            While xmlOut IsNot Nothing
                If xmlOut.Tag = "impianto" Then

                    ' Each ventilation impianto writes the same five fields of row 9.
                    cmbTipoImp9.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                    txtAnnoInst9.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                    txtCatasto9.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                    cmbVettore9.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom9.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))
                End If

                xmlOut = xmlOut.NextSibling
            End While
        End If

        ' For ventilation only the renewable and non-renewable performance are read, with no
        ' efficiency value.
        lblEpRenVent.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|ventilazioneMeccanica|prestazione|epren"))
        lblEPnRenVent.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|ventilazioneMeccanica|prestazione|epnren"))

        '*****************************Illuminazione
        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|illuminazione|impianto")
        ' Row 10 is overwritten by each impianto, and i is neither read nor advanced in this loop.
        If xmlOut IsNot Nothing Then
            i = 9
            While xmlOut IsNot Nothing
                If xmlOut.Tag = "impianto" Then
                    cmbTipoImp10.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                    txtAnnoInst10.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                    txtCatasto10.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                    ' This is the same control that was reset earlier under the spelling
                    ' cmbvettore10.
                    cmbVettore10.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                    txtPotNom10.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))
                End If
                xmlOut = xmlOut.NextSibling
            End While
        End If
        ' Lighting, like ventilation, reads only the two performance values, shown unrounded.
        lblEpRenIll.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|illuminazione|prestazione|epren"))
        lblEPnRenIll.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|illuminazione|prestazione|epnren"))


        '**********************************Trasporto
        xmlOut = XMLPointerToPath(xmlAPE, "datiImpianti|trasportoPersoneCose|impianto")
        If xmlOut IsNot Nothing Then

            ' Starting at 10 makes Cases 10 and 11 map to rows 11 and 12.
            i = 10
            While xmlOut IsNot Nothing
                If xmlOut.Tag = "impianto" Then

                    ' Transport uses rows 11 and 12, and any further impianto is skipped.
                    Select Case i
                        Case 10
                            cmbTipoImp11.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                            txtAnnoInst11.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto11.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore11.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom11.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))

                        Case 11
                            cmbTipoImp12.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "tipoImpianto"))
                            txtAnnoInst12.Text = XMLValueFromPath(xmlOut, "annoInstallazione")
                            txtCatasto12.Text = XMLValueFromPath(xmlOut, "codiceCatastoRegionaleImpiantiTermici")
                            cmbVettore12.SelectedIndex = LoadNum(XMLValueFromPath(xmlOut, "vettoriEnergeticiUtilizzati|vettore"))
                            txtPotNom12.Text = LoadNum(XMLValueFromPath(xmlOut, "potenzaNominale"))
                    End Select

                End If
                xmlOut = xmlOut.NextSibling
                i = i + 1
            End While

        End If
        ' The transport totals are shown as LoadNum returns them, like the other non-heating
        ' sections.
        lblEPRenT.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|trasportoPersoneCose|prestazione|epren"))
        lblEPnRenT.Content = LoadNum(XMLValueFromPath(xmlAPE, "datiImpianti|trasportoPersoneCose|prestazione|epnren"))

        ' The improvement information is copied as plain text.
        txtInfo.Text = XMLValueFromPath(xmlAPE, "informazioniMiglioramento")


        '******************************** Soggetto certificatore
        chkEnte.IsChecked = False
        chkTecnico.IsChecked = False
        chksocieta.IsChecked = False

        esiste = -1
        esiste = LoadNum(XMLValueFromPath(xmlAPE, "soggettoCertificatore|tipoSoggettoCertificatore"))
        Select Case esiste
            Case 0
                chkEnte.IsChecked = True
            Case 1
                chkTecnico.IsChecked = True
            Case 2
                chksocieta.IsChecked = True
        End Select

        ' The certifier's details are copied as plain text. Only the declaration code goes through
        ' LoadNum.
        lblNome.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|nome")
        lblCognome.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|cognome")
        lblDenominazione.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|denominazione")
        lblIndirizzo.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|indirizzo")
        lblEmail.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|email")
        lbltelefono.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|telefono")
        lblTitolo.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|titolo")
        lblOrdine.Content = XMLValueFromPath(xmlAPE, "soggettoCertificatore|ordineIscrizione")
        ' The declaration description goes to a Text property, while most certifier fields set
        ' Content.
        lblDichiarazione.Text = XMLValueFromPath(xmlAPE, "soggettoCertificatore|dichiarazioneIndipendenza|Descrizione")
        lblDichiarazioneCodice.Content = LoadNum(XMLValueFromPath(xmlAPE, "soggettoCertificatore|dichiarazioneIndipendenza|Codice"))
        ' The additional information is copied as plain text.
        lblInfoagg.Text = XMLValueFromPath(xmlAPE, "soggettoCertificatore|informazioniAggiuntive")

        ' A zero value selects item 1 and any other value selects item 0, the opposite order from
        ' the number itself.
        cmbSopralluoghi.SelectedIndex = IIf(LoadNum(XMLValueFromPath(xmlAPE, "sopralluogoObbligatorio")) = 0, 1, 0)
        ' The survey date is read from datiExtra, not from the certificate's main sections.
        valore = XMLValueFromPath(xmlAPE, "datiExtra|dataSopralluogo")
        ' Any non-empty string compares greater than "". CDate parses the text using the current
        ' culture's date rules.
        If valore > "" Then txtDataSopral.Text = AllineaCodice(Day(CDate(valore)), 2) & "/" & AllineaCodice(Month(CDate(valore)), 2) & "/" & AllineaCodice(Year(CDate(valore)), 4)

        ' These two are fixed regardless of the certificate's content.
        cmbSoftware.SelectedIndex = 0
        cmbSemplificato.SelectedIndex = 1

        ' The issue date is read from directly under xmlAPE. If it is empty, txtData keeps its
        ' previous date.
        valore = XMLValueFromPath(xmlAPE, "dataEmissione")
        ' Day, Month and Year each call CDate on the same text. Each part goes through
        ' AllineaCodice with width 2, 2 or 4, and the parts are joined with slashes in
        ' day/month/year order. Text that CDate cannot read raises InvalidCastException, which
        ' nothing in this method catches.
        If valore > "" Then txtData.Text = AllineaCodice(Day(CDate(valore)), 2) & "/" & AllineaCodice(Month(CDate(valore)), 2) & "/" & AllineaCodice(Year(CDate(valore)), 4)

        ' The certificate identifier is copied as plain text.
        txtCodice.Text = XMLValueFromPath(xmlAPE, "datiAttestato|codiceIdentificativo")
        valore = XMLValueFromPath(xmlAPE, "datiAttestato|dataScadenza")
        ' The expiry date follows the same empty-text rule and format as the issue date.
        If valore > "" Then txtValidita.Text = AllineaCodice(Day(CDate(valore)), 2) & "/" & AllineaCodice(Month(CDate(valore)), 2) & "/" & AllineaCodice(Year(CDate(valore)), 4)

        ' These come from Dati_Aggiuntivi under xmlAPE's parent and are stored in class fields,
        ' not shown in a control here.
        suACS = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileACS"))
        suVentilazione = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileVentilazione"))
        suIlluminazione = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileIlluminazione"))
        suTrasporto = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|superficieUtileTrasporto"))
        ' etaIlluminazione takes an efficiency value rather than an area, from the same
        ' Dati_Aggiuntivi element.
        etaIlluminazione = LoadNum(XMLValueFromPath(xmlAPE.GetParent, "Dati_Aggiuntivi|efficienzaIlluminazione"))

        ' The Chilkat node references are dropped once all controls are filled.
        xmlOutChild = Nothing
        xmlOut2 = Nothing
        xmlOut1 = Nothing
        xmlOut = Nothing

    End Sub


End Class
