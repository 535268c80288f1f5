' Computes a heat pump generator's monthly and seasonal balance for space heating and for domestic
' hot water, working on temperature bins within each month. Each routine builds twelve monthly bin
' sets in a GenPdc and spreads the month's required heat over the eligible bins. Per-bin power,
' COP, backup and auxiliary figures come from wCOPeffettivo or wCOPeffettivoACS and are written
' back into the bins as semicolon-separated strings. Monthly totals then fill a
' RisultatiGeneratori, which yields a seasonal SPF checked against SPFmin. CalcoloRiscaldamento
' subtracts the hours stored in the hot water GenPdc, so when both are used the hot water figures
' must already be in place. Option Compare Text makes string tests such as the id192 check
' case-insensitive.
Option Compare Text

Imports Chilkat

Partial Module mGeneratori
    ''' <summary>
    ''' Heating pass. Each month's demand from QgnoutH is split among bins by degree-hours below the
    ''' heating shutdown temperature and turned into a mean power per bin for wCOPeffettivo. The
    ''' per-bin results are multiplied back by bin hours to give delivered heat, compressor input,
    ''' backup and auxiliary energy. GENH1 receives the per-bin strings and GENH the monthly and
    ''' seasonal totals.
    ''' </summary>
    Private Sub CalcoloRiscaldamento(ByVal xmlG As Xml, ByVal QgnoutH() As Double, ByVal iSorgenteFredda As Integer, ByVal RecordTemperature As mDatiCalcolo.TpTemperatureAcqua, ByVal Tcutoffmin As Double, ByVal Tbivalente As Double, ByVal fTbivalente As Integer, ByVal Tcutoffmax As Double, ByVal SPFmin As Double, ByVal Ph() As Single, ByVal Pw() As Single, ByRef GENH As mDatiCalcolo.RisultatiGeneratori, ByVal modalitaACS As Boolean, ByRef GENH1 As GenPdc, ByVal GenW1 As GenPdc)
        '******************************************************************************************************************
        '**************************************Ciclo generatore Riscaldamento **********************************************
        '******************************************************************************************************************

        Dim XMLREPLY As Xml = New Xml 'lascia cosi
        Dim xmlBin As Xml = New Xml  'lascia cosi
        Dim iCol As Integer
        Dim gg As Double
        Dim ICH As Integer
        Dim mese As Integer
        Dim iBin As Integer
        Dim query As Object
        Dim strarr() As Object
        Dim QPAch() As Object
        Dim QpHch() As Object
        Dim FasceH As New Dictionary(Of Integer, Double)
        Dim k As Integer
        Dim binString As String
        Dim binStringCurv As String
        Dim binStringAux As String
        Dim iTmin As Integer
        Dim iTmax As Integer
        Dim lowestTemp As Single
        Dim highestTemp As Single
        Dim COPBin As New Dictionary(Of Integer, Double)
        Dim QhBin As New Dictionary(Of Integer, Double)
        Dim QoutBin As New Dictionary(Of Integer, Double)
        Dim PotBin As New Dictionary(Of Integer, Double)
        Dim QrhBin As New Dictionary(Of Integer, Double)
        Dim QauxBin As New Dictionary(Of Integer, Double)
        Dim QhRichAchx(11) As Double
        Dim Qhrichm2(11) As Double
        Dim dcoph(11) As Double
        Dim Tempo(11) As Double
        Dim Qgninh_a(11) As Double
        Dim Qgn_Auh(11) As Double
        Dim dqcomph(11) As Double
        Dim COPCalc(11) As Double
        Dim COPCalcY(11) As Double
        Dim iMese As Integer
        Dim rapportoGG As Double
        Dim sumFasce As Double
        Dim binAttivo As Boolean
        Dim tBin As Single
        Dim ISiNo As Integer
        Dim qpHch1 As Double
        Dim qComp As Double
        Dim qAux As Double

        ' The demand is copied element by element and only read afterwards, so QgnoutH itself is
        ' not modified.
        For ICH = 0 To 11
            Qhrichm2(ICH) = QgnoutH(ICH)
        Next ICH
        ' ReDim without Preserve drops whatever bins GENH1 held and leaves exactly twelve empty
        ' slots, one per month.
        ReDim GENH1.BinPdc(11)

        ' With a cold source code above 2, each heating month becomes a single bin at the monthly
        ' mean temperature from the XML, so tmin equals tmax and t and H hold one value each. H is
        ' the month's operating days times 24; for example, 31 days give 744. Months with no
        ' operating days keep an empty mBIN. Otherwise the bins are copied month by month from
        ' mCalcolo.DatiC.MRisc.
        If iSorgenteFredda > 2 Then
            For ICH = 0 To 11
                GENH1.BinPdc(ICH) = New mBIN
                mese = fGiorniFunzionamentoMeseRiscaldamento(ICH)

                If mese > 0 Then
                    ' CInt rounds to the nearest integer, with halves going to the even value, for
                    ' the bin bounds, while t keeps the unrounded mean; for example, 4.5 gives
                    ' tmin and tmax of 4.
                    gg = LoadNum(xmlG.FindChild("Riscaldamento|Temperatura_Media_Mensile").GetAttrValue(gMonthDesc(ICH)))
                    GENH1.BinPdc(ICH).mese = ICH + 1
                    GENH1.BinPdc(ICH).tmin = CInt(gg)
                    GENH1.BinPdc(ICH).tmax = CInt(gg)
                    GENH1.BinPdc(ICH).t = gg
                    GENH1.BinPdc(ICH).H = mese * 24
                End If
            Next ICH
        Else
            For ICH = 0 To 11
                GENH1.BinPdc(ICH) = New mBIN
                GENH1.BinPdc(ICH).mese = mCalcolo.DatiC.MRisc(ICH).mese
                GENH1.BinPdc(ICH).tmin = mCalcolo.DatiC.MRisc(ICH).tmin
                GENH1.BinPdc(ICH).tmax = mCalcolo.DatiC.MRisc(ICH).tmax
                GENH1.BinPdc(ICH).t = mCalcolo.DatiC.MRisc(ICH).t
                GENH1.BinPdc(ICH).H = mCalcolo.DatiC.MRisc(ICH).H
            Next ICH
        End If

        ' Heating shutdown temperature; any bin at or above it gets zero weight in the demand
        ' split below.
        Dim Ttermreg As Double = mGlobalFunctions.LoadNum(xmlG.FindChild("Riscaldamento|Temperatura_Disattivazione_Riscaldamento").Content)


LINIZIOH:

        '**************************************************
        dcoph = Nothing
        dqcomph = Nothing
        Tempo = Nothing
        Qgninh_a = Nothing
        Qgn_Auh = Nothing
        ' Every monthly accumulator restarts at zero, because each month only adds into its own
        ' slot.
        ReDim dcoph(11)
        ReDim dqcomph(11)
        ReDim Tempo(11)
        ReDim Qgninh_a(11)
        ReDim Qgn_Auh(11)

        For iMese = 0 To 11
            ' A month is skipped when both bounds are 0 or mese is not positive, which also skips
            ' a month whose only bin sits at 0 degrees. Its bin strings stay as they were and its
            ' totals stay zero.
            If GENH1.BinPdc(iMese).tmin <> 0 Or GENH1.BinPdc(iMese).tmax <> 0 Then
                mese = GENH1.BinPdc(iMese).mese
                If mese > 0 Then
                    ' t and H are parallel semicolon lists, where position i holds the temperature
                    ' and the hours of bin tmin+i. Val always reads a dot as the decimal
                    ' separator, whatever the culture.
                    query = Split(GENH1.BinPdc(iMese).t, ";")
                    iBin = UBound(query)
                    ReDim strarr(iBin)
                    For k = 0 To iBin
                        strarr(k) = Val(query(k))
                    Next
                    query = Split(GENH1.BinPdc(iMese).H, ";")
                    iBin = UBound(query)
                    ReDim QPAch(iBin)
                    For k = 0 To iBin
                        QPAch(k) = Val(query(k))
                    Next
                    ' When the hot water generator has bins, its H for the same month is
                    ' subtracted from the heating hours position by position, so hours spent on
                    ' hot water are not counted again for heating. Only positions present in both
                    ' lists are adjusted. The test looks at slot 0 alone, so GenW1 must hold all
                    ' twelve months whenever slot 0 is set.
                    If GenW1.BinPdc(0) IsNot Nothing Then
                        query = Split(GenW1.BinPdc(iMese).H, ";")
                        iBin = UBound(query)
                        ReDim QpHch(iBin)
                        For k = 0 To iBin
                            QpHch(k) = Val(query(k))
                        Next
                        rapportoGG = fGiorniFunzionamentoMeseRiscaldamento(iMese) / GGMese(iMese)
                        For k = 0 To UBound(QPAch)
                            If k <= iBin Then
                                QPAch(k) = QPAch(k) - QpHch(k)
                            End If
                        Next
                    End If

                    iTmin = GENH1.BinPdc(iMese).tmin
                    iTmax = GENH1.BinPdc(iMese).tmax
                    FasceH.Clear()
                    sumFasce = 0
                    For k = iTmin To iTmax
                        ' iCol is just k minus iTmin, the position of bin k in the parsed lists;
                        ' for example, iTmin -5 and k -3 give 2. FasceH is keyed by bin
                        ' temperature.
                        iCol = iTmax - iTmin - (iTmax - k)
                        ' A bin's weight is its hours times its gap below the shutdown
                        ' temperature, clipped at zero. For example, with a shutdown of 20, a bin
                        ' at 5 with 40 hours weighs 600, while a bin at 22 weighs 0. A negative
                        ' hour count left by the subtraction above is clipped too.
                        FasceH.Add(k, QPAch(iCol) * (Ttermreg - strarr(iCol)))
                        If FasceH(k) < 0 Then FasceH(k) = 0
                        sumFasce = sumFasce + FasceH(k)
                    Next

                    QhBin.Clear()
                    QoutBin.Clear()
                    PotBin.Clear()
                    QrhBin.Clear()
                    COPBin.Clear()
                    QauxBin.Clear()
                    ' -999 and 999 are sentinels meaning no bin found; both must be replaced
                    ' before wCOPeffettivo is called.
                    lowestTemp = -999
                    highestTemp = 999
                    binString = Nothing
                    For k = iTmin To iTmax
                        binAttivo = False
                        ' A bin is eligible when it is at or above Tcutoffmin and either
                        ' fTbivalente is 2, or fTbivalente is 1 and the bin is at or above
                        ' Tbivalente; And binds tighter than Or. Any other fTbivalente makes every
                        ' bin ineligible. The month's supply temperature must also not exceed
                        ' Tcutoffmax, a test that is the same for all bins of the month.
                        If k >= Tcutoffmin And (fTbivalente = 2 Or k >= Tbivalente And fTbivalente = 1) Then
                            If RecordTemperature.TempMandataPint(iMese) <= Tcutoffmax Then
                                If lowestTemp = -999 Then lowestTemp = k
                                ' highestTemp ends on the last eligible bin with positive weight.
                                ' If every eligible bin has zero weight, it keeps 999 while
                                ' lowestTemp is set.
                                If FasceH(k) > 0 AndAlso k < 999 Then highestTemp = k
                                If sumFasce > 0 Then
                                    ' Demand is split in proportion to weight and rounded to whole
                                    ' units. For example, demand 1000 with weights 600 and 200
                                    ' (sum 800) gives 750 and 250. The rounded shares need not add
                                    ' back exactly to the demand.
                                    QhBin.Add(k, Math.Round(Qhrichm2(iMese) * (FasceH(k) / sumFasce), 0))
                                Else
                                    QhBin.Add(k, 0)
                                End If
                                iCol = iTmax - iTmin - (iTmax - k)
                                If QPAch(iCol) > 0 Then
                                    ' Mean power asked of the pump in this bin is its demand share
                                    ' over its hours; for example, 750 over 40 hours is 18.75. A
                                    ' bin with no hours gets no PotBin entry and stays inactive.
                                    PotBin.Add(k, QhBin(k) / QPAch(iCol))
                                    binAttivo = True
                                End If
                            Else
                                QhBin.Add(k, 0)
                                PotBin.Add(k, 0)
                            End If
                        Else
                            QhBin.Add(k, 0)
                            PotBin.Add(k, 0)
                        End If
                        If binAttivo Then
                            binString &= mFunctionXml.ReplaceComma(CStr(QPAch(iCol)))
                        Else
                            binString &= "0"
                        End If
                        If k <> iTmax Then binString &= ";"
                    Next
                    ' H is overwritten with the hours, after the hot water subtraction, of the
                    ' bins that are served and 0 elsewhere. QPAch still keeps those hours for the
                    ' loops below.
                    GENH1.BinPdc(iMese).H = binString

                    binString = ""
                    For tBin = iTmin To iTmax
                        If tBin < lowestTemp Or tBin > highestTemp Then
                            binString &= "0"
                        Else
                            ' tBin is a Single, so CInt turns it back into the integer dictionary
                            ' key. Bins outside lowestTemp..highestTemp are written as 0.
                            binString &= mFunctionXml.ReplaceComma(CStr(Math.Round(QhBin(CInt(tBin)), 2)))
                        End If
                        If tBin <> iTmax Then binString &= ";"
                    Next
                    GENH1.BinPdc(iMese).Qhpoutbin = binString

                    ISiNo = -1
                    If Not lowestTemp = -999 And Not highestTemp = 999 Then
                        ' wCOPeffettivo runs only when both ends were found. It receives PotBin
                        ' and the emptied QoutBin, QrhBin, QauxBin and COPBin. The loops below
                        ' read all four by bin temperature for every bin from lowestTemp to
                        ' highestTemp.
                        ISiNo = wCOPeffettivo(RecordTemperature.TempMandataPint(iMese), lowestTemp, highestTemp, xmlG, PotBin, QoutBin, QrhBin, QauxBin, COPBin, modalitaACS)
                    End If

                    binString = Nothing
                    For k = iTmin To iTmax
                        If k < lowestTemp Or k > highestTemp Then
                            binString &= "0"
                        ElseIf lowestTemp = -999 Or highestTemp = 999 Then
                            binString &= "0"
                            QoutBin.Add(k, 0)
                            COPBin.Add(k, 0)
                            QrhBin.Add(k, 0)
                            QauxBin.Add(k, 0)
                        Else
                            binString &= mFunctionXml.ReplaceComma(CStr(COPBin(k)))
                        End If
                        If k <> iTmax Then binString &= ";"
                    Next
                    GENH1.BinPdc(iMese).COP_Effettivo = binString

                    binString = Nothing
                    binStringCurv = Nothing
                    binStringAux = Nothing
                    For k = iTmin To iTmax
                        qpHch1 = 0
                        qComp = 0
                        If k < lowestTemp Or k > highestTemp Then
                            binString &= "0"
                            binStringCurv &= "0"
                            binStringAux &= "0"
                        Else
                            iCol = iTmax - iTmin - (iTmax - k)
                            ' Tempo adds the full hours of every bin in range, whether or not the
                            ' pump meets the whole bin demand.
                            Tempo(iMese) = Tempo(iMese) + QPAch(iCol)
                            ' Each per-hour figure is multiplied by the bin's hours and rounded.
                            ' For example, QoutBin 2.5 over 40 hours gives 100, and with COP 3.2
                            ' the compressor input is 31.25, rounded to 31.
                            qpHch1 = Math.Round(QoutBin(k) * QPAch(iCol), 0)
                            dcoph(iMese) = dcoph(iMese) + qpHch1
                            ' A bin whose COP is not positive adds its output but no compressor
                            ' input.
                            If COPBin(k) > 0 Then qComp = Math.Round(qpHch1 / COPBin(k), 0)
                            dqcomph(iMese) = dqcomph(iMese) + qComp
                            binString &= CStr(qpHch1)
                            qpHch1 = Math.Round(QrhBin(k) * QPAch(iCol), 0)
                            binStringCurv &= CStr(qpHch1)
                            Qgninh_a(iMese) = Qgninh_a(iMese) + qpHch1
                            qAux = Math.Round(QauxBin(k) * QPAch(iCol), 0)
                            binStringAux &= mFunctionXml.ReplaceComma(CStr(qAux))
                            Qgn_Auh(iMese) = Qgn_Auh(iMese) + qAux
                        End If
                        If k <> iTmax Then binString &= ";"
                        If k <> iTmax Then binStringCurv &= ";"
                        If k <> iTmax Then binStringAux &= ";"
                    Next
                    GENH1.BinPdc(iMese).Q1hpoutbin = binString
                    GENH1.BinPdc(iMese).Q1hprhbin = binStringCurv
                    GENH1.BinPdc(iMese).Qauxmotorebin = binStringAux
                    ' A monthly output within 10 of the demand is set to the demand, absorbing the
                    ' rounding of the per-bin splits; larger gaps are kept.
                    If Math.Abs(Qhrichm2(iMese) - dcoph(iMese)) <= 10 Then
                        dcoph(iMese) = Qhrichm2(iMese)
                    End If
                End If
            End If
        Next iMese

        ' Delivered energy Qdel is the compressor input, and the pump's renewable share Qpren_PDC
        ' is output minus input. For example, 1000 out and 310 in give COP 3.2258 and 690
        ' renewable. A month with no input leaves COP at whatever GENH already held.
        For ICH = 0 To 11
            GENH.Q1gnOut(ICH) = dcoph(ICH)
            GENH.Qgnin(ICH) = dqcomph(ICH)
            GENH.Qgninrh(ICH) = Qgninh_a(ICH)
            GENH.Qdel(ICH) = dqcomph(ICH)
            If dqcomph(ICH) > 0 Then GENH.COP(ICH) = Math.Round(dcoph(ICH) / dqcomph(ICH), 4)
            GENH.TempoAttivazione(ICH) = Tempo(ICH)
            ' Primary energy uses the non-renewable and renewable factors already stored in GENH.
            GENH.Qpdel(ICH) = Math.Round(GENH.Qdel(ICH) * GENH.fpnren, 0)
            GENH.Qpren(ICH) = Math.Round(GENH.Qdel(ICH) * GENH.fpren, 0)
            GENH.Qpren_PDC(ICH) = Math.Round(dcoph(ICH) - dqcomph(ICH), 0)

            ' When id192 is "0", the electric fields mirror the totals. QprenEL takes the
            ' fpren-based Qpren before that value is replaced further down.
            If GENH.id192 = "0" Then
                GENH.QEl(ICH) = GENH.Qgnin(ICH)
                GENH.QpdelEl(ICH) = GENH.Qpdel(ICH)
                GENH.QprenEL(ICH) = GENH.Qpren(ICH)
            End If
            ' Emissions are kemdel per thousand units of delivered energy, rounded to 5 decimals;
            ' for example, kemdel 0.46 and Qdel 310 give 0.1426.
            GENH.CO2Del(ICH) = Math.Round(GENH.kemdel * (GENH.Qdel(ICH) / 1000), 5)

            GENH.QgnAux(ICH) = Qgn_Auh(ICH)
        Next ICH


        '*********Se SPF <= SPFmin annullo utilizzo Pdc

        Dim sumQH As Double = 0
        Dim sumQfH As Double = 0

        ' SPF is season output over season input, and 0 when there is no input; for example, 5000
        ' over 1600 gives 3.125.
        For ICH = 0 To 11
            sumQH = sumQH + dcoph(ICH)
            sumQfH = sumQfH + GENH.Qdel(ICH)
        Next

        GENH.SPF = 0
        If sumQfH > 0 Then GENH.SPF = Math.Round(sumQH / sumQfH, 4)

        ' At or below SPFmin, Qpren_PDC is replaced by twelve zeros, dropping the pump's renewable
        ' share. A season with no input has SPF 0, so it also lands here whenever SPFmin is not
        ' negative.
        If GENH.SPF <= SPFmin Then
            GENH.Qpren_PDC = Nothing
            ReDim GENH.Qpren_PDC(11)
        End If


        ' Qpren now takes the pump's renewable share, so Qptot is Qpdel plus Qpren_PDC, or Qpdel
        ' alone after the SPFmin cut.
        For ICH = 0 To 11
            GENH.Qpren(ICH) = GENH.Qpren_PDC(ICH)
            GENH.Qptot(ICH) = GENH.Qpdel(ICH) + GENH.Qpren(ICH)
        Next

        ' wAuxElCircuitoGeneratore receives the monthly activation hours, GENH.QgnAuxEl and the
        ' circuit setting read from the XML. The last argument is 2 here and 1 in the hot water
        ' pass.
        wAuxElCircuitoGeneratore(xmlG, GENH.TempoAttivazione, GENH.QgnAuxEl, mFunctionXml.XMLValueFromPath(xmlG, "Riscaldamento|Circuito_Generazione"), 2)

    End Sub

    ''' <summary>
    ''' Hot water pass. The month's demand is split by bin hours instead of degree-hours, and
    ''' wCOPeffettivoACS supplies the power per bin instead of taking it. Hours run per bin are
    ''' demand over that power, capped at the bin's hours, and become the H that the heating pass
    ''' subtracts. GENW1.BinPdc is filled without being reallocated, so the caller must already have
    ''' sized it to at least twelve slots.
    ''' </summary>
    Private Sub CalcoloAcs(ByVal xmlG As Xml, ByVal QgnoutW() As Double, ByVal iSorgenteFredda As Integer, ByVal RecordTemperature As mDatiCalcolo.TpTemperatureAcqua, ByVal Tcutoffmin As Double, ByVal Tbivalente As Double, ByVal fTbivalente As Integer, ByVal Tcutoffmax As Double, ByVal SPFmin As Double, ByVal Ph() As Single, ByVal Pw() As Single, ByRef GENW As mDatiCalcolo.RisultatiGeneratori, ByVal modalitaACS As Boolean, ByRef GENW1 As GenPdc)
        '******************************************************************************************************************
        '**************************************Ciclo generatore ACS********************************************************
        '******************************************************************************************************************

        Dim XMLREPLY As New Xml 'lascia cosi
        Dim FasceW As New Dictionary(Of Integer, Double)
        Dim oreBin As Double
        Dim ptarrayWin As Double
        Dim ICH As Integer
        Dim mese As Integer
        Dim iBin As Integer
        Dim query As Object
        Dim QPAcw() As Object
        Dim QpWch() As Object
        Dim SommaQpwch As Double
        Dim j As Integer
        Dim binString As String
        Dim binStringCurv As String
        Dim binStringAux As String
        Dim TminBin As Integer
        Dim TmaxBin As Integer
        Dim lowerTemp As Integer
        Dim higherTemp As Integer
        Dim idx As Integer
        Dim COPBin As New Dictionary(Of Integer, Double)
        Dim FasceCy As New Dictionary(Of Integer, Double)
        Dim QhBin As New Dictionary(Of Integer, Double)
        Dim PotBin As New Dictionary(Of Integer, Double)
        Dim QrhBin As New Dictionary(Of Integer, Double)
        Dim QauxBin As New Dictionary(Of Integer, Double)
        Dim QacsT1(11) As Double
        Dim Qrichm2(11) As Double
        Dim dcoph(11) As Double
        Dim Tempo(11) As Double
        Dim Qgninh_a(11) As Double
        Dim Qgn_Auh(11) As Double
        Dim dqcomph(11) As Double
        Dim COPCalc(11) As Double
        Dim COPCalcY(11) As Double
        Dim iMese As Integer
        Dim ISiNo As Integer

        For ICH = 0 To 11
            Qrichm2(ICH) = QgnoutW(ICH)
        Next ICH


        ' Same single-bin reduction as in heating, but H is GGMese times 24 and the temperature
        ' still comes from the heating mean-temperature node.
        If iSorgenteFredda > 2 Then
            For ICH = 0 To 11
                GENW1.BinPdc(ICH) = New mBIN
                mese = GGMese(ICH)
                If mese > 0 Then
                    ptarrayWin = LoadNum(xmlG.FindChild("Riscaldamento|Temperatura_Media_Mensile").GetAttrValue(gMonthDesc(ICH)))
                    GENW1.BinPdc(ICH).mese = ICH + 1
                    GENW1.BinPdc(ICH).tmin = CInt(ptarrayWin)
                    GENW1.BinPdc(ICH).tmax = CInt(ptarrayWin)
                    GENW1.BinPdc(ICH).t = ptarrayWin
                    GENW1.BinPdc(ICH).H = mese * 24
                End If
            Next ICH
        Else
            For ICH = 0 To 11
                GENW1.BinPdc(ICH) = New mBIN
                GENW1.BinPdc(ICH).mese = mCalcolo.DatiC.MAcs(ICH).mese
                GENW1.BinPdc(ICH).tmin = mCalcolo.DatiC.MAcs(ICH).tmin
                GENW1.BinPdc(ICH).tmax = mCalcolo.DatiC.MAcs(ICH).tmax
                GENW1.BinPdc(ICH).t = mCalcolo.DatiC.MAcs(ICH).t
                GENW1.BinPdc(ICH).H = mCalcolo.DatiC.MAcs(ICH).H
            Next ICH
        End If

        Dim Ttermreg As Double = mGlobalFunctions.LoadNum(xmlG.FindChild("Riscaldamento|Temperatura_Disattivazione_ACS").Content)
        modalitaACS = True 'elimina x Acs
