Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports C1.WPF


Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Declared WithEvents so any Handles clause in this partial class can bind to these controls;
    ''' assigning a different control to a field moves its handlers to that control.
    ''' </summary>
    Friend WithEvents txtCatasto11 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom11 As System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore11 As System.Windows.Controls.ComboBox
    Friend WithEvents cmbTipoImp12 As System.Windows.Controls.ComboBox
    Friend WithEvents txtAnnoInst12 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto12 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom12 As System.Windows.Controls.TextBox
    Friend WithEvents cmbVettore12 As System.Windows.Controls.ComboBox
    Friend WithEvents txtInfo As System.Windows.Controls.TextBox
    Friend WithEvents chkEnte As System.Windows.Controls.CheckBox
    Friend WithEvents chkTecnico As System.Windows.Controls.CheckBox
    Friend WithEvents chksocieta As System.Windows.Controls.CheckBox
    Friend WithEvents lblNome As System.Windows.Controls.Label
    Friend WithEvents lblCognome As System.Windows.Controls.Label
    Friend WithEvents lblDenominazione As System.Windows.Controls.Label
    Friend WithEvents lblIndirizzo As System.Windows.Controls.Label
    Friend WithEvents lblEmail As System.Windows.Controls.Label
    Friend WithEvents lbltelefono As System.Windows.Controls.Label
    Friend WithEvents lblTitolo As System.Windows.Controls.Label
    Friend WithEvents lblOrdine As System.Windows.Controls.Label
    ''' <summary>
    ''' Despite the lbl prefix these two are TextBlocks, not Labels, so code must set Text rather
    ''' than Content.
    ''' </summary>
    Friend WithEvents lblDichiarazione As System.Windows.Controls.TextBlock
    Friend WithEvents lblInfoagg As System.Windows.Controls.TextBlock
    Friend WithEvents cmbSoftware As System.Windows.Controls.ComboBox
    Friend WithEvents cmbSemplificato As System.Windows.Controls.ComboBox
    Friend WithEvents txtCodice As System.Windows.Controls.TextBox
End Class
