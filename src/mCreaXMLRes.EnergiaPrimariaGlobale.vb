' Writes the global primary-energy results of six services into an existing Chilkat Xml node, as
' flat child elements of xn3. The services are heating (itemH), hot water (itemW), cooling
' (itemC), ventilation (itemV), lighting (itemL) and transport (itemT), matched by the tag
' suffixes used below. Monthly arrays go through mFunctionXml.XMLSaveArray12N with a base tag.
' Scalars pass through mFunctionXml.ReplaceComma before being written. Elements come out in call
' order, so moving a call changes where its element appears in the output.
Imports Chilkat

Partial Module mCreaXMLRes

    ''' <summary>
    ''' The parameters arrive in H, C, W, V, L, T order but the blocks are written H, W, C, V, L, T.
    ''' xn3, every item and every item's ConsumoENEL are dereferenced without checks, so none may be
    ''' Nothing.
    ''' </summary>
    Private Sub CreaEnergiaPrimariaGlobale(xn3 As Xml, itemH As EPGlobale, itemC As EPGlobale, itemW As EPGlobale, itemV As EPGlobale, itemL As EPGlobale, itemT As EPGlobale)
        ' Reused as the container node for each of the three fuel-consumption sections in turn.
        Dim xnS As Xml

        ' ImpiantoAutonomo is written as is, without ReplaceComma. Only the H and C blocks carry
        ' the Q_eff array and the Qteff total.
        xn3.NewChild("Impianto_Autonomo_H", itemH.ImpiantoAutonomo)
        mFunctionXml.XMLSaveArray12N(xn3, "Qh", itemH.Q)
        mFunctionXml.XMLSaveArray12N(xn3, "Qh_eff", itemH.Q_eff)
        xn3.NewChild("Qht", mFunctionXml.ReplaceComma(itemH.Qt))
        xn3.NewChild("Qht_eff", mFunctionXml.ReplaceComma(itemH.Qteff))
        mFunctionXml.XMLSaveArray12N(xn3, "QHc", itemH.Qc)
        xn3.NewChild("QHcT", mFunctionXml.ReplaceComma(itemH.Qct))
        xn3.NewChild("QHren", mFunctionXml.ReplaceComma(itemH.Qren))
        xn3.NewChild("QHelren", mFunctionXml.ReplaceComma(itemH.Qelren))
        mFunctionXml.XMLSaveArray12N(xn3, "QpHren", itemH.Qpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpHnren", itemH.Qpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpHtot", itemH.Qptot)
        xn3.NewChild("QHrenT", mFunctionXml.ReplaceComma(itemH.QrenT))
        mFunctionXml.XMLSaveArray12N(xn3, "QPH_ERES", itemH.QP_Eres)
        xn3.NewChild("QHNrenT", mFunctionXml.ReplaceComma(itemH.QNrenT))
        xn3.NewChild("QHtot", mFunctionXml.ReplaceComma(itemH.Qtot))
        xn3.NewChild("QRH", mFunctionXml.ReplaceComma(itemH.QR))

        ' Hot-water block: it has no Q_eff or Qteff. The QWcT total is written before the QWc
        ' array, the reverse of the heating block's order.
        xn3.NewChild("Impianto_Autonomo_W", itemW.ImpiantoAutonomo)
        mFunctionXml.XMLSaveArray12N(xn3, "Qw", itemW.Q)
        xn3.NewChild("Qwt", mFunctionXml.ReplaceComma(itemW.Qt))
        xn3.NewChild("QWcT", mFunctionXml.ReplaceComma(itemW.Qct))
        mFunctionXml.XMLSaveArray12N(xn3, "QWc", itemW.Qc)
        xn3.NewChild("QWren", mFunctionXml.ReplaceComma(itemW.Qren))
        xn3.NewChild("QWelren", mFunctionXml.ReplaceComma(itemW.Qelren))
        mFunctionXml.XMLSaveArray12N(xn3, "QpWren", itemW.Qpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpWnren", itemW.Qpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpWtot", itemW.Qptot)
        xn3.NewChild("QWrenT", mFunctionXml.ReplaceComma(itemW.QrenT))
        mFunctionXml.XMLSaveArray12N(xn3, "QPW_ERES", itemW.QP_Eres)
        xn3.NewChild("QWNrenT", mFunctionXml.ReplaceComma(itemW.QNrenT))
        xn3.NewChild("QWtot", mFunctionXml.ReplaceComma(itemW.Qtot))
        xn3.NewChild("QRW", mFunctionXml.ReplaceComma(itemW.QR))

        ' Cooling block: here Qct comes before Qteff, unlike heating. It also has no QP_Eres
        ' array, which the H and W blocks write.
        xn3.NewChild("Impianto_Autonomo_C", itemC.ImpiantoAutonomo)
        mFunctionXml.XMLSaveArray12N(xn3, "Qc", itemC.Q)
        mFunctionXml.XMLSaveArray12N(xn3, "Qc_Eff", itemC.Q_eff)
        xn3.NewChild("Qct", mFunctionXml.ReplaceComma(itemC.Qt))
        xn3.NewChild("QCcT", mFunctionXml.ReplaceComma(itemC.Qct))
        xn3.NewChild("Qct_eff", mFunctionXml.ReplaceComma(itemC.Qteff))
        mFunctionXml.XMLSaveArray12N(xn3, "QCc", itemC.Qc)
        xn3.NewChild("QCren", mFunctionXml.ReplaceComma(itemC.Qren))
        xn3.NewChild("QCelren", mFunctionXml.ReplaceComma(itemC.Qelren))
        mFunctionXml.XMLSaveArray12N(xn3, "QpCren", itemC.Qpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpCnren", itemC.Qpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpCtot", itemC.Qptot)
        xn3.NewChild("QCrenT", mFunctionXml.ReplaceComma(itemC.QrenT))
        xn3.NewChild("QCNrenT", mFunctionXml.ReplaceComma(itemC.QNrenT))
        xn3.NewChild("QCtot", mFunctionXml.ReplaceComma(itemC.Qtot))
        xn3.NewChild("QRC", mFunctionXml.ReplaceComma(itemC.QR))

        ' The ventilation total tag Qvt takes its value from Qelren rather than Qt. It is emitted
        ' before Impianto_Autonomo_V.
        xn3.NewChild("Qvt", mFunctionXml.ReplaceComma(itemV.Qelren))
        xn3.NewChild("Impianto_Autonomo_V", itemV.ImpiantoAutonomo)
        mFunctionXml.XMLSaveArray12N(xn3, "QV", itemV.Q)
        mFunctionXml.XMLSaveArray12N(xn3, "QpVren", itemV.Qpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpVnren", itemV.Qpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpVtot", itemV.Qptot)
        xn3.NewChild("QVrenT", mFunctionXml.ReplaceComma(itemV.QrenT))
        xn3.NewChild("QVNrenT", mFunctionXml.ReplaceComma(itemV.QNrenT))
        xn3.NewChild("QVtot", mFunctionXml.ReplaceComma(itemV.Qtot))
        xn3.NewChild("QRV", mFunctionXml.ReplaceComma(itemV.QR))

        ' The lighting block writes no Impianto_Autonomo element. Its Qlt total is likewise taken
        ' from Qelren.
        xn3.NewChild("Qlt", mFunctionXml.ReplaceComma(itemL.Qelren))
        mFunctionXml.XMLSaveArray12N(xn3, "Ql", itemL.Q)
        mFunctionXml.XMLSaveArray12N(xn3, "QpLren", itemL.Qpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpLnren", itemL.Qpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpLtot", itemL.Qptot)
        xn3.NewChild("QLrenT", mFunctionXml.ReplaceComma(itemL.QrenT))
        xn3.NewChild("QLNrenT", mFunctionXml.ReplaceComma(itemL.QNrenT))
        xn3.NewChild("QLtot", mFunctionXml.ReplaceComma(itemL.Qtot))
        xn3.NewChild("QRL", mFunctionXml.ReplaceComma(itemL.QR))

        ' The transport block has the same shape as lighting: Qtt is taken from Qelren and there
        ' is no Impianto_Autonomo element.
        xn3.NewChild("Qtt", mFunctionXml.ReplaceComma(itemT.Qelren))
        mFunctionXml.XMLSaveArray12N(xn3, "QT", itemT.Q)
        mFunctionXml.XMLSaveArray12N(xn3, "QpTren", itemT.Qpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpTnren", itemT.Qpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpTtot", itemT.Qptot)
        xn3.NewChild("QTrenT", mFunctionXml.ReplaceComma(itemT.QrenT))
        xn3.NewChild("QTNrenT", mFunctionXml.ReplaceComma(itemT.QNrenT))
        xn3.NewChild("QTtot", mFunctionXml.ReplaceComma(itemT.Qtot))
        xn3.NewChild("QRT", mFunctionXml.ReplaceComma(itemT.QR))


        ' Only S.Value is read from each entry of Consumo, and its key is ignored. Each entry
        ' becomes one Vettore_Energetico child. An empty Consumo still produces the empty
        ' Consumo_Combustibile_Riscaldamento container.
        xnS = xn3.NewChild("Consumo_Combustibile_Riscaldamento", "")
        For Each S In itemH.Consumo
            With xnS.NewChild("Vettore_Energetico", "")
                ' The id, description and unit are written unconverted. Only the two numeric
                ' fields below pass through ReplaceComma.
                .NewChild("Combustibile_id192", S.Value.combustibileId192)
                .NewChild("Combustibile_Descrizione", S.Value.combustibileDescrizione)
                .NewChild("Combustibile_Unita_Misura", S.Value.CombustibileUM)


                .NewChild("Combustibile_Consumo", mFunctionXml.ReplaceComma(S.Value.CombustibileConsumo))
                .NewChild("ApeConvenzionale", mFunctionXml.ReplaceComma(S.Value.ApeConvenzionale))
            End With
        Next

        ' Same layout as the heating section, filled from itemW.Consumo under the ACS container.
        xnS = xn3.NewChild("Consumo_Combustibile_ACS", "")
        For Each S In itemW.Consumo
            With xnS.NewChild("Vettore_Energetico", "")
                .NewChild("Combustibile_id192", S.Value.combustibileId192)
                .NewChild("Combustibile_Descrizione", S.Value.combustibileDescrizione)
                .NewChild("Combustibile_Unita_Misura", S.Value.CombustibileUM)
                .NewChild("Combustibile_Consumo", mFunctionXml.ReplaceComma(S.Value.CombustibileConsumo))
                .NewChild("ApeConvenzionale", mFunctionXml.ReplaceComma(S.Value.ApeConvenzionale))
            End With
        Next

        ' Same layout again, filled from itemC.Consumo under the cooling container. Ventilation,
        ' lighting and transport get no fuel section.
        xnS = xn3.NewChild("Consumo_Combustibile_Raffrescamento", "")
        For Each S In itemC.Consumo
            With xnS.NewChild("Vettore_Energetico", "")
                .NewChild("Combustibile_id192", S.Value.combustibileId192)
                .NewChild("Combustibile_Descrizione", S.Value.combustibileDescrizione)
                .NewChild("Combustibile_Unita_Misura", S.Value.CombustibileUM)
                .NewChild("Combustibile_Consumo", mFunctionXml.ReplaceComma(S.Value.CombustibileConsumo))
                .NewChild("ApeConvenzionale", mFunctionXml.ReplaceComma(S.Value.ApeConvenzionale))
            End With
        Next
        ' Each service reads a differently named field of its own ConsumoENEL: CEnelH from itemH,
        ' CEnelW from itemW, and so on. A value stored under another service's field in that
        ' object is not written here.
        xn3.NewChild("Consumo_Energia_Elettrica_Riscaldamento", mFunctionXml.ReplaceComma(itemH.ConsumoENEL.CEnelH))
        xn3.NewChild("Consumo_Energia_Elettrica_ACS", mFunctionXml.ReplaceComma(itemW.ConsumoENEL.CEnelW))

        xn3.NewChild("Consumo_Energia_Elettrica_Raffrescamento", mFunctionXml.ReplaceComma(itemC.ConsumoENEL.CEnelC))
        xn3.NewChild("Consumo_Energia_Elettrica_Ventilazione", mFunctionXml.ReplaceComma(itemV.ConsumoENEL.CEnelV))

        xn3.NewChild("Consumo_Energia_Elettrica_Illuminazione", mFunctionXml.ReplaceComma(itemL.ConsumoENEL.CEnelL))

        xn3.NewChild("Consumo_Energia_Elettrica_Trasporto", mFunctionXml.ReplaceComma(itemT.ConsumoENEL.CEnelT))

        ' The CO2-equivalent totals close the node, one per service, in the same H, W, C, V, L, T
        ' order as the blocks above.
        xn3.NewChild("CO2eq_H", mFunctionXml.ReplaceComma(itemH.CO2eq))
        xn3.NewChild("CO2eq_W", mFunctionXml.ReplaceComma(itemW.CO2eq))
        xn3.NewChild("CO2eq_C", mFunctionXml.ReplaceComma(itemC.CO2eq))
        xn3.NewChild("CO2eq_V", mFunctionXml.ReplaceComma(itemV.CO2eq))
        xn3.NewChild("CO2eq_L", mFunctionXml.ReplaceComma(itemL.CO2eq))
        xn3.NewChild("CO2eq_T", mFunctionXml.ReplaceComma(itemT.CO2eq))
    End Sub

End Module
