' Computes ground-contact floor transmittances for four floor kinds, a tabulated factor from list
' selections, and several power, flow and water-volume quantities from closed-form formulas.
' CalcoloPavimenti is the entry point for floors. It clears a RisultatiPAV, picks a ground
' conductivity, and dispatches by type to one routine. Each routine reads a StrutturaPavInput and
' fills part of the shared result, with CalcoloUbF and CalcoloUbW supplying the buried floor and
' wall terms. LambdaG and VVento are read as shared values. The other functions take list indices
' in which -1 means no selection, and calcolaPcnMin also writes into the WPF controls passed to
' it.
Imports System.Windows

Module mfunctionCalc

    ''' <summary>
    ''' Result record filled by the floor routines; each routine sets only the fields its method
    ''' uses, so the rest stay at the zero set by AzzeraRispv.
    ''' </summary>
    Structure RisultatiPAV
        Dim B1 As Single
        Dim CT As Single
        Dim sd As Single
        Dim DT As Single
        Dim U As Single
        Dim Uw As Single
        Dim DeltaPSI As Single
        Dim Hg As Single
        Dim DG As Single
        Dim dW As Single
        Dim Uf As Single
        Dim Ubf As Single
        Dim Ubw As Single
        Dim Ug As Single
        Dim Ux As Single
    End Structure
    ''' <summary>
    ''' Sets all fifteen fields to zero; CalcoloPavimenti calls it first so values from an earlier
    ''' call with another floor type cannot leak into the new result.
    ''' </summary>
    Public Sub AzzeraRispv(ByRef rispv As RisultatiPAV)
        rispv.B1 = 0
        rispv.CT = 0
        rispv.DeltaPSI = 0
        rispv.DG = 0
        rispv.DT = 0
        rispv.dW = 0
        rispv.Hg = 0
        rispv.sd = 0
        rispv.U = 0
        rispv.Ubf = 0
        rispv.Ubw = 0
        rispv.Uf = 0
        rispv.Ug = 0
        rispv.Uw = 0
        rispv.Ux = 0
    End Sub

    ''' <summary>
    ''' Looks up a tabulated value from four list indices. A -1 in time, drop or mass returns 0 at
    ''' once, and a -1 use also yields 0 because FrMedia is never assigned. Use indices below 3
    ''' select on time and temperature drop only and ignore mass; higher ones also pick one of three
    ''' values by mass through Choose. The string literals are converted to Single on assignment.
    ''' Example: use 4, time 1, drop 0, mass 2 gives Choose(3, "22", "16", "9") = 9.
    ''' </summary>
    Public Function CaricaFattoreRipresa(LstDestUso As Integer, LstTempoRipresa As Integer, LstCadutaTemp As Integer, LstMassaEdificio As Integer) As Single
        Dim FrMedia As Single
        Dim valFR As Single
        If (LstTempoRipresa = -1) Or (LstCadutaTemp = -1) Or (LstMassaEdificio = -1) Then
            Return FrMedia
        End If
        If LstDestUso <> -1 Then
            Select Case LstDestUso
                Case Is < 3
                    Select Case LstTempoRipresa
                        Case 0
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    valFR = "11"
                                Case 1 '20-30°C
                                    valFR = "22"
                                Case 2 ' 30-40°C
                                    valFR = "45"
                            End Select
                        Case 1 '1-6 ore
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    valFR = "6"
                                Case 1 '20-30°C
                                    valFR = "11"
                                Case 2 ' 30-40°C
                                    valFR = "22"
                            End Select
                        Case 2 '6-24 ore
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    valFR = "4"
                                Case 1 '20-30°C
                                    valFR = "9"
                                Case 2 ' 30-40°C
                                    valFR = "16"
                            End Select
                        Case 3 ' 3 giorni
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    valFR = "2"
                                Case 1 '20-30°C
                                    valFR = "7"
                                Case 2 ' 30-40°C
                                    valFR = "13"
                            End Select
                    End Select
                Case Else
                    Select Case LstTempoRipresa
                        Case 0 'fino a 4 ore'
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    ' Choose is 1-based, hence LstMassaEdificio + 1: mass index 0
                                    ' takes the first value.
                                    valFR = Choose(LstMassaEdificio + 1, "25", "23", "18")
                                Case 1 '20-30°C
                                    valFR = Choose(LstMassaEdificio + 1, "27", "30", "27")
                                Case 2 ' 30-40°C
                                    valFR = Choose(LstMassaEdificio + 1, "31", "27", "36")
                            End Select

                        Case 1 '4-8 ore'
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    valFR = Choose(LstMassaEdificio + 1, "22", "16", "9")
                                Case 1 '20-30°C
                                    valFR = Choose(LstMassaEdificio + 1, "23", "20", "18")
                                Case 2 ' 30-40°C
                                    valFR = Choose(LstMassaEdificio + 1, "25", "24", "22")
                            End Select

                        Case 2 '8-24 ore'
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    valFR = Choose(LstMassaEdificio + 1, "18", "13", "6")
                                Case 1 '20-30°C
                                    valFR = Choose(LstMassaEdificio + 1, "18", "16", "11")
                                Case 2 ' 30-40°C
                                    valFR = Choose(LstMassaEdificio + 1, "18", "18", "18")
                            End Select

                        Case 3 '1-2 gg'
                            Select Case LstCadutaTemp
                                Case 0 ' 10-20°C
                                    valFR = Choose(LstMassaEdificio + 1, "16", "11", "4")
                                Case 1 '20-30°C
                                    valFR = Choose(LstMassaEdificio + 1, "16", "13", "6")
                                Case 2 ' 30-40°C
                                    valFR = Choose(LstMassaEdificio + 1, "16", "16", "11")
                            End Select

                    End Select
            End Select
            ' An index combination not listed in the tables leaves valFR at 0, so 0 is returned.
            FrMedia = valFR
        End If
        Return FrMedia
    End Function

    ''' <summary>
    ''' Clears the result, then dispatches on tipo 0 to 3; any other tipo leaves every result at
    ''' zero. The Hg returned by the chosen routine is discarded here, so callers read rispv.
    ''' </summary>
    Public Sub CalcoloPavimenti(tipo As Integer, strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV)
        Dim lambda As Single
        Dim VV As Single
        AzzeraRispv(rispv)
        lambda = LambdaG
        ' A zero conductivity would make every ground term vanish, so 2 is used as the fallback.
        If lambda = 0 Then
            lambda = 2
        End If
        VV = VVento
        Select Case tipo
            Case 0 ' su terreno
                CalcoloPavimentiSuTerreno(lambda, strpv, rispv)
            Case 1 ' ventilati
                CalcoloPavimentiAerati(lambda, VV, strpv, rispv)
            Case 2 ' interrati
                CalcoloPavimentiInterrati(lambda, strpv, rispv)
            Case 3 ' interrati non continuamente riscaldati
                CalcoloPavimentiInterratiNonRisc(lambda, strpv, rispv)
        End Select

    End Sub

    ''' <summary>
    ''' Heated basement: floor and buried walls are computed separately and combined by area, with
    ''' wall area Z × perimetroVE. DT is the floor's equivalent thickness, w plus lambda times the
    ''' floor's total resistance; dW is the same for the wall, without w.
    ''' </summary>
    Public Function CalcoloPavimentiInterrati(lambda As Single, strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV) As Single
        With strpv
            If .perimetro <> 0 Then
                ' B1 is area over half the perimeter, e.g. Area 100 and perimetro 40 give 5; a
                ' zero perimeter leaves it 0.
                rispv.B1 = .Area / (0.5 * .perimetro)
            End If
            rispv.DT = .w + lambda * (.rsi + .ResP + .rse)
            If (.rsiVE + .ResW + .rseVE) <> 0 Then
                rispv.Uw = 1 / (.rsiVE + .ResW + .rseVE)
            End If
            rispv.dW = lambda * (.rsiVE + .ResW + .rseVE)
            rispv.Ubw = CalcoloUbW(lambda, .Z, rispv.DT, rispv.dW)
            rispv.Ubf = CalcoloUbF(rispv.DT, .Z, rispv.B1, lambda)
            If (.Area + .Z * .perimetroVE) <> 0 Then
                ' Area-weighted mean: Area 100, Z 2 and perimetroVE 40 give a wall area of 80, so
                ' U = (100·Ubf + 80·Ubw)/180.
                rispv.U = (.Area * rispv.Ubf + .Z * .perimetroVE * rispv.Ubw) / (.Area + .Z * .perimetroVE)
            End If
            ' Hg rounds Ubf and Ubw to three decimals before weighting, so it can differ slightly
            ' from U times the total area; perimetro·PsiPt adds the linear term.
            rispv.Hg = .Area * Math.Round(rispv.Ubf, 3) + .Z * .perimetroVE * Math.Round(rispv.Ubw, 3) + .perimetro * .PsiPt

            ' CT and sd cover floor plus wall area, matching the two surfaces weighted in U.
            rispv.CT = .ctOr * .Area + .ctVe * (.Z * .perimetroVE)
            rispv.sd = .Area + .Z * .perimetroVE

        End With
        Return rispv.Hg
    End Function

    ''' <summary>
    ''' Unheated basement: builds each loss path of the space below and combines them with Uf as the
    ''' inner comment states; Hg, CT and sd count the floor area only.
    ''' </summary>
    Public Function CalcoloPavimentiInterratiNonRisc(lambda As Single, strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV) As Single
        With strpv
            If .perimetro <> 0 Then
                rispv.B1 = .Area / (0.5 * .perimetro)
            End If
            If (.rsi + .ResP + .rse) <> 0 Then
                rispv.Uf = 1 / (.rsi + .ResP + .rse)
            End If
            ' The exposed wall uses a fixed 0.04 in place of rseVE, while dW below still uses
            ' rseVE.
            If (.rsiVE + .ResW + 0.04) <> 0 Then
                rispv.Uw = 1 / (.rsiVE + .ResW + 0.04)
            End If
            ' DT uses the Terr resistances of the basement floor; rsi, ResP and rse feed only Uf.
            rispv.DT = .w + lambda * (.rsiTerr + .ResPTerr + .rseTerr)
            rispv.dW = lambda * (.rsiVE + .ResW + .rseVE)
            rispv.Ubw = CalcoloUbW(lambda, .Z, rispv.DT, rispv.dW)
            rispv.Ubf = CalcoloUbF(rispv.DT, .Z, rispv.B1, lambda)

            Dim VolumeInterrato = .Area * (.H + .Z)
            If (.Area * rispv.Uf) <> 0 Then
                ' Floor and basement act in series: U = 1/(1/Uf + Area/(sum of loss paths below)).
                ' VolumeInterrato is Area times (H + Z) and is used as the volume in the 0.33·n
                ' air-change term.
                rispv.U = 1 / rispv.Uf + .Area / (.Area * rispv.Ubf + .Z * .perimetroVE * rispv.Ubw + .H * .perimetroVE * rispv.Uw + 0.33 * .n * VolumeInterrato)
            End If
            ' U holds the sum of reciprocals here, and inverting it gives the series value. If Uf
            ' or Area is 0, U stays 0 and Hg reduces to perimetro·PsiPt.
            If rispv.U <> 0 Then
                rispv.U = 1 / rispv.U
            End If

            rispv.Hg = .Area * Math.Round(rispv.U, 3) + .perimetro * .PsiPt
            rispv.CT = .ctOr * .Area
            rispv.sd = .Area


        End With
        Return rispv.Hg
    End Function

    ''' <summary>
    ''' Ventilated floor: Uf of the floor above runs in series with Ug + Ux, where Ug is the ground
    ''' path under the void and Ux the path through its walls and ventilation.
    ''' </summary>
    Public Function CalcoloPavimentiAerati(lambda As Single, vv As Single, strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV) As Single

        Dim r1 As Single

        With strpv
            rispv.B1 = .Area / (0.5 * .perimetro)
            rispv.CT = .ctOr * .Area
            If (.rsi + .ResPAer + .rse) <> 0 Then rispv.Uf = 1 / (.rsi + .ResPAer + .rse)
            rispv.Ug = 0
            ' A void deeper than 0.5 is handled like a basement, using zAer as depth in CalcoloUbF
            ' and CalcoloUbW; shallower voids use the slab-on-ground formula on DG.
            If (.zAer > 0.5) Then
                rispv.DT = .w + lambda * (.rsiTerr + .ResPTerr + .rseTerr)
                rispv.DG = rispv.DT
                rispv.Ubf = CalcoloUbF(rispv.DT, .zAer, rispv.B1, lambda)

                ' The wall's equivalent thickness here has no external surface resistance term.
                rispv.dW = lambda * (.rsiVE + .ResW + 0)
                rispv.Ubw = CalcoloUbW(lambda, .zAer, rispv.DT, rispv.dW)
                If .Area <> 0 Then
                    ' The wall term is spread over the floor area: zAer 1, perimetro 40 and Area
                    ' 100 add 0.4·Ubw to Ubf.
                    rispv.Ug = rispv.Ubf + .zAer * .perimetro * rispv.Ubw / .Area
                End If

            Else
                rispv.DG = .w + lambda * (.rsiTerr + .ResPTerr + .rseTerr)
                If (rispv.DG > 0) Then
                    rispv.Ug = 2 * lambda / (Math.PI * rispv.B1 + rispv.DG) * Math.Log((Math.PI * rispv.B1) / (rispv.DG) + 1)
                End If
            End If

            rispv.Ux = 0
            If (rispv.B1 > 0) Then

                ' r1 stays 0 when the wall resistances sum to 0, which drops the wall part of Ux.
                If (.rsiVE + .ResW + .rseVE <> 0) Then r1 = 1 / (.rsiVE + .ResW + .rseVE)
                ' Both Ux terms divide by B1, hence the B1 > 0 guard; the second term grows
                ' linearly with vv, E and fattV.
                rispv.Ux = 2 * .H * r1 / rispv.B1 + 1450 * (.E * vv * .fattV) / rispv.B1 'formula modificata

            End If

            ' Needs both paths nonzero; otherwise U stays 0 and Hg reduces to perimetro·PsiPt.
            If (rispv.Ug + rispv.Ux) <> 0 And rispv.Uf <> 0 Then
                rispv.U = 1 / rispv.Uf + 1 / (rispv.Ug + rispv.Ux)
                If rispv.U <> 0 Then
                    rispv.U = 1 / rispv.U
                End If
            End If
            rispv.sd = .Area
            rispv.Hg = Math.Round(rispv.U, 3) * .Area + .perimetro * .PsiPt


        End With


        Return rispv.Hg

    End Function

    ''' <summary>
    ''' Buried-floor term for equivalent thickness DT at depth Z and size B1. When DT + Z/2 &lt; B1
    ''' the log form is used, otherwise lambda/(0.457·B1 + DT + Z/2). Example: lambda 2, DT 1, Z 0,
    ''' B1 5 gives 4/(15.708 + 1)·ln(15.708 + 1) ≈ 0.674. Nonpositive B1, depth sums or divisor
    ''' leave 0.
    ''' </summary>
    Public Function CalcoloUbF(DT As Single, Z As Single, B1 As Single, lambda As Single) As Single
        Dim res As Single, r3 As Single

        res = 0
        If (DT + Z / 2) < B1 Then
            If (B1 > 0 And DT + Z > 0) Then
                res = 2 * lambda / (Math.PI * B1 + (DT + Z / 2)) * Math.Log(Math.PI * B1 / (DT + Z / 2) + 1)
            End If
        Else
            r3 = 0.457 * B1 + DT + Z / 2
            If (r3) > 0 Then
                res = lambda / r3
            End If
        End If
        Return res

    End Function
    ''' <summary>
    ''' Buried-wall term for depth Z: the smaller of dW and DT enters the factor (1 + (r2/2)/(r2 +
    ''' Z)), and the log uses Z/dW. Returns 0 unless both Z and dW are positive.
    ''' </summary>
    Public Function CalcoloUbW(lambda As Single, Z As Single, DT As Single, dW As Single)
        Dim res As Single, r2 As Single


        If dW < DT Then
            r2 = dW
        Else
            r2 = DT
        End If
        res = 0
        If ((Z > 0) And (dW > 0)) Then
            res = 2 * lambda / (Math.PI * Z) * (1 + (r2 / 2) / (r2 + Z)) * Math.Log((Z / dW) + 1)
        End If
        Return res

    End Function


    ''' <summary>
    ''' Slab on ground: a base term r1 from the equivalent thickness DT, plus an edge-insulation
    ''' correction DeltaPSI spread over B1 as U = r1 + 2·DeltaPSI/B1.
    ''' </summary>
    Public Function CalcoloPavimentiSuTerreno(lambda As Single, strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV) As Single
        Dim r1 As Single
        Dim r2 As Single
        Dim r3 As Single
        Dim r4 As Single

        With strpv
            rispv.CT = .ctOr * .Area
            rispv.B1 = .Area / (0.5 * .perimetro)
            rispv.DT = .w + lambda * (.rsi + .ResP + .rse)
            ' Same two regimes as CalcoloUbF with Z = 0.
            If rispv.DT < rispv.B1 Then
                If rispv.DT > 0 Then r1 = 2 * lambda / (Math.PI * rispv.B1 + rispv.DT) * Math.Log((Math.PI * rispv.B1) / (rispv.DT) + 1)
            Else
                r1 = lambda / (0.457 * rispv.B1 + rispv.DT)
            End If
            r2 = 0
            If (.IsoOR) Then
                r3 = 0
                If (.lisOR > 0 And lambda > 0) Then
                    ' r3 is the extra resistance of the edge strip, its thickness over its own
                    ' conductivity minus the same thickness over ground conductivity; it is 0
                    ' unless both conductivities are positive.
                    r3 = .disOR / .lisOR - .disOR / lambda

                End If

                If rispv.DT > 0 Then
                    ' With r3 > 0 the second log is smaller, so r2 is negative and lowers U. dOR
                    ' is used as given, while the vertical case below doubles dVE.
                    r2 = -lambda / Math.PI * (Math.Log(.dOR / rispv.DT + 1) - Math.Log(.dOR / (rispv.DT + r3 * lambda) + 1))
                End If
                rispv.DeltaPSI = r2
            End If


            r4 = 0
            If (.IsoVE) Then
                r3 = 0
                If (.lisVE > 0 And lambda > 0) Then
                    r3 = .disVE / .lisVE - .disVE / lambda

                End If

                If rispv.DT > 0 Then
                    r4 = -lambda / Math.PI * (Math.Log(2 * .dVE / rispv.DT + 1) - Math.Log(2 * .dVE / (rispv.DT + r3 * lambda) + 1))
                End If
                ' With both insulations, the smaller value, which is the larger reduction, is
                ' kept: r2 -0.05 and r4 -0.08 keep -0.08.
                If (.IsoOR) Then
                    If r2 < r4 Then
                        rispv.DeltaPSI = r2
                    Else
                        rispv.DeltaPSI = r4
                    End If
                Else
                    rispv.DeltaPSI = r4
                End If
            End If

            rispv.sd = .Area
            ' Example: r1 0.5, DeltaPSI -0.1 and B1 5 give U = 0.5 - 0.04 = 0.46.
            rispv.U = r1 + 2 * rispv.DeltaPSI / rispv.B1

            rispv.Hg = .Area * Math.Round(rispv.U, 3) + .perimetro * .PsiPt


        End With
        Return rispv.Hg
    End Function

    ''' <summary>
    ''' Computes r4 = V·Hidr/367.2 and divides it by a factor chosen in four bands of r4. Example: V
    ''' 10 and Hidr 36.72 give r4 = 1, which falls in the band up to 50, so the divisor is 1/25.46
    ''' and the result is 25.46. Above 1000 the divisor is fixed at 0.6. An r4 of 0 makes the
    ''' divisor 0, and the guard returns 0.
    ''' </summary>
    Public Function CalcoloWpoConH2O(V As Single, Hidr As Single) As Single
        Dim res As Single, r3 As Single, r4 As Single
        r3 = 1 * V * Hidr / 367.2
        r4 = r3 'PortataH2O
        If r4 <= 50 Then
            r3 = r3 ^ 0.5 * 1 / 25.46
        ElseIf (r4 > 50 And r4 <= 250) Then
            r3 = r3 ^ 0.26 * 1 / 10.52
        ElseIf (r4 > 250 And r4 <= 1000) Then
            r3 = r3 ^ 0.4 * 1 / 26.23
        ElseIf r4 > 1000 Then
            r3 = 0.6
        End If
        res = 0
        If r3 <> 0 Then
            res = r4 / r3
        End If
        Return res
    End Function


    ''' <summary>
    ''' Linear in the base-10 log of PotenzaTermicaFocolare, a − b·log10(P), with a and b picked by
    ''' TipoIsolamento and negative results clamped to 0. Example: type 0 and P 10 give 1.72 − 0.44
    ''' = 1.28, while P 10000 would give −0.04, clamped to 0. An unlisted type or a nonpositive P
    ''' returns 0.
    ''' </summary>
    Public Function calcolaP1gnEnv(TipoIsolamento As Integer, PotenzaTermicaFocolare As Single) As Single
        Dim a As Single, b As Single, p1gnEnv As Single, r2 As Single

        Select Case TipoIsolamento
            Case 0 ' 20
                a = 1.72
                b = 0.44
            Case 1 ' 40
                a = 3.45
                b = 0.88
            Case 2 ' 70
                a = 6.9
                b = 1.76
            Case 3 ' 80
                a = 8.36
                b = 2.2
            Case 4 ' 100
                a = 10.35
                b = 2.64
        End Select
        If PotenzaTermicaFocolare > 0 Then
            r2 = a - b * (Math.Log(PotenzaTermicaFocolare) / Math.Log(10))
            If r2 < 0 Then r2 = 0
            p1gnEnv = r2
        End If
        Return p1gnEnv

    End Function
    ''' <summary>
    ''' Sets the minimum power to 30% or 50% of PotenzaTermicaFocolare by index and updates the UI.
    ''' Index -1 clears and disables the combo and writes "0,00"; 0 and 1 enable it. When the combo
    ''' has a selection, the textbox gets calcolaWbrMin of that power, e.g. 100 × 0.5 = 50 with
    ''' combo index 3 shows 1. Writing to WPF controls requires the UI thread.
    ''' </summary>
    Public Function calcolaPcnMin(IndiceProspettoB19 As Integer, PotenzaTermicaFocolare As Single, cboProspettoB21 As Controls.ComboBox, txtPotenzaAuxMin As Controls.TextBox) As Single
        Dim PotenzaMinimaAlFocolare As Single
        Select Case IndiceProspettoB19
            Case -1
                cboProspettoB21.SelectedIndex = -1
                cboProspettoB21.IsEnabled = False
                txtPotenzaAuxMin.Text = "0,00"

            Case 0
                cboProspettoB21.IsEnabled = True
                PotenzaMinimaAlFocolare = PotenzaTermicaFocolare * 0.3

            Case 1
                cboProspettoB21.IsEnabled = True
                PotenzaMinimaAlFocolare = PotenzaTermicaFocolare * 0.5
        End Select
        ' For index -1 the combo was just cleared, so this is skipped and 0 is returned.
        If cboProspettoB21.SelectedIndex <> -1 Then
            txtPotenzaAuxMin.Text = calcolaWbrMin(cboProspettoB21.SelectedIndex, PotenzaMinimaAlFocolare)
        End If
        Return PotenzaMinimaAlFocolare
    End Function

    ''' <summary>
    ''' Scales by a fraction chosen by index; an unlisted index gives 0.
    ''' </summary>
    Public Function calcolaWbrMin(indiceProspettoB21 As Integer, PotenzaMinimaAlFocolare As Single) As Single
        Dim WbrMin As Single
        Select Case indiceProspettoB21
            Case 0
                WbrMin = PotenzaMinimaAlFocolare * 0.002
            Case 1
                WbrMin = PotenzaMinimaAlFocolare * 0.003
            Case 2
                WbrMin = PotenzaMinimaAlFocolare * 0.004
            Case 3
                WbrMin = PotenzaMinimaAlFocolare * 0.02
        End Select
        Return WbrMin
    End Function

    ''' <summary>
    ''' Example: 50 gives (100 + 100)/1000 = 0.2.
    ''' </summary>
    Public Function calcolaWaf(PotenzaTermicaFocolare As Single) As Single
        Dim Waf As Single
        Waf = (100 + 2 * PotenzaTermicaFocolare) / 1000
        Return Waf
    End Function

    ''' <summary>
    ''' Computes (d + e·P^n)/1000 with coefficients chosen by tipoApparecchio. For type 0, P 100
    ''' gives (40 + 14.8)/1000 = 0.0548. Type 1 is a pure power law, 45·P^0.48/1000. A nonpositive P
    ''' returns 0.
    ''' </summary>
    Public Function calcolaWbr(tipoApparecchio As Integer, PotenzaTermicaFocolare As Single) As Single
        Dim d As Single, e As Single, n As Object, WbrNom As Single
        'tipi sempre a getto d'aria:
        'canale da fumo a stelo
        'canale da fumo a parete interna
        Select Case tipoApparecchio
            Case 0
                d = 40
                e = 0.148
                n = 1
            Case 1
                d = 0
                e = 45
                n = 0.48
        End Select

        If PotenzaTermicaFocolare > 0 Then
            WbrNom = (d + e * PotenzaTermicaFocolare ^ n) / 1000
        End If
        Return WbrNom
    End Function

    ''' <summary>
    ''' Multiplies Nu by a per-category value from a 17-entry table; Choose is 1-based, hence
    ''' Categoria + 1. A negative category returns 0.
    ''' </summary>
    Public Function volumeAcquaRichiestoNonResidenziali(Categoria As Integer, Nu As Single) As Single
        Dim a As Single = 0

        If Categoria >= 0 Then
            a = Choose(Categoria + 1, 40, 60, 80, 80, 15, 0.2, 8, 50, 10, 0.2, 0, 0.2, 65, 25, 50, 200, 0) 'biblioteca'
            If Categoria = 10 Or Categoria = 16 Then  ' cucine ed uffici
                a = 0
            End If
        End If
        Return a * Nu
    End Function
    ''' <summary>
    ''' Piecewise linear in SuperficieUtile, with breaks at 35, 50 and 200 that join end to end: 35
    ''' gives 50 from both neighbouring pieces, 50 gives about 90 and 200 gives about 250. Example:
    ''' 100 gives 1.067·100 + 36.67 ≈ 143.4.
    ''' </summary>
    Public Function volumeAcquaRichiestoPerResidenziali(SuperficieUtile As Double) As Double

        Dim a As Double, b As Double


        ' The Case Is tests run in order, so each branch covers only the values above the previous
        ' bound.
        Select Case SuperficieUtile
            Case Is <= 35
                a = 0
                b = 50
            Case Is <= 50
                a = 2.667
                b = -43.33
            Case Is <= 200
                a = 1.067
                b = 36.67
            Case Else
                a = 0
                b = 250
        End Select

        Return a * SuperficieUtile + b
    End Function

End Module


''' <summary>
''' Geometry and resistances for one floor, read through With blocks by the floor routines. Each
''' routine reads its own subset: ResPAer and zAer only for ventilated floors, Z for the two
''' basement kinds, and rsiTerr, ResPTerr and rseTerr for the floor below a void or an unheated
''' basement.
''' </summary>
Public Class StrutturaPavInput
    Public Area As Single 'Area Or
    Public perimetro As Single 'perimetro Or
    Public perimetroVE As Single
    Public ctOr As Single
    Public ctVe As Single
    ''' <summary>
    ''' w is Double while DT is Single, so w + lambda·(...) is narrowed on assignment.
    ''' </summary>
    Public w As Double
    Public rsi As Single
    Public rse As Single
    Public ResP As Single
    Public IsoOR As Boolean
    Public lisOR As Single
    Public disOR As Single
    Public dOR As Single
    Public IsoVE As Boolean
    Public lisVE As Single
    Public disVE As Single
    Public dVE As Single
    Public PsiPt As Single
    Public rsiTerr As Single
    Public rseTerr As Single
    Public ResPTerr As Single
    Public ResW As Single
    Public H As Single
    Public n As Single
    Public E As Single
    Public fattV As Single
    Public ResPAer As Single
    Public zAer As Single
    Public Z As Single
    Public rsiVE As Single
    Public rseVE As Single
End Class
Public Class TipoWpo
    Public bPresenti As Boolean = True
    Public tipoFunzionamento As Integer = -1
    Public origineDati As Integer = 1
    Public PortataH2O As Single = 0
    Public prevalenza As Single = 0
    Public Wpo As Single = 0
End Class
