' Computes moisture checks for opaque building elements: the minimum inside-surface temperature
' factor, for a single design condition or for each of twelve months, and the condensation and
' evaporation between the layers of a wall. The two fRsi functions derive an interior vapour
' pressure, turn it into a limiting surface temperature by inverting Psat, and copy the results
' into a VTISuperficialeOut. Interstiziale builds a list of layer positions from the material
' strings, places temperatures by cumulative resistance and vapour pressures by cumulative sd,
' then accumulates condensed mass month by month and writes pipe-separated strings to
' VTIInterstizialeOut. Option Compare Text makes the "True" test in ControllaIna case-insensitive.
Option Compare Text

Public Class UNI13788

    ''' <summary>
    ''' One position of the assembly: r is taken from cza when it is positive, otherwise from d /
    ''' condTa, and sd is d * Mu, or 0.01 for an air gap; the two surface positions carry only r.
    ''' </summary>
    Private Structure MatInfo
        Public codice As String '1
        Public desc As String '2
        Public d As Single      '3
        Public cza As Single      '3
        Public condTa As Single '4
        Public r As Single      '5
        Public Mu As Double
        Public sd As Double
    End Structure

#Region "----STRUTTURE OPACHE------------------------------------------------------"

    ''' <summary>
    ''' Single-condition variant: only index 0 of each 12-element output array is filled, the rest
    ''' stay zero, and MeseCritico is always 1.
    ''' </summary>
    Friend Function fRsiStruttureLeggere(ByVal iVTI As m_UNI13788.VTIin, ByRef iVTISup As m_UNI13788.VTISuperficialeOut) As Boolean

        '-------------------------------------------------------------------
        'calcolo pressione parziale interna
        '-------------------------------------------------------------------

        Dim PpSatI_TeMin As Single

        Dim bTemp(0 To 1) As Single
        Dim b(0 To 1) As Single
        Dim Pi As Single
        Dim RicambioCostante As Single
        Dim RicambioVariabile As Single
        Dim tsimin As Single
        Dim fRsi As Single
        Dim dp As Single
        Dim produzioneVapore As Single
        Dim ricambioVariabilePar As Single

        ' Outside vapour pressure at the minimum mean external temperature, rounded to whole
        ' pascals; at 0 °C this gives Psat(0) * 0.95 = 579.975, stored as 580.
        PpSatI_TeMin = Math.Round(Psat(iVTI.MediaTEstMin) * 0.95, 0)

        ' The interior temperature is fixed at 20 here; cases 2 to 4 and the fRsi denominator
        ' below all read this value.
        iVTI.TempAmbiente = 20

        Select Case iVTI.tipoCalcoloUmiditaInterna

            'legge uni 6946:99
            Case 1

                ' bTemp holds the two temperature abscissas, 0 and 20, paired with the b values
                ' that DeterminaB fills for the humidity class; the interpolated pressure excess
                ' at MediaTEstMin is rounded to whole pascals.
                bTemp(0) = 0 : bTemp(1) = 20

                Call m_UNI13788.DeterminaB(iVTI.ClasseUmidita, b)
                dp = Math.Round(mFunction.InterpLineare(bTemp, b, 1, iVTI.MediaTEstMin), 0)
                Pi = PpSatI_TeMin + dp * 1.1
                RicambioVariabile = 0

            Case 2

                ' Fix truncates toward zero, so the fractional pascals are dropped rather than
                ' rounded.
                Pi = Fix(PrSat(iVTI.TempAmbiente) * (iVTI.UmiditaRelativa + 0.05))
                RicambioVariabile = 0

            Case 3

                ' If the total air change is not positive, produzioneVapore stays 0, so dp is 0
                ' and Pi equals the outside pressure.
                RicambioCostante = iVTI.RicambioCostante * iVTI.VolumeAmbiente
                If RicambioCostante > 0 Then produzioneVapore = iVTI.ProduzioneVapore / RicambioCostante
                ' The moisture per unit volume is scaled by 462 and by the mean absolute
                ' temperature of inside and outside; with 20 °C and 0 °C that mean is (293.15 +
                ' 273.15) / 2 = 283.15.
                dp = Math.Round(produzioneVapore * 462 * ((273.15 + iVTI.TempAmbiente) + (273.15 + iVTI.MediaTEstMin)) / 2, 0)
                Pi = PpSatI_TeMin + dp
                RicambioVariabile = iVTI.RicambioCostante

            Case 4

                ' The air-change rate varies linearly with the external temperature, P1 + P2 * Te,
                ' before being multiplied by the volume; a non-positive result leaves dp at 0, as
                ' in case 3.
                ricambioVariabilePar = (iVTI.RicambioVariabileP1 + iVTI.RicambioVariabileP2 * iVTI.MediaTEstMin) * iVTI.VolumeAmbiente
                If ricambioVariabilePar > 0 Then produzioneVapore = iVTI.ProduzioneVapore / ricambioVariabilePar
                dp = Math.Round(produzioneVapore * 462 * ((273.15 + iVTI.TempAmbiente) + (273.15 + iVTI.MediaTEstMin)) / 2, 0)
                Pi = PpSatI_TeMin + dp
                RicambioVariabile = Math.Round(iVTI.RicambioVariabileP1 + iVTI.RicambioVariabileP2 * iVTI.MediaTEstMin, 2)

            Case Else

                ' A pressure supplied directly is used as is; dp stays 0 in this branch.
                Pi = iVTI.PI(1)

        End Select

        'legge uni 13788
        '-------------------------------------------------------------------
        'calcolo temperatura di rugiada interna
        '-------------------------------------------------------------------
        If Pi > 0 Then
            ' Inverts Psat to a dew point; the 610.5 threshold is Psat(0), so the branch matches
            ' the water or ice branch Psat used.
            If Pi >= 610.5 Then
                '---------------------------------------------------------------
                'uso se T>0°C
                tsimin = Math.Round((237.3 * Math.Log(Pi / 610.5)) / (17.269 - Math.Log(Pi / 610.5)), 2)
                '---------------------------------------------------------------

            Else
                '---------------------------------------------------------------
                'uso se T<0°C
                tsimin = Math.Round((265.5 * Math.Log(Pi / 610.5)) / (21.875 - Math.Log(Pi / 610.5)), 2)
                '---------------------------------------------------------------
            End If
        End If

        ' The factor is (dew point - Te) / (Ti - Te): a dew point of 12 with Te 0 and Ti 20 gives
        ' 0.6. If Pi is not positive, tsimin stays 0.
        fRsi = 0
        If iVTI.TempAmbiente - iVTI.MediaTEstMin <> 0 Then fRsi = Math.Round((tsimin - iVTI.MediaTEstMin) / (iVTI.TempAmbiente - iVTI.MediaTEstMin), 3)

        '-------------------------------------------------------------------
        'passaggio dati al contenitore VTISup
        '-------------------------------------------------------------------
        ReDim iVTISup.Te(0 To 11) : ReDim iVTISup.pe(0 To 11) : ReDim iVTISup.n(0 To 11) : ReDim iVTISup.dp(0 To 11)
        ReDim iVTISup.pi(0 To 11) : ReDim iVTISup.Psattsi(0 To 11) : ReDim iVTISup.tsimin(0 To 11) : ReDim iVTISup.TI(0 To 11)
        ReDim iVTISup.Frsi(0 To 11) : ReDim iVTISup.Tsi(0 To 11)

        iVTISup.Te(0) = iVTI.MediaTEstMin
        iVTISup.pe(0) = PpSatI_TeMin
        iVTISup.n(0) = RicambioVariabile
        iVTISup.dp(0) = dp
        iVTISup.pi(0) = Pi

        iVTISup.Psattsi(0) = Pi
        iVTISup.tsimin(0) = tsimin
        iVTISup.TI(0) = iVTI.TempAmbiente
        iVTISup.Frsi(0) = fRsi
        iVTISup.fRsiMax = fRsi
        ' Tsi uses the fRsiL already held in iVTISup, not the fRsi just computed.
        iVTISup.Tsi(0) = iVTISup.fRsiL * (iVTISup.TI(0) - iVTISup.Te(0)) + iVTISup.Te(0)

        iVTISup.MeseCritico = 1

        Return True

    End Function

    ''' <summary>
    ''' Monthly variant over indices 0 to 11; it returns the largest monthly factor in fRsiMax and
    ''' its month index in MeseCritico.
    ''' </summary>
    Friend Function fRsiStrutture(ByRef iVTI As m_UNI13788.VTIin, ByRef iVTISup As m_UNI13788.VTISuperficialeOut) As Boolean

        Dim Tp(0 To 11) As Single
        Dim Psattsi(0 To 11) As Single
        Dim UmiditaMax As Single
        Dim m As Integer
        Dim dp(0 To 11) As Single, n(0 To 11) As Single
        Dim Fin(0 To 11) As Single

        ' The loops below read iVTI.Te, pe, TI and pi and the local dp and n arrays after this
        ' call, so it has to run first.
        Call m_UNI13788.CalcUmiditaInterna(iVTI, iVTI.Te, iVTI.pe, iVTI.TI, iVTI.pi, dp, n)

        ' The maximum surface humidity is a percentage, so 80 becomes 0.8.
        UmiditaMax = iVTI.UmiditaMax / 100

        For m = 0 To 11

            If UmiditaMax > 0 Then
                ' The saturation pressure the surface must reach so that the surface humidity
                ' stays within the maximum: pi 1168 with 0.8 gives 1460. A zero maximum leaves it
                ' 0, and Tp then becomes 0.
                Psattsi(m) = Math.Round(iVTI.pi(m) / UmiditaMax, 0)
            Else
                Psattsi(m) = 0
            End If

            'legge uni-en 15026
            '---------------------------------------------------------------
            'calcolo temperatura superficie interna minima a.t.
            '---------------------------------------------------------------
            If Psattsi(m) > 0 Then

                ' The same inversion of Psat as in fRsiStruttureLeggere: 1460 Pa gives ln(2.3915)
                ' = 0.8719 and 237.3 * 0.8719 / (17.269 - 0.8719), about 12.62 °C.
                If Psattsi(m) >= 610.5 Then
                    '---------------------------------------------------------------
                    'uso se T>0°C
                    Tp(m) = Math.Round((237.3 * Math.Log(Psattsi(m) / 610.5)) / (17.269 - Math.Log(Psattsi(m) / 610.5)), 2)
                    '---------------------------------------------------------------

                Else
                    '---------------------------------------------------------------
                    'uso se T<0°C
                    Tp(m) = Math.Round((265.5 * Math.Log(Psattsi(m) / 610.5)) / (21.875 - Math.Log(Psattsi(m) / 610.5)), 2)
                    '---------------------------------------------------------------
                End If

            Else

                Tp(m) = 0

            End If

        Next

        For m = 0 To 11

            'calcolo fRsi
            '---------------------------------------------------------------
            Fin(m) = 0

            ' When inside and outside temperatures are equal, the factor is left at 0 instead of
            ' dividing by zero.
            If iVTI.TI(m) - iVTI.Te(m) <> 0 Then
                Fin(m) = Math.Round((Tp(m) - iVTI.Te(m)) / (iVTI.TI(m) - iVTI.Te(m)), 3)

                'ipotizzo che non si creino pressioni superiori a quella esterna durante i periodi non abitati
                If m > iVTI.MeseSpegnimento And m < iVTI.MeseAccensione Then
                    If Fin(m) > 1 Then Fin(m) = 0
                End If

            End If

        Next

        'passaggio dati al contenitore VTISup
        '---------------------------------------------------------------
        ReDim iVTISup.Te(0 To 11) : ReDim iVTISup.pe(0 To 11) : ReDim iVTISup.n(0 To 11) : ReDim iVTISup.dp(0 To 11)
        ReDim iVTISup.pi(0 To 11) : ReDim iVTISup.Psattsi(0 To 11) : ReDim iVTISup.tsimin(0 To 11) : ReDim iVTISup.TI(0 To 11)
        ReDim iVTISup.Tsi(0 To 11) : ReDim iVTISup.Frsi(0 To 11)
        ' Reset before the search, so if no month has a positive factor, fRsiMax stays 0 and
        ' MeseCritico stays 0.
        iVTISup.fRsiMax = 0 : iVTISup.MeseCritico = 0

        For m = 0 To 11
            iVTISup.Te(m) = iVTI.Te(m)
            iVTISup.pe(m) = iVTI.pe(m)
            iVTISup.n(m) = n(m)
            iVTISup.dp(m) = dp(m)
            iVTISup.pi(m) = iVTI.pi(m)
            iVTISup.Psattsi(m) = Psattsi(m)
            iVTISup.tsimin(m) = Tp(m)
            iVTISup.TI(m) = iVTI.TI(m)

            iVTISup.Frsi(m) = Fin(m)
            iVTISup.Tsi(m) = iVTISup.fRsiL * (iVTISup.TI(m) - iVTISup.Te(m)) + iVTISup.Te(m)

            ' In this single-line If, both assignments depend on the test; the strict > keeps the
            ' earliest month among equal maxima.
            If Fin(m) > iVTISup.fRsiMax Then iVTISup.fRsiMax = Fin(m) : iVTISup.MeseCritico = m

        Next

        Return True

    End Function

    ''' <summary>
    ''' Each item of wc is a string whose fields are separated by newlines: code, description, d,
    ''' Mu, cza, condTa. Returns False for an empty collection or for a material with zero Mu or
    ''' zero sd, after showing a message.
    ''' </summary>
    Friend Function Interstiziale(ByRef iVTI As m_UNI13788.VTIin, ByRef wc As Collection, ByRef oVTI As m_UNI13788.VTIInterstizialeOut) As Boolean

        Dim somma3 As Single, idx5 As Integer, ste As Single
        Dim pAepi As Single, pAepiNumeratore As Single
        Dim Ma() As Double
        Dim b As Integer, sdc As Single
        Dim sTeorica As Single, sdeEst As Double, sdeInt As Double

        Dim sdt As Double, spessoreTot As Single
        Dim DeltapAE As Single
        Dim deltaP As Single
        Dim stringaPs As String, stringaGc As String, stringaCondensa As String, stringaPit As String, stringaPev As String
        Dim InStrato As String

        Dim wcMat As UNI13788.MatInfo()
        Dim matInfo As Object

        Dim si1 As Integer, p As Integer, c1 As Integer, mc1 As Integer, mc As Integer, mcx As Integer, mese As Integer

        ' wcMat has wc.Count + 2 slots: the outer surface at 0, the layers at 1 to Count and the
        ' inner surface at Count + 1, which becomes b.
        If wc.Count = 0 Then Return False

        '-------------------------------------------------------------------------------
        ReDim wcMat(0 To wc.Count + 1)
        '-------------------------------------------------------------------------------
        b = 0
        wcMat(0).codice = "---EST" : wcMat(0).desc = "Resistenza superficiale esterna" : wcMat(0).d = 0 : wcMat(0).r = 0

        ' Outer surface resistance is 0.04 unless AmbienteConfinante is 3, in which case it stays
        ' 0.
        If iVTI.AmbienteConfinante <> 3 Then wcMat(0).r = 0.04

        wcMat(0).cza = 0 : wcMat(0).condTa = 0 : wcMat(0).Mu = 0 : wcMat(0).sd = 0
        'strato nullo resistenza esterna

        b = 0

        '--------------------------------------------------------
        'impostazione e verifica voci anagrafica strati
        '--------------------------------------------------------

        For Each SplitLine As Object In wc

            matInfo = Split(SplitLine, vbNewLine)

            b = b + 1
            wcMat(b).codice = matInfo(0)
            wcMat(b).desc = matInfo(1)
            wcMat(b).d = LoadNum(matInfo(2))
            wcMat(b).Mu = LoadNum(matInfo(3))

            ' Mu is checked before sd is formed, because a zero Mu would give a zero sd for any
            ' thickness.
            If wcMat(b).Mu = 0 Then
                MsgBox("Il materiale " & Trim(wcMat(b).codice) & " non è correttamente definito. Indicare  in Tabelle ->Materiali un valore di permeabilità oppure di resistenza al vapore acqueo maggiore di zero.", MsgBoxStyle.Critical, "IXDEZA")
                Return False
            End If

            wcMat(b).cza = LoadNum(matInfo(4))
            wcMat(b).condTa = LoadNum(matInfo(5))

            ' cza takes precedence; if both cza and condTa are zero, r stays 0. Example: d 0.2
            ' with condTa 0.8 gives r 0.25.
            If wcMat(b).cza > 0 Then
                wcMat(b).r = Math.Round(1 / wcMat(b).cza, 3)
            Else
                If wcMat(b).condTa > 0 Then
                    wcMat(b).r = Math.Round(wcMat(b).d / wcMat(b).condTa, 3)
                End If
            End If

            If ControllaIna(UCase(wcMat(b).codice)) = True Then
                'if the material is an actual air gap, the air gap is shifted into the interface
                'so that pressures can be calculated correctly
                wcMat(b).sd = 0.01
            Else
                wcMat(b).sd = wcMat(b).d * wcMat(b).Mu
            End If

            ' A layer with zero thickness and a non-zero Mu still ends with sd 0 and is rejected
            ' here.
            If wcMat(b).sd = 0 Then
                MsgBox("Il materiale " & Trim(wcMat(b).codice) & " non è correttamente definito. Lo spessore equivalente risulta uguale a zero.", MsgBoxStyle.Critical, "IXDEZA")
                Return False
            End If
        Next

        'aggiungere superficie interna
        b = b + 1
        ' The inner surface carries r 0.25 and sd 0, so the cumulative sd at b equals the total
        ' sdt.
        wcMat(b).codice = "---INT" : wcMat(b).desc = "Resistenza superficiale interna" : wcMat(b).d = 0 : wcMat(b).r = 0.25 : wcMat(b).cza = 0 : wcMat(b).condTa = 0 : wcMat(b).Mu = 0 : wcMat(b).sd = 0

        ' si holds one entry per position 0 to b, each with twelve monthly values; GC is zeroed
        ' explicitly.
        ReDim si(0 To b)
        For si1 = 0 To b

            ReDim si(si1).GC(0 To 11), si(si1).Temp(0 To 11), si(si1).Psat(0 To 11), si(si1).pv(0 To 11), si(si1).Ma(0 To 11), si(si1).bCondensazione(0 To 11)

            For p = 0 To 11
                si(si1).GC(p) = 0
            Next
        Next

        For si1 = 0 To b

            si(si1).codice = wcMat(si1).codice

            ' The interface label joins a position's code with the next one's; the last position
            ' has no successor and gets none.
            If si1 <> b Then si(si1).codiceInterfaccia = wcMat(si1).codice & " - " & wcMat(si1 + 1).codice

        Next

        '-----------------------------------------------------------------------
        'ps -> pressione di saturazione p -> pressione effettiva (non saturazione)
        'v->pressione di vapore
        '-----------------------------------------------------------------------

        ReDim Ma(0 To b)
        ' somma3 is the total resistance, including both surfaces.
        somma3 = 0

        For si1 = 0 To b
            somma3 = somma3 + wcMat(si1).r
        Next

        sdt = 0
        spessoreTot = 0

        For si1 = 0 To b

            sdt = sdt + wcMat(si1).sd
            spessoreTot = spessoreTot + wcMat(si1).d

        Next

        si(0).sde = wcMat(0).sd

        'calcolo Sd Cumulative
        For si1 = 1 To b
            ' Cumulative sd from the outside: sde of position k is the sum over 0..k. Both
            ' surfaces have sd 0, so si(b).sde equals sdt.
            si(si1).sde = si(si1 - 1).sde + wcMat(si1).sd
        Next

        '------------------------------------------------------------------
        'CALCOLO PRESSIONI PARZIALI DI SATURAZIONE
        '------------------------------------------------------------------

        For c1 = 0 To 11

            sdc = 0

            For mc1 = 0 To b
                sdc = sdc + wcMat(mc1).r
                ' Temperature at a position after adding its own resistance: with Te 0, Ti 20 and
                ' somma3 2, the outer surface at 0.04 gets 0.4 °C. At b the running sum equals
                ' somma3, so the temperature equals TI.
                si(mc1).Temp(c1) = iVTI.Te(c1) + (sdc / somma3) * (iVTI.TI(c1) - iVTI.Te(c1))
                si(mc1).Psat(c1) = Psat(si(mc1).Temp(c1))
            Next


            ' The surfaces are pinned to pe and pi; interior positions lie on a straight line in
            ' cumulative sd: pe 500, pi 1100, sdt 10 and sde 4 give 740.
            DeltapAE = iVTI.pi(c1) - iVTI.pe(c1)
            si(0).pv(c1) = iVTI.pe(c1)
            si(b).pv(c1) = iVTI.pi(c1)

            For mc1 = 1 To b - 1

                If mc1 = 0 Then
                    si(mc1).pv(c1) = iVTI.pe(c1)
                ElseIf mc1 = b Then
                    si(mc1).pv(c1) = iVTI.pi(c1)
                Else
                    si(mc1).pv(c1) = iVTI.pe(c1) + ((DeltapAE * si(mc1).sde) / sdt)
                End If

                ' A pressure above saturation marks the position as condensing and is clipped to
                ' Psat; the surfaces at 0 and b are never tested.
                If si(mc1).pv(c1) > si(mc1).Psat(c1) Then
                    si(mc1).bCondensazione(c1) = True
                    si(mc1).pv(c1) = si(mc1).Psat(c1)
                End If
            Next

        Next

        '------------------------------------------------------------------
        'CALCOLO MESE DI PARTENZA DEL DIAGRAMMA
        '------------------------------------------------------------------
        Dim mesePartenzaDiagramma As Integer

        mesePartenzaDiagramma = 0

        ' Months are scanned in the order 7 to 12 and then 1 to 6, one-based, and the first month
        ' in which any position condenses becomes the starting month.
        For c1 = 1 To 12

            If c1 < 7 Then
                mc1 = c1 + 6
            Else
                mc1 = c1 - 6
            End If

            For mc = 0 To b
                ' Exit For leaves only the inner loop; the test at the end of the outer loop stops
                ' the month scan.
                If si(mc).bCondensazione(mc1 - 1) Then
                    mesePartenzaDiagramma = mc1
                    Exit For
                End If
            Next

            If mesePartenzaDiagramma > 0 Then
                Exit For
            End If

        Next

        '------------------------------------------------------------------
        'CALCOLO CONDENSA
        '------------------------------------------------------------------
        If (mesePartenzaDiagramma > 0) Then

            ' Walks twelve months from the starting month with wrap-around: a start of 11 gives
            ' 11, 12, 1 up to 10.
            For c1 = 1 To 12

                mc1 = c1 + mesePartenzaDiagramma - 1

                If mc1 > 12 Then mc1 = mc1 - 12

                ' Condensation is evaluated for positions 1 to b - 2.
                For mc = 1 To b - 2

                    '------------------------------------------------------------------
                    'assegnazione psI
                    ste = iVTI.pe(mc1 - 1)
                    sdeEst = si(0).sde
                    ' ste and sdeEst start at the outside values and are replaced by the nearest
                    ' condensing position found toward the outside, which then bounds the inflow
                    ' gradient.
                    For idx5 = mc - 1 To 1 Step -1

                        If si(idx5).bCondensazione(mc1 - 1) Then

                            ste = si(idx5).Psat(mc1 - 1)
                            sdeEst = si(idx5).sde
                            Exit For
                        End If
                    Next

                    '------------------------------------------------------------------
                    'assegnazione psVapore
                    pAepi = iVTI.pi(mc1 - 1)
                    sdeInt = sdt

                    ' The same search toward the inside sets pAepi and sdeInt, falling back to the
                    ' inside pressure and the total sdt.
                    For idx5 = mc + 1 To b - 2

                        If si(idx5).bCondensazione(mc1 - 1) Then
                            pAepi = si(idx5).Psat(mc1 - 1)
                            sdeInt = si(idx5).sde
                            Exit For
                        End If

                    Next

                    pAepiNumeratore = si(mc).pv(mc1 - 1)

                    If si(mc).bCondensazione(mc1 - 1) Then

                        If sdt - si(mc).sde <> 0 Then
                            ' Outflow gradient minus inflow gradient: pAepi 1200 at 10, pv 900 at
                            ' 4 and ste 500 at 0 give 300 / 6 - 400 / 4 = -50; calcolaD0 then
                            ' scales it per month.
                            sTeorica = (pAepi - pAepiNumeratore) / (sdeInt - si(mc).sde) - (pAepiNumeratore - ste) / (si(mc).sde - sdeEst)
                        End If

                        si(mc).GC(mc1 - 1) = m_UNI13788.calcolaD0(mc1) * sTeorica
                        ' Truncates to five decimals, so 0.1234567 becomes 0.12345.
                        si(mc).GC(mc1 - 1) = Fix(si(mc).GC(mc1 - 1) * 100000) / 100000
                        ' Ma accumulates condensed mass per position across the walk; si().Ma
                        ' records the running total for each month.
                        Ma(mc) = Ma(mc) + si(mc).GC(mc1 - 1)
                        si(mc).Ma(mc1 - 1) = Ma(mc)
                    Else
                        ' A dry month with mass still stored is treated as wet at saturation; the
                        ' absolute value of the rate is removed from the mass, which is clamped at
                        ' 0.
                        If Ma(mc) > 0 Then

                            si(mc).pv(mc1 - 1) = si(mc).Psat(mc1 - 1)
                            pAepiNumeratore = si(mc).Psat(mc1 - 1)

                            sTeorica = (pAepi - pAepiNumeratore) / (sdeInt - si(mc).sde) - (pAepiNumeratore - ste) / (si(mc).sde - sdeEst)

                            si(mc).GC(mc1 - 1) = m_UNI13788.calcolaD0(mc1) * sTeorica

                            si(mc).GC(mc1 - 1) = Fix(si(mc).GC(mc1 - 1) * 100000) / 100000

                            Ma(mc) = Ma(mc) - Math.Abs(si(mc).GC(mc1 - 1))
                            If Ma(mc) < 0 Then Ma(mc) = 0
                            si(mc).Ma(mc1 - 1) = Ma(mc)
                        Else
                            ' Dry with nothing stored: both the rate and the mass are 0.
                            si(mc).GC(mc1 - 1) = 0
                            si(mc).Ma(mc1 - 1) = 0
                        End If
                    End If
                Next
            Next

        End If

        '------------------------------------------------------------------
        'salvataggio risultati finali nell'apposito Output VTI
        '------------------------------------------------------------------
        If mesePartenzaDiagramma = 0 Then mesePartenzaDiagramma = 1

        ' Each monthly output is a string of b + 1 values, one per position, separated by "|".
        ReDim oVTI.Te(0 To 11), oVTI.pe(0 To 11), oVTI.TI(0 To 11), oVTI.pi(0 To 11)
        ReDim oVTI.ps(0 To 11), oVTI.pv(0 To 11), oVTI.Temp(0 To 11)
        ReDim oVTI.GC(0 To 11), oVTI.condensa(0 To 11)
        ReDim oVTI.Ma(0 To 11)

        oVTI.mesePartenza = mesePartenzaDiagramma
        ' nStrati is b, that is wc.Count + 1.
        oVTI.nStrati = b

        For mese = 0 To 11
            oVTI.Te(mese) = iVTI.Te(mese)        'temp aria esterna
            oVTI.pe(mese) = iVTI.pe(mese)       'pressione aria esterna
            oVTI.TI(mese) = iVTI.TI(mese)        'temp aria interna
            oVTI.pi(mese) = iVTI.pi(mese)       'pressione aria interna

            stringaPs = ""

            ' Numbers are concatenated with the current culture's formatting, so the decimal
            ' separator depends on the machine's settings.
            For mcx = 0 To b
                stringaPs = stringaPs & si(mcx).Psat(mese)
                If mcx < b Then stringaPs = stringaPs & "|"
            Next

            oVTI.ps(mese) = stringaPs

            stringaPev = ""

            For mcx = 0 To b
                stringaPev = stringaPev & si(mcx).pv(mese)
                If mcx < b Then stringaPev = stringaPev & "|"
            Next

            oVTI.pv(mese) = stringaPev

            stringaPit = ""

            For mcx = 0 To b
                stringaPit = stringaPit & si(mcx).Temp(mese)
                If mcx < b Then stringaPit = stringaPit & "|"
            Next

            oVTI.Temp(mese) = stringaPit

            stringaGc = ""

            For mcx = 0 To b
                stringaGc = stringaGc & si(mcx).GC(mese)
                If mcx < b Then stringaGc = stringaGc & "|"
            Next

            oVTI.GC(mese) = stringaGc

            stringaCondensa = ""

            For mcx = 0 To b
                ' Booleans concatenate as "True" or "False".
                stringaCondensa = stringaCondensa & si(mcx).bCondensazione(mese)
                If mcx < b Then stringaCondensa = stringaCondensa & "|"
            Next

            oVTI.condensa(mese) = stringaCondensa

            stringaCondensa = ""

            For mcx = 0 To b
                stringaCondensa = stringaCondensa & si(mcx).Ma(mese)
                If mcx < b Then stringaCondensa = stringaCondensa & "|"
            Next

            oVTI.Ma(mese) = stringaCondensa

        Next


        stringaCondensa = ""

        For mcx = 0 To b
            stringaCondensa = stringaCondensa & wcMat(mcx).d
            If mcx < b Then stringaCondensa = stringaCondensa & "|"
        Next

        ' The thickness and sd strings include the two surface positions, which hold 0.
        oVTI.d = stringaCondensa

        stringaCondensa = ""

        For mcx = 0 To b
            stringaCondensa = stringaCondensa & wcMat(mcx).sd
            If mcx < b Then stringaCondensa = stringaCondensa & "|"
        Next

        oVTI.sd = stringaCondensa
        oVTI.sdt = sdt
        oVTI.DT = spessoreTot

        For mcx = 0 To b

            InStrato = wcMat(mcx).desc & "|"

            If mcx <> 0 And mcx <> b - 1 Then
                InStrato = InStrato & wcMat(mcx).d & "|"
            Else
                InStrato = InStrato & "|"
            End If

            InStrato = InStrato & wcMat(mcx).r & "|"

            If mcx <> 0 And mcx <> b Then
                InStrato = InStrato & wcMat(mcx).Mu & "|"
                InStrato = InStrato & wcMat(mcx).sd

            Else
                InStrato = InStrato & "|"
            End If

        Next

        ' RisultatoVerifica is 1 when there is no condensation, 3 when there is, and 2 when at
        ' least one month of the walk has a zero total.
        oVTI.RisultatoVerifica = 1
        oVTI.SituazioneCondensa = ""
        Dim CondensaMax As Single = 0
        ' The starting month was set to at least 1 before output, so this sum always runs; a zero
        ' total over all months and positions clears mesePartenza.
        If oVTI.mesePartenza > 0 Then
            deltaP = 0
            For mese = 0 To 11
                For mcx = 1 To b
                    deltaP = deltaP + si(mcx).GC(mese)
                Next

            Next

            'se la somma della condensa mensile è 0 nessuno degli strati condensa

            If deltaP = 0 Then
                oVTI.mesePartenza = 0
            End If
        End If

        If oVTI.mesePartenza > 0 Then

            oVTI.RisultatoVerifica = 3
            'verifica evaporazione della condensa a partire dal mese successivo a quello di inizio della condensa

            For mese = 1 To 12

                ' The check starts one month after the starting month: a start of 3 gives 4 up to
                ' 12, then 1, 2, 3.
                mc1 = mese + mesePartenzaDiagramma

                If mc1 > 12 Then mc1 = mc1 - 12

                deltaP = 0
                For mcx = 1 To b
                    deltaP = deltaP + si(mcx).GC(mc1 - 1)
                Next

                ' Once set, 2 is never raised back to 3 for a later month.
                If deltaP = 0 Then

                    oVTI.RisultatoVerifica = 2

                End If

                ' CondensaMax starts at 0, so only positive totals are recorded. The month with
                ' the largest total stores lines of position index, interface label and GC,
                ' separated by tabs and ended with CRLF.
                If deltaP > CondensaMax Then
                    CondensaMax = deltaP

                    stringaCondensa = ""
                    For mcx = 1 To b
                        If si(mcx).GC(mc1 - 1) > 0 Then
                            stringaCondensa = stringaCondensa & mcx & vbTab
                            stringaCondensa = stringaCondensa & wcMat(mcx).codice & " - " & wcMat(mcx + 1).codice & vbTab
                            stringaCondensa = stringaCondensa & si(mcx).GC(mc1 - 1) & vbCrLf
                        End If
                    Next

                    oVTI.SituazioneCondensa = stringaCondensa
                    oVTI.MeseCondensaMax = mc1
                End If

            Next

        End If

        '------------------------------------------------------------------
        Return True

    End Function

    ''' <summary>
    ''' Looks up the code as an id attribute, first in xmlMateriali and then in xmlMaterialiUtente;
    ''' an Intercapedine child with content "True" marks an air gap, and a code found in neither
    ''' returns False.
    ''' </summary>
    Private Function ControllaIna(ByVal cod As String) As Boolean

        Dim r As Chilkat.Xml

        r = xmlMateriali.SearchForAttribute(xmlMateriali, "Materiali", "id", cod)

        If r IsNot Nothing Then

            Return IIf(r.FindChild("Intercapedine").Content = "True", True, False)

        Else

            r = xmlMaterialiUtente.SearchForAttribute(xmlMaterialiUtente, "Materiali", "id", cod)

            If r IsNot Nothing Then
                Return IIf(r.FindChild("Intercapedine").Content = "True", True, False)
            Else
                Return False
            End If
        End If


    End Function

    ''' <summary>
    ''' Saturation pressure with separate constants for temperatures above and below zero; 2.718282
    ''' approximates e. Psat(0) is 610.5, and Psat(20) = 610.5 * e^(345.38 / 257.3), about 2337.
    ''' </summary>
    Private Function Psat(ByVal Temperatura As Single) As Single

        If Temperatura >= 0 Then
            Psat = 610.5 * (2.718282 ^ (17.269 * Temperatura / (237.3 + Temperatura)))
        Else
            Psat = 610.5 * (2.718282 ^ (21.875 * Temperatura / (265.5 + Temperatura)))
        End If

    End Function

#End Region


End Class
