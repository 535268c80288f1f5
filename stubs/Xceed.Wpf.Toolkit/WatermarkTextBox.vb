' Stand-in for Xceed.Wpf.Toolkit.WatermarkTextBox: a TextBox with a Watermark, shown as its tool tip
' (stand-in drawing).
Imports System.Windows
Imports System.Windows.Controls

Namespace Xceed.Wpf.Toolkit

    Public Class WatermarkTextBox
        Inherits TextBox

        Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.Register("Watermark", GetType(Object), GetType(WatermarkTextBox), New PropertyMetadata(Nothing, AddressOf OnWatermarkChanged))

        Public Property Watermark As Object
            Get
                Return GetValue(WatermarkProperty)
            End Get
            Set(value As Object)
                SetValue(WatermarkProperty, value)
            End Set
        End Property

        Private Shared Sub OnWatermarkChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim box = DirectCast(d, WatermarkTextBox)
            ' Only set as the tool tip; Xceed draws it inside the empty box.
            If box.ToolTip Is Nothing Then box.ToolTip = e.NewValue
        End Sub
    End Class

End Namespace
