' Writes the energy-need results held in DatiC into the Chilkat XML result tree. Under the element
' it receives, ScriviFabbisognoTermico builds Fabbisogno_Termico (hot water, heating, ventilation,
' cooling). It then adds sibling sections for on-site electricity, lighting, ventilation and
' transport needs, and a Quote_Millesimali section with per-use shares. Each section holds one
' Zona child per entry of DatiC.ZoneT, in the dictionary's enumeration order, and most close with
' an Impianto node for whole-building values. copiaACSinFabbisognoTermico must run first, because
' the hot-water thermal groups are attached to the Zona and Impianto nodes it leaves under
' Fabbisogno_Termico. CreaXmlEPgl separately writes the global indices and CO2 figures of an Epgl
' item under a given node.
Imports Chilkat
Imports IXDEZA.Epbh

Partial Module mCreaXMLRes

    ''' <summary>
    ''' Erif is not read here; it is only handed on to the thermal-group and cooling writers, so
    ''' every group in one call gets the same flag.
    ''' </summary>
    Private Sub ScriviFabbisognoTermico(xnE As Chilkat.Xml, Erif As Boolean)
        ' xnP has to be attached to xnE before copiaACSinFabbisognoTermico runs, because that
        ' routine finds the hot-water section through xnP's parent.
        Dim xnP = xnE.NewChild("Fabbisogno_Termico", Nothing)
        copiaACSinFabbisognoTermico(xnP)
        'Acqua
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            ' Zones with no hot-water generators get no thermal group at all.
            If coppiaZone.Value.FabbACS.gt.Gen.Count > 0 Then
                ' The guid search runs before Riscaldamento, Ventilazione and Raffrescamento are
                ' added, so the only Zona nodes below xnP are the ones from
                ' copiaACSinFabbisognoTermico. Moving this loop after those sections could match a
                ' heating or cooling Zona with the same guid. If no node is found, the zone is
                ' skipped without error.
                Dim xnItem = xnP.SearchForAttribute(xnP, "Zona", "guid", coppiaZone.Value.Guid)
                If xnItem IsNot Nothing Then CreaGruppoTermicoElementoAcs(xnItem, coppiaZone.Value.FabbACS, Erif)
            End If
        Next
        ' The pipe-separated path steps from the hot-water section down to its Impianto child, the
        ' building-level node made or carried over by copiaACSinFabbisognoTermico.
        Dim xnItem1 = xnP.FindChild("Acqua_Calda_Sanitaria|Impianto")
        If DatiC.IACS.gt.Gen.Count > 0 Then CreaGruppoTermicoElementoAcs(xnItem1, DatiC.IACS, Erif)

        'Riscaldamento
        xnItem1 = xnP.NewChild("Riscaldamento", "")
        ' xnItemZ and xs1item1 are reused as cursors by every section that follows; each NewChild
        ' call repoints them.
        Dim xnItemZ As Chilkat.Xml
        Dim xs1item1 As Chilkat.Xml
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            xnItemZ = xnItem1.NewChild("Zona", Nothing)
            xnItemZ.AddAttribute("guid", coppiaZone.Value.Guid)
            xnItemZ.AddAttribute("id", coppiaZone.Value.Id)
            xnItemZ.AddAttribute("Impianto_Autonomo", CStr(coppiaZone.Value.FabbRisc.Impianto_Autonomo))
            xnItemZ.AddAttribute("ApeConvenzionale", CStr(coppiaZone.Value.FabbRisc.ApeConvenzionale))
            ' CStr follows the current culture and can produce a decimal comma; ReplaceComma is
            ' applied to that text before it is stored.
            xnItemZ.AddAttribute("QM_XEl", ReplaceComma(CStr(coppiaZone.Value.QMXEL)))
            xs1item1 = xnItemZ.NewChild("Qh", "")
            ' There are twelve monthly values indexed 0 to 11, each stored as an attribute named
            ' by gMonthDesc(k). Math.Round with 0 digits uses banker's rounding by default, so 2.5
            ' becomes "2" and 3.5 becomes "4".
            For k = 0 To 11 : xs1item1.AddAttribute(gMonthDesc(k), ReplaceComma(CStr(Math.Round(coppiaZone.Value.ScambiH.QIdronico(k), 0)))) : Next
            xs1item1 = xnItemZ.NewChild("QhBIO", "")
            For k = 0 To 11 : xs1item1.AddAttribute(gMonthDesc(k), ReplaceComma(CStr(Math.Round(coppiaZone.Value.ScambiH.QBiomassa(k), 0)))) : Next
            xs1item1 = xnItemZ.NewChild("Qh1", "")
            For k = 0 To 11 : xs1item1.AddAttribute(gMonthDesc(k), ReplaceComma(CStr(Math.Round(coppiaZone.Value.ScambiH.Q1(k), 0)))) : Next
            ' The zone's heating thermal group is appended after its three monthly nodes, so those
            ' nodes come first in document order.
            CreaGruppoTermicoElementoRisc(xnItemZ, coppiaZone.Value.FabbRisc, Erif)
        Next
        ' The building-level node takes guid and id from IDGenerali rather than from any zone.
        xnItemZ = xnItem1.NewChild("Impianto", "")
        xnItemZ.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xnItemZ.AddAttribute("id", DatiC.IDGenerali.Id)
        xs1item1 = xnItemZ.NewChild("Qh", "")
        For k = 0 To 11 : xs1item1.AddAttribute(gMonthDesc(k), ReplaceComma(CStr(Math.Round(DatiC.IRisc.Qh(k), 0)))) : Next
        xs1item1 = xnItemZ.NewChild("QhBIO", "")
        ' QhBIO for the building comes from the ISTermiciH exchange data, while Qh and Qh1 come
        ' from IRisc.
        For k = 0 To 11 : xs1item1.AddAttribute(gMonthDesc(k), ReplaceComma(CStr(Math.Round(DatiC.ISTermiciH.QBiomassa(k), 0)))) : Next
        xs1item1 = xnItemZ.NewChild("Qh1", "")
        For k = 0 To 11 : xs1item1.AddAttribute(gMonthDesc(k), ReplaceComma(CStr(Math.Round(DatiC.IRisc.Qh1(k), 0)))) : Next
        CreaGruppoTermicoElementoRisc(xnItemZ, DatiC.IRisc, Erif)
        'Ventilazione
        xnItem1 = xnP.NewChild("Ventilazione", "")
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            xnItemZ = xnItem1.NewChild("Zona", "")
            xnItemZ.AddAttribute("guid", coppiaZone.Value.Guid)
            xnItemZ.AddAttribute("id", coppiaZone.Value.Id)
            xnItemZ.AddAttribute("Impianto_Autonomo_V", CStr(coppiaZone.Value.FabbVent.ImpiantoAutonomo))
            ' Unlike heating and cooling, ApeConvenzionale here is read from the zone itself, not
            ' from its ventilation need.
            xnItemZ.AddAttribute("ApeConvenzionale", CStr(coppiaZone.Value.ApeConvenzionale))
            xnItemZ.AddAttribute("Canali", CStr(coppiaZone.Value.FabbVent.Canali))
            CreaVentilazione(xnItemZ, coppiaZone.Value.FabbVent)
        Next
        ' The building-level ventilation node has Impianto_Autonomo_V and Canali but no
        ' ApeConvenzionale.
        xnItemZ = xnItem1.NewChild("Impianto", "")
        xnItemZ.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xnItemZ.AddAttribute("id", DatiC.IDGenerali.Id)
        xnItemZ.AddAttribute("Impianto_Autonomo_V", CStr(DatiC.IVent.ImpiantoAutonomo))
        xnItemZ.AddAttribute("Canali", CStr(DatiC.IVent.Canali))
        CreaVentilazione(xnItemZ, DatiC.IVent)
        'Raffrescamento
        xnItem1 = xnP.NewChild("Raffrescamento", "")
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            xnItemZ = xnItem1.NewChild("Zona", "")
            xnItemZ.AddAttribute("guid", coppiaZone.Value.Guid)
            xnItemZ.AddAttribute("id", coppiaZone.Value.Id)
            xnItemZ.AddAttribute("Impianto_Autonomo", CStr(coppiaZone.Value.FabbRaff.Impianto_Autonomo))
            xnItemZ.AddAttribute("ApeConvenzionale", CStr(coppiaZone.Value.FabbRaff.ApeConvenzionale))
            xnItemZ.AddAttribute("QM_XEl", ReplaceComma(CStr(coppiaZone.Value.QMXEL)))
            ' Prs is the zone's own cooling-presence flag from its EP calculation. The building
            ' node below always passes True instead.
            Dim Prs = coppiaZone.Value.EPcalc.fRaffrescamento.presente
            CreaFabbRaffrescamento(xnItemZ, coppiaZone.Value.FabbRaff, Prs, Erif)
        Next

        xnItemZ = xnItem1.NewChild("Impianto", "")
        xnItemZ.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xnItemZ.AddAttribute("id", DatiC.IDGenerali.Id)
        CreaFabbRaffrescamento(xnItemZ, DatiC.IRaff, True, Erif)


        'Energia elettrica onsite
        Dim xsub = xnE.NewChild("Energia_Elettrica_OnSite", Nothing)
        Dim xsub1 As Chilkat.Xml
        ' Suddivisione goes on the section element itself, not on each Zona.
        xsub.AddAttribute("Suddivisione", CStr(DatiC.IEnel.suddivisionePer))
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            xsub1 = xsub.NewChild("Zona", "")
            xsub1.AddAttribute("guid", coppiaZone.Value.Guid)
            xsub1.AddAttribute("id", coppiaZone.Value.Id)
            ' The zone's QMXEL value is written under the name Quote_Millesimali in this section.
            xsub1.AddAttribute("Quote_Millesimali", ReplaceComma(CStr(coppiaZone.Value.QMXEL)))
            XMLSaveArray12N(xsub1, "Eelpvout", coppiaZone.Value.Enel.QelPv)
            XMLSaveArray12N(xsub1, "Eelcgout", coppiaZone.Value.Enel.Qelcg)
            XMLSaveArray12N(xsub1, "Eelcgout_ren", coppiaZone.Value.Enel.Qelcgren)
        Next
        ' Unlike the other sections, this Impianto node gets no guid or id attribute.
        xsub1 = xsub.NewChild("Impianto", "")
        XMLSaveArray12N(xsub1, "Eelpvout", DatiC.IEnel.QelPv)
        XMLSaveArray12N(xsub1, "Eelcgout", DatiC.IEnel.Qelcg)
        XMLSaveArray12N(xsub1, "Eelcgout_ren", DatiC.IEnel.Qelcgren)

        'FabbisognoIlluminazione
        xsub = xnE.NewChild("Fabbisogno_Illuminazione", Nothing)
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            xsub1 = xsub.NewChild("Zona", "")
            xsub1.AddAttribute("guid", coppiaZone.Value.Guid)
            XMLSaveArray12N(xsub1, "El", coppiaZone.Value.Fill.Qill)
        Next

        ' Lighting in non-conditioned zones is kept as its own node, between the zones and the
        ' building total.
        xsub1 = xsub.NewChild("Zone_Non_Climatizzate", "")
        XMLSaveArray12N(xsub1, "El", DatiC.IIllZNC.Qill)
        xsub1 = xsub.NewChild("Impianto", "")
        XMLSaveArray12N(xsub1, "El", DatiC.IIll.Qill)

        'FabbisognoVentilazione
        xsub = xnE.NewChild("Fabbisogno_Ventilazione", Nothing)
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            xsub1 = xsub.NewChild("Zona", "")
            xsub1.AddAttribute("guid", coppiaZone.Value.Guid)
            XMLSaveArray12N(xsub1, "Ev", coppiaZone.Value.FabbVent.EVi)
        Next
        xsub1 = xsub.NewChild("Impianto", "")
        ' Here the zone nodes carry only guid, while the building node again takes its guid from
        ' IDGenerali.
        xsub1.AddAttribute("guid", DatiC.IDGenerali.Guid)
        XMLSaveArray12N(xsub1, "Ev", DatiC.IVent.EVi)

        'FabbisognoTrasporto
        xsub = xnE.NewChild("Fabbisogno_Trasporto", Nothing)
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            xsub1 = xsub.NewChild("Zona", "")
            xsub1.AddAttribute("guid", coppiaZone.Value.Guid)
            xsub1.AddAttribute("id", coppiaZone.Value.Id)
            ' Transport needs are written as four monthly series per zone, EA, EH, EM and ES, and
            ' the same four are written for the building below.
            XMLSaveArray12N(xsub1, "EA", coppiaZone.Value.FTrasp.EA)
            XMLSaveArray12N(xsub1, "EH", coppiaZone.Value.FTrasp.EH)
            XMLSaveArray12N(xsub1, "EM", coppiaZone.Value.FTrasp.EM)
            XMLSaveArray12N(xsub1, "ES", coppiaZone.Value.FTrasp.ES)
        Next
        xsub1 = xsub.NewChild("Impianto", "")
        xsub1.AddAttribute("guid", DatiC.IDGenerali.Guid)
        XMLSaveArray12N(xsub1, "EA", DatiC.ITrasp.EA)
        XMLSaveArray12N(xsub1, "EH", DatiC.ITrasp.EH)
        XMLSaveArray12N(xsub1, "EM", DatiC.ITrasp.EM)
        XMLSaveArray12N(xsub1, "ES", DatiC.ITrasp.ES)

        '--------------------------------------------------------------------
        'Quote_Millesimali
        xsub = xnE.NewChild("Quote_Millesimali", Nothing)
        'QS
        xsub1 = xsub.NewChild("Acqua_Calda_Sanitaria", "")
        ' In every Quote_Millesimali block, the id attribute holds the zone's Guid, not its Id. A
        ' reader must match it against guid values from the other sections.
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xsub2 = xsub1.NewChild("Zona", "")
            xsub2.AddAttribute("id", coppiaZone.Value.Guid)
            xsub2.AddAttribute("Impianto_Autonomo", CStr(coppiaZone.Value.FabbACS.Impianto_Autonomo))
            ' The attribute values go through CStr only. The QM, QM_Calc and QM_Calc_XEl child
            ' texts also go through ReplaceComma, so under a comma-decimal culture the two formats
            ' differ.
            xsub2.AddAttribute("Quota_Millesimale", CStr(coppiaZone.Value.FabbACS.QMill.QMInserita))
            xsub2.AddAttribute("QM_XEl", CStr(coppiaZone.Value.QMXEL))
            xsub2.NewChild("QM", ReplaceComma(CStr(coppiaZone.Value.FabbACS.QMill.QM)))
            xsub2.NewChild("QM_Calc", ReplaceComma(CStr(coppiaZone.Value.FabbACS.QMill.QMCalc)))
            xsub2.NewChild("QM_Calc_XEl", ReplaceComma(CStr(coppiaZone.Value.FabbACS.QMill.QMEl)))
        Next
        'QV
        xsub1 = xsub.NewChild("Ventilazione", "")
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xsub2 = xsub1.NewChild("Zona", "")
            xsub2.AddAttribute("id", coppiaZone.Value.Guid)
            ' Ventilation shares carry Impianto_Autonomo but no QM_XEl attribute.
            xsub2.AddAttribute("Impianto_Autonomo", CStr(coppiaZone.Value.FabbVent.ImpiantoAutonomo))
            xsub2.AddAttribute("Quota_Millesimale", CStr(coppiaZone.Value.FabbVent.QMill.QMInserita))
            xsub2.NewChild("QM", ReplaceComma(CStr(coppiaZone.Value.FabbVent.QMill.QM)))
            xsub2.NewChild("QM_Calc", ReplaceComma(CStr(coppiaZone.Value.FabbVent.QMill.QMCalc)))
            xsub2.NewChild("QM_Calc_XEl", ReplaceComma(CStr(coppiaZone.Value.FabbVent.QMill.QMEl)))
        Next
        'QL
        xsub1 = xsub.NewChild("Illuminazione", "")
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xsub2 = xsub1.NewChild("Zona", "")
            xsub2.AddAttribute("id", coppiaZone.Value.Guid)
            ' Lighting and transport shares carry neither Impianto_Autonomo nor QM_XEl.
            xsub2.AddAttribute("Quota_Millesimale", CStr(coppiaZone.Value.Fill.QMill.QMInserita))
            xsub2.NewChild("QM", ReplaceComma(CStr(coppiaZone.Value.Fill.QMill.QM)))
            xsub2.NewChild("QM_Calc", ReplaceComma(CStr(coppiaZone.Value.Fill.QMill.QMCalc)))
            xsub2.NewChild("QM_Calc_XEl", ReplaceComma(CStr(coppiaZone.Value.Fill.QMill.QMEl)))
        Next
        'QC
        xsub1 = xsub.NewChild("Raffrescamento", "")
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xsub2 = xsub1.NewChild("Zona", "")
            xsub2.AddAttribute("id", coppiaZone.Value.Guid)
            xsub2.AddAttribute("Impianto_Autonomo", CStr(coppiaZone.Value.FabbRaff.Impianto_Autonomo))
            xsub2.AddAttribute("Quota_Millesimale", CStr(coppiaZone.Value.FabbRaff.QMill.QMInserita))
            xsub2.AddAttribute("QM_XEl", CStr(coppiaZone.Value.QMXEL))
            xsub2.NewChild("QM", ReplaceComma(CStr(coppiaZone.Value.FabbRaff.QMill.QM)))
            xsub2.NewChild("QM_Calc", ReplaceComma(CStr(coppiaZone.Value.FabbRaff.QMill.QMCalc)))
            xsub2.NewChild("QM_Calc_XEl", ReplaceComma(CStr(coppiaZone.Value.FabbRaff.QMill.QMEl)))
        Next
        'QH
        xsub1 = xsub.NewChild("Riscaldamento", "")
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xsub2 = xsub1.NewChild("Zona", "")
            xsub2.AddAttribute("id", coppiaZone.Value.Guid)
            xsub2.AddAttribute("Impianto_Autonomo", CStr(coppiaZone.Value.FabbRisc.Impianto_Autonomo))
            xsub2.AddAttribute("Quota_Millesimale", CStr(coppiaZone.Value.FabbRisc.QMill.QMInserita))
            xsub2.AddAttribute("QM_XEl", CStr(coppiaZone.Value.QMXEL))
            xsub2.NewChild("QM", ReplaceComma(CStr(coppiaZone.Value.FabbRisc.QMill.QM)))
            xsub2.NewChild("QM_Calc", ReplaceComma(CStr(coppiaZone.Value.FabbRisc.QMill.QMCalc)))
            xsub2.NewChild("QM_Calc_XEl", ReplaceComma(CStr(coppiaZone.Value.FabbRisc.QMill.QMEl)))
        Next
        'QT
        xsub1 = xsub.NewChild("Trasporto", "")
        For Each coppiaZone As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xsub2 = xsub1.NewChild("Zona", "")
            xsub2.AddAttribute("id", coppiaZone.Value.Guid)
            xsub2.AddAttribute("Quota_Millesimale", CStr(coppiaZone.Value.FTrasp.QMill.QMInserita))
            xsub2.NewChild("QM", ReplaceComma(CStr(coppiaZone.Value.FTrasp.QMill.QM)))
            xsub2.NewChild("QM_Calc", ReplaceComma(CStr(coppiaZone.Value.FTrasp.QMill.QMCalc)))
            xsub2.NewChild("QM_Calc_XEl", ReplaceComma(CStr(coppiaZone.Value.FTrasp.QMill.QMEl)))
        Next
    End Sub

    ''' <summary>
    ''' Each figure is written as element text, after CStr and ReplaceComma; nothing is computed
    ''' here.
    ''' </summary>
    Private Sub CreaXmlEPgl(xn4 As Chilkat.Xml, item As Epgl)
        ' The six end-use CO2 values are first grouped under CO2eq_TOT in the order H, C, W, L, V,
        ' T.
        Dim node0 = xn4.NewChild("CO2eq_TOT", "")
        node0.NewChild("CO2eq_H", ReplaceComma(CStr(item.CO2eqH)))
        node0.NewChild("CO2eq_C", ReplaceComma(CStr(item.CO2eqC)))
        node0.NewChild("CO2eq_W", ReplaceComma(CStr(item.CO2eqW)))
        node0.NewChild("CO2eq_L", ReplaceComma(CStr(item.CO2eqL)))
        node0.NewChild("CO2eq_V", ReplaceComma(CStr(item.CO2eqV)))
        node0.NewChild("CO2eq_T", ReplaceComma(CStr(item.CO2eqT)))

        ' EPgl takes the non-renewable index Epnren, EPglren takes Epren, and EPglTot takes Eptot.
        xn4.NewChild("EPgl", ReplaceComma(CStr(item.Epnren)))
        xn4.NewChild("EPglren", ReplaceComma(CStr(item.Epren)))
        xn4.NewChild("EPglTot", ReplaceComma(CStr(item.Eptot)))
        xn4.NewChild("CO2eq", ReplaceComma(CStr(item.CO2eq)))
        xn4.NewChild("QR", ReplaceComma(CStr(item.QR)))

        ' Consuntivo_Energia holds the CE_-prefixed energy-balance figures of the item.
        node0 = xn4.NewChild("Consuntivo_Energia", "")
        node0.NewChild("QPdel", ReplaceComma(CStr(item.CE_QPdel)))
        node0.NewChild("EPglren", ReplaceComma(CStr(item.CE_EPglren)))
        node0.NewChild("Eelpvexp", ReplaceComma(CStr(item.CE_Eelpvexp)))
        node0.NewChild("Qren", ReplaceComma(CStr(item.CE_Qren)))
        node0.NewChild("Qelren", ReplaceComma(CStr(item.CE_Qelren)))
        node0.NewChild("EPglTot", ReplaceComma(CStr(item.CE_EPglTot)))
        node0.NewChild("Eelpvout", ReplaceComma(CStr(item.CE_Eelpvout)))
        node0.NewChild("Eelpvexp", ReplaceComma(CStr(item.CE_Eelpvexp)))

        ' The same six CO2 values are also written as direct children of xn4, here in the order H,
        ' W, C, L, V, T.
        xn4.NewChild("CO2eq_H", ReplaceComma(CStr(item.CO2eqH)))
        xn4.NewChild("CO2eq_W", ReplaceComma(CStr(item.CO2eqW)))
        xn4.NewChild("CO2eq_C", ReplaceComma(CStr(item.CO2eqC)))
        xn4.NewChild("CO2eq_L", ReplaceComma(CStr(item.CO2eqL)))
        xn4.NewChild("CO2eq_V", ReplaceComma(CStr(item.CO2eqV)))
        xn4.NewChild("CO2eq_T", ReplaceComma(CStr(item.CO2eqT)))
    End Sub

    ''' <summary>
    ''' Puts under Fabbisogno_Termico (xnP) a copy of the Acqua_Calda_Sanitaria section that
    ''' ScriviAcquaCaldaSaniataria already wrote beside it (same parent): its Zona nodes, with each
    ''' zone's hot-water needs and losses, and Impianto, to which the thermal group is added later.
    ''' Without that section only the Zona and Impianto nodes are made, with their attributes.
    ''' </summary>
    Private Sub copiaACSinFabbisognoTermico(ByVal xnP As Chilkat.Xml)
        ' xnAcs stays Nothing unless a suitable sibling section is found, and that choice decides
        ' between the carry-over branch and the fallback branch.
        Dim xnAcs As Chilkat.Xml = Nothing
        ' GetParent returns Nothing when xnP is the root, and the code then goes straight to the
        ' fallback.
        Dim xnE As Chilkat.Xml = xnP.GetParent()
        If xnE IsNot Nothing Then
            Dim xn As Chilkat.Xml = xnE.FirstChild()
            Do Until xn Is Nothing
                ' Only an Acqua_Calda_Sanitaria sibling that already has an Impianto child
                ' qualifies. The scan runs to the last sibling and keeps overwriting xnAcs, so
                ' with two qualifying siblings the second one is used. xnP itself is one of the
                ' siblings but never matches, because its tag differs.
                If xn.Tag = "Acqua_Calda_Sanitaria" AndAlso xn.FindChild("Impianto") IsNot Nothing Then xnAcs = xn
                xn = xn.NextSibling()
            Loop
        End If

        If xnAcs IsNot Nothing Then
            ' Exit Sub keeps the fallback nodes below from being added on top of what XMLCopyTree
            ' placed under xnP.
            XMLCopyTree(xnAcs, xnP)
            Exit Sub
        End If

        ' In the fallback, the Zona nodes carry guid, id and Impianto_Autonomo, in ZoneT order.
        ' This keeps the later guid search in ScriviFabbisognoTermico able to find them.
        Dim xnNuovo As Chilkat.Xml = xnP.NewChild("Acqua_Calda_Sanitaria", "")
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            Dim xnZ As Chilkat.Xml = xnNuovo.NewChild("Zona", Nothing)
            xnZ.AddAttribute("guid", zona.Value.Guid)
            xnZ.AddAttribute("id", zona.Value.Id)
            xnZ.AddAttribute("Impianto_Autonomo", CStr(zona.Value.FabbACS.Impianto_Autonomo))
        Next
        ' The fallback Impianto node is what the "Acqua_Calda_Sanitaria|Impianto" path lookup in
        ' ScriviFabbisognoTermico resolves to.
        Dim xnI As Chilkat.Xml = xnNuovo.NewChild("Impianto", Nothing)
        xnI.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xnI.AddAttribute("id", DatiC.IDGenerali.Id)
    End Sub

End Module
