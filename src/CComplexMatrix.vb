''' <summary>
''' Represents a 2x2 matrix of complex numbers whose four entries are CComplexNumber objects, each
''' set to a fresh zero value by the constructor. MultiplyMZ builds the product entry by entry with
''' CComplexNumber's MultiplyZ and AddZ. CopyMz returns a new matrix that shares the same entry
''' objects.
''' </summary>
Public Class CComplexMatrix

    Public z11 As CComplexNumber
    Public z12 As CComplexNumber
    Public z21 As CComplexNumber
    Public z22 As CComplexNumber

    Public Sub New()
        Class_Initialize()
    End Sub

    Private Sub Class_Initialize()
        z11 = New CComplexNumber
        z12 = New CComplexNumber
        z21 = New CComplexNumber
        z22 = New CComplexNumber
    End Sub

    Private Sub Class_Terminate()
        z11 = Nothing
        z12 = Nothing
        z21 = Nothing
        z22 = Nothing
    End Sub

    ''' <summary>
    ''' Returns M1 times M2 in that order, since the product is not commutative; for example, z11 =
    ''' M1.z11·M2.z11 + M1.z12·M2.z21. Neither operand is changed, and the instance it is called on
    ''' is not used.
    ''' </summary>
    Public Function MultiplyMZ(ByRef M1 As CComplexMatrix, ByRef M2 As CComplexMatrix) As CComplexMatrix

        MultiplyMZ = New CComplexMatrix
        Dim z As New CComplexNumber

        With z
            MultiplyMZ.z11 = .AddZ(.MultiplyZ(M1.z11, M2.z11), .MultiplyZ(M1.z12, M2.z21))
            MultiplyMZ.z12 = .AddZ(.MultiplyZ(M1.z11, M2.z12), .MultiplyZ(M1.z12, M2.z22))
            MultiplyMZ.z21 = .AddZ(.MultiplyZ(M1.z21, M2.z11), .MultiplyZ(M1.z22, M2.z21))
            MultiplyMZ.z22 = .AddZ(.MultiplyZ(M1.z21, M2.z12), .MultiplyZ(M1.z22, M2.z22))
        End With

        z = Nothing

    End Function

    ''' <summary>
    ''' Copies references only, so changing x or y on an entry of the copy also changes that entry
    ''' in the original.
    ''' </summary>
    Public Function CopyMz() As CComplexMatrix
        CopyMz = New CComplexMatrix
        CopyMz.z11 = z11
        CopyMz.z12 = z12
        CopyMz.z21 = z21
        CopyMz.z22 = z22
    End Function

End Class
