''' <summary>
''' Holds a complex number as a real part x and an imaginary part y. Its arithmetic methods do not
''' read or change the instance they are called on. Each one builds and returns a new object from
''' its two arguments, so any instance can serve as a calculator.
''' </summary>
Public Class CComplexNumber

    Public x As Double
    Public y As Double

    Public Sub AssignComplexNumber(ByVal x As Double, ByVal y As Double)
        Me.x = x
        Me.y = y
    End Sub

    Public Function ReturnComplexNumber(ByVal x As Double, ByVal y As Double) As CComplexNumber
        ReturnComplexNumber = New CComplexNumber
        ReturnComplexNumber.x = x
        ReturnComplexNumber.y = y
    End Function

    Public Function AddZ(ByRef z1 As CComplexNumber, ByRef z2 As CComplexNumber) As CComplexNumber
        AddZ = New CComplexNumber
        AddZ.x = z1.x + z2.x
        AddZ.y = z1.y + z2.y
    End Function

    Public Function SubtractZ(ByRef z1 As CComplexNumber, ByRef z2 As CComplexNumber) As CComplexNumber
        SubtractZ = New CComplexNumber
        SubtractZ.x = z1.x - z2.x
        SubtractZ.y = z1.y - z2.y
    End Function

    Public Function MultiplyZ(ByRef z1 As CComplexNumber, ByRef z2 As CComplexNumber) As CComplexNumber
        MultiplyZ = New CComplexNumber
        ' For example, (1+2i)(3+4i) gives x = 3−8 = −5 and y = 4+6 = 10.
        MultiplyZ.x = (z1.x * z2.x - z1.y * z2.y)
        MultiplyZ.y = (z1.x * z2.y + z2.x * z1.y)
    End Function

    Public Function DivideZ(ByRef z1 As CComplexNumber, ByRef z2 As CComplexNumber) As CComplexNumber
        DivideZ = New CComplexNumber
        ' A zero divisor shows a message box and then ends the whole program with End, so no value
        ' is returned.
        If z2.x = 0 And z2.y = 0 Then
            MsgBox("Division by zero error. [ComplexNumber Class]")
            End
        End If
        ' Multiplies by the conjugate of z2 and divides by |z2|²; for example, (1+2i)/(1+i) gives
        ' x = 3/2 = 1.5 and y = 1/2 = 0.5.
        DivideZ.x = (z1.x * z2.x + z1.y * z2.y) / ((z2.x ^ 2) + (z2.y ^ 2))
        DivideZ.y = (z2.x * z1.y - z1.x * z2.y) / ((z2.x ^ 2) + (z2.y ^ 2))
    End Function

End Class
