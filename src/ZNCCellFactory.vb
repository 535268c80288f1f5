' Draws group rows by zone and service. Column 0 shows a RisZNCCell bound to the group's Zona or
' Servizio text, which also colours the whole row, and other columns of group rows are left blank.
' When a group row has no data item, BuildGroupDataItem creates a cResZNC holding the group name,
' and RisServizioCell reads it to choose its binding and colours. Level-0 group rows also lose
' their cell borders.
Option Compare Text

Imports C1.WPF.FlexGrid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Public Class RisZNCCellFactory
    Inherits CellFactory
    Private Shared _emptyThickness As New Thickness(0)
    Public Overrides Sub CreateCellContent(grid As C1FlexGrid, bdr As System.Windows.Controls.Border, range As C1.WPF.FlexGrid.CellRange)
        MyBase.CreateCellContent(grid, bdr, range)
        ' If you are generating a GroupRow
        Dim r As C1.WPF.FlexGrid.Row = grid.Rows(range.Row)
        If TypeOf (r) Is C1.WPF.FlexGrid.GroupRow Then
            If TryCast(r, C1.WPF.FlexGrid.GroupRow).Level = 0 Then

                bdr.BorderThickness = _emptyThickness
            End If
            Me.BindGroupRowCell(grid, bdr, range)
        End If
    End Sub
    Private Sub BindGroupRowCell(grid As C1FlexGrid, bdr As Border, range As CellRange)

        Dim row As C1.WPF.FlexGrid.Row = grid.Rows(range.Row)
        Dim groupRow As C1.WPF.FlexGrid.GroupRow = TryCast(row, C1.WPF.FlexGrid.GroupRow)
        Dim cell As RisZNCCell


        If (range.Column = 0) Then
            If groupRow.DataItem Is Nothing Then
                ' Built only once per row. Later renders reuse the stored item, so it keeps the
                ' group name seen first.
                groupRow.DataItem = Me.BuildGroupDataItem(groupRow)
            End If
            'stesso datacontext
            cell = New RisZNCCell(row)

            bdr.Child = cell
        Else
            Dim txtBlock As TextBlock
            txtBlock = New TextBlock()
            txtBlock.VerticalAlignment = VerticalAlignment.Center
                txtBlock.Text = ""

                ' Replaces the base content, so group rows show nothing outside column 0.
                bdr.Child = txtBlock

        End If

    End Sub

    Private Function BuildGroupDataItem(gr As GroupRow) As cResZNC

        Dim dataItems = gr.GetDataItems().OfType(Of cResZNC)()

        Dim objZNC As cResZNC

        ' Level 1 groups are zones, and every other level, 0 included, is stored as a service.
        If gr.Level = 1 Then
            objZNC = New cResZNC With {.Zona = gr.Group.Name.ToString, .Servizio = ""}
        Else
            objZNC = New cResZNC With {.Servizio = gr.Group.Name.ToString, .Zona = ""}
        End If

        Return objZNC

    End Function

End Class
Public MustInherit Class RisServizioCell

    Inherits StackPanel

    Public Sub New(row As Row)
        Dim z As cResZNC = TryCast(row.DataItem, cResZNC)
        Me.Orientation = Orientation.Horizontal
        Dim txtBlock As TextBlock
        txtBlock = New TextBlock()
        txtBlock.VerticalAlignment = VerticalAlignment.Center
        txtBlock.Margin = New Thickness(5, 0, 0, 0)
        Me.Children.Add(txtBlock)

        ' If both fields are set, the zone branch runs last, so the white row with black text
        ' wins.
        If z Is Nothing = False Then
            'servizio
            If z.Servizio <> "" Then

                ' Option Compare Text and ToUpper make this case-insensitive: "riscaldamento"
                ' gives red, and any other service gives blue.
                If z.Servizio.ToUpper() = "RISCALDAMENTO" Then
                    row.Background = Brushes.Red
                Else
                    row.Background = Brushes.Blue

                End If
                Me.BindCellServizio(row.DataItem)
                txtBlock.Foreground = Brushes.White

            End If

            'Zona
            If z.Zona <> "" Then
                Me.BindCellZona(row.DataItem)
                row.Background = Brushes.White
                txtBlock.Foreground = Brushes.Black
            End If

        End If

    End Sub

    Public ReadOnly Property TextBlock() As TextBlock
        Get
            ' The one TextBlock the constructor adds is the last child.
            Return TryCast(Me.Children(Me.Children.Count - 1), TextBlock)
        End Get

    End Property
    Public Overridable WriteOnly Property Row() As Row
        Set(value As Row)
            ' Rebinds the text to a new row's item without changing the colours set by the
            ' constructor.
            Dim z As cResZNC = TryCast(value.DataItem, cResZNC)

            If z Is Nothing = False Then
                'servizio
                If z.Servizio <> "" Then
                    Me.BindCellServizio(value.DataItem)
                End If

                'Zona
                If z.Zona <> "" Then
                    Me.BindCellZona(value.DataItem)
                End If

            End If
        End Set

    End Property

    Private Sub BindCellServizio(dataItem As Object)
        ' An explicit Source makes the text show the item's Servizio value whatever the
        ' DataContext is. BindCellZona does the same for Zona.
        Dim b As New System.Windows.Data.Binding("Servizio")
        b.Source = dataItem
        Me.TextBlock.SetBinding(TextBlock.TextProperty, b)
    End Sub

    Private Sub BindCellZona(dataItem As Object)
        Dim b As New System.Windows.Data.Binding("Zona")
        b.Source = dataItem
        Me.TextBlock.SetBinding(TextBlock.TextProperty, b)
    End Sub

End Class
''' <summary>
''' Concrete form of RisServizioCell used by the factory, adding nothing.
''' </summary>
Public Class RisZNCCell

    Inherits RisServizioCell

    Public Sub New(row As Row)
        MyBase.New(row)

    End Sub

End Class
