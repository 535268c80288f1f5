Module Mollier

    'Funzioni per calcolare proprieta' dell'aria umida e legate
    'allo stato di aggregazione dell'acqua.

    Dim bq As common.AriaUmida
    ''' <summary>
    ''' Scratch record filled by Psa through Psdbrh; it keeps the last computed state between calls
    ''' and is overwritten on each one.
    ''' </summary>
    Dim br As common.AriaUmida
    ''' <summary>
    ''' Scratch record filled by Tbu through Psdbrh, overwritten on every call.
    ''' </summary>
    Dim bs As common.AriaUmida
    ''' <summary>
    ''' Scratch record filled by Umr through Psdbwb, overwritten on every call.
    ''' </summary>
    Dim bt As common.AriaUmida


    ''' <summary>
    ''' With flag = 0 the Altitude argument is converted and written back into Pressure; with any
    ''' other flag Pressure is converted into Altitude. The other ByRef argument is only read.
    ''' </summary>
    Function ConvPressioneAltezza(ByRef Pressure As Single, ByRef Altitude As Single, ByVal flag As Integer) As Boolean
        Dim j As Integer
        Dim k As Integer
        Dim DX As Single
        Dim ris As Single
        Dim Xin As Single
        ' APchart holds the 13 altitude nodes (-500 to 10000) and AHchart the pressure at each
        ' node, with 101325 at altitude 0; both arrays run from index 0 to 12.
        Dim APchart(12) As Single
        Dim AHchart(12) As Single

        APchart(0) = -500
        AHchart(0) = 107478
        APchart(1) = 0
        AHchart(1) = 101325
        APchart(2) = 500
        AHchart(2) = 95461
        APchart(3) = 1000
        AHchart(3) = 89874
        APchart(4) = 2000
        AHchart(4) = 79495
        APchart(5) = 3000
        AHchart(5) = 70108
        APchart(6) = 4000
        AHchart(6) = 61640
        APchart(7) = 5000
        AHchart(7) = 54020
        APchart(8) = 6000
        AHchart(8) = 47181
        APchart(9) = 7000
        AHchart(9) = 41061
        APchart(10) = 8000
        AHchart(10) = 35600
        APchart(11) = 9000
        AHchart(11) = 30742
        APchart(12) = 10000
        AHchart(12) = 26436

        ' A zero pressure is not converted: the function returns True and leaves Altitude
        ' unchanged, while every other call returns False after writing its result.
        If flag = 1 And Pressure = 0 Then
            ConvPressioneAltezza = True
            Exit Function
        End If

        If (flag = 0) Then
            Xin = Altitude
        Else
            Xin = Pressure
        End If
        ris = 0

        ' Lagrange interpolation through all 13 nodes: for each node k, DX becomes the basis
        ' product of (Xin - x_j)/(x_k - x_j) over j <> k, and ris sums DX times that node's value.
        ' At a node the result is exact, e.g. altitude 0 gives DX = 1 for k = 1 and 0 elsewhere,
        ' so pressure 101325. Inputs outside the table span are extrapolated by the same degree-12
        ' polynomial.
        For k = 0 To 12
            DX = 1

            ' The denominators are differences of distinct table entries, so they are never zero.
            For j = 0 To 12
                If (j <> k) Then
                    If (flag = 0) Then
                        DX = DX * (Xin - APchart(j)) / (APchart(k) - APchart(j))
                    Else
                        DX = DX * (Xin - AHchart(j)) / (AHchart(k) - AHchart(j))
                    End If
                End If
            Next j

            If (flag = 0) Then
                ris = ris + DX * AHchart(k)
            Else
                ris = ris + DX * APchart(k)
            End If
        Next k

        If (flag = 0) Then
            Pressure = ris
        Else
            Altitude = ris
        End If

        ConvPressioneAltezza = False
    End Function

    '--------------------------------------------------------------------------------
    'Inizializza le proprieta' dell'aria umida da pressione, temperatura a bulbo
    'secco e umidita' relativa.
    '--------------------------------------------------------------------------------
    Function Psdbrh(ByVal pb As Double, ByVal db As Double, ByVal rh As Double, ByRef p As common.AriaUmida) As Integer
        ' Relative humidity rh is a percentage. Values above 100 fail with code 4, and the record
        ' is filled only when Wbff converges.
        Dim Pvs As Double
        ' Evita errori
        If rh < 0.001 Then
            ' Keeping rh above zero keeps pv positive, which Dpf needs because it takes the
            ' logarithm of pv.
            rh = 0.001
        End If
        If rh > 100 Then
            ResetAriaUmida(p)
            p.er = 4
            Return p.er
        End If
        Pvs = Pvsf(pb, db)

        ' Inputs within 0.09 of 100 are snapped to exactly saturated, e.g. 99.95 becomes 100.
        If Math.Abs(rh - 100) <= 0.09 Then
            rh = 100
        End If

        ' Vapour pressure is the fraction rh/100 of saturation pressure at db, e.g. rh = 50 with
        ' Pvs = 2000 gives pv = 1000.
        p.pv = rh / 100 * Pvs
        '-----------------------------------------------------
        If ((pb - p.pv) = 0) Then
            ResetAriaUmida(p)
            p.er = 219
            Return p.er
        End If
        ' Humidity ratio from vapour pressure: with pb = 101325 and pv = 1000, w = 0.62198 * 1000
        ' / 100325 ≈ 0.0062.
        p.w = 0.62198 * p.pv / (pb - p.pv)
        '-----------------------------------------------------
        If (pb = 0) Then
            ResetAriaUmida(p)
            p.er = 220
            Return p.er
        End If
        ' Specific volume per unit of dry air, using the dry-air gas constant 287.05, absolute
        ' temperature db + 273.16 and the 1.6078 factor for water vapour. The pb = 0 check above
        ' keeps this division defined.
        p.V = 287.05208099570159 * (db + 273.16) * (1 + 1.6078 * p.w) / pb
        ' Enthalpy of dry air plus vapour: db = 20 and w = 0.0062 give 20.12 + 0.0062 * 2536.6 ≈
        ' 35.85.
        p.H = db * 1.006 + (2501 + 1.83 * db) * p.w
        p.dp = Dpf(p.pv)
        ' Wbff signals non-convergence by returning 1000, which the next check turns into error 8.
        p.wb = Wbff(p.w, db)
        If p.wb > 100 Then
            ResetAriaUmida(p)
            p.er = 8
            Return p.er
        End If
        p.db = db
        ' The wet-bulb search can land slightly above db, so the result is capped at the dry-bulb
        ' temperature.
        If (p.wb > p.db) Then
            p.wb = p.db
        End If
        p.rh = rh
        p.pb = pb
        p.er = 0
        Return p.er
    End Function
    '--------------------------------------------------------------------------------
    'Temperatura di rugiada corrispondente alla pressione di vapore di saturazione.
    'J.G. Proctor, V. Partington
    '--------------------------------------------------------------------------------
    Function Dpf(ByVal pv As Double) As Double
        ' Converts pv to inches of mercury (3386.389 Pa each) and applies a quadratic in ln(x),
        ' using a different fit below x = 0.18036. For pv = 1000, x ≈ 0.2953, z ≈ -1.2198, and the
        ' first branch gives about 6.98. A pv of zero or less has no finite logarithm.
        Dim x As Double ' funzione logaritmica della pressione di vapore
        Dim dpw As Double 'temperatura di rugiada (in C) sulla curva su acqua
        Dim z As Double
        x = pv / 3386.389 ' conversione in Hg
        z = Math.Log(x)
        If (x > 0.18036) Then

            dpw = 26.13722 + z * (16.98833 + z * 1.04961)
        Else
            dpw = 22.21111 + z * (13.81833 + z * 0.49594)
        End If
        Dpf = dpw
    End Function
    '--------------------------------------------------------------------------------
    'Entalpia da pressione, tempertura a bulbo secco e umidita' relativa
    '--------------------------------------------------------------------------------
    Function Hdbrh(ByVal pb As Double, ByVal db As Double, ByVal rh As Double) As Double
        ' Returns 0 whenever Psdbrh reports any error, otherwise the enthalpy left in the shared
        ' record bq.
        If (Psdbrh(pb, db, rh, bq) <> 0) Then
            Hdbrh = 0
        Else
            Hdbrh = bq.H
        End If
    End Function
    '-----------------------------------------------------------------------------------
    'Densita dell'aria da pressione, tempertura a bulbo secco e umidita' relativa
    '-----------------------------------------------------------------------------------
    Function Psa(ByVal pb As Double, ByVal db As Double, ByVal rh As Double) As Double
        ' Falls back to the fixed density 1.2 when Psdbrh fails, otherwise returns the reciprocal
        ' of the specific volume in br.
        If (Psdbrh(pb, db, rh, br) <> 0) Then
            Psa = 1.2
        Else
            Psa = 1 / br.V
        End If
    End Function

    '--------------------------------------------------------------------------------
    ' Inizializza le proprieta' dell'aria umida da Pressione (pb), Temperatura a
    ' bulbo secco (db),Temperatura di rugiada (dp).
    '--------------------------------------------------------------------------------
    Function Psdbdp(ByVal pb As Double, ByVal db As Double, ByVal dp As Double, ByRef p As common.AriaUmida) As Integer
        ' A dew point above the dry bulb fails with code 5, since air cannot hold more vapour than
        ' saturation at db.
        Dim Pvs As Double
        If (dp > db) Then
            ResetAriaUmida(p)
            p.er = 5
            Return p.er
        End If
        ' Actual vapour pressure equals the saturation pressure at the dew point.
        p.pv = Pvsf(pb, dp)
        '-------------------------------------------------------------
        Pvs = Pvsf(pb, db)
        If (Pvs = 0) Then
            ResetAriaUmida(p)
            p.er = 210
            Return p.er
        End If
        p.rh = p.pv / Pvs * 100
        '-------------------------------------------------------------
        If ((pb - p.pv) = 0) Then
            ResetAriaUmida(p)
            p.er = 211
            Return p.er
        End If
        p.w = 0.62198 * p.pv / (pb - p.pv)
        '-------------------------------------------------------------
        If (pb = 0) Then
            ResetAriaUmida(p)
            p.er = 212
            Return p.er
        End If
        ' After this line rh is computed a second time from a fresh Pvsf call, giving the same
        ' value as the assignment above.
        p.V = 287.05208099570159 * (db + 273.16) * (1 + 1.6078 * p.w) / pb
        '-------------------------------------------------------------
        If (Pvsf(pb, db) = 0) Then
            ResetAriaUmida(p)
            p.er = 213
            Return p.er
        End If
        p.rh = p.pv / Pvsf(pb, db) * 100
        '-------------------------------------------------------------
        p.dp = Dpf(p.pv)
        p.H = db * 1.006 + (2501 + 1.83 * db) * p.w
        p.wb = Wbff(p.w, db)
        If p.wb > 100 Then
            ResetAriaUmida(p)
            p.er = 8
            Return p.er
        End If
        p.pb = pb
        p.db = db
        ' The caller's dp is stored last, replacing the Dpf estimate written a few lines earlier,
        ' so the record keeps the input dew point exactly.
        p.dp = dp
        p.er = 0
        Return p.er
    End Function
    '--------------------------------------------------------------------------------
    'Inizializza le proprieta' dell'aria umida da:
    'Pressione (pb), Temperatura a bulbo secco (db),Umidita' assoluta (w).
    '--------------------------------------------------------------------------------
    Function Psdbw(ByVal pb As Double, ByVal db As Double, ByVal w As Double, ByRef p As common.AriaUmida) As Integer

        ' Both a negative w and a w above saturation at db return the same code 6.
        Dim Pvs As Double
        Dim w1 As Double
        If (w < 0) Then
            ResetAriaUmida(p)
            p.er = 6
            Return p.er
        End If

        ' Evita errori

        If (w < 0.0000001) Then
            ' Raising a zero w to 1e-7 keeps pv positive for the logarithm in Dpf.
            w = 0.0000001
        End If

        Pvs = Pvsf(pb, db)
        If (pb - Pvs = 0) Then
            ResetAriaUmida(p)
            p.er = 214
            ' errore nullo
            Return p.er
        End If
        ' w1 is the saturation humidity ratio at db; any larger w would be supersaturated.
        w1 = 0.62198 * Pvs / (pb - Pvs)
        If (w > w1) Then
            ResetAriaUmida(p)
            p.er = 6
            Return p.er
        End If
        p.H = db * 1.006 + (2501 + 1.83 * db) * w
        If (pb = 0) Then
            ResetAriaUmida(p)
            p.er = 215
            Return p.er
        End If
        p.V = 287.05208099570159 * (db + 273.16) * (1 + 1.6078 * w) / pb
        If (0.62198 + w = 0) Then
            ResetAriaUmida(p)
            p.er = 216
            Return p.er
        End If
        ' Inverse of the humidity-ratio formula: w = 0.0062 at pb = 101325 gives pv ≈ 628.2 /
        ' 0.62818 ≈ 1000.
        p.pv = w * pb / (0.62198 + w)
        Pvs = Pvsf(pb, db)
        If (Pvs = 0) Then
            ResetAriaUmida(p)
            p.er = 217
            Return p.er
        End If
        p.rh = p.pv / Pvs * 100
        p.wb = Wbff(w, db)
        If p.wb > 100 Then
            ResetAriaUmida(p)
            p.er = 8
            Return p.er
        End If
        p.dp = Dpf(p.pv)
        p.pb = pb
        p.db = db
        p.w = w
        p.er = 0
        Return p.er
    End Function


    ''' <summary>
    ''' Derives the state from dry-bulb and wet-bulb temperatures. Codes 1 and 2 reject a wet bulb
    ''' above db or below the lowest value reachable at db, and the 20x codes guard divisions by
    ''' zero.
    ''' </summary>
    Function Psdbwb(ByVal pb As Double, ByVal db As Double, ByVal wb As Double, ByRef p As common.AriaUmida) As Integer

        Dim Pvstb As Double ' pressione di vapore di saturazione a wb
        Dim dp0 As Double ' temperatura di rugiada a 1 Atm.
        'con pv a umidita' nulla.
        Dim wsat0 As Double 'umidita' assoluta a saturazione alla
        'temperatura di rugiada dp0

        Dim Alpha As Double
        Dim Beta As Double
        Dim gamma As Double

        ' Pvstb is the saturation vapour pressure at the wet-bulb temperature, used both for
        ' saturated air and for wsat0.
        Pvstb = Pvsf(pb, wb)

        ' The record is cleared up front, so fields this routine never sets, such as Temp, stay
        ' zero even on success.
        ResetAriaUmida(p)
        If db < wb Then
            ResetAriaUmida(p)
            p.er = 1
            Return p.er
        End If
        If (db = wb) Then
            ' When db equals wb the air is saturated, so its vapour pressure is the saturation
            ' value at wb.
            p.pv = Pvstb
        Else
            ' Wbff with zero humidity ratio gives the wet bulb of perfectly dry air at db, the
            ' lowest wet bulb any real state can have.
            dp0 = Wbff(0, db)
            If (dp0 > 100) Then
                ResetAriaUmida(p)
                p.er = 8
                Return p.er
            End If
            '----------------------------------
            If (wb < dp0) Then
                ResetAriaUmida(p)
                p.er = 2
                Return p.er
            End If
            '-----------------------------------------------------
            If (pb - Pvstb = 0) Then
                ResetAriaUmida(p)
                p.er = 200
                'evita divisione per zero
                Return p.er
            End If
            wsat0 = 0.62198 * Pvstb / (pb - Pvstb)
            Alpha = 2501 + 1.83 * db - 4.194 * wb
            Beta = 1.006 * (wb - db) + wsat0 * (2501 - 2.364 * wb)

            If (Alpha = 0) Then
                ResetAriaUmida(p)
                p.er = 201
                'evita divisione per zero
                Return p.er
            End If
            ' Beta / Alpha is the humidity ratio that the wet-bulb energy balance yields, the same
            ' expression Wbff tests. Dividing by 0.62198 gives pv/(pb - pv).
            gamma = Beta / (Alpha * 0.62198)
            '------------------------------------------------
            If (1 + gamma = 0) Then
                ResetAriaUmida(p)
                p.er = 202
                'evita divisione per zero
                Return p.er
            End If

            ' Solving gamma = pv/(pb - pv) for pv gives pb * gamma/(1 + gamma), the inverse of the
            ' humidity-ratio formula.
            p.pv = Math.Abs(pb * gamma / (1 + gamma))
        End If
        If ((pb - p.pv) = 0) Then
            ResetAriaUmida(p)
            p.er = 203
            ' errore nullo
            Return p.er
        End If
        p.w = 0.62198 * p.pv / (pb - p.pv)
        If (pb = 0) Then
            ResetAriaUmida(p)
            p.er = 204
            Return p.er
        End If
        p.V = 287.05208099570159 * (db + 273.16) * (1 + 1.6078 * p.w) / pb
        If (Pvsf(pb, db) = 0) Then
            ResetAriaUmida(p)
            p.er = 205
            Return p.er
        End If
        p.rh = p.pv / Pvsf(pb, db) * 100
        p.dp = Dpf(p.pv)
        p.H = db * 1.006 + (2501 + 1.83 * db) * p.w
        p.db = db
        p.wb = wb
        p.pb = pb
        p.er = 0
        Return p.er
    End Function
    ''' <summary>
    ''' Derives the state from dew point and enthalpy H. Dew point fixes pv and w, and the enthalpy
    ''' equation is then solved for the dry-bulb temperature.
    ''' </summary>
    Function Psdph(ByVal pb As Double, ByVal dp As Double, ByVal H As Double, ByRef p As common.AriaUmida) As Integer
        Dim Hs As Double
        p.pv = Pvsf(pb, dp)
        If (pb - p.pv = 0) Then
            ResetAriaUmida(p)
            p.er = 206
            ' errore nullo per divisione per zero
            Return p.er
        End If
        p.w = 0.62198 * p.pv / (pb - p.pv)
        '-----------------------------------------------------
        Hs = 1.006 * dp + (2501 + 1.83 * dp) * p.w - 0.0001
        If (H < Hs) Then
            ResetAriaUmida(p)
            p.er = 3
            'Entalpia errata (minore di quella a saturazione)
            Return p.er
        End If
        '-----------------------------------------------------

        If (1.006 + 1.83 * p.w = 0) Then
            ResetAriaUmida(p)
            p.er = 207
            ' errore nullo per divisione per zero
            Return p.er
        End If
        ' Solving H = 1.006 db + w (2501 + 1.83 db) for db: H = 35.85 with w = 0.0062 gives (35.85
        ' - 15.506) / 1.017346 ≈ 20.0.
        p.db = (H - 2501 * p.w) / (1.006 + 1.83 * p.w)
        '-----------------------------------------------------
        p.wb = Wbff(p.w, p.db)
        If p.wb > 100 Then
            ResetAriaUmida(p)
            p.er = 8
            Return p.er
        End If
        If (pb = 0) Then
            ResetAriaUmida(p)
            p.er = 208
            Return p.er
        End If
        p.V = 287.05208099570159 * (p.db + 273.16) * (1 + 1.6078 * p.w) / pb
        '-----------------------------------------------------
        If (Pvsf(pb, p.db) = 0) Then
            ResetAriaUmida(p)
            p.er = 209
            Return p.er
        End If
        p.rh = p.pv / Pvsf(pb, p.db) * 100
        p.pb = pb
        p.dp = dp
        p.H = H
        p.er = 0
        Return p.er
    End Function

    '--------------------------------------------------------------------------------
    'Pressione di vapore di saturazione in funzione della pressione dell'aria e del-
    'la temperatura.
    'ASHRAE 1977
    '--------------------------------------------------------------------------------
    Function Pvsf(ByVal pb As Double, ByVal Temp As Double) As Double
        ' Evaluates a logarithmic saturation correlation, with one set of terms over liquid water
        ' at or above 0 °C and another over ice below, and returns pb times 10^Beta. At Temp = 0
        ' every term but -2.2195983 vanishes in both branches, so the two branches meet there, and
        ' pb = 101325 gives about 611.
        Dim Beta As Double 'risultato finale
        Dim Alf1 As Double 'addendo acqua liquida
        Dim Alf2 As Double 'secondo addendo acqua liquida
        Dim Alf3 As Double 'terzo addendo acqua liquida
        Dim Alf4 As Double 'quarto addendo acqua liquida
        Dim Txx1 As Double 'temperatura in K
        Dim Gacqua As Double 'TTT0/Txx1
        Dim Halacqua As Double '1-TTT0/Txx1
        Dim Hlacqua As Double '1-Txx1/TTT0


        Txx1 = Temp + 273.16
        ' At -273.16 the absolute temperature is zero, so pb is returned instead of dividing by
        ' it.
        If (Txx1 = 0) Then
            Pvsf = pb
            Exit Function
        End If
        Gacqua = 273.16 / Txx1
        Halacqua = 1 - Gacqua
        If (Gacqua = 0) Then
            Pvsf = pb
            Exit Function
        End If
        Hlacqua = 1 - 1 / Gacqua
        ' Txx1 equal to 273.16, i.e. Temp = 0, takes the liquid-water branch.
        If Txx1 >= 273.16 Then
            Alf1 = 10.79586 * Halacqua - 2.2195983
            Alf2 = 5.02808 * System.Math.Log10(Gacqua)
            Alf3 = 0.00015047 * (1 - System.Math.Pow(10, 8.29692 * Hlacqua))
            Alf4 = 0.00042873 * (System.Math.Pow(10, 4.76955 * Halacqua) - 1)

        Else ' Temperatura < 0
            Alf1 = 9.096936 * Halacqua
            Alf2 = -3.56654 * System.Math.Log10(Gacqua)
            Alf3 = 0.876817 * Hlacqua
            Alf4 = -2.2195983
        End If
        Beta = Alf1 + Alf2 + Alf3 + Alf4
        Pvsf = pb * System.Math.Pow(10, Beta)
    End Function
    '--------------------------------------------------------------------------------
    'Reset delle proprieta' dell'aria umida
    '--------------------------------------------------------------------------------
    Public Sub ResetAriaUmida(ByRef p As common.AriaUmida)
        ' Zeroes every numeric property but leaves er alone; each caller sets er right after
        ' resetting.
        p.db = 0
        p.wb = 0
        p.dp = 0
        p.pb = 0
        p.pv = 0
        p.w = 0
        p.H = 0
        p.V = 0
        p.rh = 0
        p.Temp = 0
    End Sub

    '--------------------------------------------------------------------------------
    'Temperatura a bulbo umido da pressione, tempertura a bulbo secco e umidita'
    'relativa
    '--------------------------------------------------------------------------------
    Function Tbu(ByVal pb As Double, ByVal db As Double, ByVal rh As Double) As Single
        ' The wet bulb is narrowed to Single; 0 is returned when Psdbrh fails.
        If (Psdbrh(pb, db, rh, bs) <> 0) Then
            Tbu = 0
        Else
            Tbu = bs.wb
        End If
    End Function
    '--------------------------------------------------------------------------------
    'Umidita' relativa funzione di pressione, temp. a bulbo secco e temp. a bulbo umido
    '--------------------------------------------------------------------------------
    Function Umr(ByVal pb As Double, ByVal db As Double, ByVal wb As Double) As Integer
        ' The relative humidity is converted to Integer on return, so the percentage is rounded to
        ' a whole number; 0 also marks a failed Psdbwb.
        If (Psdbwb(pb, db, wb, bt) <> 0) Then
            Umr = 0
        Else
            Umr = bt.rh
        End If
    End Function
    '--------------------------------------------------------------------------------
    'Temperatura a bulbo umido da umidita' assoluta, temperatura a bulbo secco
    'e pressione atmosferica.
    '--------------------------------------------------------------------------------
    Function Wbff(ByVal w As Double, ByVal db As Double) As Double
        ' Finds the wet-bulb temperature te whose wet-bulb energy balance gives humidity ratio w
        ' at dry bulb db, returning 1000 if it cannot. It first steps te up from db by 0.5 (at
        ' most 10 tries) while w still exceeds the implied ratio. It then steps down by 1 (at most
        ' 100 tries) until the residual changes sign, and finally interpolates linearly.
        Dim j As Integer
        Dim w1 As Double
        Dim te As Double
        Dim i As Integer
        Dim te1 As Double
        Dim delta As Double
        Dim ws As Double
        Dim cost As Double
        Dim costo As Double
        Dim s As Double
        Dim sn As Double
        Dim t As Double
        j = 0
        i = 0
        te = db
        Do
            cost = Xsat(te)
            ' A zero saturation ratio from Xsat makes the search meaningless, so the 1000 failure
            ' value is returned.
            If cost = 0 Then
                Wbff = 1000
                Exit Function
            End If
            ' At or below -12 the iteration is skipped and a one-step linear estimate from the
            ' saturation ratio is returned instead.
            If te <= -12 Then
                Wbff = te - 2 * (cost - w) / cost
                Exit Function
            End If
            j += 1
            If j > 10 Then
                Wbff = 1000
                Exit Function
            End If
            s = 2501 + 1.83 * db - 4.194 * te
            If s = 0 Then
                Wbff = 1000
                Exit Function
            End If
            t = 1.006 * (te - db)
            ' costo is the humidity ratio implied if te were the wet bulb; sn = w - costo is
            ' positive when the true wet bulb lies above te.
            costo = (cost * (2501 - 2.364 * te) + t) / s
            sn = w - costo
            ' A residual within 0.00003 counts as converged.
            If System.Math.Abs(sn) <= 0.00003 Then
                Wbff = te
                Exit Function
            End If
            If sn > 0 Then
                te += 0.5
            Else
                ' Here sn is negative, so the root lies below te and the downward bracket search
                ' takes over with sn as the upper residual.
                Exit Do
            End If
        Loop
        Do
            i += 1
            If i > 100 Then
                Wbff = 1000
                Exit Function
            End If
            te1 = te - 1
            ws = Xsat(te1)
            s = 2501 + 1.83 * db - 4.194 * te1
            If s = 0 Then
                Wbff = 1000
                Exit Function
            End If
            t = 1.006 * (te1 - db)
            delta = (ws * (2501 - 2.364 * te1) + t) / s
            w1 = w - delta
            If System.Math.Abs(w1) <= 0.00003 Then
                Wbff = te1
                Exit Function
            End If


            'calcola la temp tra te e te1 al punto di intersezione col
            'cerchio corrispondente a w tra le 2 isoentalpiche relative a te e te1
            If (sn * w1) = 0 Then
                ' Only one of the two residuals can be zero here, and the temperature with the
                ' zero residual is returned.
                If sn = 0 Then
                    Wbff = te
                    Exit Function
                End If
                Wbff = te1
                Exit Function
            End If
            ' A sign change brackets the root, which is placed by linear interpolation. For
            ' example sn = -0.0002 and w1 = 0.0006 give cost = 1/3 and te1 + 0.75, closer to te
            ' whose residual is smaller.
            If sn * w1 < 0 Then
                cost = System.Math.Abs(sn / w1)
                Wbff = (te1 * cost + te) / (1 + cost)
                Exit Function
            End If
            ' With no sign change the bracket slides down one degree, and the lower residual
            ' becomes the upper one.
            te = te1
            sn = w1
        Loop
    End Function

    '----------------------------------------------------------------------------
    'Umidita' assoluta dell'aria saturata alla temperatura Temp.
    '----------------------------------------------------------------------------
    Function Xsat(ByVal Temp As Double) As Double
        ' Saturation humidity ratio as a degree-7 polynomial in y = Temp + 11, evaluated by
        ' Horner's scheme from B(7) down to B(0). At Temp = -11 it returns B(0) = 0.0015036368. It
        ' takes no pressure argument, so its result does not vary with pb.
        Dim B(7) As Double
        Dim i As Integer
        Dim x As Double
        Dim y As Double
        B(0) = 0.0015036368
        B(1) = 0.00008775590700000001
        B(2) = 0.000017497041
        B(3) = -0.0000011118891000000002
        B(4) = 0.000000056661490999999995
        B(5) = -0.0000000013317504999999998
        B(6) = 0.000000000016671702
        B(7) = -0.000000000000080607734
        y = Temp + 11
        i = 7
        x = B(7)
        Do While i > 0
            i = i - 1
            x = x * y + B(i)
        Loop
        Xsat = x
    End Function
End Module
