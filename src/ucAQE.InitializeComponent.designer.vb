Imports C1.WPF.FlexGrid
Imports System.Net.Mail

Imports System.Windows.Media.Effects
Imports System.ComponentModel

Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector

    <System.Diagnostics.DebuggerNonUserCode()> _
    <System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If Not _contentLoaded Then
            _contentLoaded = True
            Dim resourceLocator As New System.Uri("/IXDEZA;component/ucaqe.xaml", System.UriKind.Relative)
            System.Windows.Application.LoadComponent(Me, resourceLocator)
        End If
    End Sub

End Class
