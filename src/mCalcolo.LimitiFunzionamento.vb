' Works out heating and cooling operating periods. cLimitiFunzionamento sets fixed switch-on and
' switch-off dates for the climate zone letter in mHeatingP412.ds. It narrows the heating window
' to the overlap of that period with mHeatingP.ds, trims mCoolingP.ds so it stays outside that
' window, and stores the results in DatiC.IStagione. cLimitiFunzionamentoZona computes a zone's
' own season and falls back on mHeatingP412.ds, so cLimitiFunzionamento must run first.
Option Compare Text
Option Strict Off
Option Explicit On


Imports Chilkat
Imports System.Math

Partial Module mCalcolo
    ''' <summary>
    ''' Always returns True. It reads the zone from the XML only when forza_zona_climatica is empty,
    ''' and it changes mCoolingP.ds in place.
    ''' </summary>
    Function cLimitiFunzionamento(ByVal xmlGen As Chilkat.Xml, ByVal forza_zona_climatica As String) As Boolean
        Dim ngstag(11) As Double
        Dim ext(364) As Double
        Dim ng(364) As Double
        Dim ngmese(11) As Single
        Dim text1 As String
        Dim d As Date
        mTrasmissione.cInterpolazione_GiorniAnno(ext, DClimatici.Tmae)
        If Len(forza_zona_climatica) = 0 Then
            text1 = xmlGen.FindChild("Dati_Climatici|Zona_Climatica").Content
        Else
            text1 = forza_zona_climatica
        End If
        ' Option Compare Text makes this match ignore case. A letter outside A to F leaves
        ' mHeatingP412.ds as it was.
        Select Case text1
            Case "A"
                mHeatingP412.ds.gOn = 1
                mHeatingP412.ds.mOn = 12
                mHeatingP412.ds.gOff = 15
                mHeatingP412.ds.mOff = 3
            Case "B"
                mHeatingP412.ds.gOn = 1
                mHeatingP412.ds.mOn = 12
                mHeatingP412.ds.gOff = 31
                mHeatingP412.ds.mOff = 3
            Case "C"
                mHeatingP412.ds.gOn = 15
                mHeatingP412.ds.mOn = 11
                mHeatingP412.ds.gOff = 31
                mHeatingP412.ds.mOff = 3
            Case "D"
                mHeatingP412.ds.gOn = 1
                mHeatingP412.ds.mOn = 11
                mHeatingP412.ds.gOff = 15
                mHeatingP412.ds.mOff = 4
            Case "E"
                mHeatingP412.ds.gOn = 15
                mHeatingP412.ds.mOn = 10
                mHeatingP412.ds.gOff = 15
                mHeatingP412.ds.mOff = 4
            Case "F"
                mHeatingP412.ds.gOn = 5
                mHeatingP412.ds.mOn = 10
                mHeatingP412.ds.gOff = 22
                mHeatingP412.ds.mOff = 4
        End Select
        ' On date in 2010 and off date in 2011, inclusive. Zone E: 15 October to 15 April is 182
        ' days by DateDiff, plus 1 gives 183.
        mHeatingP412.ds.ng = Abs(DateDiff("d", DateSerial(2010, mHeatingP412.ds.mOn, mHeatingP412.ds.gOn), DateSerial(2011, mHeatingP412.ds.mOff, mHeatingP412.ds.gOff))) + 1
        d = New Date(2010, 1, 1)
        dsinv.gOn = 0
        dsinv.mOn = 0
        dsinv.gOff = 0
        dsinv.mOff = 0
        ' dsinv.Off becomes the earlier of the two switch-off dates, compared by month and then by
        ' day.
        dsinv.ng = 0
        'RISCALDAMENTO
        If mHeatingP.ds.mOff > mHeatingP412.ds.mOff Then
            dsinv.mOff = mHeatingP412.ds.mOff
            dsinv.gOff = mHeatingP412.ds.gOff
        ElseIf mHeatingP.ds.mOff = mHeatingP412.ds.mOff Then
            If mHeatingP.ds.gOff >= mHeatingP412.ds.gOff Then
                dsinv.mOff = mHeatingP412.ds.mOff
                dsinv.gOff = mHeatingP412.ds.gOff
            Else
                dsinv.mOff = mHeatingP.ds.mOff
                dsinv.gOff = mHeatingP.ds.gOff
            End If
        ElseIf mHeatingP.ds.mOff < mHeatingP412.ds.mOff Then
            dsinv.mOff = mHeatingP.ds.mOff
            dsinv.gOff = mHeatingP.ds.gOff
        End If
        ' dsinv.On becomes the later switch-on date, so dsinv covers only the days both heating
        ' periods share, running across the new year.
        If mHeatingP.ds.mOn < mHeatingP412.ds.mOn Then
            dsinv.mOn = mHeatingP412.ds.mOn
            dsinv.gOn = mHeatingP412.ds.gOn
        ElseIf mHeatingP.ds.mOn = mHeatingP412.ds.mOn Then
            If mHeatingP.ds.gOn <= mHeatingP412.ds.gOn Then
                dsinv.mOn = mHeatingP412.ds.mOn
                dsinv.gOn = mHeatingP412.ds.gOn
            Else
                dsinv.mOn = mHeatingP.ds.mOn
                dsinv.gOn = mHeatingP.ds.gOn
            End If
        ElseIf mHeatingP.ds.mOn > mHeatingP412.ds.mOn Then
            dsinv.mOn = mHeatingP.ds.mOn
            dsinv.gOn = mHeatingP.ds.gOn
        End If

        ' dsH takes mHeatingP.ds as it stands, not the narrowed dsinv.
        DatiC.IStagione.dsH = mHeatingP.ds

        'Operazioni sul raffreddamento per sottrarre i periodi gia nel riscaldamento

        If DateSerial(0, mCoolingP.ds.mOn, mCoolingP.ds.gOn) <= DateSerial(0, dsinv.mOff, dsinv.gOff) Then
            ' Both sides use the same year, so only month and day count. A cooling start on or
            ' before heating switch-off moves to the next day, and DateSerial rolls the overflow
            ' over: 31 March plus one gives 1 April.
            d = DateSerial(0, dsinv.mOff, dsinv.gOff + 1)
            mCoolingP.ds.mOn = Month(d)
            mCoolingP.ds.gOn = Day(d)
        End If

        If DateSerial(0, mCoolingP.ds.mOff, mCoolingP.ds.gOff) >= DateSerial(0, dsinv.mOn, dsinv.gOn) Then
            ' Cooling now ends the day before heating switches on. Day 0 rolls back, so 1 November
            ' gives 31 October.
            d = DateSerial(0, dsinv.mOn, dsinv.gOn - 1)
            mCoolingP.ds.mOff = Month(d)
            mCoolingP.ds.gOff = Day(d)

        End If

        ' Unlike the heating count there is no +1 here. For example, 1 May to 30 September gives
        ' 152.
        mCoolingP.ds.ng = Abs(DateDiff("d", DateSerial(2010, mCoolingP.ds.mOn, mCoolingP.ds.gOn), DateSerial(2010, mCoolingP.ds.mOff, mCoolingP.ds.gOff)))
        DatiC.IStagione.dsC = mCoolingP.ds
        cLimitiFunzionamento = True
    End Function

    ''' <summary>
    ''' Heating season of a zone (UNI/TS 11300-1, 10.1) from the monthly balance in mHeatingZ (MJ):
    ''' heating days are those whose daily outdoor temperature, interpolated from the months, is below
    ''' the limit θi - (η·gains - extra flows + opaque solar gains) / (H·t). Switch-on is the first
    ''' such day after 30 June, switch-off the last up to 30 June (0 if none). A zone without losses
    ''' takes the DPR 412/93 period. Writes mHeatingZ.ds.
    ''' </summary>
    Public Sub cLimitiFunzionamentoZona(ByVal mHeatingZ As mDatiCalcolo)
        Const F As Double = 0.0864
        Dim Tlim(11) As Double
        Dim Te(11) As Double
        Dim TlimG(364) As Double
        Dim TeG(364) As Double
        Dim H, t, Ti, dispersioni, bilancio As Double
        Dim valido As Boolean = False

        For m As Integer = 0 To 11
            Te(m) = DClimaticiH.Tmae(m)
            H = mHeatingZ.Htradj(m) + mHeatingZ.hveadj(m)
            t = F * GGMese(m)
            ' A month without usable losses keeps the limit equal to its outdoor temperature, so
            ' on its own it marks no heating day.
            Tlim(m) = Te(m)
            If H > 0 AndAlso t > 0 AndAlso mHeatingZ.Htradj(m) > 0 Then
                ' Indoor temperature from the month's transmission losses.
                dispersioni = mHeatingZ.Qd(m) + mHeatingZ.Qg(m) + mHeatingZ.Qu(m) + mHeatingZ.Qa(m)
                ' Indoor temperature is back-solved from the transmission losses. For example, Te
                ' 5 with losses 300 over Htr·t 20 gives Ti 20.
                Ti = Te(m) + dispersioni / (mHeatingZ.Htradj(m) * t)
                bilancio = mHeatingZ.QxsOP(m) + mHeatingZ.QxsTR(m) + mHeatingZ.Qxs_U(m) - mHeatingZ.QsolOP(m) -
                           mHeatingZ.EtaGn(m) * (mHeatingZ.Qint(m) + mHeatingZ.Qint_U(m) + mHeatingZ.QsolTR(m) + mHeatingZ.Qsol_U(m))
                ' Net gains make bilancio negative and lower the limit. For example, Ti 20 with
                ' bilancio -60 over H·t 30 gives Tlim 18.
                Tlim(m) = Ti + bilancio / (H * t)
                valido = True
            End If
        Next

        With mHeatingZ.ds
            ' No month qualified, so the period and day count come straight from mHeatingP412.ds.
            If Not valido Then
                .gOn = mHeatingP412.ds.gOn : .mOn = mHeatingP412.ds.mOn
                .gOff = mHeatingP412.ds.gOff : .mOff = mHeatingP412.ds.mOff
                .ng = mHeatingP412.ds.ng
                Exit Sub
            End If

            ' Both series go through the same daily interpolation, so each day compares like with
            ' like.
            mTrasmissione.cInterpolazione_GiorniAnno(TeG, Te)
            mTrasmissione.cInterpolazione_GiorniAnno(TlimG, Tlim)

            Dim d As Integer
            Dim ultimoPrimavera As Integer = -1
            Dim primoAutunno As Integer = -1
            ' Zero-based index of 30 June: day 181, minus 1, gives 180.
            Dim finePrimoSemestre As Integer = DateSerial(2010, 6, 30).DayOfYear - 1
            For d = 0 To 364
                ' Spring keeps overwriting and so ends on the last heating day up to index 180.
                ' Autumn keeps the first heating day after it.
                If TeG(d) < TlimG(d) Then
                    If d <= finePrimoSemestre Then
                        ultimoPrimavera = d
                    ElseIf primoAutunno < 0 Then
                        primoAutunno = d
                    End If
                End If
            Next

            Dim giorno As Date
            .gOff = 0 : .mOff = 0 : .gOn = 0 : .mOn = 0 : .ng = 0
            If ultimoPrimavera >= 0 Then
                giorno = DateSerial(2010, 1, 1).AddDays(ultimoPrimavera)
                .gOff = giorno.Day : .mOff = giorno.Month
                ' Counts from 1 January through the switch-off day. Index 104 (15 April) gives 105
                ' days.
                .ng += ultimoPrimavera + 1
            End If
            If primoAutunno >= 0 Then
                giorno = DateSerial(2010, 1, 1).AddDays(primoAutunno)
                .gOn = giorno.Day : .mOn = giorno.Month
                ' Counts the switch-on day through 31 December. Index 287 (15 October) gives 78
                ' days, so 183 in total with spring.
                .ng += 365 - primoAutunno
            End If
            ' With no heating day at all, the dates come from mHeatingP412.ds but ng stays 0. When
            ' only one side is found, the other side's day and month remain 0.
            If ultimoPrimavera < 0 AndAlso primoAutunno < 0 Then
                .gOn = mHeatingP412.ds.gOn : .mOn = mHeatingP412.ds.mOn
                .gOff = mHeatingP412.ds.gOff : .mOff = mHeatingP412.ds.mOff
                .ng = 0
            End If
        End With
    End Sub

End Module
