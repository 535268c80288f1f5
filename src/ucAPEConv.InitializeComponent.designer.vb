Imports System.Windows.Forms
Imports IXDEZA.MainWindow
Imports IXDEZA.ModuleRoutines
Imports IXDEZA.ModuleHighFuncs
Imports IXDEZA.ModuleLowFuncs
Imports IXDEZA.ModuleWordFuncs
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports Fluent
Imports System.Windows.Xps.Packaging
Imports C1.WPF.Pdf
Imports System.Windows.Markup
Imports System.Windows.Automation.Peers
Imports WPFToolTip
Imports System.Windows.Media.Effects

Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Set before LoadComponent runs, so any later or re-entrant call to InitializeComponent
    ''' returns without loading the XAML again.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCode()>
    <System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")>
    Public Sub InitializeComponent()
        If Me._contentLoaded Then
            Return
        End If
        Me._contentLoaded = True
        System.Windows.Application.LoadComponent(DirectCast(Me, System.Windows.Controls.UserControl), New System.Uri("/IXDEZA;component/ucapeconv.xaml", System.UriKind.Relative))
    End Sub
    Friend WithEvents lblEPRenT As System.Windows.Controls.Label
    Friend WithEvents lblEPnRenT As System.Windows.Controls.Label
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
    Friend WithEvents lblDichiarazione As System.Windows.Controls.TextBlock
    Friend WithEvents lblInfoagg As System.Windows.Controls.TextBlock
    Friend WithEvents txtCodice As System.Windows.Controls.TextBox
    Friend WithEvents txtValidita As System.Windows.Controls.DatePicker
End Class
