Option Compare Text

Imports C1.WPF.FlexGrid
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

''' <summary>
''' Draws grids built only of GroupRows (ucRisultZNC, ucRisultVMC) as a collapsible tree: column 0
''' of each group row gets the indentation, connectors and expand glyph of its Level, the same
''' drawing as RisVerificheCellFactory.
''' </summary>
Public Class TreeCellFactory
    Inherits RisVerificheCellFactory
End Class

''' <summary>
''' Tree of ucRisultIndicatori. Besides the tree, the Verifica column (3) holds "verde", "giallo"
''' or "rosso", shown as a dot of that colour instead of the word; any other text is kept.
''' </summary>
Public Class TreeVerifCellFactory
    Inherits TreeCellFactory

    Public Overrides Sub CreateCellContent(grid As C1FlexGrid, bdr As Border, rng As CellRange)
        MyBase.CreateCellContent(grid, bdr, rng)
        If rng.Column = 3 AndAlso TypeOf grid.Rows(rng.Row) Is GroupRow Then
            Dim tb As TextBlock = TryCast(bdr.Child, TextBlock)
            If tb Is Nothing Then Return
            Dim colore As Brush = Nothing
            Select Case tb.Text
                Case "verde"
                    colore = Brushes.Green
                Case "giallo"
                    colore = Brushes.Gold
                Case "rosso"
                    colore = Brushes.Red
            End Select
            If colore IsNot Nothing Then
                bdr.Child = New Ellipse() With {.Width = 14, .Height = 14, .Fill = colore,
                    .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
            End If
        End If
    End Sub
End Class
