' Cell factory for a C1 FlexGrid of cResComp results that draws group rows as header cells. For a
' group row, CreateCellContent lets the base factory build the cell and drops the border on
' top-level groups. BindGroupRowCell then replaces the content: the first column gets a
' Ris12831CompCell showing the group name in bold, and every other column gets an empty TextBlock.
' The group's data item is made once by BuildGroupDataItem and stored on the row, and the cell
' binds to it.
Option Compare Text

Imports C1.WPF.FlexGrid
Imports System.Windows.Documents
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports System.Windows

Public Class Risult12831ComponenteCF
    Inherits C1.WPF.FlexGrid.CellFactory

    Private Shared _emptyThickness As New Thickness(0)

    Public Sub New()

    End Sub

    Public Overrides Sub CreateCellContent(grid As C1.WPF.FlexGrid.C1FlexGrid, bdr As System.Windows.Controls.Border, range As C1.WPF.FlexGrid.CellRange)
        MyBase.CreateCellContent(grid, bdr, range)
        Dim row = grid.Rows(range.Row)
        If TypeOf row Is C1.WPF.FlexGrid.GroupRow Then
            If TryCast(row, GroupRow).Level = 0 Then
                ' Level 0 groups lose their border, while deeper groups keep whatever the base
                ' factory set.
                bdr.BorderThickness = _emptyThickness
            End If

            BindGroupRowCell(grid, bdr, range)
        End If
    End Sub

    Public Overrides Sub DisposeCell(grid As C1.WPF.FlexGrid.C1FlexGrid, cellType As C1.WPF.FlexGrid.CellType, cell As System.Windows.FrameworkElement)
        MyBase.DisposeCell(grid, cellType, cell)
    End Sub

    Private Sub BindGroupRowCell(ByVal grid As C1FlexGrid, ByVal bdr As System.Windows.Controls.Border, ByVal range As CellRange)

        Dim row = grid.Rows(range.Row)
        Dim group As GroupRow = TryCast(row, GroupRow)

        If range.Column = 0 Then
            If group.DataItem Is Nothing Then
                ' The item is built only when the row has none yet, so later redraws of the same
                ' row reuse it.
                group.DataItem = BuildGroupDataItem(group)
            End If

            Dim pnl = New Ris12831CompCell(row)
            bdr.Child = pnl

        Else

            ' Blank text replaces the base content, so group rows show nothing outside the first
            ' column.
            Dim tb As New System.Windows.Controls.TextBlock
            tb.VerticalAlignment = VerticalAlignment.Center
            tb.Text = ""
            bdr.Child = tb

        End If

    End Sub

    Private Function BuildGroupDataItem(gr As GroupRow) As cResComp
        Dim items = gr.GetDataItems.OfType(Of cResComp)

        ' The group's Name becomes Tipo, which is the property the cell binds to.
        Dim pr As New cResComp With {.Tipo = gr.Group.Name.ToString}

        Return pr

    End Function
End Class

Public MustInherit Class Ris12831ComponenteCell
    Inherits System.Windows.Controls.StackPanel

    Sub New(ByVal row As Row)
        Dim dataitem = TryCast(row.DataItem, cResComp)

        Me.Orientation = Orientation.Horizontal

        Dim tb As New System.Windows.Controls.TextBlock
        tb.VerticalAlignment = VerticalAlignment.Center
        tb.Margin = New Thickness(5, 0, 0, 0)
        Me.Children.Add(tb)

        ' In Visual Basic a Tipo of Nothing compares equal to "", so a null or an empty Tipo both
        ' skip the binding and the bold styling.
        If dataitem IsNot Nothing AndAlso dataitem.Tipo <> "" Then
            BindCellTipo(row.DataItem)
            tb.Foreground = Media.Brushes.Black
            tb.FontWeight = Windows.FontWeights.Bold
        End If

    End Sub

    Public ReadOnly Property TextBlock() As System.Windows.Controls.TextBlock
        Get
            ' Returns the last child, which is the single TextBlock added by the constructor.
            Return TryCast(Me.Children.Item(Me.Children.Count - 1), System.Windows.Controls.TextBlock)
        End Get
    End Property

    Public Overridable WriteOnly Property Row As Row
        Set(ByVal value As Row)

            Dim dataitem = TryCast(value.DataItem, cResComp)

            ' Rebinds to the new row's Tipo but leaves the font set by the constructor unchanged.
            If dataitem IsNot Nothing AndAlso dataitem.Tipo <> "" Then BindCellTipo(value.DataItem)

        End Set
    End Property

    Private Sub BindCellTipo(ByVal dataItem As Object)
        Dim bind As New System.Windows.Data.Binding("Tipo")
        bind.Source = dataItem
        Me.TextBlock.SetBinding(System.Windows.Controls.TextBlock.TextProperty, bind)
    End Sub

End Class

''' <summary>
''' Concrete subclass, so the MustInherit cell can be created by the factory.
''' </summary>
Public Class Ris12831CompCell
    Inherits Ris12831ComponenteCell

    Public Sub New(ByVal row As Row)
        MyBase.New(row)
    End Sub
End Class
