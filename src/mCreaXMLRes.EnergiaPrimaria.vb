' Writes computed energy results into Chilkat Xml trees: primary energy, electrical energy,
' ventilation, and cooling demand. Each private Sub only appends children or attributes to the
' node it is given, so the caller decides where each section goes in the document. Within a Sub,
' the order of calls is the order of elements in the output. Array values go through the
' mFunctionXml.XMLSaveArray12N helpers, single numbers through CStr plus
' mFunctionXml.ReplaceComma, and month-indexed values become attributes named from gMonthDesc. The
' Subs share no state beyond reading gMonthDesc.
Imports Chilkat

Partial Module mCreaXMLRes

    ''' <summary>
    ''' Appends the primary-energy section to xn3, flat except for five containers: four
    ''' fuel-consumption blocks and one ApeConvenzionale block. Only item is read; itemg is not
    ''' referenced in the body.
    ''' </summary>
    Private Sub CreaXMLEnergiaPrimaria(ByVal xn3 As Xml, ByVal item As EnergiaPrimaria, ByVal itemg As Epgl)

        'Energia Primaria
        mFunctionXml.XMLSaveArray12N(xn3, "QHc", item.QHC)
        mFunctionXml.XMLSaveArray12N(xn3, "QWc", item.QWC)
        mFunctionXml.XMLSaveArray12N(xn3, "QCc", item.QCC)
        mFunctionXml.XMLSaveArray12N(xn3, "QHaux", item.QhAux)
        mFunctionXml.XMLSaveArray12N(xn3, "QWaux", item.Qwaux)
        mFunctionXml.XMLSaveArray12N(xn3, "QCaux", item.QCaux)
        mFunctionXml.XMLSaveArray12N(xn3, "QLaux", item.QLaux)
        mFunctionXml.XMLSaveArray12N(xn3, "QVaux", item.QVaux)
        mFunctionXml.XMLSaveArray12N(xn3, "QTaux", item.QTaux)
        ' CStr formats with the current culture, so the raw text can carry a comma as decimal
        ' separator on some locales; every scalar in this module is passed through ReplaceComma
        ' before it is written.
        xn3.NewChild("fpel", mFunctionXml.ReplaceComma(CStr(item.fpel)))
        mFunctionXml.XMLSaveArray12N(xn3, "QpHaux", item.QPHaux)
        mFunctionXml.XMLSaveArray12N(xn3, "QpWaux", item.QPWaux)
        mFunctionXml.XMLSaveArray12N(xn3, "QpCaux", item.QPCaux)

        ' The renewable (ren), non-renewable (nren) and total (tot) groups below each write the
        ' same six service letters H, C, W, V, L, T, in that order within every group.
        mFunctionXml.XMLSaveArray12N(xn3, "Qp", item.Qp)
        mFunctionXml.XMLSaveArray12N(xn3, "QpHren", item.QHpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpCren", item.QCpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpWren", item.QWpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpVren", item.QVpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpLren", item.QLpren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpTren", item.QTpren)

        mFunctionXml.XMLSaveArray12N(xn3, "QpHnren", item.QHpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpCnren", item.QCpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpWnren", item.QWpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpVnren", item.QVpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpLnren", item.QLpnren)
        mFunctionXml.XMLSaveArray12N(xn3, "QpTnren", item.QTpnren)

        mFunctionXml.XMLSaveArray12N(xn3, "QpHtot", item.QHptot)
        mFunctionXml.XMLSaveArray12N(xn3, "QpCtot", item.QCptot)
        mFunctionXml.XMLSaveArray12N(xn3, "QpWtot", item.QWptot)
        mFunctionXml.XMLSaveArray12N(xn3, "QpVtot", item.QVptot)
        mFunctionXml.XMLSaveArray12N(xn3, "QpLtot", item.QLptot)
        mFunctionXml.XMLSaveArray12N(xn3, "QpTtot", item.QTptot)

        mFunctionXml.XMLSaveArray12N(xn3, "QPH_ERES", item.QHEres)
        mFunctionXml.XMLSaveArray12N(xn3, "QPW_ERES", item.QWEres)

        ' From here on each value is a single number written as element text, not an array handed
        ' to the helper.
        xn3.NewChild("QHren", mFunctionXml.ReplaceComma(CStr(item.QHren)))
        xn3.NewChild("QWren", mFunctionXml.ReplaceComma(CStr(item.QWren)))
        xn3.NewChild("QCren", mFunctionXml.ReplaceComma(CStr(item.QCren)))
        xn3.NewChild("QHelren", mFunctionXml.ReplaceComma(CStr(item.QHelren)))
        xn3.NewChild("QWelren", mFunctionXml.ReplaceComma(CStr(item.QWelren)))
        xn3.NewChild("QCelren", mFunctionXml.ReplaceComma(CStr(item.QCelren)))
        xn3.NewChild("QLelren", mFunctionXml.ReplaceComma(CStr(item.QLelren)))
        xn3.NewChild("QVelren", mFunctionXml.ReplaceComma(CStr(item.QVelren)))
        xn3.NewChild("QTelren", mFunctionXml.ReplaceComma(CStr(item.QTelren)))

        xn3.NewChild("QHtot", mFunctionXml.ReplaceComma(CStr(item.QHtot)))
        xn3.NewChild("QWtot", mFunctionXml.ReplaceComma(CStr(item.QWtot)))
        xn3.NewChild("QCtot", mFunctionXml.ReplaceComma(CStr(item.QCtot)))
        xn3.NewChild("QVtot", mFunctionXml.ReplaceComma(CStr(item.QVtot)))
        xn3.NewChild("QLtot", mFunctionXml.ReplaceComma(CStr(item.QLtot)))
        xn3.NewChild("QTtot", mFunctionXml.ReplaceComma(CStr(item.QTtot)))

        xn3.NewChild("QRH", mFunctionXml.ReplaceComma(CStr(item.QRH)))
        xn3.NewChild("QRW", mFunctionXml.ReplaceComma(CStr(item.QRW)))
        xn3.NewChild("QRC", mFunctionXml.ReplaceComma(CStr(item.QRC)))
        xn3.NewChild("QRV", mFunctionXml.ReplaceComma(CStr(item.QRV)))
        xn3.NewChild("QRL", mFunctionXml.ReplaceComma(CStr(item.QRL)))
        xn3.NewChild("QRT", mFunctionXml.ReplaceComma(CStr(item.QRT)))
        xn3.NewChild("QR", mFunctionXml.ReplaceComma(CStr(item.QR)))

        ' The CO2eq_ tags list L before V, while the QR group above lists V before L; element
        ' order follows these calls, not the letter order of the other groups.
        xn3.NewChild("CO2eq_H", mFunctionXml.ReplaceComma(CStr(item.CO2eqH)))
        xn3.NewChild("CO2eq_W", mFunctionXml.ReplaceComma(CStr(item.CO2eqW)))
        xn3.NewChild("CO2eq_C", mFunctionXml.ReplaceComma(CStr(item.CO2eqC)))
        xn3.NewChild("CO2eq_L", mFunctionXml.ReplaceComma(CStr(item.CO2eqL)))
        xn3.NewChild("CO2eq_V", mFunctionXml.ReplaceComma(CStr(item.CO2eqV)))
        xn3.NewChild("CO2eq_T", mFunctionXml.ReplaceComma(CStr(item.CO2eqT)))
        xn3.NewChild("CO2eq", mFunctionXml.ReplaceComma(CStr(item.CO2eq)))

        Dim xEpr As Xml

        ' xEpr is reused for four sibling containers, all created directly under xn3. Each
        ' container is created even when its collection is empty, so an empty collection yields an
        ' empty element rather than a missing one.
        xEpr = xn3.NewChild("Consumo_Combustibile_Riscaldamento", "")

        ' Only .Value of each entry is used; the keys are not written. Entries appear in the
        ' collection's enumeration order, one Vettore_Energetico element per entry.
        For Each consumoH In item.ConsumoH
            Dim xv As Xml
            xv = xEpr.NewChild("Vettore_Energetico", "")
            ' Identifier, description and unit are strings written as-is, without ReplaceComma;
            ' only the numeric fields go through CStr and ReplaceComma.
            xv.NewChild("Combustibile_id192", consumoH.Value.combustibileId192)
            xv.NewChild("Combustibile_Descrizione", consumoH.Value.combustibileDescrizione)
            xv.NewChild("Combustibile_Unita_Misura", consumoH.Value.CombustibileUM)
            xv.NewChild("Combustibile_Consumo", mFunctionXml.ReplaceComma(CStr(consumoH.Value.CombustibileConsumo)))
            ' This per-fuel ApeConvenzionale sits inside each Vettore_Energetico and is distinct
            ' from the ApeConvenzionale container written at the end of this Sub.
            xv.NewChild("ApeConvenzionale", mFunctionXml.ReplaceComma(CStr(consumoH.Value.ApeConvenzionale)))
        Next


        ' Same five-field layout as the heating block, filled from ConsumoW.
        xEpr = xn3.NewChild("Consumo_Combustibile_ACS", "")

        For Each consumoW In item.ConsumoW
            Dim xv As Xml
            xv = xEpr.NewChild("Vettore_Energetico", "")
            xv.NewChild("Combustibile_id192", consumoW.Value.combustibileId192)
            xv.NewChild("Combustibile_Descrizione", consumoW.Value.combustibileDescrizione)
            xv.NewChild("Combustibile_Unita_Misura", consumoW.Value.CombustibileUM)
            xv.NewChild("Combustibile_Consumo", mFunctionXml.ReplaceComma(CStr(consumoW.Value.CombustibileConsumo)))
            xv.NewChild("ApeConvenzionale", mFunctionXml.ReplaceComma(CStr(consumoW.Value.ApeConvenzionale)))
        Next


        ' Same layout again, filled from ConsumoC.
        xEpr = xn3.NewChild("Consumo_Combustibile_Raffrescamento", "")

        For Each consumoC In item.ConsumoC
            Dim xv As Xml
            xv = xEpr.NewChild("Vettore_Energetico", "")
            xv.NewChild("Combustibile_id192", consumoC.Value.combustibileId192)
            xv.NewChild("Combustibile_Descrizione", consumoC.Value.combustibileDescrizione)
            xv.NewChild("Combustibile_Unita_Misura", consumoC.Value.CombustibileUM)
            xv.NewChild("Combustibile_Consumo", mFunctionXml.ReplaceComma(CStr(consumoC.Value.CombustibileConsumo)))
            xv.NewChild("ApeConvenzionale", mFunctionXml.ReplaceComma(CStr(consumoC.Value.ApeConvenzionale)))
        Next


        ' Same layout for ConsumoTOT.
        xEpr = xn3.NewChild("Consumo_Combustibile_Totale", "")
        For Each consumoT In item.ConsumoTOT
            Dim xv As Xml
            xv = xEpr.NewChild("Vettore_Energetico", "")
            xv.NewChild("Combustibile_id192", consumoT.Value.combustibileId192)
            xv.NewChild("Combustibile_Descrizione", consumoT.Value.combustibileDescrizione)
            xv.NewChild("Combustibile_Unita_Misura", consumoT.Value.CombustibileUM)
            xv.NewChild("Combustibile_Consumo", mFunctionXml.ReplaceComma(CStr(consumoT.Value.CombustibileConsumo)))
            xv.NewChild("ApeConvenzionale", mFunctionXml.ReplaceComma(CStr(consumoT.Value.ApeConvenzionale)))
        Next

        ' Electricity consumption per service, read from ConsumoENEL and written as direct
        ' children of xn3.
        xn3.NewChild("Consumo_Energia_Elettrica_Riscaldamento", mFunctionXml.ReplaceComma(CStr(item.ConsumoENEL.CEnelH)))
        xn3.NewChild("Consumo_Energia_Elettrica_ACS", mFunctionXml.ReplaceComma(CStr(item.ConsumoENEL.CEnelW)))
        xn3.NewChild("Consumo_Energia_Elettrica_Raffrescamento", mFunctionXml.ReplaceComma(CStr(item.ConsumoENEL.CEnelC)))
        xn3.NewChild("Consumo_Energia_Elettrica_Ventilazione", mFunctionXml.ReplaceComma(CStr(item.ConsumoENEL.CEnelV)))
        xn3.NewChild("Consumo_Energia_Elettrica_Illuminazione", mFunctionXml.ReplaceComma(CStr(item.ConsumoENEL.CEnelL)))
        xn3.NewChild("Consumo_Energia_Elettrica_Trasporto", mFunctionXml.ReplaceComma(CStr(item.ConsumoENEL.CEnelT)))


        Dim xApe As Xml
        ' Repeats the six electricity tag names inside an ApeConvenzionale container, reading
        ' ConsumoENELAPEC. The two sets share tag names and are told apart only by their parent.
        xApe = xn3.NewChild("ApeConvenzionale", "")
        xApe.NewChild("Consumo_Energia_Elettrica_Riscaldamento", mFunctionXml.ReplaceComma(CStr(item.ConsumoENELAPEC.CEnelH)))
        xApe.NewChild("Consumo_Energia_Elettrica_ACS", mFunctionXml.ReplaceComma(CStr(item.ConsumoENELAPEC.CEnelW)))
        xApe.NewChild("Consumo_Energia_Elettrica_Raffrescamento", mFunctionXml.ReplaceComma(CStr(item.ConsumoENELAPEC.CEnelC)))
        xApe.NewChild("Consumo_Energia_Elettrica_Ventilazione", mFunctionXml.ReplaceComma(CStr(item.ConsumoENELAPEC.CEnelV)))
        xApe.NewChild("Consumo_Energia_Elettrica_Illuminazione", mFunctionXml.ReplaceComma(CStr(item.ConsumoENELAPEC.CEnelL)))
        xApe.NewChild("Consumo_Energia_Elettrica_Trasporto", mFunctionXml.ReplaceComma(CStr(item.ConsumoENELAPEC.CEnelT)))


    End Sub

    'crea parte energia elettrica
    Private Sub CreaEnergiaElettrica(ByVal xn3 As Xml, ByVal item As EnergiaElettrica)
        ' Appends the electrical-energy section to xn3. Auxiliary and generated arrays per service
        ' come first, then the photovoltaic and cogeneration outputs.
        mFunctionXml.XMLSaveArray12N(xn3, "QWelaux", item.QWElAux)
        mFunctionXml.XMLSaveArray12N(xn3, "QWelgen", item.QWElGen)

        mFunctionXml.XMLSaveArray12N(xn3, "QHelaux", item.QHElAux)
        mFunctionXml.XMLSaveArray12N(xn3, "QHelgen", item.QHElGen)
        mFunctionXml.XMLSaveArray12N(xn3, "QCelaux", item.QCElAux)
        mFunctionXml.XMLSaveArray12N(xn3, "QCelgen", item.QCElGen)
        mFunctionXml.XMLSaveArray12N(xn3, "QLelaux", item.QLElAux)
        mFunctionXml.XMLSaveArray12N(xn3, "QVelaux", item.QVElAux)
        mFunctionXml.XMLSaveArray12N(xn3, "QTelaux", item.QTElAux)

        ' Output tag names (Eelpvout, Eelcgout) differ from the property names (QelPv, Qelcg).
        mFunctionXml.XMLSaveArray12N(xn3, "Eelpvout", item.QelPv)
        mFunctionXml.XMLSaveArray12N(xn3, "Eelcgout_ren", item.Qelcgren)
        mFunctionXml.XMLSaveArray12N(xn3, "Eelcgout", item.Qelcg)

        Dim xv As Xml
        ' Fotovoltaico and Cogeneratore get identical sets of nine AC_ tags. A reader must use the
        ' parent element to tell which source a value belongs to.
        xv = xn3.NewChild("Fotovoltaico", "")
        mFunctionXml.XMLSaveArray12N(xv, "AC_QHelaux", item.FV.acQHElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QWelaux", item.FV.acQWElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QCelaux", item.FV.acQCElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QLelaux", item.FV.acQLElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QVelaux", item.FV.acQVElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QTelaux", item.FV.acQTElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QHelgen", item.FV.acQHElGen)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QWelgen", item.FV.acQWElGen)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QCelgen", item.FV.acQCElGen)

        ' Reassigning xv here does not affect the Fotovoltaico node, which is already attached to
        ' xn3.
        xv = xn3.NewChild("Cogeneratore", "")
        mFunctionXml.XMLSaveArray12N(xv, "AC_QHelaux", item.CG.acQHElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QWelaux", item.CG.acQWElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QCelaux", item.CG.acQCElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QLelaux", item.CG.acQLElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QVelaux", item.CG.acQVElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QTelaux", item.CG.acQTElAux)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QHelgen", item.CG.acQHElGen)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QWelgen", item.CG.acQWElGen)
        mFunctionXml.XMLSaveArray12N(xv, "AC_QCelgen", item.CG.acQCElGen)

        '38 Esportato propri servzi
        mFunctionXml.XMLSaveArray12N(xn3, "Eelpvexp", item.EELPVExp)

    End Sub

    ''' <summary>
    ''' Appends a Riscaldamento node and a Raffrescamento node to xn4, each holding month-keyed
    ''' elements. Every value is stored as an attribute named gMonthDesc(i) for i from 0 to 11, so
    ''' gMonthDesc and each array must have at least twelve entries.
    ''' </summary>
    Private Sub CreaVentilazione(ByVal xn4 As Xml, ByVal item As Fventilazione)
        Dim xR As Xml
        Dim xM As Xml
        Dim i As Integer

        xR = xn4.NewChild("Riscaldamento", "")

        ' The three subtrees from item.xmlv are inserted at positions 0, 1 and 2 of the new
        ' Riscaldamento node, before Qve_vmc is added. They therefore precede Qve_vmc in the
        ' output. When xmlv has no children, Riscaldamento holds only Qve_vmc.
        If item.xmlv.NumChildren > 0 Then
            xR.InsertChildTreeBefore(0, item.xmlv.FindChild("Estrazione"))
            xR.InsertChildTreeBefore(1, item.xmlv.FindChild("Immissione"))
            xR.InsertChildTreeBefore(2, item.xmlv.FindChild("Recuperatore"))
        End If

        xM = xR.NewChild("Qve_vmc", "")
        For i = 0 To 11
            ' Math.Round uses banker's rounding by default: 0.1235 to 3 places becomes 0.124,
            ' because the digit kept goes to the even neighbour on an exact midpoint.
            xM.AddAttribute(gMonthDesc(i), mFunctionXml.ReplaceComma(CStr(Math.Round(item.QveH_vmc(i), 3))))
        Next

        ' xR now points to the cooling node. The heating node stays attached to xn4 and is not
        ' touched again.
        xR = xn4.NewChild("Raffrescamento", "")

        xM = xR.NewChild("Umidita_specifica", "")
        For i = 0 To 11
            ' Humidity, enthalpy and hourly specific demand are rounded to 4 places, while both
            ' Qve_vmc elements use 3 places.
            xM.AddAttribute(gMonthDesc(i), mFunctionXml.ReplaceComma(CStr(Math.Round(item.UmiditasSpec(i), 4))))
        Next


        xM = xR.NewChild("Entalpia_aria_esterna", "")
        For i = 0 To 11
            xM.AddAttribute(gMonthDesc(i), mFunctionXml.ReplaceComma(CStr(Math.Round(item.EntalpiaAExt(i), 4))))
        Next


        xM = xR.NewChild("Fabbisogno_specifico_orario", "")
        For i = 0 To 11
            xM.AddAttribute(gMonthDesc(i), mFunctionXml.ReplaceComma(CStr(Math.Round(item.FabbSpecificoOrario(i), 4))))
        Next

        ' This Qve_vmc reuses the heating tag name under Raffrescamento and reads QveC_vmc instead
        ' of QveH_vmc.
        xM = xR.NewChild("Qve_vmc", "")
        For i = 0 To 11
            xM.AddAttribute(gMonthDesc(i), mFunctionXml.ReplaceComma(CStr(Math.Round(item.QveC_vmc(i), 3))))
        Next
    End Sub

    'crea doc xml CALCOLO FABBISOGNO RAFFRESCAMENTO
    Private Sub CreaFabbRaffrescamento(ByVal xn4 As Xml, ByVal item As FRaff, ByVal presente As Boolean, erif As Boolean)

        ' Appends the cooling-demand results to xn4. When presente is False, only Qc and Qgnout
        ' are written. erif switches between a compact form (Qlc plus Etac) and a detailed
        ' breakdown of the individual loss terms.
        Dim xM As Xml

        xM = xn4.NewChild("Qc", "")
        For j As Int32 = 0 To 11
            ' Qc is rounded to whole units with banker's rounding: 1234.5 becomes 1234 and 1235.5
            ' becomes 1236.
            xM.AddAttribute(common.gMonthDesc(j), mFunctionXml.ReplaceComma(CStr(Math.Round(item.Qc(j), 0))))
        Next
        ' Qc1, Qve_vmc and the loss terms are written only when presente is True.
        If presente = True Then
            xM = xn4.NewChild("Qc1", "")
            For j As Int32 = 0 To 11
                xM.AddAttribute(common.gMonthDesc(j), mFunctionXml.ReplaceComma(CStr(Math.Round(item.Qc1(j), 0))))
            Next

            mFunctionXml.XMLSaveArray12N(xn4, "Qve_vmc", item.Qvmc)

            ' erif True writes the aggregate Qlc and the single efficiency value Etac; False
            ' writes the component terms below instead. The two sets are never both present.
            If erif = True Then

                mFunctionXml.XMLSaveArray12N(xn4, "Qlc", item.Qlc)
                xn4.NewChild("Etac", mFunctionXml.ReplaceComma(CStr(item.EtaC)))

            Else
                mFunctionXml.XMLSaveArray12N(xn4, "Qle", item.Qle)
                mFunctionXml.XMLSaveArray12N(xn4, "Qlrg", item.Qlrg)
                mFunctionXml.XMLSaveArray12N(xn4, "Qldw", item.Qldw)
                mFunctionXml.XMLSaveArray12N(xn4, "Qlrhdw", item.Qlrhdw)

                mFunctionXml.XMLSaveArray12N(xn4, "Qlda", item.Qlda)
                mFunctionXml.XMLSaveArray12N(xn4, "Qlrhda", item.Qlrhda)

                mFunctionXml.XMLSaveArray12N(xn4, "Qld", item.Qld)
                mFunctionXml.XMLSaveArray12N(xn4, "Qlrhd", item.Qlrhd)
                mFunctionXml.XMLSaveArray12N(xn4, "Qls", item.Qls)

                mFunctionXml.XMLSaveArray12N(xn4, "Qlcp", item.Qlcp)
                mFunctionXml.XMLSaveArray12N(xn4, "Qlrhcp", item.Qlrhcp)
            End If

        End If

        ' Qgnout is written whatever presente is, so it sits between the optional groups.
        mFunctionXml.XMLSaveArray12N(xn4, "Qgnout", item.Qgnout)

        If presente = True Then
            mFunctionXml.XMLSaveArray12N(xn4, "Fk", item.Fk)

            ' EER and Etag use the XMLSaveArray12NSng variant of the helper instead of
            ' XMLSaveArray12N.
            mFunctionXml.XMLSaveArray12NSng(xn4, "EER", item.EERmensile)
            mFunctionXml.XMLSaveArray12NSng(xn4, "Etag", item.RendimentoGeneratore)

            mFunctionXml.XMLSaveArray12N(xn4, "Qdel", item.Qdel)
            mFunctionXml.XMLSaveArray12N(xn4, "Qdelel", item.Qdelel)

            ' fpnren and fpren are single values written as element text, between the monthly
            ' arrays.
            xn4.NewChild("fpnren", mFunctionXml.ReplaceComma(CStr(item.fpnren)))
            xn4.NewChild("fpren", mFunctionXml.ReplaceComma(CStr(item.fpren)))

            mFunctionXml.XMLSaveArray12N(xn4, "QPdel", item.Qpdel)
            mFunctionXml.XMLSaveArray12N(xn4, "QPren", item.Qpren)
            mFunctionXml.XMLSaveArray12N(xn4, "QPtot", item.Qptot)

            mFunctionXml.XMLSaveArray12N(xn4, "Qauxe", item.Qauxe)
            mFunctionXml.XMLSaveArray12N(xn4, "Qauxdvn", item.Qauxdvn)
            mFunctionXml.XMLSaveArray12N(xn4, "Qauxdpo", item.Qauxdpo)
            mFunctionXml.XMLSaveArray12N(xn4, "Qauxd", item.Qauxd)
            mFunctionXml.XMLSaveArray12N(xn4, "Qauxcp", item.Qauxcp)
            mFunctionXml.XMLSaveArray12N(xn4, "Qauxgn", item.Qauxgn)
            mFunctionXml.XMLSaveArray12N(xn4, "QauxTot", item.QauxTot)
            mFunctionXml.XMLSaveArray12N(xn4, "QPauxC_Nren", item.QauxNRenTot)
            mFunctionXml.XMLSaveArray12N(xn4, "QPauxC_Ren", item.QauxRenTot)

            mFunctionXml.XMLSaveArray12N(xn4, "CO2emdel", item.CO2emdel)
            mFunctionXml.XMLSaveArray12N(xn4, "CO2emaux", item.CO2emaux)

            ' Fuel identification is written as plain strings, while the consumption below goes
            ' through the array helper like the other monthly values.
            xn4.NewChild("Combustibile_id192", item.Combustibile_id192)
            xn4.NewChild("Combustibile_Descrizione", item.Combustibile_Descrizione)
            xn4.NewChild("Combustibile_Unita_Misura", item.Combustibile_Unita_Misura)

            mFunctionXml.XMLSaveArray12N(xn4, "Combustibile_Consumo", item.Combustibile_Consumo)
        End If

    End Sub

End Module
