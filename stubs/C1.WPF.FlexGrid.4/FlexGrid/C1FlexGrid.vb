' Stand-in for the ComponentOne FlexGrid for WPF: the grid control. The data model (rows, group rows,
' columns, cell values, ItemsSource, selection, editing events, export) works; the drawing is a plain
' WPF Grid of Borders filled by the CellFactory.
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.IO
Imports System.Windows.Input
Imports System.Windows.Documents

Namespace C1.WPF.FlexGrid

    ''' <summary>Base of the grid; holds the named cell styles set in XAML (FlexGrid.Styles).</summary>
    Public Class FlexGrid
        Inherits Control

        Private ReadOnly _styles As New CellStyleCollection

        Public ReadOnly Property Styles As CellStyleCollection
            Get
                Return _styles
            End Get
        End Property
    End Class

    Public Class C1FlexGrid
        Inherits FlexGrid

        Private ReadOnly _cells As GridPanel
        Private ReadOnly _colHeaders As GridPanel
        Private ReadOnly _rowHeaders As GridPanel
        Private _itemsSource As IEnumerable
        Private _view As ICollectionView
        Private _cellFactory As CellFactory
        Private _selection As CellRange = CellRange.Empty
        Private _host As ScrollViewer
        Private _dirty As Boolean = True
        Private _building As Boolean
        Private _editRange As CellRange = CellRange.Empty
        Private _editor As Border
        Private _editorCell As Border

        Public Event SelectionChanging As EventHandler(Of CellRangeEventArgs)
        Public Event SelectionChanged As EventHandler(Of CellRangeEventArgs)
        Public Event BeginningEdit As EventHandler(Of CellEditEventArgs)
        Public Event PrepareCellForEdit As EventHandler(Of CellEditEventArgs)
        Public Event CellEditEnding As EventHandler(Of CellEditEventArgs)
        Public Event SelectedItemChanged As EventHandler

        Public Sub New()
            _cells = New GridPanel(Me, CellType.Cell, Nothing, Nothing)
            _colHeaders = New GridPanel(Me, CellType.ColumnHeader, Nothing, _cells.Columns)
            _rowHeaders = New GridPanel(Me, CellType.RowHeader, _cells.Rows, Nothing)
            _colHeaders.Rows.Add(New Row())
            _rowHeaders.Columns.Add(New Column())
            ' Both header and cell panels sit in one ScrollViewer, so FrozenColumns keeps no
            ' column in place while scrolling here, unlike the ComponentOne grid, which pins
            ' frozen columns at the left.
            _host = New ScrollViewer() With {.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .Focusable = False}
            Dim stack As New StackPanel()
            System.Windows.Controls.Grid.SetIsSharedSizeScope(stack, True)
            ' Only the column-header panel and the cell panel are put in the visual tree, so row
            ' headers are never displayed and column headers always are; the ComponentOne grid
            ' shows or hides each according to HeadersVisibility.
            stack.Children.Add(_colHeaders)
            stack.Children.Add(_cells)
            _host.Content = stack
            AddVisualChild(_host)
            Focusable = True
        End Sub

#Region "data model"

        Public ReadOnly Property Rows As RowCollection
            Get
                Return _cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As ColumnCollection
            Get
                Return _cells.Columns
            End Get
        End Property

        Public ReadOnly Property Cells As GridPanel
            Get
                Return _cells
            End Get
        End Property

        Public ReadOnly Property ColumnHeaders As GridPanel
            Get
                Return _colHeaders
            End Get
        End Property

        Public ReadOnly Property RowHeaders As GridPanel
            Get
                Return _rowHeaders
            End Get
        End Property

        Public Property AutoGenerateColumns As Boolean = True

        ''' <summary>
        ''' The bound items. Rows are made from the items (group rows first where the view is grouped);
        ''' when AutoGenerateColumns is set and no columns were declared, columns come from the item properties.
        ''' The row of the view's current item is selected.
        ''' </summary>
        Public Property ItemsSource As IEnumerable
            Get
                Return _itemsSource
            End Get
            Set(value As IEnumerable)
                If _view IsNot Nothing Then
                    RemoveHandler _view.CollectionChanged, AddressOf OnViewChanged
                End If
                _itemsSource = value
                _view = Nothing
                If value IsNot Nothing Then
                    _view = TryCast(value, ICollectionView)
                    If _view Is Nothing Then _view = CollectionViewSource.GetDefaultView(value)
                    If _view IsNot Nothing Then AddHandler _view.CollectionChanged, AddressOf OnViewChanged
                End If
                If AutoGenerateColumns Then GenerateColumns()
                _selection = CellRange.Empty
                LoadRows()
                ' The view's current item is selected only once, at binding time: no
                ' CurrentChanged handler is attached and Select never moves the view's current
                ' item, whereas the ComponentOne grid keeps its selection and the view's current
                ' item in step both ways.
                If _view IsNot Nothing AndAlso SelectionMode <> SelectionMode.None AndAlso _view.CurrentItem IsNot Nothing Then
                    Dim i = RowOf(_view.CurrentItem)
                    If i >= 0 Then [Select](New CellRange(i, 0))
                End If
            End Set
        End Property

        Private Function RowOf(item As Object) As Integer
            For i = 0 To Rows.Count - 1
                If Object.Equals(Rows(i).DataItem, item) AndAlso Not TypeOf Rows(i) Is GroupRow Then Return i
            Next
            Return -1
        End Function

        ''' <summary>Keeps the rows in step with the items: single adds and removes in an ungrouped view move rows, anything else reloads.</summary>
        Private Sub OnViewChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If AutoGenerateColumns AndAlso Columns.Count = 0 Then GenerateColumns()
            Dim grouped = _view IsNot Nothing AndAlso _view.Groups IsNot Nothing AndAlso _view.Groups.Count > 0
            If Not grouped AndAlso e.Action = NotifyCollectionChangedAction.Add AndAlso e.NewItems IsNot Nothing AndAlso e.NewStartingIndex >= 0 AndAlso e.NewStartingIndex <= Rows.Count Then
                For k = 0 To e.NewItems.Count - 1
                    Rows.Insert(e.NewStartingIndex + k, New Row(e.NewItems(k)))
                Next
            ElseIf Not grouped AndAlso e.Action = NotifyCollectionChangedAction.Remove AndAlso e.OldItems IsNot Nothing AndAlso e.OldStartingIndex >= 0 AndAlso e.OldStartingIndex + e.OldItems.Count <= Rows.Count Then
                For k = 1 To e.OldItems.Count
                    Rows.RemoveAt(e.OldStartingIndex)
                Next
                If _selection.IsValid AndAlso _selection.Row >= Rows.Count Then _selection = CellRange.Empty
            Else
                LoadRows()
            End If
        End Sub

        Private Sub GenerateColumns()
            If Columns.Any(Function(c) Not c._generated) Then Return
            Columns.Clear()
            If _itemsSource Is Nothing Then Return
            Dim props As PropertyDescriptorCollection = Nothing
            Dim first = _itemsSource.Cast(Of Object)().FirstOrDefault()
            If first IsNot Nothing Then
                props = TypeDescriptor.GetProperties(first)
            Else
                Dim et = ElementType(_itemsSource.GetType())
                If et IsNot Nothing Then props = TypeDescriptor.GetProperties(et)
            End If
            If props Is Nothing Then Return
            For Each pd As PropertyDescriptor In props
                If Not pd.IsBrowsable Then Continue For
                Dim c As New Column() With {.Binding = New Binding(pd.Name), .Header = pd.Name, .DataType = pd.PropertyType, .IsReadOnly = pd.IsReadOnly}
                c._generated = True
                Columns.Add(c)
            Next
        End Sub

        Private Shared Function ElementType(t As Type) As Type
            For Each i In t.GetInterfaces().Concat({t})
                If i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )) Then Return i.GetGenericArguments()(0)
            Next
            Return Nothing
        End Function

        ''' <summary>Rebuilds the rows from the items: one GroupRow per CollectionViewGroup (by level), one Row per item.</summary>
        Private Sub LoadRows()
            Rows.Clear()
            If _view Is Nothing Then Return
            If _view.Groups IsNot Nothing AndAlso _view.Groups.Count > 0 Then
                For Each g In _view.Groups
                    AddGroup(TryCast(g, CollectionViewGroup), 0)
                Next
            Else
                For Each it In _view
                    Rows.Add(New Row(it))
                Next
            End If
        End Sub

        Private Sub AddGroup(g As CollectionViewGroup, level As Integer)
            If g Is Nothing Then Return
            Dim gr As New GroupRow() With {.Level = level, .Group = g}
            Rows.Add(gr)
            For Each it In g.Items
                Dim sg = TryCast(it, CollectionViewGroup)
                If sg IsNot Nothing Then
                    AddGroup(sg, level + 1)
                Else
                    Rows.Add(New Row(it))
                End If
            Next
        End Sub

        ''' <summary>Collapses every group row whose level is the given one or deeper; expands the outer ones.</summary>
        Public Sub CollapseGroupsToLevel(level As Integer)
            For Each r In Rows
                Dim g = TryCast(r, GroupRow)
                If g IsNot Nothing Then g.IsCollapsed = g.Level >= level
            Next
        End Sub

        Public Property TreeIndent As Double = 16
        Public Property FrozenColumns As Integer
        Public Property MinRowHeight As Double
        Public Property IsReadOnly As Boolean
        Public Property AllowEditing As Boolean = True
        <TypeConverter(GetType(AllowMergingConverter))>
        Public Property AllowMerging As AllowMerging
        Public Property AllowSorting As Boolean
        Public Property AllowResizing As AllowResizing
        Public Property AllowDragging As AllowDragging
        ''' <summary>
        ''' No new-row template is added and no Delete key is handled by this control, so
        ''' AllowAddNew and AllowDelete change nothing in the grid's own behaviour here, whereas the
        ''' ComponentOne grid shows a row for new items and removes selected rows on Delete.
        ''' </summary>
        Public Property AllowAddNew As Boolean
        Public Property AllowDelete As Boolean
        Public Property HeadersVisibility As HeadersVisibility
        Public Property ShowSelectedHeaders As HeadersVisibility
        Public Property GridLinesVisibility As GridLinesVisibility
        Public Property ClipboardCopyMode As ClipboardCopyMode
        Public Property CanUserResizeColumns As Boolean
        Public Property CanDelete As Boolean
        Public Property CanContextMenu As Boolean
        Public Property CanUserAddRows As Boolean
        Public Property CanUserFilter As Boolean
        Public Property CanUserRemoveRows As Boolean
        Public Property CanUserSort As Boolean

        Public Property CellFactory As CellFactory
            Get
                If _cellFactory Is Nothing Then _cellFactory = New CellFactory()
                Return _cellFactory
            End Get
            Set(value As CellFactory)
                _cellFactory = value
                Invalidate()
            End Set
        End Property

