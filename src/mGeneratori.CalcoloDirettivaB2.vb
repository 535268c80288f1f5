' Computes twelve monthly generator figures and monthly pump electricity from XML circuit data.
' CalcoloDirettivaB2 resets and refills the RGen arrays for losses, recovered losses, auxiliary
' energy and activation time. It reads RGen.TgnwPint and RGen.Tgnavg, which must already hold each
' month's water temperatures, and months with no output keep zeros.
' wAuxElCircuitoGeneratoreScambiatore finds the generator's circuit among the Circuito_Primario
' entries by its description and turns that circuit's pump power into monthly energy. Option
' Compare Text makes those description matches case-insensitive.
Option Compare Text

Partial Friend Module mGeneratori
    Private Sub CalcoloDirettivaB2(ByRef Datigen As mDatiCalcolo.DatiGeneratore, ByRef tTemperaturaAcqua As mDatiCalcolo.TpTemperatureAcqua, ByRef RGen As mDatiCalcolo.RisultatiGeneratori)
        Dim fiGnLPn, fiGnLPint, fiGnLPoCorr, tempGn, FcuPxInt, FcuPxOut As Double
        Dim FiPIntX(11), QgnAux(11), WgnAux(11), MaxQgnRl(11) As Double

        ' The output arrays are rebuilt with 12 zeroed slots, so a month skipped below keeps zeros
        ' rather than values from an earlier run.
        RGen.QgnEnvRl = Nothing
        RGen.Qgnrl = Nothing : RGen.TempoAttivazione = Nothing
        ReDim RGen.QgnEnvRl(11), RGen.Qgnrl(11), RGen.Qgnlt(11)
        ReDim RGen.TempoAttivazione(11)

        'calcolo rendimenti minimi (utile nel resto della routine)
        RGen.fiGnPx = Nothing
        ReDim RGen.fiGnPx(11)
        For mRiga As Integer = 0 To 11
            If Datigen.Qgnout(mRiga) > 0 Then
                ' Mean power over the month; a month with zero Tgn leaves fiGnPx at 0, which then
                ' falls into the lowest load band.
                If Datigen.Tgn(mRiga) > 0 Then RGen.fiGnPx(mRiga) = Datigen.Qgnout(mRiga) / Datigen.Tgn(mRiga)
                RGen.FcuPx(mRiga) = RGen.fiGnPx(mRiga) / Datigen.FignPn
                ' Test-point efficiency in percent, shifted linearly by the gap between the test
                ' water temperature and TgnwPint; the next step turns it into loss power, e.g. 90
                ' at FignPn 24 gives 10 / 90 * 24 = 2.667.
                tempGn = Datigen.EtaGnPn + Datigen.fCorPn * (Datigen.TgnTestPn - RGen.TgnwPint(mRiga))
                fiGnLPn = (100 - tempGn) / tempGn * Datigen.FignPn
                tempGn = Datigen.EtaGnPint + Datigen.fCorPint * (Datigen.TgnTestPint - RGen.TgnwPint(mRiga))
                fiGnLPint = (100 - tempGn) / tempGn * Datigen.FipInt
                fiGnLPoCorr = 0
                ' Standby loss scaled by the ratio of actual to test temperature rise, raised to
                ' 1.25; e.g. (60 - 20) / (50 - 20) = 1.333 gives a factor of about 1.433. No rise
                ' over ambient keeps it at 0.
                If RGen.Tgnavg(mRiga) - Datigen.TaGn(mRiga) > 0 Then fiGnLPoCorr = Datigen.fiGnLPo * ((RGen.Tgnavg(mRiga) - Datigen.TaGn(mRiga)) / (Datigen.TtestAvg - Datigen.TaTest)) ^ 1.25

                ' Piecewise linear loss: standby loss at zero load, fiGnLPint at intermediate load,
                ' fiGnLPn at nominal load. A mean power above FignPn leaves FiPIntX at 0.
                If RGen.fiGnPx(mRiga) >= 0 And RGen.fiGnPx(mRiga) < Datigen.FipInt Then
                    ' E.g. FipInt 10, fiGnPx 5, fiGnLPint 0.4, corrected standby 0.2: 5 / 10 * 0.2
                    ' + 0.2 = 0.3.
                    FiPIntX(mRiga) = RGen.fiGnPx(mRiga) / Datigen.FipInt * (fiGnLPint - fiGnLPoCorr) + fiGnLPoCorr
                ElseIf RGen.fiGnPx(mRiga) >= Datigen.FipInt And RGen.fiGnPx(mRiga) <= Datigen.FignPn Then
                    ' Equal nominal and intermediate power would divide by zero, so that case
                    ' takes the intermediate loss directly.
                    If (Datigen.FignPn - Datigen.FipInt) = 0 Then
                        FiPIntX(mRiga) = fiGnLPint
                    Else
                        FiPIntX(mRiga) = (RGen.fiGnPx(mRiga) - Datigen.FipInt) / (Datigen.FignPn - Datigen.FipInt) * (fiGnLPn - fiGnLPint) + fiGnLPint
                    End If
                End If

                RGen.Qgnlt(mRiga) = FiPIntX(mRiga) * Datigen.Tgn(mRiga)

                ' Auxiliary power is interpolated on load fraction with the same break points as
                ' the loss, taken relative to nominal power, so FcuPxOut is 1 for full load.
                FcuPxInt = Datigen.FipInt / Datigen.FignPn
                FcuPxOut = 1

                ' Load fractions at or above FcuPxInt, including any above 1, take the upper
                ' segment, which extrapolates past WgnAuxPn.
                If RGen.FcuPx(mRiga) >= 0 And RGen.FcuPx(mRiga) < FcuPxInt Then
                    If FcuPxInt = 0 Then
                        WgnAux(mRiga) = Datigen.WgnAuxPo
                    Else
                        WgnAux(mRiga) = Datigen.WgnAuxPo + RGen.FcuPx(mRiga) / FcuPxInt * (Datigen.WgnAuxPint - Datigen.WgnAuxPo)
                    End If
                Else
                    If FcuPxOut - FcuPxInt = 0 Then
                        WgnAux(mRiga) = Datigen.WgnAuxPint
                    Else
                        WgnAux(mRiga) = Datigen.WgnAuxPint + (RGen.FcuPx(mRiga) - FcuPxInt) * (Datigen.WgnAuxPn - Datigen.WgnAuxPint) / (FcuPxOut - FcuPxInt)
                    End If
                End If

                'calcolo carichi funzionamento apparecchio
                RGen.QgnAux(mRiga) = WgnAux(mRiga) * Datigen.Tgn(mRiga)
                ' A quarter of the auxiliary energy counts as recoverable, reduced by the Bgn
                ' share.
                RGen.QgnAuxRl(mRiga) = RGen.QgnAux(mRiga) * 0.25 * (1 - Datigen.Bgn)

                ' carichi persi ambiente invernale
                RGen.QgnEnvRl(mRiga) = fiGnLPoCorr * (1 - Datigen.Bgn) * Datigen.PgnEnv * Datigen.Tgn(mRiga)
                ' Recovered losses are environment losses plus recoverable auxiliary energy.
                MaxQgnRl(mRiga) = RGen.QgnEnvRl(mRiga) + RGen.QgnAuxRl(mRiga)

                RGen.Qgnrl(mRiga) = MaxQgnRl(mRiga)

                'calcolo fabbisogno aria caldaia + aux
                RGen.Qgnin(mRiga) = Datigen.Qgnout(mRiga) + RGen.Qgnlt(mRiga) - RGen.Qgnrl(mRiga)

                ' Activation hours are load fraction times hours in the month, e.g. 0.5 * 31 * 24
                ' = 372.
                RGen.TempoAttivazione(mRiga) = Math.Round(RGen.FcuPx(mRiga) * (GGMese(mRiga) * 24), 2)

            End If
        Next
    End Sub
    Private Sub wAuxElCircuitoGeneratoreScambiatore(ByVal xGeneratore As Chilkat.Xml, ByRef pQgnout() As Double, ByRef pTa() As Double, ByRef pQgnel() As Double)
        Dim i1, i As Integer
        Dim xDatiCircuito, xCircuitoPrim As Chilkat.Xml
        Dim tGenCircuito As String
        Dim Pel_kW, Pte, fc As Double
        pQgnel = Nothing
        ReDim pQgnel(11)
        ' Comparisons here and below ignore case because of Option Compare Text; '(assente)'
        ' leaves every month at zero.
        tGenCircuito = xGeneratore.FindChild("Circuito_Generazione").Content
        If Not tGenCircuito = Nothing Then
            If tGenCircuito = "(assente)" Then Exit Sub
            ' Circuits are searched two levels above the generator node, and every entry with a
            ' matching description is evaluated, so a later match can overwrite an earlier one's
            ' results.
            xCircuitoPrim = xGeneratore.GetParent.GetParent.FindChild("Circuito_Primario")
            For i1 = 0 To xCircuitoPrim.NumChildren - 1
                xDatiCircuito = xCircuitoPrim.GetChild(i1)
                If tGenCircuito = xDatiCircuito.FindChild("Descrizione").Content Then
                    Pel_kW = LoadNum(xDatiCircuito.FindChild("Ausiliari|Ad_Acqua|Potenza_Elettrica_Pompa").Content)
                    ' Thermal power is scaled by 1000 before it divides the output, while pump
                    ' power is used as read; a zero Pte leaves all months at zero.
                    Pte = LoadNum(xDatiCircuito.FindChild("Potenza_Termica").Content) * 1000
                    If Pte > 0 Then
                        For i = 0 To 11
                            ' Months with no active time are skipped and stay zero.
                            If pTa(i) > 0 Then
                                ' fc is the mean load fraction. E.g. 3600000 / 300 / 24000 = 0.5,
                                ' then 0.1 * 300 * 0.5 = 15.
                                fc = pQgnout(i) / pTa(i) / Pte
                                pQgnel(i) = Math.Round(Pel_kW * pTa(i) * fc, 0)
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub
End Module
