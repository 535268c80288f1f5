Imports IXDEZA.ENUM
Imports C1.WPF
Imports C1.WPF.Pdf
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Partial Public Class ucAPE
    Inherits UserControl

#Region "Controlli"

    ''' <summary>
    ''' The eight da fields and the twenty AltriSub fields are numbered slots. The Cat1 block below
    ''' repeats this layout field for field, so a slot added to one group belongs in the other too.
    ''' </summary>
    Friend WithEvents txtda1 As TextBox
    Friend WithEvents txtda2 As TextBox
    Friend WithEvents txtda3 As TextBox
    Friend WithEvents txtda4 As TextBox
    Friend WithEvents txtda5 As TextBox
    Friend WithEvents txtda6 As TextBox
    Friend WithEvents txtda7 As TextBox
    Friend WithEvents txtda8 As TextBox
    Friend WithEvents txtAltriSub1 As TextBox
    Friend WithEvents txtAltriSub2 As TextBox
    Friend WithEvents txtAltriSub3 As TextBox
    Friend WithEvents txtAltriSub4 As TextBox
    Friend WithEvents txtAltriSub5 As TextBox
    Friend WithEvents txtAltriSub6 As TextBox
    Friend WithEvents txtAltriSub7 As TextBox
    Friend WithEvents txtAltriSub8 As TextBox
    Friend WithEvents txtAltriSub9 As TextBox
    Friend WithEvents txtAltriSub10 As TextBox
    Friend WithEvents txtAltriSub11 As TextBox
    Friend WithEvents txtAltriSub12 As TextBox
    Friend WithEvents txtAltriSub13 As TextBox
    Friend WithEvents txtAltriSub14 As TextBox
    Friend WithEvents txtAltriSub15 As TextBox
    Friend WithEvents txtAltriSub16 As TextBox
    Friend WithEvents txtAltriSub17 As TextBox
    Friend WithEvents txtAltriSub18 As TextBox
    Friend WithEvents txtAltriSub19 As TextBox
    Friend WithEvents txtAltriSub20 As TextBox
    ''' <summary>
    ''' The numeric prefix fixes the order of services: heating, cooling, ventilation, hot water,
    ''' lighting, transport.
    ''' </summary>
    Friend WithEvents chk1Risc As CheckBox
    Friend WithEvents chk2Raff As CheckBox
    Friend WithEvents chk3Vent As CheckBox
    Friend WithEvents chk4Acs As CheckBox
    Friend WithEvents chk5Ill As CheckBox
    Friend WithEvents chk6Trasp As CheckBox
    ''' <summary>
    ''' WatermarkTextBox shows its hint only while Text is empty, and the hint never becomes part of
    ''' Text.
    ''' </summary>
    Friend WithEvents txtNomeComune1 As WatermarkTextBox
    Friend WithEvents txtComuneCat1 As WatermarkTextBox
    Friend WithEvents cmbTipoCatastoCat1 As ComboBox
    Friend WithEvents txtSezioneCat1 As TextBox
    Friend WithEvents txtfoglioCat1 As TextBox
    Friend WithEvents txtParticellaCat1 As TextBox
    Friend WithEvents txtda1Cat1 As TextBox
    Friend WithEvents txtda2Cat1 As TextBox
    Friend WithEvents txtda3Cat1 As TextBox
    Friend WithEvents txtda4Cat1 As TextBox
    Friend WithEvents txtda5Cat1 As TextBox
    Friend WithEvents txtda6Cat1 As TextBox
    Friend WithEvents txtda7Cat1 As TextBox
    Friend WithEvents txtda8Cat1 As TextBox
    Friend WithEvents txtAltriSub1Cat1 As TextBox
    Friend WithEvents txtAltriSub2Cat1 As TextBox
    Friend WithEvents txtAltriSub3Cat1 As TextBox
    Friend WithEvents txtAltriSub4Cat1 As TextBox
    Friend WithEvents txtAltriSub5Cat1 As TextBox
    Friend WithEvents txtAltriSub6Cat1 As TextBox
    Friend WithEvents txtAltriSub7Cat1 As TextBox
    Friend WithEvents txtAltriSub8Cat1 As TextBox
    Friend WithEvents txtAltriSub9Cat1 As TextBox
    Friend WithEvents txtAltriSub10Cat1 As TextBox
    Friend WithEvents txtAltriSub11Cat1 As TextBox
    Friend WithEvents txtAltriSub12Cat1 As TextBox
    Friend WithEvents txtAltriSub13Cat1 As TextBox
    Friend WithEvents txtAltriSub14Cat1 As TextBox
    Friend WithEvents txtAltriSub15Cat1 As TextBox
    Friend WithEvents txtAltriSub16Cat1 As TextBox
    Friend WithEvents txtAltriSub17Cat1 As TextBox
    Friend WithEvents txtAltriSub18Cat1 As TextBox
    Friend WithEvents txtAltriSub19Cat1 As TextBox
    Friend WithEvents txtAltriSub20Cat1 As TextBox
    ''' <summary>
    ''' Fields ending in 2 follow the same naming as the Cat1 set.
    ''' </summary>
    Friend WithEvents txtNomeComune2 As WatermarkTextBox
    Friend WithEvents txtComuneCat2 As WatermarkTextBox
#End Region

End Class
