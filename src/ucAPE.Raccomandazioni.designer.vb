Partial Public Class ucAPE

    Inherits System.Windows.Controls.UserControl


#Region " Windows Form Designer generated code "


    ''' <summary>
    ''' Each numbered source row is a check box, a label and a unit combo box that share one numeric
    ''' suffix. Keep the suffixes aligned across all three when adding or removing a row.
    ''' </summary>
    Friend WithEvents cmbFontiUm9 As System.Windows.Controls.ComboBox
    Friend WithEvents chkFonti10 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFonti10 As System.Windows.Controls.Label
    Friend WithEvents cmbFontiUm10 As System.Windows.Controls.ComboBox
    Friend WithEvents chkFonti11 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFonti11 As System.Windows.Controls.Label
    Friend WithEvents cmbFontiUm11 As System.Windows.Controls.ComboBox
    Friend WithEvents chkFonti12 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFonti12 As System.Windows.Controls.Label
    Friend WithEvents cmbFontiUm12 As System.Windows.Controls.ComboBox
    Friend WithEvents chkFonti13 As System.Windows.Controls.CheckBox
    Friend WithEvents lblFonti13 As System.Windows.Controls.Label
    Friend WithEvents cmbFontiUm13 As System.Windows.Controls.ComboBox
    Friend WithEvents chkFonti14 As System.Windows.Controls.CheckBox
    ''' <summary>
    ''' Index 14 exists only as a check box. There is no lblFonti14 or cmbFontiUm14, and the Altro
    ''' and Val combo boxes below carry no number.
    ''' </summary>
    Friend WithEvents cmbFontiAltro As System.Windows.Controls.ComboBox
    Friend WithEvents cmbFontiVal As System.Windows.Controls.ComboBox
    Friend WithEvents cmbFontiUmAltro As System.Windows.Controls.ComboBox
    ''' <summary>
    ''' These fields are declared WithEvents, so assigning another control to one moves any
    ''' Handles-clause handlers to the new instance and detaches them from the old one.
    ''' </summary>
    Friend WithEvents txtEpglnren As System.Windows.Controls.TextBox
    Friend WithEvents txtEpglren As System.Windows.Controls.TextBox
    Friend WithEvents txtCO2 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRen2 As System.Windows.Controls.ComboBox
    Friend WithEvents txtRen2 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRacc2 As System.Windows.Controls.ComboBox
    Friend WithEvents txtTempo2 As System.Windows.Controls.TextBox
    Friend WithEvents cmbClasseRen2 As System.Windows.Controls.ComboBox
    Friend WithEvents txtEpglnrenRacc2 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRen3 As System.Windows.Controls.ComboBox
    Friend WithEvents txtRen3 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRacc3 As System.Windows.Controls.ComboBox
    Friend WithEvents txtTempo3 As System.Windows.Controls.TextBox
    Friend WithEvents cmbClasseRen3 As System.Windows.Controls.ComboBox
    Friend WithEvents txtEpglnrenRacc3 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRen4 As System.Windows.Controls.ComboBox
    Friend WithEvents txtRen4 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRacc4 As System.Windows.Controls.ComboBox
    Friend WithEvents txtTempo4 As System.Windows.Controls.TextBox
    Friend WithEvents cmbClasseRen4 As System.Windows.Controls.ComboBox
    Friend WithEvents txtEpglnrenRacc4 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRen5 As System.Windows.Controls.ComboBox
    Friend WithEvents txtRen5 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRacc5 As System.Windows.Controls.ComboBox
    Friend WithEvents txtTempo5 As System.Windows.Controls.TextBox
    Friend WithEvents cmbClasseRen5 As System.Windows.Controls.ComboBox
    Friend WithEvents txtEpglnrenRacc5 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRen6 As System.Windows.Controls.ComboBox
    Friend WithEvents txtRen6 As System.Windows.Controls.TextBox
    Friend WithEvents cmbRacc6 As System.Windows.Controls.ComboBox
    Friend WithEvents txtTempo6 As System.Windows.Controls.TextBox
    Friend WithEvents cmbClasseRen6 As System.Windows.Controls.ComboBox
    Friend WithEvents txtEpglnrenRacc6 As System.Windows.Controls.TextBox
    ''' <summary>
    ''' Friend scope exposes these controls to any code in the assembly, not just this class.
    ''' </summary>
    Friend WithEvents lblEnEspo As System.Windows.Controls.Label
    Friend WithEvents lblVettoreEspo As System.Windows.Controls.Label
    Friend WithEvents lblVolume As System.Windows.Controls.Label
    Friend WithEvents lblSd As System.Windows.Controls.Label
    Friend WithEvents lblSV As System.Windows.Controls.Label
    Friend WithEvents lblEpHnd As System.Windows.Controls.Label
    Friend WithEvents lblASol As System.Windows.Controls.Label
    Friend WithEvents lblYIE As System.Windows.Controls.Label
#End Region


End Class
