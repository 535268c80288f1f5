' Draws column 0 of group rows as a tree, with connector lines, an expand/collapse glyph and
' subscript text written between <sub> tags, and tints column 2 of group rows by a positive or
' negative outcome. CreateCellContent lets the base factory build the cell first, then adds the
' visual from CreateTreeNode. That method draws lines with CreateConnector and asks CheckNodeAfter
' whether a sibling follows at each level. Glyph images and the connector brush are shared by all
' instances.
Option Compare Text

Imports System.Text.RegularExpressions
Imports C1.WPF.FlexGrid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Documents

Public Class RisVerificheCellFactory
    Inherits CellFactory

    'calcolo apice completamento posizione
    Dim _regex As Regex = New Regex( _
    "<sub>(.*?)</sub>", _
    RegexOptions.Compiled)
    'costanti
    Private Shared _bmpCollapsed As ImageSource
    ''' <summary>
    ''' Loaded once by the first constructor call. _bmpNoChildren stays Nothing, so rows without
    ''' children show no glyph.
    ''' </summary>
    Private Shared _bmpExpanded As ImageSource
    Private Shared _bmpNoChildren As ImageSource
    Private Const _connThickness As Double = 1.5
    Private Shared _tEmpty As New Thickness(0)
    Private Shared _connBrush As Brush = New SolidColorBrush(Color.FromArgb(255, 192, 192, 192))

    Public Sub New()
        ' load glyphs
        If _bmpCollapsed Is Nothing Then
            ' _bmpCollapsed doubles as the "already loaded" flag, so later instances reuse the
            ' images.
            _bmpExpanded = CustomCell.GetImageSource("Expanded.png")
            _bmpCollapsed = CustomCell.GetImageSource("Collapsed.png")
            _bmpNoChildren = Nothing
        End If
    End Sub

    ' paint hierarchical cell
    Public Overrides Sub CreateCellContent(grid As C1.WPF.FlexGrid.C1FlexGrid, bdr As System.Windows.Controls.Border, rng As C1.WPF.FlexGrid.CellRange)
        MyBase.CreateCellContent(grid, bdr, rng)
        ' get group row we're painting
        Dim gr As C1.WPF.FlexGrid.GroupRow = TryCast(grid.Rows(rng.Row), C1.WPF.FlexGrid.GroupRow)
        If rng.Column = 0 AndAlso gr IsNot Nothing Then
            bdr.Padding = _tEmpty
            Dim g As Grid = TryCast(bdr.Child, Grid)
            ' Drops the first child the base factory put in the cell's Grid. The tree node is
            ' appended at the end, so index 0 then holds the child that followed, which is checked
            ' for <sub> markup.
            g.Children.RemoveAt(0)
            Dim tn As FrameworkElement = CreateTreeNode(grid, gr)
            g.Children.Add(tn)

            Dim tb As TextBlock = TryCast(g.Children(0), TextBlock)

            If tb IsNot Nothing AndAlso _regex.IsMatch(tb.Text) Then


                ' Only the first match is lowered, though Replace strips every identical copy of
                ' the tag pair. Example: "H<sub>2</sub>O" gives start 1 and Text "H2O", and
                ' offsets 2 to 3 cover the "2".
                Dim match As Match = _regex.Match(tb.Text)
                Dim start As Integer = match.Index
                tb.Text = tb.Text.Replace(match.Value, match.Groups(1).Value)

                ' Offsets are shifted by one to pass the Run's opening boundary. The range covers
                ' the whole subscript text starting at index start, so all of it is lowered.
                Dim startSelection As TextPointer = tb.ContentStart.GetPositionAtOffset(start + 1)
                Dim endSelection As TextPointer = tb.ContentStart.GetPositionAtOffset(start + 1 + match.Groups(1).Length)

                Dim selection As TextRange = New TextRange(startSelection, endSelection)


                selection.ApplyPropertyValue(Documents.Inline.BaselineAlignmentProperty, BaselineAlignment.Subscript)
            End If
        ElseIf rng.Column = 2 AndAlso gr IsNot Nothing Then
            Dim risConclusione As TextBlock = TryCast(bdr.Child, TextBlock)
            ' The outer test uses Contains and the inner ones use exact equality, so text such as
            ' "non negativa" passes the first check but gets no colour.
            If risConclusione IsNot Nothing AndAlso (risConclusione.Text.ToLower.Contains("negativa") = True Or risConclusione.Text.ToLower.Contains("positiva") = True) Then
                If risConclusione.Text.ToLower = "negativa" Then
                    bdr.Background = New SolidColorBrush(Color.FromRgb(255, 199, 206))
                    risConclusione.Foreground = Brushes.Red
                ElseIf risConclusione.Text.ToLower = "positiva" Then
                    bdr.Background = New SolidColorBrush(Color.FromRgb(198, 239, 206))
                    risConclusione.Foreground = Brushes.Green
                End If
            End If
        End If

    End Sub

    ' create Visual for the tree view node
    Private Function CreateTreeNode(flex As C1FlexGrid, row As GroupRow) As FrameworkElement
        ' One TreeIndent-wide column per level from 0 to Level, so Level 2 gives three columns.
        ' Connectors go in these columns and the glyph goes in column Level+1.
        Dim g As Grid = New Grid()

        ' add columns, indentation
        For i As Integer = 0 To row.Level
            Dim column As New ColumnDefinition()
            column.Width = New GridLength(flex.TreeIndent)
            g.ColumnDefinitions.Add(column)
        Next

        ' add horizontal connector from new node
        If row.Level > 0 Then
            ' add horizontal connector from last column of parent
            Dim r As Rectangle = CreateConnector(flex.TreeIndent, _connThickness)
            r.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
            r.VerticalAlignment = System.Windows.VerticalAlignment.Center
            ' Starting half an indent into the parent's column and spanning two columns, the line
            ' runs from the centre of the parent's column to the centre of this row's column.
            r.Margin = New Thickness(flex.TreeIndent / 2, 0, 0, 0)
            r.SetValue(Grid.ColumnProperty, row.Level - 1)
            r.SetValue(Grid.ColumnSpanProperty, 2)
            g.Children.Add(r)
            ' add vertical connector from last column of parent
            r = CreateConnector(_connThickness, row.ActualHeight / 2)
            ' Top half of the parent's column, joining the line from above to the horizontal
            ' connector at mid-height.
            r.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
            r.VerticalAlignment = System.Windows.VerticalAlignment.Top
            r.SetValue(Grid.ColumnProperty, row.Level - 1)
            g.Children.Add(r)
            ' add vertical connector to children
            If row.HasChildren AndAlso Not row.IsCollapsed Then
                ' Bottom half of this row's own column, leading down to the first visible child.
                r = CreateConnector(_connThickness, row.ActualHeight / 2)
                r.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                r.VerticalAlignment = System.Windows.VerticalAlignment.Bottom
                r.SetValue(Grid.ColumnProperty, row.Level)
                g.Children.Add(r)
            End If
        End If

        ' add vertical connectors for siblings
        For index As Integer = row.Level To 1 Step -1
            ' A full-height line in column index-1 continues an ancestor level while a later row
            ' still sits at that level. At index = Level it extends the top-half connector down to
            ' the next sibling.
            If CheckNodeAfter(row, index) Then
                Dim r As Rectangle = CreateConnector(_connThickness, row.ActualHeight)
                r.HorizontalAlignment = System.Windows.HorizontalAlignment.Center
                r.VerticalAlignment = System.Windows.VerticalAlignment.Top
                r.SetValue(Grid.ColumnProperty, index - 1)
                g.Children.Add(r)
            End If
        Next index

        ' add toggle button (image really)
        Dim bmp As Image = New Image()
        bmp.Source = If(row.HasChildren = False, _bmpNoChildren, (If(row.IsCollapsed, _bmpCollapsed, _bmpExpanded)))
        bmp.Stretch = Stretch.None
        bmp.SetValue(Grid.ColumnProperty, row.Level + 1)
        g.Children.Add(bmp)

        ' handle clicks on toggle button
        If row.HasChildren Then
            AddHandler bmp.MouseLeftButtonDown, Sub(s, e)
                                                    ' Flips the collapsed state. The glyph and the lower
                                                    ' connector are chosen from it the next time this
                                                    ' node is built.
                                                    row.IsCollapsed = Not row.IsCollapsed
                                                End Sub
        End If

        ' this is what you get
        g.Margin = New Thickness(0, 0, 4, 0)
        Return g
    End Function

    ' create connector element
    Private Shared Function CreateConnector(width As Double, height As Double) As Rectangle
        Return New Rectangle() With { _
         .Width = width, _
         .Height = height, _
         .Fill = _connBrush _
        }
    End Function

    ' check whether parent node of this row has another child after this one
    Private Shared Function CheckNodeAfter(row As GroupRow, level As Integer) As Boolean
        Dim rows As C1.WPF.FlexGrid.RowCollection = row.Grid.Rows

        ' Non-group rows are ignored. A shallower group row means the parent's block has ended,
        ' and a deeper one is skipped. Example: for level 2, later levels 3, 3, 2 return True,
        ' while 3, 1 return False.
        For index As Integer = row.Index + 1 To row.Grid.Rows.Count - 1
            Dim gr As GroupRow = TryCast(rows(index), GroupRow)
            If gr Is Nothing Then Continue For

            If gr.Level < level Then
                Return False
            End If
            If gr.Level = level Then
                Return True
            End If
        Next

        Return False
    End Function



End Class
