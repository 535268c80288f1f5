' Summer cooling loads are computed here hour by hour, 24 values per quantity, from project data
' in xmlProgetto and reference tables in xmlCarrier, with results written into a fresh
' xmlCarrierPrj tree. CalcoloCarrier runs the chain: RecuperaDatiClimatici fills DatiEstivi,
' CalcCostantiCli derives hourly temperatures, dew-point corrections and radiation tables under
' Dati_Climatici, and CalcoloEstivo reloads them into module arrays through Step2 and walks zones
' and rooms. For each room, CarLocale adds internal gains and infiltration and recalcExecNew adds
' envelope transmission and solar gain. The sums roll up from room to zone to building, and each
' level writes its hourly rows and peak hour. The module-level arrays and DatiEstivi are shared
' state, so this call order must be kept, and Option Compare Text makes every string = and Select
' Case here case-insensitive.
Option Compare Text
Imports Chilkat
Imports MC1 = IXDEZA.common
Imports Mlr = IXDEZA.Mollier
Module mCarrier

    ''' <summary>
    ''' Hourly load components for a room, a zone or a building; the code keeps arrays of 24 of
    ''' them, with index 0 standing for hour 1. CarLocale fills the internal and infiltration fields
    ''' and recalcExecNew fills transmission and irradiation. Totali is recomputed from the six
    ''' fields at each level rather than summed from the level below.
    ''' </summary>
    Public Structure CarLoc
        'sensibile/latente
        Public InfiltrazioniSens As Single
        Public InfiltrazioniLat As Single
        Public CarichiSens As Single
        Public CarichiLat As Single
        Public Trasmissione As Single
        Public Irraggiamento As Single
        'Output
        Public Totali As TotaliEst
    End Structure

    ''' <summary>
    ''' Summer design inputs, held once in DatiEstivi and read by every stage. MeseCalcolo is used
    ''' as a 1-based month: later code indexes 12-element arrays with MeseCalcolo − 1, so it must be
    ''' 1..12 before CalcCostantiCli or cVetri run.
    ''' </summary>
    Public Structure DatCliEst
        'dati climatici estivi
        Public MeseCalcolo As Integer 'mese in cui si verifica il carico massimo
        Public EscA As Single 'escursione termica annua (solo estate = EscA / 2) in °C
        Public EscG As Single 'escursione termica giornaliera in °C
        Public Tbse15 As Single 'temperatura di bulbo secco di calcolo estivo
        Public LATIT As Single 'latitudine del luogo di calcolo
        Public Hefp As Single 'altezza sul livello del mare in mtr
        Public foschia As Single 'fattore foschia
        Public press As Single 'pressione atmosferica dato di calcolo
        Public Tbue15 As Single 'Tbue1 5/7
    End Structure


    ''' <summary>
    ''' Filled by RecuperaDatiClimatici. cInfiltrazioni also writes press (101325 when it is still
    ''' 0), so that value persists for later rooms and later runs.
    ''' </summary>
    Dim DatiEstivi As DatCliEst


    '*****************************************
    'Variabili usate nel calcolo del carrier
    '*****************************************
    Dim TEstBs(23), TEstBu(23), RIrrMax(23) As Single
    ''' <summary>
    ''' TEstBs and TEstBu hold the hourly dry and wet bulb temperatures that Step2 loads from
    ''' Dati_Climatici, and RIrrMax holds the RSM peak values. cTdp holds the 24 hourly dew-point
    ''' correction factors set in CalcCostantiCli, which cVetri multiplies into every glass gain. If
    ''' that stage is skipped, cTdp keeps its previous values (0 on a first run) and glass
    ''' irradiation comes out 0.
    ''' </summary>
    Dim cTdp(23) As Double
    ''' <summary>
    ''' Shading tables loaded by CaricaArrayOstruzioni and indexed (month, angle step, exposure
    ''' column). mFhor has five angle steps for distant obstructions, and mFov and mFfin have four
    ''' each for overhangs and fins. Each has five exposure columns, which Ombreggiamenti selects.
    ''' </summary>
    Dim mFhor(11, 4, 4), mFov(11, 3, 4), mFfin(11, 3, 4) As Single
    ''' <summary>
    ''' x is a 24-slot scratch buffer reused by the successive stages of CalcCostantiCli. Each stage
    ''' resets it (ReDim or a zero loop) before filling it, because the gap-filling passes treat 0
    ''' as a missing value.
    ''' </summary>
    Dim x(23), RIrr(7) As Single

    ''' <summary>
    ''' Hourly totals. QtotSens adds the infiltration, internal, transmission and irradiation
    ''' sensible parts, QtotLat adds infiltration and internal latent, and Qtot adds both. r is the
    ''' sensible share rounded to 4 decimals and stays 0 when Qtot is 0. Example: 3000 sensible and
    ''' 1000 latent give Qtot 4000 and r 0.75.
    ''' </summary>
    Public Structure TotaliEst
        Public QtotSens As Single
        Public QtotLat As Single
        Public Qtot As Single
        Public r As Single
    End Structure


    ''' <summary>
    ''' Copies a three-level XML table into arr(month, row, column): Z children under Tag, each with
    ''' y row children, and each row carrying one attribute per month named by gMonthDesc. Example:
    ''' the Fhor call (12, 5, 5) fills mFhor(0..11, 0..4, 0..4). Children are read by position, so
    ''' the XML order defines the angle steps and exposure columns.
    ''' </summary>
    Private Sub CaricaArrayOmbre(Tag As String, xn As Chilkat.Xml, arr(,,) As Single, x As Integer, y As Integer, Z As Integer)
        Dim i, ii, nd As Integer
        Dim xnCur, xndati, xnRiga As Chilkat.Xml

        xndati = XMLPointerToPath(xn, Tag)

        For i = 0 To Z - 1
            xnCur = xndati.GetChild(i)
            For ii = 0 To y - 1
                xnRiga = xnCur.GetChild(ii)
                For nd = 0 To x - 1
                    ' The month index nd becomes the first dimension, matching how Ombreggiamenti
                    ' reads mFov(iRow, iCol, iRif) with iRow as the month.
                    arr(nd, ii, i) = LoadNum(xnRiga.GetAttrValue(gMonthDesc(nd)))
                Next
            Next
        Next

    End Sub
    ''' <summary>
    ''' Loads the three shading tables from the Fattori_Di_Ombreggiatura node of xmlres. When that
    ''' node is missing it returns without touching the arrays, so they keep their earlier contents
    ''' (zeros on a first run).
    ''' </summary>
    Private Sub CaricaArrayOstruzioni()
        Dim xn As Chilkat.Xml

        xn = XMLPointerToPath(xmlres, "Fattori_Di_Ombreggiatura")
        If xn Is Nothing Then Exit Sub

        ' The dimension arguments must match the reference angles in Ombreggiamenti: five horizon
        ' steps against angRifHor, and four overhang or fin steps against angRifOv.
        CaricaArrayOmbre("Fhor", xn, mFhor, 12, 5, 5)
        CaricaArrayOmbre("Fov", xn, mFov, 12, 4, 5)
        CaricaArrayOmbre("Ffin", xn, mFfin, 12, 4, 5)

    End Sub

    ''' <summary>
    ''' Fills Fshob with 12 monthly shading reduction factors for one element. The element's
    ''' exposure picks a table column. Overhang, fin and distant obstruction each get an angle,
    ''' either from distance and size through CalcolaAngolo or from a stored angle. For a positive
    ''' angle, each month's table row is interpolated at that angle. The monthly result is Fhor ×
    ''' min(Fov, Ffin), and callers read only Fshob(MeseCalcolo − 1).
    ''' </summary>
    Private Sub Ombreggiamenti(pElemento As Chilkat.Xml, Fshob() As Single)
        Dim Fhor(11), Fov(11), Ffin(11) As Single
        Dim esp As String
        Dim iRif As Integer
        Dim angRifHor(4), angRifOv(3), temp1(4), temp2(3) As Single
        Dim i, aD, p As Single
        Dim iRow, iCol As Integer

        ' Interpolation abscissas, in the column order of mFhor and of mFov/mFfin respectively.
        angRifHor(0) = 0 : angRifHor(1) = 10 : angRifHor(2) = 20 : angRifHor(3) = 30 : angRifHor(4) = 40
        angRifOv(0) = 0 : angRifOv(1) = 30 : angRifOv(2) = 45 : angRifOv(3) = 60


        esp = XMLValueFromPath(pElemento, "Esposizione|Descrizione")
        ' An element with no exposure that borders Terreno gets exposure entry 1, which the Select
        ' below maps to −1, so ground elements get no shading reduction.
        If esp = vbNullString AndAlso XMLValueFromPath(pElemento, "Ambiente_confinante|Descrizione") = "Terreno" Then
            esp = garrayEsposizioneElemento(1)
        End If
        '*******************************************************************************
        ' determina esposizione
        iRif = -1
        ' Maps the exposure text to a table column: entries 3 and 9 share column 3, entries 4 and
        ' 8 share 1, entries 5 and 7 share 4, entry 2 uses 2 and entry 6 uses 0. Entries 0 and 1,
        ' and any text matching none of the entries, keep −1, which leaves every factor at 1.
        Select Case LCase(esp)
            Case LCase(garrayEsposizioneElemento(0)), LCase(garrayEsposizioneElemento(1))
                iRif = -1
            Case LCase(garrayEsposizioneElemento(2))
                iRif = 2
            Case LCase(garrayEsposizioneElemento(3)), LCase(garrayEsposizioneElemento(9))
                iRif = 3
            Case LCase(garrayEsposizioneElemento(4)), LCase(garrayEsposizioneElemento(8))
                iRif = 1
            Case LCase(garrayEsposizioneElemento(5)), LCase(garrayEsposizioneElemento(7))
                iRif = 4
            Case LCase(garrayEsposizioneElemento(6))
                iRif = 0
        End Select

        '*******************************************************************************
        'assegna ombreggiamento lontano
        For iRow = 0 To 11
            ' A value of 1 means no reduction. A factor stays 1 when its angle is not positive or
            ' when the exposure has no column.
            Fhor(iRow) = 1.0
            Fov(iRow) = 1.0
            Ffin(iRow) = 1.0
            Fshob(iRow) = 1.0
        Next


        '************************************************************************************
        'Fattore di aggetto
        If iRif >= 0 Then

            ' fattore di aggetto orizzontale
            p = 0
            ' When distance and depth are both non-zero they take precedence over the stored
            ' angle; otherwise Orizzontale_Angolo is used. The Single i is reused here to hold the
            ' depth, and later the height.
            aD = LoadNum(XMLValueFromPath(pElemento, "Aggetti|Orizzontale_Distanza"))
            i = LoadNum(XMLValueFromPath(pElemento, "Aggetti|Orizzontale_Profondita"))
            If aD <> 0.0 And i <> 0.0 Then
                p = CalcolaAngolo(aD, i)
            Else
                p = LoadNum(XMLValueFromPath(pElemento, "Aggetti|Orizzontale_Angolo"))
            End If


            ' Each month row is copied into temp2 and interpolated at angle p. The 3 passed in is
            ' the last index of the four-point table, and the result is rounded to 3 decimals.
            If p > 0 Then
                For iRow = 0 To 11
                    For iCol = 0 To 3
                        temp2(iCol) = mFov(iRow, iCol, iRif)
                    Next
                    Fov(iRow) = Math.Round(InterpLineare(angRifOv, temp2, 3, p), 3)
                Next
            End If

            ' fattore di aggetto verticale
            p = 0
            aD = LoadNum(XMLValueFromPath(pElemento, "Aggetti|Verticale_Distanza"))
            i = LoadNum(XMLValueFromPath(pElemento, "Aggetti|Verticale_Profondita"))
            If aD <> 0.0 And i <> 0.0 Then
                p = CalcolaAngolo(aD, i)
            Else
                p = LoadNum(XMLValueFromPath(pElemento, "Aggetti|Verticale_Angolo"))
            End If


            If p > 0 Then
                For iRow = 0 To 11
                    For iCol = 0 To 3
                        temp2(iCol) = mFfin(iRow, iCol, iRif)
                    Next
                    ' Vertical fins use the same four reference angles as overhangs but read
                    ' mFfin.
                    Ffin(iRow) = Math.Round(InterpLineare(angRifOv, temp2, 3, p), 3)
                Next
            End If

        End If
        '************************************************************************************
        'Fattore di Ostruzioni

        If iRif >= 0 Then

            ' determina ostruzioni lontane
            p = 0

            ' Distant obstructions use Distanza and Altezza, or Angolo when either of those is 0,
            ' and interpolate the five-point mFhor table (last index 4).
            aD = LoadNum(XMLValueFromPath(pElemento, "Ostruzioni|Distanza"))
            i = LoadNum(XMLValueFromPath(pElemento, "Ostruzioni|Altezza"))
            If aD <> 0.0 And i <> 0.0 Then
                p = CalcolaAngolo(aD, i)
            Else
                p = LoadNum(XMLValueFromPath(pElemento, "Ostruzioni|Angolo"))
            End If

            If p > 0 Then
                For iRow = 0 To 11
                    For iCol = 0 To 4
                        temp1(iCol) = mFhor(iRow, iCol, iRif)
                    Next
                    Fhor(iRow) = Math.Round(InterpLineare(angRifHor, temp1, 4, p), 3)

                Next
            End If

        End If

        '****************************************************************************************************
        ' calcolo coefficiente di riduzione
        For iRow = 0 To 11
            ' Only the stronger of overhang and fin counts, multiplied by the horizon factor.
            ' Example: Fhor 0.9, Fov 0.8 and Ffin 0.95 give 0.9 × 0.8 = 0.72.
            Fshob(iRow) = Math.Round(Fhor(iRow) * fMin(Fov(iRow), Ffin(iRow)), 3)

            ' A product of exactly 0 is treated as 1, that is, no reduction rather than full
            ' shading.
            If Fshob(iRow) = 0 Then Fshob(iRow) = 1

        Next

    End Sub

    ''' <summary>
    ''' Entry point. When xmlres has no children it does nothing and returns False, the default.
    ''' Otherwise it rebuilds xmlCarrierPrj, runs the three stages in order and returns True, even
    ''' when a stage ends early.
    ''' </summary>
    Public Function CalcoloCarrier() As Boolean

        'se non è definito l'edificio esci!
        If xmlres.NumChildren = 0 Then Exit Function

        ' A new document is created each run, so no output from an earlier run survives. The
        ' encoding and root tag are set before any child is added.
        xmlCarrierPrj = New Chilkat.Xml
        xmlCarrierPrj.Clear()
        xmlCarrierPrj.Encoding = "UTF-8"
        xmlCarrierPrj.Tag = "Output_Carrier"

        ' Order matters: CalcCostantiCli reads the DatiEstivi filled here, and CalcoloEstivo reads
        ' the Dati_Climatici nodes that CalcCostantiCli writes.
        RecuperaDatiClimatici()

        CalcCostantiCli()
        CalcoloEstivo()

        cNuovoMessaggio(2, "Calcolo Carrier eseguito!")

        Return True

    End Function

    ''' <summary>
    ''' Builds the hourly climate tables under Dati_Climatici in xmlCarrierPrj, in stages: a monthly
    ''' offset from table 12 (b, bmaxU); hourly dry and wet bulb from table 11 (BS, BU); dew points
    ''' and their factors (DP, C_DP, cTdp); peak radiation per orientation from table 13 (RSM);
    ''' hourly radiation from table 10 (RS); and storage-factor blocks from table 15 (RSV). Each
    ''' later stage sits inside the previous stage's If. An empty table or a latitude outside 0..90
    ''' therefore leaves all later nodes unwritten.
    ''' </summary>
    Public Function CalcCostantiCli() As Boolean
        Dim aria As common.AriaUmida
        Dim b, bmaxU, Bmax As Single
        Dim nP As Integer
        Dim rsv, varC As String
        Dim i, ii, j, k, m As Integer
        Dim ncur, nCurU As Integer
        Dim Cursore, oreFunz, sc As String
        Dim jj As Integer
        Dim mesi(11), orie(11) As String
        Dim tb(19), temp2(19), tb2(19), temp3(19) As Single
        Dim tempER(23) As Single
        Dim xnDati, xnCur, xntemp As Chilkat.Xml
        Dim xn10, xn10s, xov As Chilkat.Xml
        Dim ovn As Chilkat.Xml
        Dim temp(), temp1(), id() As Single
        Dim tbBSNOSCOR(,), tbBSSCOR(,) As Single
        Dim Tdefb(,) As Single
        Dim ja() As Integer
        Dim dato, kdds, kd3 As String
        Dim op(,) As Object
        Dim Flag As Integer


        ClearXML(xmlCarrierPrj, "Output_Carrier")

        '***************************************************************
        'RECUPERA BS CORRETTA (BU)
        '***************************************************************

        xnDati = xmlCarrierPrj.NewChild("Dati_Climatici", "")

        '*******************************************************************************
        'solo se mese di calcolo non è luglio o agosto
        If DatiEstivi.MeseCalcolo <> 7 And DatiEstivi.MeseCalcolo <> 8 Then
            ' Both counters start at −1 and rise together, once per row. After the loop each holds
            ' the last filled index, which is the point-count argument InterpLineare receives.
            ncur = -1
            nCurU = -1

            ovn = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "12")

            For i = 0 To ovn.NumChildren - 1
                xnCur = ovn.GetChild(i)

                'ricerca del valore del BS corretto giornaliero massimo
                ncur = ncur + 1
                nCurU = nCurU + 1

                ' Each row's id is the abscissa for interpolating at the annual range EscA. The
                ' row's BS and BU children give its value in the attribute for the calculation
                ' month.
                temp2(ncur) = LoadNum(xnCur.GetAttrValue("id"))
                temp3(nCurU) = LoadNum(xnCur.GetAttrValue("id"))

                xntemp = xnCur.FindChild("BS")
                tb(ncur) = LoadNum(xntemp.GetAttrValue("A" & AllineaCodice(DatiEstivi.MeseCalcolo, 2)))

                If ncur > 19 Then Exit For

                xntemp = xnCur.FindChild("BU")
                tb2(nCurU) = LoadNum(xntemp.GetAttrValue("A" & AllineaCodice(DatiEstivi.MeseCalcolo, 2)))

                If nCurU > 19 Then Exit For

            Next
            ' The clamp keeps the last index within the 20-slot arrays.
            If ncur > 19 Then ncur = 19
            If nCurU > 19 Then nCurU = 19

            '*******************************************************************************
            If ncur <> 0 Then
                ' b and bmaxU are the values at EscA, passed through Trunc(…, 2). With a single
                ' row the counters are 0, and both values stay 0, as they also do in July and
                ' August; the hourly formulas then subtract no monthly offset.
                b = InterpLineare(temp2, tb, ncur, DatiEstivi.EscA)
                If b <> 0 Then b = Trunc(b, 2)
            End If

            If nCurU <> 0 Then
                bmaxU = InterpLineare(temp3, tb2, nCurU, DatiEstivi.EscA)
                If bmaxU <> 0 Then bmaxU = Trunc(bmaxU, 2)
            End If

            ' Erase followed by the ReDim below gives fresh zeroed arrays for the table 11 pass.
            Erase tb
            Erase temp2
            Erase tb2
            Erase temp3

        End If

        '*******************************************************************************
        'reinizializza variabili

        ReDim temp2(19)
        ReDim temp3(19)
        ReDim temp(19)
        ReDim temp1(9)

        ' Raw hourly corrections, 20 rows × 24 hours: dry bulb in tbBSNOSCOR and wet bulb in
        ' tbBSSCOR. Each row is tagged with its daily-range id in temp2 or temp3.
        ReDim tbBSNOSCOR(19, 23)
        ReDim tbBSSCOR(19, 23)


        ncur = -1
        nCurU = -1

        ' In table 11, each row's id is a daily temperature range, and its BS and BU children
        ' carry 24 hourly attributes A1..A24.
        ovn = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "11")

        For i = 0 To ovn.NumChildren - 1
            xnCur = ovn.GetChild(i)

            'ricerca del valore del BS corretto giornaliero
            ncur = ncur + 1
            ' The limit is checked before writing, so at most 20 rows (indices 0..19) are stored.
            If ncur > 19 Then Exit For

            temp2(ncur) = LoadNum(xnCur.GetAttrValue("id"))
            xntemp = xnCur.FindChild("BS")
            For j = 0 To 23
                tbBSNOSCOR(ncur, j) = LoadNum(xntemp.GetAttrValue("A" & j + 1))
            Next

            nCurU = nCurU + 1
            If nCurU > 19 Then Exit For

            temp3(nCurU) = LoadNum(xnCur.GetAttrValue("id"))
            xntemp = xnCur.FindChild("BU")

            For j = 0 To 23
                tbBSSCOR(nCurU, j) = LoadNum(xntemp.GetAttrValue("A" & j + 1))
            Next

        Next


        '**************************************************************
        Dim bs1scor(23), bs2scor(23), dp(23) As Double



        'qui calcolo nCurscl come il T BS con corr.con varie pot e Var
        If ncur <> 0 Then
            ' For each hour, that hour's column is interpolated at the daily range EscG.
            For j = 0 To 23

                For i = 1 To ncur
                    temp(i) = tbBSNOSCOR(i, j)
                Next

                Bmax = InterpLineare(temp2, temp, ncur, DatiEstivi.EscG)

                ' Only negative corrections survive, passed through Trunc(…, 2). A positive or
                ' zero result becomes 0, and the fill passes below treat it as missing.
                If Bmax > 0 Then
                    x(j) = 0
                    Bmax = 0
                End If

                If Bmax = 0 Then
                    x(j) = 0
                End If


                If Bmax <> 0 Then x(j) = Trunc(Bmax, 2)
            Next j


            ' Gap filling around index 14 (hour 15), which is never overwritten. Zeros in hours
            ' 16..24 copy the preceding hour forward, and zeros in hours 1..14 copy the following
            ' hour backward. Example: with x(14) = −0.5, x(13) = 0 and x(12) = −2, x(13) becomes
            ' −0.5 and x(12) is unchanged.
            For j = 15 To 23
                If x(j) = 0 Then
                    x(j) = x(j - 1)
                End If
            Next j

            For j = 13 To 0 Step -1
                If x(j) = 0 Then
                    x(j) = x(j + 1)
                End If
            Next j

            For j = 0 To 23
                ' Hourly dry bulb = Tbse15 − |b| − |x(j)|; the absolute values make the sign of
                ' the tabulated corrections irrelevant. Example: Tbse15 32, b −1.2 and x(j) −3.5
                ' give 27.3. The values are also kept in bs1scor for the dew-point step.
                x(j) = DatiEstivi.Tbse15 - Math.Abs(b) - Math.Abs(x(j))
                bs1scor(j) = x(j)
            Next j

            ' Attribute names 1..24 come from the integer j + 1. Step2 reads them back with CStr(k
            ' + 1), so the names and the read keys must stay in step.
            xntemp = xnDati.NewChild("BS", "")
            For j = 0 To 23
                xntemp.AddAttribute(j + 1, ReplaceComma(x(j)))
            Next

            ' Clears the dry-bulb values so the wet-bulb fill passes don't see them as non-zero
            ' data.
            ReDim x(23)

            ' nCurU still at −1 means table 11 had no rows, and every later stage is skipped.
            If nCurU <> -1 Then
                For j = 0 To 23

                    For i = 1 To nCurU
                        temp(i) = tbBSSCOR(i, j)
                    Next

                    Bmax = InterpLineare(temp3, temp, nCurU, DatiEstivi.EscG)

                    If Bmax > 0 Then
                        Bmax = 0
                    End If

                    If Bmax <> 0 Then x(j) = Trunc(Bmax, 2)
                Next j

                For j = 15 To 23
                    If x(j) = 0 Then
                        x(j) = x(j - 1)
                    End If
                Next j

                For j = 13 To 0 Step -1
                    If x(j) = 0 Then
                        x(j) = x(j + 1)
                    End If
                Next j

                For j = 0 To 23
                    ' The wet bulb is built the same way, from Tbue15 and bmaxU. Example: Tbue15
                    ' 24, bmaxU −0.8 and x(j) −2 give 21.2.
                    x(j) = DatiEstivi.Tbue15 - Math.Abs(bmaxU) - Math.Abs(x(j))
                    bs2scor(j) = x(j)
                Next j


                xntemp = xnDati.NewChild("BU", "")
                For j = 0 To 23
                    xntemp.AddAttribute(j + 1, ReplaceComma(x(j)))
                Next

                For j = 0 To 23
                    ' Computes each hour's dew point from pressure, dry bulb and wet bulb. A
                    ' non-zero return is treated as failure, and the wet bulb is then used as the
                    ' dew point.
                    Flag = Mlr.Psdbwb(DatiEstivi.press, bs1scor(j), bs2scor(j), aria)
                    If Flag <> 0 Then
                        dp(j) = bs2scor(j)
                    Else
                        dp(j) = Math.Round(aria.dp, 4)
                    End If
                Next


                xntemp = xnDati.NewChild("DP", vbNullString)
                For j = 0 To 23
                    xntemp.AddAttribute(j + 1, ReplaceComma(dp(j)))
                Next

                'calcolo coeff. correzione tdp
                For j = 0 To 23

                    ' Factor = 1 − (dp − 19.5)/10 × 0.13, rounded to 4 decimals, and exactly 1
                    ' when dp is 19.5 or 0. Examples: dp 24.5 gives 0.935, and dp 14.5 gives
                    ' 1.065.
                    If dp(j) = 19.5 Or dp(j) = 0 Then
                        cTdp(j) = 1
                    Else
                        cTdp(j) = Math.Round(1 - ((dp(j) - 19.5) / 10) * 0.13, 4)
                    End If
                Next


                xntemp = xnDati.NewChild("C_DP", vbNullString)
                For j = 0 To 23
                    xntemp.AddAttribute(j + 1, ReplaceComma(cTdp(j)))
                Next


                Erase bs1scor
                Erase bs2scor
                Erase dp

                ReDim bs1scor(23)
                ReDim bs2scor(23)
                ReDim dp(23)

                Erase temp2
                Erase temp3
                Erase temp
                Erase tbBSNOSCOR
                Erase tbBSSCOR

                ReDim temp2(19)
                ReDim temp3(19)
                ReDim temp(19)
                ReDim tbBSNOSCOR(19, 23)
                ReDim tbBSSCOR(19, 23)

                ' cerca i valori delle irr solari max dalle tabelle 13

                ReDim Tdefb(9, 8)
                ReDim id(9)
                ReDim temp1(9)

                ' A latitude outside 0..90 ends the function here with True. RSM, RS and RSV are
                ' then never written, so Step2 leaves RIrrMax unchanged and cVetri finds no
                ' radiation or storage data.
                If DatiEstivi.LATIT > 90 Or DatiEstivi.LATIT < 0 Then
                    Return True
                End If


                ' conversione mesi per irr
                For i = 0 To 11
                    ' mesi(i) is the month code used as the child name for calendar month i + 1.
                    ' wConvMesiIrr folds months around June and July: for example, calendar month
                    ' 8 reads code 08 and month 2 reads code 10.
                    mesi(i) = wConvMesiIrr(i)
                Next

                ' Only the nine codes from wOrientamenti are filled; the extra slots of orie stay
                ' Nothing.
                For i = 0 To 8
                    orie(i) = wOrientamenti(i)
                Next

                ncur = -1
                'ricerca dell'irraggiamento orario riferito all'albo 13 della UNI 10349

                ovn = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "13")

                For i = 0 To ovn.NumChildren - 1

                    xnCur = ovn.GetChild(i)

                    ncur = ncur + 1

                    ' In table 13, each row's id is the latitude abscissa, and its month child
                    ' holds one attribute per orientation code.
                    id(ncur) = LoadNum(xnCur.GetAttrValue("id"))

                    xntemp = xnCur.FindChild(AllineaCodice(mesi(DatiEstivi.MeseCalcolo - 1), 2))

                    For k = 0 To 8
                        Tdefb(ncur, k) = LoadNum(xntemp.GetAttrValue(orie(k)))
                    Next

                Next

                '*****************************************************
                'fare un'interpolazione in funzione della HSLM

                If ncur <> -1 Then

                    For i = 0 To 23
                        x(i) = 0
                    Next

                    'Eliminando il coefficiente legato alla quota efficacia dato che era mal implementato e tutti gli altri software non lo usano
                    'Modifico la quota efficace in quota di riferimento
                    For k = 0 To 8

                        For j = 0 To ncur
                            temp1(j) = Tdefb(j, k)
                        Next

                        ' Each orientation is interpolated over latitude, then scaled by 1 + Hefp
                        ' × (7/3000)/100 for altitude and by foschia. Example: Hefp 300 gives a
                        ' factor of 1.007. A foschia of 0 makes every RSM value 0.
                        Bmax = InterpLineare(id, temp1, ncur, DatiEstivi.LATIT)


                        'Modificato nuova tabella 13
                        Bmax = Bmax * (1 + DatiEstivi.Hefp * (7 / 3000) / 100)

                        Bmax = Bmax * DatiEstivi.foschia


                        ' Only x(0..8) carry data here; the other slots were zeroed above.
                        x(k) = Trunc(Bmax, 2)

                    Next k

                    'assegna il valore delle orientazioni X e basta!
                    ' leggo la lista degli orientamenti e inserisco nella tabella "RSM"
                    xntemp = xnDati.NewChild("RSM", "")
                    ' RSM holds one peak value per orientation code. Step2 copies it into RIrrMax,
                    ' and cVetri reads it by exposure.
                    For k = 0 To 8
                        xntemp.AddAttribute(orie(k), ReplaceComma(x(k)))
                    Next k


                    Erase mesi
                    Erase orie
                    Erase Tdefb
                    Erase id
                    Erase temp1

                    ReDim mesi(11)
                    ReDim orie(11)
                    ReDim Tdefb(9, 8)
                    ReDim id(9)
                    ReDim temp1(9)
                    ' ja holds the latitude ids of the table 10 rows, up to 20 of them.
                    ReDim ja(19)

                    'ricerca dell'irraggiamento orario riferito all'albo 10  della UNI 10349
                    For k = 0 To 23
                        x(k) = 0
                    Next k


                    For k = 0 To 11
                        mesi(k) = wConvMesiIrr(k)
                    Next k

                    For k = 0 To 8
                        orie(k) = wOrientamenti(k)
                    Next k

                    ncur = -1

                    'carica la tabella 10 con attenzione alla latitudine


                    ovn = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "10")

                    For i = 0 To ovn.NumChildren - 1

                        xnCur = ovn.GetChild(i)

                        ncur = ncur + 1

                        ja(ncur) = LoadNum(xnCur.GetAttrValue("id"))
                    Next

                    ' A table with only one row also leaves ncur at 0, which skips RS and RSV as
                    ' well.
                    If ncur <> 0 Then ' se non ci sono le tabelle non fare nulla
                        m = 0
                        xn10s = xnDati.NewChild("RS", "")

                        For k = 0 To 8

                            ' Reallocated for each orientation as ncur + 1 rows by 24 hours; id
                            ' and temp1 get one slot per row.
                            ReDim Tdefb(ncur, 23)

                            ReDim id(ncur)
                            ReDim temp1(ncur)

                            j = 1
                            m += 1


                            ' For orientation orie(k), reads every row's month child and the 24
                            ' hourly attributes of that orientation's child.
                            For i = 0 To ovn.NumChildren - 1

                                xnCur = ovn.GetChild(i)

                                xntemp = xnCur.FindChild(AllineaCodice(mesi(DatiEstivi.MeseCalcolo - 1), 2))

                                xn10 = xntemp.FindChild(orie(k))

                                For ii = 0 To 23
                                    Tdefb(i, ii) = LoadNum(xn10.GetAttrValue("A" & ii + 1))
                                Next

                            Next


                            For i = 0 To ncur
                                id(i) = ja(i)
                            Next

                            For j = 0 To 23
                                For i = 0 To ncur
                                    temp1(i) = Tdefb(i, j)

                                Next
                                ' Hourly radiation is the Lagrange value over all ncur + 1
                                ' latitude points, reduced by Int to the largest whole number not
                                ' above it. It is then scaled by the same altitude factor as RSM,
                                ' but unlike RSM no haze factor is applied.
                                x(j) = Int(InterpolaCSxy(id, temp1, ncur, DatiEstivi.LATIT))
                                'Modificato come i ricambi
                                x(j) = x(j) * (1 + DatiEstivi.Hefp * (7 / 3000) / 100)


                            Next

                            dato = orie(k)
                            ' Stored as Dati_Climatici/RS/<orientation code> with attributes
                            ' A1..A24, the path that cElemLeggeri reads.
                            xn10 = xn10s.NewChild(dato, "")
                            For i = 0 To 23
                                xn10.AddAttribute("A" & i + 1, ReplaceComma(x(i)))
                            Next

                            Erase Tdefb
                            Erase id
                            Erase temp1
                        Next k


                        Erase ja
                        Erase mesi
                        Erase orie

                        ReDim ja(19)
                        ReDim mesi(11)
                        ReDim orie(11)

                        ' Tdefb now receives three weight rows × 24 hours from ReadTab, and op
                        ' copies them for each operating-hours variant.
                        ReDim Tdefb(2, 23)
                        ReDim op(2, 23)

                        '===================================================================
                        ' TABELLA DI RIFERIMENTO 15
                        '===================================================================

                        Cursore = "N -NE-E -SE-S -SO-O -NO-"
                        ' Two RSV blocks are written, Con_Schermo NO and then SI. Each block has,
                        ' for eight orientations, three children for 24, 16 and 12 operating
                        ' hours, and each child has three Peso rows of 24 values. ReadTabFattAcc
                        ' later reads them back.
                        For m = 0 To 1
                            If m = 0 Then rsv = "NO"
                            If m = 1 Then rsv = "SI"

                            xn10s = xnDati.NewChild("RSV", "")
                            xn10s.AddAttribute("Con_Schermo", rsv)

                            For jj = 1 To 8
                                ' Orientation codes sit in three-character slots: jj 1 gives N
                                ' followed by a space, jj 2 gives NE and jj 8 gives NO. ReadTab
                                ' trims the code before searching.
                                sc = Mid(Cursore, jj * 3 - 2, 2)
                                xn10 = xn10s.NewChild(sc, "")
                                xn10.AddAttribute("Ore", "24")
                                oreFunz = "24"

                                ' Reads the three Peso rows for this screen flag, orientation and
                                ' 24 hours into Tdefb.
                                ReadTab(rsv, sc, Tdefb, CSng(oreFunz))

                                If nP <> 0 Then
                                    GoTo fineCalcolo
                                End If

                                ' The 24-hour variant writes every hour of each weight row
                                ' unchanged.
                                For i = 0 To 2
                                    For ii = 0 To 23
                                        op(i, ii) = Tdefb(i, ii)
                                    Next
                                    For ii = 0 To 23
                                        x(ii) = Tdefb(i, ii)
                                    Next
                                    JOINStr(x, varC)

                                    kdds = "RSV24" & m & sc & i

                                    xov = xn10.NewChild("Peso", "")
                                    xov.AddAttribute("id", i + 1)

                                    For ii = 0 To 23
                                        xov.AddAttribute("A" & ii + 1, ReplaceComma(x(ii)))
                                    Next

                                Next


                                oreFunz = "16"

                                ReadTab(rsv, sc, Tdefb, CSng(oreFunz))

                                If nP <> 0 Then
                                    GoTo fineCalcolo
                                End If

                                xn10 = xn10s.NewChild(sc, "")
                                xn10.AddAttribute("Ore", "16")

                                ' The 16-hour variant keeps hours 6..21 (indices 5..20) and writes
                                ' 0 elsewhere. This is the same window that cTrasmissione and
                                ' cFattAcc use for 16 hours.
                                For i = 0 To 2
                                    For ii = 0 To 4
                                        op(i, ii) = 0 ' input nella matrice
                                    Next ii
                                    For ii = 5 To 20
                                        op(i, ii) = Tdefb(i, ii) ' input nella matrice
                                    Next ii
                                    For ii = 21 To 23
                                        op(i, ii) = 0 ' input nella matrice
                                    Next ii

                                    For ii = 0 To 23
                                        x(ii) = op(i, ii)
                                    Next

                                    JOINStr(x, varC)
                                    kd3 = "RSV16" & m & sc & i

                                    xov = xn10.NewChild("Peso", "")
                                    xov.AddAttribute("id", i + 1)

                                    For ii = 0 To 23
                                        xov.AddAttribute("A" & ii + 1, ReplaceComma(x(ii)))
                                    Next ii
                                Next

                                oreFunz = "12"
                                ReadTab(rsv, sc, Tdefb, CSng(oreFunz))

                                If nP <> 0 Then
                                    GoTo fineCalcolo
                                End If


                                xn10 = xn10s.NewChild(sc, "")
                                xn10.AddAttribute("Ore", "12")

                                ' The 12-hour variant keeps hours 6..17 (indices 5..16) and writes
                                ' 0 elsewhere, matching the 12-hour window in cTrasmissione and
                                ' cFattAcc.
                                For i = 0 To 2
                                    For ii = 0 To 4
                                        op(i, ii) = 0
                                    Next ii
                                    For ii = 5 To 16
                                        op(i, ii) = Tdefb(i, ii)
                                    Next ii
                                    For ii = 17 To 23
                                        op(i, ii) = 0
                                    Next ii

                                    For ii = 0 To 23
                                        x(ii) = op(i, ii)
                                    Next

                                    JOINStr(x, varC)

                                    kd3 = "RSV12" & m & sc & i

                                    xov = xn10.NewChild("Peso", "")
                                    xov.AddAttribute("id", i + 1)

                                    For ii = 0 To 23
                                        xov.AddAttribute("A" & ii + 1, ReplaceComma(x(ii)))
                                    Next ii
                                Next

                            Next jj

                        Next m

                        Erase Tdefb
                        Erase op
                    End If

                End If

            End If

        End If

' Every path ends here or at the latitude check, so the function always returns True.
fineCalcolo:
        Return True


    End Function

    ''' <summary>
    ''' Fills Vl(i, 0..23) for weight rows i = 0..2 from table 15. It finds the Ore node whose id is
    ''' the operating-hours value and follows siblings until Con_Schermo equals sch. It then reads
    ''' the Esposizione node with the trimmed orientation and that node's Peso numbered i + 1. If no
    ''' sibling matches, the row keeps its previous contents.
    ''' </summary>
    Private Sub ReadTab(sch As String, orientamento As String, ByRef Vl(,) As Single, OreFunz As Single)
        Dim i As Integer
        Dim ss As String
        Dim xn, xn1, np, np1 As Chilkat.Xml
        For i = 0 To 2

            ' ss is the Peso id 1, 2 or 3, as text.
            ss = i + 1

            xn = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "15")

            np = xn.SearchForAttribute(xn, "Ore", "id", OreFunz)
            Do While Not np Is Nothing

                If np.GetAttrValue("Con_Schermo") = sch Then
                    xn1 = np.SearchForAttribute(Nothing, "Esposizione", "id", Trim(orientamento))
                    np1 = xn1.SearchForAttribute(Nothing, "Peso", "id", ss)
                    For ii = 0 To 23
                        Vl(i, ii) = LoadNum(np1.GetAttrValue("A" & ii + 1))
                    Next
                    Exit Do

                End If

                ' Moves on when the screen flag differs; Exit Do stops at the first match.
                np = np.NextSibling
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Converts a 0-based calendar month index into the two-digit code used as the month child name
    ''' in tables 10 and 13. The codes fold around June and July: indices 4 and 6 both give 07, and
    ''' indices 3 and 7 give 08, but index 0 gives 11 and index 11 gives 12. Any other n returns
    ''' Nothing.
    ''' </summary>
    Private Function wConvMesiIrr(n As Integer) As String
        Select Case n
            Case 0
                wConvMesiIrr = "11"
            Case 1
                wConvMesiIrr = "10"
            Case 2
                wConvMesiIrr = "09"
            Case 3
                wConvMesiIrr = "08"
            Case 4
                wConvMesiIrr = "07"
            Case 5
                wConvMesiIrr = "06"
            Case 6
                wConvMesiIrr = "07"
            Case 7
                wConvMesiIrr = "08"
            Case 8
                wConvMesiIrr = "09"
            Case 9
                wConvMesiIrr = "10"
            Case 10
                wConvMesiIrr = "11"
            Case 11
                wConvMesiIrr = "12"
        End Select
    End Function
    ''' <summary>
    ''' Converts index 0..8 into the orientation codes used as attribute and child names in RSM, RS
    ''' and tables 10 and 13, with 8 giving the horizontal OR. Any other n returns Nothing. The
    ''' index order is also the order of RIrrMax.
    ''' </summary>
    Private Function wOrientamenti(n As Integer) As String

        Select Case n
            Case 0
                wOrientamenti = "N"

            Case 1
                wOrientamenti = "NE"

            Case 2
                wOrientamenti = "E"

            Case 3
                wOrientamenti = "SE"

            Case 4
                wOrientamenti = "S"

            Case 5
                wOrientamenti = "SO"

            Case 6
                wOrientamenti = "O"

            Case 7
                wOrientamenti = "NO"

            Case 8
                wOrientamenti = "OR"
        End Select

    End Function

    '===============================================================
    ' questa funzione esegue l'interpolazione polinomiale (Lagrange) sulla Y conoscendo la A
    ' attenzione! le X devono essere in modo crescente altrimenti non funziona!
    '=================================================================
    Public Function InterpolaCSxy(x() As Single, y() As Single, npunti As Integer, a As Single) As Single
        ' Evaluates the Lagrange polynomial through points 0..npunti, where npunti is the last
        ' index, not the count. Example: points (0, 1) and (1, 3), with npunti 1 and a = 0.5, give
        ' 0.5 × 1 + 0.5 × 3 = 2. Two equal abscissas divide by zero, which in Single arithmetic
        ' yields infinity or NaN rather than an exception.
        Dim j, i As Integer
        Dim P, S As Single
        S = 0
        For j = 0 To npunti
            P = 1
            For i = 0 To npunti
                If i <> j Then
                    ' Each basis term is the product, over all other points, of (a − x(i))/(x(j) −
                    ' x(i)). It equals 1 at x(j) and 0 at every other abscissa.
                    P = P * (a - x(i)) / (x(j) - x(i))
                End If
            Next
            S = S + P * y(j)
        Next
        InterpolaCSxy = S

    End Function

    ''' <summary>
    ''' Returns the peak radiation for an orientation code, latitude and 1-based month, interpolated
    ''' with InterpolaCSxy over all rows of table 13. It returns 0 for a latitude outside 0..90 or
    ''' an orientation not among the nine codes; the comparison upper-cases and trims. cTetti and
    ''' cMuri call it twice and use the ratio of the design value to the value at latitude 40 in
    ''' month 7.
    ''' </summary>
    Private Function IrrMassimo(orientamento As String, latitudine As Single, MeseRif As Integer) As Single
        'irraggiamento solare massimo TAB 13 UNI 10349
        Dim indiceOrie As Integer
        Dim o1 As Integer
        Dim mese(11), orie(8) As String
        Dim n(9), m(9) As Single, temp(23) As Single
        Dim orCur, ce As Chilkat.Xml


        IrrMassimo = 0.0

        If latitudine < 0 Or latitudine > 90 Then
            Exit Function
        End If

        ' converte mesi in formato euronorm
        For i = 0 To 11
            mese(i) = wConvMesiIrr(i)
        Next

        ' orientamenti
        For i = 0 To 8
            orie(i) = wOrientamenti(i)
        Next

        ' cerca orientamento
        Dim orientamentoalto As String
        indiceOrie = -1
        orientamentoalto = UCase(orientamento)
        For i = 0 To 8
            If LTrim(RTrim(orientamentoalto)) = LTrim(RTrim(orie(i))) Then
                indiceOrie = i
                Exit For
            End If
        Next
        If indiceOrie = -1 Then
            Exit Function
        End If


        If indiceOrie >= 0 Then
            o1 = 0
            orCur = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "13")

            For i = 0 To orCur.NumChildren - 1
                ce = orCur.GetChild(i)
                o1 = i
                ' Each row id becomes a latitude abscissa. o1 ends as the last row index, the
                ' point-count argument InterpolaCSxy expects.
                n(o1) = ce.GetAttrValue("id")
                ce = ce.FindChild(mese(MeseRif - 1))

                m(o1) = LoadNum(ce.GetAttrValue(orie(indiceOrie)))

            Next

            IrrMassimo = InterpolaCSxy(n, m, o1, latitudine)


        End If

    End Function
    '=================================================================

    Private Sub RecuperaDatiClimatici()
        ' Reads the summer inputs into DatiEstivi: month, ranges, latitude, haze and design dry
        ' and wet bulb from Dati_Climatici|Raffrescamento, and altitude from Dati_Climatici.
        ' Pressure is derived from altitude only within −500..10000, and only when
        ' ConvPressioneAltezza returns False. Otherwise press keeps its earlier value, which
        ' cInfiltrazioni replaces with 101325 when it is 0.
        Dim xnDati As Chilkat.Xml
        Dim px As Single

        xnDati = XMLPointerToPath(xmlProgetto, "Dati_Climatici|Raffrescamento")
        With DatiEstivi

            .MeseCalcolo = LoadNum(XMLValueFromPath(xnDati, "Mese_di_calcolo|Codice"))
            .EscA = LoadNum(XMLValueFromPath(xnDati, "Escursione_Termica_Annuale"))
            .EscG = LoadNum(XMLValueFromPath(xnDati, "Escursione_Termica_Giornaliera"))
            .LATIT = LoadNum(XMLValueFromPath(xnDati, "Latitudine"))
            .foschia = LoadNum(XMLValueFromPath(xnDati, "Fattore_Foschia"))
            .Tbse15 = LoadNum(XMLValueFromPath(xnDati, "BS"))
            .Tbue15 = LoadNum(XMLValueFromPath(xnDati, "BU"))

            ' Altitude sits one level up, so xnDati is re-pointed before reading it.
            xnDati = XMLPointerToPath(xmlProgetto, "Dati_Climatici")
            .Hefp = LoadNum(XMLValueFromPath(xnDati, "Hslm_Progetto"))

            If .Hefp >= -500 And .Hefp <= 10000 Then
                px = 0
                If Not Mlr.ConvPressioneAltezza(px, .Hefp, 0) Then
                    .press = px
                End If
            End If

        End With

    End Sub

    ''' <summary>
    ''' Builds the Impianto output for the Edifici|Edificio node. Step2 loads the hourly arrays and
    ''' shading tables. Each zone with a non-empty Potenza_Estiva goes through CicloSULocaliEstivo
    ''' into lc, which is added into the building totals lt. Finally the six component rows, the
    ''' totals, R and the peak hour are written under Impianto.
    ''' </summary>
    Public Sub CalcoloEstivo()
        Dim xn, xn1, xn2, np As Chilkat.Xml
        Dim lc(23), lt(23) As CarLoc, y(23) As Single
        Dim xnBuilding As Chilkat.Xml
        Dim ora As Integer

        xnBuilding = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")

        'carica tabelle riferimento
        Step2()

        ' Impianto carries the building id, and zone results are appended under its Zone child.
        np = xmlCarrierPrj.NewChild("Impianto", "")
        np.AddAttribute("id", xnBuilding.GetAttrValue("id"))

        xn = XMLPointerToPath(xnBuilding, "Zone|Zona")
        xn2 = np.NewChild("Zone", "")

        Do While Not (xn Is Nothing)
            '-----------------------------
            ' calcolo locali 1 e 2 estivo...
            Erase lc
            ' A fresh lc per zone keeps one zone's values from leaking into the next, while lt
            ' keeps accumulating across zones.
            ReDim lc(23)

            ' Zones without Potenza_Estiva, or with an empty one, contribute nothing.
            If Not (xn.FindChild("Potenza_Estiva") Is Nothing) AndAlso xn.FindChild("Potenza_Estiva").NumChildren > 0 Then

                CicloSULocaliEstivo(xn, lc, xn2)

                For i As Integer = 0 To 23
                    lt(i).CarichiLat = lt(i).CarichiLat + lc(i).CarichiLat
                    lt(i).CarichiSens = lt(i).CarichiSens + lc(i).CarichiSens
                    lt(i).InfiltrazioniLat = lt(i).InfiltrazioniLat + lc(i).InfiltrazioniLat
                    lt(i).InfiltrazioniSens = lt(i).InfiltrazioniSens + lc(i).InfiltrazioniSens
                    lt(i).Irraggiamento = lt(i).Irraggiamento + lc(i).Irraggiamento
                    lt(i).Trasmissione = lt(i).Trasmissione + lc(i).Trasmissione
                Next
            End If

            xn = xn.NextSibling
        Loop

        xn1 = np.NewChild("Carichi_Interni_Sensibile", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(lt(j).CarichiSens, 0)))
        Next

        xn1 = np.NewChild("Carichi_Interni_Latente", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(lt(j).CarichiLat, 0)))
        Next

        xn1 = np.NewChild("Infiltrazioni_Sensibile", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(lt(j).InfiltrazioniSens, 0)))
        Next

        xn1 = np.NewChild("Infiltrazioni_Latente", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(lt(j).InfiltrazioniLat, 0)))
        Next

        xn1 = np.NewChild("Irraggiamento", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(lt(j).Irraggiamento, 0)))
        Next

        xn1 = np.NewChild("Trasmissione", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(lt(j).Trasmissione, 0)))
        Next

        For j = 0 To 23

            ' Totals are recomputed from the summed components rather than summed from the zone
            ' totals; r stays 0 for an hour whose Qtot is 0.
            lt(j).Totali.QtotLat = lt(j).InfiltrazioniLat + lt(j).CarichiLat
            lt(j).Totali.QtotSens = lt(j).InfiltrazioniSens + lt(j).CarichiSens + lt(j).Trasmissione + lt(j).Irraggiamento
            lt(j).Totali.Qtot = lt(j).Totali.QtotSens + lt(j).Totali.QtotLat
            If lt(j).Totali.Qtot <> 0 Then
                lt(j).Totali.r = Math.Round(lt(j).Totali.QtotSens / lt(j).Totali.Qtot, 4)
            End If
        Next

        Erase y
        ReDim y(23)

        For j = 0 To 23
            y(j) = lt(j).Totali.Qtot
        Next

        ' Peak hour, 1-based, taken from the hourly totals; OraCaricoMassimo decides ties.
        ora = OraCaricoMassimo(y)


        xn1 = np.NewChild("Q_Latente", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & (j + 1), ReplaceComma(Math.Round(lt(j).Totali.QtotLat, 0)))
        Next

        xn1 = np.NewChild("Q_Sensibile", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & (j + 1), ReplaceComma(Math.Round(lt(j).Totali.QtotSens, 0)))
        Next

        xn1 = np.NewChild("Q_Totale_Latente_Sensibile", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & (j + 1), ReplaceComma(Math.Round(lt(j).Totali.Qtot, 0)))
        Next

        xn1 = np.NewChild("R", "")
        For j = 0 To 23
            xn1.AddAttribute("A" & (j + 1), ReplaceComma(Math.Round(lt(j).Totali.r, 4)))
        Next

        np.NewChild("Ora_Max", ora)

    End Sub
    ''' <summary>
    ''' Loads the module arrays from the climate nodes CalcCostantiCli wrote. TEstBs and TEstBu
    ''' start at the design temperatures and are overwritten hour by hour when BS or BU exists.
    ''' RIrrMax(0..8) comes from RSM, and then the shading tables are loaded. Run before
    ''' CalcCostantiCli, it would leave every hour at the design temperature.
    ''' </summary>
    Private Sub Step2()

        Dim tfateff(1) As Single
        Dim k As Integer
        Dim np As Chilkat.Xml


        '****************************************************************************
        'prepara matrici temperatura albo 15
        For k = 0 To 23
            TEstBs(k) = DatiEstivi.Tbse15
            TEstBu(k) = DatiEstivi.Tbue15
        Next

        np = XMLPointerToPath(xmlCarrierPrj, "Dati_Climatici|BS")
        If Not np Is Nothing Then
            For k = 0 To 23
                ' The attributes are named 1..24, matching how CalcCostantiCli wrote them.
                TEstBs(k) = LoadNum(np.GetAttrValue(CStr(k + 1)))
            Next
        End If

        np = XMLPointerToPath(xmlCarrierPrj, "Dati_Climatici|BU")
        If Not np Is Nothing Then
            For k = 0 To 23
                TEstBu(k) = LoadNum(np.GetAttrValue(CStr(k + 1)))
            Next
        End If

        np = XMLPointerToPath(xmlCarrierPrj, "Dati_Climatici|RSM")

        Dim TxtOr(8) As String

        If Not np Is Nothing Then
            For k = 0 To 8
                TxtOr(k) = wOrientamenti(k)
                RIrrMax(k) = LoadNum(np.GetAttrValue((TxtOr(k))))
            Next
        End If

        CaricaArrayOstruzioni()
        '****************************************************************************


    End Sub
    ''' <summary>
    ''' Builds 24-hour internal gains from Potenza_Estiva|Carico_Termico. People add sensible and
    ''' latent; lighting, motors and equipment add sensible only; the other block adds sensible plus
    ''' latent. Each source adds its hourly value to Numero_Ore consecutive hours from Ora_Inizio,
    ''' wrapping past hour 24 through OraEffettiva. A Numero_Ore of 0 or above 24 adds nothing. The
    ''' hourly sums go through Trunc(…, 0) at the end.
    ''' </summary>
    Private Sub cInterni(Sensibile() As Single, Latente() As Single, xnA As Chilkat.Xml)
        Dim x, y, Sens, Lat, UnS As Single
        Dim k, nop, opa, oraEff, ora As Integer
        Dim xr As Chilkat.Xml

        For k = 0 To 23
            Sensibile(k) = 0 : Latente(k) = 0
        Next

        '**********************************************************
        xr = XMLPointerToPath(xnA, "Potenza_Estiva|Carico_Termico")
        '**********************************************************
        ' OCCUPAZIONI
        nop = LoadNum(XMLValueFromPath(xr, "Numero_Persone|Valore"))
        ' Each source has a value, a simultaneity, a start hour and a number of hours. Its hourly
        ' gain is value × simultaneity, also multiplied by the number of persons for occupants.
        opa = LoadNum(XMLValueFromPath(xr, "Numero_Persone|Numero_Ore"))
        Sens = LoadNum(XMLValueFromPath(xr, "Sensibile_Persona"))
        Lat = LoadNum(XMLValueFromPath(xr, "Latente_Persona"))
        UnS = LoadNum(XMLValueFromPath(xr, "Numero_Persone|Simultaneita"))
        ora = LoadNum(XMLValueFromPath(xr, "Numero_Persone|Ora_Inizio"))


        ' Example: 10 people at 70 sensible each with simultaneity 0.8 give 560 for each occupied
        ' hour.
        x = nop * (Sens * UnS)
        y = nop * (Lat * UnS)

        ' opa counts down, so the hours filled run from start + opa − 1 down to start. Example:
        ' Ora_Inizio 20 with 6 hours fills hours 1, 24, 23, 22, 21 and 20.
        Do While opa > 0 And opa <= 24

            oraEff = OraEffettiva(ora, opa)

            Sensibile(oraEff - 1) = Sensibile(oraEff - 1) + Trunc(x, 2)
            Latente(oraEff - 1) = Latente(oraEff - 1) + Trunc(y, 2)
            opa = opa - 1
        Loop

        ' ILLUMINAZIONE
        opa = LoadNum(XMLValueFromPath(xr, "Illuminazione|Numero_Ore"))
        Sens = LoadNum(XMLValueFromPath(xr, "Illuminazione|Valore"))
        UnS = LoadNum(XMLValueFromPath(xr, "Illuminazione|Simultaneita"))
        ora = LoadNum(XMLValueFromPath(xr, "Illuminazione|Ora_Inizio"))


        x = Sens * UnS
        Do While opa > 0 And opa <= 24

            oraEff = OraEffettiva(ora, opa)
            Sensibile(oraEff - 1) = Sensibile(oraEff - 1) + Trunc(x, 2)

            opa = opa - 1

        Loop

        ' motori elettrici
        opa = LoadNum(XMLValueFromPath(xr, "Motori_Elettrici|Numero_Ore"))
        Sens = LoadNum(XMLValueFromPath(xr, "Motori_Elettrici|Valore"))
        UnS = LoadNum(XMLValueFromPath(xr, "Motori_Elettrici|Simultaneita"))
        ora = LoadNum(XMLValueFromPath(xr, "Motori_Elettrici|Ora_Inizio"))

        x = Sens * UnS
        Do While opa > 0 And opa <= 24
            oraEff = OraEffettiva(ora, opa)
            Sensibile(oraEff - 1) = Sensibile(oraEff - 1) + Trunc(x, 2)

            opa = opa - 1
        Loop

        ' apparecchiature
        opa = LoadNum(XMLValueFromPath(xr, "Apparecchiature|Numero_Ore"))
        Sens = LoadNum(XMLValueFromPath(xr, "Apparecchiature|Valore"))
        UnS = LoadNum(XMLValueFromPath(xr, "Apparecchiature|Simultaneita"))
        ora = LoadNum(XMLValueFromPath(xr, "Apparecchiature|Ora_Inizio"))

        x = Sens * UnS

        Do While opa > 0 And opa <= 24

            oraEff = OraEffettiva(ora, opa)
            Sensibile(oraEff - 1) = Sensibile(oraEff - 1) + Trunc(x, 2)

            opa = opa - 1
        Loop

        ' altro sensibile

        opa = LoadNum(XMLValueFromPath(xr, "Altro_Sensibile|Numero_Ore"))
        Sens = LoadNum(XMLValueFromPath(xr, "Altro_Sensibile|Valore"))
        ' Altro_Latente is read as a plain value at that path and scheduled with the hours and
        ' simultaneity of Altro_Sensibile.
        Lat = LoadNum(XMLValueFromPath(xr, "Altro_Latente"))

        UnS = LoadNum(XMLValueFromPath(xr, "Altro_Sensibile|Simultaneita"))
        ora = LoadNum(XMLValueFromPath(xr, "Altro_Sensibile|Ora_Inizio"))

        Do While opa > 0 And opa <= 24

            oraEff = OraEffettiva(ora, opa)

            x = Sens * UnS
            Sensibile(oraEff - 1) = Sensibile(oraEff - 1) + Trunc(x, 2)

            x = Lat * UnS
            Latente(oraEff - 1) = Latente(oraEff - 1) + Trunc(x, 2)

            opa = opa - 1
        Loop

        ' arrotonda a 0 cifre dopo la virgola...
        For j = 0 To 23

            Sensibile(j) = Trunc(Sensibile(j), 0)
            Latente(j) = Trunc(Latente(j), 0)

        Next

    End Sub
    ''' <summary>
    ''' Maps a start hour and a 1-based offset to an hour 1..24 with wrap-around; a start outside
    ''' 1..24 counts as 1. Examples: start 22 with offset 5 gives 26 mod 24 = 2; start 22 with
    ''' offset 3 gives 24 mod 24 = 0, which is returned as 24.
    ''' </summary>
    Private Function OraEffettiva(oraInizio As Integer, OraEsaminata As Integer) As Integer

        Dim ni, k, res As Integer

        ni = oraInizio
        If ni < 1 Or ni > 24 Then ni = 1
        k = ni + OraEsaminata - 1

        res = k Mod 24
        If res = 0 Then res = 24
        OraEffettiva = res

    End Function
    ''' <summary>
    ''' Computes internal gains and infiltration for one room, writes their four hourly rows under
    ''' xmlOut and stores them in c. Trasmissione and Irraggiamento of c are left for recalcExecNew.
    ''' </summary>
    Private Sub CarLocale(xnA As Chilkat.Xml, xmlOut As Chilkat.Xml, Voll As Single, infiltr As Single, temploc As Single, UmRel As Single, orefun As Integer, c() As CarLoc)

        Dim NRicxVol As Single
        Dim xnS As Chilkat.Xml
        Dim carsens(23) As Single, carlat(23) As Single

        cInterni(carsens, carlat, xnA)

        xnS = xmlOut.NewChild("Carichi_Interni_Sensibile", "")
        For i = 0 To 23
            xnS.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(carsens(i), 0)))
        Next
        xnS = xmlOut.NewChild("Carichi_Interni_Latente", "")
        For i = 0 To 23
            xnS.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(carlat(i), 0)))
        Next

        'write to array
        For i = 0 To 23
            c(i).CarichiLat = carlat(i)
            c(i).CarichiSens = carsens(i)
        Next

        ' The buffers are cleared before infiltration because cInfiltrazioni returns without
        ' touching them when the air-change volume is 0. Without the clear they would still hold
        ' internal gains.
        For i = 0 To 23
            carsens(i) = 0
            carlat(i) = 0
        Next

        ' Hourly air volume = room volume × air changes. Example: 150 × 0.5 = 75.
        NRicxVol = Voll * infiltr
        ' parametri infiltrazione
        cInfiltrazioni(xnA, NRicxVol, carsens, carlat, temploc, UmRel, orefun)

        xnS = xmlOut.NewChild("Infiltrazioni_Sensibile", "")
        For i = 0 To 23
            xnS.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(carsens(i), 0)))
        Next
        xnS = xmlOut.NewChild("Infiltrazioni_Latente", "")
        For i = 0 To 23
            xnS.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(carlat(i), 0)))
        Next

        For i = 0 To 23
            c(i).InfiltrazioniLat = carlat(i)
            c(i).InfiltrazioniSens = carsens(i)
        Next

    End Sub

    ''' <summary>
    ''' Computes infiltration loads for one room. The latent load is a single value for all hours,
    ''' from the humidity difference between outdoor air at index 14 (hour 15) and room air at Temp
    ''' and UmRel. The sensible load follows each hour's outdoor dry bulb. Both go through Trunc(…,
    ''' 0). When NricxVol is 0 the arrays are left untouched.
    ''' </summary>
    Private Sub cInfiltrazioni(xnA As Chilkat.Xml, NricxVol As Single, Sensibile() As Single, Latente() As Single, Temp As Single, UmRel As Single, orefun As Integer)

        Dim d As Integer
        Dim u, v, kd As Single
        Dim t1 As common.AriaUmida
        Dim t2 As common.AriaUmida

        If NricxVol = 0 Then
            Exit Sub
        End If

        If DatiEstivi.press = 0 Then DatiEstivi.press = 101325

        ' t1 is the room air state from temperature and relative humidity. The return value goes
        ' into d, which the loop below overwrites.
        d = Mlr.Psdbrh(DatiEstivi.press, Temp, UmRel, t1)

        u = NricxVol
        ' The outdoor state at hour 15 comes from TEstBs(14) and TEstBu(14). v is 1 / t2.V when
        ' the condition holds and 1.2 otherwise.
        If Not Mlr.Psdbwb(DatiEstivi.press, TEstBs(14), TEstBu(14), t2) And t2.V <> 0 Then
            v = 1 / t2.V
        Else
            v = 1.2
        End If

        ' Example: u 75, v 1.2 and a humidity difference of 0.004 give 75 × 1.2 × 597.3 × 0.004 ≈
        ' 215.03, and × 1.163 ≈ 250. A drier outdoor state makes the value negative.
        kd = Trunc(u * v * 597.3 * (t2.w - t1.w), 2) * 1.163

        '-----
        For d = 0 To 23
            Latente(d) = kd
            ' Example: the same u and v with outdoor 32 and room 26 give 75 × 1.2 × 0.24 × 6 =
            ' 129.6, and × 1.163 ≈ 150.7. Hours cooler than the room give a negative sensible
            ' load.
            Sensibile(d) = Trunc(u * v * 0.24 * (TEstBs(d) - Temp), 2) * 1.163 'unità in W
        Next d
        '---------------------------------------------------------------

        For d = 0 To 23

            Sensibile(d) = Trunc(Sensibile(d), 0)
            Latente(d) = Trunc(Latente(d), 0)

        Next d
    End Sub

    ''' <summary>
    ''' Computes one zone. It adds a Zona node (id, guid) with an Ambienti child under xnZ. For each
    ''' room with a non-empty Potenza_Estiva, it takes parameters from the room or the zone, runs
    ''' CarLocale and recalcExecNew into czona1, writes the room totals and peak hour, and adds the
    ''' six components into czona. The zone rows under Zona come last. xnZ is reassigned only
    ''' locally, to the Ambienti node.
    ''' </summary>
    Private Sub CicloSULocaliEstivo(xmlZ As Chilkat.Xml, czona() As CarLoc, xnZ As Chilkat.Xml)
        'calcolo del locale.
        'può avere più elementi, non ha impianti
        'ha definito occupazione e apporti interni
        Dim xnA As Chilkat.Xml

        Dim VolL As Single
        Dim z(23) As Single
        Dim ora As Integer
        Dim czona1(23) As CarLoc
        Dim de As Single
        Dim u As Single
        Dim temploc As Single
        Dim Tempumid As Single

        Dim NodeLocale1, NodeLocale As Chilkat.Xml
        Dim NewNode As Chilkat.Xml


        xnA = XMLPointerToPath(xmlZ, "Ambienti|Ambiente")

        NodeLocale1 = xnZ.NewChild("Zona", "")
        NodeLocale1.AddAttribute("id", xmlZ.GetAttrValue("id"))
        NodeLocale1.AddAttribute("guid", xmlZ.GetAttrValue("guid"))
        xnZ = NodeLocale1.NewChild("Ambienti", "")

        Do While Not xnA Is Nothing

            ' A fresh czona1 per room keeps rooms from adding into each other.
            Erase czona1
            ReDim czona1(23)

            If Not xnA.FindChild("Potenza_Estiva") Is Nothing AndAlso xnA.FindChild("Potenza_Estiva").NumChildren > 0 Then


                'calcolo locali 1
                VolL = LoadNum(XMLValueFromPath(xnA, "Dati_Generali|Volume"))

                ' With Dati_Personalizzati True, the room's own Temperatura is used when the
                ' room's Locked reads False; otherwise the zone's interior cooling temperature is
                ' used. Without it, the zone's Potenza_Estiva temperature is used when the zone's
                ' Locked reads False; otherwise the same zone interior temperature.
                If XMLValueFromPath(xnA, "Potenza_Estiva|Dati_Personalizzati") = "True" Then
                    If XMLValueFromPath(xnA, "Potenza_Estiva|Locked") = "False" Then
                        temploc = LoadNum(XMLValueFromPath(xnA, "Potenza_Estiva|Temperatura"))
                    Else
                        temploc = LoadNum(XMLValueFromPath(xmlZ, "Dati_Generali|Temperatura_Interna|Raffrescamento|Temperatura"))
                    End If

                Else
                    If XMLValueFromPath(xmlZ, "Potenza_Estiva|Locked") = "False" Then
                        temploc = LoadNum(XMLValueFromPath(xmlZ, "Potenza_Estiva|Temperatura"))
                    Else
                        temploc = LoadNum(XMLValueFromPath(xmlZ, "Dati_Generali|Temperatura_Interna|Raffrescamento|Temperatura"))
                    End If

                End If

                ' Operating hours come from the zone only, parsed from a description field.
                ' Downstream code treats 12, 16 and 24 specially.
                ora = LoadNum(XMLValueFromPath(xmlZ, "Potenza_Estiva|Numero_Ore_Funzionamento|Descrizione"))


                ' Humidity, air changes, unconditioned-space temperature z(0) and
                ' adjacent-building temperature de come from the room when it is personalised,
                ' otherwise from the zone. In the recalcExecNew call, z(0) arrives as TempAd, used
                ' for U elements, and de arrives as TempAc, used for N elements.
                If XMLValueFromPath(xnA, "Potenza_Estiva|Dati_Personalizzati") = "True" Then
                    Tempumid = LoadNum(XMLValueFromPath(xnA, "Potenza_Estiva|Umidita_Aria"))
                    u = LoadNum(XMLValueFromPath(xnA, "Potenza_Estiva|Ricambi"))
                    z(0) = LoadNum(XMLValueFromPath(xnA, "Potenza_Estiva|Temperatura_Locali_NC"))
                    de = LoadNum(XMLValueFromPath(xnA, "Potenza_Estiva|Temperatura_Edificio_Adiacente"))
                Else
                    Tempumid = LoadNum(XMLValueFromPath(xmlZ, "Potenza_Estiva|Umidita_Aria"))
                    u = LoadNum(XMLValueFromPath(xmlZ, "Potenza_Estiva|Ricambi"))
                    z(0) = LoadNum(XMLValueFromPath(xmlZ, "Potenza_Estiva|Temperatura_Locali_NC"))
                    de = LoadNum(XMLValueFromPath(xmlZ, "Potenza_Estiva|Temperatura_Edificio_Adiacente"))

                End If

                NewNode = xnZ.NewChild("Ambiente", "")
                NewNode.AddAttribute("id", xnA.GetAttrValue("id"))
                NewNode.AddAttribute("guid", xnA.GetAttrValue("guid"))


                ' CarLocale fills the internal and infiltration fields of czona1 first;
                ' recalcExecNew then adds transmission and irradiation into the same array.
                CarLocale(xnA, NewNode, VolL, u, temploc, Tempumid, ora, czona1)

                '--- calcolo degli elementi del locale
                recalcExecNew(xnA, NewNode, ora, temploc, z(0), de, czona1)
                '----

                For ll As Integer = 0 To 23
                    ' Room totals come from the room's components; r stays 0 for hours with no
                    ' load.
                    czona1(ll).Totali.QtotLat = czona1(ll).InfiltrazioniLat + czona1(ll).CarichiLat
                    czona1(ll).Totali.QtotSens = czona1(ll).InfiltrazioniSens + czona1(ll).CarichiSens + czona1(ll).Trasmissione + czona1(ll).Irraggiamento
                    czona1(ll).Totali.Qtot = czona1(ll).Totali.QtotSens + czona1(ll).Totali.QtotLat
                    If czona1(ll).Totali.Qtot <> 0 Then
                        czona1(ll).Totali.r = Math.Round(czona1(ll).Totali.QtotSens / czona1(ll).Totali.Qtot, 4)
                    End If
                Next

                ' z is reused for the hourly totals. z(0) has already been passed on, and the next
                ' room reads it again.
                Erase z
                ReDim z(23)

                For j = 0 To 23
                    z(j) = czona1(j).Totali.Qtot
                Next

                ' ora is overwritten with the peak hour; the next room reads its operating hours
                ' again from the zone.
                ora = OraCaricoMassimo(z)
                NodeLocale = NewNode.NewChild("Q_Latente", "")
                For j = 0 To 23
                    NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona1(j).Totali.QtotLat, 0)))
                Next j

                NodeLocale = NewNode.NewChild("Q_Sensibile", "")
                For j = 0 To 23
                    NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona1(j).Totali.QtotSens, 0)))
                Next j

                NodeLocale = NewNode.NewChild("Q_Totale_Latente_Sensibile", "")
                For j = 0 To 23
                    NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona1(j).Totali.Qtot, 0)))
                Next j

                NodeLocale = NewNode.NewChild("R", "")
                For j = 0 To 23
                    NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona1(j).Totali.r, 4)))
                Next j

                NewNode.NewChild("Ora_Max", ora)

                For j = 0 To 23
                    ' Only the six components are summed into the zone, and the zone totals are
                    ' recomputed from them below.
                    czona(j).CarichiSens = czona(j).CarichiSens + czona1(j).CarichiSens
                    czona(j).CarichiLat = czona(j).CarichiLat + czona1(j).CarichiLat
                    czona(j).InfiltrazioniSens = czona(j).InfiltrazioniSens + czona1(j).InfiltrazioniSens
                    czona(j).InfiltrazioniLat = czona(j).InfiltrazioniLat + czona1(j).InfiltrazioniLat
                    czona(j).Irraggiamento = czona(j).Irraggiamento + czona1(j).Irraggiamento
                    czona(j).Trasmissione = czona(j).Trasmissione + czona1(j).Trasmissione
                Next j
            End If

            xnA = xnA.NextSibling
        Loop

        NodeLocale = NodeLocale1.NewChild("Carichi_Interni_Sensibile", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).CarichiSens, 0)))
        Next

        NodeLocale = NodeLocale1.NewChild("Carichi_Interni_Latente", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).CarichiLat, 0)))
        Next

        NodeLocale = NodeLocale1.NewChild("Infiltrazioni_Sensibile", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).InfiltrazioniSens, 0)))
        Next

        NodeLocale = NodeLocale1.NewChild("Infiltrazioni_Latente", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).InfiltrazioniLat, 0)))

        Next


        NodeLocale = NodeLocale1.NewChild("Irraggiamento", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).Irraggiamento, 0)))
        Next

        NodeLocale = NodeLocale1.NewChild("Trasmissione", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).Trasmissione, 0)))
        Next

        ' Zone totals use the same formula, so they come from the summed unrounded components, not
        ' from the rounded room rows.
        For j = 0 To 23

            czona(j).Totali.QtotLat = czona(j).InfiltrazioniLat + czona(j).CarichiLat
            czona(j).Totali.QtotSens = czona(j).InfiltrazioniSens + czona(j).CarichiSens + czona(j).Trasmissione + czona(j).Irraggiamento
            czona(j).Totali.Qtot = czona(j).Totali.QtotSens + czona(j).Totali.QtotLat
            If czona(j).Totali.Qtot <> 0 Then
                czona(j).Totali.r = Math.Round(czona(j).Totali.QtotSens / czona(j).Totali.Qtot, 4)
            End If
        Next

        Erase z
        ReDim z(23)

        For j = 0 To 23
            z(j) = czona(j).Totali.Qtot
        Next

        ora = OraCaricoMassimo(z)
        NodeLocale = NodeLocale1.NewChild("Q_Latente", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).Totali.QtotLat, 0)))
        Next j

        NodeLocale = NodeLocale1.NewChild("Q_Sensibile", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).Totali.QtotSens, 0)))
        Next j

        NodeLocale = NodeLocale1.NewChild("Q_Totale_Latente_Sensibile", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).Totali.Qtot, 0)))
        Next j

        NodeLocale = NodeLocale1.NewChild("R", "")
        For j = 0 To 23
            NodeLocale.AddAttribute("A" & j + 1, ReplaceComma(Math.Round(czona(j).Totali.r, 4)))
        Next j

        NodeLocale1.NewChild("Ora_Max", ora)

    End Sub

    ''' <summary>
    ''' Returns the 1-based hour with the largest value. The scan starts at index 14 (hour 15),
    ''' continues to 23 and then covers 0..13. Only a strictly greater value replaces the current
    ''' one. Ties therefore go first to hour 15, then to afternoon and evening hours ahead of
    ''' morning ones. Example: equal peaks at hours 16 and 5 return 16. All zeros, or all values
    ''' equal to a non-positive c(14), return 1.
    ''' </summary>
    Private Function OraCaricoMassimo(c() As Single) As Integer
        Dim maxX As Single, i, k As Integer
        k = 0
        maxX = 0
        maxX = c(14)
        If maxX > 0 Then k = 14
        For i = 14 To 23
            If c(i) > maxX Then
                maxX = c(i)
                k = i
            End If
        Next
        For i = 0 To 13
            If c(i) > maxX Then
                maxX = c(i)
                k = i
            End If
        Next
        OraCaricoMassimo = k + 1
    End Function
    ''' <summary>
    ''' Constant transmission toward an unconditioned space: U × A × (tlocnc − temploc) for every
    ''' hour, through Trunc(…, 2), with irradiation set to 0. Example: 1.5 × 10 × (30 − 26) = 60. It
    ''' always returns True.
    ''' </summary>
    Private Function cLocConfinante(xnE As Chilkat.Xml, c24() As CarLoc, orefun As Integer, temploc As Single, kappa As Single, esse As Single, tlocnc As Single) As Boolean

        Dim temp(23) As Single

        For j = 0 To 23
            c24(j).Trasmissione = kappa * esse * (tlocnc - temploc)
            c24(j).Trasmissione = Trunc(c24(j).Trasmissione, 2)
            c24(j).Irraggiamento = 0

        Next


        Return True

    End Function
    ''' <summary>
    ''' Like cLocConfinante, but it uses TempAd and doesn't clear Irraggiamento. U × A × (TempAd −
    ''' temploc) is computed once and written to all 24 hours.
    ''' </summary>
    Private Function cLocAdiacNC(xnE As Chilkat.Xml, c24() As CarLoc, TempAd As Single, temploc As Single, kappa As Single, esse As Single) As Boolean

        Dim li As Single, i As Integer

        li = kappa * esse * (TempAd - temploc)
        li = Trunc(li, 2)

        For i = 0 To 23
            c24(i).Trasmissione = li
        Next i

        cLocAdiacNC = True

    End Function
    ''' <summary>
    ''' Transmission for light opaque elements (surface mass 50 or less). Each hour's outdoor dry
    ''' bulb is raised by RS × absorption × rse, where RS is the hourly radiation for the element's
    ''' exposure; dividing by 1/rse equals multiplying by rse. Example: 30 + 500 × 0.6 × 0.04 = 42,
    ''' so U 0.5, area 10 and room 26 give 0.5 × 10 × 16 = 80. An rse of 0, or no RS node, leaves
    ''' the plain outdoor temperature.
    ''' </summary>
    Private Function cElemLeggeri(xnE As Chilkat.Xml, c24() As CarLoc, temploc As Single, rse As Single, kappa As Single, esse As Single) As Boolean

        'ricerco i tabulati sulle temperature...
        Dim i As Integer, Ass As Single
        Dim xn1 As Chilkat.Xml
        Dim tbs(23) As Single, tbsT(23) As Single, z As String
        Dim Ta As String

        cElemLeggeri = True

        ' Both horizontal acronyms share the RS row OR.
        z = XMLValueFromPath(xnE, "Esposizione|Acronimo")
        If z = "OR(C)" Or z = "OR(P)" Then
            z = "OR"
        End If

        Ta = "RS" & z

        xn1 = XMLPointerToPath(xmlCarrierPrj, "Dati_Climatici|RS|" & z)
        If Not xn1 Is Nothing Then
            For i = 0 To 23
                tbsT(i) = LoadNum(xn1.GetAttrValue("A" & i + 1))
            Next
        End If

        Ass = LoadNum(XMLValueFromPath(xnE, "Fattore_assorbimento_solare"))

        For i = 0 To 23
            tbs(i) = TEstBs(i)
            If rse <> 0 Then
                tbs(i) = TEstBs(i) + tbsT(i) * Ass / (1 / rse)
            End If

        Next


        For i = 0 To 23

            c24(i).Trasmissione = Trunc(kappa * esse * (tbs(i) - temploc), 2)

        Next
    End Function
    ''' <summary>
    ''' Conduction through glazing. Each hour's comparison temperature is the outdoor dry bulb
    ''' raised to at least TEstBs(14) − EscG and to at least temploc, then set to temploc inside the
    ''' operating window. The load is U × A × (TEstBs − that temperature). Inside the window this is
    ''' outdoor minus room; outside it is zero or negative. Example: hour 15 at 32 with room 26
    ''' gives 6 × U × A.
    ''' </summary>
    Private Function cTrasmissione(c24() As CarLoc, temploc As Single, kappa As Single, esse As Single, orefun As Integer) As Boolean
        Dim temp(23) As Single
        Dim tempEffBsP As Single
        Dim i As Integer

        tempEffBsP = TEstBs(14) - DatiEstivi.EscG

        For i = 0 To 23
            temp(i) = TEstBs(i)
            If temp(i) < tempEffBsP Then temp(i) = tempEffBsP

            If temp(i) < temploc Then temp(i) = temploc
        Next

        Dim j, h As Integer
        j = 1
        ' 12 hours use hours 6..17, 16 hours use 6..21 (as in the RSV tables), and 24 covers all
        ' hours. Any other value leaves j = 1 and h at 0, so the loop never runs and no hour
        ' counts as operating.
        Select Case orefun
            Case 12
                j = 6
                h = 17
            Case 16
                j = 6
                h = 21
            Case 24
                j = 1
                h = 24
        End Select
        For i = j To h
            temp(i - 1) = temploc
        Next

        For i = 0 To 23
            c24(i).Trasmissione = kappa * esse * (TEstBs(i) - temp(i))
            c24(i).Trasmissione = Trunc(c24(i).Trasmissione, 2)

        Next

        cTrasmissione = True

    End Function

    ''' <summary>
    ''' Computes envelope loads for one room. It walks the room's elements in five groups, and for
    ''' each element with Raffrescamento set it chooses by the bordering-environment acronym. D
    ''' (exterior) sends glazing to cTrasmissione and cVetri, and opaque parts to cTetti, cMuri or
    ''' cElemLeggeri. N uses cLocConfinante and U uses cLocAdiacNC; SS and G compute nothing. Each
    ''' element gets its own Irraggiamento, Trasmissione and Ora_Max rows and is added into clocale,
    ''' and the room rows come last.
    ''' </summary>
    Private Sub recalcExecNew(xnA As Chilkat.Xml, XnOut As Chilkat.Xml, orefun As Integer, temploc As Single, TempAd As Single, TempAc As Single, clocale() As CarLoc)


        Dim irraggiamento As Chilkat.Xml
        Dim acr, st As String
        Dim Azzero(23) As CarLoc, kappa, esse, area, pes, x1 As Single
        Dim flagSch As Boolean
        Dim numr As Integer
        Dim xnB, xnC, xnE, xnElem, xn1 As Chilkat.Xml
        Dim NumReti As Integer
        Dim kk(23) As Single
        Dim desc, ss, z As String

        xnB = xnA
        irraggiamento = XnOut.NewChild("Elementi", "")

        Dim IntestElem(4) As String

        ' Group names under Elementi, walked in this order.
        IntestElem(0) = "Esterno"
        IntestElem(1) = "Terreno"

        IntestElem(2) = "Non_Climatizzato"
        IntestElem(3) = "Climatizzato"
        IntestElem(4) = "Serra_Solare"


        For NumReti = 0 To 4

            xnE = XMLPointerToPath(xnB, "Elementi|" & IntestElem(NumReti) & "|Elemento")

            Do While Not xnE Is Nothing
                ' Each element starts from zeros, so an unhandled case writes zero rows.
                Erase Azzero
                ReDim Azzero(23)

                ' The string is converted implicitly to Boolean; only elements whose value reads
                ' True are computed and written.
                If XMLValueFromPath(xnE, "Raffrescamento") Then

                    'gestione dell'elemento...
                    xnC = irraggiamento.NewChild("Elemento", "")

                    Dim SuffixOrientament As String = ""
                    SuffixOrientament = XMLValueFromPath(xnE, "Esposizione|Acronimo")


                    ' Descriptions get the exposure acronym appended, for example " - (S)".
                    ' Elements without an acronym keep the bare description.
                    If SuffixOrientament > "" Then
                        SuffixOrientament = " - (" & SuffixOrientament & ")"
                    Else
                        SuffixOrientament = ""

                    End If
                    xnC.AddAttribute("Descrizione", xnE.GetChildContent("Descrizione") & SuffixOrientament)
                    xnC.AddAttribute("guid", xnE.GetAttrValue("guid"))


                    ' orientamento/confine
                    acr = XMLValueFromPath(xnE, "Ambiente_confinante|Acronimo")
                    desc = XMLValueFromPath(xnE, "Origine_Dei_Dati|Descrizione")
                    ss = XMLValueFromPath(xnE, "Codice_Struttura")
                    ' The structure definition for Codice_Struttura supplies the screen flag,
                    ' metal-frame flag, surface mass and Rse.
                    xnElem = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", ss)


                    st = XMLValueFromPath(xnE, "Tipo_Di_Componente|Acronimo")

                    Select Case acr
                        Case "D"

                            'Inserita gestione dello XmlStruttura per componente estivo con schermo
                            z = XMLValueFromPath(xnE, "Esposizione|Acronimo")
                            ' For exterior elements the cooling area and U-value are read once and
                            ' shared by the glazing and opaque branches.
                            area = LoadNum(XMLValueFromPath(xnE, "Valore|Raffrescamento"))
                            kappa = LoadNum(XMLValueFromPath(xnE, "Trasmittanza_Termica"))
                            Select Case st

                                Case "TR"
                                    ' Only elements whose data origin is Da progetto are computed;
                                    ' the others post a warning and contribute zero.
                                    If desc = "Da progetto" Then
                                        'gestione degli infissi differenziata con e senza schermo
                                        If Not xnElem Is Nothing Then
                                            ' The screen flag selects the SI or NO storage-factor
                                            ' block in cFattAcc; without a structure it is False.
                                            flagSch = IIf(XMLValueFromPath(xnElem, "Dati_Componente|Potenza_Estiva|Con_Schermo") = "True", True, False)
                                        Else
                                            flagSch = False

                                        End If

                                        ' The room's Peso_Pareti is the mass passed to cFattAcc as
                                        ' pesopav.
                                        pes = LoadNum(XMLValueFromPath(xnA, "Potenza_Estiva|Peso_Pareti"))
                                        esse = LoadNum(XMLValueFromPath(xnE, "Trasmittanza_Energia_Solare|Ggl"))
                                        x1 = LoadNum(XMLValueFromPath(xnE, "Schermatura_Permanente|Fglsh"))
                                        ' Solar factor is Ggl × Fglsh, × 1.17 with a metal frame.
                                        ' It is passed to cVetri as c, while area goes in as
                                        ' esse.
                                        esse = esse * x1

                                        If ss <> "" Then
                                            If XMLValueFromPath(xnElem, "Dati_Componente|Potenza_Estiva|Telaio_Metallico") = "True" Then
                                                esse = esse * 1.17
                                            End If
                                        End If

                                        ' The area goes to cTrasmissione as esse. If cVetri
                                        ' returns False (operating hours outside 0..24), Exit Sub
                                        ' leaves the room at once. Later elements and the
                                        ' room-level rows are then not written, although this
                                        ' element's node already exists.
                                        If Not cTrasmissione(Azzero, temploc, kappa, area, orefun) Then GoTo fineElementi
                                        'provvede al calcolo degli irraggiamenti dei vetri...
                                        If Not cVetri(flagSch, esse, Azzero, z, area, pes, orefun, xnE) Then Exit Sub


                                    Else

                                        xnElem = Nothing

                                        cNuovoMessaggio(1, "L'elemento " &
                                            xnE.GetChildContent("Descrizione") &
                                            " definito nell'ambiente " & xnA.GetAttrValue("id") & " non può essere considerato nel calcolo estivo perchè non definito analiticamente!")

                                        ss = ""
                                    End If

                                Case "OP"
                                    'equazione a regime
                                    '=trasmissione
                                    '=irraggiamento solare
                                    If desc = "Da progetto" Then

                                        'Caso solo per opache, non dipende dallo schermo
                                        esse = LoadNum(XMLValueFromPath(xnE, "Fattore_assorbimento_solare"))
                                        ' The structure's surface mass chooses the method: above
                                        ' 50 is heavy, otherwise light.
                                        pes = LoadNum(XMLValueFromPath(xnElem, "Dati_Componente|Output|Massa_Superficiale"))

                                        ' Heavy elements: OR(P) uses the roof table with exposure
                                        ' O, OR(C) uses exposure S, and any other acronym goes to
                                        ' cMuri. The absorption factor esse is passed as colore
                                        ' and the area as esse.
                                        If pes > 50 Then
                                            ' calcolo elementi pesanti...

                                            If z = "OR(P)" Then
                                                If Not cTetti("O", Azzero, temploc, kappa, area, pes, esse, xnE) Then Exit Sub
                                            Else
                                                If z = "OR(C)" Then
                                                    If Not cTetti("S", Azzero, temploc, kappa, area, pes, esse, xnE) Then Exit Sub
                                                Else
                                                    If Not cMuri(z, Azzero, temploc, kappa, area, pes, esse, xnE) Then Exit Sub

                                                End If

                                            End If
                                        Else

                                            Dim rse As Single

                                            ' The structure's Rse is passed to cElemLeggeri, where
                                            ' 0 disables the solar temperature rise.
                                            rse = LoadNum(XMLValueFromPath(xnElem, "Dati_Componente|Rse"))

                                            If Not cElemLeggeri(xnE, Azzero, temploc, rse, kappa, area) Then Exit Sub
                                        End If

                                    Else

                                        xnElem = Nothing
                                        cNuovoMessaggio(1, "L'elemento " &
                                                        xnE.GetChildContent("Descrizione") &
                                                        " definito nell'ambiente " & xnA.GetAttrValue("id") & " non può essere considerato nel calcolo estivo perchè non definito analiticamente!")

                                        ss = ""

                                    End If

                            End Select

                        Case "N"
                            Select Case XMLValueFromPath(xnE, "Tipo_Di_Componente|Acronimo")
                                Case "TR", "OP"
                                    ' componente verso locale non climatizzato
                                    area = LoadNum(XMLValueFromPath(xnE, "Valore|Raffrescamento"))
                                    kappa = LoadNum(XMLValueFromPath(xnE, "Trasmittanza_Termica"))

                                    ' Elements whose Esposizione code is 2 are skipped and keep
                                    ' zero rows.
                                    If LoadNum(XMLValueFromPath(xnE, "Esposizione|Codice")) <> 2 Then
                                        cLocConfinante(xnE, Azzero, orefun, temploc, kappa, area, TempAc)
                                    End If

                            End Select
                        Case "U"
                            Select Case XMLValueFromPath(xnE, "Tipo_Di_Componente|Acronimo")
                                Case "TR", "OP"
                                    area = LoadNum(XMLValueFromPath(xnE, "Valore|Raffrescamento"))
                                    kappa = LoadNum(XMLValueFromPath(xnE, "Trasmittanza_Termica"))

                                    cLocAdiacNC(xnE, Azzero, TempAd, temploc, kappa, area)

                            End Select

                        ' Sun-space and G elements get a node with zero rows and add nothing.
                        Case "SS"
                            ' elementi di serra...

                        Case "G"

                    End Select

                    xn1 = xnC.NewChild("Irraggiamento", "")
                    For i = 0 To 23
                        xn1.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(Azzero(i).Irraggiamento, 0)))
                    Next

                    xn1 = xnC.NewChild("Trasmissione", "")
                    For i = 0 To 23
                        xn1.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(Azzero(i).Trasmissione, 0)))
                    Next


                    For i = 0 To 23
                        ' An element's total is transmission plus irradiation, used only for its
                        ' own peak hour.
                        Azzero(i).Totali.Qtot = Azzero(i).Trasmissione + Azzero(i).Irraggiamento

                        kk(i) = Azzero(i).Totali.Qtot
                    Next

                    numr = OraCaricoMassimo(kk)

                    xn1 = xnC.NewChild("Ora_Max", numr)


                    ' Accumulates into the room array, whose other fields CarLocale has already
                    ' filled.
                    For i = 0 To 23
                        clocale(i).Irraggiamento = clocale(i).Irraggiamento + Azzero(i).Irraggiamento
                        clocale(i).Trasmissione = clocale(i).Trasmissione + Azzero(i).Trasmissione
                    Next

                End If

                xnE = xnE.NextSibling

            Loop

        Next NumReti


        ' Room-level irradiation and transmission rows, from the accumulated values.
        irraggiamento = XnOut.NewChild("Irraggiamento", "")
        For i = 0 To 23
            irraggiamento.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(clocale(i).Irraggiamento, 0)))
        Next

        irraggiamento = XnOut.NewChild("Trasmissione", "")
        For i = 0 To 23
            irraggiamento.AddAttribute("A" & i + 1, ReplaceComma(Math.Round(clocale(i).Trasmissione, 0)))
        Next

