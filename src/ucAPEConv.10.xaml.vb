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

End Class
