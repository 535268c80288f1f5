Imports Ionic.Zip
Imports IXDEZA.common

Partial Module mCreaXMLRes

  ''' <summary>
  ''' Writes a Scambi_Termici node under xnE with one Zona per zone in DatiC.ZoneT. Each zone holds
  ''' per-element solar gains, the shared Cm/Af/Aw coefficients, then a Riscaldamento and a
  ''' Raffrescamento subtree. Every monthly series is written as twelve attributes named by
  ''' gMonthDesc, so each array read here needs at least twelve entries.
  ''' </summary>
  Private Sub ScriviScambiTermici(ByVal xnE As Chilkat.Xml)
    ' xnide holds whichever direct child of the current Zona is being filled: Apporti_Solari, then
    ' Cm, Af and Aw, then the zone-level Riscaldamento and Raffrescamento. It is reassigned
    ' several times per zone and never points back at an earlier node.
    Dim xnide As Chilkat.Xml
    Dim xn As Chilkat.Xml
    Dim xnZone As Chilkat.Xml
    ' xnEl is the current Elemento inside Apporti_Solari. The element-level heating and cooling
    ' subtrees are created under it, not under the zone.
    Dim xnEl As Chilkat.Xml
    ' xnV is the current Zona node. Every zone-level child is appended to it in the order written
    ' below, so the order of these calls is the order of elements in the output.
    Dim xnV As Chilkat.Xml
    ' xnVet is the container for one twelve-month series. Each series gets a fresh node, and the
    ' loop that follows fills it with one attribute per month.
    Dim xnVet As Chilkat.Xml



    ' Chilkat attaches each node to its parent as it is created. If a later step throws, the zones
    ' already built stay in the tree under xnE.
    xn = xnE.NewChild("Scambi_Termici", "")
    xnZone = xn.NewChild("Zone", "")
    ' Zones are written in the order ZoneT.Values yields them. An empty ZoneT leaves an empty Zone
    ' container under Scambi_Termici.
    For Each zona As Fzone In DatiC.ZoneT.Values
      xnV = xnZone.NewChild("Zona", "")
      ' guid, id and ApeConvenzionale go straight to AddAttribute without ReplaceComma, unlike the
      ' numeric values further down.
      xnV.AddAttribute("guid", zona.Guid)
      xnV.AddAttribute("id", zona.Id)
      xnV.AddAttribute("ApeConvenzionale", zona.ApeConvenzionale)
      ' This node is always created, so a zone with no entries in ASol_EL yields an empty
      ' Apporti_Solari.
      xnide = xnV.NewChild("Apporti_Solari", Nothing)
      For Each elemeG As ApportiSolariE In zona.ASol_EL.Values
        xnEl = xnide.NewChild("Elemento", "")
        xnEl.AddAttribute("guid", elemeG.guid)
        xnEl.AddAttribute("id", elemeG.id)
        ' Fhor, Fov, Ffin and Fsob are copied unrounded. Index 0 to 11 of each array becomes the
        ' attribute named by gMonthDesc at the same index. The Fsob node reads the field spelled
        ' FSob.
        xnVet = xnEl.NewChild("Fhor", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Fhor(i)))
        Next
        xnVet = xnEl.NewChild("Fov", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Fov(i)))
        Next
        xnVet = xnEl.NewChild("Ffin", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Ffin(i)))
        Next
        xnVet = xnEl.NewChild("Fsob", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.FSob(i)))
        Next

        ' Asol is rounded to 4 decimals, e.g. 0.123456 becomes 0.1235.
        xnEl.NewChild("Asol", ReplaceComma(Math.Round(elemeG.Asol, 4)))

        ' xn is reused here, so after the first element it no longer points at Scambi_Termici.
        ' Later zones still land in the right place only because they are appended through xnZone.
        xn = xnEl.NewChild("Riscaldamento", "")

        ' This Riscaldamento belongs to the element. A node with the same name appears again at
        ' zone level further down, so anything reading the file must tell them apart by their
        ' parent, Elemento or Zona.
        xnVet = xn.NewChild("Isol", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Risc.ISOL(i)))
        Next

        ' Asol_Trasparente is a monthly series, while Asol_Opaco below is a single value with no
        ' month attributes.
        xnVet = xn.NewChild("Asol_Trasparente", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Risc.AsolTR(i)))
        Next

        xn.NewChild("Asol_Opaco", ReplaceComma(elemeG.Risc.AsolOP))

        ' Phi and Qxs complete the per-element heating block. Like the rest of this block, they
        ' are written without rounding.
        xnVet = xn.NewChild("Phi", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Risc.PHI(i)))
        Next

        xnVet = xn.NewChild("Qxs", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Risc.QXS(i)))
        Next

        ' The cooling block repeats the heating block node for node, reading Raff instead of Risc.
        ' Changing one block without the other makes the two subtrees differ in shape.
        xn = xnEl.NewChild("Raffrescamento", "")
        xnVet = xn.NewChild("Isol", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Raff.ISOL(i)))
        Next

        xnVet = xn.NewChild("Asol_Trasparente", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Raff.AsolTR(i)))
        Next

        ' As on the heating side, the opaque value is a single child rather than a monthly series.
        xn.NewChild("Asol_Opaco", ReplaceComma(elemeG.Raff.AsolOP))

        xnVet = xn.NewChild("Phi", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Raff.PHI(i)))
        Next

        xnVet = xn.NewChild("Qxs", "")
        For i As Integer = 0 To 11
          xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(elemeG.Raff.QXS(i)))
        Next

      Next

      ' Cm, Af and Aw keep heating and cooling as two attributes of one node, unlike the rest,
      ' which are split into separate subtrees.
      xnide = xnV.NewChild("Cm", "")
      ' The heating attribute reads ScambiH and the cooling one reads ScambiC. The Cm node takes
      ' its values from the pCm field.
      xnide.AddAttribute("Riscaldamento", ReplaceComma(zona.ScambiH.pCm))
      xnide.AddAttribute("Raffrescamento", ReplaceComma(zona.ScambiC.pCm))
      xnide = xnV.NewChild("Af", "")
      xnide.AddAttribute("Riscaldamento", ReplaceComma(zona.ScambiH.Af))
      xnide.AddAttribute("Raffrescamento", ReplaceComma(zona.ScambiC.Af))
      xnide = xnV.NewChild("Aw", "")
      xnide.AddAttribute("Riscaldamento", ReplaceComma(zona.ScambiH.Aw))
      xnide.AddAttribute("Raffrescamento", ReplaceComma(zona.ScambiC.Aw))

      ' This heating subtree is a child of Zona, not of an Elemento. It shares only its name with
      ' the element-level Riscaldamento nodes.
      xnide = xnV.NewChild("Riscaldamento", Nothing)
      ' Impianto_Autonomo comes from FabbRisc, while the heating figures come from ScambiH. The
      ' cooling side pairs FabbRaff with ScambiC in the same way.
      xnide.AddAttribute("Impianto_Autonomo", zona.FabbRisc.Impianto_Autonomo)
      ' Hd, Hg and Hu are scalars written unrounded. Ha, right after them, is the monthly series
      ' and gets one attribute per month.
      xnide.NewChild("Hd", ReplaceComma(zona.ScambiH.Hd))
      xnide.NewChild("Hg", ReplaceComma(zona.ScambiH.Hg))
      xnide.NewChild("Hu", ReplaceComma(zona.ScambiH.Hu))
      xnVet = xnide.NewChild("Ha", Nothing)
      For i As Integer = 0 To 11
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.Ha(i)))
      Next
      ' Hve, Hve_VMC and Hve_Naturale are scalars passed through ReplaceComma without rounding.
      xnide.NewChild("Hve", ReplaceComma(zona.ScambiH.Hve))
      xnide.NewChild("Hve_VMC", ReplaceComma(zona.ScambiH.HveVmc))
      xnide.NewChild("Hve_Naturale", ReplaceComma(zona.ScambiH.HveNat))

      ' Htradj goes through the shared XMLSaveArray12N helper instead of an inline loop, so its
      ' node format is whatever that helper writes.
      XMLSaveArray12N(xnide, "Htradj", zona.ScambiH.Htradj)

      ' On the heating side Ht is rounded to 3 decimals and Superficie to 4, e.g. 123.45678
      ' becomes 123.457 and 123.4568. The cooling side writes both unrounded.
      xnide.NewChild("Ht", ReplaceComma(Math.Round(zona.ScambiH.Ht, 3)))
      xnide.NewChild("Superficie", ReplaceComma(Math.Round(zona.ScambiH.Su, 4)))

      XMLSaveArray12N(xnide, "Hveadj", zona.ScambiH.HveAdj)

      ' Qve_sup is rounded to 3 decimals, e.g. 0.04567 becomes 0.046.
      xnide.NewChild("Qve_sup", ReplaceComma(Math.Round(zona.ScambiH.QveSup, 3)))

      xnVet = xnide.NewChild("Qd", "")
      For i As Integer = 0 To 11
        ' Energy series are rounded to 3 decimals before conversion to Decimal. The Qxs, Qint,
        ' Qsol, Tau, Gamma and Etagn series below are written without rounding.
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qd(i), 3))))
      Next

      xnVet = xnide.NewChild("Qg", "")
      For i As Integer = 0 To 11
        ' Same treatment as Qd, e.g. 1520.12349 becomes 1520.123 before CDec.
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qg(i), 3))))
      Next

      xnVet = xnide.NewChild("Qu", "")
      For i As Integer = 0 To 11
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qu(i), 3))))
      Next

      xnVet = xnide.NewChild("Qa", "")
      For i As Integer = 0 To 11
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qa(i), 3))))
      Next

      xnVet = xnide.NewChild("Qve", "")
      For i As Integer = 0 To 11
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qve(i), 3))))
      Next

      ' Qve_vmc and Qve_naturale get the same 3-decimal rounding as Qve and follow it in the
      ' output.
      xnVet = xnide.NewChild("Qve_vmc", Nothing)
      For i As Integer = 0 To 11
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qvevmc(i), 3))))
      Next

      xnVet = xnide.NewChild("Qve_naturale", Nothing)
      For i As Integer = 0 To 11
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.QveNat(i), 3))))
      Next

      ' Qxs_OP, Qxs_TR and Qxs_U are written unrounded, so their attributes carry the raw values
      ' as ReplaceComma renders them.
      xnVet = xnide.NewChild("Qxs_OP", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.QxsOP(i)))

      Next

      xnVet = xnide.NewChild("Qxs_TR", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.QxsTR(i)))
      Next


      xnVet = xnide.NewChild("Qxs_U", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.Qxs_U(i)))
      Next
      ' Qint and Qint_U are also written without rounding.
      xnVet = xnide.NewChild("Qint", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.Qint(i)))
      Next
      xnVet = xnide.NewChild("Qint_U", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.Qint_U(i)))
      Next
      ' Qsol_OP, Qsol_TR and Qsol_U use the same OP/TR/U split as the Qxs series, and they are
      ' also unrounded.
      xnVet = xnide.NewChild("Qsol_OP", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.QsolOP(i)))

      Next

      xnVet = xnide.NewChild("Qsol_TR", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.QsolTR(i)))

      Next

      xnVet = xnide.NewChild("Qsol_U", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.Qsol_U(i)))

      Next

      ' On the heating side, Tau, Gamma and Etagn come one after another. On the cooling side,
      ' Gamma and Etagn come only after the Qgn, Qht and activation-day entries, so element order
      ' differs between the two subtrees.
      xnVet = xnide.NewChild("Tau", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.Tau(i)))

      Next

      xnVet = xnide.NewChild("Gamma", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.gamma(i)))

      Next

      xnVet = xnide.NewChild("Etagn", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiH.EtaGn(i)))

      Next


      ' Qnd and Qnd_eff are rounded to 3 decimals before CDec, e.g. 845.6789 becomes 845.679.
      xnVet = xnide.NewChild("Qnd", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qnd(i), 3))))

      Next

      xnVet = xnide.NewChild("Qnd_eff", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qnd_eff(i), 3))))

      Next


      xnVet = xnide.NewChild("Qnd_Wh", Nothing)
      For i As Integer = 0 To 11

        ' Rounded to whole numbers. Math.Round defaults to round-half-to-even, so 2.5 becomes 2
        ' and 3.5 becomes 4.
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.QndWh(i), 0))))

      Next

      xnVet = xnide.NewChild("Qnd_VMC_Wh", Nothing)
      For i As Integer = 0 To 11

        ' The Qnd_VMC_Wh node takes its values from Qnd_effWh, not from a field named after VMC.
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiH.Qnd_effWh(i), 0))))

      Next

      ' This subtree is opened only after the heating one is complete. Each Zona therefore ends up
      ' ordered as Apporti_Solari, Cm, Af, Aw, Riscaldamento, Raffrescamento.
      xnide = xnV.NewChild("Raffrescamento", Nothing)
      xnide.AddAttribute("Impianto_Autonomo", zona.FabbRaff.Impianto_Autonomo)

      ' Hd, Hg, Hu and the monthly Ha mirror the heating entries, read from ScambiC.
      xnide.NewChild("Hd", ReplaceComma(zona.ScambiC.Hd))
      xnide.NewChild("Hg", ReplaceComma(zona.ScambiC.Hg))
      xnide.NewChild("Hu", ReplaceComma(zona.ScambiC.Hu))
      xnVet = xnide.NewChild("Ha", Nothing)
      For i As Integer = 0 To 11
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.Ha(i)))
      Next
      xnide.NewChild("Hve", ReplaceComma(zona.ScambiC.Hve))
      xnide.NewChild("Hve_VMC", ReplaceComma(zona.ScambiC.HveVmc))
      xnide.NewChild("Hve_Naturale", ReplaceComma(zona.ScambiC.HveNat))


      ' This is the same helper as on the heating side, fed from ScambiC.
      XMLSaveArray12N(xnide, "Htradj", zona.ScambiC.Htradj)

      xnide.NewChild("Ht", ReplaceComma(zona.ScambiC.Ht))
      xnide.NewChild("Superficie", ReplaceComma(zona.ScambiC.Su))


      XMLSaveArray12N(xnide, "Hveadj", zona.ScambiC.HveAdj)


      ' Although Ht and Superficie just above are unrounded here, Qve_sup keeps the same 3-decimal
      ' rounding as on the heating side.
      xnide.NewChild("Qve_sup", ReplaceComma(Math.Round(zona.ScambiC.QveSup, 3)))

      xnVet = xnide.NewChild("Qd", "")

      For i As Integer = 0 To 11

        ' The cooling energy series round the same way, e.g. 312.45678 becomes 312.457 before
        ' CDec.
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qd(i), 3))))

      Next

      xnVet = xnide.NewChild("Qg", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qg(i), 3))))

      Next

      xnVet = xnide.NewChild("Qu", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qu(i), 3))))

      Next


      xnVet = xnide.NewChild("Qa", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qa(i), 3))))

      Next


      xnVet = xnide.NewChild("Qve", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qve(i), 3))))

      Next

      xnVet = xnide.NewChild("Qve_vmc", Nothing)

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qvevmc(i), 3))))

      Next
      xnVet = xnide.NewChild("Qve_naturale", Nothing)

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.QveNat(i), 3))))

      Next

      ' The cooling Qxs, Qint and Qsol series are written unrounded, matching the heating side.
      xnVet = xnide.NewChild("Qxs_OP", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.QxsOP(i)))

      Next

      xnVet = xnide.NewChild("Qxs_TR", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.QxsTR(i)))

      Next
      xnVet = xnide.NewChild("Qxs_U", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.Qxs_U(i)))

      Next
      xnVet = xnide.NewChild("Qint", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.Qint(i)))

      Next
      xnVet = xnide.NewChild("Qint_U", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.Qint_U(i)))

      Next
      xnVet = xnide.NewChild("Qsol_OP", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.QsolOP(i)))

      Next
      xnVet = xnide.NewChild("Qsol_TR", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.QsolTR(i)))

      Next
      xnVet = xnide.NewChild("Qsol_U", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.Qsol_U(i)))

      Next

      xnVet = xnide.NewChild("Tau", "")
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.Tau(i)))

      Next


      ' Qgn, Qht, Qht_eff and the activation-day series exist only on the cooling side. The
      ' heating subtree has no counterpart for them.
      XMLSaveArray12N(xnide, "Qgn", zona.ScambiC.Qgn)
      ' Qgn, Qht and Qht_eff are written through the same helper as Htradj, each as one named
      ' node.
      XMLSaveArray12N(xnide, "Qht", zona.ScambiC.qht)
      XMLSaveArray12N(xnide, "Qht_eff", zona.ScambiC.Qht_eff)


      ' Activation days go through the integer variant of the array helper.
      XMLSaveArray12NInt(xnide, "Giorni_Attivazione", zona.ScambiC.gg_attivazione)
      XMLSaveArray12NInt(xnide, "Giorni_Attivazione_Eff", zona.ScambiC.gg_attivazione_eff)

      ' TotGiorni is written directly, without ReplaceComma, unlike the other numeric values.
      xnide.NewChild("Totale_giorni", zona.ScambiC.TotGiorni)

      ' Gamma, Etagn and Etagn_eff are written unrounded.
      xnVet = xnide.NewChild("Gamma", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.gamma(i)))

      Next

      xnVet = xnide.NewChild("Etagn", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.EtaGn(i)))

      Next

      ' Etagn_eff is written only for cooling. Heating has Etagn alone.
      xnVet = xnide.NewChild("Etagn_eff", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(zona.ScambiC.EtaGn_eff(i)))

      Next


      ' Qnd and Qnd_eff use the same 3-decimal rounding as on the heating side, e.g. 98.7654
      ' becomes 98.765.
      xnVet = xnide.NewChild("Qnd", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qnd(i), 3))))

      Next


      xnVet = xnide.NewChild("Qnd_eff", "")

      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qnd_eff(i), 3))))

      Next

      ' This is the same whole-number rounding as the heating Qnd_Wh, e.g. 1234.6 becomes 1235.
      xnVet = xnide.NewChild("Qnd_Wh", Nothing)
      For i As Integer = 0 To 11

        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.QndWh(i), 0))))

      Next

      xnVet = xnide.NewChild("Qnd_VMC_Wh", Nothing)
      For i As Integer = 0 To 11

        ' Qnd_VMC_Wh is the last node of the cooling subtree. After it, the zone loop moves on and
        ' appends the next Zona through xnZone.
        xnVet.AddAttribute(gMonthDesc(i), ReplaceComma(CDec(Math.Round(zona.ScambiC.Qnd_effWh(i), 0))))

      Next


    Next
  End Sub

End Module
