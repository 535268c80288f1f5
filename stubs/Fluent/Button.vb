' Stand-in for Fluent.Button: a WPF Button whose Header is what it shows.
Imports System.Windows

Namespace Fluent
    Public Class Button
        Inherits System.Windows.Controls.Button

        Public Shared ReadOnly HeaderProperty As DependencyProperty =
            DependencyProperty.Register("Header", GetType(Object), GetType(Button),
                                        New PropertyMetadata(Nothing, AddressOf OnHeaderChanged))

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        Private Shared Sub OnHeaderChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, Button).Content = e.NewValue
        End Sub
    End Class
End Namespace
