' Value converter that colours a number by its sign: red below zero, blue above zero, black at
' zero. It answers only when the binding target is exactly Brush, and it works in one direction
' only.
Imports System
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Public Class ValueToForegroundColorConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' IsNot compares types exactly, so a target typed as a Brush subclass also gets Nothing.
        If targetType IsNot GetType(Brush) Then
            Return Nothing
        End If

        Dim color As Brush = Brushes.Black

        ' LoadNum reads the number from the value's text.
        Dim ValRif As Double = LoadNum(value.ToString)

        If ValRif < 0 Then
            color = Brushes.Red
        ElseIf ValRif > 0 Then
            color = Brushes.Blue
        End If

        Return color

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Only one-way bindings are supported.
        Throw New NotImplementedException
    End Function
End Class
