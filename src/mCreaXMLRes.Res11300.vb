' Writes the results of the UNI/TS 11300 energy calculation into the Chilkat XML output tree.
' CreaxmlRes11300 hangs a Calcolo_11300/Edifici/Edificio node off the module-level xmlOUT document
' and fills it in a fixed sequence: prebuilt unheated-zone trees, season lengths, hot-water and
' thermal-need blocks, electricity, and primary energy. Per-zone data comes from DatiC.ZoneT, and
' building-wide data comes from DatiC and mHeatingP412.ds. These are only read here, so they must
' be populated before the call. ScriviErifStandard writes one fixed-layout block per service, then
' the global EP values and a ten-step scale.
Imports Chilkat
Imports System.Windows.Xps.Packaging

Partial Module mCreaXMLRes

    ''' <summary>
    ''' Writes one block per service (Riscaldamento, Acqua_Calda_Sanitaria, Raffrescamento,
    ''' Ventilazione, Illuminazione, Trasporto) as children of xn2, then the global EP figures and
    ''' Scala directly under xn2. Almost every value comes from the itemEp sub-records. The three F*
    ''' parameters supply only the Impianto_Autonomo flags, and Epgl supplies only the global
    ''' figures.
    ''' </summary>
    Private Sub ScriviErifStandard(ByVal xn2 As Chilkat.Xml, ByVal itemEp As DatiEP,
                                   ByVal FabbRisc As FRisc,
                                   ByVal FabbRaff As FRaff,
                                   ByVal Fabbacs As FAcs,
                                   ByVal Epgl As Epgl)
        ' xnR is pointed at each new section node in turn, so every child written after a
        ' reassignment lands in that section. Moving lines across a section boundary moves them to
        ' another element.
        Dim xnR As Xml
        Dim i As Integer
        'riscaldamento
        xnR = xn2.NewChild("Riscaldamento", "")
        ' For heating and hot water, only Incluso reflects presente. The rest of the section is
        ' written whether or not the service is included, so readers always find the same elements
        ' there.
        xnR.NewChild("Incluso", IIf(itemEp.fRiscaldamento.presente, "True", "False"))
        xnR.NewChild("Impianto_Autonomo", IIf(FabbRisc.Impianto_Autonomo, "True", "False"))
        ' Each monthly series is one element with twelve attributes named gMonthDesc(0..11), so
        ' gMonthDesc needs at least twelve entries. Math.Round(x, 0) uses .NET's default
        ' round-half-to-even: 2.5 gives 2 and 3.5 gives 4.
        With xnR.NewChild("Qh", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qmese(i), 0)))
            Next
        End With
        ' Totals and EP indices are passed to ReplaceComma unrounded, unlike the monthly series,
        ' so they keep full precision.
        xnR.NewChild("QHtot", ReplaceComma(itemEp.fRiscaldamento.Q))
        xnR.NewChild("Epiinvol", ReplaceComma(itemEp.fRiscaldamento.Epinvol))
        xnR.NewChild("ApeConvenzionale", ReplaceComma(itemEp.fRiscaldamento.EpinvolConv))
        ' Efficiencies are rounded to two decimals, so 0.8765 is written as 0.88.
        xnR.NewChild("Rendimento_Stagionale", ReplaceComma(Math.Round(itemEp.fRiscaldamento.EtaE, 2)))
        With xnR.NewChild("Qh1", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qh1(i), 0)))
            Next
        End With
        With xnR.NewChild("Qlu", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qlu(i), 0)))
            Next
        End With
        With xnR.NewChild("Qve_vmc", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qve_vmc(i), 0)))
            Next
        End With
        With xnR.NewChild("Qgnout", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qgnout(i), 0)))
            Next
        End With
        xnR.NewChild("Rendimento_Generatore", ReplaceComma(Math.Round(itemEp.fRiscaldamento.EtaG, 2)))
        With xnR.NewChild("Ql", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Ql(i), 0)))
            Next
        End With
        With xnR.NewChild("Qgnin", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qgnin(i), 0)))
            Next
        End With


        With xnR.NewChild("QTot", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qtot(i), 0)))
            Next
        End With

        With xnR.NewChild("QTotRen", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRiscaldamento.Qtotren(i), 0)))
            Next
        End With
        ' Surfaces are kept to four decimals, so 123.456789 becomes 123.4568.
        xnR.NewChild("Superficie", ReplaceComma(Math.Round(itemEp.fRiscaldamento.SUEp, 4)))
        xnR.NewChild("Qnren", ReplaceComma(itemEp.fRiscaldamento.Qpnren))
        xnR.NewChild("EP", ReplaceComma(itemEp.fRiscaldamento.Epnren))
        xnR.NewChild("Qren", ReplaceComma(itemEp.fRiscaldamento.Qren))
        xnR.NewChild("EPren", ReplaceComma(itemEp.fRiscaldamento.Epren))
        xnR.NewChild("EPtot", ReplaceComma(itemEp.fRiscaldamento.Eptot))
        'acs
        xnR = xn2.NewChild("Acqua_Calda_Sanitaria", "")
        xnR.NewChild("Incluso", IIf(itemEp.fACS.presente, "True", "False"))
        xnR.NewChild("Impianto_Autonomo", IIf(Fabbacs.Impianto_Autonomo, "True", "False"))
        ' In the hot-water block, the Qh1 element is filled from fACS.Qmese. There is no separate
        ' Qh series or QHtot here, and no Qh1, Qve_vmc or Epiinvol from a distinct source.
        With xnR.NewChild("Qh1", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fACS.Qmese(i), 0)))
            Next
        End With
        xnR.NewChild("Rendimento_Stagionale", ReplaceComma(Math.Round(itemEp.fACS.EtaE, 2)))
        With xnR.NewChild("Qlu", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fACS.Qlu(i), 0)))
            Next
        End With
        xnR.NewChild("Rendimento_Generatore", ReplaceComma(Math.Round(itemEp.fACS.EtaG, 2)))
        With xnR.NewChild("Ql", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fACS.Ql(i), 0)))
            Next
        End With
        With xnR.NewChild("Qgnout", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fACS.Qgnout(i), 0)))
            Next
        End With
        With xnR.NewChild("Qgnin", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fACS.Qgnin(i), 0)))
            Next
        End With
        With xnR.NewChild("QTot", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fACS.Qtot(i), 0)))
            Next
        End With
        With xnR.NewChild("QTotRen", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fACS.Qtotren(i), 0)))
            Next
        End With
        xnR.NewChild("Superficie_Utile", ReplaceComma(Math.Round(itemEp.fACS.SUEp, 4)))
        xnR.NewChild("Qnren", ReplaceComma(itemEp.fACS.Qpnren))
        xnR.NewChild("EP", ReplaceComma(itemEp.fACS.Epnren))
        xnR.NewChild("Qren", ReplaceComma(itemEp.fACS.Qren))
        xnR.NewChild("EPren", ReplaceComma(itemEp.fACS.Epren))
        xnR.NewChild("EPtot", ReplaceComma(itemEp.fACS.Eptot))


        'raffrescamento
        xnR = xn2.NewChild("Raffrescamento", "")
        xnR.NewChild("Incluso", IIf(itemEp.fRaffrescamento.presente, "True", "False"))
        xnR.NewChild("Impianto_Autonomo", IIf(FabbRaff.Impianto_Autonomo, "True", "False"))
        ' The cooling header (Incluso, Impianto_Autonomo, Superficie_Utile, Qh, QHtot, Epeinvol,
        ' ApeConvenzionale) is always written. Everything from Rendimento_Stagionale down appears
        ' only when cooling is present.
        xnR.NewChild("Superficie_Utile", ReplaceComma(Math.Round(itemEp.fRaffrescamento.SuperficieUtile, 4)))
        With xnR.NewChild("Qh", "")
            For i = 0 To 11
                .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qmese(i), 0)))
            Next
        End With
        xnR.NewChild("QHtot", ReplaceComma(itemEp.fRaffrescamento.Q))
        xnR.NewChild("Epeinvol", ReplaceComma(itemEp.fRaffrescamento.Epinvol))
        xnR.NewChild("ApeConvenzionale", ReplaceComma(itemEp.fRaffrescamento.EpinvolConv))
        ' When cooling is absent, the section ends after ApeConvenzionale, so readers must treat
        ' the later elements as optional.
        If itemEp.fRaffrescamento.presente Then
            xnR.NewChild("Rendimento_Stagionale", ReplaceComma(Math.Round(itemEp.fRaffrescamento.EtaE, 2)))
            With xnR.NewChild("Qh1", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qh1(i), 0)))
                Next
            End With
            With xnR.NewChild("Qve_vmc", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qve_vmc(i), 0)))
                Next
            End With
            With xnR.NewChild("Qlu", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qlu(i), 0)))
                Next
            End With
            With xnR.NewChild("Qgnout", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qgnout(i), 0)))
                Next
            End With
            With xnR.NewChild("Ql", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Ql(i), 0)))
                Next
            End With
            xnR.NewChild("Rendimento_Generatore", ReplaceComma(itemEp.fRaffrescamento.EtaG))
            With xnR.NewChild("Qgnin", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qgnin(i), 0)))
                Next
            End With
            With xnR.NewChild("QTot", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qtot(i), 0)))
                Next
            End With
            With xnR.NewChild("QTotRen", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fRaffrescamento.Qtotren(i), 0)))
                Next
            End With
            xnR.NewChild("Superficie", ReplaceComma(Math.Round(itemEp.fRaffrescamento.SUEp, 4)))
            xnR.NewChild("Qnren", ReplaceComma(itemEp.fRaffrescamento.Qpnren))
            xnR.NewChild("EP", ReplaceComma(itemEp.fRaffrescamento.Epnren))
            xnR.NewChild("Qren", ReplaceComma(itemEp.fRaffrescamento.Qren))
            xnR.NewChild("EPren", ReplaceComma(itemEp.fRaffrescamento.Epren))
            xnR.NewChild("EPtot", ReplaceComma(itemEp.fRaffrescamento.Eptot))
        End If

        'ventilazione
        xnR = xn2.NewChild("Ventilazione", "")
        xnR.NewChild("Incluso", IIf(itemEp.fVentilazione.presente, "True", "False"))
        ' Ventilation has no header values beyond Incluso. An absent service produces an element
        ' holding only that flag.
        If itemEp.fVentilazione.presente Then
            With xnR.NewChild("QTot", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fVentilazione.Qtot(i), 0)))
                Next
            End With
            With xnR.NewChild("QTotRen", "")
                For i = 0 To 11
                    .AddAttribute(gMonthDesc(i), ReplaceComma(Math.Round(itemEp.fVentilazione.Qtotren(i), 0)))
                Next
            End With
            xnR.NewChild("Superficie", ReplaceComma(Math.Round(itemEp.fVentilazione.SUEp, 4)))
            xnR.NewChild("Qp", ReplaceComma(itemEp.fVentilazione.Qpnren))
            xnR.NewChild("Qren", ReplaceComma(itemEp.fVentilazione.Qren))
            xnR.NewChild("EtaH", ReplaceComma(itemEp.fVentilazione.EtaG))
            xnR.NewChild("Superficie_Utile", ReplaceComma(Math.Round(itemEp.fVentilazione.SUEp, 4)))
            xnR.NewChild("EP", ReplaceComma(itemEp.fVentilazione.Epnren))
            xnR.NewChild("EPren", ReplaceComma(itemEp.fVentilazione.Epren))
            xnR.NewChild("EPtot", ReplaceComma(itemEp.fVentilazione.Eptot))
        End If
        'illuminazione
        xnR = xn2.NewChild("Illuminazione", "")
        xnR.NewChild("Incluso", IIf(itemEp.fIlluminazione.presente, "True", "False"))
        ' Lighting writes only scalar totals, with no monthly series, and only when present.
        If itemEp.fIlluminazione.presente Then
            xnR.NewChild("Qp", ReplaceComma(itemEp.fIlluminazione.Qpnren))
            xnR.NewChild("QT", ReplaceComma(itemEp.fIlluminazione.Q))
            xnR.NewChild("Superficie", ReplaceComma(Math.Round(itemEp.fIlluminazione.SUEp, 4)))
            xnR.NewChild("EP", ReplaceComma(itemEp.fIlluminazione.Epnren))
            xnR.NewChild("EPren", ReplaceComma(itemEp.fIlluminazione.Epren))
            xnR.NewChild("EPtot", ReplaceComma(itemEp.fIlluminazione.Eptot))
        End If
        'trasporto
        xnR = xn2.NewChild("Trasporto", "")
        xnR.NewChild("Incluso", IIf(itemEp.fTrasporto.presente, "True", "False"))
        ' Transport mirrors lighting, except that its surface is passed without rounding.
        If itemEp.fTrasporto.presente Then
            xnR.NewChild("Qp", ReplaceComma(itemEp.fTrasporto.Qpnren))
            xnR.NewChild("QT", ReplaceComma(itemEp.fTrasporto.Q))
            xnR.NewChild("Superficie", ReplaceComma(itemEp.fTrasporto.SUEp))
            xnR.NewChild("EP", ReplaceComma(itemEp.fTrasporto.Epnren))
            xnR.NewChild("EPren", ReplaceComma(itemEp.fTrasporto.Epren))
            xnR.NewChild("EPtot", ReplaceComma(itemEp.fTrasporto.Eptot))
        End If
        'EPgl + scala
        xn2.NewChild("EPgl", ReplaceComma(Epgl.Epnren))
        ' The global totals and Scala are written directly under xn2, after all six service
        ' sections, not inside any of them.
        xn2.NewChild("ApeConvenzionale", ReplaceComma(Epgl.EpApec))
        xn2.NewChild("EPglren", ReplaceComma(Epgl.Epren))
        xn2.NewChild("EPglTot", ReplaceComma(Epgl.Eptot))
        xnR = xn2.NewChild("Scala", "")
        ' Writes exactly ten attributes, index 0 to 9. ScalaStr and ScalaVal need at least ten
        ' entries each, and each ScalaStr entry becomes an attribute name, so it must be a valid
        ' XML name.
        For i = 0 To 9
            xnR.AddAttribute(Epgl.ScalaStr(i), ReplaceComma(Epgl.ScalaVal(i)))
        Next

    End Sub


    ''' <summary>
    ''' Builds the whole per-building result subtree and always returns True when it completes. Any
    ''' failure in the helpers propagates as an exception rather than as False.
    ''' </summary>
    Public Function CreaxmlRes11300() As Boolean
        Dim xn2 As Xml
        ' Each call creates a new Calcolo_11300 chain under xmlOUT, so calling this twice on the
        ' same document yields two sibling result trees.
        Dim xnedifici As Xml = xmlOUT.NewChild("Calcolo_11300", "").NewChild("Edifici").NewChild("Edificio")
        Dim x As Xml
        xnedifici.AddAttribute("id", DatiC.IDGenerali.Id)
        xnedifici.AddAttribute("guid", DatiC.IDGenerali.Guid)
        ' Children appear in the order they are added, so the sequence of these calls fixes the
        ' element order of Edificio in the output.
        xnedifici.AddChildTree(xmlZoneNonClimatizzate_IU)
        xnedifici.AddChildTree(xmlZoneNonClimatizzate)
        ScriviScambiTermici(xnedifici)
        ScriviDatiDimensionali(xnedifici)
        ' Durata_Stagione holds a Riscaldamento and a Raffrescamento child.
        xn2 = xnedifici.NewChild("Durata_Stagione", "")

        x = xn2.NewChild("Riscaldamento")
        Dim xn As Xml
        Dim ds As cStagione
        ds = DatiC.IStagione.dsH
        ' The heating node carries the computed season inside a nested Calcolo element. The DPR
        ' 412 season values sit directly on the Riscaldamento node itself.
        xn = x.NewChild("Calcolo")
        xn.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.1")
        ' Dates are written day/month, each padded to two digits: day 5, month 3 gives "05/03". No
        ' year is included.
        xn.NewChild("Data_Inizio", Format(ds.gOn, "00") & "/" & Format(ds.mOn, "00"))
        xn.NewChild("Data_Fine", Format(ds.gOff, "00") & "/" & Format(ds.mOff, "00"))
        xn.NewChild("Giorni_Attivazione", ds.ng)
        ' Setting ds to Nothing only drops this local reference. The season object stays in
        ' DatiC.IStagione and is read again for cooling below.
        ds = Nothing
        Dim dsp412 As cStagione
        ' Heating dates are emitted twice: once from the calculation and once from
        ' mHeatingP412.ds.
        dsp412 = mHeatingP412.ds
        x.NewChild("Origine_Dei_Dati", "Decreto Presidente Repubblica 412/1993")
        x.NewChild("Data_Inizio", Format(dsp412.gOn, "00") & "/" & Format(dsp412.mOn, "00"))
        x.NewChild("Data_Fine", Format(dsp412.gOff, "00") & "/" & Format(dsp412.mOff, "00"))
        x.NewChild("Giorni_Attivazione", dsp412.ng)
        dsp412 = Nothing
        ' Cooling has only the computed season, written straight on the Raffrescamento node
        ' without a Calcolo wrapper.
        ds = DatiC.IStagione.dsC
        x = xn2.NewChild("Raffrescamento", "")
        x.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.2")
        x.NewChild("Data_Inizio", Format(ds.gOn, "00") & "/" & Format(ds.mOn, "00"))
        x.NewChild("Data_Fine", Format(ds.gOff, "00") & "/" & Format(ds.mOff, "00"))
        x.NewChild("Giorni_Attivazione", ds.ng)
        ds = Nothing

        'acs
        ScriviRapportoFabbisogno(xnedifici)
        ScriviAcquaCaldaSaniataria(xnedifici, False)
        x = xnedifici.NewChild("Recupero_Da_Perdite_ACS", "")
        ' One Zona per entry of DatiC.ZoneT, in that collection's enumeration order, tagged with
        ' guid and id so readers can match zones across sections.
        For Each z In DatiC.ZoneT
            xn = x.NewChild("Zona")
            xn.AddAttribute("guid", z.Value.Guid)
            xn.AddAttribute("id", z.Value.Id)
            XMLSaveArray12N(xn, "Qwlrh", z.Value.FabbACS.tQwrhZ)
        Next
        ScriviEnergiaTermicaUtileEffettiva(xnedifici)
        ScriviFabbisognoTermico(xnedifici, False)
        x = xnedifici.NewChild("Energia_Elettrica")
        For Each z In DatiC.ZoneT
            xn = x.NewChild("Zona", "")
            xn.AddAttribute("guid", z.Value.Guid)
            xn.AddAttribute("id", z.Value.Id)
            ' Quote_Millesimali goes through ReplaceComma like the other numeric values.
            xn.AddAttribute("Quote_Millesimali", ReplaceComma(z.Value.QMXEL))
            xn.AddAttribute("Elettrico_On_Site", IIf(z.Value.Enel.fEnergiaElettricaOnSite, "True", "False"))
            CreaEnergiaElettrica(xn, z.Value.Enel)
        Next
        ' After the zones, a single Impianto node carries the building-level electricity data from
        ' DatiC.IEnel, identified by the building guid.
        xn = x.NewChild("Impianto", "")
        xn.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xn.AddAttribute("Elettrico_On_Site", IIf(DatiC.IEnel.fEnergiaElettricaOnSite, "True", "False"))
        CreaEnergiaElettrica(xn, DatiC.IEnel)

        x = xnedifici.NewChild("Fabbisogno_Energia_Primaria")
        For Each z In DatiC.ZoneT
            xn = x.NewChild("Zona", "")
            xn.AddAttribute("guid", z.Value.Guid)
            xn.AddAttribute("id", z.Value.Id)
            xn.AddAttribute("ApeConvenzionale", z.Value.ApeConvenzionale)
            ' Each zone's primary-energy block is built from its own FabbEp and Epgl records.
            CreaXMLEnergiaPrimaria(xn, z.Value.FabbEp, z.Value.Epgl)
        Next
        ' The building-level primary-energy node gets no guid or id attributes, unlike its
        ' electricity counterpart.
        xn = x.NewChild("Impianto", "")
        CreaXMLEnergiaPrimaria(xn, DatiC.IEp, DatiC.IEPgl)

        ' The global primary-energy summary and the EP tags are written last, after all per-zone
        ' and per-building blocks.
        ScriviEnergiaPrimariaGlobale(xnedifici)
        ScriviTagEP(xnedifici)
        Return True
    End Function

End Module