fineElementi:
    End Sub

    ''' <summary>
    ''' Hourly solar gain through glazing: area (esse) × RSM value for the exposure × storage factor
    ''' d × dew-point factor cTdp × solar factor c × haze × shading factor of the calculation month.
    ''' Example: 2 × 600 × 0.5 × 1 × 0.6 × 1 × 0.9 = 324. It returns False only when cFattAcc does,
    ''' and then leaves c24 untouched.
    ''' </summary>
    Private Function cVetri(flagSchermo As Boolean, c As Single, c24() As CarLoc, espo As String, esse As Single, pesopav As Single, orefun As Integer, xnEEl As Chilkat.Xml) As Boolean


        Dim d(23) As Single, coic As Single
        Dim R1dir As Single, nms As Integer
        Dim indice As Integer
        Dim orientamento As String
        Dim Fshob(11) As Single, ombretg As Single
        Dim np As Chilkat.Xml

        cVetri = False

        Ombreggiamenti(xnEEl, Fshob)

        ' Only the calculation month's shading factor is used, so MeseCalcolo must be 1..12.
        ombretg = Fshob(DatiEstivi.MeseCalcolo - 1)

        If nms = 0 Then
            nms = 5
        Else
            nms = CInt(nms / 3 + 1) ' solo per controllo...
        End If


        ' Without an RSM node, R1dir stays 0 and so does every hourly gain.
        np = XMLPointerToPath(xmlCarrierPrj, "Dati_Climatici|RSM")
        'Modificato per parametrare la variabile orientamento
        orientamento = espo
        ' OR(C) reads the OR attribute of RSM; other acronyms are used unchanged as attribute
        ' names.
        If espo = "OR(C)" Then orientamento = "OR"
        If Not np Is Nothing Then R1dir = LoadNum(np.GetAttrValue(orientamento))

        If cFattAcc(espo, flagSchermo, pesopav, orefun, d) Then

            coic = 1
            ' coic is foschia, or 1 when foschia is 0.
            If DatiEstivi.foschia <> 0 Then
                coic = DatiEstivi.foschia
            End If

            For indice = 0 To 23
                c24(indice).Irraggiamento = Trunc(esse * (R1dir * d(indice) * cTdp(indice) * c * coic * ombretg), 2)

            Next


            cVetri = True
        End If

    End Function

    ''' <summary>
    ''' Fills valori with 24 hourly storage factors for glazing. It reads the RSV weight rows for
    ''' the screen flag, exposure and operating hours. For each hour it interpolates across the mass
    ''' classes 150, 490 and 730 at the room mass, clamped to that range. Operating hours other than
    ''' 24, 16 or 12 leave every factor at 0; 16 and 12 keep only their windows. Results are clamped
    ''' to 0..1, and it returns False only when DFunz is outside 0..24.
    ''' </summary>
    Private Function cFattAcc(esposizione As String, flagSchermo As Boolean, pesopav As Single, DFunz As Integer, valori() As Single) As Boolean

        '' RICERCA DEI FATTORI ACCUMULO PARZIALI

        Dim fasp(2, 23) As Single
        Dim fattpes(2, 23) As Single
        Dim classifica(2) As Single
        Dim temp(2) As Single
        Dim temp1(23) As Single
        Dim peso As Single
        Dim i, k As Integer, ora As String
        Dim sch As String

        cFattAcc = False


        If DFunz < 0 Or DFunz > 24 Then GoTo continueElem

        ''******************************************************************************
        'ricerca il ricambio e lo schermo
        If Not flagSchermo Then
            sch = "NO"

        Else
            sch = "SI"
        End If

        peso = pesopav

        ' The clamp turns 100 into 150 and 900 into 730, keeping the mass within the classes.
        If peso < 150 Then peso = 150
        If peso > 730 Then peso = 730
        classifica(0) = 150
        classifica(1) = 490
        classifica(2) = 730

        If DFunz = 24 Then
            ora = "24"
            ' CERCA IL VALORE RELATIVO AI FENESTRAMENTI(RIC)
            ReadTabFattAcc(esposizione, sch, ora, fasp)

            If k <> 0 Then GoTo continueElem

            For k = 0 To 2
                For ll = 0 To 23
                    fattpes(k, ll) = fasp(k, ll)
                Next
            Next
        End If


        If DFunz = 16 Then
            ora = "16"
            ' CERCA IL VALORE RELATIVO AI FENESTRAMENTI(RIC)
            ReadTabFattAcc(esposizione, sch, ora, fasp)

            ' Only hours 6..21 (16 hours) or 6..17 (12 hours) are copied; the rest of fattpes
            ' stays 0, matching the zeros written into RSV.
            For k = 0 To 2
                For ll = 5 To 20
                    fattpes(k, ll) = fasp(k, ll)
                Next
            Next

        End If

        If DFunz = 12 Then
            ora = "12"
            'RICERCA IL VALORE RELATIVO AI FENESTRAMENTI(RIC)
            ReadTabFattAcc(esposizione, sch, ora, fasp)
            For k = 0 To 2
                For ll = 5 To 16
                    fattpes(k, ll) = fasp(k, ll)
                Next
            Next
        End If

        ''********************************************
        'interpolazione...
        For i = 0 To 23


            For k = 0 To 2
                temp(k) = fattpes(k, i)
            Next

            ' The 2 passed in is the last index of the three classes.
            valori(i) = InterpLineare(classifica, temp, 2, peso)

            If valori(i) < 0 Then valori(i) = 0
            If valori(i) > 1 Then valori(i) = 1
            valori(i) = Trunc(valori(i), 2)

        Next

        cFattAcc = True

continueElem:
    End Function
    ''' <summary>
    ''' Reads three 24-hour Peso rows from the RSV block that CalcCostantiCli wrote into
    ''' xmlCarrierPrj. It takes the first RSV with the matching Con_Schermo, then that block's child
    ''' tagged with the exposure whose Ore equals OreFunz, and reads that child's children 0..2 by
    ''' position. OR(C) reads the S child and OR(P) the N child. Without an RSV block, Vl is left as
    ''' it is.
    ''' </summary>
    Private Sub ReadTabFattAcc(esposizione As String, sch As String, OreFunz As String, Vl(,) As Single)
        Dim i As Integer
        Dim xn1, xn2, npp As Chilkat.Xml

        xn1 = xmlCarrierPrj.SearchForAttribute(Nothing, "RSV", "Con_Schermo", sch)
        If xn1 Is Nothing Then Exit Sub

        'case relativo all'orientamento orizzontale: cambia il tipo di componente da considerare...
        'Inserito percorso per orizzontale Nord
        If esposizione = "OR(C)" Then
            xn2 = xn1.SearchForAttribute(Nothing, "S", "Ore", OreFunz)
        Else
            If esposizione = "OR(P)" Then
                xn2 = xn1.SearchForAttribute(Nothing, "N", "Ore", OreFunz)
            Else
                xn2 = xn1.SearchForAttribute(Nothing, esposizione, "Ore", OreFunz)
            End If

        End If

        For i = 0 To 2
            npp = xn2.GetChild(i)

            For ii = 0 To 23
                Vl(i, ii) = LoadNum(npp.GetAttrValue("A" & ii + 1))
            Next

        Next
    End Sub

    ''' <summary>
    ''' Roof transmission for heavy elements. Table 17 gives hourly values per weight class for
    ''' exposure orient and for exposure O as the baseline. Each class moves from the baseline
    ''' toward orient by irrM × shading / irrE, damped for light colours, and the classes are then
    ''' interpolated at the element mass. A table 18 term chosen by design temperature difference
    ''' and daily range is added to every hour, and the load is U × A × the result. It always
    ''' returns True.
    ''' </summary>
    Private Function cTetti(orient As String, c24() As CarLoc, temploc As Single, kappa As Single, esse As Single, peso As Single, colore As Single, xnEEl As Chilkat.Xml) As Boolean
        Dim matrixcol(4, 23), temp(23) As Single
        Dim np1, np2, xn, xn1 As Chilkat.Xml
        Dim classeColore As String
        Dim xls(4), xls1(4, 23), xls2(4, 23), tempnuda(23), pesiconf(4), tmp(23) As Single
        Dim indice, i, ii As Integer
        Dim Fshob(11) As Single, ombrett As Single
        Dim irrM As Single, irrE As Single

        cTetti = True
        ' irrM is the peak horizontal radiation at the design latitude and month, and irrE is the
        ' same at latitude 40 in month 7; their ratio scales the exposure effect.
        irrM = IrrMassimo("OR", DatiEstivi.LATIT, DatiEstivi.MeseCalcolo)

        irrE = IrrMassimo("OR", 40, 7)

        Ombreggiamenti(xnEEl, Fshob)
        xn = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "17")

        indice = -1


        xn1 = xn.SearchForAttribute(Nothing, "Esposizione", "id", Trim(orient))
        For i = 0 To xn1.NumChildren - 1
            np1 = xn1.GetChild(i)
            indice = indice + 1
            pesiconf(indice) = np1.GetAttrValue("id")
            For ii = 0 To 23
                xls1(indice, ii) = LoadNum(np1.GetAttrValue("A" & ii + 1))
            Next
        Next


        ' The baseline O rows go into xls2 by position; when orient is also O, the adjustment
        ' below is 0.
        xn1 = xn.SearchForAttribute(Nothing, "Esposizione", "id", "O")
        For i = 0 To xn1.NumChildren - 1
            np1 = xn1.GetChild(i)
            For ii = 0 To 23
                xls2(i, ii) = LoadNum(np1.GetAttrValue("A" & ii + 1))
            Next
        Next


        ' Absorption up to 0.3 is class C, up to 0.6 is M and up to 0.9 is S. Above 0.9 no class
        ' is set, and the values stay undamped, as for S.
        Select Case colore
            Case Is <= 0.3
                classeColore = "C"
            Case Is <= 0.6
                classeColore = "M"
            Case Is <= 0.9
                classeColore = "S"

        End Select


        ombrett = Fshob(DatiEstivi.MeseCalcolo - 1)

        For i = 0 To indice
            For ii = 0 To 23
                ' Example: baseline 10, orient 20, ratio 0.8 and shading 1 give 18. Class C then
                ' keeps 5/9 of the excess, 10 + 8 × 5/9 ≈ 14.44, and class M keeps 7/9, 10 + 8 ×
                ' 7/9 ≈ 16.22.
                matrixcol(i, ii) = xls2(i, ii) + irrM * ombrett / irrE * (xls1(i, ii) - xls2(i, ii))
            Next

            If classeColore = "C" Then
                For ii = 0 To 23
                    matrixcol(i, ii) = xls2(i, ii) + (5 / 9) * (matrixcol(i, ii) - xls2(i, ii))
                Next
            Else
                If classeColore = "M" Then
                    For ii = 0 To 23
                        matrixcol(i, ii) = xls2(i, ii) + (7 / 9) * (matrixcol(i, ii) - xls2(i, ii))
                    Next
                End If
            End If
        Next

        For ii = 0 To 23

            For i = 0 To indice
                xls(i) = matrixcol(i, ii)
            Next

            ' indice is the last class index, and pesiconf holds the class ids from table 17.
            temp(ii) = InterpLineare(pesiconf, xls, indice, peso)


        Next

        For i = 0 To 23
            tempnuda(i) = 0
        Next

        ' The table 18 row is the design difference at hour 15, Int(TEstBs(14) − temploc), kept
        ' within 2..17. Example: 32 − 26 selects row 6.
        indice = Int(TEstBs(14) - temploc)
        If indice < 2 Then indice = 2
        If indice > 17 Then indice = 17

        np1 = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "18")
        np2 = np1.SearchForAttribute(Nothing, "Temperatura", "id", indice)


        For i = 0 To 23
            tempnuda(i) = LoadNum(np2.GetAttrValue("A" & (i + 1)))
        Next

        ' The column is Int(EscG) kept within 1..24, and that single value tempnuda(indice − 1) is
        ' added to every hour. Example: EscG 11.5 uses A11.
        indice = Int(DatiEstivi.EscG)
        If indice < 1 Then indice = 1
        If indice > 24 Then indice = 24


        For i = 0 To 23
            temp(i) = temp(i) + tempnuda(indice - 1)
            c24(i).Trasmissione = Trunc(kappa * esse * temp(i), 2)

        Next

        Return True

    End Function

    ''' <summary>
    ''' Wall transmission for heavy elements, built like cTetti but from table 16. Exposure N is the
    ''' baseline and orient the target, with up to four weight classes and a table 18 row kept
    ''' within 3..18. A missing table 18 row posts an error message and adds nothing to the hourly
    ''' values. It always returns True.
    ''' </summary>
    Private Function cMuri(orient As String, c24() As CarLoc, temploc As Single, kappa As Single, esse As Single, peso As Single, colore As Single, xnEEl As Chilkat.Xml) As Boolean
        Dim matrixcol(4, 23), temp(23) As Single
        Dim np1, np2, xn, xn1 As Chilkat.Xml
        Dim classeColore As String
        Dim xls(4), xls1(3, 23), xls2(3, 23), tempnuda(23), pesiconf(3), tmp(23) As Single
        Dim indice, i, ii As Integer
        Dim Fshob(11) As Single, ombrett As Single
        Dim irrM As Single, irrE As Single

        cMuri = True


        ' Ratio of design to reference radiation for this wall orientation.
        irrM = IrrMassimo(orient, DatiEstivi.LATIT, DatiEstivi.MeseCalcolo)
        irrE = IrrMassimo(orient, 40, 7)
        Ombreggiamenti(xnEEl, Fshob)

        xn = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "16")

        indice = -1
        xn1 = xn.SearchForAttribute(Nothing, "Esposizione", "id", "N")
        For i = 0 To xn1.NumChildren - 1
            np1 = xn1.GetChild(i)
            indice = indice + 1
            pesiconf(indice) = np1.GetAttrValue("id")
            For ii = 0 To 23
                xls2(indice, ii) = LoadNum(np1.GetAttrValue("A" & ii + 1))
            Next
        Next


        indice = -1
        ' pesiconf is refilled from the orient rows, so these class ids are the ones the
        ' interpolation uses.
        xn1 = xn.SearchForAttribute(Nothing, "Esposizione", "id", Trim(orient))
        For i = 0 To xn1.NumChildren - 1
            np1 = xn1.GetChild(i)
            indice = indice + 1
            pesiconf(indice) = np1.GetAttrValue("id")
            For ii = 0 To 23
                xls1(indice, ii) = LoadNum(np1.GetAttrValue("A" & ii + 1))
            Next
        Next


        Select Case colore
            Case Is <= 0.3
                classeColore = "C"
            Case Is <= 0.6
                classeColore = "M"
            Case Is <= 0.9
                classeColore = "S"
        End Select


        ombrett = Fshob(DatiEstivi.MeseCalcolo - 1)

        For i = 0 To indice
            For ii = 0 To 23
                ' The same shading and colour adjustment as in cTetti, with N as the baseline; for
                ' orient N the excess is 0.
                matrixcol(i, ii) = xls2(i, ii) + irrM * ombrett / irrE * (xls1(i, ii) - xls2(i, ii))
            Next

            If classeColore = "C" Then
                For ii = 0 To 23
                    matrixcol(i, ii) = xls2(i, ii) + (5 / 9) * (matrixcol(i, ii) - xls2(i, ii))
                Next
            Else
                If classeColore = "M" Then

                    For ii = 0 To 23
                        matrixcol(i, ii) = xls2(i, ii) + (7 / 9) * (matrixcol(i, ii) - xls2(i, ii))
                    Next

                End If
            End If
        Next

        'PESO TEMP
        For ii = 0 To 23

            For i = 0 To indice
                xls(i) = matrixcol(i, ii)
            Next

            temp(ii) = InterpLineare(pesiconf, xls, indice, peso)

        Next
        'secondo Carrier  il valore della variabile Tabella nr. 8 si trova nella tabella 18
        'indipendentemente dal peso e conta solo il valore della Temperatura in base a BSPeff - temploc...

        For i = 0 To 23
            tempnuda(i) = 0
        Next

        ' Example: 32 − 26 = 6 selects row 6, and a difference of 1 would be raised to 3.
        indice = Int(TEstBs(14) - temploc)
        If indice < 3 Then indice = 3
        If indice > 18 Then indice = 18

        np1 = xmlCarrier.SearchForAttribute(Nothing, "Tabella", "id", "18")
        np2 = np1.SearchForAttribute(Nothing, "Temperatura", "id", indice)

        If np2 Is Nothing Then
            cNuovoMessaggio(0, "Errore nel caricamento delle tabelle di Carrier!")
        Else

            For i = 0 To 23
                tempnuda(i) = LoadNum(np2.GetAttrValue("A" & (i + 1)))

            Next
        End If

        ' As in cTetti, a single column value from table 18 is added to every hour.
        indice = Int(DatiEstivi.EscG)
        If indice < 1 Then indice = 1
        If indice > 24 Then indice = 24


        For i = 0 To 23
            temp(i) = temp(i) + tempnuda(indice - 1)
            c24(i).Trasmissione = Trunc(kappa * esse * temp(i), 2)
        Next

    End Function
End Module
