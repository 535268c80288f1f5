' Derives the monthly climate data of a site from tabulated station and reference-locality data:
' outdoor air temperatures, a summer design temperature with its hourly profile, vapour pressure
' and relative humidity, irradiation on the horizontal and on vertical faces, heating degree days,
' the heating period and an hourly temperature profile per month. Tables come from XML files
' loaded by getProspettoDatiClimatici or from the shared xmlTABE document. Most results go into
' the shared DClimatici object and are also written as XML nodes, either into
' xmlParametriClimatici or into a node the caller passes. Order matters: the temperature step
' fills DClimatici.Tmae, which the pressure, profile and degree-day steps read. Degree days and
' the maximum-insolation month also read DClimatici.Hor, which calcoloIrradiazione10349 fills.
' Option Compare Text makes the string equality checks, Select Case string matches and InStr
' searches here case-insensitive.
Option Compare Text

Imports Chilkat

Module mParametriClimatici

    ''' <summary>
    ''' Ground reflectance that every HVEsp call in this module passes as riflettanza.
    ''' </summary>
    Const ALBEDO = 0.2


    ''' <summary>
    ''' Module-level monthly arrays filled only by calcoloIrradiazioneCorretta, with index 0 for
    ''' January. They hold diffuse and direct horizontal irradiation, their sum, and vertical values
    ''' facing S, SO, E, NO and N.
    ''' </summary>
    Private HdH(11) As Single, Hbh(11) As Single, Hor(11) As Single
    Private Hs(11) As Single, Hsose(11) As Single, Heo(11) As Single
    Private Hnone(11) As Single, Hn(11) As Single

    Public Tmae(11) As Single

    ''' <summary>
    ''' Heating degree days over a 20 °C base, found per month. Each hour of the month is taken to
    ''' have a temperature drawn from a normal distribution around the monthly mean. Hours are
    ''' binned by whole degree, sparse bins are dropped, and the rest are rescaled to the month's
    ''' hours. Each bin below 20 contributes hours × (20 − T) / 24. Only October to April get a
    ''' value; the other months are written as 0. Each month is written under a new Gradi_Giorno
    ''' child and into DClimatici.GradiGiornoMese, and the annual total is returned.
    ''' </summary>
    Public Function calcoloGradiGiorno(ByVal xNodeDatiClimatici As Xml) As Double

        Dim HorMese(11) As Double, tMESI(11) As Double, GGGCS As Double
        Dim ccGG As Integer, cmGG As Integer, iPrimoGG As Integer, caGG As Integer
        Dim arrGGPerc As String, arrGGOre As String
        Dim Ghh As Double, HorGennaio As Double
        Dim iMese As Integer, iSTZ As Integer
        Dim xChild As Xml

        xChild = xNodeDatiClimatici.NewChild("Gradi_Giorno", vbNullString)
        With xChild
            For iMese = 0 To 11 'Tmed
                ' HorMese holds horizontal irradiation Hor, and Hor, Tmae and the winter design
                ' temperature must already be set.
                HorMese(iMese) = DClimatici.Hor(iMese)
                tMESI(iMese) = DClimatici.Tmae(iMese)
            Next

            Dim U As Double, dGradiGiorno As Double, dSomma As Double
            Dim TempProgetto As Double, TempGennaio As Double, TempEstern As Double
            Dim TempRiscalda As Double, densita As Double, DevStd As Double
            Dim OreMese As Double, SogliaOre As Double

            TempProgetto = mCalcolo.DClimatici.temperaturaEsternaProgettoInvernale
            TempGennaio = tMESI(0)
            HorGennaio = HorMese(0)
            ' January correction to the spread, driven by how far the January mean sits above the
            ' winter design temperature and by January irradiation. Example: a January mean of 5,
            ' a design temperature of −5 and HorGennaio 6 give −0.502 − 1.5825 + 6.375 − 0.96 =
            ' 3.3305.
            U = -0.502 - 0.15825 * (TempGennaio - TempProgetto) + 0.06375 * (TempGennaio - TempProgetto) ^ 2 - HorGennaio * 0.16


            GGGCS = 0
            ' The loop counter is 1-based, from January to December, so every array access uses
            ' iMese − 1.
            For iMese = 1 To 12
                dGradiGiorno = 0

                If iMese >= 10 Or iMese <= 4 Then
                    Dim giorniMese As Double, giorniFrazione As Double, deltaMese As Double
                    Select Case iMese
                        ' April counts only 336 hours (14 days). Its temperature and irradiation
                        ' are taken 22/31 of the way from March (index 2) towards April (index 3).
                        ' Example: March 10 and April 14 give 10 + 22 × 4 / 31 ≈ 12.84.
                        Case 4
                            OreMese = 336
                            giorniMese = 31
                            giorniFrazione = 22
                            deltaMese = tMESI(3) - tMESI(2)
                            TempEstern = tMESI(2) + giorniFrazione * deltaMese / giorniMese
                            deltaMese = HorMese(3) - HorMese(2)
                            Ghh = HorMese(2) + giorniFrazione * deltaMese / giorniMese
                        ' October counts 384 hours (16 days). Here the interpolation starts from
                        ' November (index 10) and moves 22/31 of the way back towards October
                        ' (index 9). Example: October 15 and November 10 give 10 + 22 × 5 / 31 ≈
                        ' 13.55.
                        Case 10
                            OreMese = 384
                            giorniMese = 31
                            giorniFrazione = 22
                            deltaMese = tMESI(9) - tMESI(10)
                            TempEstern = tMESI(10) + giorniFrazione * deltaMese / giorniMese
                            deltaMese = HorMese(9) - HorMese(10)
                            Ghh = HorMese(10) + giorniFrazione * deltaMese / giorniMese
                        Case Else
                            Ghh = HorMese(iMese - 1)
                            TempEstern = tMESI(iMese - 1)
                            ' Full heating months use the month's own mean values, with hours
                            ' taken as GGMeseP(iMese) × 24.
                            OreMese = GGMeseP(iMese) * 24
                    End Select

                    ' Bins expected to hold fewer than 1.5% of the month's hours are discarded
                    ' below. With 744 hours the threshold is 11.16.
                    SogliaOre = OreMese * 0.015
                    dSomma = 0

                    ' The January correction U widens the spread fully in January and by half in
                    ' February and December; other heating months get none.
                    Select Case iMese
                        Case 1
                            TempRiscalda = U
                        Case 2, 12
                            TempRiscalda = U * 0.5
                        Case Else
                            TempRiscalda = 0
                    End Select

                    ' Example: Ghh 6 in January with U 3.3305 gives 1.8 + 0.96 + 3.3305 ≈ 6.09. A
                    ' negative spread is not usable, so such a month records 0 degree days.
                    DevStd = 1.8 + Ghh * 0.16 + TempRiscalda
                    If DevStd < 0 Then
                        .NewChild(common.gMonthDesc(iMese - 1), dGradiGiorno)
                        DClimatici.GradiGiornoMese(iMese - 1) = dGradiGiorno

                        GGGCS = GGGCS + dGradiGiorno
                    Else

                        ' Whole-degree temperatures spanning the mean ± 2 spreads. Example: a mean
                        ' of 5 with a spread of 2 gives bins 1 to 9.
                        ccGG = CInt(Arrotonda(TempEstern - 2 * DevStd, 0, True))
                        cmGG = CInt(Arrotonda(TempEstern + 2 * DevStd, 0, True))

                        ' Both dictionaries are keyed by the bin temperature. ArrGGX holds that
                        ' temperature as Single and ArrGGY the hours assigned to it.
                        Dim ArrGGX As New Dictionary(Of Integer, Single)()
                        Dim ArrGGY As New Dictionary(Of Integer, Single)()
                        For iSTZ = ccGG To cmGG
                            ArrGGX.Add(iSTZ, CSng(iSTZ))
                            ' The normal probability density at the bin temperature, where
                            ' 6.28318530711796 is 2π. Multiplying it by the month's hours gives
                            ' the expected hours in a 1-degree bin.
                            densita = 1 / (DevStd * Math.Sqrt(6.28318530711796)) * Math.Exp(-0.5 * ((ArrGGX(iSTZ) - TempEstern) / DevStd) ^ 2)
                            ArrGGY.Add(iSTZ, CSng(densita * OreMese))

                            ' 9999 marks a discarded bin. Only kept bins add to dSomma, which the
                            ' next loop uses as the divisor.
                            If ArrGGY(iSTZ) < SogliaOre Then
                                ArrGGY(iSTZ) = CSng(9999)
                            Else

                                dSomma = dSomma + ArrGGY(iSTZ)

                            End If

                        Next

                        'Calcolo costante k
                        For iSTZ = ccGG To cmGG
                            ' Kept bins are scaled so that together they again total OreMese.
                            ' Example: kept bins summing to 700 in a 744-hour month are each
                            ' multiplied by 744/700.
                            If ArrGGY(iSTZ) <> CSng(9999) Then
                                ArrGGY(iSTZ) = CSng(OreMese * (ArrGGY(iSTZ) / dSomma))
                            End If
                        Next

                        ' The first and last kept bins are located from each end, and 9999 stays
                        ' when none is kept. Both scans find a bin exactly when any bin is kept,
                        ' so the test below is true only in that case.
                        iPrimoGG = 9999
                        caGG = 9999
                        For iSTZ = ccGG To cmGG
                            If ArrGGY(iSTZ) <> CSng(9999) Then
                                iPrimoGG = iSTZ
                                Exit For
                            End If
                        Next
                        For iSTZ = cmGG To ccGG Step -1
                            If ArrGGY(iSTZ) <> CSng(9999) Then
                                caGG = iSTZ
                                Exit For
                            End If
                        Next

                        arrGGPerc = vbNullString
                        arrGGOre = vbNullString


                        If iPrimoGG <> 9999 Or caGG <> 9999 Then

                            dSomma = 0

                            ' Degree-hours come only from bins below 20 °C. Example: 100 hours at
                            ' 12 °C add 800. The same pass builds semicolon-separated lists of the
                            ' bin temperatures and of their hours rounded to two decimals.
                            For iSTZ = iPrimoGG To caGG
                                If ArrGGX(iSTZ) < 20 Then
                                    dSomma = dSomma + (ArrGGY(iSTZ) * (20 - ArrGGX(iSTZ)))
                                End If
                                arrGGPerc = arrGGPerc & ArrGGX(iSTZ)
                                If iSTZ <> caGG Then arrGGPerc = arrGGPerc & ";"

                                arrGGOre = arrGGOre & Math.Round(ArrGGY(iSTZ), 2)
                                If iSTZ <> caGG Then arrGGOre = arrGGOre & ";"
                            Next
                        End If


                        arrGGOre = ReplaceComma(arrGGOre)

                        ' Degree-hours are turned into degree days and rounded to a whole number.
                        ' Example: 9600 degree-hours give 400.
                        dGradiGiorno = Math.Round(dSomma / 24, 0)

                        DClimatici.GradiGiornoMese(iMese - 1) = dGradiGiorno


                        .NewChild(common.gMonthDesc(iMese - 1), dGradiGiorno)
                        GGGCS = GGGCS + dGradiGiorno

                    End If

                Else
                    ' Months from May to September are written as the string "0" and stored as
                    ' zero.
                    .NewChild(common.gMonthDesc(iMese - 1), "0")
                    DClimatici.GradiGiornoMese(iMese - 1) = 0
                End If
            Next

            Return GGGCS
        End With

    End Function

    ''' <summary>
    ''' Builds, for each month, a semicolon-separated string of 24 hourly outdoor temperatures and
    ''' stores it in DClimatici.ProfiloTAriaEsterna. Each hour's value is the monthly mean Tmae plus
    ''' that hour's tabulated factor times a monthly amplitude taken from a reference-locality row.
    ''' The function always returns True.
    ''' </summary>
    Public Function SetUpProfiloGiornalieroTemperatura() As Boolean

        Dim delta1(11) As Single
        Dim ArrY1(11) As Single


        Dim ArrProfilo(23) As String
        Dim OreTemp(23) As Single
        Dim TempGradiG(23) As Single

        Dim arrDati As Object
        Dim iMese As Integer
        Dim iOra As Integer
        Dim dum As Integer
        Dim strProfilo As String
        Dim xMRif As New Xml()
        Dim xN As Xml
        Dim bNordCentraleSud As Boolean = True
        Dim sLavoro As String


        sLavoro = LCase(DClimatici.RegioneNome)
        If Len(sLavoro) > 0 Then
            ' A non-empty region name found anywhere in this list of central and southern regions
            ' sets the flag to False. That flag shifts the hourly factors by one hour further
            ' down. An empty name keeps the default True.
            bNordCentraleSud = InStr(1, "umbria,lazio,abruzzo,molise,puglia,campania,basilicata,calabria,sicilia", sLavoro) = 0
        End If

        ReDim ArrY1(11)
        For iMese = 0 To 11
            ArrY1(iMese) = DClimatici.Tmae(iMese)
        Next

        'carico una stringa di riferimento in delta1(11)
        If DClimatici.LocRif > "" Then
            'preso dal prospetto 4
            getProspettoDatiClimatici(xMRif, "p4-prospettoG4.xml")
            ' Finds the row whose descrizione equals LocRif and splits its first child's content
            ' on ";". Fields 1, 3, …, 23 give January to December. When LocRif is empty, delta1
            ' stays zero and every hour equals the monthly mean.
            xN = xMRif
            xN = xMRif.SearchForAttribute(xN, "row", "descrizione", DClimatici.LocRif).FirstChild
            arrDati = Split(xN.Content, ";")

            For iMese = 0 To 11
                delta1(iMese) = Val(arrDati(1 + iMese * 2))
            Next
        End If

        ' This table needs 24 children, one per hour. Each child's z2 attribute holds 12
        ' semicolon-separated monthly factors.
        xN = xmlTABE.FindChild("units11300-4_g.5")

        For iOra = 0 To 23
            ArrProfilo(iOra) = xN.GetChild(iOra).GetAttrValue("z2")
        Next

        For iMese = 1 To 12
            For iOra = 1 To 24
                ' With the flag False, hour h reads row h + 1, and hour 24 wraps round to row 1.
                dum = iOra
                If bNordCentraleSud = False Then
                    dum = dum + 1
                    If dum > 24 Then dum = 1
                End If
                OreTemp(iOra - 1) = Val(Split(ArrProfilo(dum - 1), ";")(iMese - 1))
            Next

            strProfilo = vbNullString
            For iOra = 1 To 24
                ' Example: a mean of 5, a factor of 0.3 and an amplitude of 8 give 5 + 0.3 × 8 =
                ' 7.4, rounded to three decimals.
                TempGradiG(iOra - 1) = Math.Round(ArrY1(iMese - 1) + OreTemp(iOra - 1) * delta1(iMese - 1), 3)
                strProfilo = strProfilo & TempGradiG(iOra - 1)
                If iOra <> 24 Then strProfilo = strProfilo & ";"
            Next

            DClimatici.ProfiloTAriaEsterna(iMese - 1) = strProfilo
        Next

        SetUpProfiloGiornalieroTemperatura = True

    End Function

    ''' <summary>
    ''' Temperature change for a difference in altitude, using a gradient for each geographic zone
    ''' from 1 to 5. Example: zone 2 at 400 m above the reference gives −400 / 200 = −2. Equal
    ''' heights, zone 0 or any unlisted zone return 0.
    ''' </summary>
    Public Function DeltaTemperaturaPerDeltaQuota(ByVal ZonaGeo As Integer, ByVal Altezza As Single, ByVal AltezzaRiferimento As Single) As Single

        If Altezza = AltezzaRiferimento Then Exit Function
        If ZonaGeo = 0 Then Exit Function


        Dim ValoreDeltaHZonaGeo As Single = 0.0

        Select Case ZonaGeo
            Case 1 'Alpi
                ValoreDeltaHZonaGeo = 1 / 178
            Case 2 'Prealpi
                ValoreDeltaHZonaGeo = 1 / 200
            Case 3 'Appennino
                ValoreDeltaHZonaGeo = 1 / 147
            Case 4 'Sicilia
                ValoreDeltaHZonaGeo = 1 / 174
            Case 5 'Sardegna
                ValoreDeltaHZonaGeo = 1 / 192
        End Select

        DeltaTemperaturaPerDeltaQuota = -(Altezza - AltezzaRiferimento) * ValoreDeltaHZonaGeo


    End Function


    ''' <summary>
    ''' Monthly diffuse and direct horizontal irradiation from one reference locality, or from two
    ''' interpolated linearly on latitude. The vertical values for five orientations follow, using
    ''' the latitude reached along the way. Results go into the module arrays and into eight child
    ''' nodes of xmlOut. Returns False without writing XML if a reference does not yield exactly 12
    ''' comma-separated values. In that case the arrays are left at the zeros set by the Erase/ReDim
    ''' block.
    ''' </summary>
    Public Function calcoloIrradiazioneCorretta(ByVal lRif1 As String, ByVal lRif2 As String, ByVal latitudineLocEffettiva As Single, ByVal xmlOut As Xml) As Boolean

        Dim pRet As Boolean

        Dim latitudineEffettiva As Single

        Dim HdH_lRif1(11) As Single, Hbh_lRif1(11) As Single, latitudine_lRif1 As Single
        Dim HdH_lRif2(11) As Single, Hbh_lRif2(11) As Single, latitudine_lRif2 As Single
        Dim strHdH As String, strHbh As String, latitudine As Single, pArray() As String
        Dim iMese As Integer
        Dim xChild As Xml
        Dim pesoLatitudine As Single

        latitudineEffettiva = latitudineLocEffettiva

        Erase HdH
        Erase Hbh
        Erase Hor
        Erase Hs
        Erase Hsose
        Erase Heo
        Erase Hnone
        Erase Hn

        ReDim HdH(11)
        ReDim Hbh(11)
        ReDim Hor(11)
        ReDim Hs(11)
        ReDim Hsose(11)
        ReDim Heo(11)
        ReDim Hnone(11)
        ReDim Hn(11)

        ' A single reference is used as is, with its own tabulated latitude.
        If lRif1 = lRif2 Then
            'Esiste il singolo riferimento
            LetturaDatiLRif(lRif1, strHdH, strHbh, latitudine)

            pArray = Split(strHdH, ",")
            If UBound(pArray) <> 11 Then Return pRet

            For iMese = 0 To 11
                HdH(iMese) = Val(pArray(iMese))
            Next

            pArray = Split(strHbh, ",")
            If UBound(pArray) <> 11 Then Return pRet
            For iMese = 0 To 11
                Hbh(iMese) = Val(pArray(iMese))
            Next

        Else
            'Interpolazione lineare (eventuale)
            'prima LOC
            LetturaDatiLRif(lRif1, strHdH, strHbh, latitudine)
            latitudine_lRif1 = latitudine
            pArray = Split(strHdH, ",")
            If UBound(pArray) <> 11 Then Return pRet
            For iMese = 0 To 11
                HdH_lRif1(iMese) = Val(pArray(iMese))
            Next

            pArray = Split(strHbh, ",")
            If UBound(pArray) <> 11 Then Return pRet
            For iMese = 0 To 11
                Hbh_lRif1(iMese) = Val(pArray(iMese))
            Next

            'seconda LOC
            LetturaDatiLRif(lRif2, strHdH, strHbh, latitudine)
            latitudine_lRif2 = latitudine
            pArray = Split(strHdH, ",")
            If UBound(pArray) <> 11 Then Return pRet
            For iMese = 0 To 11
                HdH_lRif2(iMese) = Val(pArray(iMese))
            Next

            pArray = Split(strHbh, ",")
            If UBound(pArray) <> 11 Then Return pRet
            For iMese = 0 To 11
                Hbh_lRif2(iMese) = Val(pArray(iMese))
            Next

            ' Equal reference latitudes cannot be interpolated, so the first reference's data are
            ' used.
            If latitudine_lRif2 - latitudine_lRif1 = 0 Then

                For iMese = 0 To 11
                    HdH(iMese) = HdH_lRif1(iMese)
                    Hbh(iMese) = Hbh_lRif1(iMese)
                Next

            ElseIf latitudine_lRif1 = latitudineEffettiva Then

                latitudine = latitudineEffettiva
                For iMese = 0 To 11
                    HdH(iMese) = HdH_lRif1(iMese)
                    Hbh(iMese) = Hbh_lRif1(iMese)
                Next
            ElseIf latitudine_lRif2 = latitudineEffettiva Then

                For iMese = 0 To 11
                    HdH(iMese) = HdH_lRif2(iMese)
                    Hbh(iMese) = Hbh_lRif2(iMese)
                Next
            Else

                ' Linear weight along latitude. Example: references at 44 and 46 with a site at
                ' 45.5 give 0.75, so monthly values of 4 and 6 become 5.5.
                pesoLatitudine = (latitudineEffettiva - latitudine_lRif1) / (latitudine_lRif2 - latitudine_lRif1)
                latitudine = latitudineEffettiva
                For iMese = 0 To 11
                    HdH(iMese) = Math.Round(HdH_lRif1(iMese) + (HdH_lRif2(iMese) - HdH_lRif1(iMese)) * pesoLatitudine, 3)
                    Hbh(iMese) = Math.Round(Hbh_lRif1(iMese) + (Hbh_lRif2(iMese) - Hbh_lRif1(iMese)) * pesoLatitudine, 3)
                Next

                ' And binds tighter than Or, so this tests whether the site lies outside both
                ' reference latitudes. The extrapolated values are still used; only a warning box
                ' is shown.
                If latitudineEffettiva < latitudine_lRif1 And latitudineEffettiva < latitudine_lRif2 Or latitudineEffettiva > latitudine_lRif1 And latitudineEffettiva > latitudine_lRif2 Then
                    MsgBox("Le località di riferimento per l'irradiazione non sembrano essere corrette (verificare latitudini).", MsgBoxStyle.Exclamation, Nothing)
                End If
            End If


        End If

        ' HVEsp expects months 1 to 12, hence iMese + 1. The tilt of 90 makes every face vertical.
        For iMese = 0 To 11
            Hor(iMese) = HdH(iMese) + Hbh(iMese)
            Hs(iMese) = Math.Round((HVEsp(iMese + 1, HdH(iMese), Hbh(iMese), "S", latitudine, ALBEDO, 90)), 3)
            Hsose(iMese) = Math.Round((HVEsp(iMese + 1, HdH(iMese), Hbh(iMese), "SO", latitudine, ALBEDO, 90)), 3)
            Heo(iMese) = Math.Round((HVEsp(iMese + 1, HdH(iMese), Hbh(iMese), "E", latitudine, ALBEDO, 90)), 3)
            Hnone(iMese) = Math.Round((HVEsp(iMese + 1, HdH(iMese), Hbh(iMese), "NO", latitudine, ALBEDO, 90)), 3)
            Hn(iMese) = Math.Round((HVEsp(iMese + 1, HdH(iMese), Hbh(iMese), "N", latitudine, ALBEDO, 90)), 3)
        Next

        ' Each node carries one attribute per month, named by common.gMonthDesc, with the value
        ' passed through ReplaceComma.
        xChild = xmlOut.NewChild("Hdh", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(HdH(iMese)))
        Next

        xChild = xmlOut.NewChild("Hbh", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(Hbh(iMese)))
        Next

        xChild = xmlOut.NewChild("Hor", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(HdH(iMese) + Hbh(iMese)))
        Next

        xChild = xmlOut.NewChild("Hs", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(Hs(iMese)))
        Next

        xChild = xmlOut.NewChild("Hsose", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(Hsose(iMese)))
        Next

        xChild = xmlOut.NewChild("Heo", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(Heo(iMese)))
        Next

        xChild = xmlOut.NewChild("Hnone", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(Hnone(iMese)))
        Next

        xChild = xmlOut.NewChild("Hn", "")
        For iMese = 0 To 11
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(Hn(iMese)))
        Next

        xChild = Nothing
        pRet = True

        Return pRet

    End Function


    ''' <summary>
    ''' Extracts two 12-value comma lists from a reference locality's data string. The diffuse
    ''' values come from fields 29, 31, …, 51 and the direct values from 30, 32, …, 52, so January
    ''' uses fields 29 and 30. The string needs at least 53 fields. When no data are found, both
    ''' outputs stay empty and pLatitudine is left unchanged; the caller's Split then gives a single
    ''' element and it returns False.
    ''' </summary>
    Private Sub LetturaDatiLRif(ByVal pin As String, ByRef pOutHdh As String, ByRef pOutHbh As String, ByRef pLatitudine As Single)

        pOutHdh = ""
        pOutHbh = ""

        Dim strDatiLRif As String, arrayDatiLRif() As String
        Dim iMese As Integer

        strDatiLRif = wDatiLrif(pin)

        If Len(strDatiLRif) Then
            arrayDatiLRif = Split(strDatiLRif, ",")
            pLatitudine = latitudineLocalitaRiferimento(pin)

            Dim j As Integer
            For iMese = 1 To 12
                j = 29 + (iMese - 1) * 2
                pOutHdh = pOutHdh & arrayDatiLRif(j)
                If iMese < 12 Then pOutHdh = pOutHdh & ","
            Next

            For iMese = 1 To 12
                j = 30 + (iMese - 1) * 2
                pOutHbh = pOutHbh & arrayDatiLRif(j)
                If iMese < 12 Then pOutHbh = pOutHbh & ","
            Next
        End If

    End Sub

    ''' <summary>
    ''' Reads monthly diffuse and direct irradiation for a station from prospetto6, at row z1 =
    ''' station code. It derives horizontal and vertical values into DClimatici and appends the
    ''' eight nodes to xmlParametriClimatici. It also resets the module-level arrays to zero.
    ''' Returns False when the station row is missing.
    ''' </summary>
    Public Function calcoloIrradiazione10349(ByVal siglaStazioneRilevazione As String, ByVal latitudineStazioneRilevazione As Single, ByVal xmlOut As Xml) As Boolean

        Dim pRet As Boolean
        Dim xN As New Xml()
        Dim xRiga As Xml
        Dim latitudine As Single

        latitudine = latitudineStazioneRilevazione
        Erase HdH
        Erase Hbh
        Erase Hor
        Erase Hs
        Erase Hsose
        Erase Heo
        Erase Hnone
        Erase Hn

        ReDim HdH(11)
        ReDim Hbh(11)
        ReDim Hor(11)
        ReDim Hs(11)
        ReDim Hsose(11)
        ReDim Heo(11)
        ReDim Hnone(11)
        ReDim Hn(11)

        Dim iMese As Integer

        getProspettoDatiClimatici(xN, "p1-prospetto6.xml")
        xRiga = xN
        xRiga = xN.SearchForAttribute(xRiga, "row", "z1", siglaStazioneRilevazione)

        If Not xRiga Is Nothing Then

            Dim iCol As Integer = 0
            For iMese = 0 To 11
                ' Columns come in pairs per month: January reads z2 (diffuse) and z3 (direct), and
                ' December reads z24 and z25.
                iCol = iCol + 2
                DClimatici.HdH(iMese) = LoadNum(xRiga.GetAttrValue("z" & iCol))
                DClimatici.Hbh(iMese) = LoadNum(xRiga.GetAttrValue("z" & iCol + 1))
            Next

            For iMese = 0 To 11
                DClimatici.Hor(iMese) = DClimatici.HdH(iMese) + DClimatici.Hbh(iMese)
                DClimatici.Hs(iMese) = Math.Round((HVEsp(iMese + 1, DClimatici.HdH(iMese), DClimatici.Hbh(iMese), "S", latitudine, ALBEDO, 90)), 3)
                DClimatici.Hsose(iMese) = Math.Round((HVEsp(iMese + 1, DClimatici.HdH(iMese), DClimatici.Hbh(iMese), "SO", latitudine, ALBEDO, 90)), 3)
                DClimatici.Heo(iMese) = Math.Round((HVEsp(iMese + 1, DClimatici.HdH(iMese), DClimatici.Hbh(iMese), "E", latitudine, ALBEDO, 90)), 3)
                DClimatici.Hnone(iMese) = Math.Round((HVEsp(iMese + 1, DClimatici.HdH(iMese), DClimatici.Hbh(iMese), "NO", latitudine, ALBEDO, 90)), 3)
                DClimatici.Hn(iMese) = Math.Round((HVEsp(iMese + 1, DClimatici.HdH(iMese), DClimatici.Hbh(iMese), "N", latitudine, ALBEDO, 90)), 3)
            Next

            Dim xChild As Xml
            xChild = xmlParametriClimatici.NewChild("Hdh", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.HdH(iMese)))
            Next

            xChild = xmlParametriClimatici.NewChild("Hbh", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Hbh(iMese)))
            Next

            xChild = xmlParametriClimatici.NewChild("Hor", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Hor(iMese)))
            Next

            xChild = xmlParametriClimatici.NewChild("Hs", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Hs(iMese)))
            Next

            xChild = xmlParametriClimatici.NewChild("Hsose", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Hsose(iMese)))
            Next

            xChild = xmlParametriClimatici.NewChild("Heo", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Heo(iMese)))
            Next

            xChild = xmlParametriClimatici.NewChild("Hnone", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Hnone(iMese)))
            Next

            xChild = xmlParametriClimatici.NewChild("Hn", "")
            For iMese = 0 To 11
                xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Hn(iMese)))
            Next
            xChild = Nothing

            pRet = True

        End If

        Return pRet

    End Function

    ''' <summary>
    ''' Returns the comma-separated data string of a named reference locality. The name is first
    ''' turned into an id through the localitariferimento table. The dati attribute of the uni10349
    ''' row with that id follows, and the te attribute of the uni12831_na3 row is appended as one
    ''' more field. After each SearchForAttribute2 call, xN is read as the matching row.
    ''' </summary>
    Function wDatiLrif(ByVal lRif As String) As String

        Dim pRet As String
        Dim xN As New Xml
        Dim idLocalitaRiferimento As Integer

        xN = xmlTABE.FindChild("localitariferimento")

        If Not xN Is Nothing Then

            xN.SearchForAttribute2(xN, "riga", "nome", lRif)
            If Not xN Is Nothing Then
                idLocalitaRiferimento = LoadNum(xN.GetAttrValue("id"))
            End If
        End If


        ' An id of 0, meaning the name was not found, leaves the result unset.
        If idLocalitaRiferimento Then

            xN = xmlTABE.FindChild("uni10349")

            If Not xN Is Nothing Then

                If xN.SearchForAttribute2(xN, "riga", "id", idLocalitaRiferimento) Then
                    'PRIMA PRETE MAX ARIT(x2) MIN ARIT(x2)
                    pRet = xN.GetAttrValue("dati")
                End If

            End If

            xN = xmlTABE.FindChild("uni12831_na3")
            If Not xN Is Nothing Then

                If xN.SearchForAttribute2(xN, "riga", "id", idLocalitaRiferimento) Then
                    pRet = pRet & "," & xN.GetAttrValue("te")
                End If

            End If

            xN = Nothing

        End If

        wDatiLrif = pRet

    End Function

    ''' <summary>
    ''' Latitude attribute of the named reference locality, or 0 when the table or the row is
    ''' missing. The value is held in a String and converted to Double on return.
    ''' </summary>
    Public Function latitudineLocalitaRiferimento(ByVal lRif As String) As Double

        Dim xN As New Xml
        Dim pRet As String = 0

        xN = xmlTABE.FindChild("localitariferimento")

        If Not xN Is Nothing Then

            xN.SearchForAttribute2(xN, "riga", "nome", lRif)
            If Not xN Is Nothing Then
                pRet = LoadNum(xN.GetAttrValue(LCase("Latitudine")))
            End If
        End If

        xN = Nothing

        latitudineLocalitaRiferimento = pRet

    End Function

    ''' <summary>
    ''' Finds the month with the largest horizontal irradiation across all twelve months. Strict
    ''' &lt; keeps the earliest month on ties, and January with 0 is reported if no value is
    ''' positive. The value is scaled and stored as a 1-based month number and value in the XML,
    ''' DClimatici and the Irradianza variable.
    ''' </summary>
    Public Function calcoloMeseMassimaInsolazioneEstiva(ByVal xmlOut As Xml) As Boolean
        Dim iMese As Integer
        Dim valoreMaxInsolazione As Single
        Dim iMeseMaxInsolazione As Integer
        Dim xN As Xml

        Dim arrHor(11) As Single

        For iMese = 0 To 11
            arrHor(iMese) = DClimatici.Hor(iMese)
        Next

        'Mese con massima insolazione estiva 
        iMeseMaxInsolazione = 0
        valoreMaxInsolazione = 0.0

        For iMese = 0 To 11
            If valoreMaxInsolazione < arrHor(iMese) Then
                valoreMaxInsolazione = arrHor(iMese)
                iMeseMaxInsolazione = iMese
            End If
        Next


        'mese dell’anno col valore massimo di insolazione: JSuppl * hor / 86400
        Dim pFactor As Single = 1000000 / (60 * 60 * 24)
        ' pFactor is 1000000 / 86400 ≈ 11.574. Example: a maximum of 25 becomes round(289.35) =
        ' 289.
        valoreMaxInsolazione = Math.Round(valoreMaxInsolazione * pFactor)

        xN = xmlOut.NewChild("Massima_insolazione", "")
        xN.AddAttribute("Mese", iMeseMaxInsolazione + 1)
        xN.AddAttribute("Valore", ReplaceComma(valoreMaxInsolazione))

        Irradianza = valoreMaxInsolazione

        DClimatici.MeseMaxInsolazione = iMeseMaxInsolazione + 1
        DClimatici.ValoreMaxInsolazione = valoreMaxInsolazione

        calcoloMeseMassimaInsolazioneEstiva = True

    End Function

    ''' <summary>
    ''' Monthly daily irradiation on a surface tilted Inclinazione degrees (90 means vertical)
    ''' facing the orientation code Esp. The direct part is scaled by the ratio of beam energy on
    ''' the surface to beam energy on the horizontal, integrated over the representative day. The
    ''' diffuse and ground-reflected parts are scaled by the sky and ground view factors. The month
    ''' must be 1 to 12; 0 or above 12 returns 0.
    ''' </summary>
    Public Function HVEsp(ByVal mese As Integer, ByVal Hdiffuso As Single, ByVal Hdiretto As Single, ByVal Esp As String, ByVal lat As Double, ByVal riflettanza As Single, Optional ByVal Inclinazione As Single = 90) As Single

        Dim delta As Double, Beta As Double, Gamma As Double
        Dim wo As Double, wsr As Double, wss As Double, wsx As Double, WSY As Double


        Dim i1 As Double, i2 As Double, i3 As Double, i8 As Double, i9 As Double, i10 As Double

        Beta = Inclinazione

        Dim CO As Double
        Dim GammaS0 As Double

        Dim a, ag, b, m, n, o As Double

        Dim Ap As Double, AS1 As Double, AP1 As Double


        Dim pHdiffuso As Double, pHdiretto As Double
        Dim pRiflettanza As Single

        ' Per ora  Valutata allo zenith per il giorno centrale del mese in esame.


        pHdiffuso = Hdiffuso
        pHdiretto = Hdiretto
        pRiflettanza = riflettanza
        ' Azimuth from south in degrees. East and west codes share a value, and so do the diagonal
        ' pairs. "S" and any unlisted code give 0.
        Select Case UCase(LTrim(RTrim(Esp)))
            Case "SE", "SO"
                Gamma = 45
            Case "E", "O"
                Gamma = 90
            Case "NE", "NO"
                Gamma = 135
            Case "N"
                Gamma = 180
            Case Else
                Gamma = 0
        End Select

        If mese = 0 Or mese > 12 Then Exit Function
        Select Case mese

            Case 1
                CO = 17 '17 gennaio
            Case 2
                CO = 47 '47 febbraio
            Case 3
                CO = 75 '75 marzo
            Case 4
                CO = 105 '105 aprile
            Case 5
                CO = 135 '135 maggio
            Case 6
                CO = 162 '162 giugno
            Case 7
                CO = 198 '198 luglio
            Case 8
                CO = 228 '228 agosto
            Case 9
                CO = 258 '258 settembre
            Case 10
                CO = 288 '288 ottobre
            Case 11
                CO = 318 '318 novembre
            Case 12
                CO = 344 '344 dicembre
        End Select

        lat = lat * 3.14159265358979 / 180
        Beta = Beta * 3.14159265358979 / 180
        GammaS0 = Gamma * 3.14159265358979 / 180

        ' Solar declination in radians for representative day CO, where 0.40927971 rad is 23.45°.
        delta = 0.40927971 * Math.Sin(2 * 3.14159265358979 * (284 + CO) / 365)

        a = Math.Sin(delta) * (Math.Sin(lat) * Math.Cos(Beta) - Math.Cos(lat) * Math.Sin(Beta) * Math.Cos(GammaS0))
        ag = Math.Cos(delta) * (Math.Cos(lat) * Math.Cos(Beta) + Math.Sin(lat) * Math.Sin(Beta) * Math.Cos(GammaS0))
        b = Math.Cos(delta) * (Math.Sin(Beta) * Math.Sin(GammaS0))
        m = Math.Sin(delta) * Math.Sin(lat)
        n = Math.Cos(delta) * Math.Cos(lat)
        o = -Math.Tan(delta) * Math.Tan(lat)


        ' Sunset hour angle arccos(−tan δ tan φ), written with the identity arccos(x) = atan(−x /
        ' √(1 − x²)) + π/2.
        wo = Math.Atan(-o / Math.Sqrt(-o * o + 1)) + 3.14159265358979 / 2

        ' Solves a + ag·cos ω + b·sin ω = 0, where the beam's incidence on the surface turns to
        ' zero, by the half-angle substitution t = tan(ω/2). A positive discriminant gives the two
        ' hour angles at which the sun reaches and leaves the surface.
        i3 = ag ^ 2 + b ^ 2 - a ^ 2

        If i3 > 0 Then
            i1 = Math.Atan((((-b) - (Math.Sqrt(i3))) / (a - ag))) * 2
            i2 = Math.Atan((((-b) + (Math.Sqrt(i3))) / (a - ag))) * 2

            ' The root at which the incidence is rising is taken as the surface sunrise wsx, and
            ' the other as the surface sunset WSY.
            If ((Math.Cos(i1) * b) - (Math.Sin(i1) * ag)) > 0 Then
                wsx = i1
                WSY = i2
            Else
                wsx = i2
                WSY = i1
            End If
        Else
            ' Without a crossing, the sign at noon (a + ag) decides between lit all day, from −wo
            ' to wo, and never lit.
            If a + ag > 0 Then
                wsx = -wo
            Else
                wsx = wo
            End If
            WSY = wo
        End If

        '1  OK da ws uguale -wo a ws uguale wo
        If wsx <= -wo Then  'ok
            ' da ws=W1 a ws=W2 wsr uguale -wo  e wss uguale WSY
            wsr = -wo
            If WSY > wo Then
                wss = wo
            Else
                wss = WSY
            End If

        ElseIf WSY > wo Then   'wsx>-wo  'ok
            '   Caso 3 Da  ws uguale W1 a ws uguale wo  /2
            wsr = wsx
            wss = wo
        ElseIf wsx <= WSY Then 'wsx > -wo


            '   Caso 4.1   Da  ws uguale W1 a ws uguale W2
            wsr = wsx
            wss = WSY
        ElseIf wsx <= wo Then

            ' 4.2
            If WSY >= -wo Then
                ' The surface is lit in two separate intervals, [−wo, WSY] and [wsx, wo]. Each
                ' integral term is summed over both before taking the ratio.
                i8 = WSY - (-wo) + (wo - wsx)
                i9 = (Math.Sin(WSY) - Math.Sin(-wo)) + (Math.Sin(wo) - Math.Sin(wsx))
                i10 = (Math.Cos(WSY)) - (Math.Cos(-wo)) + (Math.Cos(wo) - Math.Cos(wsx))
                AP1 = ((a * i8) + (ag * i9) - (b * i10)) / (m * wo + n * Math.Sin(wo)) / 2
                AS1 = pHdiretto * AP1 / (pHdiretto + pHdiffuso) + pHdiffuso / (pHdiretto + pHdiffuso) / 2 * (1 + Math.Cos(Beta)) + pRiflettanza / 2 * (1 - Math.Cos(Beta))
                Beta = (pHdiretto + pHdiffuso) * AS1
                HVEsp = Beta + 0.0051
                Exit Function
            Else
                ' 4.3
                wsr = wsx
                wss = wo
            End If
        ElseIf WSY > -wo Then
            wsr = -wo
            wss = WSY
        Else

            '4.4
            wsr = 0
            wss = 0
        End If

        ' Integral of the surface incidence from wsr to wss, divided by the horizontal integral
        ' 2(m·wo + n·sin wo), gives the beam ratio.
        Ap = (((a * (wss - wsr)) + (ag * (Math.Sin(wss) - (Math.Sin(wsr)))) - (b * (Math.Cos(wss) - (Math.Cos(wsr))))) / (m * wo + n * (Math.Sin(wo)))) / 2
        ' Weighted ratio: beam share × Ap + diffuse share × (1 + cos β)/2 + reflectance × (1 − cos
        ' β)/2. Example for a vertical face with diffuse 3, direct 5 and Ap 1.2: 0.75 + 0.1875 +
        ' 0.1 = 1.0375, so the result is 1.0375 × 8 = 8.3 plus 0.0051. Beta is reused for the
        ' result after its last use as the tilt.
        AS1 = pHdiretto * Ap / (pHdiretto + pHdiffuso) + pHdiffuso / (pHdiretto + pHdiffuso) / 2 * (1 + Math.Cos(Beta)) + pRiflettanza / 2 * (1 - Math.Cos(Beta))
        Beta = (pHdiretto + pHdiffuso) * AS1
        HVEsp = Beta + 0.0051
    End Function

    ''' <summary>
    ''' Empties the shared xmlParametriClimatici document and sets its root tag. Functions that
    ''' append nodes to it expect this call first.
    ''' </summary>
    Public Sub InitXMLParametriClimatici()
        With xmlParametriClimatici
            .Clear()
            .Encoding = "UTF-8"
            .Tag = "dataroot"
        End With
    End Sub

    ''' <summary>
    ''' Monthly mean temperatures from the station row in prospetto5, corrected for the altitude
    ''' difference with the gradient in column z15. Their annual mean follows. Then come the summer
    ''' design temperature and its 24 hourly values from the prospetto4 row of the locality. Results
    ''' go into DClimatici and the XML, and the function always returns True.
    ''' </summary>
    Public Function calcoloTemperaturaAriaEsterna10349(ByVal lRilevazione As String, ByVal quotaReale As Double, ByVal quotaRilevazione As Double, ByVal localitaProspetto4 As String, ByVal xmlOut As Xml) As Boolean

        Dim xN As New Xml
        Dim xRiga As Xml
        Dim xChild As Xml
        Dim SCAD12_4 As Double = 1
        Dim iMese As Integer
        Dim deltaQuota As Double

        getProspettoDatiClimatici(xN, "p1-prospetto5.xml")
        xRiga = xN
        xRiga = xN.SearchForAttribute(xRiga, "row", "z1", lRilevazione)

        If Not xRiga Is Nothing Then

            ' Column z15 holds a text such as "1/178". Stripping "1/" and dividing gives 1/178 per
            ' metre. If the station row is missing, this stays 1 and Tmae keeps its earlier
            ' values.
            SCAD12_4 = 1 / Replace(xRiga.GetAttrValue("z15"), "1/", vbNullString)

            deltaQuota = quotaReale - quotaRilevazione

            For iMese = 1 To 12
                ' January to December read z2 to z13. Example: a site 300 m above the station at
                ' 1/178 loses 300/178 ≈ 1.685 °C.
                DClimatici.Tmae(iMese - 1) = Math.Round(LoadNum(xRiga.GetAttrValue("z" & CStr(iMese + 1))) - (deltaQuota * SCAD12_4), 3)
            Next
        End If

        With xmlParametriClimatici.NewChild("Tmae", "")
            For iMese = 0 To 11
                .AddAttribute(common.gMonthDesc(iMese), ReplaceComma(DClimatici.Tmae(iMese)))
            Next
        End With

        Dim tmaeMedia As Double
        Dim dum As Integer
        tmaeMedia = 0
        For dum = 0 To 11
            tmaeMedia = tmaeMedia + DClimatici.Tmae(dum)
        Next
        tmaeMedia = Math.Round(tmaeMedia / 12, 2)

        xmlParametriClimatici.NewChild("Temperatura_Esterna_Media_Annuale", ReplaceComma(tmaeMedia))
        DClimatici.temperaturaEsternaMediaAnnuale = tmaeMedia

        ' Hourly factors for hours 1 to 24. Each hour's temperature is the design value minus
        ' factor × daily range, so the 0 at hour 15 gives the maximum.
        Dim tabellaKILC4 As Object = New Double() {0.87, 0.92, 0.96, 0.99, 1.0, 0.98, 0.93, 0.84, 0.71, 0.56, 0.39, 0.23, 0.11, 0.03, 0.0, 0.03, 0.1, 0.21, 0.34, 0.47, 0.58, 0.68, 0.76, 0.82}

        getProspettoDatiClimatici(xN, "p2-prospetto4.xml")
        'Prospetto 4 - per zona climatica
        xRiga = xN
        xRiga = xN.SearchForAttribute(xRiga, "row", "z1", localitaProspetto4)

        Dim tafbase As Single = 0.0
        Dim campo7proc As Single = 0.0

        If Not xRiga Is Nothing Then

            'Se abbiamo anche il campo (colonna) in base al mese

            tafbase = LoadNum(xRiga.GetAttrValue("z4"))
            campo7proc = LoadNum(xRiga.GetAttrValue("z5"))

            Dim quotaLoc_Prospetto4 As Double

            quotaLoc_Prospetto4 = LoadNum(xRiga.GetAttrValue("z3"))
            deltaQuota = quotaReale - quotaLoc_Prospetto4

            'Correzione per quota
            If deltaQuota Then
                tafbase = tafbase - (deltaQuota * SCAD12_4)
            End If

        End If

        xChild = xmlParametriClimatici.NewChild("Temperatura_Progetto_Estiva", ReplaceComma(tafbase))
        DClimatici.temperaturaEsternaProgettoEstiva = Math.Round(tafbase, 3)

        Dim res As Single

        xChild = xmlOut.NewChild("Temperatura_Massima_Estiva", "")
        For iMese = 1 To 24

            ' Example: a design value of 32 and a range of 11 give 32 − 0.87 × 11 = 22.43 at hour
            ' 1.
            res = tafbase - (tabellaKILC4(iMese - 1) * campo7proc)
            xChild.AddAttribute("z" & iMese, ReplaceComma(res))

            DClimatici.TmEstiva(iMese - 1) = Math.Round(res, 3)
        Next

        xChild = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Monthly vapour pressure from the station row in prospetto7 gives relative humidity against
    ''' the saturation pressure at the station's prospetto5 temperatures. These are the same z2 to
    ''' z13 columns read before the altitude correction. Keeping that humidity, the pressure is
    ''' rescaled to the corrected DClimatici.Tmae, so the temperature step must run first.
    ''' </summary>
    Public Function calcoloPressioneAriaEsterna10349(ByVal lRilevazione As String, ByVal xmlOut As Xml) As Boolean

        Dim pRet As Boolean
        Dim xN As New Xml
        Dim xRiga As Xml
        Dim pressionevaporeKPatm(11) As Double, temperaturaBulboSecco(11) As Double, temperaturaBulboUmido(11) As Double
        Dim pressionevaporeKPatmColl(11) As Double, URMensile(11) As Double
        Dim iMese As Integer

        getProspettoDatiClimatici(xN, "p1-prospetto7.xml")
        xRiga = xN
        xRiga = xN.SearchForAttribute(xRiga, "row", "z1", lRilevazione)
        If Not xRiga Is Nothing Then
            For iMese = 0 To 11
                pressionevaporeKPatm(iMese) = LoadNum(xRiga.GetAttrValue("z" & iMese + 2))
            Next
        End If
        getProspettoDatiClimatici(xN, "p1-prospetto5.xml")
        xRiga = xN
        xRiga = xN.SearchForAttribute(xRiga, "row", "z1", lRilevazione)
        If Not xRiga Is Nothing Then
            For iMese = 0 To 11
                temperaturaBulboUmido(iMese) = LoadNum(xRiga.GetAttrValue("z" & iMese + 2))
            Next
        End If

        For iMese = 0 To 11
            temperaturaBulboSecco(iMese) = DClimatici.Tmae(iMese)
        Next

        For iMese = 0 To 11
            URMensile(iMese) = pressionevaporeKPatm(iMese) / Psat(temperaturaBulboUmido(iMese))
            If temperaturaBulboUmido(iMese) <> temperaturaBulboSecco(iMese) Then
                ' Example: 700 at a station temperature of 5 (Psat ≈ 871.9) gives a humidity of
                ' 0.803. At a site value of 3 (Psat ≈ 757.4) that becomes about 608.
                pressionevaporeKPatmColl(iMese) = Math.Round(URMensile(iMese) * Psat(temperaturaBulboSecco(iMese)), 0)
            Else
                pressionevaporeKPatmColl(iMese) = pressionevaporeKPatm(iMese)
            End If
        Next

        Dim xChild As Xml
        xChild = xmlOut.NewChild("Pvapmae", "")
        For iMese = 0 To 11
            DClimatici.Pve(iMese) = pressionevaporeKPatmColl(iMese)
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(pressionevaporeKPatmColl(iMese)))
        Next

        xChild = xmlOut.NewChild("UR", "")
        For iMese = 0 To 11
            DClimatici.Ur(iMese) = Math.Round(URMensile(iMese) * 100, 2)
            xChild.AddAttribute(common.gMonthDesc(iMese), ReplaceComma(Math.Round(URMensile(iMese) * 100, 2)))
        Next

        xChild = Nothing
        pRet = True

        Return pRet

    End Function

    ''' <summary>
    ''' Exponential saturation vapour pressure, with one coefficient set at or above 0 °C and
    ''' another below. Psat(0) = 610.5 and Psat(20) ≈ 2337.
    ''' </summary>
    Friend Function Psat(ByVal Temperatura As Single) As Single

        If Temperatura >= 0 Then
            Psat = 610.5 * 2.718282 ^ (17.269 * Temperatura / (237.3 + Temperatura))
        Else
            Psat = 610.5 * 2.718282 ^ (21.875 * Temperatura / (265.5 + Temperatura))
        End If

    End Function

    Public Function calcoloDurataRiscaldamento(ByVal ZonaClimatica As String) As Boolean
        Dim dpr412_MeseAccenzione As String
        Dim dpr412_MeseSpegnimento As String

        ' The on and off dates of the zone go into a Durata_DPR412 node and into DClimatici.
        periodoDPR412(ZonaClimatica, dpr412_MeseAccenzione, dpr412_MeseSpegnimento)

        Dim xChild As Xml
        xChild = xmlParametriClimatici.NewChild("Durata_DPR412", "")
        xChild.AddAttribute("accensione", dpr412_MeseAccenzione)
        xChild.AddAttribute("spegnimento", dpr412_MeseSpegnimento)
        DClimatici.accensione = dpr412_MeseAccenzione
        DClimatici.spegnimento = dpr412_MeseSpegnimento

        calcoloDurataRiscaldamento = True

    End Function

    ''' <summary>
    ''' DPR 412/93 heating on and off dates ("dd/mm") of the climate zone; an unlisted zone leaves
    ''' them unset.
    ''' </summary>
    Friend Sub periodoDPR412(ByVal ZonaClimatica As String, ByRef dpr412_MeseAccenzione As String, ByRef dpr412_MeseSpegnimento As String)
        ' Under Option Compare Text a lowercase zone letter matches as well.
        Select Case ZonaClimatica
            Case "A"
                dpr412_MeseAccenzione = "01/12"
                dpr412_MeseSpegnimento = "15/03"
            Case "B"
                dpr412_MeseAccenzione = "01/12"
                dpr412_MeseSpegnimento = "31/03"
            Case "C"
                dpr412_MeseAccenzione = "15/11"
                dpr412_MeseSpegnimento = "31/03"
            Case "D"
                dpr412_MeseAccenzione = "01/11"
                dpr412_MeseSpegnimento = "15/04"
            Case "E"
                dpr412_MeseAccenzione = "15/10"
                dpr412_MeseSpegnimento = "15/04"
            Case "F"
                dpr412_MeseAccenzione = "05/10"
                dpr412_MeseSpegnimento = "22/04"
        End Select
    End Sub

    ''' <summary>
    ''' Clears the passed object and loads the named table file from the PercorsoDatiClimatici
    ''' folder. Callers reuse one object across tables, so each load discards the previous content.
    ''' </summary>
    Public Sub getProspettoDatiClimatici(ByRef xmlFile As Xml, ByVal nomeprospetto As String)

        With xmlFile
            .Clear()
            .LoadXmlFile(PercorsoDatiClimatici & "\" & nomeprospetto)
        End With

    End Sub

End Module
