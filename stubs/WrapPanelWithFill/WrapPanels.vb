' Stand-in for the WrapPanelWithFill library: horizontal wrap panels that fill each line.
' WrapPanelWithFill: the last child of each line takes the rest of that line.
' WrapPanelFill: the rest of each line is shared evenly among that line's children.
Imports System.Windows
Imports System.Windows.Controls

Namespace WrapPanelWithFill

    Public Class WrapPanelWithFill
        Inherits Panel

        ''' <summary>True: the line's spare width goes to every child evenly; False: to the last child only.</summary>
        Protected Overridable ReadOnly Property FillEvenly As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Function MeasureOverride(availableSize As Size) As Size
            Dim lineW, lineH, totalW, totalH As Double
            For Each child As UIElement In InternalChildren
                child.Measure(New Size(availableSize.Width, Double.PositiveInfinity))
                Dim s = child.DesiredSize
                If lineW > 0 AndAlso lineW + s.Width > availableSize.Width Then
                    totalW = Math.Max(totalW, lineW) : totalH += lineH
                    lineW = 0 : lineH = 0
                End If
                lineW += s.Width : lineH = Math.Max(lineH, s.Height)
            Next
            totalW = Math.Max(totalW, lineW) : totalH += lineH
            If Not Double.IsInfinity(availableSize.Width) Then totalW = Math.Max(totalW, availableSize.Width)
            Return New Size(totalW, totalH)
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            Dim line As New List(Of UIElement)
            Dim lineW, y As Double
            For Each child As UIElement In InternalChildren
                If line.Count > 0 AndAlso lineW + child.DesiredSize.Width > finalSize.Width Then
                    y += ArrangeLine(line, lineW, y, finalSize.Width)
                    line.Clear() : lineW = 0
                End If
                line.Add(child) : lineW += child.DesiredSize.Width
            Next
            If line.Count > 0 Then ArrangeLine(line, lineW, y, finalSize.Width)
            Return finalSize
        End Function

        ' Places one line at height y and returns its height.
        Private Function ArrangeLine(line As List(Of UIElement), lineW As Double, y As Double, width As Double) As Double
            Dim spare = Math.Max(0, width - lineW)
            Dim h = line.Max(Function(c) c.DesiredSize.Height)
            Dim x As Double
            For i = 0 To line.Count - 1
                Dim w = line(i).DesiredSize.Width
                If FillEvenly Then
                    w += spare / line.Count
                ElseIf i = line.Count - 1 Then
                    w += spare
                End If
                line(i).Arrange(New Rect(x, y, w, h))
                x += w
            Next
            Return h
        End Function
    End Class

    Public Class WrapPanelFill
        Inherits WrapPanelWithFill

        Protected Overrides ReadOnly Property FillEvenly As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

End Namespace
