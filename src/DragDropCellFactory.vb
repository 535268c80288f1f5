' Cell factory for a C1FlexGrid. Group rows get a SimplyCell showing the group name, and each data
' row's cell border is registered as a move drag source with its first-column value as Tag.
' DisposeCell unregisters borders so that released cells stop being drag sources.
Imports System.Windows.Controls
Imports System.Windows
Imports C1.WPF.FlexGrid

Imports c1.Wpf
Imports System.Windows.Input


Public Class DragDropCellFactory
    Inherits CellFactory

    Dim _ddm As C1DragDropManager

    Public Sub New(ddm As C1DragDropManager)
        _ddm = ddm
    End Sub

    ' called by FlexGrid when creating cells
    Public Overrides Sub CreateCellContent(grid As C1FlexGrid, bdr As Border, rng As CellRange)

        ' let FlexGrid set up the item template
        MyBase.CreateCellContent(grid, bdr, rng)

        ' now add content 
        Dim r = grid.Rows(rng.Row)
        If TypeOf r Is GroupRow Then
            ' crea il contenuto della cella
            BindGroupRowCell(grid, bdr, rng)
        Else
            ' Tag holds the row's column-0 value as text, so the dragged border carries that
            ' value.
            bdr.Tag = grid.Rows(rng.Row)(0).ToString
            _ddm.RegisterDragSource(bdr, DragDropEffect.Move, ModifierKeys.None, False)
        End If
    End Sub

    ' called by FlexGrid when disposing cells
    Public Overrides Sub DisposeCell(grid As C1FlexGrid, cellType As CellType, cell As FrameworkElement)
        ' Registering with DragDropEffect.None turns dragging off for the cell before it is
        ' released.
        _ddm.RegisterDragSource(cell, DragDropEffect.None, ModifierKeys.None, False)

        ' let FlexGrid do the rest
        MyBase.DisposeCell(grid, cellType, cell)
    End Sub

#Region "Content Binding"

    Private Sub BindGroupRowCell(grid As C1FlexGrid, bdr As Border, range As CellRange)
        Dim row = grid.Rows(range.Row)
        Dim gr = TryCast(row, GroupRow)
        ' Only the first column of a group row shows the group name; the other columns get an
        ' empty TextBlock.
        If range.Column = 0 Then
            ' The item is built once and stored on the GroupRow, so later cells for the same group
            ' reuse it.
            If gr.DataItem Is Nothing Then
                ' setup group rows
                gr.DataItem = BuildGroupDataItem(gr)
            End If
            Dim cell = New SimplyCell(row)
            bdr.Child = cell
        Else
            Dim myTextBlock As TextBlock = New TextBlock()
            myTextBlock.VerticalAlignment = VerticalAlignment.Center
            myTextBlock.Text = ""
            bdr.Child = myTextBlock
        End If
    End Sub

    Private Function BuildGroupDataItem(gr As GroupRow) As CMat
        Dim di = gr.GetDataItems().OfType(Of CMat)()
        ' A placeholder CMat carries only the group name in Categoria, which is the property
        ' CustomCell binds to.
        Return New CMat() With {.Categoria = gr.Group.Name.ToString}
    End Function

#End Region
End Class
