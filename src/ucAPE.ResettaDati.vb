' Returns the user control's data-entry form to a blank starting state in one method, run whenever
' the form must be emptied. It works through the controls group by group. Text boxes and labels
' are emptied, most combo boxes lose their selection, check boxes are unchecked, and six images
' are shown again. A few controls get a fixed default instead: the first cadastre type, the
' "Semplificato" entry at index 1, a unit count of "1" and the first option of each radio group.
' It ends by zeroing several class-level numeric values and a flag, so that later calculations
' start from zero rather than from the last record.
Imports Chilkat
Imports Xceed.Wpf.Toolkit.Primitives
Imports System.Windows.Controls.Primitives
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Windows.Forms
Imports Ionic.Zip

Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Each assignment below is a plain property set, so WPF raises the control's own change event
    ''' (TextChanged, SelectionChanged, Checked/Unchecked) whenever the value actually changes. Any
    ''' handler wired to those events runs partway through this reset and can see some controls
    ''' already cleared and others still holding old values.
    ''' </summary>
    Private Sub resettaDati()
        ' Twenty indexed text boxes are emptied here, and the same twenty indices repeat below
        ' with the Cat1 and Cat2 suffixes. A row added to the form needs a line in each of the
        ' three blocks.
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

        ' Some text boxes are cleared with Nothing and others with an empty string. Both forms
        ' leave the box empty, so either can be used for new fields.
        txtAnno.Text = Nothing
        txtClasse.Text = Nothing
        txtCO2.Text = Nothing
        txtNomeComune1.Text = ""
        txtNomeComune2.Text = ""
        txtComune.Text = ""
        txtComuneCat1.Text = ""
        txtComuneCat2.Text = ""
        ' The three cadastre-type combos go back to index 0, their first entry, rather than -1.
        ' Unlike most combos further down, they never start with no selection.
        cmbTipoCatasto.SelectedIndex = 0
        cmbTipoCatastoCat1.SelectedIndex = 0
        cmbTipoCatastoCat2.SelectedIndex = 0
        ' Eight indexed boxes are emptied in three copies: plain, Cat1 and Cat2, matching the
        ' suffix pattern of the cadastre fields around them.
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

        txtData.Text = Nothing
        txtDataSopral.Text = Nothing
        txtEpgl.Text = Nothing
        txtEpglnren.Text = Nothing
        txtEpglren.Text = Nothing
        txtIndirizzo.Text = Nothing
        txtInterno.Text = Nothing
        txtLatGis.Text = Nothing
        txtLongGIS.Text = Nothing
        txtNumUnita.Text = CStr(1)
        txtPiano.Text = Nothing

        ' These images are switched back to Visible on every reset, so whatever hid them during
        ' editing has to hide them again for the next record.
        imgBlknInv1.Visibility = Visibility.Visible
        imgBlknInv2.Visibility = Visibility.Visible
        imgBlknInv3.Visibility = Visibility.Visible
        imgBlknEst1.Visibility = Visibility.Visible
        imgBlknEst2.Visibility = Visibility.Visible
        imgBlknEst3.Visibility = Visibility.Visible

        txtClasseSeNuovi.Text = ""
        txtEpSeNuovi.Text = ""
        txtVolumeRaff.Text = Nothing
        TxtSuRaff.Text = Nothing
        txtZero.Text = Nothing

        ' Most labels are cleared through Content. lblDestUso, lblDichiarazione and lblInfoagg are
        ' cleared through Text instead, which shows they are a different control type. Use the
        ' property that matches the control's type when adding a label here.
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


        ' Six numbered groups follow, each resetting the same six controls: three combos set to no
        ' selection (-1) and three emptied text boxes. The seventh position has only its class
        ' combo and txtEpglRacc.
        cmbRen1.SelectedIndex = -1
        txtRen1.Text = ""
        cmbRacc1.SelectedIndex = -1
        txtTempo1.Text = ""
        cmbClasseRen1.SelectedIndex = -1
        txtEpglnrenRacc1.Text = ""


        cmbRen2.SelectedIndex = -1
        txtRen2.Text = ""
        cmbRacc2.SelectedIndex = -1
        txtTempo2.Text = ""
        cmbClasseRen2.SelectedIndex = -1
        txtEpglnrenRacc2.Text = ""


        cmbRen3.SelectedIndex = -1
        txtRen3.Text = ""
        cmbRacc3.SelectedIndex = -1
        txtTempo3.Text = ""
        cmbClasseRen3.SelectedIndex = -1
        txtEpglnrenRacc3.Text = ""


        cmbRen4.SelectedIndex = -1
        txtRen4.Text = ""
        cmbRacc4.SelectedIndex = -1
        txtTempo4.Text = ""
        cmbClasseRen4.SelectedIndex = -1
        txtEpglnrenRacc4.Text = ""


        cmbRen5.SelectedIndex = -1
        txtRen5.Text = ""
        cmbRacc5.SelectedIndex = -1
        txtTempo5.Text = ""
        cmbClasseRen5.SelectedIndex = -1
        txtEpglnrenRacc5.Text = ""


        cmbRen6.SelectedIndex = -1
        txtRen6.Text = ""
        cmbRacc6.SelectedIndex = -1
        txtTempo6.Text = ""
        cmbClasseRen6.SelectedIndex = -1
        txtEpglnrenRacc6.Text = ""


        cmbClasseRen7.SelectedIndex = -1
        txtEpglRacc.Text = ""


        ' Indices 1 to 12 appear across five lists: cmbTipoImp, txtAnnoInst, txtCatasto,
        ' cmbVettore and txtPotNom. The same index in each list forms one row. A row added to the
        ' form needs a line in all five blocks.
        cmbTipoImp1.SelectedIndex = -1
        cmbTipoImp2.SelectedIndex = -1
        cmbTipoImp3.SelectedIndex = -1
        cmbTipoImp4.SelectedIndex = -1
        cmbTipoImp5.SelectedIndex = -1
        cmbTipoImp6.SelectedIndex = -1
        cmbTipoImp7.SelectedIndex = -1
        cmbTipoImp8.SelectedIndex = -1
        cmbTipoImp9.SelectedIndex = -1
        cmbTipoImp10.SelectedIndex = -1
        cmbTipoImp11.SelectedIndex = -1
        cmbTipoImp12.SelectedIndex = -1

        txtAnnoInst1.Text = Nothing
        txtAnnoInst2.Text = Nothing
        txtAnnoInst3.Text = Nothing
        txtAnnoInst4.Text = Nothing
        txtAnnoInst5.Text = Nothing
        txtAnnoInst6.Text = Nothing
        txtAnnoInst7.Text = Nothing
        txtAnnoInst8.Text = Nothing
        txtAnnoInst9.Text = Nothing
        txtAnnoInst10.Text = Nothing
        txtAnnoInst11.Text = Nothing
        txtAnnoInst12.Text = Nothing

        txtCatasto1.Text = Nothing
        txtCatasto2.Text = Nothing
        txtCatasto3.Text = Nothing
        txtCatasto4.Text = Nothing
        txtCatasto5.Text = Nothing
        txtCatasto6.Text = Nothing
        txtCatasto7.Text = Nothing
        txtCatasto8.Text = Nothing
        txtCatasto9.Text = Nothing
        txtCatasto10.Text = Nothing
        txtCatasto11.Text = Nothing
        txtCatasto12.Text = Nothing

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

        txtPotNom1.Text = Nothing
        txtPotNom2.Text = Nothing
        txtPotNom3.Text = Nothing
        txtPotNom4.Text = Nothing
        txtPotNom5.Text = Nothing
        txtPotNom6.Text = Nothing
        txtPotNom7.Text = Nothing
        txtPotNom8.Text = Nothing
        txtPotNom9.Text = Nothing
        txtPotNom10.Text = Nothing
        txtPotNom11.Text = Nothing
        txtPotNom12.Text = Nothing

        lblEtaACS.Content = Nothing
        lblEtaC.Content = Nothing
        lblEtaH.Content = Nothing

        ' These three combos have their Items emptied, not just their selection removed. They
        ' offer no entries until something fills them again.
        cmbFontiAltro.Items.Clear()
        cmbFontiUmAltro.Items.Clear()
        cmbFontiVal.Items.Clear()
        ' Fourteen check boxes are unchecked here. The lblFonti labels and cmbFontiUm combos that
        ' follow run from 1 to 13.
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
        lblSd.Content = Nothing
        lblSURisc.Content = Nothing
        lblSV.Content = Nothing
        lbltelefono.Content = Nothing
        lblTitolo.Content = Nothing
        lblVettoreEspo.Content = Nothing
        lblVolume.Content = Nothing
        lblVRisc.Content = Nothing
        lblZona.Content = Nothing
        lblEpHnd.Content = Nothing
        lblASol.Content = Nothing
        lblYIE.Content = Nothing

        TxtSuRaff.Text = Nothing

        ' These combos get fixed starting choices: cmbSemplificato the entry at index 1,
        ' cmbSoftware the first entry, and cmbSopralluoghi no selection.
        cmbSemplificato.SelectedIndex = 1
        cmbSoftware.SelectedIndex = 0
        cmbSopralluoghi.SelectedIndex = -1
        ' Both residential options are set explicitly. The result then holds whether or not the
        ' two radio buttons share a group, in which case checking one would clear the other
        ' anyway.
        optResidenziale.IsChecked = True
        optNonResidenziale.IsChecked = False
        ' The first motivation option is checked and txtAltro is disabled in the same step, so the
        ' form starts with that box locked.
        optMotivazione1.IsChecked = True
        txtAltro.IsEnabled = False
        optOggetto1.IsChecked = True

        imgFoto.Source = Nothing

        txtCodice.Text = Nothing
        txtValidita.Text = Nothing

        ' These are class-level values, not controls. chkCombinatoER is given False directly
        ' rather than through IsChecked. Zeroing them here keeps amounts from a previous record
        ' out of whatever reads them next.
        suIlluminazione = 0
        suVentilazione = 0
        suACS = 0
        suTrasporto = 0
        etaIlluminazione = 0
        chkCombinatoER = False

    End Sub


End Class
