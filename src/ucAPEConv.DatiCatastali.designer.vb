Imports System.Windows.Controls.Primitives
Imports Fluent

Partial Public Class ucAPEConv

    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Because these are WithEvents fields, any handler bound with Handles follows the field.
    ''' Assigning a new control moves the handler to it, and setting the field to Nothing detaches
    ''' it.
    ''' </summary>
    Friend WithEvents txtAltriSub13 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub14 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub15 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub16 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub17 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub18 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub19 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub20 As System.Windows.Controls.TextBox
    ''' <summary>
    ''' The digit in each name gives the order of the building systems: heating, cooling,
    ''' ventilation, hot water, lighting and transport. Keep that order when adding or renaming one.
    ''' </summary>
    Friend WithEvents chk1Risc As System.Windows.Controls.CheckBox
    Friend WithEvents chk2Raff As System.Windows.Controls.CheckBox
    Friend WithEvents chk3Vent As System.Windows.Controls.CheckBox
    Friend WithEvents chk4Acs As System.Windows.Controls.CheckBox
    Friend WithEvents chk5Ill As System.Windows.Controls.CheckBox
    Friend WithEvents chk6Trasp As System.Windows.Controls.CheckBox
    ''' <summary>
    ''' This is the first land-registry record: municipality name, registry code, registry type,
    ''' section, sheet and parcel. Then come eight txtda fields and twenty other sub-unit fields,
    ''' all ending in Cat1.
    ''' </summary>
    Friend WithEvents txtNomeComune1 As Xceed.Wpf.Toolkit.WatermarkTextBox
    Friend WithEvents txtComuneCat1 As Xceed.Wpf.Toolkit.WatermarkTextBox
    Friend WithEvents txtSezioneCat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtfoglioCat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtParticellaCat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda1Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda2Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda3Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda4Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda5Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda6Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda7Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtda8Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub1Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub2Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub3Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub4Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub5Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub6Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub7Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub8Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub9Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub10Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub11Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub12Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub13Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub14Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub15Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub16Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub17Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub18Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub19Cat1 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub20Cat1 As System.Windows.Controls.TextBox
    ''' <summary>
    ''' The second land-registry record uses the same field order as the first, with the suffix
    ''' Cat2. Code that reads both records by name must change the suffix only.
    ''' </summary>
    Friend WithEvents txtNomeComune2 As Xceed.Wpf.Toolkit.WatermarkTextBox
    Friend WithEvents txtComuneCat2 As Xceed.Wpf.Toolkit.WatermarkTextBox
    Friend WithEvents txtSezioneCat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtfoglioCat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtParticellaCat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda1Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda2Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda3Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda4Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda5Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda6Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda7Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtda8Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub1Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub2Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub3Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub4Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub5Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub6Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub7Cat2 As System.Windows.Controls.TextBox
    Friend WithEvents txtAltriSub8Cat2 As System.Windows.Controls.TextBox

#Region "CheckBox Lavorazioni"

#End Region

#Region "Categorie"


#End Region

End Class
