' Cell factory for a C1 FlexGrid of cResLocale results that turns group rows into labelled total
' rows. For a group row, CreateCellContent lets the base factory draw the cell and clears the
' border on level 0. BindGroupRowCell then puts a Ris12831LocCell in the first column. On the
' first visit, BuildGroupDataItem builds a cResLocale holding the group name and the sums of the
' group's items, and stores it as the row's DataItem. The cell binds its text to that item's
' Edificio or Zona.
Option Compare Text

Imports C1.WPF.FlexGrid
Imports System.Windows.Documents
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Imports System.Windows

Public Class Risult12831LocaliCF
    Inherits C1.WPF.FlexGrid.CellFactory

    Private Shared _emptyThickness As New Thickness(0)

    Public Sub New()

    End Sub

    Public Overrides Sub CreateCellContent(grid As C1.WPF.FlexGrid.C1FlexGrid, bdr As System.Windows.Controls.Border, range As C1.WPF.FlexGrid.CellRange)
        MyBase.CreateCellContent(grid, bdr, range)
        Dim row = grid.Rows(range.Row)
        If TypeOf row Is C1.WPF.FlexGrid.GroupRow Then
            If TryCast(row, GroupRow).Level = 0 Then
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
                ' Totals are computed once, the first time column 0 of this row is drawn, and
                ' later redraws reuse the stored item. Other columns keep the base content.
                group.DataItem = BuildGroupDataItem(group)
            End If

            Dim pnl = New Ris12831LocCell(row)
            bdr.Child = pnl
        End If
    End Sub

    Private Function BuildGroupDataItem(gr As GroupRow) As cResLocale
        ' OfType skips any item that is not a cResLocale, so such items add nothing to the totals.
        Dim items = gr.GetDataItems.OfType(Of cResLocale)

        ' Level 1 groups are labelled by Zona and every other level by Edificio. The other name is
        ' left empty so the cell chooses the matching binding.
        If gr.Level = 1 Then
            Dim pr As New cResLocale With {
                .Zona = gr.Group.Name.ToString,
                .Edificio = ""
                }
            With pr
                ' Each field is summed over the group's items: two items with ValT 1.5 and 2.5
                ' give 4, and an empty group gives 0.
                .ValT = Convert.ToSingle(items.Sum(Function(s) s.ValT))
                .ValH = Convert.ToSingle(items.Sum(Function(s) s.ValH))
                .ValRH = Convert.ToSingle(items.Sum(Function(s) s.ValRH))
                .ValHL = Convert.ToSingle(items.Sum(Function(s) s.ValHL))
            End With

            Return pr
        Else
            Dim pr As New cResLocale With {
                .Edificio = gr.Group.Name.ToString,
                .Zona = ""
                }
            With pr
                .ValT = Convert.ToSingle(items.Sum(Function(s) s.ValT))
                .ValH = Convert.ToSingle(items.Sum(Function(s) s.ValH))
                .ValRH = Convert.ToSingle(items.Sum(Function(s) s.ValRH))
                .ValHL = Convert.ToSingle(items.Sum(Function(s) s.ValHL))
            End With

            Return pr
        End If

    End Function
End Class


Public MustInherit Class Ris12831LocaleCell
    Inherits System.Windows.Controls.StackPanel

    Sub New(ByVal row As Row)
        Dim locale = TryCast(row.DataItem, cResLocale)

        Me.Orientation = Orientation.Horizontal

        Dim tb As New System.Windows.Controls.TextBlock
        tb.VerticalAlignment = VerticalAlignment.Center
        tb.Margin = New Thickness(5, 0, 0, 0)
        Me.Children.Add(tb)

        ' Both checks run in turn. If Edificio and Zona were both set, the Zona binding would
        ' replace the Edificio one and the text would end up blue. A name of Nothing counts as ""
        ' and is skipped.
        If locale IsNot Nothing Then
            If locale.Edificio <> "" Then
                BindCellEdificio(row.DataItem)
                ' The whole row gets a white background, not only this cell.
                row.Background = Media.Brushes.White
                tb.Foreground = Media.Brushes.Black
                tb.FontWeight = Windows.FontWeights.Bold
            End If

            If locale.Zona <> "" Then
                BindCellZona(row.DataItem)
                row.Background = Media.Brushes.White
                tb.Foreground = Media.Brushes.Blue
                tb.FontWeight = Windows.FontWeights.Bold
            End If

        End If

    End Sub

    Public ReadOnly Property TextBlock() As System.Windows.Controls.TextBlock
        Get
            ' The last child is the single TextBlock added in the constructor.
            Return TryCast(Me.Children.Item(Me.Children.Count - 1), System.Windows.Controls.TextBlock)
        End Get
    End Property

    Public Overridable WriteOnly Property Row As Row
        Set(ByVal value As Row)

            ' Rebinds for a new row in the same order as the constructor, leaving colour and
            ' weight as they were.
            Dim locale = TryCast(value.DataItem, cResLocale)

            If locale IsNot Nothing Then
                If locale.Edificio <> "" Then BindCellEdificio(value.DataItem)
                If locale.Zona <> "" Then BindCellZona(value.DataItem)
            End If

        End Set
    End Property

    Private Sub BindCellEdificio(ByVal dataItem As Object)
        Dim bind As New System.Windows.Data.Binding("Edificio")
        bind.Source = dataItem
        Me.TextBlock.SetBinding(System.Windows.Controls.TextBlock.TextProperty, bind)
    End Sub

    Private Sub BindCellZona(ByVal dataItem As Object)
        Dim bind As New System.Windows.Data.Binding("Zona")
        bind.Source = dataItem
        Me.TextBlock.SetBinding(System.Windows.Controls.TextBlock.TextProperty, bind)
    End Sub

End Class

''' <summary>
''' Concrete subclass, so the MustInherit cell can be created by the factory.
''' </summary>
Public Class Ris12831LocCell
    Inherits Ris12831LocaleCell

    Public Sub New(ByVal row As Row)
        MyBase.New(row)
    End Sub
End Class
