Option Compare Text

''' <summary>
''' Shared numeric and array helpers of the calculation code. Monthly arrays hold 12 values,
''' index 0 = January.
''' </summary>
Module mFunctionCalc1

    ''' <summary>
    ''' Days of month mese, zero-based (0 = January … 11 = December). February is always 28 days,
    ''' as in GGMeseP; outside 0..11 the result is 0.
    ''' </summary>
    Public Function GGMese(ByVal mese As Integer) As Integer
        Return GGMeseP(mese + 1)
    End Function

    ''' <summary>
    ''' Sum of quanti elements of arr starting at index inizio. SumRange(a, 0, 12) sums a(0)..a(11).
    ''' </summary>
    Public Function SumRange(ByVal arr() As Double, ByVal inizio As Integer, ByVal quanti As Integer) As Double
        Dim somma As Double = 0
        For i As Integer = inizio To inizio + quanti - 1
            somma += arr(i)
        Next
        Return somma
    End Function

    ''' <summary>
    ''' Sum of every element of arr.
    ''' </summary>
    Public Function sumArray(ByVal arr() As Double) As Double
        Return SumRange(arr, 0, arr.Length)
    End Function

    ''' <summary>
    ''' codice padded on the left with zeros to lunghezza characters: AllineaCodice(7, 2) gives "07",
    ''' AllineaCodice(2015, 4) gives "2015". Longer text is returned whole.
    ''' </summary>
    Public Function AllineaCodice(ByVal codice As String, ByVal lunghezza As Integer) As String
        Return codice.PadLeft(lunghezza, "0"c)
    End Function

    ''' <summary>
    ''' valore truncated (toward zero) to decimali decimals: Trunc(2.349, 2) gives 2.34, Trunc(-2.349,
    ''' 2) gives -2.34. The cut is made on the decimal form of the value, so 2.3 stays 2.3.
    ''' </summary>
    Public Function Trunc(ByVal valore As Double, ByVal decimali As Integer) As Double
        If Double.IsNaN(valore) OrElse Double.IsInfinity(valore) Then Return valore
        Dim fattore As Decimal = CDec(10 ^ decimali)
        Return CDbl(Decimal.Truncate(CDec(valore) * fattore) / fattore)
    End Function

    ''' <summary>
    ''' Same as above for a Single, cut on its own 7-digit decimal form, so 2.3F stays 2.3.
    ''' </summary>
    Public Function Trunc(ByVal valore As Single, ByVal decimali As Integer) As Single
        If Single.IsNaN(valore) OrElse Single.IsInfinity(valore) Then Return valore
        Dim fattore As Decimal = CDec(10 ^ decimali)
        Return CSng(Decimal.Truncate(CDec(valore) * fattore) / fattore)
    End Function

    ''' <summary>
    ''' The largest of the values given. fMax(0, x) floors x at 0.
    ''' </summary>
    Public Function fMax(ByVal ParamArray valori() As Double) As Double
        Dim ris As Double = valori(0)
        For i As Integer = 1 To valori.Length - 1
            If valori(i) > ris Then ris = valori(i)
        Next
        Return ris
    End Function

    ''' <summary>
    ''' The smallest of the values given; with a single value, that value.
    ''' </summary>
    Public Function fMin(ByVal ParamArray valori() As Double) As Double
        Dim ris As Double = valori(0)
        For i As Integer = 1 To valori.Length - 1
            If valori(i) < ris Then ris = valori(i)
        Next
        Return ris
    End Function

    ''' <summary>
    ''' Writes valore into every element of arr, which must already be allocated.
    ''' </summary>
    Public Sub AssegnaCostanteAdArray(ByVal valore As Double, ByVal arr() As Single)
        For i As Integer = 0 To arr.Length - 1
            arr(i) = valore
        Next
    End Sub

    ''' <summary>
    ''' Copies the Double values of origine into the allocated Single array destinazione, element by
    ''' element, over the indexes both arrays hold.
    ''' </summary>
    Public Sub fCopyArray(ByVal origine() As Double, ByVal destinazione() As Single)
        For i As Integer = 0 To Math.Min(origine.Length, destinazione.Length) - 1
            destinazione(i) = origine(i)
        Next
    End Sub

End Module
