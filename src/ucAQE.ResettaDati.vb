' Adds to the user control a routine that returns the form's inputs and displayed results to a
' blank starting state. It writes straight to the named controls and returns nothing, so whatever
' the form showed before the call is lost.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports C1.WPF.FlexGrid
Imports System.Drawing
Imports C1.WPF
Imports System.Drawing.Imaging


Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Clears or defaults every control it names in one pass. It only changes what the controls
    ''' show; any data the values came from is left alone. Setting IsChecked, Text or SelectedIndex
    ''' on WPF controls raises their change events, so any handlers attached to these controls run
    ''' during the reset, in the order the assignments appear.
    ''' </summary>
    Private Sub resettaDati()
        ' Each option group gets its first choice set to True and every other choice set to False
        ' explicitly. The result is then the same whether or not the radio buttons share a group
        ' that would clear the others automatically.
        optResidenziale.IsChecked = True
        optNonResidenziale.IsChecked = False
        lblDestUso.Text = Nothing
        lblDestUsoCodice.Content = Nothing
        optOggetto1.IsChecked = True
        optOggetto2.IsChecked = False
        optOggetto3.IsChecked = False
        ' The unit count goes back to 1 rather than being emptied, unlike the text fields around
        ' it, so the form starts with one unit and not with a blank count.
        txtNumUnita.Value = 1
        optMotivazione1.IsChecked = True
        optMotivazione2.IsChecked = False
        optMotivazione3.IsChecked = False
        optMotivazione4.IsChecked = False
        optMotivazione5.IsChecked = False
        optMotivazione6.IsChecked = False
        txtAltro.Text = Nothing
        ' Clearing the image source removes any photo shown, so no picture from the previous
        ' record stays on screen.
        imgFoto.Source = Nothing
        lblRegione.Content = Nothing
        lblComune.Content = Nothing
        txtIndirizzo.Text = Nothing
        txtPiano.Text = Nothing
        txtInterno.Text = Nothing
        txtLatGis.Text = Nothing
        txtLongGIS.Text = Nothing
        lblZona.Content = Nothing
        txtAnno.Text = Nothing
        lblSURisc.Content = Nothing
        txtSuRaff.Text = Nothing
        lblVRisc.Content = Nothing
        txtVolumeRaff.Text = Nothing
        txtComune.Text = Nothing
        txtSezione.Text = Nothing
        txtfoglio.Text = Nothing
        txtParticella.Text = Nothing
        txtda1.Text = Nothing
        txtda2.Text = Nothing
        txtda3.Text = Nothing
        txtda4.Text = Nothing
        txtda5.Text = Nothing
        txtda6.Text = Nothing
        txtda7.Text = Nothing
        txtda8.Text = Nothing
        txtAltriSub1.Text = Nothing
        txtAltriSub2.Text = Nothing
        txtAltriSub3.Text = Nothing
        txtAltriSub4.Text = Nothing
        txtAltriSub5.Text = Nothing
        txtAltriSub6.Text = Nothing
        txtAltriSub7.Text = Nothing
        txtAltriSub8.Text = Nothing
        txtAltriSub9.Text = Nothing
        txtAltriSub10.Text = Nothing
        txtAltriSub11.Text = Nothing
        txtAltriSub12.Text = Nothing
        txtAltriSub13.Text = Nothing
        txtAltriSub14.Text = Nothing
        txtAltriSub15.Text = Nothing
        txtAltriSub16.Text = Nothing
        txtAltriSub17.Text = Nothing
        txtAltriSub18.Text = Nothing
        txtAltriSub19.Text = Nothing
        txtAltriSub20.Text = Nothing
        ' All six service checkboxes end up unchecked, so no service stays selected from the
        ' previous record.
        chk1Risc.IsChecked = False
        chk2Raff.IsChecked = False
        chk3Vent.IsChecked = False
        chk4Acs.IsChecked = False
        chk5Ill.IsChecked = False
        chk6Trasp.IsChecked = False
        txtCopertura.Text = Nothing
        txtSTruttura.Text = Nothing
        txtTelaio.Text = Nothing
        txtVetro.Text = Nothing
        txtOmbreggiatura.Text = Nothing
        txtTelaioMetri.Text = Nothing
        txtVetroMetri.Text = Nothing
        txtOmbreggiaturaMetri.Text = Nothing
        ' Labels shown through Content and editable boxes shown through Text are cleared together,
        ' so no value computed for the previous record stays on screen beside the new inputs.
        TxtSUH.Content = Nothing
        TxtSUC.Content = Nothing
        txtSUTot.Text = Nothing
        txtVolH.Content = Nothing
        txtVolC.Text = Nothing
        txtSD.Content = Nothing
        txtSV.Content = Nothing
        txtEPHnd.Content = Nothing
        txtAsol.Content = Nothing
        txtYIE.Content = Nothing
        txtEpglnren.Content = Nothing
        txtEpglRen.Content = Nothing
        txtEpglTot.Content = Nothing
        txtENEspo.Content = Nothing
        txtVettoreEspo.Content = Nothing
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
        ' SelectedIndex -1 leaves the combo box with no selection but keeps its item list, so the
        ' same choices can still be picked after the reset.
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
        ' The numbered fields form parallel sets of twelve, cmbTipoImp, txtAnnoInst, txtCatasto,
        ' cmbVettore and txtPotNom, and all twelve of each set are cleared, so no single numbered
        ' row keeps old values.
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
        ' Like the cmbTipoImp boxes, the cmbVettore boxes keep their items and only lose the
        ' current selection.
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
        ' The lblEta values are display-only labels, so clearing Content is enough to blank them.
        lblEtaACS.Content = Nothing
        lblEtaC.Content = Nothing
        lblEtaH.Content = Nothing
        txtInfo.Text = Nothing
        ' The txt...P fields are a mix of Content labels and Text boxes, and each one is cleared
        ' through the property it actually shows.
        txtNomeP.Content = Nothing
        txtIndirizzoP.Content = Nothing
        txtEmailP.Content = Nothing
        txtTelefonoP.Content = Nothing
        txtTitoloP.Content = Nothing
        txtInfoP.Text = Nothing
        txtOrdineP.Content = Nothing
        ' The last three text boxes are cleared like the rest, and nothing is set after them, so
        ' the routine ends with no field left filled in.
        txtData.Text = Nothing
        txtCodice.Text = Nothing
        txtValidita.Text = Nothing
    End Sub

End Class
