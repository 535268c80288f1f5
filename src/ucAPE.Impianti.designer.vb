Imports System.Windows.Controls
Partial Public Class ucAPE
    Inherits UserControl

    Friend WithEvents txtCatasto1 As TextBox
    Friend WithEvents txtPotNom1 As TextBox
    Friend WithEvents cmbTipoImp2 As ComboBox
    Friend WithEvents txtAnnoInst2 As TextBox
    Friend WithEvents txtCatasto2 As TextBox
    Friend WithEvents txtPotNom2 As TextBox
    Friend WithEvents cmbVettore2 As ComboBox
    ''' <summary>
    ''' Result labels carry a letter suffix instead of a number. They follow the numbered input
    ''' groups they sit after and display results only.
    ''' </summary>
    Friend WithEvents lblEtaH As Label
    Friend WithEvents lblEPRenH As Label
    Friend WithEvents lblEPnRenH As Label
    Friend WithEvents txtAnnoInst3 As TextBox
    Friend WithEvents txtCatasto3 As TextBox
    Friend WithEvents txtPotNom3 As TextBox
    Friend WithEvents cmbVettore3 As ComboBox
    Friend WithEvents cmbTipoImp4 As ComboBox
    Friend WithEvents txtAnnoInst4 As TextBox
    Friend WithEvents txtCatasto4 As TextBox
    Friend WithEvents txtPotNom4 As TextBox
    Friend WithEvents cmbVettore4 As ComboBox
    Friend WithEvents lblEtaC As Label
    Friend WithEvents txtAnnoInst5 As TextBox
    Friend WithEvents txtCatasto5 As TextBox
    Friend WithEvents txtPotNom5 As TextBox
    Friend WithEvents cmbVettore5 As ComboBox
    Friend WithEvents lblEtaACS As Label
    Friend WithEvents cmbTipoImp6 As ComboBox
    Friend WithEvents txtAnnoInst6 As TextBox
    Friend WithEvents txtCatasto6 As TextBox
    Friend WithEvents txtPotNom6 As TextBox
    Friend WithEvents cmbVettore6 As ComboBox
    Friend WithEvents cmbTipoImp7 As ComboBox
    Friend WithEvents txtAnnoInst7 As TextBox
    Friend WithEvents txtCatasto7 As TextBox
    Friend WithEvents txtPotNom7 As TextBox
    Friend WithEvents cmbVettore7 As ComboBox
    Friend WithEvents cmbTipoImp8 As ComboBox
    Friend WithEvents txtAnnoInst8 As TextBox
    Friend WithEvents txtCatasto8 As TextBox
    Friend WithEvents txtPotNom8 As TextBox
    Friend WithEvents cmbVettore8 As ComboBox
    Friend WithEvents txtAnnoInst9 As TextBox
    Friend WithEvents txtCatasto9 As TextBox
    Friend WithEvents txtPotNom9 As TextBox
    Friend WithEvents cmbVettore9 As ComboBox
    Friend WithEvents txtAnnoInst10 As TextBox
    Friend WithEvents txtCatasto10 As TextBox
    Friend WithEvents txtPotNom10 As TextBox
    Friend WithEvents cmbVettore10 As ComboBox
    Friend WithEvents txtAnnoInst11 As TextBox

End Class
