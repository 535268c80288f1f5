' Stand-in for the ComponentOne FlexGrid for WPF: CellRange, a block of cells by row and column index.
Namespace C1.WPF.FlexGrid

    Public Structure CellRange
        Private _r1, _c1, _r2, _c2 As Integer

        Public Sub New(row As Integer, column As Integer)
            Me.New(row, column, row, column)
        End Sub

        Public Sub New(row As Integer, column As Integer, row2 As Integer, column2 As Integer)
            _r1 = row : _c1 = column : _r2 = row2 : _c2 = column2
        End Sub

        Friend Shared ReadOnly Property Empty As CellRange
            Get
                Return New CellRange(-1, -1)
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return _r1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return _c1
            End Get
        End Property

        Public ReadOnly Property Row2 As Integer
            Get
                Return _r2
            End Get
        End Property

        Public ReadOnly Property Column2 As Integer
            Get
                Return _c2
            End Get
        End Property

        Public ReadOnly Property TopRow As Integer
            Get
                Return Math.Min(_r1, _r2)
            End Get
        End Property

        Public ReadOnly Property BottomRow As Integer
            Get
                Return Math.Max(_r1, _r2)
            End Get
        End Property

        Public ReadOnly Property LeftColumn As Integer
            Get
                Return Math.Min(_c1, _c2)
            End Get
        End Property

        Public ReadOnly Property RightColumn As Integer
            Get
                Return Math.Max(_c1, _c2)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _r1 > -1 AndAlso _c1 > -1 AndAlso _r2 > -1 AndAlso _c2 > -1
            End Get
        End Property

        ''' <summary>Each cell of the range as a single-cell range, row by row.</summary>
        Public ReadOnly Property Cells As IEnumerable(Of CellRange)
            Get
                Dim l As New List(Of CellRange)
                If IsValid Then
                    For r = TopRow To BottomRow
                        For c = LeftColumn To RightColumn
                            l.Add(New CellRange(r, c))
                        Next
                    Next
                End If
                Return l
            End Get
        End Property

        Public Function Contains(row As Integer, column As Integer) As Boolean
            Return IsValid AndAlso row >= TopRow AndAlso row <= BottomRow AndAlso column >= LeftColumn AndAlso column <= RightColumn
        End Function
    End Structure

End Namespace
