Imports System.Windows.Controls
Imports System.Windows.Xps.Packaging
Imports System.IO.Packaging

Partial Public Class ucAPE
    Inherits Global.System.Windows.Controls.UserControl

    ''' <summary>
    ''' Second cadastral record: a type choice, section, sheet and parcel, eight sub-unit boxes,
    ''' then twenty more. WithEvents lets Handles clauses anywhere in this partial class attach to
    ''' these fields, so renaming a field means renaming those clauses too.
    ''' </summary>
    Friend WithEvents cmbTipoCatastoCat2 As ComboBox
    Friend WithEvents txtSezioneCat2 As TextBox
    Friend WithEvents txtfoglioCat2 As TextBox
    Friend WithEvents txtParticellaCat2 As TextBox
    Friend WithEvents txtda1Cat2 As TextBox
    Friend WithEvents txtda2Cat2 As TextBox
    Friend WithEvents txtda3Cat2 As TextBox
    Friend WithEvents txtda4Cat2 As TextBox
    Friend WithEvents txtda5Cat2 As TextBox
    Friend WithEvents txtda6Cat2 As TextBox
    Friend WithEvents txtda7Cat2 As TextBox
    Friend WithEvents txtda8Cat2 As TextBox
    Friend WithEvents txtAltriSub1Cat2 As TextBox
    Friend WithEvents txtAltriSub2Cat2 As TextBox
    Friend WithEvents txtAltriSub3Cat2 As TextBox
    Friend WithEvents txtAltriSub4Cat2 As TextBox
    Friend WithEvents txtAltriSub5Cat2 As TextBox
    Friend WithEvents txtAltriSub6Cat2 As TextBox
    Friend WithEvents txtAltriSub7Cat2 As TextBox
    Friend WithEvents txtAltriSub8Cat2 As TextBox
    Friend WithEvents txtAltriSub9Cat2 As TextBox
    Friend WithEvents txtAltriSub10Cat2 As TextBox
    Friend WithEvents txtAltriSub11Cat2 As TextBox
    Friend WithEvents txtAltriSub12Cat2 As TextBox
    Friend WithEvents txtAltriSub13Cat2 As TextBox
    Friend WithEvents txtAltriSub14Cat2 As TextBox
    Friend WithEvents txtAltriSub15Cat2 As TextBox
    Friend WithEvents txtAltriSub16Cat2 As TextBox
    Friend WithEvents txtAltriSub17Cat2 As TextBox
    Friend WithEvents txtAltriSub18Cat2 As TextBox
    Friend WithEvents txtAltriSub19Cat2 As TextBox
    Friend WithEvents txtAltriSub20Cat2 As TextBox
    ''' <summary>
    ''' Typed as Grid despite the names, so only Grid members can be used on these six.
    ''' </summary>
    Friend WithEvents imgBlknInv1 As Global.System.Windows.Controls.Grid
    Friend WithEvents imgBlknInv2 As Global.System.Windows.Controls.Grid
    Friend WithEvents imgBlknInv3 As Global.System.Windows.Controls.Grid
    Friend WithEvents imgBlknEst1 As Global.System.Windows.Controls.Grid
    Friend WithEvents imgBlknEst2 As Global.System.Windows.Controls.Grid
    Friend WithEvents imgBlknEst3 As Global.System.Windows.Controls.Grid
    Friend WithEvents txtZero As TextBox
    Friend WithEvents txtClasse As TextBox
    Friend WithEvents txtEpgl As TextBox
    ''' <summary>
    ''' For new buildings the class is free text; for existing ones it is picked from a ComboBox, so
    ''' reading the two values takes different code.
    ''' </summary>
    Friend WithEvents txtClasseSeNuovi As TextBox
    Friend WithEvents txtEpSeNuovi As TextBox
    Friend WithEvents cmbClasseSeEsistenti As ComboBox
    Friend WithEvents txtEpSeEsistenti As TextBox
    ''' <summary>
    ''' Each energy source is a checkbox, a label and a unit ComboBox sharing one number suffix;
    ''' keep the suffixes matched when adding a source.
    ''' </summary>
    Friend WithEvents chkFonti1 As CheckBox
    Friend WithEvents lblFonti1 As Label
    Friend WithEvents cmbFontiUm1 As ComboBox
    Friend WithEvents chkFonti2 As CheckBox
    Friend WithEvents lblFonti2 As Label
    Friend WithEvents cmbFontiUm2 As ComboBox
    Friend WithEvents chkFonti3 As CheckBox
    Friend WithEvents lblFonti3 As Label
    Friend WithEvents cmbFontiUm3 As ComboBox
    Friend WithEvents chkFonti4 As CheckBox
    Friend WithEvents lblFonti4 As Label
    Friend WithEvents cmbFontiUm4 As ComboBox
    Friend WithEvents chkFonti5 As CheckBox
    Friend WithEvents lblFonti5 As Label
    Friend WithEvents cmbFontiUm5 As ComboBox
    Friend WithEvents chkFonti6 As CheckBox
    Friend WithEvents lblFonti6 As Label
    Friend WithEvents cmbFontiUm6 As ComboBox
    Friend WithEvents chkFonti7 As CheckBox
    Friend WithEvents lblFonti7 As Label
    Friend WithEvents cmbFontiUm7 As ComboBox
    Friend WithEvents chkFonti8 As CheckBox
    Friend WithEvents lblFonti8 As Label
    Friend WithEvents cmbFontiUm8 As ComboBox
    Friend WithEvents chkFonti9 As CheckBox
    Friend WithEvents lblFonti9 As Label
End Class
