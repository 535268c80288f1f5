' Computes monthly solar irradiation on a tilted, possibly shaded surface, and turns a
' solar-thermal generator's output into two subsystem records: one for space heating (H arrays,
' Genaux_Unit) and one for hot water (W arrays, Genaux_ACS). wIrradianza works alone and none of
' the other code here calls it. It scales the horizontal beam and diffuse totals by a beam ratio,
' which it builds by integrating over sunlit hour-angle intervals after cutting out the intervals
' shaded by obstructions. gSolareTermico reads the generator XML and calls pSolareTermico, then
' wPerditeSolareTermico for storage and back-up distribution losses. From these it derives the
' monthly back-up demand and renewable share, and registers both records in DatiC under the
' generator's guid. Option Compare Text makes every string equality here case-insensitive,
' including the "True" flags, the "Zona" test and the Descrizione match.
Option Compare Text
Partial Module mGeneratori

    ''' <summary>
    ''' Returns 0 when xNode1 is Nothing or an obstruction node is missing, because the whole
    ''' computation sits inside the If and the early exits jump past the assignment. mese is a month
    ''' index from 0 to 11, and Azimut, lat and Inclinazione are in degrees and are converted to
    ''' radians below.
    ''' </summary>
    Public Function wIrradianza(xNode1 As Chilkat.Xml, mese As Integer, Hdiffuso As Double, _
                                Hdiretto As Double, Azimut As Double, lat As Double, _
                                riflettanza As Double, Optional Inclinazione As Double = 90) As Single
        'Algoritmo di Hay- http://dx.doi.org/10.1016/j.solener.2012.05.015
        'Xml Ostruzioni di tutte le finestre 
        'Radiazione diffusa Hdiffuso
        'Radiazione diretta Hdiretto
        'Azimut della parete
        'Latitudine
        'Riflettanza
        'Inclinazione
        'Verificato anche http://pveducation.org/pvcdrom/properties-of-sunlight/calculation-of-solar-insolation
        ' AngoloOrario- http://pveducation.org/pvc+drom/properties-of-sunlight/calculation-of-solar-insolation (affidabile)
        Dim riflet As Single = riflettanza
        Dim Phi As Double
        Dim n As Double
        Dim x As Double
        Dim Beta, Gamma As Double
        Dim Decl, wn, wMinAux, wMaxAux, wMinAltAux As Double
        Dim wMin, wMax As Double
        Dim i, j, k, Numo As Integer
        Dim A, B, C, D, E As Double
        Dim AP, BP, CP, DP As Double
        Dim wMinAlt, wMaxAlt As Double
        Dim tmp(2) As Double
        Dim hp, hm, kp, Lp, Mp As Double
        Dim Iad As Double
        Dim wocc As Double
        Dim appoOstr As Chilkat.Xml

        ' Each ostr row holds one obstruction: column 0 from Azimut_Scomparire, column 1 from
        ' Azimut_Apparire, column 2 the Altezza in degrees, with room for nine rows. appoOstrMin
        ' first holds each obstruction's hour-angle start and end, then becomes the compacted list
        ' of shaded intervals with a flag in column 2. wMinMax receives the unshaded gaps.
        Dim ostr(8, 2) As Double
        Dim appoOstrMin(8, 2) As Double
        Dim wMinMax(10, 1) As Double

        If xNode1 IsNot Nothing Then
            Numo = CInt(LoadNum(XMLValueFromPath(xNode1, "Ostruzioni|Numero_Ostruzioni")))
            If Numo <> 0 Then
                xNode1 = xNode1.FindChild("Ostruzioni")
                If xNode1 Is Nothing Then GoTo uscita
                appoOstr = xNode1.FindChild("Ostruzione")
                If appoOstr Is Nothing Then GoTo uscita
                ' Walks Numo consecutive Ostruzione siblings in document order, so the count must
                ' match the nodes present.
                For i = 0 To Numo - 1
                    ostr(i, 0) = LoadNum(appoOstr.FindChild("Azimut_Scomparire").Content)
                    ostr(i, 1) = LoadNum(appoOstr.FindChild("Azimut_Apparire").Content)
                    ostr(i, 2) = LoadNum(appoOstr.FindChild("Altezza").Content)
                    appoOstr = appoOstr.NextSibling()
                Next
            End If

            ' Each month index gets a fixed day of the year; any other mese leaves n at 0.
            Select Case mese
                Case 0 : n = 17
                Case 1 : n = 47
                Case 2 : n = 75
                Case 3 : n = 105
                Case 4 : n = 135
                Case 5 : n = 162
                Case 6 : n = 198
                Case 7 : n = 228
                Case 8 : n = 258
                Case 9 : n = 288
                Case 10 : n = 318
                Case 11 : n = 344
            End Select
            Phi = lat * Math.PI / 180
            Beta = Inclinazione * Math.PI / 180
            Gamma = Azimut * Math.PI / 180
            ' Solar declination in radians for day n, taken from a sine of (284 + n) over a
            ' 365-day year.
            Decl = 0.40927971 * Math.Sin(2 * Math.PI * (284 + n) / 365)
            ' For hour angle ω, the cosine of the incidence angle on the tilted, rotated surface
            ' is A + B·cos ω + C·sin ω, and on the horizontal it is D + E·cos ω. Integrals of
            ' these over hour-angle intervals give the beam ratio.
            A = Math.Sin(Decl) * (Math.Sin(Phi) * Math.Cos(Beta) - Math.Cos(Phi) * Math.Sin(Beta) * Math.Cos(Gamma))
            B = Math.Cos(Decl) * (Math.Cos(Phi) * Math.Cos(Beta) + Math.Sin(Phi) * Math.Sin(Beta) * Math.Cos(Gamma))
            C = Math.Cos(Decl) * (Math.Sin(Beta) * Math.Sin(Gamma))
            D = Math.Sin(Decl) * Math.Sin(Phi)
            E = Math.Cos(Decl) * Math.Cos(Phi)
            wMinAltAux = 0
            x = -Math.Tan(Decl) * Math.Tan(Phi)
            ' This is arccos(x) written with an arctangent, so wn is the sunset hour angle and
            ' daylight spans -wn to wn; it needs |x| below 1. Example: Decl 0 gives x 0 and wn =
            ' π/2.
            wn = Math.Atan(-x / Math.Sqrt(-x * x + 1)) + Math.PI / 2
            ' Substituting t = tan(ω/2) turns A + B·cos ω + C·sin ω = 0 into (A−B)t² + 2Ct + (A+B)
            ' = 0, whose quarter-discriminant is DP. hm and hp are the two hour angles where the
            ' sun crosses the surface's plane.
            DP = Math.Pow(B, 2) + Math.Pow(C, 2) - Math.Pow(A, 2)
            If DP > 0 Then
                hm = Math.Atan((-C - Math.Sqrt(DP)) / (A - B)) * 2
                hp = Math.Atan((-C + Math.Sqrt(DP)) / (A - B)) * 2
                ' The expression is the derivative of the incidence cosine. If it is rising at hm,
                ' the surface enters sunlight there, so hm starts the lit interval and hp ends it.
                If Math.Cos(hm) * C - Math.Sin(hm) * B > 0 Then
                    wMin = hm
                    wMax = hp
                Else
                    wMin = hp
                    wMax = hm
                End If
            Else
                ' With no crossing, the incidence cosine keeps one sign. Its noon value A + B
                ' chooses between a whole lit day (-wn to wn) and an empty interval (wn to wn).
                If A + B > 0 Then
                    wMin = -wn
                Else
                    wMin = wn
                End If
                wMax = wn
            End If
            ' Intersects the surface's lit interval with daylight, -wn to wn. wMin greater than
            ' wMax means the lit interval wraps through ±π and can leave two pieces.
            If wMin <= -wn Then
                wMinAux = -wn
                If wMax > wn Then wMaxAux = wn Else wMaxAux = wMax
            Else
                If wMax > wn Then
                    wMinAux = wMin
                    wMaxAux = wn
                Else
                    If wMin <= wMax Then
                        wMinAux = wMin
                        wMaxAux = wMax
                    Else
                        If wMin <= wn Then
                            If wMax >= -wn Then
                                wMinAltAux = wMax - -wn + (wn - wMin)
                                kp = Math.Sin(wMax) - Math.Sin(-wn) + (Math.Sin(wn) - Math.Sin(wMin))
                                Lp = Math.Cos(wMax) - Math.Cos(-wn) + (Math.Cos(wn) - Math.Cos(wMin))
                                Mp = A * wMinAltAux + B * kp - C * Lp
                            Else
                                wMinAux = wMin
                                wMaxAux = wn
                            End If
                        Else
                            If wMax > -wn Then
                                wMinAux = -wn
                                wMaxAux = wMax
                            Else
                                ' The lit interval lies wholly outside daylight, and the empty
                                ' interval makes Mp 0.
                                wMinAux = 0
                                wMaxAux = 0
                            End If
                        End If
                    End If
                End If
            End If
            If wMinAltAux = 0 Then Mp = A * (wMaxAux - wMinAux) + B * (Math.Sin(wMaxAux) - Math.Sin(wMinAux)) - C * (Math.Cos(wMaxAux) - Math.Cos(wMinAux))
            ' Shading pass. Each obstruction's two azimuth edges become hour angles, and the
            ' interval between them is kept as shaded only when the sun stays below the
            ' obstruction's height. wMinAlt and wMaxAlt keep the unshaded lit interval as the
            ' bounds.
            If Numo > 0 Then
                ' Each edge is treated as a vertical plane whose azimuth is the edge azimuth +90
                ' (column 0) or −90 (column 1). The same root-finding as above then gives the hour
                ' angle at which the sun crosses that azimuth.
                Beta = 90 * Math.PI / 180
                wMinAlt = wMinAux
                wMaxAlt = wMaxAux
                k = 0
                For i = 0 To Numo - 1
                    For j = 0 To 1
                        If j = 1 Then
                            Gamma = (ostr(i, j) - 90) * Math.PI / 180
                        Else
                            Gamma = (ostr(i, j) + 90) * Math.PI / 180
                        End If
                        AP = Math.Sin(Decl) * (Math.Sin(Phi) * Math.Cos(Beta) - Math.Cos(Phi) * Math.Sin(Beta) * Math.Cos(Gamma))
                        BP = Math.Cos(Decl) * (Math.Cos(Phi) * Math.Cos(Beta) + Math.Sin(Phi) * Math.Sin(Beta) * Math.Cos(Gamma))
                        CP = Math.Cos(Decl) * (Math.Sin(Beta) * Math.Sin(Gamma))
                        D = Math.Sin(Decl) * Math.Sin(Phi)
                        E = Math.Cos(Decl) * Math.Cos(Phi)
                        x = -Math.Tan(Decl) * Math.Tan(Phi)
                        wn = Math.Atan(-x / Math.Sqrt(-x * x + 1)) + Math.PI / 2
                        DP = Math.Pow(BP, 2) + Math.Pow(CP, 2) - Math.Pow(AP, 2)
                        If DP > 0 Then
                            hm = Math.Atan((-CP - Math.Sqrt(DP)) / (AP - BP)) * 2
                            hp = Math.Atan((-CP + Math.Sqrt(DP)) / (AP - BP)) * 2
                            If Math.Cos(hm) * CP - Math.Sin(hm) * BP > 0 Then
                                wMin = hm
                                wMax = hp
                            Else
                                wMin = hp
                                wMax = hm
                            End If
                        Else
                            If AP + BP > 0 Then
                                wMin = -wn
                            Else
                                wMin = wn
                            End If
                            wMax = wn
                        End If
                        ' Column 0 takes the root where that plane's incidence cosine falls
                        ' through zero, and column 1 the root where it rises. This yields the
                        ' start and end of the interval attributed to the obstruction.
                        If j = 0 Then
                            If CP * Math.Cos(wMin) > BP * Math.Sin(wMin) Then
                                appoOstrMin(i, j) = wMax
                            Else
                                appoOstrMin(i, j) = wMin
                            End If
                        Else
                            If CP * Math.Cos(wMin) > BP * Math.Sin(wMin) Then
                                appoOstrMin(i, j) = wMin
                            Else
                                appoOstrMin(i, j) = wMax
                            End If
                        End If
                    Next
                    ' Applies the same clipping to daylight as for the surface, except that a
                    ' wrapping interval becomes a single piece or empty.
                    If appoOstrMin(i, 0) <= -wn Then
                        wMinAux = -wn
                        If appoOstrMin(i, 1) > wn Then wMaxAux = wn Else wMaxAux = appoOstrMin(i, 1)
                    Else
                        If appoOstrMin(i, 1) > wn Then
                            wMinAux = appoOstrMin(i, 0)
                            wMaxAux = wn
                        Else
                            If appoOstrMin(i, 0) <= appoOstrMin(i, 1) Then
                                wMinAux = appoOstrMin(i, 0)
                                wMaxAux = appoOstrMin(i, 1)
                            Else
                                If appoOstrMin(i, 0) <= wn Then
                                    If Not (appoOstrMin(i, 1) >= -wn) Then
                                        wMinAux = appoOstrMin(i, 0)
                                        wMaxAux = wn
                                    Else
                                        wMinAux = 0
                                        wMaxAux = 0
                                    End If
                                Else
                                    If appoOstrMin(i, 1) > -wn Then
                                        wMinAux = -wn
                                        wMaxAux = appoOstrMin(i, 1)
                                    Else
                                        wMinAux = 0
                                        wMaxAux = 0
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Row i is cleared after reading because kept intervals are rewritten at row
                    ' k. Since k never exceeds i, no row still to be read is overwritten.
                    appoOstrMin(i, 0) = 0
                    appoOstrMin(i, 1) = 0
                    appoOstrMin(i, 2) = 0
                    ' wocc is the hour angle inside the interval nearest solar noon, where the sun
                    ' is highest: 0 when the interval straddles noon, otherwise the end with the
                    ' smaller magnitude. Example: for 0.3 to 0.8, wocc = 0.3.
                    If (wMinAux < 0 And wMaxAux > 0) Or (wMinAux > 0 And wMaxAux < 0) Then
                        wocc = 0
                    Else
                        If Math.Abs(wMinAux) <= Math.Abs(wMaxAux) Then
                            wocc = wMinAux
                        Else
                            wocc = wMaxAux
                        End If
                    End If
                    ' E·cos wocc + D is the sine of the sun's altitude. If even this maximum is
                    ' below the sine of the obstruction height, and wocc lies within the lit
                    ' interval, the whole interval counts as shaded.
                    If wocc >= wMinAlt And wocc <= wMaxAlt And E * Math.Cos(wocc) + D < Math.Sin(ostr(i, 2) * Math.PI / 180) Then
                        ' Trims the shaded interval to the lit interval before storing it; an
                        ' interval still outside is dropped.
                        If wMaxAux > wMaxAlt AndAlso wMinAux < wMaxAlt Then wMaxAux = wMaxAlt
                        If wMinAux < wMinAlt AndAlso wMaxAux > wMinAlt Then wMinAux = wMinAlt
                        If wMaxAux <= wMaxAlt And wMinAux >= wMinAlt Then
                            appoOstrMin(k, 0) = wMinAux
                            appoOstrMin(k, 1) = wMaxAux
                            appoOstrMin(k, 2) = 1
                            k = k + 1
                        End If
                    End If
                Next
                ' From here on, Numo counts stored shaded intervals rather than obstructions.
                Numo = k
                If Numo > 0 Then
                    Mp = 0
                    ' Bubble sort of the shaded intervals by start angle, moving all three columns
                    ' together.
                    For i = Numo - 1 To 0 Step -1
                        For j = 1 To Numo - 1
                            If appoOstrMin(j - 1, 0) > appoOstrMin(j, 0) Then
                                tmp(0) = appoOstrMin(j - 1, 0)
                                tmp(1) = appoOstrMin(j - 1, 1)
                                tmp(2) = appoOstrMin(j - 1, 2)
                                appoOstrMin(j - 1, 0) = appoOstrMin(j, 0)
                                appoOstrMin(j - 1, 1) = appoOstrMin(j, 1)
                                appoOstrMin(j - 1, 2) = appoOstrMin(j, 2)
                                appoOstrMin(j, 0) = tmp(0)
                                appoOstrMin(j, 1) = tmp(1)
                                appoOstrMin(j, 2) = tmp(2)
                            End If
                        Next
                    Next
                    ' Merges overlapping or touching intervals: a contained interval is dropped,
                    ' an overlapping one extends the previous end, and later rows shift down. i
                    ' advances only when no merge happens, so a chain of overlaps collapses into
                    ' one row. Example: [−1, 0] and [−0.5, 0.4] become [−1, 0.4].
                    i = 1
                    While i < Numo
                        If appoOstrMin(i, 0) <= appoOstrMin(i - 1, 1) Then
                            If appoOstrMin(i, 1) <= appoOstrMin(i - 1, 1) Then
                                appoOstrMin(i, 2) = 0
                            Else
                                appoOstrMin(i - 1, 1) = appoOstrMin(i, 1)
                                appoOstrMin(i, 2) = 0
                            End If
                            For j = i To Numo - 2
                                appoOstrMin(j, 0) = appoOstrMin(j + 1, 0)
                                appoOstrMin(j, 1) = appoOstrMin(j + 1, 1)
                                appoOstrMin(j, 2) = appoOstrMin(j + 1, 2)
                            Next
                            Numo = Numo - 1
                        Else
                            i = i + 1
                        End If
                    End While
                    For i = 0 To Numo - 1
                        If i = 0 Then wMinMax(0, 0) = wMinAlt Else wMinMax(i, 0) = appoOstrMin(i - 1, 1)
                        wMinMax(i, 1) = appoOstrMin(i, 0)
                    Next
                    If i > 0 Then
                        wMinMax(i, 0) = appoOstrMin(i - 1, 1)
                        wMinMax(i, 1) = wMaxAlt
                    End If
                    For i = 0 To Numo
                        Mp = Mp + A * (wMinMax(i, 1) - wMinMax(i, 0)) + B * (Math.Sin(wMinMax(i, 1)) - Math.Sin(wMinMax(i, 0))) - C * (Math.Cos(wMinMax(i, 1)) - Math.Cos(wMinMax(i, 0)))
                    Next
                End If
            End If
            ' Beta was set to 90 degrees for the obstruction planes and is restored to the real
            ' tilt for the diffuse and reflected terms.
            Beta = Inclinazione * Math.PI / 180
            ' Divides by the whole-day horizontal integral, 2·(D·wn + E·sin wn), which makes Mp
            ' the ratio of tilted to horizontal beam. Example: Decl 0 and lat 0 give D 0, E 1 and
            ' wn π/2, so the divisor is 2.
            Mp = Mp / (D * wn + E * Math.Sin(wn)) / 2
            ' The second argument (Hdiretto) is scaled by the beam ratio Mp. The first (Hdiffuso)
            ' is scaled by the sky view factor (1 + cos β)/2, and ground reflection adds riflet·(1
            ' - cos β)/2. At β = 90° both factors are 0.5, so a reflectance of 0.2 adds 0.1. The
            ' sum Hdiffuso + Hdiretto must not be zero.
            Iad = Hdiretto * Mp / (Hdiretto + Hdiffuso) + Hdiffuso / (Hdiretto + Hdiffuso) / 2 * (1 + Math.Cos(Beta)) + riflet / 2 * (1 - Math.Cos(Beta))
            ' The result is the horizontal total scaled by Iad, plus a fixed 0.0051, converted to
            ' Single.
            x = (Hdiretto + Hdiffuso) * Iad
            wIrradianza = x + 0.0051
        End If
uscita:
    End Function

    ''' <summary>
    ''' Returns False and registers nothing when pSolareTermico reports failure. On success, the
    ''' caller's QgnOutH and QgnOutW end up holding the back-up demand, QAUxH and QAUxW gain the
    ''' auxiliary energy, and the records go into DatiC keyed by the generator's guid.
    ''' </summary>
    Private Function gSolareTermico(xmlG As Chilkat.Xml, ByRef QgnOutH() As Double, ByRef QgnOutW() As Double, ByRef pPh() As Single, ByRef pPw() As Single, ByRef QAUxH() As Double, ByRef QAUxW() As Double, ByVal poggetto As String, ByVal sguid As String) As Boolean
        Dim Ph(11), Pw(11) As Single
        Dim QgnOutHCopia(11), QgnOutWCopia(11) As Double
        Dim QsolOutH(11), QsolOutW(11) As Double
        Dim QsolAuxW(11), QsolAuxH(11) As Double
        Dim QWsolst(11), QHsolst(11) As Double
        Dim QWbust(11), QHbust(11) As Double
        Dim QHBuDisLs(11), QWBuDisLs(11) As Double
        Dim CO2emauxH(11), CO2emauxW(11) As Double
        Dim qBuOutH(11), qBuOutW(11) As Double
        Dim QPrenH(11), QPrenW(11) As Double
        Dim i As Integer
        Dim Qnullo(11) As Double
        Dim fcOp As New Chilkat.Xml
        Dim Tipo As String
        Dim fcG As Chilkat.Xml
        Dim Consumo(11) As Double
        Dim i_guid As String

        ' A missing guid is generated and written back to xmlG, so later calls on the same node
        ' reuse that key for the Gen collections.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            i_guid = common.getGUID()
            xmlG.AddAttribute("guid", i_guid)
        Else
            i_guid = xmlG.GetAttrValue("guid")
        End If

        Dim Genaux_Unit As New Sottosistema
        Dim Genaux_ACS As New Sottosistema
        Dim sDescr As String
        If xmlG.FindChild("Descrizione") IsNot Nothing Then
            sDescr = xmlG.FindChild("Descrizione").Content
        Else
            sDescr = "Generatore di calore"
        End If
        Genaux_Unit.Descrizione = sDescr
        Genaux_ACS.Descrizione = sDescr
        Genaux_Unit.TipoCod = CInt(XMLValueFromPath(xmlG, "Tipo|Codice"))
        Genaux_Unit.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        Genaux_Unit.UtilizzoCod = CInt(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        Genaux_Unit.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        Genaux_ACS.TipoCod = CInt(LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice")))
        Genaux_ACS.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        Genaux_ACS.UtilizzoCod = CInt(LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice")))
        Genaux_ACS.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        Genaux_ACS.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        ' Finds the carrier whose id192 is "9" and reads its factors from the parent entry.
        ' Without a match, the Vett fields keep their defaults, and fpnrenV and the variables
        ' after it copy those.
        fcG = xmlVettoriEnergeticiArchivio.SearchForContent(xmlVettoriEnergeticiArchivio, "id192", "9")
        If fcG IsNot Nothing Then fcG = fcG.GetParent()
        If fcG IsNot Nothing Then
            Genaux_Unit.Vett.TipoCombCod = "-1"
            Genaux_Unit.Vett.TipoCombDescr = "Solare termico"
            Genaux_Unit.Vett.TipoCombId192 = fcG.FindChild("id192").Content
            Genaux_Unit.Vett.fpnren = LoadNum(fcG.FindChild("FPNREN").Content)
            Genaux_Unit.Vett.fpren = LoadNum(fcG.FindChild("FPREN").Content)
            Genaux_Unit.Vett.fCo2 = LoadNum(fcG.FindChild("FECO2").Content)
            Genaux_Unit.Vett.Umisura = fcG.FindChild("UM").Content
            Genaux_Unit.Vett.PCI = LoadNum(fcG.FindChild("PC_I").Content) * 1000
            Genaux_ACS.Vett.TipoCombCod = "-1"
            Genaux_ACS.Vett.TipoCombDescr = "Solare termico"
            Genaux_ACS.Vett.TipoCombId192 = fcG.FindChild("id192").Content
            Genaux_ACS.Vett.fpnren = LoadNum(fcG.FindChild("FPNREN").Content)
            Genaux_ACS.Vett.fpren = LoadNum(fcG.FindChild("FPREN").Content)
            Genaux_ACS.Vett.fCo2 = LoadNum(fcG.FindChild("FECO2").Content)
            Genaux_ACS.Vett.Umisura = fcG.FindChild("UM").Content
            Genaux_ACS.Vett.PCI = LoadNum(fcG.FindChild("PC_I").Content) * 1000
        End If
        Dim fpnrenV As Single = Genaux_Unit.Vett.fpnren
        Dim fprenV As Single = Genaux_Unit.Vett.fpren
        Dim fCo2V As Single = Genaux_Unit.Vett.fCo2
        Dim PCIV As Single = Genaux_Unit.Vett.PCI
        Tipo = Genaux_Unit.Vett.TipoCombId192

        ' Ph and Pw are local copies, so changes made to them by the calls and the rounding below
        ' never reach pPh and pPw.
        For i = 0 To 11
            Ph(i) = pPh(i)
            Pw(i) = pPw(i)
        Next

        Dim Util As Integer = CInt(LoadNum(xmlG.FindChild("Utilizzo|Codice").Content))

        If pSolareTermico(xmlG, QgnOutH, QgnOutW, QsolOutH, QsolOutW, QsolAuxH, QsolAuxW, Ph, Pw) Then
            For i = 0 To 11
                QsolOutH(i) = Math.Round(QsolOutH(i) * 1000, 0)
                QsolOutW(i) = Math.Round(QsolOutW(i) * 1000, 0)
                QgnOutHCopia(i) = QsolOutH(i)
                QgnOutWCopia(i) = QsolOutW(i)
                QsolAuxH(i) = Math.Round(QsolAuxH(i) * 1000, 0)
                QsolAuxW(i) = Math.Round(QsolAuxW(i) * 1000, 0)
            Next

            ' Resets the loss arrays to zero, because wPerditeSolareTermico writes only the
            ' entries whose conditions hold and leaves the rest as passed.
            Erase QWsolst, QHsolst, QWbust, QHbust, QHBuDisLs, QWBuDisLs
            ReDim QWsolst(11)
            ReDim QHsolst(11)
            ReDim QWbust(11)
            ReDim QHbust(11)
            ReDim QHBuDisLs(11)
            ReDim QWBuDisLs(11)
            Erase QPrenH, QPrenW
            ReDim QPrenH(11)
            ReDim QPrenW(11)

            wPerditeSolareTermico(xmlG, QgnOutH, QgnOutW, QsolOutH, QsolOutW, QHsolst, QWsolst, QHbust, QWbust, QHBuDisLs, QWBuDisLs, Ph, Pw)

            For i = 0 To 11
                QHsolst(i) = Math.Round(QHsolst(i), 0)
                QWsolst(i) = Math.Round(QWsolst(i), 0)
                QHbust(i) = Math.Round(QHbust(i), 0)
                QWbust(i) = Math.Round(QWbust(i), 0)
                QHBuDisLs(i) = Math.Round(QHBuDisLs(i), 0)
                QWBuDisLs(i) = Math.Round(QWBuDisLs(i), 0)
            Next

            For i = 0 To 11
                ' Back-up demand is the demand solar leaves uncovered plus the back-up
                ' distribution loss, floored at 0; when it is 0, solar output is capped at the
                ' demand. QPren is demand minus back-up. Example: demand 1000, solar 800 and loss
                ' 10 give back-up 210 and QPren 790; with solar 1200, the back-up is 0, solar
                ' becomes 1000 and QPren is 1000.
                qBuOutH(i) = QgnOutH(i) - QsolOutH(i) + QHBuDisLs(i)
                If qBuOutH(i) < 0 Then qBuOutH(i) = 0
                If qBuOutH(i) = 0 Then QsolOutH(i) = QgnOutH(i)
                qBuOutW(i) = QgnOutW(i) - QsolOutW(i) + QWBuDisLs(i)
                If qBuOutW(i) < 0 Then qBuOutW(i) = 0
                If qBuOutW(i) = 0 Then QsolOutW(i) = QgnOutW(i)
                QPrenH(i) = QgnOutH(i) - qBuOutH(i)
                If QPrenH(i) < 0 Then QPrenH(i) = 0
                QPrenW(i) = QgnOutW(i) - qBuOutW(i)
                If QPrenW(i) < 0 Then QPrenW(i) = 0
            Next

            Erase CO2emauxH, CO2emauxW
            ReDim CO2emauxH(11)
            ReDim CO2emauxW(11)
            For i = 0 To 11
                ' Auxiliary CO2 is kemaux times the auxiliary value over 1000, rounded to 5
                ' decimals. Months without auxiliary energy stay 0.
                If QsolAuxH(i) > 0 Then CO2emauxH(i) = Math.Round(kemaux * (QsolAuxH(i) / 1000), 5)
                If QsolAuxW(i) > 0 Then CO2emauxW(i) = Math.Round(kemaux * (QsolAuxW(i) / 1000), 5)
            Next

            For i = 0 To 11
                Ph(i) = Math.Round(Ph(i), 5)
                Pw(i) = Math.Round(Pw(i), 5)
            Next

            ' fpnren 0, fpren 1, fptot 1 and kemdel 0 book the solar energy itself as wholly
            ' renewable with a zero emission factor, while fpaux and kemaux are set for the
            ' auxiliary energy.
            Genaux_Unit.fpnren = 0
            Genaux_Unit.fpren = 1
            Genaux_Unit.fptot = 1
            Genaux_Unit.kemdel = 0
            Genaux_Unit.fpaux = fpaux
            Genaux_Unit.kemaux = kemaux
            Genaux_Unit.Combustibile_id192 = Tipo
            Genaux_Unit.Combustibile_Descrizione = Genaux_Unit.Vett.TipoCombDescr
            Genaux_Unit.Combustibile_Unita_Misura = Genaux_Unit.Vett.Umisura
            Erase Consumo
            ReDim Consumo(11)
            ' Qgnout keeps the demand before solar, Q1gnout the solar output before capping, and
            ' Qgnin the back-up demand. Delivered energy, its primary energy and its emissions are
            ' filled from Qnullo, which stays all zeros.
            For i = 0 To 11
                Genaux_Unit.Qgnout(i) = QgnOutH(i)
                Genaux_Unit.Q1gnout(i) = QgnOutHCopia(i)
                Genaux_Unit.genST.Ph(i) = Ph(i)
                Genaux_Unit.genST.QsolOut(i) = QsolOutH(i)
                Genaux_Unit.genST.QsolAux(i) = QsolAuxH(i)
                Genaux_Unit.genST.Qsolstls(i) = QHsolst(i)
                Genaux_Unit.genST.Qbustls(i) = QHbust(i)
                Genaux_Unit.genST.QBuDisLs(i) = QHBuDisLs(i)
                Genaux_Unit.Qgnin(i) = qBuOutH(i)
                Genaux_Unit.Qdel(i) = Qnullo(i)
                Genaux_Unit.QPdel(i) = Qnullo(i)
                Genaux_Unit.QPren(i) = QPrenH(i)
                Genaux_Unit.QPtot(i) = QPrenH(i)
                Genaux_Unit.CO2emdel(i) = Qnullo(i)
                Genaux_Unit.Qaux(i) = QsolAuxH(i)
                Genaux_Unit.CO2emaux(i) = CO2emauxH(i)
                ' Adds rather than assigns, so auxiliary energy accumulates in the caller's
                ' totals.
                QAUxH(i) = QAUxH(i) + QsolAuxH(i)
                ' Consumption is the final solar output divided by 1000, rounded to 3 decimals.
                Consumo(i) = Math.Round(QsolOutH(i) / 1000, 3)
                Genaux_Unit.Combustibile_Consumo(i) = Consumo(i)
                Genaux_Unit.Energia_da_rete(i) = Qnullo(i)
            Next

            Genaux_ACS.fpnren = 0
            Genaux_ACS.fpren = 1
            Genaux_ACS.fptot = 1
            Genaux_ACS.kemdel = 0
            Genaux_ACS.fpaux = fpaux
            Genaux_ACS.kemaux = kemaux
            Genaux_ACS.Combustibile_id192 = Tipo
            Genaux_ACS.Combustibile_Descrizione = Genaux_ACS.Vett.TipoCombDescr
            Genaux_ACS.Combustibile_Unita_Misura = Genaux_ACS.Vett.Umisura
            Erase Consumo
            ReDim Consumo(11)
            ' Uses the same mapping as the heating record, with the W arrays and Pw.
            For i = 0 To 11
                Genaux_ACS.Qgnout(i) = QgnOutW(i)
                Genaux_ACS.Q1gnout(i) = QgnOutWCopia(i)
                Genaux_ACS.genST.Pw(i) = Pw(i)
                Genaux_ACS.genST.QsolOut(i) = QsolOutW(i)
                Genaux_ACS.genST.QsolAux(i) = QsolAuxW(i)
                Genaux_ACS.genST.Qsolstls(i) = QWsolst(i)
                Genaux_ACS.genST.Qbustls(i) = QWbust(i)
                Genaux_ACS.genST.QBuDisLs(i) = QWBuDisLs(i)
                Genaux_ACS.Qgnin(i) = qBuOutW(i)
                Genaux_ACS.Qdel(i) = Qnullo(i)
                Genaux_ACS.QPdel(i) = Qnullo(i)
                Genaux_ACS.QPren(i) = QPrenW(i)
                Genaux_ACS.QPtot(i) = QPrenW(i)
                Genaux_ACS.CO2emdel(i) = Qnullo(i)
                Genaux_ACS.Qaux(i) = QsolAuxW(i)
                Genaux_ACS.CO2emaux(i) = CO2emauxW(i)
                QAUxW(i) = QAUxW(i) + QsolAuxW(i)
                Consumo(i) = Math.Round(QsolOutW(i) / 1000, 3)
                Genaux_ACS.Combustibile_Consumo(i) = Consumo(i)
                Genaux_ACS.Energia_da_rete(i) = Qnullo(i)
            Next

            ' Overwrites the caller's demand with the back-up demand, so whatever reads these
            ' arrays afterwards sees only the part solar does not cover.
            For i = 0 To 11
                QgnOutH(i) = qBuOutH(i)
                QgnOutW(i) = qBuOutW(i)
            Next
        Else
            gSolareTermico = False
            Exit Function
        End If

        ' Util 1 registers only the hot-water record, Util 2 only the heating record, and any
        ' other code both. poggetto "Zona" targets the zone keyed by sguid; any other value
        ' targets IACS and IRisc.
        Select Case Util
            Case 1
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(i_guid, Genaux_ACS)
                Else
                    DatiC.IACS.gt.Gen.Add(i_guid, Genaux_ACS)
                End If
            Case 2
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(i_guid, Genaux_Unit)
                Else
                    DatiC.IRisc.gt.Gen.Add(i_guid, Genaux_Unit)
                End If
            Case Else
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(i_guid, Genaux_Unit)
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(i_guid, Genaux_ACS)
                Else
                    DatiC.IRisc.gt.Gen.Add(i_guid, Genaux_Unit)
                    DatiC.IACS.gt.Gen.Add(i_guid, Genaux_ACS)
                End If
        End Select

        gSolareTermico = True
    End Function

    ''' <summary>
    ''' Fills, per month, the storage losses for the solar share (QHsolst, QWsolst) and the back-up
    ''' share (QHbust, QWbust), plus the back-up distribution losses (QHBuDisLs, QWBuDisLs). Util 1
    ''' touches only the W arrays, Util 2 only the H arrays, and any other code both. Entries whose
    ''' conditions fail keep their incoming values.
    ''' </summary>
    Private Sub wPerditeSolareTermico(xNodeST As Chilkat.Xml, QgnOutH() As Double, QgnOutW() As Double, QsolOutH() As Double, QsolOutW() As Double, _
                                      QHsolst() As Double, QWsolst() As Double, QHbust() As Double, QWbust() As Double, QHBuDisLs() As Double, QWBuDisLs() As Double, ByRef pPh() As Single, ByRef pPw() As Single)
        Dim xmlC As Chilkat.Xml
        Dim x1 As Chilkat.Xml
        Dim Util As Integer
        Dim bRiscaldatoreAusiliario As Boolean
        Dim ACSt As Single
        Dim i As Integer
        Dim KBoll As Single
        Dim TAcc, TAmb As Single
        Dim sAccumulatore As String
        ' The storage list is looked up two levels above the generator node, under Accumulo, and
        ' is held late-bound as Object.
        Dim sotsisAccumulo As Object = xNodeST.GetParent().GetParent().FindChild("Accumulo")
        Dim TipoTubaz As Integer
        Dim QgnRichiesto As Single

        Util = CInt(LoadNum(xNodeST.FindChild("Utilizzo|Codice").Content))

        bRiscaldatoreAusiliario = False
        TAcc = 0.0
        TAmb = 0.0
        If xNodeST.FindChild("Accumulo_SiNo").Content = "True" Then
            ' bRiscaldatoreAusiliario is true only with storage and the auxiliary-heater flag set. It
            ' alone controls the back-up storage and distribution losses.
            bRiscaldatoreAusiliario = (xNodeST.FindChild("Accumulo_Solare|Riscaldatore_Ausiliario_SiNo").Content = "True")
            sAccumulatore = xNodeST.FindChild("Accumulo_Solare|Accumulatore").Content
            xmlC = Nothing
            If sotsisAccumulo IsNot Nothing Then
                x1 = sotsisAccumulo.firstChild()
                ' Scans linearly for the storage whose Descrizione equals Accumulatore. The scan
                ' does not stop at a match, so the last match wins. NextSibling2 moves x1 in place
                ' and returns False at the end.
                Do While x1 IsNot Nothing
                    If x1.FindChild("Descrizione").Content = sAccumulatore Then xmlC = x1
                    If Not x1.NextSibling2() Then x1 = Nothing
                Loop
                If xmlC IsNot Nothing Then
                    KBoll = LoadNum(XMLValueFromPath(xmlC, "Calcolo_KBoll|KBoll"))

                    TAcc = LoadNum(XMLValueFromPath(xmlC, "TMedia_Accumulo"))
                    TAmb = LoadNum(XMLValueFromPath(xmlC, "T_Ambiente"))

                    ' The storage loss rate is KBoll times the gap between mean storage
                    ' temperature and ambient temperature. Example: KBoll 2, TAcc 60 and TAmb 20
                    ' give 80.
                    ACSt = KBoll * (TAcc - TAmb)

                    ' QgnRichiesto is the demand the storage serves. Each service's loss is the
                    ' rate, times that service's share of the demand, times a day count times 24.
                    ' Example: rate 80, solar hot-water output 500 of a demand of 1000, and GGMese
                    ' 30 give 80 × 0.5 × 30 × 24 = 28800.
                    For i = 0 To 11
                        If Util = 1 Then
                            QgnRichiesto = QgnOutW(i)
                        ElseIf Util = 2 Then
                            QgnRichiesto = QgnOutH(i)
                        Else
                            QgnRichiesto = QgnOutW(i) + QgnOutH(i)
                        End If
                        ' A month with no demand keeps its incoming entries, which also avoids
                        ' dividing by zero.
                        If QgnRichiesto > 0 Then
                            If Util = 1 Or Util = 3 Then
                                QWsolst(i) = ACSt * (QsolOutW(i) / QgnRichiesto) * GGMese(i) * 24
                                If QWsolst(i) < 0 Then QWsolst(i) = 0
                                ' With an auxiliary heater, the back-up storage loss uses the
                                ' share of demand that solar does not cover.
                                If bRiscaldatoreAusiliario Then
                                    QWbust(i) = ACSt * ((QgnOutW(i) - QsolOutW(i)) / QgnRichiesto) * GGMese(i) * 24
                                    If QWbust(i) < 0 Then QWbust(i) = 0
                                End If
                            End If
                            If Util = 2 Or Util = 3 Then
                                ' For heating, the day count is
                                ' fGiorniFunzionamentoMeseRiscaldamento(i) instead of GGMese(i).
                                QHsolst(i) = ACSt * (QsolOutH(i) / QgnRichiesto) * fGiorniFunzionamentoMeseRiscaldamento(i) * 24
                                If QHsolst(i) < 0 Then QHsolst(i) = 0
                                If bRiscaldatoreAusiliario Then
                                    QHbust(i) = ACSt * ((QgnOutH(i) - QsolOutH(i)) / QgnRichiesto) * fGiorniFunzionamentoMeseRiscaldamento(i) * 24
                                    If QHbust(i) < 0 Then QHbust(i) = 0
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        End If
        ' The back-up distribution loss is the uncovered demand, Qgn − QsolOut, times 2% for pipe
        ' type 1 or 5% for type 2, with any other type giving 0. The result is then weighted by
        ' pPh and pPw for each service.
        If bRiscaldatoreAusiliario Then
            x1 = xNodeST.FindChild("Accumulo_Solare")
            If x1 IsNot Nothing Then
                If x1.FindChild("Riscaldatore_Ausiliario_SiNo").Content = "True" Then
                    TipoTubaz = CInt(LoadNum(x1.FindChild("Riscaldatore_Ausiliario|Tipo_Tubazioni|Codice").Content))
                    Dim Qgn, QsolOut As Single
                    For i = 0 To 11
                        If Util = 1 Then
                            Qgn = QgnOutW(i)
                            QsolOut = QsolOutW(i)
                        ElseIf Util = 2 Then
                            Qgn = QgnOutH(i)
                            QsolOut = QsolOutH(i)
                        Else
                            Qgn = QgnOutH(i) + QgnOutW(i)
                            QsolOut = QsolOutH(i) + QsolOutW(i)
                        End If
                        ' Needs both values positive; otherwise the month's entries stay as
                        ' passed. Example: Qgn 1000, QsolOut 600 and pipe type 2 give 20, so
                        ' QHBuDisLs = 20·pPh(i). If solar exceeds demand, the negative result is
                        ' clamped to 0.
                        If Qgn > 0 And QsolOut > 0 Then
                            ACSt = Qgn * (1 - (QsolOut / Qgn))
                            Select Case TipoTubaz
                                Case 1
                                    ACSt = CSng(0.02 * ACSt)
                                Case 2
                                    ACSt = CSng(0.05 * ACSt)
                                Case Else
                                    ACSt = 0
                            End Select
                            QHBuDisLs(i) = ACSt * pPh(i)
                            If QHBuDisLs(i) < 0 Then QHBuDisLs(i) = 0
                            QWBuDisLs(i) = ACSt * pPw(i)
                            If QWBuDisLs(i) < 0 Then QWBuDisLs(i) = 0
                        End If
                    Next
                End If
            End If
        End If
    End Sub

End Module
