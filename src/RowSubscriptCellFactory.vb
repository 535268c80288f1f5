' Cell factory that turns the first <sub>…</sub> pair in text cells of the first three columns
' into subscript. After the base factory fills the cell, the tags are stripped and the inner text
' gets subscript baseline alignment.
Imports C1.WPF.FlexGrid
Imports System.Windows.Documents
Imports System.Text.RegularExpressions
Imports System.Windows.Controls

Public Class RowSubscriptCellFactory
    Inherits CellFactory

    Private _regex As New Regex("<sub>(.*?)</sub>", RegexOptions.Compiled)
    Public Overrides Sub CreateCellContent(ByVal grid As C1FlexGrid, ByVal bdr As System.Windows.Controls.Border, ByVal rng As CellRange)
        MyBase.CreateCellContent(grid, bdr, rng)
        If rng.Column = 0 Or rng.Column = 1 Or rng.Column = 2 Then

            Dim txt = TryCast(bdr.Child, TextBlock)
            If (txt IsNot Nothing) Then
                If _regex.IsMatch(txt.Text) Then
                    Dim match = _regex.Match(txt.Text)
                    Dim start = match.Index
                    ' Replace strips every copy of the matched text, but only the first match's
                    ' span is subscripted.
                    txt.Text = txt.Text.Replace(match.Value, match.Groups(1).Value)
                    ' Offsets also count the opening of the Run that setting Text creates, which
                    ' is why 1 is added. For "m<sub>2</sub>", start is 1 and the range covers just
                    ' the "2".
                    Dim tp1 = txt.ContentStart.GetPositionAtOffset(start + 1)
                    Dim tp2 = txt.ContentStart.GetPositionAtOffset(start + 1 + match.Groups(1).Length)
                    'Create a TextRange around the portion of the text.
                    Dim tr As New TextRange(tp1, tp2)
                    tr.ApplyPropertyValue(Inline.BaselineAlignmentProperty, BaselineAlignment.Subscript)
                End If
            End If


        End If
    End Sub
End Class
