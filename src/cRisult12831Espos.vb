' Renders the group header rows of a C1 FlexGrid whose items are cResEspos objects. The cell
' factory lets the base class build each cell first; then, for group rows only, it removes the
' border of top-level groups and replaces the cell's child. Column 0 gets a horizontal panel that
' shows the group's Esposizione text in bold, and every other column gets an empty TextBlock. The
' column-0 data is a cResEspos that the factory builds from the group name and stores on the group
' row, so the panel can bind to it the same way it binds to an ordinary data row.
Option Compare Text
Imports C1.WPF.FlexGrid
Imports C1.Silverlight
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class Risult12831EsposizioneCF
    Inherits CellFactory
    ''' <summary>
    ''' Shared zero thickness reused for every level-0 group cell; Thickness is a value type, so
    ''' each assignment copies it.
    ''' </summary>
    Private Shared _emptyThickness As New Thickness(0)

    Public Overrides Sub CreateCellContent(ByVal grid As C1.WPF.FlexGrid.C1FlexGrid, ByVal bdr As System.Windows.Controls.Border, ByVal range As CellRange)
        MyBase.CreateCellContent(grid, bdr, range)

        Dim row As Row = grid.Rows(range.Row)

        If TypeOf row Is GroupRow Then
            Dim gr As GroupRow = row
            ' Only the outermost groups lose their border; nested groups keep the border set by
            ' the base factory.
            If (gr).Level = 0 Then
                bdr.BorderThickness = _emptyThickness
            End If
            BindGroupRowCell(grid, bdr, range)
        End If
    End Sub

    Public Overrides Sub DisposeCell(ByVal grid As C1.WPF.FlexGrid.C1FlexGrid, ByVal cellType As CellType, ByVal cell As FrameworkElement)
        MyBase.DisposeCell(grid, cellType, cell)
    End Sub

    Private Sub BindGroupRowCell(ByVal grid As C1FlexGrid, ByVal bdr As Border, ByVal range As CellRange)
        Dim row As Row = grid.Rows(range.Row)
        Dim gr As GroupRow = TryCast(row, GroupRow)
        Select Case range.Column
            Case 0
                ' The item is created once per group row and kept on DataItem, so later redraws of
                ' the same row reuse it instead of rebuilding it.
                If gr.DataItem Is Nothing Then
                    gr.DataItem = BuildGroupDataItem(gr)
                End If
                Dim gc As New Ris12831EspCell(row)
                bdr.Child = gc

            ' Whatever the base factory put in the other columns of a group row is replaced by a
            ' blank TextBlock.
            Case Else
                Dim tb As New TextBlock
                tb.VerticalAlignment = Windows.VerticalAlignment.Center
                tb.Text = ""
                bdr.Child = tb
        End Select
    End Sub
    Private Function BuildGroupDataItem(ByVal gr As GroupRow) As cResEspos
        Dim rows As IEnumerable(Of cResEspos) = gr.GetDataItems().OfType(Of cResEspos)()
        Dim tmp As New cResEspos
        ' Only the group name is copied: a group named "A" yields an item whose Esposizione is
        ' "A", which the cell then shows in bold.
        tmp.Esposizione = gr.Group.Name.ToString

        Return tmp
    End Function
End Class

''' <summary>
''' Concrete subclass that only forwards the row, because the base cell is MustInherit.
''' </summary>
Public Class Ris12831EspCell
    Inherits Ris12831EsposizioneCell
    Public Sub New(ByVal row As Row)
        MyBase.New(row)
    End Sub

End Class


Public MustInherit Class Ris12831EsposizioneCell
    Inherits StackPanel

    ''' <summary>
    ''' Under VB string comparison, both Nothing and "" count as empty, so such an item leaves the
    ''' TextBlock blank and unstyled; otherwise Text is bound to Esposizione and drawn in black
    ''' bold.
    ''' </summary>
    Public Sub New(ByVal row As Row)
        Dim itm As cResEspos = TryCast(row.DataItem, cResEspos)
        Me.Orientation = Windows.Controls.Orientation.Horizontal
        Dim tb As New TextBlock
        tb.VerticalAlignment = Windows.VerticalAlignment.Center
        tb.Margin = New Thickness(5, 0, 0, 0)
        Me.Children.Add(tb)
        If itm IsNot Nothing Then
            If itm.Esposizione <> "" Then
                BindCellEspo(row.DataItem)
                tb.Foreground = Brushes.Black
                tb.FontWeight = FontWeights.Bold
            End If

        End If
    End Sub
    Public ReadOnly Property TextBlock() As TextBlock
        Get
            ' Assumes the TextBlock is the panel's last child; the result becomes Nothing if
            ' another element is appended after it.
            Return TryCast(Me.Children(Me.Children.Count - 1), TextBlock)
        End Get
    End Property
    ''' <summary>
    ''' Rebinds to the new row's item but leaves the font and colour as the constructor set them; an
    ''' empty item keeps the previous binding.
    ''' </summary>
    Public Overridable WriteOnly Property Row() As Row
        Set(ByVal value As Row)
            Dim itm As cResEspos = TryCast(value.DataItem, cResEspos)
            If itm IsNot Nothing Then
                If itm.Esposizione <> "" Then
                    BindCellEspo(value.DataItem)
                End If

            End If
        End Set
    End Property

    Private Sub BindCellEspo(ByVal dataItem As Object)
        Dim bnd As New Data.Binding("Esposizione")
        bnd.Source = dataItem
        Me.TextBlock.SetBinding(TextBlock.TextProperty, bnd)
    End Sub
End Class
