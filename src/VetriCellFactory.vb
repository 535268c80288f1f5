' After the base factory styles a data cell, hides its inner Grid in column 3 or column 5 when the
' row's cVetro item marks the code or the gas field as "Hidden".
Option Compare Text

Imports C1.WPF.FlexGrid
Imports System.Windows
Imports System.Windows.Controls

Public Class VetriCellFactory
    Inherits C1.WPF.FlexGrid.CellFactory
    Public Sub New()
    End Sub

    Public Overrides Sub CreateCellContent(grid As C1.WPF.FlexGrid.C1FlexGrid, bdr As Border, range As C1.WPF.FlexGrid.CellRange)
        MyBase.CreateCellContent(grid, bdr, range)
        Dim r As C1.WPF.FlexGrid.Row = grid.Rows(range.Row)

    End Sub

    Public Overrides Sub ApplyCellStyles(grid As C1FlexGrid, cellType As CellType, rng As C1.WPF.FlexGrid.CellRange, bdr As Border)
        MyBase.ApplyCellStyles(grid, cellType, rng, bdr)

        ' Only a Border whose child is exactly a Grid is touched. Visibility.Hidden keeps the
        ' cell's space, and Option Compare Text makes the "Hidden" test case-insensitive.
        If cellType = CellType.Cell AndAlso bdr.Child.GetType Is GetType(Grid) AndAlso TypeOf (grid.Rows(rng.Row).DataItem) Is cVetro = True Then
            Dim cg As cVetro = TryCast(grid.Rows(rng.Row).DataItem, cVetro)
            If cg.CodVisible = "Hidden" AndAlso rng.Column = 3 Then
                DirectCast(bdr.Child, Grid).Visibility = Visibility.Hidden
            End If

            If cg.GasVisible = "Hidden" AndAlso rng.Column = 5 Then
                DirectCast(bdr.Child, Grid).Visibility = Visibility.Hidden
            End If
        End If

    End Sub

End Class
