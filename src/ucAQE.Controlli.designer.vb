Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Because these fields are WithEvents, Handles clauses in this class can bind to the controls.
    ''' Each field is Nothing until it is assigned, so no handler or code may touch it before then.
    ''' </summary>
    Friend WithEvents txtAltriSub13 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub14 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub15 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub16 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub17 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub18 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub19 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub20 As System.Windows.Controls.TextBox

    Friend WithEvents chk1Risc As System.Windows.Controls.CheckBox

    Friend WithEvents chk2Raff As System.Windows.Controls.CheckBox

    Friend WithEvents chk3Vent As System.Windows.Controls.CheckBox

    Friend WithEvents chk4Acs As System.Windows.Controls.CheckBox

    Friend WithEvents chk5Ill As System.Windows.Controls.CheckBox

    Friend WithEvents chk6Trasp As System.Windows.Controls.CheckBox

    Friend WithEvents txtCopertura As System.Windows.Controls.TextBox

    Friend WithEvents txtSTruttura As System.Windows.Controls.TextBox

    Friend WithEvents txtTelaio As System.Windows.Controls.TextBox

    Friend WithEvents txtTelaioMetri As System.Windows.Controls.TextBox

    Friend WithEvents txtVetro As System.Windows.Controls.TextBox

    Friend WithEvents txtVetroMetri As System.Windows.Controls.TextBox

    Friend WithEvents txtOmbreggiatura As System.Windows.Controls.TextBox

    Friend WithEvents txtOmbreggiaturaMetri As System.Windows.Controls.TextBox

    ''' <summary>
    ''' TxtSUH is declared as a Label despite its txt prefix, so it only displays a value and takes
    ''' no typing; code must use Content, not Text.
    ''' </summary>
    Friend WithEvents TxtSUH As System.Windows.Controls.Label

    Friend WithEvents TxtSUC As System.Windows.Controls.Label

    Friend WithEvents txtSUTot As System.Windows.Controls.TextBox

    ''' <summary>
    ''' txtVolH is a Label while txtVolC below is a TextBox, so the two volumes are read and written
    ''' through different properties.
    ''' </summary>
    Friend WithEvents txtVolH As System.Windows.Controls.Label

    Friend WithEvents txtVolC As System.Windows.Controls.TextBox

    ''' <summary>
    ''' From here through txtVettoreEspo every txt-named field is a Label, so these figures are
    ''' display-only.
    ''' </summary>
    Friend WithEvents txtSD As System.Windows.Controls.Label

    Friend WithEvents txtSV As System.Windows.Controls.Label

    Friend WithEvents txtEPHnd As System.Windows.Controls.Label

    Friend WithEvents txtAsol As System.Windows.Controls.Label

    Friend WithEvents txtYIE As System.Windows.Controls.Label

    Friend WithEvents txtEpglnren As System.Windows.Controls.Label

    Friend WithEvents txtEpglRen As System.Windows.Controls.Label

    Friend WithEvents txtEpglTot As System.Windows.Controls.Label

    Friend WithEvents txtENEspo As System.Windows.Controls.Label

    Friend WithEvents txtVettoreEspo As System.Windows.Controls.Label

    ''' <summary>
    ''' The fields of one plant row share a numeric suffix from 1 to 6. That suffix is the only link
    ''' between a row's type, year, registry code, power and carrier controls, so keep it aligned
    ''' when adding or renumbering a row.
    ''' </summary>
    Friend WithEvents cmbTipoImp1 As System.Windows.Controls.ComboBox

    Friend WithEvents txtAnnoInst1 As System.Windows.Controls.TextBox

    Friend WithEvents txtCatasto1 As System.Windows.Controls.TextBox

    Friend WithEvents txtPotNom1 As System.Windows.Controls.TextBox

    Friend WithEvents cmbVettore1 As System.Windows.Controls.ComboBox

    Friend WithEvents cmbTipoImp2 As System.Windows.Controls.ComboBox

    Friend WithEvents txtAnnoInst2 As System.Windows.Controls.TextBox

    Friend WithEvents txtCatasto2 As System.Windows.Controls.TextBox

    Friend WithEvents txtPotNom2 As System.Windows.Controls.TextBox

    Friend WithEvents cmbVettore2 As System.Windows.Controls.ComboBox

    Friend WithEvents lblEtaH As System.Windows.Controls.Label

    Friend WithEvents lblEPRenH As System.Windows.Controls.Label

    Friend WithEvents lblEPnRenH As System.Windows.Controls.Label

    Friend WithEvents cmbTipoImp3 As System.Windows.Controls.ComboBox

    Friend WithEvents txtAnnoInst3 As System.Windows.Controls.TextBox

    Friend WithEvents txtCatasto3 As System.Windows.Controls.TextBox

    Friend WithEvents txtPotNom3 As System.Windows.Controls.TextBox

    Friend WithEvents cmbVettore3 As System.Windows.Controls.ComboBox

    Friend WithEvents cmbTipoImp4 As System.Windows.Controls.ComboBox

    Friend WithEvents txtAnnoInst4 As System.Windows.Controls.TextBox

    Friend WithEvents txtCatasto4 As System.Windows.Controls.TextBox

    Friend WithEvents txtPotNom4 As System.Windows.Controls.TextBox

    Friend WithEvents cmbVettore4 As System.Windows.Controls.ComboBox

    Friend WithEvents lblEtaC As System.Windows.Controls.Label

    Friend WithEvents lblEPRenC As System.Windows.Controls.Label

    Friend WithEvents lblEPnRenC As System.Windows.Controls.Label

    Friend WithEvents cmbTipoImp5 As System.Windows.Controls.ComboBox

    Friend WithEvents txtAnnoInst5 As System.Windows.Controls.TextBox

    Friend WithEvents txtCatasto5 As System.Windows.Controls.TextBox

    Friend WithEvents txtPotNom5 As System.Windows.Controls.TextBox

    Friend WithEvents cmbVettore5 As System.Windows.Controls.ComboBox

    Friend WithEvents lblEtaACS As System.Windows.Controls.Label

    Friend WithEvents lblEpRenW As System.Windows.Controls.Label

    Friend WithEvents lblEPnRenW As System.Windows.Controls.Label

    Friend WithEvents cmbTipoImp6 As System.Windows.Controls.ComboBox

    Friend WithEvents txtAnnoInst6 As System.Windows.Controls.TextBox

    Friend WithEvents txtCatasto6 As System.Windows.Controls.TextBox

End Class
