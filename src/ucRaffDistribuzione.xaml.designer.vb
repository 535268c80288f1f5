Imports System.Windows.Controls
Imports System.Windows.Markup

Partial Public Class ucRaffDistribuzione
    Inherits System.Windows.Controls.UserControl
    Implements IComponentConnector

End Class
