Option Compare Text

Partial Module mProceduraAnalitica

    ''' <summary>
    ''' Recupero di condensazione dei generatori a condensazione (metodo analitico), in punti
    ''' percentuali della potenza al focolare da togliere alle perdite al camino, per il mese dato:
    ''' a potenza nominale (ritorno TempRitornoAcquaPn, ΔT fumi-acqua DtWfl, O2 O2flDry), a potenza
    ''' minima (TempRitornoAcquaPmin, DtWflMin, O2flDryMin) e intermedia (ritorno
    ''' TempRitornoAcquaPint, ΔT e O2 interpolati tra i due punti alla potenza media tra fiCnMin e
    ''' FiCn). Vapore condensato = vapore di combustione + umidità dell'aria comburente - vapore
    ''' dei fumi alla loro temperatura; calore latente riferito al potere calorifico inferiore Hi
    ''' (kWh per unità di combustibile, come i volumi stechiometrici).
    ''' </summary>
    Private Sub calcolaFattoreRecupero(ByVal mese As Integer, ByVal FiCn As Double, ByVal fiCnMin As Double, ByVal tipoGeneratore As Integer,
                                       ByVal TempRitornoAcquaPmin() As Double, ByVal TempRitornoAcquaPn() As Double, ByVal TempRitornoAcquaPint() As Double,
                                       ByVal DtWfl As Double, ByVal O2flDry As Double, ByVal DtWflMin As Double, ByVal O2flDryMin As Double,
                                       ByVal VflStDry As Double, ByVal MH2OSt As Double, ByVal VairStDry As Double, ByVal TaGn() As Double,
                                       ByVal Humair As Double, ByVal Humfl As Double, ByVal Hi As Double,
                                       ByVal recuperoPn() As Double, ByVal recuperoPmin() As Double, ByVal recuperoPint() As Double)
        Dim Ta As Double = 0
        If TaGn IsNot Nothing Then Ta = TaGn(mese)

        recuperoPn(mese) = recuperoCondensazione(TempRitornoAcquaPn(mese) + DtWfl, O2flDry, VflStDry, MH2OSt, VairStDry, Ta, Humair, Humfl, Hi)

        If tipoGeneratore = 0 Then
            ' generatore monostadio: un solo punto di funzionamento
            recuperoPmin(mese) = recuperoPn(mese)
            recuperoPint(mese) = recuperoPn(mese)
        Else
            recuperoPmin(mese) = recuperoCondensazione(TempRitornoAcquaPmin(mese) + DtWflMin, O2flDryMin, VflStDry, MH2OSt, VairStDry, Ta, Humair, Humfl, Hi)
            Dim frazione As Double = 1
            If FiCn > fiCnMin Then frazione = ((FiCn + fiCnMin) / 2 - fiCnMin) / (FiCn - fiCnMin)
            Dim DtInt As Double = DtWflMin + (DtWfl - DtWflMin) * frazione
            Dim O2Int As Double = O2flDryMin + (O2flDry - O2flDryMin) * frazione
            recuperoPint(mese) = recuperoCondensazione(TempRitornoAcquaPint(mese) + DtInt, O2Int, VflStDry, MH2OSt, VairStDry, Ta, Humair, Humfl, Hi)
        End If
    End Sub

    ''' <summary>
    ''' Calore latente recuperato [% di Hi] con fumi alla temperatura Tfl e tenore di ossigeno O2
    ''' sui fumi secchi; aria comburente a Ta con umidità relativa Humair, fumi in uscita con
    ''' umidità relativa Humfl (in % o in frazione).
    ''' </summary>
    Private Function recuperoCondensazione(ByVal Tfl As Double, ByVal O2 As Double, ByVal VflStDry As Double, ByVal MH2OSt As Double,
                                           ByVal VairStDry As Double, ByVal Ta As Double, ByVal Humair As Double, ByVal Humfl As Double, ByVal Hi As Double) As Double
        Const O2Aria As Double = 20.94
        If Hi <= 0 OrElse VflStDry <= 0 OrElse O2 < 0 OrElse O2 >= O2Aria Then Return 0
        Dim Vfl As Double = VflStDry * O2Aria / (O2Aria - O2)
        Dim Vair As Double = VairStDry + (Vfl - VflStDry)
        Dim mCondensa As Double = MH2OSt + Vair * umiditaAssoluta(Ta, Humair) - Vfl * umiditaAssoluta(Tfl, Humfl)
        If mCondensa <= 0 Then Return 0
        ' calore di condensazione alla temperatura dei fumi [kWh/kg]
        Dim r As Double = (2501 - 2.361 * Tfl) / 3600
        Return Math.Round(mCondensa * r / Hi * 100, 4)
    End Function

    ''' <summary>
    ''' Vapore d'acqua per m³ normale di gas secco [kg/m³] a temperatura T [°C] e umidità relativa
    ''' UR, con la pressione di saturazione di Magnus a pressione atmosferica.
    ''' </summary>
    Private Function umiditaAssoluta(ByVal T As Double, ByVal UR As Double) As Double
        Const pAtm As Double = 101325
        Dim phi As Double = If(UR > 1, UR / 100, UR)
        Dim pv As Double = phi * 610.94 * Math.Exp(17.625 * T / (T + 243.04))
        If pv >= pAtm Then pv = pAtm * 0.999
        Return pv / (pAtm - pv) * 18.015 / 22.414
    End Function

End Module
