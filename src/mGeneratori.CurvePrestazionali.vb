' Builds the part-load performance curves of a cogeneration unit and turns them into monthly
' thermal, electrical and input energy totals. Each curve is an 11-row, two-column array. Column 0
' holds the load fraction from 1.0 down to 0.0 in steps of 0.1, and column 1 holds the power for
' that row. Column 1 is filled either from semicolon-separated XML lists scaled by 1000 or from
' built-in normalized factors. PrestazioniAlfa1 (monthly demand) and PrestazioniAlfa0 (24 hourly
' powers times the month's days) read the curves through cInterpolazioneLineare objects and the
' DatiCogen record. Helpers derive hourly heating and hot-water load percentages, a monthly XCG
' factor from tabulated bands, and the Aw/Aq weights.
Option Compare Text

Partial Module mGeneratori

    'Impostazione delle curve prestazionali a carico variabile
    Private Sub wCurvePrestazionaliCaricoVariabile(ByVal xProfiloDiCarico As Chilkat.Xml, _
                                                            ByVal TemperaturaRitorno As Double, _
                                                            ByVal PelCGout As Double(,), _
                                                            ByVal PterCGout As Double(,), _
                                                            ByVal PpCGin As Double(,), _
                                                            ByRef numeroelementi As Integer)
        Dim i As Integer
        Dim x As Double
        Dim yTemp As Double
        Dim arr0, arr1
        ' Both arrays have indices 0 to 10, matching the 11 curve rows, so any list read into them
        ' must hold at most 11 values.
        Dim yFiTermBT(10), yFiTermHT(10) As Double
        Dim xMin_HT As Double
        Dim xMin_BT As Double
        Dim xFiTermHTBT As Chilkat.Xml

        'Impostazione delle curve prestazionali a partire da grafici
        'Curva elettrica
        i = -1
        ' The loop writes rows 0 to 10 with load fractions 1.0, 0.9 … 0.0. Math.Round(x, 1)
        ' removes the error that builds up from repeated subtraction, so the axis holds exact
        ' tenths. The arrays are reference types, so these writes reach the caller even though
        ' they are passed ByVal.
        x = 1
        Do
            i = i + 1
            PelCGout(i, 0) = Math.Round(x, 1)                   'Asse X
            PterCGout(i, 0) = PelCGout(i, 0)                    'Asse X per Termica
            PpCGin(i, 0) = PelCGout(i, 0)                       'Asse X per Potenza in input
            x = x + (-0.1)
        Loop While x >= 0.0

        ' Every curve list below is read from this Curve_Di_Resa node, one value per row in the
        ' same order as the axis.
        xFiTermHTBT = mFunctionXml.XMLPointerToPath(xProfiloDiCarico, "Curve_Di_Resa")
        ' Val reads the leading numeric text with a period as decimal separator, and text that is
        ' not numeric gives 0. Each value is multiplied by 1000 when stored.
        arr0 = Split(mFunctionXml.XMLValueFromPath(xFiTermHTBT, "Fi_El"), _
                        ";", , CompareMethod.Text)
        arr1 = Split(mFunctionXml.XMLValueFromPath(xFiTermHTBT, "Fi_P_In"), _
                        ";", , CompareMethod.Text)


        'Imposta le curve elettriche
        For i = 0 To UBound(arr0)                       '0 Element
            ' Row i takes the i-th list value, and rows beyond the list's length keep whatever
            ' column 1 already held.
            PelCGout(i, 1) = Val(arr0(i)) * 1000
        Next
        'Imposta le curve di assorbimento elettrico
        For i = 0 To UBound(arr1)                       '0 Element
            PpCGin(i, 1) = Val(arr1(i)) * 1000
        Next
        'Imposta le curve termiche
        If mFunctionXml.XMLValueFromPath(xProfiloDiCarico, "Condensazione_Fumi") = "True" Then
            ' Code 2 takes the HT thermal curve as it stands and applies the ΔT/return-temperature
            ' uplift. Any other code interpolates between the HT and BT curves at the return
            ' temperature.
            If LoadNum(xProfiloDiCarico.FindChild("Resa_Termica_BT|Codice").Content) = 2.0 Then
                'Potenze Termiche alle temperature richieste
                arr0 = Split(xFiTermHTBT.FindChild("Fi_Term_HT").Content, _
                            ";", , CompareMethod.Text)
                For i = 0 To UBound(arr0)                       '0 Element
                    PterCGout(i, 1) = Val(arr0(i)) * 1000
                Next
                Dim Maggiorazione As Double = 0
                Dim lDTFumiAcqua As Double
                ' Maggiorazione is a percentage uplift: an outdoor unit starts at -1. Each band of
                ' flue-water ΔT and return temperature adds points. For example ΔT 10 and return
                ' 40 give +3, so the factor is 1.03 indoors and 1.02 outdoors. An outdoor unit
                ' outside every band stays at -1 and gets no uplift.
                If xProfiloDiCarico.FindChild("Resa_Termica_BT|Gen_Installato_Esterno").Content = "True" Then
                    Maggiorazione = -1
                End If
                ' The return temperature is replaced by the Temperatura attribute of the HT curve.
                ' The parameter is ByVal, so the caller's value is unchanged.
                TemperaturaRitorno = Val(xProfiloDiCarico.FindChild("Curve_Di_Resa|Fi_Term_HT").GetAttrValue("Temperatura"))
                lDTFumiAcqua = Val(xProfiloDiCarico.FindChild("Resa_Termica_BT|DT_Fumi_Acqua").Content)
                ' The bands are tested in order, so ΔT below 12, 12 to below 24, and 24 to below
                ' 36 each pick one table. A ΔT of 36 or more, or a return temperature above the
                ' last listed bound, adds nothing. For example, ΔT 20 with return 30 adds 4.
                If lDTFumiAcqua < 12 Then
                    Select Case TemperaturaRitorno
                        Case Is <= 35
                            Maggiorazione = Maggiorazione + 7
                        Case Is <= 45
                            Maggiorazione = Maggiorazione + 3
                        Case Is <= 55
                            Maggiorazione = Maggiorazione + 1
                    End Select
                ElseIf lDTFumiAcqua < 24 Then
                    Select Case TemperaturaRitorno
                        Case Is <= 35
                            Maggiorazione = Maggiorazione + 4
                        Case Is <= 45
                            Maggiorazione = Maggiorazione + 2
                        Case Is <= 55
                            Maggiorazione = Maggiorazione + 1
                    End Select
                ElseIf lDTFumiAcqua < 36 Then
                    Select Case TemperaturaRitorno
                        Case Is <= 35
                            Maggiorazione = Maggiorazione + 2
                        Case Is <= 45
                            Maggiorazione = Maggiorazione + 1
                    End Select
                End If
                ' Only a positive total changes the curve. A total of 0, or -1 for an outdoor
                ' unit, leaves the HT values as read.
                If Maggiorazione > 0 Then
                    Maggiorazione = 1 + Maggiorazione / 100
                    ' UBound on the two-dimensional array gives the bound of the first dimension,
                    ' so every row is visited. Rows with zero power stay zero, so unused rows are
                    ' not given a value.
                    For i = 0 To UBound(PterCGout)      '0 Element
                        If PterCGout(i, 1) > 0 Then
                            PterCGout(i, 1) = Math.Round(PterCGout(i, 1) * Maggiorazione, 0)
                        End If
                    Next
                End If
            Else
                'Determina la Tmedia per BT
                arr0 = Split(xFiTermHTBT.FindChild("Fi_Term_HT").Content, _
                            ";", , CompareMethod.Text)
                For i = 0 To UBound(arr0)                       '0 Element
                    yFiTermHT(i) = Val(arr0(i)) * 1000
                Next
                ' xMin_HT and xMin_BT are the temperatures at which the HT and BT lists apply, and
                ' they are the two ends of the interpolation below.
                xMin_HT = Val(xFiTermHTBT.FindChild("Fi_Term_HT").GetAttrValue("Temperatura"))
                arr1 = Split(xFiTermHTBT.FindChild("Fi_Term_BT").Content, _
                             ";", , CompareMethod.Text)
                For i = 0 To UBound(arr1)                       '0 Element
                    yFiTermBT(i) = Val(arr1(i)) * 1000
                Next
                xMin_BT = Val(xFiTermHTBT.FindChild("Fi_Term_BT").GetAttrValue("Temperatura"))

                'Impostazione delle curve (imposta le curve termiche) a tempertura media
                For i = 0 To UBound(arr0)                       '0 Element
                    ' The interpolation is linear in return temperature: BT + (HT − BT)·(T −
                    ' tBT)/(tHT − tBT). For example, BT 50, HT 40, tBT 30, tHT 60 and T 45 give 50
                    ' − 10·0.5 = 45, stored as 45000. T outside the two temperatures extrapolates.
                    ' Equal temperatures make the divisor zero, giving infinite or NaN values.
                    yTemp = (Val(arr1(i)) + ((Val(arr0(i)) - Val(arr1(i))) _
                                            * ((TemperaturaRitorno - xMin_BT) / (xMin_HT - xMin_BT))))
                    PterCGout(i, 1) = Math.Round(yTemp * 1000, 0)      'Imposta la curva termica
                Next
            End If
        Else
            'Condensazione non prevista
            'Potenze Termiche alle temperature richieste
            arr0 = Split(mFunctionXml.XMLValueFromPath(xFiTermHTBT, "Fi_Term_HT"), ";", , CompareMethod.Text)
            ' Without condensation the HT list is used directly, with no uplift and no
            ' interpolation.
            For i = 0 To UBound(arr0)                       '0 Element
                PterCGout(i, 1) = Val(arr0(i)) * 1000
            Next
        End If
        'Numero elemnti delle curve definiti
        i = 0
        ' numeroelementi ends as the highest row from 0 to 10 whose electrical plus input power is
        ' positive, so a zero row in the middle does not stop the scan. For example, lists of 7
        ' values give 6. If no row is positive, the incoming value is kept.
        Do
            yTemp = PelCGout(i, 1) + PpCGin(i, 1)
            If yTemp > 0 Then
                numeroelementi = i
            End If
            i = i + 1
        Loop While i <= 10
    End Sub

    'Calcolo Prestazionale 
    Private Sub PrestazioniAlfa1(ByVal DatiCog As mDatiCalcolo.DatiCogen, _
                                        mese As Integer, _
                                        ByRef lRPter As cInterpolazioneLineare, _
                                        ByRef lRPel As cInterpolazioneLineare, _
                                        ByRef lRPp As cInterpolazioneLineare, _
                                        nElemCurva As Integer,
                                        ByVal Qgnout() As Double, _
                                        iUtilizzo As Integer)
        ' Sets the month's thermal, electrical and input totals from the monthly thermal demand.
        ' The regime depends on FCtermese, the average load fraction: demand / (days·24) / nominal
        ' thermal power. For example, a 31-day month (744 h) with demand 37200 and nominal 100
        ' gives an average of 50 and FCtermese 0.5. nElemCurva is the last valid curve row.
        Dim ry As Double
        Dim nOre As Integer

        DatiCog.QCGterout(mese) = 0
        DatiCog.QCGelout(mese) = 0
        DatiCog.QCGin(mese) = 0
        ' A zero nominal thermal power makes this a division by zero.
        DatiCog.FCtermese = Qgnout(mese) / (mFunctionCalc1.GGMese(mese) * 24) / DatiCog.FiCGteroutnom
        ' Above 1, demand exceeds what the nominal power can deliver, so the unit runs every hour
        ' at row 0 of the curves (load 1.0). In the example with demand 80000, the thermal total
        ' is capped at 744·100 = 74400.
        If DatiCog.FCtermese > 1 Then
            nOre = mFunctionCalc1.GGMese(mese) * 24
            DatiCog.QCGterout(mese) = Math.Round(nOre * DatiCog.FiCGteroutnom, 0)
            DatiCog.QCGelout(mese) = Math.Round(nOre * DatiCog.cPelCGout(0, 1), 0)
            DatiCog.QCGin(mese) = Math.Round(nOre * DatiCog.cPpCGin(0, 1), 0)
        ElseIf DatiCog.FCtermese < DatiCog.FCtermin Then
            'Potenza sempre pari al minimo modulante
            DatiCog.QCGterout(mese) = Qgnout(mese)
            ' The minimum modulating power is floored at the thermal power of the last valid row,
            ' so the curves are never read below their defined data.
            DatiCog.FiCGteroutmin = DatiCog.FiCGteroutnom * DatiCog.FCtermin
            If DatiCog.FiCGteroutmin < DatiCog.cPterCGout(nElemCurva, 1) Then
                DatiCog.FiCGteroutmin = DatiCog.cPterCGout(nElemCurva, 1)
            End If
            ' ResValue on the thermal curve turns the power into the abscissa ry, which then reads
            ' the electrical and input curves. Both results are rounded to whole units.
            ry = lRPter.ResValue(DatiCog.FiCGteroutmin)
            DatiCog.FiCGeloutmin = Math.Round(CDbl(lRPel.ResValue(ry)), 0)
            DatiCog.FiCGpinmin = Math.Round(CDbl(lRPp.ResValue(ry)), 0)
            ' Electrical energy is the demand scaled by the electrical-to-thermal power ratio at
            ' minimum load.
            DatiCog.QCGelout(mese) = Qgnout(mese) * DatiCog.FiCGeloutmin / DatiCog.FiCGteroutmin
            'Recuperi
            If DatiCog.FCtermese > 0 Then
                'Interruzioni in funzione della potenza termica
                ry = 0.005 * (DatiCog.FCtermin / DatiCog.FCtermese) ^ (-1)
            End If
            ' The ^(-1) turns the factor into 0.005·FCtermese/FCtermin. For example, FCtermin 0.5
            ' and FCtermese 0.25 give 0.0025, adding 0.25% to input energy. With zero demand,
            ' Qgnout is zero, so QCGin is zero whatever ry holds.
            DatiCog.QCGin(mese) = Qgnout(mese) * (1 + ry) * DatiCog.FiCGpinmin / DatiCog.FiCGteroutmin
        Else
            'Potenza compresa tra PnTerMod e PnTerNom
            ' The unit modulates at the month's average load, so the curves are read at that power.
            DatiCog.FiCGteroutmin = DatiCog.FiCGteroutnom * DatiCog.FCtermese
            ' This uses the same floor as the minimum branch, so the curves stay within their
            ' valid rows.
            If DatiCog.FiCGteroutmin < DatiCog.cPterCGout(nElemCurva, 1) Then
                DatiCog.FiCGteroutmin = DatiCog.cPterCGout(nElemCurva, 1)
            End If
            ry = lRPter.ResValue(DatiCog.FiCGteroutmin)
            DatiCog.FiCGeloutmin = Math.Round(CDbl(lRPel.ResValue(ry)), 0)
            DatiCog.FiCGpinmin = Math.Round(CDbl(lRPp.ResValue(ry)), 0)
            ' Demand is met, and electricity and fuel scale with it in the ratio of the powers at
            ' that load.
            DatiCog.QCGterout(mese) = Qgnout(mese)
            DatiCog.QCGelout(mese) = Qgnout(mese) * DatiCog.FiCGeloutmin / DatiCog.FiCGteroutmin
            DatiCog.QCGin(mese) = Qgnout(mese) * DatiCog.FiCGpinmin / DatiCog.FiCGteroutmin
        End If

    End Sub

    Private Sub PrestazioniAlfa0(ByVal mese As Integer, _
                                        ByVal DatiCog As mDatiCalcolo.DatiCogen, _
                                        ByRef lRPter As cInterpolazioneLineare, _
                                        ByRef lRPel As cInterpolazioneLineare, _
                                        ByRef lRPp As cInterpolazioneLineare, _
                                        nElemCurva As Integer)
        ' Builds one representative day from 24 hourly powers, adds them up, and multiplies the
        ' daily sums by the month's days. FiHdin and FiWdin must each hold at least 24 values. An
        ' hour is capped at nominal, read from the curves, or set to zero when its load lies below
        ' the curves' last valid row.
        Dim ry As Double
        Dim i As Integer

        DatiCog.QCGterout(mese) = 0.0
        DatiCog.QCGelout(mese) = 0.0
        DatiCog.QCGin(mese) = 0.0
        ' ReDim replaces the hourly arrays with fresh zero-filled 24-element arrays on each call,
        ' so no values carry over from a previous month.
        ReDim DatiCog.FiCGterout(23)
        ReDim DatiCog.FiCGelout(23)
        ReDim DatiCog.FiCGpin(23)
        For i = 0 To 23         '0-Element
            DatiCog.FiCGterout(i) = Math.Round(DatiCog.FiHdin(i) + DatiCog.FiWdin(i), 0)
            DatiCog.FCterm = DatiCog.FiCGterout(i) / DatiCog.FiCGteroutnom
            ' At or above nominal, the hour is clipped to nominal thermal power, and electrical
            ' and input power come from row 0.
            If DatiCog.FCterm >= 1.0 Then
                DatiCog.FiCGterout(i) = DatiCog.FiCGteroutnom
                DatiCog.FiCGelout(i) = DatiCog.cPelCGout(0, 1)
                DatiCog.FiCGpin(i) = DatiCog.cPpCGin(0, 1)
            Else
                ry = lRPter.ResValue(DatiCog.FiCGterout(i))         'x value for curves fy
                ' cPelCGout(nElemCurva, 0) is the lowest load fraction with data. For example,
                ' nElemCurva 6 gives 0.4, so an abscissa of 0.35 switches the unit off for that
                ' hour.
                If ry >= DatiCog.cPelCGout(nElemCurva, 0) _
                            Then
                    DatiCog.FiCGelout(i) = Math.Round(CDbl(lRPel.ResValue(ry)), 0)
                    DatiCog.FiCGpin(i) = Math.Round(CDbl(lRPp.ResValue(ry)), 0)
                Else
                    'Produzione nulla
                    DatiCog.FiCGterout(i) = 0
                    DatiCog.FiCGelout(i) = 0
                    DatiCog.FiCGpin(i) = 0
                End If
            End If
            DatiCog.QCGterout(mese) = DatiCog.QCGterout(mese) + DatiCog.FiCGterout(i)
            DatiCog.QCGelout(mese) = DatiCog.QCGelout(mese) + DatiCog.FiCGelout(i)
            DatiCog.QCGin(mese) = DatiCog.QCGin(mese) + DatiCog.FiCGpin(i)
        Next

        ' The daily sums become monthly totals. For example, a daily thermal sum of 1200 in a
        ' 30-day month gives 36000.
        DatiCog.QCGterout(mese) = mFunctionCalc1.GGMese(mese) * DatiCog.QCGterout(mese)
        DatiCog.QCGelout(mese) = mFunctionCalc1.GGMese(mese) * DatiCog.QCGelout(mese)
        DatiCog.QCGin(mese) = mFunctionCalc1.GGMese(mese) * DatiCog.QCGin(mese)
    End Sub

    'Determina il profilo di carico in Heating
    Private Sub DetProfiloDiCaricoH(ByRef aProfiloH() As Double, _
                                        ByVal xmlg As Chilkat.Xml, _
                                        ByVal mese As Integer)
        ' The weights come from the month's outdoor temperature profile. GetChild(mese − 1) makes
        ' mese 1-based, and the child's first child must hold at least 24 semicolon-separated
        ' values. If either node is missing, aProfiloH keeps the 24 zeros from ReDim.
        Dim x As Double
        Dim i As Integer
        Dim z(23) As String
        Dim xProfiloT As Chilkat.Xml

        ReDim aProfiloH(23)         '0-Element
        xProfiloT = xmlg.GetRoot().FindChild("Output|Profilo_Temperatura_Aria_Esterna")
        If Not xProfiloT Is Nothing Then
            xProfiloT = xProfiloT.GetChild(mese - 1)
            If Not xProfiloT Is Nothing Then
                z = Split(xProfiloT.FirstChild().Content, ";", , CompareMethod.Text)
                x = 0
                For i = 0 To 23
                    ' Hourly weight is the degree-hours below 17, with none when it is warmer. For
                    ' example 7 °C outdoors gives 10. If no hour is below 17, x is zero and every
                    ' share stays zero.
                    aProfiloH(i) = 17 - Val(z(i))
                    If aProfiloH(i) < 0 Then aProfiloH(i) = 0
                    x = x + aProfiloH(i)
                Next
                For i = 0 To 23
                    ' Each weight becomes a percentage of the day's total, so the 24 shares add up
                    ' to 100. For example, a total of 200 degree-hours turns an hour with 10 into
                    ' 5%.
                    If x > 0 Then aProfiloH(i) = 100 * aProfiloH(i) / x        'Valori %
                Next
            End If
        End If
    End Sub
    Private Sub DetProfiloCaricoW(ByRef aProfiloW() As Double)
        ' The 24 fixed hourly shares add up to 100, so they are percentages on the same footing as
        ' the heating profile.
        Dim aCaricoW() As Double = New Double() {2.5, 2.8, 2.8, 0, 0, 0, 13.9, 13.9, 13.9, _
                                                        2.8, 2.8, 2.8, 2.8, 0.7, 0.7, 0.7, 0.7, 13.9, _
                                                        13.9, 2.8, 2.8, 2.8, 0, 0}
        Dim j As Integer

        ' ReDim gives the caller a new 24-element array, so the table itself is never handed out.
        ReDim aProfiloW(23)                      '0-Element
        For j = 0 To 23
            aProfiloW(j) = aCaricoW(j)
        Next
    End Sub

    Private Sub wCalcoloXCGAppendiceH(ByRef pBetaHW() As Double, _
                                            ByRef pAlfa() As Double, _
                                            nModuli As Integer, _
                                            ByRef pXCG() As Double)
        ' For each of the 12 months, a band of pBetaHW selects a four-entry row. Entries 0 to 2
        ' depend on the module count, and entry 3 is the other end. pAlfa then picks one entry or
        ' blends two. Below 0.6 all four entries equal pBetaHW, so XCG equals pBetaHW whatever
        ' pAlfa is.
        Dim i As Integer
        Dim j As Integer
        Dim y1, y2 As Double
        ' mxBetaHW is untyped, so it is an Object, and its elements are read late-bound.
        Dim mxBetaHW

        ReDim pXCG(11)               '0-Element
        For i = 0 To 11              '0-Element
            ' Cases are tested in order and the first match wins, so each band covers values above
            ' the previous bound up to and including its own.
            Select Case pBetaHW(i)
                Case Is < 0.6
                    'XCG uguale per TerMax e TerMin
                    mxBetaHW = New Double() {pBetaHW(i), pBetaHW(i),
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 0.625
                    mxBetaHW = New Double() {0.6, 0.6,
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 0.65
                    mxBetaHW = New Double() {0.605, 0.609,
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 0.7
                    mxBetaHW = New Double() {0.61, 0.615,
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 0.75
                    mxBetaHW = New Double() {0.615, 0.62,
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 0.8
                    mxBetaHW = New Double() {0.62, 0.625,
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 0.9
                    mxBetaHW = New Double() {0.609, 0.63,
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 0.95
                    mxBetaHW = New Double() {0.597, 0.64,
                                                 pBetaHW(i), pBetaHW(i)}
                Case Is <= 1.0
                    mxBetaHW = New Double() {0.48, 0.65,
                                                pBetaHW(i), pBetaHW(i)}
                Case Is <= 1.25
                    mxBetaHW = New Double() {0.285, 0.7,
                                                0.744, 1.0}
                Case Is <= 1.5
                    mxBetaHW = New Double() {0.242, 0.71,
                                                0.751, 1.0}
                Case Is <= 1.75
                    mxBetaHW = New Double() {0.198, 0.72,
                                                0.757, 1.0}
                Case Is <= 2.0
                    mxBetaHW = New Double() {0.165, 0.6,
                                                0.764, 1.0}
                Case Is <= 2.5
                    mxBetaHW = New Double() {0.09, 0.5,
                                                0.77, 1.0}
                Case Is <= 3.0
                    mxBetaHW = New Double() {0.0, 0.4,
                                                0.731, 1.0}
                Case Is <= 4.0
                    mxBetaHW = New Double() {0.0, 0.3,
                                                0.693, 1.0}
                Case Is <= 5.0
                    mxBetaHW = New Double() {0.0, 0.263,
                                                0.654, 1.0}
                Case Is <= 6.0
                    mxBetaHW = New Double() {0.0, 0.227,
                                                0.616, 1.0}
                Case Is <= 7.0
                    mxBetaHW = New Double() {0.0, 0.19,
                                                0.577, 1.0}
                Case Is <= 8.0
                    mxBetaHW = New Double() {0.0, 0.0,
                                                 0.539, 1.0}
                Case Is <= 9.0
                    mxBetaHW = New Double() {0.0, 0.0,
                                                0.5, 1.0}
                Case Is > 9.0
                    ' The Integer zeros convert to Double when they are assigned to pXCG, so this
                    ' band gives 0.
                    mxBetaHW = New Integer() {0, 0, 0, 0}
            End Select
            If pAlfa(i) = 0.0 Then
                ' The entry index is nModuli − 1, capped at 2, so 1, 2 and 3 or more modules use
                ' entries 0, 1 and 2. nModuli must be at least 1.
                j = nModuli - 1
                If j > 2 Then
                    j = 2
                End If
                ' For example, pBetaHW 1.1 with 2 modules selects entry 1, which is 0.7.
                pXCG(i) = mxBetaHW(j)
            ElseIf pAlfa(i) >= 1.0 Then
                j = 3
                ' Entry 3 is 1.0 in every band above 1.0, so in those bands full pAlfa gives XCG
                ' 1.
                pXCG(i) = mxBetaHW(j)
            Else
                j = nModuli - 1
                If j > 2 Then
                    j = 2
                End If
                y1 = mxBetaHW(j)
                j = 3
                y2 = mxBetaHW(j)
                ' With pAlfa between 0 and 1 the result combines the module entry y1 and entry 3
                ' (y2), weighted by 1 - pAlfa and pAlfa.
                pXCG(i) = (1.0 - pAlfa(i)) * y1 + pAlfa(i) * y2
            End If
        Next
    End Sub

    Public Sub calcoloAwAq(ByVal etaT As Double, ByVal etaEl As Double, _
                           ByRef Aw As Single, ByRef Aq As Single)
        ' Aw and Aq are each term's share of the same sum, so together they make 1, apart from
        ' Single rounding. For example, etaEl 0.413 and etaT 0.9 make both terms 1, giving 0.5
        ' each. Both efficiencies at zero give 0/0, which is NaN.
        Aw = etaEl / 0.413 / (etaEl / 0.413 + etaT / 0.9)
        Aq = etaT / 0.9 / (etaEl / 0.413 + etaT / 0.9)
    End Sub

    'Valori di default per curve prestazioni normalizzate
    Private Sub wCurvePrestazionaliNormalizzate(ByVal tipo As Integer, _
                                                     ByVal PCGelnom As Double, _
                                                     ByVal etaEl As Double, _
                                                     ByVal etater As Double, _
                                                     ByVal PelCGout As Double(,), _
                                                     ByVal PterCGout As Double(,), _
                                                     ByVal PpCGin As Double(,), _
                                                     ByRef numeroelementi As Integer)
        Dim i As Integer
        Dim v As Double
        Dim alfa As Double = 1.0
        Dim fct As Double = 1.0

        'Impostazione delle curve prestazionali a partire da grafici
        'Curva elettrica
        i = -1
        v = 1
        Do
            i = i + 1
            PelCGout(i, 0) = Math.Round(v, 1)                   'Asse X
            PterCGout(i, 0) = PelCGout(i, 0)                    'Asse X per Termica
            PpCGin(i, 0) = PelCGout(i, 0)                       'Asse X per Potenza in input
            v = v + (-0.1)
        Loop While v >= 0.0
        'Punto Nominale
        PelCGout(0, 1) = Math.Round(PelCGout(0, 0) * PCGelnom, 3)
        PpCGin(0, 1) = Math.Round(PCGelnom / etaEl, 3)
        PterCGout(0, 1) = Math.Round(PCGelnom * (etater / etaEl), 3)
        numeroelementi = 0
        ' Type 1 fills rows 1 to 9, down to load 0.1, and ends with numeroelementi 9. Any other
        ' type fills rows 1 to 8, down to 0.2, and ends with 8. Rows beyond that keep their
        ' previous column-1 values.
        If tipo = 1 Then
            For i = 1 To 9
                Select Case i
                    Case 1
                        alfa = 1.011
                        fct = 0.929
                    Case 2
                        alfa = 1.0
                        fct = 0.881
                    Case 3
                        alfa = 0.992
                        fct = 0.832
                    Case 4
                        alfa = 0.991
                        fct = 0.774
                    Case 5
                        alfa = 0.991
                        fct = 0.716
                    Case 6
                        alfa = 0.998
                        fct = 0.664
                    Case 7
                        alfa = 0.986
                        fct = 0.592
                    Case 8
                        alfa = 0.983
                        fct = 0.486
                    Case 9
                        alfa = 0.981
                        fct = 0.317
                End Select
                PelCGout(i, 1) = Math.Round(PelCGout(i, 0) * PCGelnom, 3)
                ' Input power is the row factor fct times the nominal input.
                PpCGin(i, 1) = Math.Round(fct * PpCGin(0, 1), 3)        'Modulante
                ' Thermal power is alfa·fct·(nominal electrical + nominal thermal) minus the row's
                ' electrical power. For row 1 of the example: electrical 90, input 0.929·400 =
                ' 371.6, thermal 1.011·0.929·300 − 90 = 191.766.
                PterCGout(i, 1) = Math.Round((alfa * fct * (PCGelnom + PterCGout(0, 1)) - PelCGout(i, 1)), 3)
                numeroelementi = i
            Next
        Else
            For i = 1 To 8
                Select Case i
                    Case 1
                        alfa = 0.991
                        fct = 0.929
                    Case 2
                        alfa = 0.988
                        fct = 0.881
                    Case 3
                        alfa = 0.986
                        fct = 0.876
                    Case 4
                        alfa = 0.983
                        fct = 0.86
                    Case 5
                        alfa = 0.981
                        fct = 0.843
                    Case 6
                        alfa = 0.931
                        fct = 0.83
                    Case 7
                        alfa = 0.881
                        fct = 0.789
                    Case 8
                        alfa = 0.831
                        fct = 0.694
                End Select
                PelCGout(i, 1) = Math.Round(PelCGout(i, 0) * PCGelnom, 3)
                ' Other types use the same formulas as type 1, with their own factors and one row
                ' fewer.
                PpCGin(i, 1) = Math.Round(fct * PpCGin(0, 1), 3)       'Modulante
                PterCGout(i, 1) = Math.Round((alfa * fct * (PCGelnom + PterCGout(0, 1)) - PelCGout(i, 1)), 3)
                numeroelementi = i
            Next
        End If
    End Sub
End Module
