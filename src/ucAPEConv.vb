' Resets an energy-certificate form to a blank state and reads intended-use codes from a Chilkat
' XML tree. resettaDati clears the form's text boxes, labels, check boxes and combo selections. It
' also rebuilds the three plant lists, each holding one empty cImpiantoConv row, rebinds their
' grids and zeroes several class-level values. CaricaDestinazioniUso reads the building's use
' description and those of flagged zones, joins the distinct codes and sets the residential and
' non-residential options from them. Option Compare Text makes every "=", "<>" and InStr
' comparison here case-insensitive.
Option Compare Text
Imports System.Collections.ObjectModel
Imports System.Windows.Threading
Imports Chilkat
Imports Fluent
Imports System.Windows.Controls.Primitives
Imports C1.WPF
Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Clears three parallel sets of cadastral fields: a base set and the Cat1 and Cat2 sets, each
    ''' with twenty AltriSub boxes, eight da boxes, foglio, particella, sezione, comune and a
    ''' cadastre-type combo. Defaults are then applied to the options and combos further down.
    ''' </summary>
    Private Sub resettaDati()

        txtAltriSub1.Text = ""
        txtAltriSub2.Text = ""
        txtAltriSub3.Text = ""
        txtAltriSub4.Text = ""
        txtAltriSub5.Text = ""
        txtAltriSub6.Text = ""
        txtAltriSub7.Text = ""
        txtAltriSub8.Text = ""
        txtAltriSub9.Text = ""
        txtAltriSub10.Text = ""
        txtAltriSub11.Text = ""
        txtAltriSub12.Text = ""
        txtAltriSub13.Text = ""
        txtAltriSub14.Text = ""
        txtAltriSub15.Text = ""
        txtAltriSub16.Text = ""
        txtAltriSub17.Text = ""
        txtAltriSub18.Text = ""
        txtAltriSub19.Text = ""
        txtAltriSub20.Text = ""
        txtAltriSub1Cat1.Text = ""
        txtAltriSub2Cat1.Text = ""
        txtAltriSub3Cat1.Text = ""
        txtAltriSub4Cat1.Text = ""
        txtAltriSub5Cat1.Text = ""
        txtAltriSub6Cat1.Text = ""
        txtAltriSub7Cat1.Text = ""
        txtAltriSub8Cat1.Text = ""
        txtAltriSub9Cat1.Text = ""
        txtAltriSub10Cat1.Text = ""
        txtAltriSub11Cat1.Text = ""
        txtAltriSub12Cat1.Text = ""
        txtAltriSub13Cat1.Text = ""
        txtAltriSub14Cat1.Text = ""
        txtAltriSub15Cat1.Text = ""
        txtAltriSub16Cat1.Text = ""
        txtAltriSub17Cat1.Text = ""
        txtAltriSub18Cat1.Text = ""
        txtAltriSub19Cat1.Text = ""
        txtAltriSub20Cat1.Text = ""
        txtAltriSub1Cat2.Text = ""
        txtAltriSub2Cat2.Text = ""
        txtAltriSub3Cat2.Text = ""
        txtAltriSub4Cat2.Text = ""
        txtAltriSub5Cat2.Text = ""
        txtAltriSub6Cat2.Text = ""
        txtAltriSub7Cat2.Text = ""
        txtAltriSub8Cat2.Text = ""
        txtAltriSub9Cat2.Text = ""
        txtAltriSub10Cat2.Text = ""
        txtAltriSub11Cat2.Text = ""
        txtAltriSub12Cat2.Text = ""
        txtAltriSub13Cat2.Text = ""
        txtAltriSub14Cat2.Text = ""
        txtAltriSub15Cat2.Text = ""
        txtAltriSub16Cat2.Text = ""
        txtAltriSub17Cat2.Text = ""
        txtAltriSub18Cat2.Text = ""
        txtAltriSub19Cat2.Text = ""
        txtAltriSub20Cat2.Text = ""

        txtAnno.Text = Nothing
        txtClasse.Text = Nothing
        txtCO2.Text = Nothing
        txtNomeComune1.Text = ""
        txtNomeComune2.Text = ""
        txtComune.Text = ""
        txtComuneCat1.Text = ""
        txtComuneCat2.Text = ""
        ' Index 0 selects the first cadastre type instead of clearing the selection, so the three
        ' combos start with a value; the plant combos below use -1 to show none.
        cmbTipoCatasto.SelectedIndex = 0
        cmbTipoCatastoCat1.SelectedIndex = 0
        cmbTipoCatastoCat2.SelectedIndex = 0
        txtda1.Text = ""
        txtda2.Text = ""
        txtda3.Text = ""
        txtda4.Text = ""
        txtda5.Text = ""
        txtda6.Text = ""
        txtda7.Text = ""
        txtda8.Text = ""
        txtda1Cat1.Text = ""
        txtda2Cat1.Text = ""
        txtda3Cat1.Text = ""
        txtda4Cat1.Text = ""
        txtda5Cat1.Text = ""
        txtda6Cat1.Text = ""
        txtda7Cat1.Text = ""
        txtda8Cat1.Text = ""
        txtda1Cat2.Text = ""
        txtda2Cat2.Text = ""
        txtda3Cat2.Text = ""
        txtda4Cat2.Text = ""
        txtda5Cat2.Text = ""
        txtda6Cat2.Text = ""
        txtda7Cat2.Text = ""
        txtda8Cat2.Text = ""
        txtfoglio.Text = ""
        txtfoglioCat1.Text = ""
        txtfoglioCat2.Text = ""
        txtParticella.Text = Nothing
        txtParticellaCat1.Text = Nothing
        txtParticellaCat2.Text = Nothing
        txtSezione.Text = Nothing
        txtSezioneCat1.Text = Nothing
        txtSezioneCat2.Text = Nothing
        txtAltro.Text = ""
        txtData.Text = Nothing
        txtDataSopral.Text = Nothing
        txtEpgl.Text = Nothing
        txtEpglnren.Text = Nothing
        txtEpglren.Text = Nothing
        txtIndirizzo.Text = Nothing
        txtInterno.Text = Nothing
        txtLatGis.Text = Nothing
        txtLongGIS.Text = Nothing
        ' The integer is converted to the text "1", so the form starts with one unit rather than
        ' an empty count.
        txtNumUnita.Text = 1
        txtPiano.Text = Nothing
        ' The six placeholder images become visible again, hiding nothing that earlier loading may
        ' have replaced.
        imgBlknInv1.Visibility = Visibility.Visible
        imgBlknInv2.Visibility = Visibility.Visible
        imgBlknInv3.Visibility = Visibility.Visible
        imgBlknEst1.Visibility = Visibility.Visible
        imgBlknEst2.Visibility = Visibility.Visible
        imgBlknEst3.Visibility = Visibility.Visible
        txtVolumeRaff.Text = Nothing
        TxtSuRaff.Text = Nothing
        txtZero.Text = Nothing
        lblComune.Content = Nothing
        lblDestUso.Text = ""
        lblDestUsoIndex.Content = Nothing
        lblDichiarazione.Text = Nothing
        lblEmail.Content = Nothing
        lblEnEspo.Content = Nothing
        lblepglnrif.Content = Nothing
        lblEphndlim.Content = Nothing
        lblEmail.Content = Nothing
        lblEnEspo.Content = Nothing
        lblepglnrif.Content = Nothing
        lblEphndlim.Content = Nothing
        lblEPnRenC.Content = Nothing
        lblEPnRenH.Content = Nothing
        lblEPnRenIll.Content = Nothing
        lblEPnRenT.Content = Nothing
        lblEPnRenVent.Content = Nothing
        lblEPnRenW.Content = Nothing
        lblEpRenW.Content = Nothing
        lblEPRenH.Content = Nothing
        lblEPRenC.Content = Nothing
        lblEpRenIll.Content = Nothing
        lblEPRenT.Content = Nothing
        lblEpRenVent.Content = Nothing

        ' Fresh collections drop every plant row from the previous load, and each gets one blank
        ' row so its grid shows a row ready for editing.
        lstRiscaldamento = New ObservableCollection(Of cImpiantoConv)
        lstRaffrescamento = New ObservableCollection(Of cImpiantoConv)
        lstAcs = New ObservableCollection(Of cImpiantoConv)
        lstRiscaldamento.Add(New cImpiantoConv)
        lstRaffrescamento.Add(New cImpiantoConv)
        lstAcs.Add(New cImpiantoConv)

        ' Rebinding is needed because the grids still point at the old collections; assigning new
        ' ones to the fields alone would leave the stale rows on screen.
        grdRiscaldamento.ItemsSource = lstRiscaldamento
        grdRaffrescamento.ItemsSource = lstRaffrescamento
        grdAcs.ItemsSource = lstAcs
        cmbTipoImp6.SelectedIndex = -1
        cmbTipoImp7.SelectedIndex = -1
        cmbTipoImp8.SelectedIndex = -1
        cmbTipoImp9.SelectedIndex = -1
        cmbTipoImp10.SelectedIndex = -1
        cmbTipoImp11.SelectedIndex = -1
        cmbTipoImp12.SelectedIndex = -1
        txtAnnoInst6.Text = Nothing
        txtAnnoInst7.Text = Nothing
        txtAnnoInst8.Text = Nothing
        txtAnnoInst9.Text = Nothing
        txtAnnoInst10.Text = Nothing
        txtAnnoInst11.Text = Nothing
        txtAnnoInst12.Text = Nothing
        txtCatasto6.Text = Nothing
        txtCatasto7.Text = Nothing
        txtCatasto8.Text = Nothing
        txtCatasto9.Text = Nothing
        txtCatasto10.Text = Nothing
        txtCatasto11.Text = Nothing
        txtCatasto12.Text = Nothing
        cmbVettore6.SelectedIndex = -1
        cmbVettore7.SelectedIndex = -1
        cmbVettore8.SelectedIndex = -1
        cmbVettore9.SelectedIndex = -1
        cmbVettore10.SelectedIndex = -1
        cmbVettore11.SelectedIndex = -1
        cmbVettore12.SelectedIndex = -1
        txtPotNom6.Text = Nothing
        txtPotNom7.Text = Nothing
        txtPotNom8.Text = Nothing
        txtPotNom9.Text = Nothing
        txtPotNom10.Text = Nothing
        txtPotNom11.Text = Nothing
        txtPotNom12.Text = Nothing
        ' These three combos lose their items, not just their selection, so they must be filled
        ' again before use. Items.Clear works only while a combo is filled through Items and not
        ' through ItemsSource.
        cmbFontiAltro.Items.Clear()
        cmbFontiUmAltro.Items.Clear()
        cmbFontiVal.Items.Clear()


        chkFonti1.IsChecked = False
        chkFonti2.IsChecked = False
        chkFonti3.IsChecked = False
        chkFonti4.IsChecked = False
        chkFonti5.IsChecked = False
        chkFonti6.IsChecked = False
        chkFonti7.IsChecked = False
        chkFonti8.IsChecked = False
        chkFonti9.IsChecked = False
        chkFonti10.IsChecked = False
        chkFonti11.IsChecked = False
        chkFonti12.IsChecked = False
        chkFonti13.IsChecked = False
        chkFonti14.IsChecked = False
        lblFonti1.Content = Nothing
        lblFonti2.Content = Nothing
        lblFonti3.Content = Nothing
        lblFonti4.Content = Nothing
        lblFonti5.Content = Nothing
        lblFonti6.Content = Nothing
        lblFonti7.Content = Nothing
        lblFonti8.Content = Nothing
        lblFonti9.Content = Nothing
        lblFonti10.Content = Nothing
        lblFonti11.Content = Nothing
        lblFonti12.Content = Nothing
        lblFonti13.Content = Nothing
        cmbFontiUm1.SelectedIndex = -1
        cmbFontiUm2.SelectedIndex = -1
        cmbFontiUm3.SelectedIndex = -1
        cmbFontiUm4.SelectedIndex = -1
        cmbFontiUm5.SelectedIndex = -1
        cmbFontiUm6.SelectedIndex = -1
        cmbFontiUm7.SelectedIndex = -1
        cmbFontiUm8.SelectedIndex = -1
        cmbFontiUm9.SelectedIndex = -1
        cmbFontiUm10.SelectedIndex = -1
        cmbFontiUm11.SelectedIndex = -1
        cmbFontiUm12.SelectedIndex = -1
        cmbFontiUm13.SelectedIndex = -1


        txtCAP.Text = Nothing
        lblGG.Content = Nothing
        lblIndirizzo.Content = Nothing
        lblInfoagg.Text = Nothing
        lblIstat.Content = Nothing
        lblNome.Content = Nothing
        lblCognome.Content = Nothing
        lblDenominazione.Content = Nothing
        lblOrdine.Content = Nothing
        lblRegione.Content = Nothing
        lblProvincia.Content = Nothing
        lblSd.Text = Nothing
        lblSURisc.Content = Nothing
        lblSV.Text = Nothing
        lbltelefono.Content = Nothing
        lblTitolo.Content = Nothing
        lblVettoreEspo.Content = Nothing
        lblVolume.Text = Nothing
        lblVRisc.Text = Nothing
        lblZona.Content = Nothing
        lblEpHnd.Content = Nothing
        lblASol.Content = Nothing
        lblYIE.Content = Nothing
        TxtSuRaff.Text = Nothing
        ' Defaults for a new form: the second simplified-mode entry, the first software entry and
        ' no inspection choice.
        cmbSemplificato.SelectedIndex = 1
        cmbSoftware.SelectedIndex = 0
        cmbSopralluoghi.SelectedIndex = -1
        ' Residential, motivation 6 and object 1 are the starting choices. CaricaDestinazioniUso
        ' later overwrites both residential options from the XML.
        optResidenziale.IsChecked = True
        optNonResidenziale.IsChecked = False
        optMotivazione1.IsChecked = False
        optMotivazione6.IsChecked = True
        optOggetto1.IsChecked = True
        imgFoto.Source = Nothing
        txtCodice.Text = Nothing
        txtValidita.Text = Nothing
        ' Class-level values shared with other members are zeroed. chkCombinatoER is assigned
        ' False directly, so it is a Boolean value, not a check box.
        suIlluminazione = 0
        suVentilazione = 0
        suACS = 0
        suTrasporto = 0
        etaIlluminazione = 0
        chkCombinatoER = False
    End Sub

    ''' <summary>
    ''' Returns the use codes found, joined with " - ". The result is an empty string when there is
    ''' neither an EP|Edificio node nor a flagged zone. As side effects, it sets optNonResidenziale
    ''' and optResidenziale.
    ''' </summary>
    Private Function CaricaDestinazioniUso(ByVal xn As Chilkat.Xml) As String
        Dim xDest As Chilkat.Xml
        Dim posvirgola As Integer
        Dim stringa As String
        Dim Destinazione As String = ""
        ' Cleared first so that only codes found in this XML can mark the certificate as
        ' non-residential.
        optNonResidenziale.IsChecked = False
        ' A Nothing result from the path lookup skips the building step, and the zones alone then
        ' decide the codes.
        xDest = XMLPointerToPath(xn, "EP|Edificio")
        If Not xDest Is Nothing Then
            stringa = XMLValueFromPath(xDest, "Destinazione_Uso|Descrizione")
            ' The code is the text before the first "-"; without one, the whole description is
            ' taken. For example, "E.1 (1) - text" gives "E.1 (1) ", with a trailing space, which
            ' is why the comparisons trim.
            posvirgola = InStr(1, stringa, "-", vbTextCompare)
            Destinazione = Left(stringa, If(posvirgola > 0, posvirgola - 1, Len(stringa)))
            ' Trim on both sides absorbs the trailing space left by the cut. Because of Option
            ' Compare Text, "e.1 (1)" also counts as residential. Any other code, such as "E.2",
            ' marks the certificate non-residential.
            If Trim(Destinazione) <> Trim("E.1 (1)") And Trim(Destinazione) <> Trim("E.1 (2)") Then optNonResidenziale.IsChecked = True
        End If
        ' The walk starts at the first Zona node and follows NextSibling without checking the tag
        ' name, so any later sibling carrying the attribute is also read.
        xDest = XMLPointerToPath(xn, "EP|Zona")
        While Not xDest Is Nothing
            ' Only nodes whose ApeConvenzionale attribute equals "True", ignoring case, add their
            ' use code.
            If xDest.GetAttrValue("ApeConvenzionale") = "True" Then
                stringa = XMLValueFromPath(xDest, "Destinazione_Uso|Descrizione")
                posvirgola = InStr(1, stringa, "-", vbTextCompare)
                Dim stringDest As String = Left(stringa, If(posvirgola > 0, posvirgola - 1, Len(stringa)))
                ' Duplicates are skipped by a substring test. If Destinazione is "E.1 (1) " and
                ' the zone gives "E.1 (1) ", InStr finds it and nothing is added. A shorter code
                ' that appears inside an earlier one, such as "E.1", is skipped too. An empty code
                ' is always skipped, since InStr returns the start position for an empty search
                ' string.
                If InStr(1, Destinazione, stringDest, vbTextCompare) = 0 Then
                    ' The first code is taken as is, and later ones follow a separator. For
                    ' example, "E.1 (1) " plus "E.2 " gives "E.1 (1)  - E.2 ".
                    Destinazione = If(Destinazione = "", stringDest, Destinazione & " - " & stringDest)
                    If Trim(stringDest) <> Trim("E.1 (1)") And Trim(stringDest) <> Trim("E.1 (2)") Then optNonResidenziale.IsChecked = True
                End If
            End If
            ' NextSibling returns Nothing after the last node, which ends the loop.
            xDest = xDest.NextSibling
        End While

        ' Residential is set when either E.1 code appears anywhere in the joined string, not only
        ' when every code is residential. For example, "E.2  - E.1 (2) " sets optResidenziale to
        ' True while optNonResidenziale was already set to True by "E.2".
        If InStr(1, Trim(Destinazione), Trim("E.1 (1)"), vbTextCompare) = 0 And InStr(1, Trim(Destinazione), Trim("E.1 (2)"), vbTextCompare) = 0 Then
            optResidenziale.IsChecked = False
        Else
            optResidenziale.IsChecked = True
        End If

        ' The joined codes keep the spaces left by each cut, so callers that compare them should
        ' trim.
        Return Destinazione

    End Function

End Class