#End Region

#Region "selection"

        Public Property SelectionMode As SelectionMode = SelectionMode.Cell

        Public Property Selection As CellRange
            Get
                Return _selection
            End Get
            Set(value As CellRange)
                [Select](value)
            End Set
        End Property

        Friend Sub [Select](rng As CellRange)
            If rng.Row = _selection.Row AndAlso rng.Column = _selection.Column AndAlso rng.Row2 = _selection.Row2 AndAlso rng.Column2 = _selection.Column2 Then Return
            Dim e As New CellRangeEventArgs(rng)
            RaiseEvent SelectionChanging(Me, e)
            If e.Cancel Then Return
            Dim oldRow = _selection.Row
            _selection = rng
            Invalidate()
            RaiseEvent SelectionChanged(Me, New CellRangeEventArgs(rng))
            If rng.Row <> oldRow Then RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
        End Sub

        Public Property SelectedIndex As Integer
            Get
                Return If(_selection.IsValid, _selection.Row, -1)
            End Get
            Set(value As Integer)
                If value < 0 Then
                    Selection = CellRange.Empty
                Else
                    Selection = New CellRange(value, Math.Max(0, _selection.Column))
                End If
            End Set
        End Property

        Public Property SelectedItem As Object
            Get
                Dim i = SelectedIndex
                If i < 0 OrElse i >= Rows.Count Then Return Nothing
                Return Rows(i).DataItem
            End Get
            Set(value As Object)
                For i = 0 To Rows.Count - 1
                    If value IsNot Nothing AndAlso Object.Equals(Rows(i).DataItem, value) Then
                        SelectedIndex = i
                        Return
                    End If
                Next
                SelectedIndex = -1
            End Set
        End Property

        ''' <summary>The rows and columns on screen; the stand-in shows every row.</summary>
        Public ReadOnly Property ViewRange As CellRange
            Get
                ' The ComponentOne grid returns only the rows and columns scrolled into view, so
                ' code that walks ViewRange to touch visible rows visits every row here, including
                ' those off screen.
                Return New CellRange(0, 0, Rows.Count - 1, Columns.Count - 1)
            End Get
        End Property

        Friend Function IsSelected(r As Integer, c As Integer) As Boolean
            If Not _selection.IsValid Then Return False
            Select Case SelectionMode
                Case SelectionMode.None
                    Return False
                Case SelectionMode.Row, SelectionMode.RowRange, SelectionMode.ListBox
                    Return r >= _selection.TopRow AndAlso r <= _selection.BottomRow
                Case Else
                    Return _selection.Contains(r, c)
            End Select
        End Function

#End Region

#Region "editing"

        ''' <summary>
        ''' Starts editing a cell: the editor (a Border holding a TextBox, a CheckBox for Boolean values, or a
        ''' C1FlexComboBox for a column whose ValueConverter is a ColumnValueConverter) is
        ''' made first, BeginningEdit may cancel, PrepareCellForEdit follows, then the editor is shown.
        ''' </summary>
        Private Sub StartEditing(row As Integer, column As Integer)
            If IsReadOnly OrElse Not AllowEditing Then Return
            If row < 0 OrElse row >= Rows.Count OrElse column < 0 OrElse column >= Columns.Count Then Return
            If Rows(row).IsReadOnly OrElse Columns(column).IsReadOnly Then Return
            If Not FinishEditing(False) Then Return
            Dim rng As New CellRange(row, column)
            Dim ed = CreateEditor(row, column)
            Dim e As New CellEditEventArgs(rng, ed)
            RaiseEvent BeginningEdit(Me, e)
            If e.Cancel Then Return
            _editRange = rng
            _editor = ed
            RaiseEvent PrepareCellForEdit(Me, New CellEditEventArgs(rng, ed))
            Invalidate()
        End Sub

        Private Function CreateEditor(row As Integer, column As Integer) As Border
            Dim col = Columns(column)
            Dim bdr As New Border() With {.Background = Brushes.White, .BorderBrush = Brushes.SteelBlue, .BorderThickness = New Thickness(1)}
            Dim value = _cells(row, column)
            Dim t = If(col.DataType, BindingPath.GetPropertyType(Rows(row).DataItem, col.BoundPath))
            If t Is Nothing AndAlso value IsNot Nothing Then t = value.GetType()
            Dim cvc = TryCast(col.ValueConverter, ColumnValueConverter)
            If cvc IsNot Nothing AndAlso cvc.Values IsNot Nothing Then
                Dim cmb As New C1FlexComboBox() With {.ItemsSource = cvc.Values, .IsEditable = Not cvc.Exclusive}
                cmb.SelectedItem = cvc.Convert(value, GetType(Object), Nothing, Globalization.CultureInfo.CurrentCulture)
                If cmb.SelectedItem Is Nothing AndAlso value IsNot Nothing Then cmb.Text = Convert.ToString(value)
                AddHandler cmb.KeyDown, AddressOf OnEditorKeyDown
                bdr.Child = cmb
            ElseIf t Is GetType(Boolean) OrElse t Is GetType(Boolean?) Then
                Dim cb As New CheckBox() With {.IsChecked = If(value Is Nothing, CType(Nothing, Boolean?), CBool(value)), .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center}
                AddHandler cb.KeyDown, AddressOf OnEditorKeyDown
                bdr.Child = cb
            Else
                Dim tb As New TextBox() With {.Text = If(value Is Nothing, "", Convert.ToString(value)), .BorderThickness = New Thickness(0)}
                AddHandler tb.KeyDown, AddressOf OnEditorKeyDown
                bdr.Child = tb
            End If
            AddHandler bdr.LostKeyboardFocus, AddressOf OnEditorLostFocus
            Return bdr
        End Function

        Private Sub OnEditorKeyDown(sender As Object, e As KeyEventArgs)
            If e.Key = Key.Enter Then
                FinishEditing(False)
                e.Handled = True
            ElseIf e.Key = Key.Escape Then
                FinishEditing(True)
                e.Handled = True
            End If
        End Sub

        Private Sub OnEditorLostFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
            If Not _building AndAlso _editor IsNot Nothing AndAlso Not _editor.IsKeyboardFocusWithin Then FinishEditing(False)
        End Sub

        ''' <summary>Ends editing: CellEditEnding may cancel (the editor stays), else the editor's value is written to the cell.</summary>
        Private Function FinishEditing(cancel As Boolean) As Boolean
            If _editor Is Nothing Then Return True
            Dim ed = _editor
            Dim rng = _editRange
            Dim e As New CellEditEventArgs(rng, ed)
            RaiseEvent CellEditEnding(Me, e)
            If e.Cancel Then Return False
            _editor = Nothing
            _editRange = CellRange.Empty
            If Not cancel Then
                Dim newValue As Object
                Dim cmb = TryCast(ed.Child, C1FlexComboBox)
                If cmb IsNot Nothing Then
                    newValue = Columns(rng.Column).ValueConverter.ConvertBack(If(cmb.SelectedItem, cmb.Text), GetType(Object), Nothing, Globalization.CultureInfo.CurrentCulture)
                ElseIf TypeOf ed.Child Is CheckBox Then
                    newValue = DirectCast(ed.Child, CheckBox).IsChecked
                Else
                    newValue = DirectCast(ed.Child, TextBox).Text
                End If
                Try
                    _cells(rng.Row, rng.Column) = newValue
                Catch ex As FormatException
                Catch ex As InvalidCastException
                Catch ex As OverflowException
                End Try
            End If
            Dim p = TryCast(ed.Parent, Panel)
            If p IsNot Nothing Then p.Children.Remove(ed)
            Invalidate()
            Return True
        End Function

#End Region

#Region "view (plain stand-in drawing)"

        ''' <summary>Marks the view for a rebuild at the next layout pass.</summary>
        Public Sub Invalidate()
            If _building Then Return
            _dirty = True
            InvalidateMeasure()
        End Sub

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return _host
        End Function

        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            If _dirty Then Rebuild()
            _host.Measure(constraint)
            Return _host.DesiredSize
        End Function

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim t = BorderThickness.Left
            dc.DrawRectangle(Background, If(BorderBrush IsNot Nothing AndAlso t > 0, New Pen(BorderBrush, t), Nothing), New Rect(RenderSize))
        End Sub

        Protected Overrides Function ArrangeOverride(arrangeBounds As Size) As Size
            _host.Arrange(New Rect(arrangeBounds))
            Return arrangeBounds
        End Function

        ''' <summary>Refills the column header and cell panels; the cell panel's children sit at Grid.Row/Grid.Column = row/column index.</summary>
        Private Sub Rebuild()
            _dirty = False
            _editorCell = Nothing
            _building = True
            Try
                FillHeaders(_colHeaders, False)
                ' Every row gets fresh cell elements from CellFactory at each rebuild, and each
                ' selection change or edit calls Invalidate, so the whole panel is recreated each
                ' time; the ComponentOne grid creates cells only for the rows in view.
                FillCells(_cells, 0, Rows.Count - 1, False)
            Finally
                _building = False
            End Try
            _host.HorizontalScrollBarVisibility = If(Columns.Any(Function(c) c.Visible AndAlso c.Width.IsStar), ScrollBarVisibility.Disabled, ScrollBarVisibility.Auto)
            If _editor IsNot Nothing AndAlso _editorCell IsNot Nothing Then
                Dim p = TryCast(_editor.Parent, Panel)
                If p IsNot Nothing Then p.Children.Remove(_editor)
                System.Windows.Controls.Grid.SetRow(_editor, System.Windows.Controls.Grid.GetRow(_editorCell))
                System.Windows.Controls.Grid.SetColumn(_editor, System.Windows.Controls.Grid.GetColumn(_editorCell))
                _cells.Children.Add(_editor)
                Dispatcher.BeginInvoke(Sub()
                                           If _editor IsNot Nothing AndAlso _editor.Child IsNot Nothing Then _editor.Child.Focus()
                                       End Sub)
            End If
        End Sub

        Private Function VisibleColumns() As List(Of Integer)
            Dim l As New List(Of Integer)
            For c = 0 To Columns.Count - 1
                If Columns(c).Visible Then l.Add(c)
            Next
            Return l
        End Function

        Private Sub AddColumnDefinitions(target As System.Windows.Controls.Grid, forPrint As Boolean)
            target.ColumnDefinitions.Clear()
            For c = 0 To Columns.Count - 1
                Dim col = Columns(c)
                Dim cd As New ColumnDefinition()
                If Not col.Visible Then
                    cd.Width = New GridLength(0)
                Else
                    Dim w = col.Width
                    If w.IsStar AndAlso forPrint Then w = GridLength.Auto
                    cd.Width = w
                    If Not w.IsStar Then cd.SharedSizeGroup = "c" & c.ToString()
                    If col.MinWidth > 0 Then cd.MinWidth = col.MinWidth
                    If col.MaxWidth > 0 AndAlso Not Double.IsInfinity(col.MaxWidth) Then cd.MaxWidth = col.MaxWidth
                End If
                target.ColumnDefinitions.Add(cd)
            Next
        End Sub

        Private Function HeaderText(hr As Integer, c As Integer) As String
            Return Global.C1.WPF.FlexGrid.Column.FormatValue(Nothing, _colHeaders(hr, c))
        End Function

        Private Sub FillHeaders(target As System.Windows.Controls.Grid, forPrint As Boolean)
            target.Children.Clear()
            target.RowDefinitions.Clear()
            AddColumnDefinitions(target, forPrint)
            ' Merging is done only for column-header cells whose text matches; FillCells never
            ' gives a data cell a span, so no adjacent data cells are merged here, unlike the
            ' ComponentOne grid, which can merge equal data cells as AllowMerging allows.
            Dim merge = AllowMerging = AllowMerging.ColumnHeaders OrElse AllowMerging = AllowMerging.All
            For hr = 0 To _colHeaders.Rows.Count - 1
                Dim hrow = _colHeaders.Rows(hr)
                If Not hrow.Visible Then
                    target.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(0)})
                    Continue For
                End If
                target.RowDefinitions.Add(New RowDefinition() With {.Height = If(hrow.Height >= 0, New GridLength(hrow.Height), GridLength.Auto), .MinHeight = _colHeaders.Rows.DefaultSize})
                Dim c = 0
                While c < Columns.Count
                    If Not Columns(c).Visible Then
                        c += 1
                        Continue While
                    End If
                    Dim span = 1
                    If merge AndAlso hrow.AllowMerging Then
                        Dim text = HeaderText(hr, c)
                        While c + span < Columns.Count AndAlso Columns(c + span).Visible AndAlso HeaderText(hr, c + span) = text
                            span += 1
                        End While
                    End If
                    ' No mouse handler is attached to header cells, so clicking a header never
                    ' sorts, and header edges cannot be dragged to resize or move columns; the
                    ' ComponentOne grid does these when AllowSorting, AllowResizing and
                    ' AllowDragging permit.
                    Dim bdr = CellFactory.CreateCell(Me, CellType.ColumnHeader, New CellRange(hr, c, hr, c + span - 1))
                    bdr.SetValue(CellInfoProperty, New HitTestInfo(hr))
                    If hrow.Background IsNot Nothing Then bdr.Background = hrow.Background
                    System.Windows.Controls.Grid.SetRow(bdr, hr)
                    System.Windows.Controls.Grid.SetColumn(bdr, c)
                    System.Windows.Controls.Grid.SetColumnSpan(bdr, span)
                    target.Children.Add(bdr)
                    c += span
                End While
            Next
        End Sub

        Private Sub FillCells(target As System.Windows.Controls.Grid, r1 As Integer, r2 As Integer, forPrint As Boolean)
            For Each old In target.Children.OfType(Of FrameworkElement)().ToList()
                If old IsNot _editor Then CellFactory.DisposeCell(Me, CellType.Cell, old)
            Next
            target.Children.Clear()
            target.RowDefinitions.Clear()
            AddColumnDefinitions(target, forPrint)
            For r = Math.Max(0, r1) To Math.Min(r2, Rows.Count - 1)
                Dim row = Rows(r)
                If Not row.Visible Then
                    target.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(0)})
                    Continue For
                End If
                target.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(Math.Max(row.ActualHeight, MinRowHeight))})
                For c = 0 To Columns.Count - 1
                    If Not Columns(c).Visible Then Continue For
                    Dim bdr = CellFactory.CreateCell(Me, CellType.Cell, New CellRange(r, c))
                    bdr.SetValue(CellInfoProperty, New HitTestInfo(r))
                    System.Windows.Controls.Grid.SetRow(bdr, r - Math.Max(0, r1))
                    System.Windows.Controls.Grid.SetColumn(bdr, c)
                    If Not forPrint Then
                        Dim rr = r, cc = c
                        AddHandler bdr.MouseLeftButtonDown, Sub(s, e) OnCellMouseDown(rr, cc, e)
                        If _editor IsNot Nothing AndAlso _editRange.Row = r AndAlso _editRange.Column = c Then _editorCell = bdr
                    End If
                    target.Children.Add(bdr)
                Next
            Next
        End Sub

        ''' <summary>A standalone copy of the column headers and the rows r1 to r2, for pages.</summary>
        Private Function BuildPrintView(r1 As Integer, r2 As Integer) As StackPanel
            Dim sp As New StackPanel() With {.Background = If(Background, Brushes.White), .HorizontalAlignment = HorizontalAlignment.Left, .VerticalAlignment = VerticalAlignment.Top}
            System.Windows.Controls.Grid.SetIsSharedSizeScope(sp, True)
            sp.SetValue(TextElement.FontSizeProperty, FontSize)
            sp.SetValue(TextElement.FontFamilyProperty, FontFamily)
            Dim h As New System.Windows.Controls.Grid()
            FillHeaders(h, True)
            sp.Children.Add(h)
            Dim g As New System.Windows.Controls.Grid()
            FillCells(g, r1, r2, True)
            sp.Children.Add(g)
            Return sp
        End Function

        Private Shared ReadOnly CellInfoProperty As DependencyProperty = DependencyProperty.RegisterAttached("CellInfo", GetType(Object), GetType(C1FlexGrid))

        ''' <summary>The cell under a point (relative to the grid); Row is -1 outside the cells.</summary>
        Public Function HitTest(pt As Point) As HitTestInfo
            ' Each cell records only a row index, header cells their header-row index, so the
            ' result carries no column and cannot tell a header from a data cell; the ComponentOne
            ' HitTest also reports the column and the cell type.
            Dim hit = TryCast(InputHitTest(pt), DependencyObject)
            While hit IsNot Nothing
                Dim info = TryCast(hit.ReadLocalValue(CellInfoProperty), HitTestInfo)
                If info IsNot Nothing Then Return info
                hit = If(TypeOf hit Is Visual, VisualTreeHelper.GetParent(hit), LogicalTreeHelper.GetParent(hit))
            End While
            Return New HitTestInfo(-1)
        End Function

        ''' <summary>
        ''' Mouse clicks are the only input this control handles: a double-click starts editing and
        ''' a single click selects one cell. There is no arrow-key navigation, no F2 or typing to
        ''' begin an edit, no drag or Shift range selection and no Ctrl+C copy, all of which the
        ''' ComponentOne grid provides.
        ''' </summary>
        Private Sub OnCellMouseDown(r As Integer, c As Integer, e As MouseButtonEventArgs)
            Focus()
            If e.ClickCount >= 2 Then
                StartEditing(r, c)
            ElseIf SelectionMode <> SelectionMode.None Then
                [Select](New CellRange(r, c))
            End If
        End Sub

        ''' <summary>
        ''' The grid split into page visuals of the given size: whole rows per page, the column headers
        ''' repeated on each, at the top left. ActualSize keeps the natural size; the other modes fit
        ''' a wider grid to the page width.
        ''' </summary>
        Public Function GetPageImages(scaleMode As ScaleMode, pageSize As Size, maxPages As Integer) As List(Of FrameworkElement)
            Dim pages As New List(Of FrameworkElement)
            Dim probe = BuildPrintView(0, -1)
            probe.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim headerHeight = probe.DesiredSize.Height
            Dim all = BuildPrintView(0, Rows.Count - 1)
            all.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim scale = 1.0
            If scaleMode <> ScaleMode.ActualSize AndAlso all.DesiredSize.Width > pageSize.Width Then scale = pageSize.Width / all.DesiredSize.Width
            Dim avail = pageSize.Height / scale - headerHeight
            Dim start = 0
            While start < Rows.Count AndAlso (maxPages <= 0 OrElse pages.Count < maxPages)
                Dim h = 0.0
                Dim last = start
                For r = start To Rows.Count - 1
                    If Rows(r).Visible Then
                        Dim rh = Math.Max(Rows(r).ActualHeight, MinRowHeight)
                        If h + rh > avail AndAlso r > start Then Exit For
                        h += rh
                    End If
                    last = r
                Next
                pages.Add(Pagina(BuildPrintView(start, last), pageSize, scale))
                start = last + 1
            End While
            If pages.Count = 0 Then pages.Add(Pagina(probe, pageSize, scale))
            Return pages
        End Function

        ''' <summary>A page-sized element with the view, scaled, at its top left.</summary>
        Private Shared Function Pagina(view As StackPanel, pageSize As Size, scale As Double) As FrameworkElement
            view.LayoutTransform = New ScaleTransform(scale, scale)
            Return New Border() With {.Width = pageSize.Width, .Height = pageSize.Height, .Child = view}
        End Function

        ''' <summary>Prints the page visuals to the given queue.</summary>
        Public Sub Print(pp As PrintParameters)
            Dim ticket = pp.PrintTicket
            Dim pageSize As New Size(816, 1056)
            If ticket IsNot Nothing AndAlso ticket.PageMediaSize IsNot Nothing AndAlso ticket.PageMediaSize.Width.HasValue Then
                pageSize = New Size(ticket.PageMediaSize.Width.Value, ticket.PageMediaSize.Height.Value)
                If ticket.PageOrientation = System.Printing.PageOrientation.Landscape Then pageSize = New Size(pageSize.Height, pageSize.Width)
            End If
            Dim m = pp.Margin
            Dim content As New Size(Math.Max(1, pageSize.Width - m.Left - m.Right), Math.Max(1, pageSize.Height - m.Top - m.Bottom))
            Dim doc As New System.Windows.Documents.FixedDocument()
            For Each img In GetPageImages(pp.ScaleMode, content, pp.MaxPages)
                Dim fp As New System.Windows.Documents.FixedPage() With {.Width = pageSize.Width, .Height = pageSize.Height}
                Dim vb As New Viewbox() With {.Child = img, .Stretch = If(pp.ScaleMode = ScaleMode.ActualSize, Stretch.None, Stretch.Uniform), .Width = content.Width, .Height = content.Height, .VerticalAlignment = VerticalAlignment.Top}
                System.Windows.Documents.FixedPage.SetLeft(vb, m.Left)
                System.Windows.Documents.FixedPage.SetTop(vb, m.Top)
                fp.Children.Add(vb)
                Dim pc As New System.Windows.Documents.PageContent()
                DirectCast(pc, System.Windows.Markup.IAddChild).AddChild(fp)
                doc.Pages.Add(pc)
            Next
            Dim writer = System.Printing.PrintQueue.CreateXpsDocumentWriter(pp.PrintQueue)
            If ticket IsNot Nothing Then
                writer.Write(doc, ticket)
            Else
                writer.Write(doc)
            End If
        End Sub

