' Stand-in for the ComponentOne FlexGrid for WPF: RowCollection, ColumnCollection and GridPanel
' (the cells, column headers and row headers, each a block of rows and columns).
Imports System.Collections.ObjectModel

Namespace C1.WPF.FlexGrid

    Public Class RowCollection
        Inherits Collection(Of Row)

        Private ReadOnly _panel As GridPanel

        Friend Sub New(panel As GridPanel)
            _panel = panel
        End Sub

        Private _collapseDirty As Boolean

        ''' <summary>Default row height in pixels.</summary>
        Friend Property DefaultSize As Double = 24

        Protected Overrides Sub InsertItem(index As Integer, item As Row)
            Attach(item)
            MyBase.InsertItem(index, item)
            Changed()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim r = Me.Item(index)
            MyBase.RemoveItem(index)
            Detach(r)
            Changed()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each r In Me
                Detach(r)
            Next
            MyBase.ClearItems()
            Changed()
        End Sub

        Private Sub Attach(r As Row)
            r._panel = _panel
            r._grid = _panel.Grid
            r.Hook()
            _panel.EnsureColumns(r.StoredColumnCount)
        End Sub

        Private Sub Detach(r As Row)
            r.Unhook()
            r._panel = Nothing
            r._grid = Nothing
            r._collapsed = False
        End Sub

        Private Sub Changed()
            _collapseDirty = True
            _panel.Grid.Invalidate()
        End Sub

        ''' <summary>Group levels or collapse states changed: recompute which rows lie in collapsed groups when next asked.</summary>
        Friend Sub GroupsChanged()
            _collapseDirty = True
        End Sub

        Friend Sub EnsureCollapsed()
            If _collapseDirty Then
                _collapseDirty = False
                UpdateCollapsed()
            End If
        End Sub

        ''' <summary>Hides the rows that lie under a collapsed group row.</summary>
        Private Sub UpdateCollapsed()
            Dim open As New List(Of GroupRow)
            For Each r In Me
                Dim g = TryCast(r, GroupRow)
                If g IsNot Nothing Then
                    While open.Count > 0 AndAlso open(open.Count - 1).Level >= g.Level
                        open.RemoveAt(open.Count - 1)
                    End While
                End If
                r._collapsed = open.Any(Function(o) o.IsCollapsed)
                If g IsNot Nothing Then open.Add(g)
            Next
        End Sub
    End Class

    Public Class ColumnCollection
        Inherits Collection(Of Column)

        Private ReadOnly _panel As GridPanel

        Friend Sub New(panel As GridPanel)
            _panel = panel
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Column)
            item._panel = _panel
            item._grid = _panel.Grid
            MyBase.InsertItem(index, item)
            _panel.Grid.Invalidate()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me.Item(index)._panel = Nothing
            Me.Item(index)._grid = Nothing
            MyBase.RemoveItem(index)
            _panel.Grid.Invalidate()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each c In Me
                c._panel = Nothing
                c._grid = Nothing
            Next
            MyBase.ClearItems()
            _panel.Grid.Invalidate()
        End Sub
    End Class

    ''' <summary>
    ''' One block of the grid: the cells (the grid's own Rows and Columns), the column headers (own rows,
    ''' the grid's columns) or the row headers (the grid's rows, own columns).
    ''' </summary>
    Public Class GridPanel
        Inherits System.Windows.Controls.Grid

        Private ReadOnly _grid As C1FlexGrid
        Private ReadOnly _cellType As CellType
        Private _rows As RowCollection
        Private _columns As ColumnCollection

        Friend Sub New(grid As C1FlexGrid, cellType As CellType, rows As RowCollection, columns As ColumnCollection)
            _grid = grid
            _cellType = cellType
            _rows = If(rows, New RowCollection(Me))
            _columns = If(columns, New ColumnCollection(Me))
        End Sub

        Public ReadOnly Property Grid As C1FlexGrid
            Get
                Return _grid
            End Get
        End Property

        ''' <summary>Values written by index past the last column get plain columns, so the grid shows them.</summary>
        Friend Sub EnsureColumns(count As Integer)
            While _columns.Count < count
                _columns.Add(New Column())
            End While
        End Sub

        Public ReadOnly Property Rows As RowCollection
            Get
                Return _rows
            End Get
        End Property

        Public ReadOnly Property Columns As ColumnCollection
            Get
                Return _columns
            End Get
        End Property

        ''' <summary>
        ''' Cell value. In the column headers, a header row without its own value shows the column's
        ''' Header (the last header row); setting that row also sets the Header.
        ''' </summary>
        Default Public Property Item(row As Integer, column As Integer) As Object
            Get
                If _cellType = CellType.ColumnHeader Then
                    Dim v = _rows(row).Item(column)
                    If v Is Nothing AndAlso row = _rows.Count - 1 AndAlso column < _columns.Count Then
                        Dim c = _columns(column)
                        Return If(c.Header, c.ColumnName)
                    End If
                    Return v
                End If
                Return _rows(row).Item(column)
            End Get
            Set(value As Object)
                _rows(row).Item(column) = value
                If _cellType = CellType.ColumnHeader AndAlso row = _rows.Count - 1 AndAlso column < _columns.Count Then
                    _columns(column).Header = value
                End If
            End Set
        End Property

    End Class

End Namespace
