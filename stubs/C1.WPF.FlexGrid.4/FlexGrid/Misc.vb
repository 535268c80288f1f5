' Stand-in for the ComponentOne FlexGrid for WPF: named cell styles, the value converter with a list
' of values, the combo box editor and the print parameters.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace C1.WPF.FlexGrid

    ''' <summary>A named set of cell colours and font settings (FlexGrid.Styles in XAML).</summary>
    Public Class CellStyle
        Public Property Name As String
        Public Property Background As Brush
        Public Property Foreground As Brush
        Public Property BorderBrush As Brush
        Public Property BorderThickness As Thickness
        Public Property FontWeight As FontWeight = FontWeights.Normal
        Public Property FontSize As Double
    End Class

    Public Class CellStyleCollection
        Inherits Collection(Of CellStyle)

        Default Public Overloads ReadOnly Property Item(name As String) As CellStyle
            Get
                Return Me.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Maps stored cell values to display text: a dictionary from stored key to text; with a plain
    ''' list of allowed values the values show as themselves.
    ''' </summary>
    Public Class ColumnValueConverter
        Implements IValueConverter

        Private _dictionary As IDictionary

        Public Sub SetSource(values As ICollection, exclusive As Boolean)
            _dictionary = Nothing
        End Sub

        Public Sub SetSource(dictionary As IDictionary)
            _dictionary = dictionary
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If _dictionary IsNot Nothing AndAlso value IsNot Nothing Then
                For Each k In _dictionary.Keys
                    If Object.Equals(k, value) OrElse String.Equals(System.Convert.ToString(k, CultureInfo.InvariantCulture), System.Convert.ToString(value, CultureInfo.InvariantCulture)) Then Return _dictionary(k)
                Next
            End If
            Return value
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            If _dictionary IsNot Nothing Then
                For Each k In _dictionary.Keys
                    If Object.Equals(_dictionary(k), value) OrElse String.Equals(System.Convert.ToString(_dictionary(k)), System.Convert.ToString(value)) Then Return k
                Next
            End If
            Return value
        End Function
    End Class

    ''' <summary>The grid's drop-down cell editor.</summary>
    Public Class C1FlexComboBox
        Inherits ComboBox

        ''' <summary>The list part of the drop-down (the combo box itself in this stand-in).</summary>
        Public ReadOnly Property ListBox As ItemsControl
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class PrintParameters
        Public Property Margin As Thickness = New Thickness(96)
        Public Property ScaleMode As ScaleMode = ScaleMode.PageWidth
        Public Property MaxPages As Integer = 20
        Public Property ShowPrintPreview As Boolean
        Public Property PrintQueue As System.Printing.PrintQueue
        Public Property PrintTicket As System.Printing.PrintTicket
        Public Property DocumentName As String
    End Class

End Namespace
