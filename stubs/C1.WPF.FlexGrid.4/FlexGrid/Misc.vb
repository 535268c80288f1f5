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
    ''' Base of the program's column value converters, which hand it their list of values; nothing in the
    ''' program binds through them, so the lists are not kept.
    ''' </summary>
    Public Class ColumnValueConverter
        Public Sub SetSource(values As ICollection, exclusive As Boolean)
        End Sub

        Public Sub SetSource(dictionary As IDictionary)
        End Sub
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
