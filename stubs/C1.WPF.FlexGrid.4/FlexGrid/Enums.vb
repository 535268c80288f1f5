' Stand-in for the ComponentOne FlexGrid for WPF: the enumerations the program and its .xaml files name.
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
        SinglePage
    End Enum

    Public Enum FileFormat
        Csv
        Text
        Html
        ExcelHtml
    End Enum

    <Flags>
    Public Enum SaveOptions
        None = 0
        CurrentView = 1
        VisibleOnly = 2
        Formatted = 4
    End Enum

    Public Enum AllowMerging
        None
        Cells
        ColumnHeaders
        RowHeaders
        AllHeaders
        All
    End Enum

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
