Imports System.Windows.Controls.Primitives

Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these boxes. Because the fields are Friend, any code
    ''' in the assembly can assign a new control, which moves those handlers to it and detaches them
    ''' from the old one.
    ''' </summary>
    Friend WithEvents txtAltriSub9Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub10Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub11Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub12Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub13Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub14Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub15Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub16Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub17Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub18Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub19Cat2 As System.Windows.Controls.TextBox

    Friend WithEvents txtAltriSub20Cat2 As System.Windows.Controls.TextBox

    ''' <summary>
    ''' Typed as Grid despite the prefix, so code that reaches it handles a panel with children, not
    ''' an image source.
    ''' </summary>
    Friend WithEvents imgBlknInv1 As System.Windows.Controls.Grid

    Friend WithEvents imgBlknInv2 As System.Windows.Controls.Grid

    Friend WithEvents imgBlknInv3 As System.Windows.Controls.Grid

    Friend WithEvents imgBlknEst1 As System.Windows.Controls.Grid

    Friend WithEvents imgBlknEst2 As System.Windows.Controls.Grid

    Friend WithEvents imgBlknEst3 As System.Windows.Controls.Grid

    Friend WithEvents txtZero As System.Windows.Controls.TextBox

    Friend WithEvents txtClasse As System.Windows.Controls.TextBox

    Friend WithEvents txtEpgl As System.Windows.Controls.TextBox

    ''' <summary>
    ''' For numbers 1 to 13, each checkbox shares its number with one label and one unit combo box,
    ''' so renumbering one of the three means renumbering the others.
    ''' </summary>
    Friend WithEvents chkFonti1 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti1 As System.Windows.Controls.Label

    Friend WithEvents chkFonti2 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti2 As System.Windows.Controls.Label

    Friend WithEvents chkFonti3 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti3 As System.Windows.Controls.Label

    Friend WithEvents chkFonti4 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti4 As System.Windows.Controls.Label

    Friend WithEvents chkFonti5 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti5 As System.Windows.Controls.Label

    Friend WithEvents chkFonti6 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti6 As System.Windows.Controls.Label

    Friend WithEvents chkFonti7 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti7 As System.Windows.Controls.Label

    Friend WithEvents chkFonti8 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti8 As System.Windows.Controls.Label

    Friend WithEvents chkFonti9 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti9 As System.Windows.Controls.Label

    Friend WithEvents chkFonti10 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti10 As System.Windows.Controls.Label

    Friend WithEvents chkFonti11 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti11 As System.Windows.Controls.Label

    Friend WithEvents chkFonti12 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti12 As System.Windows.Controls.Label

    Friend WithEvents chkFonti13 As System.Windows.Controls.CheckBox

    Friend WithEvents lblFonti13 As System.Windows.Controls.Label

    ''' <summary>
    ''' Number 14 has no lblFonti or cmbFontiUm field of its own; the next three combo boxes are
    ''' declared right after it instead.
    ''' </summary>
    Friend WithEvents chkFonti14 As System.Windows.Controls.CheckBox

    Friend WithEvents cmbFontiAltro As System.Windows.Controls.ComboBox

    Friend WithEvents cmbFontiVal As System.Windows.Controls.ComboBox

    Friend WithEvents cmbFontiUmAltro As System.Windows.Controls.ComboBox

    Friend WithEvents txtEpglnren As System.Windows.Controls.TextBox

    Friend WithEvents txtEpglren As System.Windows.Controls.TextBox

    Friend WithEvents txtCO2 As System.Windows.Controls.TextBox

    ''' <summary>
    ''' Unlike the TextBox fields, these labels show their value through Content.
    ''' </summary>
    Friend WithEvents lblEnEspo As System.Windows.Controls.Label

    Friend WithEvents lblVettoreEspo As System.Windows.Controls.Label

    ''' <summary>
    ''' lblVolume, lblSd and lblSV are declared as TextBox, not Label, so their value goes through
    ''' Text rather than Content.
    ''' </summary>
    Friend WithEvents lblVolume As System.Windows.Controls.TextBox

    Friend WithEvents lblSd As System.Windows.Controls.TextBox

    Friend WithEvents lblSV As System.Windows.Controls.TextBox

    Friend WithEvents lblEpHnd As System.Windows.Controls.Label

End Class
