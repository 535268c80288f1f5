''' <summary>
''' Computes glazing thermal transmittance: CalcUg sums each pane's conduction resistance, the
''' gas-gap resistance from fCalcRs and the two surface resistances, then inverts the total. fCalcRs
''' handles one gap directly with a 15 K temperature difference, or two gaps by iterating, splitting
''' the 15 K in proportion to each gap's resistance until the summed resistance settles.
''' calcRsIntercapedine gives one gap's resistance from a radiative term built from both
''' emissivities and a convective term from a Nusselt number. That number depends on the gas and the
''' glazing inclination, which the two enums select.
''' </summary>
Module CalcRs
    Public Enum TipoGas
        ARIA
        ARGON
        SF6
        CRIPTO
        XENO
    End Enum
    Public Enum InclinazioneVetrata
        VERTICALE
        ORIZZONTALE
        INCLINATA_45_GRADI
    End Enum

    ''' <summary>
    ''' ArrSpIntercapedine and arrTGas need numIntercapedini+1 entries and arrEmiss needs
    ''' numIntercapedini+2, since gap i uses arrEmiss(i) and arrEmiss(i+1); gap widths arrive in
    ''' millimetres and are divided by 1000 below.
    ''' </summary>
    Public Function fCalcRs(ByVal ArrSpIntercapedine As Single(),
                           ByVal arrEmiss As Single(),
                           ByVal numIntercapedini As Integer,
                           ByVal arrTGas() As TipoGas,
                           ByVal InclinazioneVetro As InclinazioneVetrata) As Single
        Dim Rs As Single
        Dim ArrRsIntercapedine() As Single
        Dim ArrDtIntercapedine() As Single
        Dim i As Integer
        Dim sommatoria_Rsi As Single
        Dim DT As Single 'salto termico tra le facce della finestra [K]
        ' ReDim (n) gives n+1 slots, one per gap, and the first split shares 15 K equally, 7.5 K
        ' each for two gaps; seeding DT=1 against sommatoria_Rsi=0 forces the loop below to run at
        ' least once.
        If numIntercapedini > 0 Then
            ReDim ArrRsIntercapedine(numIntercapedini)
            ReDim ArrDtIntercapedine(numIntercapedini)
            For i = 0 To numIntercapedini
                ArrDtIntercapedine(i) = 15 / (numIntercapedini + 1)
            Next
            sommatoria_Rsi = 0
            DT = 1
        End If

        Select Case numIntercapedini
            Case 0
                ' A single gap takes the whole 15 K difference, with no iteration.
                Rs = calcRsIntercapedine(ArrSpIntercapedine(0) / 1000,
                                               arrEmiss(0),
                                               arrEmiss(1),
                                               15,
                                               arrTGas(0),
                                               InclinazioneVetro)
            Case 1
                ' Stops once the summed resistance changes by less than 0.001 between passes,
                ' because each pass first stores the previous sum in sommatoria_Rsi.
                While DT - sommatoria_Rsi >= 0.001 Or (sommatoria_Rsi - DT >= 0.001)
                    'PER MEZZO DI UNA ITERAZIONE I VALORI DEL SALTO
                    'TERMICO VENGONO AGGIORNATI PER TUTTE LE INTERCAPEDINI
                    sommatoria_Rsi = DT
                    ArrRsIntercapedine(0) = calcRsIntercapedine(ArrSpIntercapedine(0) / 1000,
                                                               arrEmiss(0),
                                                               arrEmiss(1),
                                                               ArrDtIntercapedine(0),
                                                               arrTGas(0),
                                                               InclinazioneVetro)
                    ArrRsIntercapedine(1) = calcRsIntercapedine(ArrSpIntercapedine(1) / 1000, arrEmiss(1), arrEmiss(2), ArrDtIntercapedine(1), arrTGas(1), InclinazioneVetro)
                    DT = ArrRsIntercapedine(0) + ArrRsIntercapedine(1)
                    ' Redistributes 15 K in proportion to resistance: with 0.1 and 0.3 the sum is
                    ' 0.4, so the next pass uses 3.75 K and 11.25 K.
                    ArrDtIntercapedine(0) = 15 * ArrRsIntercapedine(0) / DT
                    ArrDtIntercapedine(1) = 15 * ArrRsIntercapedine(1) / DT 'INTERCAPEDINE 2
                    Rs = ArrRsIntercapedine(0) + ArrRsIntercapedine(1)
                End While
            Case Else 'CALCOLO PER PIÙ INTERCAPEDINI
        End Select

        fCalcRs = Rs
    End Function

    Private Function calcRsIntercapedine(ByVal spIntercapedine As Single, ByVal Emiss1 As Single, emiss2 As Single, ByVal DT As Single, ByVal TGas As TipoGas, ByVal InclinazioneVetro As InclinazioneVetrata) As Single
        'spIntercapedine: [m]
        Dim Ris As Single
        Dim denominatore As Single
        Dim Rr As Single
        Dim CoeffAutoConvezioneIntercapedine As Single
        Dim Nu As Single 'numero adimensionale che ci permette di ottenere il Rs
        Dim Gr As Single
        Dim RACostant2 As Single
        Dim Conduttivita As Single
        Dim ViscositaCinematica As Single
        Dim MassaSpecificaGas As Single
        Dim CalorSpecificoGas As Single
        Dim A As Single, m As Single

        ' The A and m chosen here feed the power law for Nu below, for example A=0.035 and m=0.38
        ' for vertical glazing.
        Select Case InclinazioneVetro
            Case InclinazioneVetrata.VERTICALE
                A = 0.035
                m = 0.38
            Case InclinazioneVetrata.ORIZZONTALE
                A = 0.16
                m = 0.28
            Case InclinazioneVetrata.INCLINATA_45_GRADI
                A = 0.1
                m = 0.31
        End Select

        ' The gas properties chosen by TGas feed Gr and RACostant2 below.
        Select Case TGas
            Case IXDEZA.TipoGas.ARIA
                MassaSpecificaGas = 1.232
                ViscositaCinematica = 0.00001761
                Conduttivita = 0.02496
                CalorSpecificoGas = 1008
            Case IXDEZA.TipoGas.ARGON
                MassaSpecificaGas = 1.699
                ViscositaCinematica = 0.00002164
                Conduttivita = 0.01684
                CalorSpecificoGas = 519
            Case IXDEZA.TipoGas.SF6
                MassaSpecificaGas = 6.36
                ViscositaCinematica = 0.00001459
                Conduttivita = 0.01275
                CalorSpecificoGas = 614
            Case IXDEZA.TipoGas.CRIPTO
                MassaSpecificaGas = 3.56
                ViscositaCinematica = 0.000024
                Conduttivita = 0.009
                CalorSpecificoGas = 245
            Case IXDEZA.TipoGas.XENO
                MassaSpecificaGas = 5.689
                ViscositaCinematica = 0.00002226
                Conduttivita = 0.00529
                CalorSpecificoGas = 161
        End Select

        ' Combines the emissivities as 1/(1/e1+1/e2-1); with 0.84 on both faces this is about
        ' 0.724, and a zero on either face leaves Rr at 0.
        If Emiss1 <> 0 And Emiss2 <> 0 Then
            Rr = 0.0000002268 * (1 / (1 / Emiss1 + 1 / emiss2 - 1)) * 22665187
        End If
        'altrimenti Rr=0 (c'è il vetro singolo)

        'Calcolo del termine CoeffAutoConvezioneIntercapedine
        Gr = (9.81 * spIntercapedine ^ 3 * (DT) * MassaSpecificaGas ^ 2) / (283 * ViscositaCinematica ^ 2)
        ' Multiplied by Gr, this forms the base of the power law A*(Gr*RACostant2)^m.
        RACostant2 = ViscositaCinematica * CalorSpecificoGas / Conduttivita
        Nu = A * (Gr * RACostant2) ^ m 'NUMERO ADIMENSIONALE DI NUSSELT
        ' Flooring Nu at 1 keeps the convective term at least conductivity/width; a zero Gr, as
        ' from a zero width, also ends at Nu=1.
        If Nu < 1 Then
            Nu = 1
        End If

        ' Skipping a zero width avoids division by zero and leaves the convective term at 0.
        If spIntercapedine <> 0 Then
            CoeffAutoConvezioneIntercapedine = (Nu * Conduttivita) / spIntercapedine
        End If
        'coefficiente di autoconvezione dell'intercapedine di spessore "spIntercapedine" composta dal gas "Gas"
        denominatore = Rr + CoeffAutoConvezioneIntercapedine
        ' Rr and the convective term are added as conductances and the sum is inverted; if both
        ' are 0 the returned gap resistance is 0.
        If denominatore <> 0 Then
            Ris = 1 / (denominatore)
        End If
        calcRsIntercapedine = Ris
    End Function

    ''' <summary>
    ''' Reads numlastre+1 entries from ConduttivitaV and spessoreV (millimetres), so numlastre is
    ''' the gap count and fCalcRs receives numlastre-1 as its zero-based gap index.
    ''' </summary>
    Public Function CalcUg(ByVal rsi As Single, ByVal rse As Single, ByVal numlastre As Integer, ByVal ConduttivitaV() As Single, ByVal spessoreV As Single(), ByVal SpessoreINT As Single(), ByVal emiss() As Single, ByVal gas() As CalcRs.TipoGas) As Single
        'spessore in mm
        Dim RtotV As Single
        Dim Rs As Single
        Dim i As Integer

        RtotV = 0 'resistenza termica da parete a parete del vetro [m2 K/W]
        ' Each pane adds thickness/conductivity, so a 4 mm pane with conductivity 1 adds 0.004;
        ' panes with zero conductivity are skipped rather than divided by.
        For i = 0 To numlastre
            If ConduttivitaV(i) <> 0 Then
                RtotV = RtotV + 1 / ConduttivitaV(i) * (spessoreV(i) / 1000)
            End If
        Next
        ' Runs only when there is at least one gap, since numlastre 0 means a single pane.
        If numlastre > 0 Then
            'passo le
            'le resistenze delle intercapedini
            Rs = CalcRs.fCalcRs(SpessoreINT, emiss, numlastre - 1, gas, CalcRs.InclinazioneVetrata.VERTICALE)
            RtotV = RtotV + Rs
        End If
        RtotV = rse + RtotV + rsi
        ' Inverts the total resistance to U: one 4 mm pane with rse 0.04 and rsi 0.13 gives 0.174,
        ' so U is about 5.75; a non-positive total is returned unchanged.
        If RtotV > 0 Then
            RtotV = 1 / RtotV
        End If

        CalcUg = RtotV
    End Function

End Module
