' Stand-in for the ComponentOne FlexGrid for WPF: the arguments of the grid's selection and editing events.
Imports System.ComponentModel

Namespace C1.WPF.FlexGrid

    Public Class CellRangeEventArgs
        Inherits CancelEventArgs

        Private ReadOnly _range As CellRange

        Friend Sub New(rng As CellRange)
            _range = rng
        End Sub

        Public ReadOnly Property Row As Integer
            Get
                Return _range.Row
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return _range.Column
            End Get
        End Property
    End Class

    Public Class CellEditEventArgs
        Inherits CellRangeEventArgs

        Private ReadOnly _editor As FrameworkElement

        Friend Sub New(rng As CellRange, editor As FrameworkElement)
            MyBase.New(rng)
            _editor = editor
        End Sub

        ''' <summary>The element that hosts the editor (a Border whose Child is the editing control).</summary>
        Public ReadOnly Property Editor As FrameworkElement
            Get
                Return _editor
            End Get
        End Property
    End Class

End Namespace

Namespace C1.WPF.FlexGrid

    ''' <summary>What lies under a point of the grid (C1FlexGrid.HitTest).</summary>
    Public Class HitTestInfo
        Private ReadOnly _row As Integer

        Friend Sub New(row As Integer)
            _row = row
        End Sub

        Public ReadOnly Property Row As Integer
            Get
                Return _row
            End Get
        End Property
    End Class

End Namespace
