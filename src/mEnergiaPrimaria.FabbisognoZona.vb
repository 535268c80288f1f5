' Computes one zone's primary-energy results for six services: heating, hot water, cooling,
' ventilation, lighting and transport. Each service takes its monthly arrays and totals from one
' of two places. They come unscaled from the zone's own FabbEp when that service is flagged as an
' autonomous system. Otherwise they come from the building-level IEp, scaled by the zone's share
' QU/1000. Values are rounded to whole numbers, summed over the year and turned into a percentage
' ratio, then written into the zone's EPH, EPW, EPC, EPV, EPL and EPT records. Electric
' consumptions are also summed into consumoTerm and mirrored into FabbEp.apec, and both feed
' TotaliCombustibileEpgl for the zone's global fuel list. Everything lives in the shared
' mCalcolo.DatiC, so ScambiH, ScambiC, the Fabb* records and IEp must already be filled before the
' call.
Partial Module mEnergiaPrimaria

    ''' <summary>
    ''' Fills the zone stored under codiceGuid in ZoneT and reports True once it reaches the end, so
    ''' the return value carries no information about the data it found.
    ''' </summary>
    Public Function cFabbisognoEnergiaPrimariaZona(ByVal codiceGuid As String, ByVal descr As String) As Boolean
        '----------------------------------------------------------------------
        ' Dati Utili per Energia Primaria:
        ' riscaldamento
        Dim QHpren(11), QHpren_eff(11), QHCh(11), QHpnren(11), PHPrimo(11), QPhEfEnr(11), QHEres(11) As Double
        ' Heating scalars. QRH keeps its default 0 unless the yearly total used as its divisor is
        ' positive.
        Dim QprenhTot, QpenRh, QaprenhTot, QaprenhTot_eff, QaprenhnrTot, EPmedH, QPHrinnovabiliEl, QPHrinnovari, QRH As Double
        ' acqua calda sanitaria
        Dim CPH(11), QAPren(11), QAPnren(11), PAPrimo(11), QPAEfEnr(11), QAPEres(11) As Double
        Dim QaprenTot, QpenElRaCa, QaprenTotEf, PaprimoTot, PaprimoTotEfEnr, QPACinnovabiliEl, QRW As Double
        ' raffrescamento
        Dim QHCc(11), QHCc_eff(11), QHCl(11), QHleg(11), QHvleg(11), PCPrimo(11) As Double
        Dim QHcFabb, QHcFabbc, QaprenCTot, QaprenCTot_eff, QpenrCTot, QaprenCnrTot, EPmedC, QRC As Double
        ' ventilazione
        Dim QVPaux(11), QVPfabbV(11), QVPfabb(11), QPVF(11) As Double
        Dim QvEFabbTot, QVaprenVtot, QvpnrenVtot, QvEFEnr, QRV As Double
        ' illuminazione
        Dim QhCa(11), QcPri(11), Qc1(11), QPCEfEnr(11) As Double
        Dim QaprenV, QrenT_Il As Double
        ' trasporto
        Dim QThAP(11), QTp(11), QTc(11), QAPENTI(11) As Double
        Dim QrenT_It As Double
        ' consumi ed emissioni
        Dim consumoEneH, consumoEneW, consumoEneC, consumoEneV, consumoEneL, consumoEneT As Double
        ' The CO2 figures are Single, so the Double results of Math.Round are narrowed when stored
        ' in them.
        Dim CO2eqH, CO2eqW, CO2eqC, CO2eqV, CO2eqL, CO2eqT As Single
        ' consumoTerm accumulates the electric consumption of all six services in turn.
        ' consumoAperto is the matching sum taken back from FabbEp.apec at the end.
        Dim consumoTerm, consumoAperto As Double
        ' QU is the zone's share used as a fraction over 1000: with QU = 250, a building value of
        ' 4000 becomes 4000 * 250 / 1000 = 1000 for this zone.
        Dim QU As Double
        ' Reused for every service; each block reloads it from that service's own record before
        ' branching.
        Dim ImpiantoAutonomo As Boolean
        Dim I As Integer

        QHpren = Nothing
        QHpren_eff = Nothing
        ReDim QHpren(11)
        ReDim QHpren_eff(11)
        '-----------------------------------------------------------------------------
        QHpren = mCalcolo.DatiC.ZoneT.Item(codiceGuid).ScambiH.Q
        QHpren_eff = mCalcolo.DatiC.ZoneT.Item(codiceGuid).ScambiH.Qeff
        ImpiantoAutonomo = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRisc.Impianto_Autonomo
        ' Read from the heating record but used as the switch for every service below, for the
        ' per-fuel ApeConvenzionale amounts and for the apec updates.
        Dim ApeConvenzionale As Boolean = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRisc.ApeConvenzionale
        ' Autonomous heating: the zone has its own results in FabbEp, which are copied without the
        ' QU share.
        If ImpiantoAutonomo = True Then
            QHpren = Nothing
            ReDim QHpren(11)
            QHpren = mCalcolo.DatiC.ZoneT.Item(codiceGuid).ScambiH.Q
            QprenhTot = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QHren
            QpenRh = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QHelren
            For I = 0 To 11
                QHpren(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).ScambiH.Q(I)
                ' The local names are shifted against the source fields: FabbEp.QHpren goes into
                ' QHpnren, and FabbEp.QHpnren goes into PHPrimo. They are stored below as
                ' EPH.Qpren and EPH.Qpnren, so source and destination field names match.
                QHCh(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QHC(I)
                QHpnren(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QHpren(I)
                PHPrimo(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QHpnren(I)
                QPhEfEnr(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QHptot(I)
                QHEres(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QHEres(I)
            Next
            consumoEneH = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoENEL.CEnelH
            CO2eqH = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.CO2eqH
            ' The zone's heating fuel collection becomes the very collection held in
            ' FabbEp.ConsumoH, not a rebuilt one.
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Consumo = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoH
        Else
            ' Centralised heating: the entered share QM is used when non-zero, otherwise the
            ' calculated share QMCalc. A zero in both scales every building value below to zero.
            QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRisc.QMill.QM
            If QU = 0 Then
                QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRisc.QMill.QMCalc
            End If
            For I = 0 To 11
                ' Building-level values, still unscaled here. They are multiplied by QU / 1000 a
                ' few lines further on.
                QHCh(I) = mCalcolo.DatiC.IEp.QHC(I)
                QHpnren(I) = mCalcolo.DatiC.IEp.QHpren(I)
                PHPrimo(I) = mCalcolo.DatiC.IEp.QHpnren(I)
                QPhEfEnr(I) = mCalcolo.DatiC.IEp.QHptot(I)
                QHEres(I) = mCalcolo.DatiC.IEp.QHEres(I)
            Next
            QprenhTot = mCalcolo.DatiC.IEp.QHren
            QpenRh = mCalcolo.DatiC.IEp.QHelren
            consumoEneH = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelH
            CO2eqH = mCalcolo.DatiC.IEp.CO2eqH
            ' Totals and monthly values are scaled before rounding. For example, QHren = 12345
            ' with QU = 200 gives 2469 here, and the rounding step leaves 2469.
            QprenhTot = (QprenhTot * QU) / 1000
            QpenRh = (QpenRh * QU) / 1000
            For I = 0 To 11
                QHEres(I) = (QHEres(I) * QU) / 1000
                QHCh(I) = (QHCh(I) * QU) / 1000
                QHpnren(I) = (QHpnren(I) * QU) / 1000
                PHPrimo(I) = (PHPrimo(I) * QU) / 1000
                QPhEfEnr(I) = (QPhEfEnr(I) * QU) / 1000
            Next
            ' Each building fuel entry becomes a new consumo added to EPH.Consumo under a fresh
            ' GUID key, with its amount scaled by QU and rounded to 3 decimals. Its
            ' ApeConvenzionale amount repeats that figure, or is 0 for a conventional APE.
            For Each H In mCalcolo.DatiC.IEp.ConsumoH
                ' consumoEneH is only a loop temporary here; the electric heating consumption is
                ' recomputed after the loop.
                consumoEneH = H.Value.CombustibileConsumo
                consumoEneH = Math.Round((consumoEneH * QU) / 1000, 3)
                Dim ConsumoEneAper As New consumo
                ConsumoEneAper.combustibileId192 = H.Value.combustibileId192
                ConsumoEneAper.combustibileDescrizione = H.Value.combustibileDescrizione
                ConsumoEneAper.CombustibileUM = H.Value.CombustibileUM
                ConsumoEneAper.CombustibileConsumo = consumoEneH

                If ApeConvenzionale = False Then
                    ConsumoEneAper.ApeConvenzionale = consumoEneH
                Else
                    ConsumoEneAper.ApeConvenzionale = 0
                End If
                mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Consumo.Add(common.getGUID(), ConsumoEneAper)
                ConsumoEneAper = Nothing
            Next

            ' The electric consumption and CO2 are scaled and rounded to 3 decimals, e.g.
            ' 1234.5678 * 300 / 1000 = 370.37034, stored as 370.37.
            consumoEneH = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelH : consumoEneH = Math.Round((consumoEneH * QU) / 1000, 3)
            CO2eqH = mCalcolo.DatiC.IEp.CO2eqH : CO2eqH = Math.Round((CO2eqH * QU) / 1000, 3)
            ' The zone's heating fuel collection is replaced by what SommaCombustibiliUguali
            ' returns for it.
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Consumo = SommaCombustibiliUguali(mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Consumo, 0)
        End If
        '---------------------------------
        QprenhTot = Math.Round(QprenhTot, 0)
        QpenRh = Math.Round(QpenRh, 0)
        For I = 0 To 11
            QHpren(I) = Math.Round(QHpren(I), 0)
            QHpren_eff(I) = Math.Round(QHpren_eff(I), 0)
            QHCh(I) = Math.Round(QHCh(I), 0)
            QHpnren(I) = Math.Round(QHpnren(I), 0)
            PHPrimo(I) = Math.Round(PHPrimo(I), 0)
            QPhEfEnr(I) = Math.Round(QPhEfEnr(I), 0)
            QHEres(I) = Math.Round(QHEres(I), 0)
        Next
        '-------------------
        QaprenhTot = mFunctionCalc1.SumRange(QHpren, 0, 12)
        QaprenhTot_eff = mFunctionCalc1.SumRange(QHpren_eff, 0, 12)
        QaprenhnrTot = mFunctionCalc1.SumRange(QHpnren, 0, 12)
        EPmedH = mFunctionCalc1.SumRange(PHPrimo, 0, 12)
        QPHrinnovabiliEl = mFunctionCalc1.SumRange(QPhEfEnr, 0, 12)
        QPHrinnovari = mFunctionCalc1.SumRange(QHCh, 0, 12)
        ' The ratio compares the total of QHpnren (source field QHpren) with the total of QPhEfEnr
        ' (source QHptot) as a percentage to 4 decimals: 300 / 1200 * 100 = 25. When the
        ' denominator is zero QRH stays 0, which avoids a division by zero.
        If QPHrinnovabiliEl > 0 Then
            QRH = Math.Round((QaprenhnrTot / QPHrinnovabiliEl) * 100, 4)
        End If
        ' Every EPH field below holds an array reference or a rounded total computed above.
        ' Readers of EPH therefore see the rounded values.
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.ImpiantoAutonomo = ImpiantoAutonomo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Q = QHpren
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Q_eff = QHpren_eff
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qt = QaprenhTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qteff = QaprenhTot_eff
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qc = QHCh
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qct = QPHrinnovari
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qren = QprenhTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qelren = QpenRh
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qpren = QHpnren
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qpnren = PHPrimo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qptot = QPhEfEnr
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.QrenT = QaprenhnrTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.QP_Eres = QHEres
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.QNrenT = EPmedH
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.Qtot = QPHrinnovabiliEl
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.QR = QRH
        '
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.ConsumoENEL.CEnelH = consumoEneH
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH.CO2eq = CO2eqH
        '
        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.Qht = QaprenhTot
        End If

        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelH = consumoEneH
        End If
        ' Heating starts the running electric total; the other services are added in the same
        ' order as they are computed.
        consumoTerm = consumoEneH

        ' acqua calda sanitaria
        CPH = Nothing
        ReDim CPH(11)
        CPH = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbACS.QhW

        ' Hot water uses its own autonomy flag from FabbACS, independent of the heating flag.
        ImpiantoAutonomo = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbACS.Impianto_Autonomo
        If ImpiantoAutonomo = True Then
            QaprenTot = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QWren
            QpenElRaCa = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QWelren
            For I = 0 To 11
                QAPren(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QWC(I)
                QAPnren(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QWpren(I)
                PAPrimo(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QWpnren(I)
                QPAEfEnr(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QWptot(I)
                QAPEres(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QWEres(I)
            Next
            consumoEneW = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoENEL.CEnelW
            CO2eqW = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.CO2eqW
            ' As with heating, the zone's hot-water fuel collection is the collection held in
            ' FabbEp.ConsumoW.
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Consumo = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoW
        Else
            ' Same share selection as for heating, but from the hot-water QMill record, so each
            ' service can split the building differently.
            QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbACS.QMill.QM
            If QU = 0 Then
                QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbACS.QMill.QMCalc
            End If
            QaprenTot = mCalcolo.DatiC.IEp.QWren
            QpenElRaCa = mCalcolo.DatiC.IEp.QWelren
            For I = 0 To 11
                QAPren(I) = mCalcolo.DatiC.IEp.QWC(I)
                QAPnren(I) = mCalcolo.DatiC.IEp.QWpren(I)
                PAPrimo(I) = mCalcolo.DatiC.IEp.QWpnren(I)
                QPAEfEnr(I) = mCalcolo.DatiC.IEp.QWptot(I)
                QAPEres(I) = mCalcolo.DatiC.IEp.QWEres(I)
            Next
            consumoEneW = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelW
            CO2eqW = mCalcolo.DatiC.IEp.CO2eqW
            ' Scaling by the hot-water share, e.g. QWren = 8000 with QU = 125 gives 1000.
            QaprenTot = (QaprenTot * QU) / 1000
            QpenElRaCa = (QpenElRaCa * QU) / 1000
            For I = 0 To 11
                QAPren(I) = (QAPren(I) * QU) / 1000
                QAPnren(I) = (QAPnren(I) * QU) / 1000
                PAPrimo(I) = (PAPrimo(I) * QU) / 1000
                QPAEfEnr(I) = (QPAEfEnr(I) * QU) / 1000
                QAPEres(I) = (QAPEres(I) * QU) / 1000
            Next
            ' Same per-fuel construction as for heating, filling EPW.Consumo from IEp.ConsumoW.
            For Each H In mCalcolo.DatiC.IEp.ConsumoW
                consumoEneW = H.Value.CombustibileConsumo
                consumoEneW = Math.Round((consumoEneW * QU) / 1000, 3)
                Dim ConsumoAW As New consumo
                ConsumoAW.combustibileId192 = H.Value.combustibileId192
                ConsumoAW.combustibileDescrizione = H.Value.combustibileDescrizione
                ConsumoAW.CombustibileUM = H.Value.CombustibileUM
                ConsumoAW.CombustibileConsumo = consumoEneW
                If ApeConvenzionale = False Then
                    ConsumoAW.ApeConvenzionale = consumoEneW
                Else
                    ConsumoAW.ApeConvenzionale = 0
                End If
                mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Consumo.Add(common.getGUID(), ConsumoAW)
                ConsumoAW = Nothing
            Next
            ' Electric hot-water consumption and CO2 are scaled and rounded to 3 decimals after
            ' the loop, replacing the loop temporary.
            consumoEneW = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelW : consumoEneW = Math.Round((consumoEneW * QU) / 1000, 3)
            CO2eqW = mCalcolo.DatiC.IEp.CO2eqW : CO2eqW = Math.Round((CO2eqW * QU) / 1000, 3)
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Consumo = SommaCombustibiliUguali(mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Consumo, 0)
        End If
        ' This rounding covers the two totals and four monthly arrays. QAPren and CPH keep their
        ' unrounded values.
        QaprenTot = (Math.Round(QaprenTot, 0))
        QpenElRaCa = (Math.Round(QpenElRaCa, 0))
        For I = 0 To 11
            QAPnren(I) = Math.Round(QAPnren(I), 0)
            PAPrimo(I) = Math.Round(PAPrimo(I), 0)
            QPAEfEnr(I) = Math.Round(QPAEfEnr(I), 0)
            QAPEres(I) = Math.Round(QAPEres(I), 0)
        Next
        ' The yearly need total comes from CPH and is stored as both Qt and Qteff, because hot
        ' water has no separate effective series here.
        QaprenTotEf = mFunctionCalc1.SumRange(CPH, 0, 12)
        PaprimoTot = mFunctionCalc1.SumRange(QAPnren, 0, 12)
        PaprimoTotEfEnr = mFunctionCalc1.SumRange(PAPrimo, 0, 12)
        QPACinnovabiliEl = mFunctionCalc1.SumRange(QPAEfEnr, 0, 12)
        ' QRW = total of QAPnren over total of QPAEfEnr, as a percentage. It stays 0 when that
        ' denominator is not positive.
        If QPACinnovabiliEl > 0 Then
            QRW = Math.Round((PaprimoTot / QPACinnovabiliEl) * 100, 4)
        End If
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.ImpiantoAutonomo = ImpiantoAutonomo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Q = CPH
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Q_eff = CPH
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qt = QaprenTotEf
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qteff = QaprenTotEf
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qc = QAPren
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qren = QaprenTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qelren = QpenElRaCa
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qpren = QAPnren
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qpnren = PAPrimo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qptot = QPAEfEnr
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.QrenT = PaprimoTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.QP_Eres = QAPEres
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.QNrenT = PaprimoTotEfEnr
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.Qtot = QPACinnovabiliEl
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.QR = QRW
        '---------
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.ConsumoENEL.CEnelW = consumoEneW
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW.CO2eq = CO2eqW
        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelW = consumoEneW
        End If
        ' consumoTerm now holds heating plus hot-water electric consumption.
        consumoTerm = consumoTerm + consumoEneW

        ' raffrescamento
        QHCc = Nothing
        QHCc_eff = Nothing
        ReDim QHCc(11)
        ReDim QHCc_eff(11)
        For I = 0 To 11
            QHCc(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).ScambiC.Q1(I)
            QHCc_eff(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).ScambiC.Q1eff(I)
        Next
        ' The cooling autonomy flag comes from FabbRaff.
        ImpiantoAutonomo = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRaff.Impianto_Autonomo
        If ImpiantoAutonomo = True Then
            QHcFabb = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QCren
            QHcFabbc = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QCelren
            For I = 0 To 11
                QHCl(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QCC(I)
                QHleg(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QCpren(I)
                QHvleg(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QCpnren(I)
                PCPrimo(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QCptot(I)
            Next
            consumoEneC = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoENEL.CEnelC
            CO2eqC = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.CO2eqC
            ' The zone's cooling fuel collection is the FabbEp.ConsumoC collection itself.
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Consumo = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoC
        Else
            ' Cooling share, QM with QMCalc as fallback when QM is zero.
            QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRaff.QMill.QM
            If QU = 0 Then
                QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRaff.QMill.QMCalc
            End If
            QHcFabb = mCalcolo.DatiC.IEp.QCren
            QHcFabbc = mCalcolo.DatiC.IEp.QCelren

            For I = 0 To 11
                QHCl(I) = mCalcolo.DatiC.IEp.QCC(I)
                QHleg(I) = mCalcolo.DatiC.IEp.QCpren(I)
                QHvleg(I) = mCalcolo.DatiC.IEp.QCpnren(I)
                PCPrimo(I) = mCalcolo.DatiC.IEp.QCptot(I)
            Next
            consumoEneC = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelC
            CO2eqC = mCalcolo.DatiC.IEp.CO2eqC
            ' Scaling by the cooling share, e.g. QCren = 5000 with QU = 400 gives 2000.
            QHcFabb = QHcFabb * QU / 1000
            QHcFabbc = QHcFabbc * QU / 1000
            For I = 0 To 11
                QHCl(I) = QHCl(I) * QU / 1000
                QHleg(I) = QHleg(I) * QU / 1000
                QHvleg(I) = QHvleg(I) * QU / 1000
                PCPrimo(I) = PCPrimo(I) * QU / 1000
            Next
            ' Same per-fuel construction, filling EPC.Consumo from IEp.ConsumoC.
            For Each H In mCalcolo.DatiC.IEp.ConsumoC
                consumoEneC = H.Value.CombustibileConsumo
                consumoEneC = Math.Round((consumoEneC * QU) / 1000, 3)
                Dim ConsumoEneWi As New consumo
                ConsumoEneWi.combustibileId192 = H.Value.combustibileId192
                ConsumoEneWi.combustibileDescrizione = H.Value.combustibileDescrizione
                ConsumoEneWi.CombustibileUM = H.Value.CombustibileUM
                ConsumoEneWi.CombustibileConsumo = consumoEneC
                If ApeConvenzionale = False Then
                    ConsumoEneWi.ApeConvenzionale = consumoEneC
                Else
                    ConsumoEneWi.ApeConvenzionale = 0
                End If
                mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Consumo.Add(common.getGUID(), ConsumoEneWi)
                ConsumoEneWi = Nothing
            Next
            consumoEneC = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelC : consumoEneC = Math.Round((consumoEneC * QU) / 1000, 3)
            CO2eqC = mCalcolo.DatiC.IEp.CO2eqC : CO2eqC = Math.Round((CO2eqC * QU) / 1000, 3)
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Consumo = SommaCombustibiliUguali(mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Consumo, 0)
        End If

        ' QHCl is not in this rounding loop and is stored as EPC.Qc with its scaled decimals.
        QHcFabb = (Math.Round(QHcFabb, 0))
        QHcFabbc = (Math.Round(QHcFabbc, 0))
        For I = 0 To 11
            QHCc(I) = Math.Round(QHCc(I), 0)
            QHCc_eff(I) = Math.Round(QHCc_eff(I), 0)
            QHleg(I) = Math.Round(QHleg(I), 0)
            QHvleg(I) = Math.Round(QHvleg(I), 0)
            PCPrimo(I) = Math.Round(PCPrimo(I), 0)
        Next
        '-----
        QaprenCTot = mFunctionCalc1.SumRange(QHCc, 0, 12)
        QaprenCTot_eff = mFunctionCalc1.SumRange(QHCc_eff, 0, 12)
        QpenrCTot = mFunctionCalc1.SumRange(QHleg, 0, 12)
        QaprenCnrTot = mFunctionCalc1.SumRange(QHvleg, 0, 12)
        EPmedC = mFunctionCalc1.SumRange(PCPrimo, 0, 12)
        ' QRC = total of QHleg (source QCpren) over total of PCPrimo (source QCptot), as a
        ' percentage. It stays 0 when that total is not positive.
        If EPmedC > 0 Then
            QRC = Math.Round((QpenrCTot / EPmedC) * 100, 4)
        End If
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.ImpiantoAutonomo = ImpiantoAutonomo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Q = QHCc
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Q_eff = QHCc_eff
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qt = QaprenCTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qteff = QaprenCTot_eff
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qc = QHCl
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qren = QHcFabb
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qelren = QHcFabbc
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qpren = QHleg
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qpnren = QHvleg
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qptot = PCPrimo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.QrenT = QpenrCTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.QNrenT = QaprenCnrTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.Qtot = EPmedC
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.QR = QRC
        '''
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.ConsumoENEL.CEnelC = consumoEneC
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC.CO2eq = CO2eqC

        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.Qct = QaprenCTot
        End If

        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelC = consumoEneC
        End If
        ' The cooling electric consumption joins the running total.
        consumoTerm = consumoTerm + consumoEneC

        ' ventilazione
        ImpiantoAutonomo = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbRisc.ImpiantoAutonomoV

        If ImpiantoAutonomo = True Then
            ' Whatever is read here is replaced by the sum of QVPaux a few lines below.
            QvEFabbTot = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QVelren
            For I = 0 To 11
                QVPaux(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QVaux(I)
                QVPfabbV(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QVpren(I)
                QVPfabb(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QVpnren(I)
                QPVF(I) = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.QVptot(I)
            Next
            consumoEneV = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoENEL.CEnelV
            CO2eqV = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.CO2eqV

            ' Ventilation keeps no per-fuel collection; only the electric figure is set. It is
            ' written again with the same value after the branch.
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.ConsumoENEL.CEnelV = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.ConsumoENEL.CEnelV
        Else
            QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbVent.QMill.QM
            If QU = 0 Then
                QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbVent.QMill.QMCalc
            End If
            QvEFabbTot = mCalcolo.DatiC.IEp.QVelren
            For I = 0 To 11
                QVPaux(I) = mCalcolo.DatiC.IEp.QVaux(I)
                QVPfabbV(I) = mCalcolo.DatiC.IEp.QVpren(I)
                QVPfabb(I) = mCalcolo.DatiC.IEp.QVpnren(I)
                QPVF(I) = mCalcolo.DatiC.IEp.QVptot(I)
            Next
            consumoEneV = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelV
            CO2eqV = mCalcolo.DatiC.IEp.CO2eqV
            ' Scaling by the ventilation share, e.g. 600 * 500 / 1000 = 300 per month.
            For I = 0 To 11
                QVPaux(I) = QVPaux(I) * QU / 1000
                QVPfabbV(I) = QVPfabbV(I) * QU / 1000
                QVPfabb(I) = QVPfabb(I) * QU / 1000
                QPVF(I) = QPVF(I) * QU / 1000
            Next
            ' Re-reads the unscaled building value before scaling, so the value read just above is
            ' not scaled twice.
            consumoEneV = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelV
            consumoEneV = Math.Round((consumoEneV * QU) / 1000, 3)
            CO2eqV = mCalcolo.DatiC.IEp.CO2eqV : CO2eqV = Math.Round((CO2eqV * QU) / 1000, 3)
        End If
        For I = 0 To 11
            QVPaux(I) = Math.Round(QVPaux(I), 0)
            QVPfabbV(I) = Math.Round(QVPfabbV(I), 0)
            QVPfabb(I) = Math.Round(QVPfabb(I), 0)
            QPVF(I) = Math.Round(QPVF(I), 0)
        Next
        ' Both branches end up with QvEFabbTot equal to the yearly sum of the rounded QVaux
        ' months.
        QvEFabbTot = mFunctionCalc1.SumRange(QVPaux, 0, 12)
        QVaprenVtot = mFunctionCalc1.SumRange(QVPfabbV, 0, 12)
        QvpnrenVtot = mFunctionCalc1.SumRange(QVPfabb, 0, 12)
        QvEFEnr = mFunctionCalc1.SumRange(QPVF, 0, 12)
        '
        QvEFabbTot = Math.Round(QvEFabbTot, 0)
        ' QRV = total of QVPfabbV (source QVpren) over total of QPVF (source QVptot), as a
        ' percentage. It stays 0 when that total is not positive.
        If QvEFEnr > 0 Then
            QRV = Math.Round((QVaprenVtot / QvEFEnr) * 100, 4)
        End If
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.ImpiantoAutonomo = ImpiantoAutonomo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.Q = QVPaux
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.Qelren = QvEFabbTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.Qpren = QVPfabbV
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.Qpnren = QVPfabb
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.Qptot = QPVF
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.QrenT = QVaprenVtot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.QNrenT = QvpnrenVtot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.Qtot = QvEFEnr
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.QR = QRV
        '
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.ConsumoENEL.CEnelV = consumoEneV
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPV.CO2eq = CO2eqV
        ' The ventilation electric consumption joins the running total.
        consumoTerm = consumoTerm + consumoEneV
        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelV = consumoEneV
        End If

        ' illuminazione
        QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).Fill.QMill.QM
        If QU = 0 Then
            QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).Fill.QMill.QMCalc
        End If
        ' Reuses the hot-water variable. Its scaled and rounded value is replaced by the sum of
        ' QhCa before being stored.
        QpenElRaCa = mCalcolo.DatiC.IEp.QLelren
        For I = 0 To 11
            QhCa(I) = mCalcolo.DatiC.IEp.QLaux(I)
            QcPri(I) = mCalcolo.DatiC.IEp.QLpren(I)
            Qc1(I) = mCalcolo.DatiC.IEp.QLpnren(I)
            QPCEfEnr(I) = mCalcolo.DatiC.IEp.QLptot(I)
        Next
        consumoEneL = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelL
        CO2eqL = mCalcolo.DatiC.IEp.CO2eqL
        QpenElRaCa = (QpenElRaCa * QU) / 1000
        For I = 0 To 11
            QhCa(I) = (QhCa(I) * QU) / 1000
            QcPri(I) = (QcPri(I) * QU) / 1000
            Qc1(I) = (Qc1(I) * QU) / 1000
            QPCEfEnr(I) = (QPCEfEnr(I) * QU) / 1000
        Next
        ' Electric lighting consumption and CO2 are scaled and rounded to 3 decimals, e.g. 90 *
        ' 250 / 1000 = 22.5.
        consumoEneL = Math.Round((consumoEneL * QU) / 1000, 3)
        CO2eqL = Math.Round((CO2eqL * QU) / 1000, 3)
        QpenElRaCa = Math.Round(QpenElRaCa, 0)
        For I = 0 To 11
            QhCa(I) = Math.Round(QhCa(I), 0)
            QcPri(I) = Math.Round(QcPri(I), 0)
            Qc1(I) = Math.Round(Qc1(I), 0)
            QPCEfEnr(I) = Math.Round(QPCEfEnr(I), 0)
        Next
        QpenElRaCa = mFunctionCalc1.SumRange(QhCa, 0, 12)
        QaprenV = mFunctionCalc1.SumRange(QcPri, 0, 12)
        ' Reuses the cooling total variables. EPC already holds the cooling values, so the
        ' lighting sums here do not change EPC.
        QaprenCnrTot = mFunctionCalc1.SumRange(Qc1, 0, 12)
        QaprenCTot = mFunctionCalc1.SumRange(QPCEfEnr, 0, 12)
        ' QrenT_Il = total of QcPri over total of QPCEfEnr, as a percentage. It stays 0 when that
        ' total is not positive.
        If QaprenCTot > 0 Then
            QrenT_Il = Math.Round((QaprenV / QaprenCTot) * 100, 4)
        End If
        ' ImpiantoAutonomo still holds the ventilation flag at this point, and that is the value
        ' recorded for lighting.
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.ImpiantoAutonomo = ImpiantoAutonomo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.Q = QhCa
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.Qelren = QpenElRaCa
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.Qpren = QcPri
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.Qpnren = Qc1
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.Qptot = QPCEfEnr
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.QrenT = QaprenV
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.QNrenT = QaprenCnrTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.Qtot = QaprenCTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.QR = QrenT_Il
        '*****************************************
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.ConsumoENEL.CEnelL = consumoEneL
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPL.CO2eq = CO2eqL
        ' The lighting electric consumption joins the running total.
        consumoTerm = consumoTerm + consumoEneL
        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelL = consumoEneL
        End If

        ' trasporto
        QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FTrasp.QMill.QM
        If QU = 0 Then
            QU = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FTrasp.QMill.QMCalc
        End If
        QpenElRaCa = mCalcolo.DatiC.IEp.QTelren
        For I = 0 To 11
            QThAP(I) = mCalcolo.DatiC.IEp.QTaux(I)
            QTp(I) = mCalcolo.DatiC.IEp.QTpren(I)
            QTc(I) = mCalcolo.DatiC.IEp.QTpnren(I)
            QAPENTI(I) = mCalcolo.DatiC.IEp.QTptot(I)
        Next
        consumoEneT = mCalcolo.DatiC.IEp.ConsumoENEL.CEnelT
        CO2eqT = mCalcolo.DatiC.IEp.CO2eqT
        QpenElRaCa = (QpenElRaCa * QU) / 1000
        For I = 0 To 11
            QThAP(I) = (QThAP(I) * QU) / 1000
            QTp(I) = (QTp(I) * QU) / 1000
            QTc(I) = (QTc(I) * QU) / 1000
            QAPENTI(I) = (QAPENTI(I) * QU) / 1000
        Next
        consumoEneT = Math.Round((consumoEneT * QU) / 1000, 3)
        CO2eqT = Math.Round((CO2eqT * QU) / 1000, 3)
        QpenElRaCa = Math.Round(QpenElRaCa, 0)
        For I = 0 To 11
            QThAP(I) = Math.Round(QThAP(I), 0)
            QTp(I) = Math.Round(QTp(I), 0)
            QTc(I) = Math.Round(QTc(I), 0)
            QAPENTI(I) = Math.Round(QAPENTI(I), 0)
        Next
        ' As for lighting, the electric total stored is the sum of the rounded QTaux months, not
        ' the scaled QTelren value.
        QpenElRaCa = mFunctionCalc1.SumRange(QThAP, 0, 12)
        QaprenV = mFunctionCalc1.SumRange(QTp, 0, 12)
        QaprenCnrTot = mFunctionCalc1.SumRange(QTc, 0, 12)
        QaprenCTot = mFunctionCalc1.SumRange(QAPENTI, 0, 12)
        ' QrenT_It = total of QTp over total of QAPENTI, as a percentage. It stays 0 when that
        ' total is not positive.
        If QaprenCTot > 0 Then
            QrenT_It = Math.Round(QaprenV / QaprenCTot * 100, 4)
        End If
        ' Transport also records the ventilation autonomy flag still held in ImpiantoAutonomo.
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.ImpiantoAutonomo = ImpiantoAutonomo
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.Q = QThAP
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.Qelren = QpenElRaCa
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.Qpren = QTp
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.Qpnren = QTc
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.Qptot = QAPENTI
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.QrenT = QaprenV
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.QNrenT = QaprenCnrTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.Qtot = QaprenCTot
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.QR = QrenT_It
        '''''''
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.ConsumoENEL.CEnelT = consumoEneT
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPT.CO2eq = CO2eqT
        ' consumoTerm now sums the six electric consumptions.
        consumoTerm = consumoTerm + consumoEneT
        If ApeConvenzionale = False Then
            mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelT = consumoEneT
        End If
        ' With a non-conventional APE, every apec field was set in this call to the same value
        ' added to consumoTerm, so both sums agree. For example, H = 10, W = 2, C = 3, V = 1, L =
        ' 4, T = 0 gives 20 for each.
        If ApeConvenzionale = False Then
            consumoAperto = mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelH + mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelW + mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelC + mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelV + mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelL + mCalcolo.DatiC.ZoneT.Item(codiceGuid).FabbEp.apec.consumoenel.CEnelT
        Else
            consumoAperto = 0
        End If

        ' The zone's global fuel list is built from the two electric sums and the heating, cooling
        ' and hot-water records. Ventilation, lighting and transport reach it only through their
        ' electric amounts in those sums.
        mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPglobale.Consumo = TotaliCombustibileEpgl(consumoTerm, consumoAperto, mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPH, mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPC, mCalcolo.DatiC.ZoneT.Item(codiceGuid).EPW)

        ' The function reaches this point whenever no exception is thrown above, so it returns
        ' True in every such case.
        cFabbisognoEnergiaPrimariaZona = True
    End Function
End Module
