' Stand-in for the ComponentOne FlexGrid for WPF: the enumerations the program and its .xaml files name.
Imports System.ComponentModel
Imports System.Globalization
Namespace C1.WPF.FlexGrid

    Public Enum CellType
        None
        Cell
        ColumnHeader
        RowHeader
        TopLeft
    End Enum

    Public Enum ScaleMode
        ActualSize
        PageWidth
    End Enum

    Public Enum FileFormat
        Csv
        Text
        ExcelHtml
    End Enum

    <Flags>
    Public Enum SaveOptions
        None = 0
        CurrentView = 1
    End Enum

    Public Enum AllowMerging
        None
        Cells
        ColumnHeaders
        RowHeaders
        AllHeaders
        All
    End Enum

    ''' <summary>Reads AllowMerging from XAML text: a member name, or True (All) / False (None).</summary>
    Public Class AllowMergingConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(AllowMerging))
        End Sub

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim s = TryCast(value, String)
            If s IsNot Nothing Then
                If String.Equals(s.Trim(), "True", StringComparison.OrdinalIgnoreCase) Then Return AllowMerging.All
                If String.Equals(s.Trim(), "False", StringComparison.OrdinalIgnoreCase) Then Return AllowMerging.None
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    Public Enum AllowDragging
        None
        Columns
        Rows
        Both
    End Enum

    Public Enum AllowResizing
        None
        Columns
        Rows
        Both
    End Enum

    Public Enum SelectionMode
        None
        Cell
        CellRange
        Row
        RowRange
        ListBox
    End Enum

    Public Enum HeadersVisibility
        None = 0
        Column = 1
        Row = 2
        All = 3
    End Enum

    Public Enum GridLinesVisibility
        None = 0
        Horizontal = 1
        Vertical = 2
        All = 3
    End Enum

    Public Enum ClipboardCopyMode
        None
        ExcludeColumnHeaders
        IncludeColumnHeaders
    End Enum

End Namespace
