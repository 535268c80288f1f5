' Stand-in for the ComponentOne FlexGrid for WPF: RowCol, Row, GroupRow and Column, the grid's data model.
Imports System.ComponentModel

Namespace C1.WPF.FlexGrid

    ''' <summary>What rows and columns share: owner grid, visibility, colours.</summary>
    Public MustInherit Class RowCol
        Inherits DependencyObject

        Friend _grid As C1FlexGrid
        Friend _panel As GridPanel
        Private _visible As Boolean = True

        Public Shared ReadOnly BackgroundProperty As DependencyProperty = DependencyProperty.Register("Background", GetType(Brush), GetType(RowCol), New PropertyMetadata(Nothing, AddressOf OnLookChanged))
        Public Shared ReadOnly ForegroundProperty As DependencyProperty = DependencyProperty.Register("Foreground", GetType(Brush), GetType(RowCol), New PropertyMetadata(Nothing, AddressOf OnLookChanged))
        Public Shared ReadOnly FontWeightProperty As DependencyProperty = DependencyProperty.Register("FontWeight", GetType(FontWeight?), GetType(RowCol), New PropertyMetadata(Nothing, AddressOf OnLookChanged))

        Private Shared Sub OnLookChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, RowCol).Changed()
        End Sub

        Public ReadOnly Property Grid As C1FlexGrid
            Get
                Return _grid
            End Get
        End Property

        Public Property Background As Brush
            Get
                Return DirectCast(GetValue(BackgroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(BackgroundProperty, value)
            End Set
        End Property

        Public Property Foreground As Brush
            Get
                Return DirectCast(GetValue(ForegroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(ForegroundProperty, value)
            End Set
        End Property

        Public Property FontWeight As FontWeight?
            Get
                Return DirectCast(GetValue(FontWeightProperty), FontWeight?)
            End Get
            Set(value As FontWeight?)
                SetValue(FontWeightProperty, value)
            End Set
        End Property

        ''' <summary>False when hidden by the program or, for rows, inside a collapsed group.</summary>
        Public Property Visible As Boolean
            Get
                Return _visible AndAlso Not CollapsedByGroup
            End Get
            Set(value As Boolean)
                If _visible <> value Then
                    _visible = value
                    Changed()
                End If
            End Set
        End Property

        Friend Overridable ReadOnly Property CollapsedByGroup As Boolean
            Get
                Return False
            End Get
        End Property

        Public Property IsReadOnly As Boolean
        Public Property AllowMerging As Boolean
        Public Property AllowResizing As Boolean
        Public Property Tag As Object

        Public MustOverride ReadOnly Property Index As Integer

        Friend Sub Changed()
            If _grid IsNot Nothing Then _grid.Invalidate()
        End Sub
    End Class

    ''' <summary>
    ''' A grid row. Unbound rows keep their own cell values by column index; bound rows (DataItem set)
    ''' read and write through the column's binding path on the item.
    ''' </summary>
    Public Class Row
        Inherits RowCol

        Private ReadOnly _values As New Dictionary(Of Integer, Object)
        Private _dataItem As Object
        Private _height As Double = -1
        Friend _collapsed As Boolean

        Public Sub New()
        End Sub

        Public Sub New(dataItem As Object)
            _dataItem = dataItem
        End Sub

        Public Property DataItem As Object
            Get
                Return _dataItem
            End Get
            Set(value As Object)
                Dim attached = _panel IsNot Nothing
                If attached Then Unhook()
                _dataItem = value
                If attached Then Hook()
                Changed()
            End Set
        End Property

        ''' <summary>Item property changes redraw the grid (while the row is in one).</summary>
        Friend Sub Hook()
            Dim npc = TryCast(_dataItem, INotifyPropertyChanged)
            If npc IsNot Nothing Then AddHandler npc.PropertyChanged, AddressOf OnItemChanged
        End Sub

        Friend Sub Unhook()
            Dim npc = TryCast(_dataItem, INotifyPropertyChanged)
            If npc IsNot Nothing Then RemoveHandler npc.PropertyChanged, AddressOf OnItemChanged
        End Sub

        Private Sub OnItemChanged(sender As Object, e As PropertyChangedEventArgs)
            Changed()
        End Sub

        ''' <summary>Row height in pixels; a negative value means the grid's default.</summary>
        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                _height = value
                Changed()
            End Set
        End Property

        Public ReadOnly Property ActualHeight As Double
            Get
                If _height >= 0 Then Return _height
                If _panel IsNot Nothing Then Return _panel.Rows.DefaultSize
                Return 24
            End Get
        End Property

        Public Overrides ReadOnly Property Index As Integer
            Get
                If _panel Is Nothing Then Return -1
                Return _panel.Rows.IndexOf(Me)
            End Get
        End Property

        Friend Overrides ReadOnly Property CollapsedByGroup As Boolean
            Get
                If _panel IsNot Nothing Then _panel.Rows.EnsureCollapsed()
                Return _collapsed
            End Get
        End Property

        Default Public Property Item(column As Integer) As Object
            Get
                Dim col = ColumnAt(column)
                If _dataItem IsNot Nothing AndAlso col IsNot Nothing AndAlso col.BoundPath IsNot Nothing Then
                    Return BindingPath.GetValue(_dataItem, col.BoundPath)
                End If
                Dim v As Object = Nothing
                _values.TryGetValue(column, v)
                Return v
            End Get
            Set(value As Object)
                Dim col = ColumnAt(column)
                If _dataItem IsNot Nothing AndAlso col IsNot Nothing AndAlso col.BoundPath IsNot Nothing Then
                    BindingPath.SetValue(_dataItem, col.BoundPath, value)
                Else
                    If col IsNot Nothing Then value = col.CoerceCellValue(value)
                    _values(column) = value
                    If col Is Nothing AndAlso _panel IsNot Nothing Then _panel.EnsureColumns(column + 1)
                End If
                Changed()
            End Set
        End Property

        ''' <summary>How many columns the values stored in this row need.</summary>
        Friend ReadOnly Property StoredColumnCount As Integer
            Get
                Return If(_values.Count = 0, 0, _values.Keys.Max() + 1)
            End Get
        End Property

        ''' <summary>The cell value as the grid shows it: the column's Format applied.</summary>
        Friend Function GetDataFormatted(column As Column) As String
            Dim v = Me.Item(column.Index)
            If column.ValueConverter IsNot Nothing Then v = column.ValueConverter.Convert(v, GetType(String), Nothing, Globalization.CultureInfo.CurrentCulture)
            Return Global.C1.WPF.FlexGrid.Column.FormatValue(column, v)
        End Function

        Private Function ColumnAt(index As Integer) As Column
            If _panel Is Nothing OrElse index < 0 OrElse index >= _panel.Columns.Count Then Return Nothing
            Return _panel.Columns(index)
        End Function
    End Class

    ''' <summary>A group header row: a level in the tree, collapsible, optionally tied to a CollectionViewGroup.</summary>
    Public Class GroupRow
        Inherits Row

        Private _level As Integer
        Private _isCollapsed As Boolean

        Public Property Level As Integer
            Get
                Return _level
            End Get
            Set(value As Integer)
                _level = value
                If _panel IsNot Nothing Then _panel.Rows.GroupsChanged()
                Changed()
            End Set
        End Property

        Public Property Group As CollectionViewGroup

        Public Property IsCollapsed As Boolean
            Get
                Return _isCollapsed
            End Get
            Set(value As Boolean)
                If _isCollapsed <> value Then
                    _isCollapsed = value
                    If _panel IsNot Nothing Then _panel.Rows.GroupsChanged()
                    Changed()
                End If
            End Set
        End Property

        ''' <summary>True when the next row belongs to this group (is not a group of the same or an outer level).</summary>
        Public ReadOnly Property HasChildren As Boolean
            Get
                If _panel Is Nothing Then Return False
                Dim rows = _panel.Rows
                Dim i = rows.IndexOf(Me)
                If i < 0 OrElse i + 1 >= rows.Count Then Return False
                Dim nx = TryCast(rows(i + 1), GroupRow)
                Return nx Is Nothing OrElse nx.Level > _level
            End Get
        End Property

        ''' <summary>The data items of the group: the CollectionViewGroup's items, else the items of the rows
        ''' under it (up to the next group of the same or an outer level).</summary>
        Public Function GetDataItems() As IEnumerable
            Dim list As New List(Of Object)
            If Group IsNot Nothing Then
                AddGroupItems(Group, list)
            ElseIf _panel IsNot Nothing Then
                Dim rows = _panel.Rows
                For j = Index + 1 To rows.Count - 1
                    Dim g = TryCast(rows(j), GroupRow)
                    If g IsNot Nothing Then
                        If g.Level <= _level Then Exit For
                    ElseIf rows(j).DataItem IsNot Nothing Then
                        list.Add(rows(j).DataItem)
                    End If
                Next
            End If
            Return list
        End Function

        Private Shared Sub AddGroupItems(g As CollectionViewGroup, list As List(Of Object))
            For Each it In g.Items
                Dim sg = TryCast(it, CollectionViewGroup)
                If sg IsNot Nothing Then
                    AddGroupItems(sg, list)
                Else
                    list.Add(it)
                End If
            Next
        End Sub
    End Class

    ''' <summary>A grid column: header, binding, format, width.</summary>
    Public Class Column
        Inherits RowCol

        Private _binding As Binding
        Private _columnName As String
        Private _width As GridLength = GridLength.Auto
        Private _header As Object

        Public Property Binding As Binding
            Get
                Return _binding
            End Get
            Set(value As Binding)
                _binding = value
                Changed()
            End Set
        End Property

        Friend ReadOnly Property BoundPath As String
            Get
                If _binding Is Nothing OrElse _binding.Path Is Nothing Then Return Nothing
                Return _binding.Path.Path
            End Get
        End Property

        Public Property Header As Object
            Get
                Return _header
            End Get
            Set(value As Object)
                _header = value
                Changed()
            End Set
        End Property

        ''' <summary>The name the column is found by; when not set, the bound property's path.</summary>
        Public Property ColumnName As String
            Get
                If Not String.IsNullOrEmpty(_columnName) Then Return _columnName
                Return BoundPath
            End Get
            Set(value As String)
                _columnName = value
            End Set
        End Property

        Public Property Name As String
        Public Property Format As String
        Friend Property DataType As Type
        Friend _generated As Boolean
        Public Property CellTemplate As DataTemplate
        ''' <summary>Converts the bound values for display; a ColumnValueConverter also gives the editor its list.</summary>
        Public Property ValueConverter As IValueConverter
        Public Property HorizontalAlignment As HorizontalAlignment = HorizontalAlignment.Left
        Public Property AllowSorting As Boolean
        Public Property MinWidth As Double
        Public Property MaxWidth As Double = Double.PositiveInfinity

        Public Property Width As GridLength
            Get
                Return _width
            End Get
            Set(value As GridLength)
                _width = value
                Changed()
            End Set
        End Property

        Public Overrides ReadOnly Property Index As Integer
            Get
                If _panel Is Nothing Then Return -1
                Return _panel.Columns.IndexOf(Me)
            End Get
        End Property

        ''' <summary>Unbound values are stored as the column's DataType when one is set.</summary>
        Friend Function CoerceCellValue(value As Object) As Object
            If DataType Is Nothing OrElse value Is Nothing OrElse DataType.IsInstanceOfType(value) Then Return value
            Try
                Return BindingPath.ChangeType(value, DataType)
            Catch
                Return value
            End Try
        End Function

        Friend Shared Function FormatValue(col As Column, v As Object) As String
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
            If col IsNot Nothing AndAlso Not String.IsNullOrEmpty(col.Format) AndAlso TypeOf v Is IFormattable Then
                Return DirectCast(v, IFormattable).ToString(col.Format, Globalization.CultureInfo.CurrentCulture)
            End If
            If col IsNot Nothing AndAlso col.Binding IsNot Nothing AndAlso Not String.IsNullOrEmpty(col.Binding.StringFormat) Then
                Dim f = col.Binding.StringFormat
                If Not f.Contains("{") Then f = "{0:" & f & "}"
                Return String.Format(Globalization.CultureInfo.CurrentCulture, f, v)
            End If
            Return v.ToString()
        End Function
    End Class

End Namespace
