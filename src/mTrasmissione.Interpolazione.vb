Partial Module mTrasmissione

    ''' <summary>
    ''' Fills ArrayDest in place (index 0 is 1 January, at least 365 slots) from twelve values, each
    ''' set on the 15th of its month.
    ''' </summary>
    Public Sub cInterpolazione_GiorniAnno(ByVal ArrayDest() As Double, ByVal ArraySrc() As Double)
        ' --------------------------------------------------------------------------
        ' Effettua un'interpolazione lineare per creare i valori dei 365 gg dell'anno
        ' 12 Aprile 2012
        ' --------------------------------------------------------------------------
        ' Variabili in ingresso
        '   ArraySrc()  as double : Vettore dei 12 valori mensili
        ' Ritorna 
        '   ArrayDest() as double : Vettore dei 365 valori (1 per ogni giorno)
        '
        Dim vi() As Single
        Dim mese As Integer
        Dim subNumDay As Integer
        Dim day As Integer
        Dim I As Integer
        '
        day = 13    ' Il primo mese è di 31
        ' The first write lands on index 14, which is 15 January.
        For mese = 1 To 12
            ' Non-leap year: the twelve spans total 365 days, and month 13 rolls into next
            ' January.
            subNumDay = Math.Abs(DateDiff("d", DateSerial(2010, mese, 15), DateSerial(2010, mese + 1, 15)))
            ReDim vi(subNumDay - 1)
            vi(0) = ArraySrc(mese - 1)
            If mese <> 12 Then
                vi(subNumDay - 1) = ArraySrc(mese)
            Else
                vi(subNumDay - 1) = ArraySrc(0)
            End If
            '
            For I = 1 To subNumDay - 1
                vi(I) = vi(0) + (vi(subNumDay - 1) - vi(0)) / subNumDay * I
            Next
            day += 1
            ArrayDest(day) = ArraySrc(mese - 1)
            For I = 1 To subNumDay - 1
                day += 1
                Dim giorno As Integer = day
                ' Wrapping past 31 December writes indices 0 to 364 exactly once.
                If giorno > 364 Then giorno -= 365
                ArrayDest(giorno) = vi(I)
            Next
        Next
    End Sub
End Module
