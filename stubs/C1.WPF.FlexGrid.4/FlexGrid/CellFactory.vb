' Stand-in for the ComponentOne FlexGrid for WPF: CellFactory, which makes each cell's element
' (a Border) and its content; the program's factories override its members.
Namespace C1.WPF.FlexGrid

    Public Class CellFactory

        ''' <summary>
        ''' Grid lines, column headers and the selection use these fixed brushes in this stub,
        ''' unlike the ComponentOne grid, which takes them from brush properties that can be set on
        ''' the grid.
        ''' </summary>
        Private Shared ReadOnly _gridLineBrush As Brush = New SolidColorBrush(Color.FromRgb(&HD0, &HD0, &HD0))
        Private Shared ReadOnly _headerBrush As Brush = New SolidColorBrush(Color.FromRgb(&HEE, &HEE, &HEE))
        Private Shared ReadOnly _selectionBrush As Brush = New SolidColorBrush(Color.FromRgb(&HCC, &HE4, &HF7))

        ''' <summary>Makes the cell: a Border, its content, its styles.</summary>
        Friend Function CreateCell(grid As C1FlexGrid, cellType As CellType, rng As CellRange) As Border
            Dim bdr As New Border() With {.BorderBrush = _gridLineBrush, .Padding = New Thickness(2, 0, 2, 0)}
            If cellType = CellType.ColumnHeader Then
                CreateColumnHeaderContent(grid, bdr, rng)
            Else
                CreateCellContent(grid, bdr, rng)
            End If
            ApplyCellStyles(grid, cellType, rng, bdr)
            Return bdr
        End Function

        ''' <summary>
        ''' The content of a data cell: the column's CellTemplate bound to the row's item, else a TextBlock with
        ''' the formatted value. Column 0 of a group row gets a Grid holding the expand glyph and the text.
        ''' </summary>
        Public Overridable Sub CreateCellContent(grid As C1FlexGrid, bdr As Border, rng As CellRange)
            Dim row = grid.Rows(rng.Row)
            Dim col = grid.Columns(rng.Column)
            Dim gr = TryCast(row, GroupRow)
            If gr IsNot Nothing Then
                Dim text = row.GetDataFormatted(col)
                If rng.Column = 0 Then
                    If text = "" AndAlso gr.Group IsNot Nothing Then text = Convert.ToString(gr.Group.Name)
                    Dim g As New System.Windows.Controls.Grid()
                    g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(gr.Level * grid.TreeIndent + 14)})
                    g.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                    Dim glyph As New TextBlock() With {.Text = If(gr.HasChildren, If(gr.IsCollapsed, ChrW(&H25B8), ChrW(&H25BE)), ""), .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 4, 0)}
                    AddHandler glyph.MouseLeftButtonDown, Sub(s, e)
                                                              gr.IsCollapsed = Not gr.IsCollapsed
                                                              e.Handled = True
                                                          End Sub
                    Dim tb As New TextBlock() With {.Text = text, .VerticalAlignment = VerticalAlignment.Center}
                    System.Windows.Controls.Grid.SetColumn(tb, 1)
                    g.Children.Add(glyph)
                    g.Children.Add(tb)
                    bdr.Child = g
                Else
                    bdr.Child = New TextBlock() With {.Text = text, .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = col.HorizontalAlignment}
                End If
                Return
            End If
            If col.CellTemplate IsNot Nothing AndAlso row.DataItem IsNot Nothing Then
                Dim fe = TryCast(col.CellTemplate.LoadContent(), FrameworkElement)
                If fe IsNot Nothing Then
                    fe.DataContext = row.DataItem
                    bdr.Child = fe
                    Return
                End If
            End If
            bdr.Child = New TextBlock() With {.Text = row.GetDataFormatted(col), .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = col.HorizontalAlignment, .TextWrapping = TextWrapping.NoWrap}
        End Sub

        ''' <summary>The content of a column header cell: its text.</summary>
        Private Sub CreateColumnHeaderContent(grid As C1FlexGrid, bdr As Border, rng As CellRange)
            Dim text = Column.FormatValue(Nothing, grid.ColumnHeaders(rng.Row, rng.Column))
            bdr.Child = New TextBlock() With {.Text = text, .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center, .TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.SemiBold}
        End Sub

        ''' <summary>Colours, font weight, grid lines and the selection highlight of a cell.</summary>
        Public Overridable Sub ApplyCellStyles(grid As C1FlexGrid, cellType As CellType, rng As CellRange, bdr As Border)
            bdr.BorderThickness = New Thickness(0, 0, 1, 1)
            Dim tb = TryCast(bdr.Child, TextBlock)
            If cellType = CellType.ColumnHeader Then
                Dim hs = grid.Styles("HeaderStyle")
                bdr.Background = If(hs IsNot Nothing AndAlso hs.Background IsNot Nothing, hs.Background, _headerBrush)
                If tb IsNot Nothing AndAlso hs IsNot Nothing AndAlso hs.Foreground IsNot Nothing Then tb.Foreground = hs.Foreground
                Return
            End If
            Dim row = grid.Rows(rng.Row)
            Dim col = grid.Columns(rng.Column)
            Dim bg = If(row.Background, col.Background)
            If bg IsNot Nothing Then bdr.Background = bg
            If grid.IsSelected(rng.Row, rng.Column) Then bdr.Background = _selectionBrush
            If tb IsNot Nothing Then
                Dim fg = If(row.Foreground, col.Foreground)
                If fg IsNot Nothing Then tb.Foreground = fg
                Dim fw = If(row.FontWeight, col.FontWeight)
                If fw.HasValue Then tb.FontWeight = fw.Value
            End If
        End Sub

        ''' <summary>Called when a cell is discarded.</summary>
        Public Overridable Sub DisposeCell(grid As C1FlexGrid, cellType As CellType, cell As FrameworkElement)
        End Sub

    End Class

End Namespace
