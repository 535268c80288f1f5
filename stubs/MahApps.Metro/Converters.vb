' Stand-in for MahApps.Metro.Converters: GrayColorConverter and BitmapToImageSourceConverter (a resource only).
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media.Effects

Namespace MahApps.Metro.Converters

    ''' <summary>Bound to an "enabled" flag, gives the effect for an image: none when enabled, a washed-out look
    ''' (stand-in for a grey shader) when disabled.</summary>
    Public Class GrayColorConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing OrElse TypeOf value IsNot Boolean OrElse CBool(value) Then Return Nothing
            Dim amount As Double = 0.5
            If parameter IsNot Nothing Then Double.TryParse(parameter.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, amount)
            Return New BlurEffect With {.Radius = 1 + 2 * amount}
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

    ''' <summary>Declared as a resource by the program's markup; no binding uses it.</summary>
    Public Class BitmapToImageSourceConverter
    End Class

End Namespace
