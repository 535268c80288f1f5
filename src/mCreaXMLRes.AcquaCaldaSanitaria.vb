' Builds three sections of a results XML document with Chilkat.Xml; each section is called with a
' parent node and appends one named child to it. Every section walks the zones in DatiC.ZoneT and
' writes one Zona element per entry. Each monthly series becomes twelve attributes on a child
' element, named by gMonthDesc(0) through gMonthDesc(11). The first two sections then add an
' Impianto element with the same layout, filled from the building-wide data in DatiC. DatiC and
' gMonthDesc must be populated before any of these subs runs, since the subs only read them.
Option Strict Off
Option Explicit On

Imports Chilkat

Partial Module mCreaXMLRes

    ''' <summary>
    ''' Appends Rapporto_Fabbisogno under xnE. Each zone gets the flags from FabbRisc and FabbACS,
    ''' then monthly Qh, Qw, PH and PW from RappFabb. An Impianto element follows with the same four
    ''' series taken from DatiC.IRappFabb. Qh and Qw are rounded to whole units and PH and PW to
    ''' five decimals. Math.Round uses the default to-even rule on exact halves, so 2.5 is written
    ''' as 2 and 3.5 as 4.
    ''' </summary>
    Private Sub ScriviRapportoFabbisogno(ByVal xnE As Chilkat.Xml)

        Dim xnE1 As Chilkat.Xml = xnE.NewChild("Rapporto_Fabbisogno", "")
        Dim xnE2 As Chilkat.Xml

        ' ZoneT is enumerated as key/value pairs and only Value is read, so zones appear in the
        ' XML in the collection's enumeration order.
        For Each Zona In DatiC.ZoneT
            ' NewChild returns the new node, kept in xnE2 so that the attributes and monthly
            ' children below attach to this zone rather than to the section root.
            xnE2 = xnE1.NewChild("Zona", Nothing)
            xnE2.AddAttribute("guid", Zona.Value.Guid)
            xnE2.AddAttribute("id", Zona.Value.Id)
            xnE2.AddAttribute("Impianto_Autonomo_H", CStr(Zona.Value.FabbRisc.Impianto_Autonomo))
            xnE2.AddAttribute("Impianto_Autonomo_W", CStr(Zona.Value.FabbACS.Impianto_Autonomo))

            ' Each series uses index i as the month, so the arrays need at least twelve entries or
            ' the read throws.
            Dim xnE3 As Chilkat.Xml = xnE2.NewChild("Qh", Nothing)
            For i = 0 To 11
                ' The rounded Double is converted to Decimal before formatting, and Decimal text
                ' never uses exponent notation, so a value like 0.00001 stays positional instead
                ' of becoming 1E-05.
                xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.RappFabb.Qh(i), 0))))
            Next
            xnE3 = xnE2.NewChild("Qw", Nothing)
            For i = 0 To 11
                xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.RappFabb.Qw(i), 0))))
            Next
            xnE3 = xnE2.NewChild("PH", Nothing)
            For i = 0 To 11
                xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.RappFabb.Ph(i), 5))))
            Next
            xnE3 = xnE2.NewChild("PW", Nothing)
            For i = 0 To 11
                xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.RappFabb.Pw(i), 5))))
            Next
        Next

        'Impianto
        xnE2 = xnE1.NewChild("Impianto", Nothing)
        ' xnE2 now points at a new child of the section root rather than at the last zone, and its
        ' identity comes from DatiC.IDGenerali instead of a zone.
        xnE2.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xnE2.AddAttribute("id", DatiC.IDGenerali.Id)

        ' Same four series and the same rounding as each zone, but read from DatiC.IRappFabb.
        Dim xnE4 As Chilkat.Xml = xnE2.NewChild("Qh", Nothing)
        For i = 0 To 11
            xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IRappFabb.Qh(i), 0))))
        Next
        xnE4 = xnE2.NewChild("Qw", Nothing)
        For i = 0 To 11
            xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IRappFabb.Qw(i), 0))))
        Next
        xnE4 = xnE2.NewChild("PH", Nothing)
        For i = 0 To 11
            xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IRappFabb.Ph(i), 5))))
        Next
        xnE4 = xnE2.NewChild("PW", Nothing)
        For i = 0 To 11
            xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IRappFabb.Pw(i), 5))))
        Next
    End Sub

    ''' <summary>
    ''' Appends Acqua_Calda_Sanitaria. Each zone gets identity and flag attributes, Vw as element
    ''' text, monthly Qhw and Qhw1, then a loss breakdown whose shape depends on Erif, and finally
    ''' Qgnout; Impianto repeats this from DatiC.IACS. When Erif is True, only QlW and Etaw are
    ''' written, filled from QlWer and Etaer. When it is False, those arrays appear under their own
    ''' names, alongside the d, s and pp series. A reader must therefore expect different element
    ''' names for the same data depending on the flag.
    ''' </summary>
    Private Sub ScriviAcquaCaldaSaniataria(ByVal xnE As Chilkat.Xml, ByVal Erif As Boolean)

        Dim xnE1 As Chilkat.Xml = xnE.NewChild("Acqua_Calda_Sanitaria", "")
        Dim xnE2 As Chilkat.Xml

        For Each Zona In DatiC.ZoneT
            xnE2 = xnE1.NewChild("Zona", Nothing)
            xnE2.AddAttribute("guid", Zona.Value.Guid)
            xnE2.AddAttribute("id", Zona.Value.Id)
            xnE2.AddAttribute("ApeConvenzionale", CStr(Zona.Value.ApeConvenzionale))
            ' QMXEL is written through CStr without rounding, so its full Double text reaches the
            ' attribute.
            xnE2.AddAttribute("QM_XEl", ReplaceComma(CStr(Zona.Value.QMXEL)))
            xnE2.AddAttribute("Impianto_Autonomo", CStr(Zona.Value.FabbACS.Impianto_Autonomo))
            ' Vw is stored as element text rather than as attributes, rounded to four decimals,
            ' and formatted through CStr of a Double rather than a Decimal.
            xnE2.NewChild("Vw", ReplaceComma(CStr(Math.Round(Zona.Value.FabbACS.ZVw, 4))))
            Dim xnE3 As Chilkat.Xml = xnE2.NewChild("Qhw", Nothing)
            For i = 0 To 11
                xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.QhW(i), 0))))
            Next
            xnE3 = xnE2.NewChild("Qhw1", Nothing)
            For i = 0 To 11
                xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.QhW1(i), 0))))
            Next

            ' Erif only chooses element names and how many series appear; the values behind QlW
            ' and Etaw are the same arrays the other branch writes as QlWer and Etaer.
            If Erif Then

                xnE3 = xnE2.NewChild("QlW", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round((Zona.Value.FabbACS.QlWer(i)), 0))))
                Next
                xnE3 = xnE2.NewChild("Etaw", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Etaer(i), 5))))
                Next
            Else
                xnE3 = xnE2.NewChild("QlWer", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round((Zona.Value.FabbACS.QlWer(i)), 0))))
                Next
                xnE3 = xnE2.NewChild("Etaer", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Etaer(i), 5))))
                Next
                ' The remaining series are emitted only when Erif is False: the d group (QlWd,
                ' QrhWd, EtaD, Qauxd, Qauxdlrh) first, then the s group, then the pp group.
                xnE3 = xnE2.NewChild("QlWd", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round((Zona.Value.FabbACS.QlWd(i)), 0))))
                Next

                xnE3 = xnE2.NewChild("QrhWd", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.QrhWd(i), 0))))
                Next

                ' Eta series keep five decimals in zones, while the Impianto element below uses
                ' four.
                xnE3 = xnE2.NewChild("EtaD", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.ETaD(i), 5))))
                Next

                xnE3 = xnE2.NewChild("Qauxd", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qauxd(i), 0))))
                Next

                xnE3 = xnE2.NewChild("Qauxdlrh", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qauxdlrh(i), 0))))
                Next


                xnE3 = xnE2.NewChild("QlWs", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qlws(i), 0))))
                Next

                xnE3 = xnE2.NewChild("QrhWs", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qrhws(i), 0))))
                Next

                xnE3 = xnE2.NewChild("Etas", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.EtaS(i), 5))))
                Next

                xnE3 = xnE2.NewChild("Qldpp", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qldpp(i), 0))))
                Next

                xnE3 = xnE2.NewChild("Qrhdpp", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qrhdpp(i), 0))))
                Next

                xnE3 = xnE2.NewChild("Qauxdpp", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qauxdpp(i), 0))))
                Next

                xnE3 = xnE2.NewChild("Qauxdlrhpp", Nothing)
                For i = 0 To 11
                    xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qauxdlrhpp(i), 0))))
                Next
            End If

            ' Qgnout is written after the branch in both cases, so it is always the last child of
            ' a zone.
            xnE3 = xnE2.NewChild("Qgnout", Nothing)
            For i = 0 To 11
                xnE3.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(Zona.Value.FabbACS.Qgnout(i), 0))))
            Next
        Next

        'Impianto
        xnE2 = xnE1.NewChild("Impianto", Nothing)
        xnE2.AddAttribute("guid", DatiC.IDGenerali.Guid)
        xnE2.AddAttribute("id", DatiC.IDGenerali.Id)
        ' Unlike the zone Vw, this value is not rounded before CStr, so it can carry all of the
        ' Double's digits.
        xnE2.NewChild("Vw", ReplaceComma(CStr(DatiC.IACS.ZVw)))
        ' The plant element writes Qhw1 before Qhw, the reverse of the zone order, so a reader
        ' that walks children by position instead of by name sees them swapped.
        Dim xnE4 As Chilkat.Xml = xnE2.NewChild("Qhw1", Nothing)
        For i = 0 To 11
            xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.QhW1(i), 0))))
        Next
        xnE4 = xnE2.NewChild("Qhw", Nothing)
        For i = 0 To 11
            xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.QhW(i), 0))))
        Next
        If Erif Then

            xnE4 = xnE2.NewChild("QlW", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.QlWer(i), 0))))
            Next
            xnE4 = xnE2.NewChild("Etaw", Nothing)
            For i = 0 To 11
                ' Plant Eta series are rounded to four decimals, one fewer than the zones:
                ' 0.876543 becomes 0.8765 here but 0.87654 in a zone.
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Etaer(i), 4))))
            Next
        Else
            xnE4 = xnE2.NewChild("QlWer", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.QlWer(i), 0))))
            Next
            xnE4 = xnE2.NewChild("Etaer", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Etaer(i), 4))))
            Next
            xnE4 = xnE2.NewChild("QlWd", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.QlWd(i), 0))))
            Next
            xnE4 = xnE2.NewChild("QrhWd", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.QrhWd(i), 0))))
            Next
            xnE4 = xnE2.NewChild("EtaD", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.ETaD(i), 4))))
            Next

            xnE4 = xnE2.NewChild("Qauxd", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qauxd(i), 0))))
            Next

            xnE4 = xnE2.NewChild("Qauxdlrh", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qauxdlrh(i), 0))))
            Next


            xnE4 = xnE2.NewChild("QlWs", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qlws(i), 0))))
            Next
            xnE4 = xnE2.NewChild("QrhWs", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qrhws(i), 0))))
            Next
            xnE4 = xnE2.NewChild("Etas", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.EtaS(i), 4))))
            Next

            xnE4 = xnE2.NewChild("Qldpp", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qldpp(i), 0))))
            Next

            xnE4 = xnE2.NewChild("Qrhdpp", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qrhdpp(i), 0))))
            Next

            xnE4 = xnE2.NewChild("Qauxdpp", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qauxdpp(i), 0))))
            Next

            xnE4 = xnE2.NewChild("Qauxdlrhpp", Nothing)
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qauxdlrhpp(i), 0))))
            Next
        End If

        ' As in the zones, Qgnout follows the Erif branch and closes the plant element.
        xnE4 = xnE2.NewChild("Qgnout", Nothing)
        For i = 0 To 11
            xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(DatiC.IACS.Qgnout(i), 0))))
        Next
        
    End Sub

    ''' <summary>
    ''' Appends Energia_Termica_Utile_Effettiva. Each zone gets a Riscaldamento block built from
    ''' ScambiH plus FabbACS.tQwrhZ, and a Raffrescamento block built from ScambiC. This section
    ''' writes no Impianto element, and zones carry only guid, not id. Values go through CStr of the
    ''' rounded Double rather than CDec, so their text follows Double formatting.
    ''' </summary>
    Private Sub ScriviEnergiaTermicaUtileEffettiva(ByVal xnE As Chilkat.Xml)

        Dim xnE1 As Chilkat.Xml = xnE.NewChild("Energia_Termica_Utile_Effettiva", Nothing)
        Dim xnE2 As Chilkat.Xml
        Dim xnE3 As Chilkat.Xml
        Dim xnE4 As Chilkat.Xml

        For Each Zona In DatiC.ZoneT
            xnE2 = xnE1.NewChild("Zona", Nothing)
            xnE2.AddAttribute("guid", Zona.Value.Guid)

            'Riscaldamento
            xnE3 = xnE2.NewChild("Riscaldamento", "")
            xnE3.AddAttribute("Impianto_Autonomo", CStr(Zona.Value.FabbRisc.Impianto_Autonomo))
            ' Qh comes from ScambiH.Q, while Q1h below comes from ScambiH.Q1.
            xnE4 = xnE3.NewChild("Qh", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiH.Q(i), 0))))
            Next
            xnE4 = xnE3.NewChild("Qh_eff", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiH.Qeff(i), 0))))
            Next

            ' Qwlrh is the only heating series not read from ScambiH; it comes from the zone's
            ' FabbACS data.
            xnE4 = xnE3.NewChild("Qwlrh", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.FabbACS.tQwrhZ(i), 0))))
            Next
            xnE4 = xnE3.NewChild("Q1h", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiH.Q1(i), 0))))
            Next
            xnE4 = xnE3.NewChild("Q1h_eff", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiH.Q1eff(i), 0))))
            Next
            ' The two totals are element text written without rounding, so they can differ from a
            ' sum of the rounded monthly figures. For example, two months of 1.4 print as 1 and 1,
            ' while a total of 2.8 prints in full.
            xnE3.NewChild("TOTALE_QH", ReplaceComma(CStr(Zona.Value.ScambiH.QTot)))
            xnE3.NewChild("TOTALE_QH_EFF", ReplaceComma(CStr(Zona.Value.ScambiH.QTot_eff)))

            xnE4 = xnE3.NewChild("Qh_idronico", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiH.QIdronico(i), 0))))
            Next

            xnE4 = xnE3.NewChild("Qh_aeraulico", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiH.QAeraulico(i), 0))))
            Next

            'Raffrescamento
            xnE3 = xnE2.NewChild("Raffrescamento", "")
            ' The cooling flag is read from FabbRaff, while the heating block above uses FabbRisc.
            xnE3.AddAttribute("Impianto_Autonomo", CStr(Zona.Value.FabbRaff.Impianto_Autonomo))
            ' Cooling Qc is read from ScambiC.Q1, not ScambiC.Q, and this block writes no Q1 or
            ' total elements.
            xnE4 = xnE3.NewChild("Qc", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiC.Q1(i), 0))))

            Next
            xnE4 = xnE3.NewChild("Qc_Eff", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiC.Q1eff(i), 0))))
            Next

            xnE4 = xnE3.NewChild("Qc_idronico", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiC.QIdronico(i), 0))))
            Next
            xnE4 = xnE3.NewChild("Qc_aeraulico", "")
            For i = 0 To 11
                xnE4.AddAttribute(gMonthDesc(i), ReplaceComma(CStr(Math.Round(Zona.Value.ScambiC.QAeraulico(i), 0))))
            Next

        Next
    End Sub
End Module
