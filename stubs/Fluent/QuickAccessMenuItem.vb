' Stand-in for Fluent.QuickAccessMenuItem: an entry of the quick access toolbar holding its Target (the control it
' puts on the toolbar); shown while checked, as the real toolbar shows the checked items.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup

Namespace Fluent
    <ContentProperty("Target")>
    Public Class QuickAccessMenuItem
        Inherits MenuItem

        Public Shared ReadOnly TargetProperty As DependencyProperty =
            DependencyProperty.Register("Target", GetType(Control), GetType(QuickAccessMenuItem),
                                        New PropertyMetadata(Nothing, AddressOf OnTargetChanged))

        Public Sub New()
            SetBinding(VisibilityProperty, New Binding("IsChecked") With {.RelativeSource = RelativeSource.Self, .Converter = New BooleanToVisibilityConverter()})
        End Sub

        Public Property Target As Control
            Get
                Return CType(GetValue(TargetProperty), Control)
            End Get
            Set(value As Control)
                SetValue(TargetProperty, value)
            End Set
        End Property

        Private Shared Sub OnTargetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, QuickAccessMenuItem).Header = e.NewValue
        End Sub
    End Class
End Namespace
