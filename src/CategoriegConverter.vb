' Upper-cases a string value for display, such as a category name in a grid; conversion back is
' not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class CategoriegConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The value must be a String; DirectCast throws InvalidCastException for any other type.
        Return DirectCast(value, String).ToUpper
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
