' Writes climate, bin-temperature, air-profile and shading data from DClimatici and DatiC as new
' children of the shared xmlOUT document, and also writes a thermal-group block for one FAcs item.
' CreaXMLResComune first sets xmlOUT from xmlres, so xmlres must exist before the call. It then
' appends four sections in a fixed order. CreaGruppoTermicoElementoAcs writes monthly values and
' passes each generator subsystem to CaricaSottosistema.
Partial Module mCreaXMLRes


    ''' <summary>
    ''' Nothing under xmlOUT is cleared, so calling this twice on the same xmlres duplicates every
    ''' section. Monthly series are named from gMonthDesc(0) to gMonthDesc(11), so that array needs
    ''' twelve entries.
    ''' </summary>
    Public Function CreaXMLResComune()
        xmlOUT = xmlres
        Dim xn1, xn2 As Chilkat.Xml
        Dim pv As Integer

        xn1 = xmlOUT.NewChild("Dati_Climatici", “”)
        XMLSaveArray12N(xn1, "Temperatura", DClimatici.Tmae)
        XMLSaveArray12N(xn1, "Hdh", DClimatici.HdH)
        XMLSaveArray12N(xn1, "Hbh", DClimatici.Hbh)
        XMLSaveArray12N(xn1, "Hor", DClimatici.Hor)
        XMLSaveArray12N(xn1, "Hs", DClimatici.Hs)
        XMLSaveArray12N(xn1, "Hsose", DClimatici.Hsose)
        XMLSaveArray12N(xn1, "Heo", DClimatici.Heo)
        XMLSaveArray12N(xn1, "Hnone", DClimatici.Hnone)
        XMLSaveArray12N(xn1, "Hn", DClimatici.Hn)
        xn1.NewChild("Latitudine", ReplaceComma(DClimatici.platitudine))
        xn1.NewChild("Latitudine_Progetto", ReplaceComma(DClimatici.platitudinePrj))
        xn1.NewChild("Temperatura_Progetto_Invernale", ReplaceComma(DClimatici.temperaturaEsternaProgettoInvernale))
        ' The same Tmae array was already written through XMLSaveArray12N as Temperatura. Here it
        ' is repeated as one element with one attribute per month.
        xn2 = xn1.NewChild("Tmae", “”)
        For pv = 0 To 11
            xn2.AddAttribute(gMonthDesc(pv), ReplaceComma(DClimatici.Tmae(pv)))
        Next
        xn1.NewChild("Temperatura_Esterna_Media_Annuale", ReplaceComma(DClimatici.temperaturaEsternaMediaAnnuale))
        xn1.NewChild("Temperatura_Progetto_Estiva", ReplaceComma(DClimatici.temperaturaEsternaProgettoEstiva))
        xn2 = xn1.NewChild("Temperatura_Massima_Estiva", “”)
        ' Attribute names count from 1 while the array is 0-based: pv = 1 writes z1 from
        ' TmEstiva(0), and pv = 24 writes z24 from TmEstiva(23).
        For pv = 1 To 24
            xn2.AddAttribute("z" & pv, ReplaceComma(DClimatici.TmEstiva(pv - 1)))
        Next
        xn2 = xn1.NewChild("Pvapmae", “”)
        For pv = 0 To 11
            xn2.AddAttribute(gMonthDesc(pv), ReplaceComma(DClimatici.Pve(pv)))
        Next
        xn2 = xn1.NewChild("UR", “”)
        For pv = 0 To 11
            xn2.AddAttribute(gMonthDesc(pv), ReplaceComma(DClimatici.Ur(pv)))
        Next
        xn2 = xn1.NewChild("Massima_insolazione", “”)
        xn2.AddAttribute("Mese", DClimatici.MeseMaxInsolazione)
        xn2.AddAttribute("Valore", ReplaceComma(DClimatici.ValoreMaxInsolazione))
        xn1.NewChild("Coefficiente_correttivo_ventilazione", ReplaceComma(DClimatici.CoeffCorrVent))
        ' Here each month is a child element rather than an attribute. A second Gradi_Giorno
        ' sibling, holding only the gradigiorno total, is added further down.
        xn2 = xn1.NewChild("Gradi_Giorno", “”)
        For pv = 0 To 11
            xn2.NewChild(gMonthDesc(pv), ReplaceComma(DClimatici.GradiGiornoMese(pv)))
        Next
        xn1.NewChild("Zona_Climatica", DClimatici.pZonaClimatica)
        xn2 = xn1.NewChild("Durata_DPR412", “”)
        xn2.AddAttribute("accensione", DClimatici.accensione)
        xn2.AddAttribute("spegnimento", DClimatici.spegnimento)
        xn1.NewChild("Gradi_Giorno", DClimatici.gradigiorno)
        xn1 = xmlOUT.NewChild("Distribuzione_Ore_Mensili_Bin_Temperatura", Nothing)
        xn2 = xn1.NewChild("Riscaldamento", Nothing)
        Dim xn3 As Chilkat.Xml
        For pv = 1 To 12
            ' Picks the months of a period that may wrap past December. With pmmOn = 10 and pmmOff
            ' = 4, months 10 to 12 and 1 to 4 are written and months 5 to 9 are skipped. Whenever
            ' pmmOn <= pmmOff + 1, every month qualifies.
            If pv >= DClimatici.pmmOn Or pv <= DClimatici.pmmOff Then
                xn3 = xn2.NewChild(gMonthDesc(pv - 1), Nothing)
                xn3.AddAttribute("Mese", ReplaceComma(DatiC.MRisc(pv - 1).mese))
                xn3.AddAttribute("tmin", ReplaceComma(DatiC.MRisc(pv - 1).tmin))
                xn3.AddAttribute("tmax", ReplaceComma(DatiC.MRisc(pv - 1).tmax))
                xn3.NewChild("t", DatiC.MRisc(pv - 1).t)
                xn3.NewChild("h", DatiC.MRisc(pv - 1).H)
            End If
        Next pv
        xn2 = xn1.NewChild("Acqua_Calda_Sanitaria", Nothing)
        For pv = 0 To 11
            xn3 = xn2.NewChild(gMonthDesc(pv), Nothing)
            xn3.AddAttribute("Mese", ReplaceComma(DatiC.MAcs(pv).mese))
            xn3.AddAttribute("tmin", ReplaceComma(DatiC.MAcs(pv).tmin))
            xn3.AddAttribute("tmax", ReplaceComma(DatiC.MAcs(pv).tmax))
            xn3.NewChild("t", DatiC.MAcs(pv).t)
            xn3.NewChild("h", DatiC.MAcs(pv).H)
        Next pv
        xn1 = xmlOUT.NewChild("Profilo_Temperatura_Aria_Esterna", Nothing)
        For pv = 0 To 11
            xn2 = xn1.NewChild(gMonthDesc(pv), Nothing)
            xn2.AddAttribute("Mese", pv + 1)
            xn2.NewChild("t", ReplaceCommastr(DClimatici.ProfiloTAriaEsterna(pv)))
        Next
        xn1 = xmlOUT.NewChild("Fattori_Di_Ombreggiatura", "")
        xn2 = xn1.NewChild("Fhor", “”)
        Dim xn4 As Chilkat.Xml
        Dim pvo, pvi, pvt As Integer
        ' Choose is 1-based, so pvo and pvi start at 1 and are decremented to index the 0-based
        ' array as (month, angle, orientation). For example, pvo = 2 and pvi = 3 give node E-O,
        ' Angolo 20 and values mFhor(m, 2, 1).
        For pvo = 1 To 5
            xn3 = xn2.NewChild(Choose(pvo, "S", "E-O", "N", "NE-NO", "SE-SO"), "")
            For pvi = 1 To 5
                xn4 = xn3.NewChild("z", “”)
                xn4.AddAttribute("Angolo", Choose(pvi, "0", "10", "20", "30", "40"))
                For pvt = 0 To 11
                    xn4.AddAttribute(gMonthDesc(pvt), ReplaceComma(DClimatici.mFhor(pvt, pvi - 1, pvo - 1)))
                Next
            Next
        Next
        ' Fov and Ffin have four angle rows instead of five, so only angle indices 0 to 3 are
        ' read.
        xn2 = xn1.NewChild("Fov", "")
        For pvo = 1 To 5
            xn3 = xn2.NewChild(Choose(pvo, "S", "E-O", "N", "NE-NO", "SE-SO"), "")
            For pvi = 1 To 4
                xn4 = xn3.NewChild("z", “”)
                xn4.AddAttribute("Angolo", Choose(pvi, "0", "30", "45", "60"))
                For pvt = 0 To 11
                    xn4.AddAttribute(gMonthDesc(pvt), ReplaceComma(DClimatici.mFov(pvt, pvi - 1, pvo - 1)))
                Next
            Next
        Next
        xn2 = xn1.NewChild("Ffin", "")
        For pvo = 1 To 5
            xn3 = xn2.NewChild(Choose(pvo, "S", "E-O", "N", "NE-NO", "SE-SO"), "")
            For pvi = 1 To 4
                xn4 = xn3.NewChild("z", “”)
                xn4.AddAttribute("Angolo", Choose(pvi, "0", "30", "45", "60"))
                For pvt = 0 To 11
                    xn4.AddAttribute(gMonthDesc(pvt), ReplaceComma(DClimatici.mFfin(pvt, pvi - 1, pvo - 1)))
                Next
            Next
        Next
    End Function
    ''' <param name="Erif">se true esegue calcolo su CONTENUTO rif ISO  EN 15316-4-5 ed EN 15241.2010</param>
    Private Sub CreaGruppoTermicoElementoAcs(ByRef xn3 As Chilkat.Xml, item As FAcs, Erif As Boolean)
        Dim xn4 As Chilkat.Xml
        ' Gruppo_Termico receives PW and then the CaricaSottosistema output. The three monthly
        ' totals that follow are written under xn3 as its siblings, after it.
        xn4 = xn3.NewChild("Gruppo_Termico", “”)
        Dim xn5 As Chilkat.Xml
        xn5 = xn4.NewChild("Rapporto_Fabbisogno", Nothing).NewChild("PW", “”)
        For mese As Integer = 0 To 11
            ' Math.Round defaults to banker's rounding, so exactly 0.125 rounded to 2 places gives
            ' 0.12. PW keeps 5 decimals and the totals below keep 2.
            xn5.AddAttribute(gMonthDesc(mese), ReplaceComma(Math.Round(item.Pw(mese), 5)))
        Next
        ' Subsystems appear in the enumeration order of item.gt.Gen, and each receives the same
        ' Erif.
        For Each Sottosistema As KeyValuePair(Of String, Sottosistema) In item.gt.Gen
            CaricaSottosistema(xn4, Sottosistema.Value, Erif)
        Next
        xn5 = xn3.NewChild("Qgnout_Next", “”)
        For mese As Integer = 0 To 11
            xn5.AddAttribute(gMonthDesc(mese), ReplaceComma(Math.Round(item.gt.Qgnout_Next(mese), 2)))
        Next
        xn5 = xn3.NewChild("QPauxW_Ren", “”)
        For mese As Integer = 0 To 11
            xn5.AddAttribute(gMonthDesc(mese), ReplaceComma(Math.Round(item.gt.QPauxRen(mese), 2)))
        Next
        xn5 = xn3.NewChild("QPauxW_Nren", “”)
        For mese As Integer = 0 To 11
            xn5.AddAttribute(gMonthDesc(mese), ReplaceComma(Math.Round(item.gt.QPauxNRen(mese), 2)))
        Next
    End Sub
End Module
