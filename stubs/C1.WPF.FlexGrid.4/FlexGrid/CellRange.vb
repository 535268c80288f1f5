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

        Public Property Row As Integer
            Get
                Return _r1
            End Get
            Set(value As Integer)
                _r1 = value
            End Set
        End Property

        Public Property Column As Integer
            Get
                Return _c1
            End Get
            Set(value As Integer)
                _c1 = value
            End Set
        End Property

        Public Property Row2 As Integer
            Get
                Return _r2
            End Get
            Set(value As Integer)
                _r2 = value
            End Set
        End Property

        Public Property Column2 As Integer
            Get
                Return _c2
            End Get
            Set(value As Integer)
                _c2 = value
            End Set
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

        Public Overrides Function ToString() As String
            Return String.Format("({0},{1})-({2},{3})", _r1, _c1, _r2, _c2)
        End Function
    End Structure

End Namespace
