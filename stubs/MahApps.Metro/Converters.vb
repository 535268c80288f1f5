' Stand-in for MahApps.Metro.Converters: GrayColorConverter and BitmapToImageSourceConverter.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Data
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging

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

    ''' <summary>System.Drawing image → WPF ImageSource (other image sources pass through).</summary>
    Public Class BitmapToImageSourceConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim img = TryCast(value, System.Drawing.Image)
            If img Is Nothing Then Return value
            Dim ms As New MemoryStream()
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.Position = 0
            Dim bi As New BitmapImage()
            bi.BeginInit()
            bi.CacheOption = BitmapCacheOption.OnLoad
            bi.StreamSource = ms
            bi.EndInit()
            bi.Freeze()
            Return bi
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

End Namespace
