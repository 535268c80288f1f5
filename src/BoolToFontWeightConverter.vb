' Converts a Boolean binding value to a font weight, Bold for True and Normal for False, for
' one-way use.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows

Public Class BoolToFontWeightConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Return (If(CBool(value), FontWeights.Bold, FontWeights.Normal))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Binding.DoNothing leaves the source untouched, so edits in the target never flow back.
        Return Binding.DoNothing
    End Function
End Class
