Option Compare Text

Imports System.Globalization

''' <summary>
''' Evaluates the formula a user types in a numeric field (areas, lengths): numbers joined by
''' + - * / with parentheses and unary signs, for example "2,5*(3+1.2)-0,4". Both "." and ","
''' are read as the decimal mark, since the callers turn either into separatoreDecimale first;
''' spaces are ignored. A blank or malformed formula, or a division by zero, gives 0, which the
''' callers' checks reject.
''' </summary>
Public Class clsParse

    Private _testo As String
    Private _pos As Integer

    Public Function ParseExpression(ByVal formula As String) As Double
        _testo = If(formula, "").Replace(" ", "")
        _pos = 0
        If _testo = "" Then Return 0
        Try
            Dim valore As Double = Espressione()
            ' Anything left over, such as "2)3" or "4x", makes the whole formula invalid.
            If _pos < _testo.Length Then Return 0
            ' A division by zero is as unusable as a malformed formula.
            If Double.IsInfinity(valore) OrElse Double.IsNaN(valore) Then Return 0
            Return valore
        Catch ex As FormatException
            Return 0
        End Try
    End Function

    ' espressione := termine { ("+" | "-") termine }
    Private Function Espressione() As Double
        Dim valore As Double = Termine()
        Do While _pos < _testo.Length AndAlso (_testo(_pos) = "+"c OrElse _testo(_pos) = "-"c)
            Dim op As Char = _testo(_pos)
            _pos += 1
            If op = "+"c Then valore += Termine() Else valore -= Termine()
        Loop
        Return valore
    End Function

    ' termine := fattore { ("*" | "/") fattore }
    Private Function Termine() As Double
        Dim valore As Double = Fattore()
        Do While _pos < _testo.Length AndAlso (_testo(_pos) = "*"c OrElse _testo(_pos) = "/"c)
            Dim op As Char = _testo(_pos)
            _pos += 1
            If op = "*"c Then valore *= Fattore() Else valore /= Fattore()
        Loop
        Return valore
    End Function

    ' fattore := ("+" | "-") fattore | "(" espressione ")" | numero
    Private Function Fattore() As Double
        If _pos >= _testo.Length Then Throw New FormatException()
        Select Case _testo(_pos)
            Case "+"c
                _pos += 1
                Return Fattore()
            Case "-"c
                _pos += 1
                Return -Fattore()
            Case "("c
                _pos += 1
                Dim valore As Double = Espressione()
                If _pos >= _testo.Length OrElse _testo(_pos) <> ")"c Then Throw New FormatException()
                _pos += 1
                Return valore
        End Select
        Return Numero()
    End Function

    ' numero := cifre [ ("." | ",") cifre ]
    Private Function Numero() As Double
        Dim inizio As Integer = _pos
        Dim virgola As Boolean = False
        Do While _pos < _testo.Length
            Dim c As Char = _testo(_pos)
            If Char.IsDigit(c) Then
                _pos += 1
            ElseIf (c = "."c OrElse c = ","c) AndAlso Not virgola Then
                virgola = True
                _pos += 1
            Else
                Exit Do
            End If
        Loop
        Dim cifre As String = _testo.Substring(inizio, _pos - inizio).Replace(",", ".")
        If cifre = "" OrElse cifre = "." Then Throw New FormatException()
        Return Double.Parse(cifre, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
    End Function

End Class
