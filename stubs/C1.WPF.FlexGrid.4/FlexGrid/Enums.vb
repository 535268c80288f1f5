' Stand-in for the ComponentOne FlexGrid for WPF: the enumerations the program and its .xaml files name.
Imports System.ComponentModel
Imports System.Globalization
Namespace C1.WPF.FlexGrid

    Public Enum CellType
        Cell
        ColumnHeader
        RowHeader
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
        ColumnHeaders
        All
    End Enum

    ''' <summary>Reads AllowMerging from XAML text: True (All) or a member name.</summary>
    Public Class AllowMergingConverter
        Inherits EnumConverter

        Public Sub New()
            MyBase.New(GetType(AllowMerging))
        End Sub

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
            Dim s = TryCast(value, String)
            If s IsNot Nothing Then
                If String.Equals(s.Trim(), "True", StringComparison.OrdinalIgnoreCase) Then Return AllowMerging.All
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

    ''' <summary>
    ''' Only None here; the library's AllowDragging also has Columns, Rows and Both.
    ''' </summary>
    Public Enum AllowDragging
        None
    End Enum

    Public Enum AllowResizing
        None
        Rows
        Both
    End Enum

    Public Enum SelectionMode
        None
        Cell
        Row
        RowRange
        ListBox
    End Enum

    Public Enum HeadersVisibility
        None
        Column
        All
    End Enum

    ''' <summary>
    ''' Only All here; the library's GridLinesVisibility also has None, Horizontal and Vertical.
    ''' </summary>
    Public Enum GridLinesVisibility
        All
    End Enum

    Public Enum ClipboardCopyMode
        None
        ExcludeColumnHeaders
    End Enum

End Namespace
