' Derives the heating-season monthly climate series DClimaticiH from the full-month series
' DClimatici, builds monthly hourly temperature bins, and loads shading-factor tables from xmlTABE
' interpolated at a given latitude. The loaders replace only the switch-off and switch-on months
' with partial-month values; every other month is a full-month copy made by DatiMeseCompleto.
' SetUpBinMensiliRiscaldamento reads DClimaticiH, so a loader must run before it; elaborazionemese
' then turns each month's temperature and irradiation into a bin record. All state lives in shared
' globals such as DClimatici, DClimaticiH, DatiC and mHeatingP. Option Compare Text makes the
' string Select Case tests on zone letters and table names case-insensitive.
Option Compare Text

Module mDatiClimatici
    ''' <summary>
    ''' Fills DClimaticiH month by month from DClimatici, interpolating the switch-off month mmOff
    ''' and the switch-on month mmOn by calendar distance in the non-leap year 2010. The DClimaticiH
    ''' arrays are written but not allocated here, so they must already hold 12 elements. Always
    ''' returns True.
    ''' </summary>
    Public Function CaricaDatiClimatici(ByVal xNode0 As Chilkat.Xml, ByVal mmOff As Integer, ByVal mmOn As Integer, ByVal ddOff As Integer, ByVal ddOn As Integer, ByVal mmCOn As Integer, ByVal mmCOff As Integer, ByVal ddCOn As Integer, ByVal ddCOff As Integer) As Boolean


        'Riscaldamento
        For i = 1 To 12
            ' Inizio Riscaldamento
            Select Case i
                ' Select Case runs only the first matching branch, so if mmOff equals mmOn only
                ' this switch-off branch runs.
                Case Is = mmOff
                    ' A switch-off on the month's last day means the whole month is heated, so the
                    ' full-month values are copied unchanged.
                    If ddOff = GGMese(i - 1) Then
                        DatiMeseCompleto(i - 1)

                    Else
                        ' The previous month's mid-point is the interpolation origin; for January
                        ' it becomes December 15 of 2009, so DateDiff still spans the year
                        ' boundary.
                        Dim annoOff As Integer = 2010
                        Dim mmPrec As Integer = i - 1
                        If mmPrec < 1 Then
                            mmPrec = 12
                            annoOff = annoOff - 1
                        End If
                        ' TAB is the span between the two mid-month points, TAC the distance from
                        ' the previous mid-month to that month's last day, TAD the distance to the
                        ' switch-off day. Example: April with ddOff = 15 and 31 days for March
                        ' from GGMese gives TAB = 31, TAC = 16 and TAD = 31.
                        Dim TAB As Single = Math.Abs(DateDiff("d", DateSerial(annoOff, mmPrec, 15), DateSerial(2010, i, 15)))
                        Dim TAC As Single = Math.Abs(DateDiff("d", DateSerial(annoOff, mmPrec, 15), DateSerial(annoOff, mmPrec, GGMese(mmPrec - 1))))
                        Dim TAD As Single = Math.Abs(DateDiff("d", DateSerial(annoOff, mmPrec, 15), DateSerial(2010, i, ddOff)))

                        ' Each series is interpolated separately with the same three distances,
                        ' relative to the previous month, and stored at the current month's
                        ' 0-based index.
                        DClimaticiH.Tmae(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Tmae, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.HdH(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.HdH, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.Hbh(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hbh, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.Hor(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hor, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.Hs(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hs, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.Hsose(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hsose, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.Heo(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Heo, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.Hnone(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hnone, TAB, TAC, TAD, mmPrec - 1, i - 1)
                        DClimaticiH.Hn(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hn, TAB, TAC, TAD, mmPrec - 1, i - 1)
                    End If
                    ' Fine Riscaldamento
                Case Is = mmOn
                    ' A switch-on on day 1 heats the whole month, so no interpolation is needed.
                    If ddOn = 1 Then
                        DatiMeseCompleto(i - 1)
                    Else
                        Dim anno1 As Integer = 2010
                        ' Here the origin is the next month's mid-point, rolling December over to
                        ' January 2011.
                        Dim mmSuc As Integer = i + 1
                        If mmSuc > 12 Then
                            mmSuc = 1
                            anno1 = anno1 + 1
                        End If
                        ' TAC uses day GGMese(i - 1) + 1, which DateSerial rolls over to the first
                        ' day of the next month. Example: October with ddOn = 15 gives TAB = 31,
                        ' TAC = 14 (November 15 back to November 1) and TAD = 31, with values read
                        ' relative to November.
                        Dim TAB As Single = Math.Abs(DateDiff("d", DateSerial(anno1, mmSuc, 15), DateSerial(2010, i, 15)))
                        Dim TAC As Single = Math.Abs(DateDiff("d", DateSerial(anno1, mmSuc, 15), DateSerial(2010, i, GGMese(i - 1) + 1)))
                        Dim TAD As Single = Math.Abs(DateDiff("d", DateSerial(anno1, mmSuc, 15), DateSerial(2010, i, ddOn)))

                        DClimaticiH.Tmae(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Tmae, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.HdH(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.HdH, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.Hbh(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hbh, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.Hor(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hor, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.Hs(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hs, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.Hsose(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hsose, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.Heo(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Heo, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.Hnone(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hnone, TAB, TAC, TAD, mmSuc - 1, i - 1)
                        DClimaticiH.Hn(i - 1) = cDatiClimaticiInvernaleInterp(DClimatici.Hn, TAB, TAC, TAD, mmSuc - 1, i - 1)
                    End If

                ' Every month that is not one of the two switch months, inside or outside the
                ' heating season, gets its full-month values.
                Case Is < mmOff
                    DatiMeseCompleto(i - 1)
                Case mmOff + 1 To mmOn - 1
                    DatiMeseCompleto(i - 1)
                Case Is > mmOn
                    DatiMeseCompleto(i - 1)
            End Select

            ' Fine Riscaldamento
        Next
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds DClimaticiH from scratch with the switch dates in dsinv, averaging day-by-day
    ''' interpolated values over the heated part of each switch month through
    ''' cInterpolazione_GiorniMese. Always returns True.
    ''' </summary>
    Public Function CaricaDatiClimatici1() As Boolean
        Dim blnInterpolXBetaNGiorniFunzInv As Boolean = True

        'Per Riscaldamento

        'inizializzo dati
        DClimaticiH.Tmae = Nothing
        DClimaticiH.HdH = Nothing
        DClimaticiH.Hbh = Nothing
        DClimaticiH.Hor = Nothing
        DClimaticiH.Hs = Nothing
        DClimaticiH.Hsose = Nothing
        DClimaticiH.Heo = Nothing
        DClimaticiH.Hnone = Nothing
        DClimaticiH.Hn = Nothing

        ' Fresh 12-element arrays (indices 0 to 11), so no value from an earlier run survives in
        ' DClimaticiH.
        DClimaticiH.Tmae = New Double(11) {}
        DClimaticiH.HdH = New Double(11) {}
        DClimaticiH.Hbh = New Double(11) {}
        DClimaticiH.Hor = New Double(11) {}
        DClimaticiH.Hs = New Double(11) {}
        DClimaticiH.Hsose = New Double(11) {}
        DClimaticiH.Heo = New Double(11) {}
        DClimaticiH.Hnone = New Double(11) {}
        DClimaticiH.Hn = New Double(11) {}

        For i = 1 To 12
            Dim TPM As Single()
            Select Case i
                Case Is = dsinv.mOff
                    If dsinv.gOff = GGMese(i - 1) Then
                        DatiMeseCompleto(i - 1)
                    Else
                        Dim mmPrec As Integer = i - 1

                        ' False keeps days 1 through gOff of the switch-off month; e.g. gOff = 15
                        ' in April averages the interpolated daily values for April 1 to 15.
                        DClimaticiH.Tmae(i - 1) = cInterpolazione_GiorniMese(DClimatici.Tmae, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.HdH(i - 1) = cInterpolazione_GiorniMese(DClimatici.HdH, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.Hbh(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hbh, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.Hor(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hor, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.Hs(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hs, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.Hsose(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hsose, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.Heo(i - 1) = cInterpolazione_GiorniMese(DClimatici.Heo, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.Hnone(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hnone, i - 1, TPM, dsinv.gOff, False)
                        DClimaticiH.Hn(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hn, i - 1, TPM, dsinv.gOff, False)
                    End If
                Case Is = dsinv.mOn
                    If dsinv.gOn = 1 Then
                        DatiMeseCompleto(i - 1)
                    Else
                        ' True keeps days gOn through the end of the switch-on month; e.g. gOn =
                        ' 15 in October averages October 15 to 31.
                        DClimaticiH.Tmae(i - 1) = cInterpolazione_GiorniMese(DClimatici.Tmae, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.HdH(i - 1) = cInterpolazione_GiorniMese(DClimatici.HdH, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.Hbh(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hbh, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.Hor(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hor, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.Hs(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hs, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.Hsose(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hsose, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.Heo(i - 1) = cInterpolazione_GiorniMese(DClimatici.Heo, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.Hnone(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hnone, i - 1, TPM, dsinv.gOn, True)
                        DClimaticiH.Hn(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hn, i - 1, TPM, dsinv.gOn, True)
                    End If
                Case Is < dsinv.mOff
                    DatiMeseCompleto(i - 1)
                Case dsinv.mOff + 1 To dsinv.mOn - 1
                    DatiMeseCompleto(i - 1)
                Case Is > dsinv.mOn
                    DatiMeseCompleto(i - 1)
            End Select
        Next
        Return blnInterpolXBetaNGiorniFunzInv
    End Function
    ''' <summary>
    ''' Same procedure as CaricaDatiClimatici1, with switch months and days taken from the zone
    ''' record mheatingZ.ds, so each zone gets its own heating-season series. Always returns True.
    ''' </summary>
    Public Function CaricaDatiClimaticiZona(mheatingZ As mDatiCalcolo) As Boolean

        'Per Riscaldamento

        'inizializzo dati
        DClimaticiH.Tmae = Nothing
        DClimaticiH.HdH = Nothing
        DClimaticiH.Hbh = Nothing
        DClimaticiH.Hor = Nothing
        DClimaticiH.Hs = Nothing
        DClimaticiH.Hsose = Nothing
        DClimaticiH.Heo = Nothing
        DClimaticiH.Hnone = Nothing
        DClimaticiH.Hn = Nothing

        DClimaticiH.Tmae = New Double(11) {}
        DClimaticiH.HdH = New Double(11) {}
        DClimaticiH.Hbh = New Double(11) {}
        DClimaticiH.Hor = New Double(11) {}
        DClimaticiH.Hs = New Double(11) {}
        DClimaticiH.Hsose = New Double(11) {}
        DClimaticiH.Heo = New Double(11) {}
        DClimaticiH.Hnone = New Double(11) {}
        DClimaticiH.Hn = New Double(11) {}

        For i = 1 To 12
            Dim TPM As Single()
            Select Case i
                Case Is = mheatingZ.ds.mOff
                    If mheatingZ.ds.gOff = GGMese(i - 1) Then
                        DatiMeseCompleto(i - 1)
                    Else
                        Dim mmPrec As Integer = i - 1

                        DClimaticiH.Tmae(i - 1) = cInterpolazione_GiorniMese(DClimatici.Tmae, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.HdH(i - 1) = cInterpolazione_GiorniMese(DClimatici.HdH, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.Hbh(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hbh, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.Hor(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hor, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.Hs(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hs, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.Hsose(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hsose, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.Heo(i - 1) = cInterpolazione_GiorniMese(DClimatici.Heo, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.Hnone(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hnone, i - 1, TPM, mheatingZ.ds.gOff, False)
                        DClimaticiH.Hn(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hn, i - 1, TPM, mheatingZ.ds.gOff, False)
                    End If
                Case Is = mheatingZ.ds.mOn
                    If mheatingZ.ds.gOn = 1 Then
                        DatiMeseCompleto(i - 1)
                    Else
                        DClimaticiH.Tmae(i - 1) = cInterpolazione_GiorniMese(DClimatici.Tmae, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.HdH(i - 1) = cInterpolazione_GiorniMese(DClimatici.HdH, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.Hbh(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hbh, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.Hor(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hor, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.Hs(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hs, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.Hsose(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hsose, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.Heo(i - 1) = cInterpolazione_GiorniMese(DClimatici.Heo, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.Hnone(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hnone, i - 1, TPM, mheatingZ.ds.gOn, True)
                        DClimaticiH.Hn(i - 1) = cInterpolazione_GiorniMese(DClimatici.Hn, i - 1, TPM, mheatingZ.ds.gOn, True)
                    End If
                Case Is < mheatingZ.ds.mOff
                    DatiMeseCompleto(i - 1)
                Case mheatingZ.ds.mOff + 1 To mheatingZ.ds.mOn - 1
                    DatiMeseCompleto(i - 1)
                Case Is > mheatingZ.ds.mOn
                    DatiMeseCompleto(i - 1)
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Copies all nine series for the 0-based month mese from DClimatici to DClimaticiH; both sets
    ''' of arrays must already be allocated with at least mese + 1 elements.
    ''' </summary>
    Public Sub DatiMeseCompleto(ByVal mese As Integer)

        DClimaticiH.Tmae(mese) = DClimatici.Tmae(mese)
        DClimaticiH.HdH(mese) = DClimatici.HdH(mese)
        DClimaticiH.Hbh(mese) = DClimatici.Hbh(mese)
        DClimaticiH.Hor(mese) = DClimatici.Hor(mese)
        DClimaticiH.Hs(mese) = DClimatici.Hs(mese)
        DClimaticiH.Hsose(mese) = DClimatici.Hsose(mese)
        DClimaticiH.Heo(mese) = DClimatici.Heo(mese)
        DClimaticiH.Hnone(mese) = DClimatici.Hnone(mese)
        DClimaticiH.Hn(mese) = DClimatici.Hn(mese)
    End Sub

    ''' <summary>
    ''' Interpolates linearly from the reference month mmRif toward month mmNow at the two distances
    ''' TAC and TAD (each over TAB) and returns their mean. With TAB = 0 both points stay 0 and the
    ''' result is 0. Example: reference 8, current 12, TAB = 31, TAC = 16, TAD = 31 gives d11 ≈
    ''' 10.06, d2 = 12, result ≈ 11.03.
    ''' </summary>
    Private Function cDatiClimaticiInvernaleInterp(ByVal vArray As Double(), ByVal sngTAB As Single, ByVal sngTAC As Single, ByVal sngTAD As Single, ByVal mmRif As Integer, ByVal mmNow As Integer) As Single
        Dim d1 As Single = vArray(mmRif)
        Dim d2 As Single = 0

        Dim d11 As Single

        If sngTAB > 0 Then
            d11 = d1 + (vArray(mmNow) - vArray(mmRif)) * sngTAC / sngTAB
            d2 = d1 + (vArray(mmNow) - vArray(mmRif)) * sngTAD / sngTAB
        End If
        cDatiClimaticiInvernaleInterp = (d11 + d2) / 2
    End Function

    ''' <summary>
    ''' Value of the monthly series vArray over the heating days of the partial month mese
    ''' (0-based). The daily values of the month come from the yearly interpolation between the
    ''' mid-month values (cInterpolazione_GiorniAnno) and are returned in TPM, one per day (TPM(0) =
    ''' day 1). With bAccensione (switch-on month) the result is their mean from day giorno to the
    ''' month's end; otherwise (switch-off month) from day 1 to day giorno.
    ''' </summary>
    Public Function cInterpolazione_GiorniMese(ByVal vArray As Double(), ByVal mese As Integer, ByRef TPM As Single(), ByVal giorno As Integer, ByVal bAccensione As Boolean) As Double
        Dim giorniAnno(364) As Double
        Dim nGiorni As Integer = GGMese(mese)
        ' primo is the 0-based index of the month's first day inside giorniAnno; e.g. mese = 1
        ' (February) has DayOfYear 32, so primo = 31. Year 2010 has 365 days, matching
        ' giorniAnno's 365 slots.
        Dim primo As Integer = DateSerial(2010, mese + 1, 1).DayOfYear - 1
        Dim dalGiorno, alGiorno As Integer
        Dim somma As Double = 0

        mTrasmissione.cInterpolazione_GiorniAnno(giorniAnno, vArray)
        ReDim TPM(nGiorni - 1)
        For g As Integer = 0 To nGiorni - 1
            TPM(g) = giorniAnno(primo + g)
        Next

        ' Clamping keeps the loop inside the month and the divisor at least 1: giorno = 0 is
        ' treated as 1, giorno = 40 in a 30-day month as 30.
        giorno = Math.Max(1, Math.Min(giorno, nGiorni))
        If bAccensione Then
            dalGiorno = giorno
            alGiorno = nGiorni
        Else
            dalGiorno = 1
            alGiorno = giorno
        End If
        For g As Integer = dalGiorno To alGiorno
            ' g is a 1-based day number, hence the -1 in the index.
            somma += giorniAnno(primo + g - 1)
        Next
        ' Example: switch-off on day 15 averages 15 daily values; switch-on on day 15 of a 31-day
        ' month averages days 15 to 31, 17 values.
        Return somma / (alGiorno - dalGiorno + 1)
    End Function

    ''' <summary>
    ''' Yearly mean of the monthly outdoor temperatures DClimatici.Tmae, rounded to 2 decimals as
    ''' temperaturaEsternaMediaAnnuale is.
    ''' </summary>
    Public Function CalcoloTMediaStagionaleAnnua() As Double
        ' Uses the full-month temperatures in DClimatici, not DClimaticiH, so the heating-season
        ' dates do not affect the result.
        Dim somma As Double = 0
        For i As Integer = 0 To 11
            somma += DClimatici.Tmae(i)
        Next
        Return Math.Round(somma / 12, 2)
    End Function

    ''' <summary>
    ''' Builds DatiC.MRisc from the heating-season series DClimaticiH, one record per month but
    ''' filled only for heating months, and DatiC.MAcs from the full-month series DClimatici for all
    ''' twelve months. Both arrays are replaced on each call. Always returns True.
    ''' </summary>
    Public Function SetUpBinMensiliRiscaldamento() As Boolean
        Dim H As Double() = New Double(11) {}
        Dim T As Double() = New Double(11) {}

        DatiC.MRisc = New mBIN(11) {}
        DatiC.MAcs = New mBIN(11) {}

        For i As Integer = 0 To 11
            H(i) = DClimaticiH.Hor(i)
            T(i) = DClimaticiH.Tmae(i)
        Next

        Dim TmediaProgetto As Double = DClimatici.temperaturaEsternaProgettoInvernale

        Dim TMedia As Double = T(0)
        Dim HMedia As Double = H(0)
        ' Correction added to January's standard deviation in elaborazionemese, computed from
        ' January's temperature and horizontal irradiation relative to the design temperature.
        ' Example: T(0) = 5, design = -5, H(0) = 5 gives -0.502 - 1.5825 + 6.375 - 0.8 = 3.4905.
        Dim deltaScartoQuadraticoMax As Double = -0.502 - 0.15825 * (TMedia - TmediaProgetto) + 0.06375 * Math.Pow(TMedia - TmediaProgetto, 2) - HMedia * 0.16

        ' Sets the switch-on and switch-off day and month of mHeatingP.ds from the climate zone
        ' letter; with Option Compare Text a lowercase letter matches too, and any other letter
        ' leaves mHeatingP.ds unchanged.
        Select Case DClimatici.pZonaClimatica
            Case Is = "A"
                mHeatingP.ds.gOn = 1
                mHeatingP.ds.mOn = 12
                mHeatingP.ds.gOff = 15
                mHeatingP.ds.mOff = 3
            Case Is = "B"
                mHeatingP.ds.gOn = 1
                mHeatingP.ds.mOn = 12
                mHeatingP.ds.gOff = 31
                mHeatingP.ds.mOff = 3
            Case Is = "C"
                mHeatingP.ds.gOn = 15
                mHeatingP.ds.mOn = 11
                mHeatingP.ds.gOff = 31
                mHeatingP.ds.mOff = 3
            Case Is = "D"
                mHeatingP.ds.gOn = 1
                mHeatingP.ds.mOn = 11
                mHeatingP.ds.gOff = 15
                mHeatingP.ds.mOff = 4
            Case Is = "E"
                mHeatingP.ds.gOn = 15
                mHeatingP.ds.mOn = 10
                mHeatingP.ds.gOff = 15
                mHeatingP.ds.mOff = 4
            Case Is = "F"
                mHeatingP.ds.gOn = 5
                mHeatingP.ds.mOn = 10
                mHeatingP.ds.gOff = 22
                mHeatingP.ds.mOff = 4
        End Select
        For i As Integer = 1 To 12
            DatiC.MRisc(i - 1) = New mBIN()
            ' Heating months come from DClimatici.pmmOn and pmmOff, joined with Or so the season
            ' can span the year end: pmmOn = 10 and pmmOff = 4 select October to December and
            ' January to April. Other months keep an empty mBIN.
            If (i >= DClimatici.pmmOn) Or (i <= DClimatici.pmmOff) Then
                ' Hours of heating in the month: operating days from
                ' fGiorniFunzionamentoMeseRiscaldamentoDPR412 times 24.
                Dim tmese As Double = fGiorniFunzionamentoMeseRiscaldamentoDPR412(i) * 24
                elaborazionemese(i - 1, H(i - 1), T(i - 1), deltaScartoQuadraticoMax, DatiC.MRisc(i - 1), tmese)
            End If
        Next

        ' The second pass uses the full-month series, so the January correction is recomputed from
        ' DClimatici rather than DClimaticiH.
        For i As Integer = 0 To 11
            H(i) = DClimatici.Hor(i)
            T(i) = DClimatici.Tmae(i)
        Next
        TMedia = T(0)
        HMedia = H(0)
        deltaScartoQuadraticoMax = -0.502 - 0.15825 * (TMedia - TmediaProgetto) + 0.06375 * Math.Pow(TMedia - TmediaProgetto, 2) - HMedia * 0.16
        For i As Integer = 0 To 11
            ' Here every month uses all its hours, e.g. 31 * 24 = 744 for January.
            Dim tmese As Double = GGMese(i) * 24
            DatiC.MAcs(i) = New mBIN
            elaborazionemese(i, H(i), T(i), deltaScartoQuadraticoMax, DatiC.MAcs(i), tmese)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Turns one month's mean temperature and irradiation into a histogram of hours per integer
    ''' temperature, shaped as a normal distribution over the mean plus or minus two standard
    ''' deviations, and writes the kept temperatures and hours into ccc as semicolon-separated
    ''' strings.
    ''' </summary>
    Private Sub elaborazionemese(ByVal mese As Integer, ByVal irradiazioneXML As Double, ByVal tempMediaMensile As Double, ByVal deltaScartoQuadraticoMax As Double, ByVal ccc As mBIN, ByVal tmese As Double)
        Dim Hmedia As Double = irradiazioneXML
        Dim Tmedia As Double = tempMediaMensile
        ' Bins with fewer hours than 1.5% of the month are dropped; for 744 hours the limit is
        ' 11.16 hours.
        Dim TNumeroOreLimiteMinimo As Double = tmese * 0.015
        Dim sommaTempo As Double = 0

        Dim deltaT, deltaScartoQuadraticoMedio, Deviazionestandard As Double
        ' mese is 0-based, so the +1 maps it to calendar months: January gets the full correction,
        ' February and December half, all others none.
        Select Case mese + 1
            Case 1
                deltaScartoQuadraticoMedio = deltaScartoQuadraticoMax
            Case 2, 12
                deltaScartoQuadraticoMedio = deltaScartoQuadraticoMax * 0.5
            Case Else
                deltaScartoQuadraticoMedio = 0
        End Select
        ' Example: H = 5 in January with correction 3.4905 gives 1.8 + 0.8 + 3.4905 = 6.0905.
        Deviazionestandard = 1.8 + Hmedia * 0.16 + deltaScartoQuadraticoMedio

        ' A negative deviation stops here after a message box, leaving ccc with whatever fields it
        ' already had.
        If Deviazionestandard < 0 Then
            MsgBox("errore dati climatici")
            Return
            'deviazione standard
        End If

        ' The range ends are converted to whole degrees through Arrotonda; e.g. mean 5 with
        ' deviation 3 covers -1 to 11.
        Dim tminimo As Integer = Arrotonda(Tmedia - 2 * Deviazionestandard, 0, True)
        Dim tmassimo As Integer = Arrotonda(Tmedia + 2 * Deviazionestandard, 0, True)

        Dim Ttemp As New Dictionary(Of Integer, Single)
        Dim TempX As New Dictionary(Of Integer, Single)
        For t As Integer = tminimo To tmassimo
            ' Hours at temperature t: the normal density at t for this mean and deviation, times
            ' the month's hours.
            deltaT = (1 / (Deviazionestandard * Math.Sqrt(6.28318530711796))) * Math.Exp(-0.5 * Math.Pow(((t - tempMediaMensile) / Deviazionestandard), 2)) * tmese
            ' The total includes bins about to be dropped, so after rescaling the kept bins sum to
            ' less than tmese.
            sommaTempo += deltaT
            If deltaT < TNumeroOreLimiteMinimo Then
                ' 9999 marks a dropped bin; the later passes skip any value equal to it.
                deltaT = 9999
            End If

            Ttemp.Add(t, deltaT)
        Next

        For Each el In Ttemp
            If el.Value = 9999 Then
                TempX.Add(el.Key, el.Value)
            Else
                ' Each kept bin is rescaled by tmese / sommaTempo.
                deltaT = tmese * el.Value / sommaTempo
                TempX.Add(el.Key, deltaT)
            End If
        Next

        ' tmi and tma become the first and last kept temperatures in enumeration order; both stay
        ' 9999 when every bin was dropped.
        Dim tmi As Integer = 9999
        Dim tma As Integer = 9999
        For Each el In TempX
            If el.Value <> 9999 Then
                tmi = el.Key
                Exit For
            End If
        Next
        For Each el In TempX.Reverse
            If el.Value <> 9999 Then
                tma = el.Key
                Exit For
            End If
        Next
        Dim TempK As String = Nothing
        Dim TempH As String = Nothing
        ' With at least one kept bin, builds matching lists such as TempK = '2;3;4' and TempH with
        ' hours rounded to 2 decimals; the separator is left out after tma so neither string ends
        ' with ';'. With no kept bin both stay Nothing.
        If (tmi <> 9999) Or (tma <> 9999) Then
            For Each el In TempX
                If el.Value <> 9999 Then
                    TempK = TempK & el.Key
                    If el.Key <> tma Then
                        TempK = TempK & ";"
                    End If
                    TempH = TempH & Math.Round(el.Value, 2)
                    If el.Key <> tma Then
                        TempH = TempH & ";"
                    End If
                End If
            Next
        End If
        ' TempH, still Nothing when no bin was kept, goes through ReplaceCommastr before being
        ' stored.
        TempH = ReplaceCommastr(TempH)

        ' The month is stored 1-based in the record.
        ccc.mese = mese + 1
        ccc.tmin = tmi
        ccc.tmax = tma
        ccc.t = TempK
        ccc.H = TempH


    End Sub

    ''' <summary>
    ''' Reads the shading-factor tables fhor, fov and ffin under the uni11300-1_app_d node of
    ''' xmlTABE and, for every row, interpolates each of three columns at latitudine over six
    ''' breakpoints, storing the rounded result in DClimatici.mFhor, mFov and mFfin. A missing root
    ''' node or a malformed dati attribute jumps to cnsErr and the function returns False; entries
    ''' written before the error remain.
    ''' </summary>
    Public Function SetUpFattoriOmbreggiatura(ByVal latitudine As Single) As Boolean
        Dim Tabella As String
        Dim FAttoriAbsolut0_5 As Single() = New Single(5) {}
        Dim FAttoriAbsolutELatitudine As Single() = New Single(5) {}
        ' Breakpoints 36 to 46 in steps of 2 against which latitudine is interpolated; each row's
        ' six value groups line up with them by position.
        FAttoriAbsolut0_5(0) = 36
        FAttoriAbsolut0_5(1) = 38
        FAttoriAbsolut0_5(2) = 40
        FAttoriAbsolut0_5(3) = 42
        FAttoriAbsolut0_5(4) = 44
        FAttoriAbsolut0_5(5) = 46

        For ttab = 1 To 3
            ' Choose is 1-based, so ttab = 1, 2, 3 selects fhor, fov, ffin in turn.
            Tabella = Choose(ttab, "fhor", "fov", "ffin")
            Dim xnodeOrientamenti As Chilkat.Xml
            Dim xnodeLatitudine As Chilkat.Xml
            Dim xnodeENS As Chilkat.Xml
            Dim idatiar0 As Object
            Dim indiceLatitudine As Integer
            Dim indiceENS As Integer

            xnodeOrientamenti = xmlTABE.FindChild("uni11300-1_app_d")
            If xnodeOrientamenti Is Nothing Then GoTo cnsErr
            ' A missing table node is skipped without error.
            xnodeOrientamenti = xnodeOrientamenti.FindChild(Tabella)

            If Not xnodeOrientamenti Is Nothing Then
                xnodeLatitudine = xnodeOrientamenti.FirstChild
                ' indiceLatitudine counts the table's child nodes from 0 and indiceENS the
                ' children of each, giving the first two indices of the target arrays.
                indiceLatitudine = -1
                Do While (Not xnodeLatitudine Is Nothing)
                    indiceLatitudine += 1
                    indiceENS = -1
                    xnodeENS = xnodeLatitudine.FirstChild
                    Do While (Not xnodeENS Is Nothing)
                        indiceENS += 1
                        ' dati must hold six '|'-separated groups, each of three ','-separated
                        ' numbers; group k2 lines up with breakpoint k2, and number k1 inside it
                        ' feeds the third array index.
                        idatiar0 = Split(xnodeENS.GetAttrValue("dati"), "|")
                        If UBound(idatiar0) <> 5 Then GoTo cnsErr


                        For k1 = 0 To 2
                            For k2 = 0 To 5
                                Dim datix As Object = Split(idatiar0(k2), ",")
                                If UBound(datix) <> 2 Then GoTo cnsErr
                                ' Val reads the leading number of the text and yields 0 if there
                                ' is none.
                                FAttoriAbsolutELatitudine(k2) = Val(datix(k1))

                            Next
                            Select Case Tabella
                                Case "fhor"
                                    ' Result rounded to 3 decimals and stored at index k1.
                                    DClimatici.mFhor(indiceLatitudine, indiceENS, k1) = Math.Round(InterpLineare(FAttoriAbsolut0_5, FAttoriAbsolutELatitudine, 5, latitudine), 3)
                                Case "fov"
                                    DClimatici.mFov(indiceLatitudine, indiceENS, k1) = Math.Round(InterpLineare(FAttoriAbsolut0_5, FAttoriAbsolutELatitudine, 5, latitudine), 3)
                                Case "ffin"
                                    DClimatici.mFfin(indiceLatitudine, indiceENS, k1) = Math.Round(InterpLineare(FAttoriAbsolut0_5, FAttoriAbsolutELatitudine, 5, latitudine), 3)
                            End Select
                        Next k1

                        ' NextSibling2 moves this Chilkat node to its next sibling and returns 0
                        ' when there is none, which ends the loop.
                        If xnodeENS.NextSibling2 = 0 Then
                            xnodeENS = Nothing
                        End If
                    Loop

                    If xnodeLatitudine.NextSibling2 = 0 Then
                        xnodeLatitudine = Nothing
                    End If

                Loop
            End If
        Next ttab

        Dim ens1 As Integer
        ' Fills the derived columns: index 3 is the mean of columns 2 and 1, index 4 the mean of
        ' columns 0 and 1, e.g. 0.8 and 0.6 give 0.7. The loops cover first indices 0 to 11 and
        ' second indices 0 to 4 for mFhor and 0 to 3 for mFov and mFfin, including slots no XML
        ' row filled.
        For lat1 = 0 To 11
            For ens1 = 0 To 4
                DClimatici.mFhor(lat1, ens1, 3) = Math.Round((DClimatici.mFhor(lat1, ens1, 2) + DClimatici.mFhor(lat1, ens1, 1)) / 2, 3)
                DClimatici.mFhor(lat1, ens1, 4) = Math.Round((DClimatici.mFhor(lat1, ens1, 0) + DClimatici.mFhor(lat1, ens1, 1)) / 2, 3)
            Next ens1
        Next lat1
        For lat1 = 0 To 11
            For ens1 = 0 To 3
                DClimatici.mFov(lat1, ens1, 3) = Math.Round((DClimatici.mFov(lat1, ens1, 2) + DClimatici.mFov(lat1, ens1, 1)) / 2, 3)
                DClimatici.mFov(lat1, ens1, 4) = Math.Round((DClimatici.mFov(lat1, ens1, 0) + DClimatici.mFov(lat1, ens1, 1)) / 2, 3)


                DClimatici.mFfin(lat1, ens1, 3) = Math.Round((DClimatici.mFfin(lat1, ens1, 2) + DClimatici.mFfin(lat1, ens1, 1)) / 2, 3)
                DClimatici.mFfin(lat1, ens1, 4) = Math.Round((DClimatici.mFfin(lat1, ens1, 0) + DClimatici.mFfin(lat1, ens1, 1)) / 2, 3)
            Next ens1
        Next lat1

        Return True
' Reached only by GoTo; the function ends without setting a result, so it returns False.
cnsErr:


    End Function
End Module