#End Region

#Region "export"

        ''' <summary>Writes the grid as CSV, tab-separated text or an HTML table (which Excel opens).</summary>
        Public Sub Save(s As Stream, format As FileFormat, options As SaveOptions)
            Dim w As New StreamWriter(s, New Text.UTF8Encoding(True))
            Dim currentView = (options And SaveOptions.CurrentView) <> 0
            Dim cols = If(currentView, VisibleColumns(), Enumerable.Range(0, Columns.Count).ToList())
            Dim lines As New List(Of List(Of String))
            Dim header As New List(Of String)
            For Each c In cols
                header.Add(Column.FormatValue(Nothing, _colHeaders(_colHeaders.Rows.Count - 1, c)))
            Next
            lines.Add(header)
            For r = 0 To Rows.Count - 1
                If currentView AndAlso Not Rows(r).Visible Then Continue For
                Dim l As New List(Of String)
                For Each c In cols
                    l.Add(Rows(r).GetDataFormatted(Columns(c)))
                Next
                lines.Add(l)
            Next
            Select Case format
                Case FileFormat.Csv
                    For Each l In lines
                        w.WriteLine(String.Join(",", l.Select(Function(v) CsvField(v))))
                    Next
                Case FileFormat.Text
                    For Each l In lines
                        w.WriteLine(String.Join(vbTab, l))
                    Next
                Case Else
                    w.WriteLine("<html><head><meta charset=""utf-8""></head><body><table border=""1"">")
                    For i = 0 To lines.Count - 1
                        Dim tag = If(i = 0, "th", "td")
                        w.WriteLine("<tr>" & String.Concat(lines(i).Select(Function(v) "<" & tag & ">" & Net.WebUtility.HtmlEncode(v) & "</" & tag & ">")) & "</tr>")
                    Next
                    w.WriteLine("</table></body></html>")
            End Select
            w.Flush()
            s.Flush()
        End Sub

        Private Shared Function CsvField(v As String) As String
            If v Is Nothing Then Return ""
            If v.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & v.Replace("""", """""") & """"
            Return v
        End Function

#End Region

    End Class

End Namespace
