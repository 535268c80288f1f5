' Stand-in for the ComponentOne FlexGrid for WPF: named cell styles, the value converter's base, the
' combo box editor and the print parameters.
Imports System.Collections.ObjectModel

Namespace C1.WPF.FlexGrid

    ''' <summary>A named set of cell colours and font settings (FlexGrid.Styles in XAML).</summary>
    Public Class CellStyle
        Public Property Name As String
        Public Property Background As Brush
        Public Property Foreground As Brush
        Public Property BorderThickness As Thickness
        Public Property FontWeight As FontWeight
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
    ''' Base of the program's column value converters: the list of valid entries of a column (Column.ValueConverter).
    ''' From a dictionary the cells hold the keys and show the values; the grid edits such a column through a
    ''' C1FlexComboBox listing Values.
    ''' </summary>
    Public Class ColumnValueConverter
        Implements IValueConverter

        Private _values As ICollection
        Private _exclusive As Boolean
        Private _dic As IDictionary

        Public ReadOnly Property Values As ICollection
            Get
                Return _values
            End Get
        End Property

        ''' <summary>True when only the entries of Values are allowed (always so for a dictionary).</summary>
        Public ReadOnly Property Exclusive As Boolean
            Get
                Return _exclusive
            End Get
        End Property

        Public Sub SetSource(values As ICollection, exclusive As Boolean)
            _values = values
            _exclusive = exclusive
            _dic = Nothing
        End Sub

        Public Sub SetSource(dictionary As IDictionary)
            _dic = dictionary
            _values = dictionary.Values
            _exclusive = True
        End Sub

        ''' <summary>Key to shown value; anything else passes unchanged.</summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If _dic IsNot Nothing AndAlso value IsNot Nothing AndAlso _dic.Contains(value) Then Return _dic(value)
            Return value
        End Function

        ''' <summary>Shown value back to its key (the first key holding it); anything else passes unchanged.</summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            If _dic IsNot Nothing Then
                For Each k In _dic.Keys
                    If Object.Equals(_dic(k), value) Then Return k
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
        Public Property Margin As Thickness
        Public Property ScaleMode As ScaleMode
        Public Property MaxPages As Integer
        Public Property ShowPrintPreview As Boolean
        Public Property PrintQueue As System.Printing.PrintQueue
        Public Property PrintTicket As System.Printing.PrintTicket
        Public Property DocumentName As String
    End Class

End Namespace