LINIZIOACS:

        '**************************************************
        dcoph = Nothing
        dqcomph = Nothing
        Qgninh_a = Nothing
        Qgn_Auh = Nothing
        Tempo = Nothing
        ReDim dcoph(11)
        ReDim dqcomph(11)
        ReDim Qgninh_a(11)
        ReDim Qgn_Auh(11)
        ReDim Tempo(11)

        For iMese = 0 To 11
            mese = GENW1.BinPdc(iMese).mese
            If mese > 0 Then
                ' QPAcw receives the bin temperatures parsed from t and QpWch the bin hours from
                ' H; position i matches bin tmin+i.
                query = Split(GENW1.BinPdc(iMese).t, ";")
                iBin = UBound(query)
                ReDim QPAcw(iBin)
                For j = 0 To iBin
                    QPAcw(j) = Val(query(j))
                Next
                query = Split(GENW1.BinPdc(iMese).H, ";")
                iBin = UBound(query)
                ReDim QpWch(iBin)
                For j = 0 To iBin
                    QpWch(j) = Val(query(j))
                Next
                TminBin = GENW1.BinPdc(iMese).tmin
                TmaxBin = GENW1.BinPdc(iMese).tmax
                SommaQpwch = 0
                COPBin.Clear()
                QhBin.Clear()
                PotBin.Clear()
                QrhBin.Clear()
                QauxBin.Clear()
                lowerTemp = -999
                higherTemp = 999
                For j = TminBin To TmaxBin
                    ' Eligibility follows the heating rules. Every test is either a lower bound on
                    ' j or a monthly constant, so the eligible bins form one run from lowerTemp up
                    ' to TmaxBin, and higherTemp ends at TmaxBin. SommaQpwch totals their hours.
                    If j >= Tcutoffmin And (fTbivalente = 2 Or j >= Tbivalente And fTbivalente = 1) AndAlso RecordTemperature.TempMandataPint(iMese) <= Tcutoffmax Then
                        If lowerTemp = -999 Then lowerTemp = j
                        If j < 999 Then higherTemp = j
                        ' idx equals j minus TminBin.
                        idx = TmaxBin - TminBin - (TmaxBin - j)
                        SommaQpwch = SommaQpwch + QpWch(idx)
                    End If
                Next

                Dim QrichBin As New Dictionary(Of Integer, Double)
                QrichBin.Clear()
                ' Demand is shared by hours; for example, demand 300 over eligible bins of 10 and
                ' 20 hours gives 100 and 200. With no eligible hours, every bin gets zero.
                If SommaQpwch > 0 Then
                    For j = TminBin To TmaxBin
                        If j >= lowerTemp And j <= higherTemp Then
                            idx = TmaxBin - TminBin - (TmaxBin - j)
                            QrichBin.Add(j, Math.Round(Qrichm2(iMese) * (QpWch(idx) / SommaQpwch), 0))
                        Else
                            QrichBin.Add(j, 0)
                        End If
                    Next
                Else
                    For j = TminBin To TmaxBin
                        QrichBin.Add(j, 0)
                    Next
                End If

                ' Nothing is computed for a month with no eligible bin. Its totals stay zero and
                ' its H is set to zero running hours.
                If lowerTemp > -999 And higherTemp < 999 Then
                    If Not lowerTemp = -999 And Not higherTemp = 999 Then
                        ' PotBin, QrhBin, QauxBin and COPBin were cleared above and nothing else
                        ' fills them. The loop below reads them for each bin from lowerTemp to
                        ' higherTemp, so this call must supply them.
                        ISiNo = wCOPeffettivoACS(RecordTemperature.TempMandataPint(iMese), lowerTemp, higherTemp, xmlG, PotBin, QrhBin, QauxBin, COPBin)
                    End If

                    binString = Nothing
                    For j = TminBin To TmaxBin
                        If j >= lowerTemp And j <= higherTemp Then
                            ' Hours run are demand over available power, capped at the bin's
                            ' hours. For example, demand 200 at power 8 needs 25 hours, cut to 20
                            ' when the bin has 20, so 160 is delivered. Zero power gives zero
                            ' hours.
                            If PotBin(j) <> 0 Then oreBin = QrichBin(j) / PotBin(j) Else oreBin = 0
                            idx = TmaxBin - TminBin - (TmaxBin - j)
                            If oreBin > QpWch(idx) Then oreBin = QpWch(idx)
                            Tempo(iMese) = Tempo(iMese) + oreBin
                            QhBin.Add(j, Math.Round(PotBin(j) * oreBin, 0))
                            dcoph(iMese) = dcoph(iMese) + QhBin(j)
                            If COPBin(j) > 0 Then
                                dqcomph(iMese) = dqcomph(iMese) + Math.Round(QhBin(j) / COPBin(j), 0)
                            End If
                            binString &= mFunctionXml.ReplaceComma(CStr(Math.Round(oreBin, 2)))
                            ' QrhBin and QauxBin are overwritten in place, from per-hour values to
                            ' energies for the hours run. The string loop further down writes them
                            ' as they are, so it must stay after this loop.
                            QrhBin(j) = Math.Round(QrhBin(j) * oreBin, 0)
                            Qgninh_a(iMese) = Qgninh_a(iMese) + QrhBin(j)
                            QauxBin(j) = Math.Round(QauxBin(j) * oreBin, 0)
                            Qgn_Auh(iMese) = Qgn_Auh(iMese) + QauxBin(j)
                        Else
                            QhBin.Add(j, 0)
                            binString &= "0"
                        End If
                        If j <> TmaxBin Then binString &= ";"
                    Next
                    ' H now holds hours run per bin to two decimals, the figure the heating pass
                    ' subtracts from its own hours.
                    GENW1.BinPdc(iMese).H = binString

                    binString = Nothing
                    For j = TminBin To TmaxBin
                        If j < lowerTemp Or j > higherTemp Then
                            binString &= "0"
                        Else
                            binString &= mFunctionXml.ReplaceComma(CStr(QrichBin(j)))
                        End If
                        If j <> TmaxBin Then binString &= ";"
                    Next
                    ' Here Qhpoutbin holds the demand share per bin, while the energy actually
                    ' delivered goes into Q1hpoutbin below.
                    GENW1.BinPdc(iMese).Qhpoutbin = binString

                    binString = Nothing
                    For j = TminBin To TmaxBin
                        If j < lowerTemp Or j > higherTemp Then
                            binString &= "0"
                        Else
                            binString &= mFunctionXml.ReplaceComma(CStr(COPBin(j)))
                        End If
                        If j <> TmaxBin Then binString &= ";"
                    Next
                    GENW1.BinPdc(iMese).COP_Effettivo = binString

                    binString = Nothing
                    binStringCurv = Nothing
                    binStringAux = Nothing
                    For j = TminBin To TmaxBin
                        If j < lowerTemp Or j > higherTemp Then
                            binString &= "0"
                            binStringCurv &= "0"
                            binStringAux &= "0"
                        Else
                            binString &= CStr(QhBin(j))
                            binStringCurv &= CStr(QrhBin(j))
                            binStringAux &= CStr(QauxBin(j))
                        End If
                        If j <> TmaxBin Then binString &= ";"
                        If j <> TmaxBin Then binStringCurv &= ";"
                        If j <> TmaxBin Then binStringAux &= ";"
                    Next
                    GENW1.BinPdc(iMese).Q1hpoutbin = binString
                    GENW1.BinPdc(iMese).Q1hprhbin = binStringCurv
                    GENW1.BinPdc(iMese).Qauxmotorebin = binStringAux
                    ' Same snap to demand within 10 as in the heating pass.
                    If Math.Abs(Qrichm2(iMese) - dcoph(iMese)) <= 10 Then
                        dcoph(iMese) = Qrichm2(iMese)
                    End If
                Else
                    binString = Nothing
                    For j = TminBin To TmaxBin
                        binString &= "0"
                        If j <> TmaxBin Then binString &= ";"
                    Next
                    GENW1.BinPdc(iMese).H = binString
                End If
            End If
        Next iMese

        For ICH = 0 To 11
            GENW.Q1gnOut(ICH) = dcoph(ICH)
            GENW.Qgnin(ICH) = dqcomph(ICH)
            GENW.Qgninrh(ICH) = Qgninh_a(ICH)
            GENW.Qdel(ICH) = dqcomph(ICH)

            If dqcomph(ICH) > 0 Then GENW.COP(ICH) = Math.Round(dcoph(ICH) / dqcomph(ICH), 4)
            ' Activation hours are rounded to two decimals here; the heating pass keeps them
            ' unrounded.
            GENW.TempoAttivazione(ICH) = Math.Round(Tempo(ICH), 2)
            GENW.Qpdel(ICH) = Math.Round(GENW.Qdel(ICH) * GENW.fpnren, 0)
            GENW.Qpren(ICH) = Math.Round(GENW.Qdel(ICH) * GENW.fpren, 0)
            GENW.Qpren_PDC(ICH) = Math.Round(dcoph(ICH) - dqcomph(ICH), 0)

            If GENW.id192 = "0" Then
                GENW.QEl(ICH) = GENW.Qgnin(ICH)
                GENW.QpdelEl(ICH) = GENW.Qpdel(ICH)
                GENW.QprenEL(ICH) = GENW.Qpren(ICH)
            End If
            GENW.CO2Del(ICH) = Math.Round(GENW.kemdel * (GENW.Qdel(ICH) / 1000), 5)

            GENW.QgnAux(ICH) = Qgn_Auh(ICH)
        Next ICH

        Dim sumQW As Double = 0
        Dim sumQfW As Double = 0


        For ICH = 0 To 11
            sumQW = sumQW + dcoph(ICH)
            sumQfW = sumQfW + GENW.Qdel(ICH)
        Next


        GENW.SPF = 0
        If sumQfW > 0 Then GENW.SPF = Math.Round(sumQW / sumQfW, 4)

        ' Same SPFmin cut as in heating, zeroing the pump's renewable share for all twelve months.
        If GENW.SPF <= SPFmin Then
            GENW.Qpren_PDC = Nothing
            ReDim GENW.Qpren_PDC(11)
        End If

        For ICH = 0 To 11
            GENW.Qpren(ICH) = GENW.Qpren_PDC(ICH)
            GENW.Qptot(ICH) = GENW.Qpdel(ICH) + GENW.Qpren(ICH)
        Next

        ' Same auxiliary call as in heating, but with 1 as the last argument.
        wAuxElCircuitoGeneratore(xmlG, GENW.TempoAttivazione, GENW.QgnAuxEl, mFunctionXml.XMLValueFromPath(xmlG, "Riscaldamento|Circuito_Generazione"), 1)
    End Sub


End Module
