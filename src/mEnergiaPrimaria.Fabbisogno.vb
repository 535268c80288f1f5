' Computes monthly primary energy, renewable shares, CO2 and fuel-consumption records, first per
' thermal zone and then for the centralised building systems. It reads building-level electrical
' arrays from DatiC.IEnel, then walks DatiC.ZoneT once to total each zone's own generators and to
' take autonomous zones out of the building arrays. It then splits on-site PV and cogeneration
' output over what remains. A second zone pass, plus DatiC.IRisc, DatiC.IACS and DatiC.IRaff, adds
' the non-autonomous systems to the building totals. Results go to each zone's FabbEp and to
' DatiC.IEp; Option Compare Text makes the fuel-id string tests case-insensitive.
Option Compare Text

Partial Module mEnergiaPrimaria

    ''' <summary>
    ''' The whole calculation sits in this one function, and the only return statement gives True,
    ''' so callers learn of problems only through exceptions raised by the objects it reads. It only
    ''' reads monthly values already stored on the zone, generator and Enel objects and appends
    ''' consumo records to the Consumo collections, so each call adds a new set of records.
    ''' </summary>
    Public Function cFabbisognoEnergiaPrimaria(ByVal fDetrazioneAutoconsumo As Boolean) As Boolean

        ' Every array declared here has twelve slots, indexed by Mese from 0 to 11, one per month.
        ' The Q?Aux families are read from the ...ElAux arrays by service (h, w, c, l, v, t) and
        ' the Q?AuxGen families from the ...ElGen arrays for h, w and c. The Z suffix marks the
        ' per-zone copy, which is reloaded on each pass of the first zone loop.
        Dim QhDel(11) As Double
        Dim QwDel(11) As Double
        Dim QcDel(11) As Double
        Dim QhAux(11) As Double 'Fabbisogno Energetico per la climatizzazione invernale
        Dim QwAux(11) As Double 'Fabbisogno Energetico per l'acqua calda sanitaria
        Dim QcAux(11) As Double 'Fabbisogno Energetico per la climatizzazione estiva
        ' The CTS1 copies start equal to the building-level Aux and Gen values. When suddPer is 3
        ' they lose the contribution of each zone whose QMXEL is 0. They are read only to build
        ' the Ctot denominator of the building PV split further down.
        Dim QhAuxCTS1(11) As Double
        Dim QwAuxCTS1(11) As Double
        Dim QcAuxCTS1(11) As Double
        Dim QlAux(11) As Double 'Fabbisogno Energetico per l'illuminazione
        Dim QvAux(11) As Double 'Fabbisogno Energetico per la ventilazione
        Dim QtAux(11) As Double 'Fabbisogno Energetico per il trasporto
        ' The Rete arrays hold the Z or building values minus a proportional share of cogeneration
        ' output (QelCg plus Qelcgren). Without that production they are plain copies. They feed
        ' the fpelren terms of the primary-energy sums and the Ren totals.
        Dim QhAuxRete(11) As Double
        Dim QwAuxRete(11) As Double
        Dim QcAuxRete(11) As Double
        Dim QlAuxRete(11) As Double
        Dim QvAuxRete(11) As Double
        Dim QtAuxRete(11) As Double
        Dim QhAuxZ(11) As Double
        Dim QwAuxZ(11) As Double
        Dim QcAuxZ(11) As Double
        Dim QlAuxZ(11) As Double
        Dim QvAuxZ(11) As Double
        Dim QtAuxZ(11) As Double
        Dim QhAuxGen(11) As Double
        Dim QwAuxGen(11) As Double
        Dim QcAuxGen(11) As Double
        Dim QhAuxGenCTS1(11) As Double
        Dim QwAuxGenCTS1(11) As Double
        Dim QcAuxGenCTS1(11) As Double
        Dim QhAuxGenRete(11) As Double
        Dim QwAuxGenRete(11) As Double
        Dim QcAuxGenRete(11) As Double
        Dim QhAuxGenZ(11) As Double
        Dim QwAuxGenZ(11) As Double
        Dim QcAuxGenZ(11) As Double

        'elettrico prodotto
        Dim QelPv(11) As Double
        ' QelPv, QelCg and Qelcgren hold on-site production. QprodElEn is their monthly sum, used
        ' for the building PV split, and EELPVExp receives the monthly production left over once
        ' consumption is covered.
        Dim QelCg(11) As Double
        Dim Qelcgren(11) As Double
        Dim QprodElEn(11) As Double
        Dim EELPVExp(11) As Double

        'Dati area esposizione meno il fotovoltaico
        Dim qhelgrAuto(11) As Double
        ' The ...Auto and qfvupres... arrays are self-consumed electricity shares per service.
        ' They are first read from the FV objects and later recomputed at building level; the Z
        ' versions are per zone, and the Tot versions add up the zones that have on-site
        ' electricity.
        Dim qwelgrAuto(11) As Double
        Dim qcelgrAuto(11) As Double
        Dim qlelgridAuto(11) As Double
        Dim qvelgridAuto(11) As Double
        Dim qtelgridAuto(11) As Double
        Dim qfvupresh(11) As Double
        Dim qfvupresw(11) As Double
        Dim qfvupresc(11) As Double

        Dim qhelgrAutoZ(11) As Double
        Dim qwelgrAutoZ(11) As Double
        Dim qcelgrAutoZ(11) As Double
        Dim qlelgridAutoZ(11) As Double
        Dim qvelgridAutoZ(11) As Double
        Dim qtelgridAutoZ(11) As Double
        Dim qfvupreshZ(11) As Double
        Dim qfvupreswZ(11) As Double
        Dim qfvuprescZ(11) As Double

        Dim qhelgrAutoTot(11) As Double
        Dim qwelgrAutoTot(11) As Double
        Dim qcelgrAutoTot(11) As Double
        Dim qlelgridAutoTot(11) As Double
        Dim qvelgridAutoTot(11) As Double
        Dim qtelgridAutoTot(11) As Double
        Dim qfvupreshTot(11) As Double
        Dim qfvupreswTot(11) As Double
        Dim qfvuprescTot(11) As Double

        ' Ctot is the month's total electric demand being shared out, and ElarB is the part of it
        ' covered by on-site production, capped at Ctot.
        Dim Ctot As Double
        Dim ElarB As Double
        Dim QPhAux(11) As Double
        Dim QPwAux(11) As Double
        Dim QPcAux(11) As Double
        Dim QPlAux(11) As Double
        Dim QPvAux(11) As Double
        Dim QPtAux(11) As Double
        ' Qp is the monthly non-renewable primary energy of heating plus DHW, floored at zero.
        Dim Qp(11) As Double
        Dim Mese As Integer
        Dim valore As Double = 0
        Dim ConsumoEl As Double
        ' fpren is read per generator or per cooling system, and only its sign is used: above
        ' zero, the QPren of that generator is also counted in the Ren totals.
        Dim fpren As Single

        Dim totCO2eqH As Double
        Dim totCO2eqW As Double
        Dim totCO2eq As Double
        Dim totCO2eqC As Double = 0
        Dim totCO2eqL As Double = 0
        Dim totCO2eqV As Double = 0
        Dim totCO2eqT As Double = 0
        Dim CO2EqRisc As Double
        Dim CO2EqACS As Double
        Dim CO2EqZona As Double
        Dim CO2EqRaff As Double
        Dim CO2EqL As Double
        Dim CO2EqV As Double
        Dim CO2EqT As Double = 0
        Dim QhAuxEne As Double
        Dim QwAuxEne As Double
        Dim QlAuxEne As Double
        Dim QvAuxEne As Double
        Dim QcAuxEne As Double
        Dim QtrAuxEne As Double = 0

        ' Ren collects renewable primary energy, ElRen the self-consumed on-site electricity, Pren
        ' the renewable primary energy and Ptot the total primary energy, per service. The Eres
        ' arrays sum the GenPdc QpEres values.
        Dim QhRen(11) As Double
        Dim QwRen(11) As Double
        Dim QcRen(11) As Double
        Dim QhElRen(11) As Double
        Dim QwElRen(11) As Double
        Dim QcElRen(11) As Double
        Dim QlElRen(11) As Double
        Dim QvElRen(11) As Double
        Dim QtElRen(11) As Double
        Dim QhPren(11) As Double
        Dim QwPren(11) As Double
        Dim QcPren(11) As Double
        Dim QlPren(11) As Double
        Dim QvPren(11) As Double
        Dim QtPren(11) As Double
        Dim EpH(11) As Double
        Dim EpW(11) As Double
        Dim EpC(11) As Double
        Dim EpL(11) As Double
        Dim EpV(11) As Double
        Dim EpT(11) As Double
        Dim QhPtot(11) As Double
        Dim QhEres(11) As Double
        Dim QwEres(11) As Double
        Dim QwPtot(11) As Double
        Dim QcPtot(11) As Double
        Dim QlPtot(11) As Double
        Dim QtPtot(11) As Double
        Dim QvPtot(11) As Double

        ' The renewable shares are percentages rounded to four decimals. Qr covers heating, DHW
        ' and cooling together.
        Dim QrH As Double
        Dim QrW As Double
        Dim QrC As Double
        Dim QrL As Double
        Dim QrV As Double
        Dim Qr As Double
        Dim QrT As Double = 0
        Dim sumRen As Double
        Dim sumTot As Double
        Dim sumRenTot As Double
        Dim sumTotTot As Double
        Dim QPnren(11) As Double

        ' Erase followed by ReDim gives each listed array a fresh zeroed block of twelve. This is
        ' how every accumulator in the function is reset before a new sum.
        Erase QhRen, QwRen, QcRen
        ReDim QhRen(11), QwRen(11), QcRen(11)
        Erase QhElRen, QwElRen, QcElRen
        ReDim QhElRen(11), QwElRen(11), QcElRen(11)
        Erase QhPren, QwPren, QcPren, QlPren, QtPren, QvPren
        ReDim QhPren(11), QwPren(11), QcPren(11), QlPren(11), QtPren(11), QvPren(11)
        Erase QhPtot, QwPtot, QcPtot, QlPtot
        ReDim QhPtot(11), QwPtot(11), QcPtot(11), QlPtot(11)
        Erase QcPren, QcPtot
        ReDim QcPren(11), QcPtot(11)

        Dim fEnergiaElettricaOnSite As Boolean
        Dim fRisc As Boolean
        Dim fACS As Boolean
        Dim fRaff As Boolean
        Dim ApeConv As Boolean

        ' These conversion factors are read once for the whole run. femel multiplies kWh (the
        ' monthly values divided by 1000) into CO2 terms, fpel weights auxiliary electricity into
        ' total primary energy, and fpelren weights it into the renewable part. For example, 1000
        ' units of QhAuxZ add femel × 1 to CO2EqRisc.
        Dim femel As Single = mCalcolo.tEL.femel
        Dim fpel As Double = mCalcolo.tEL.fpel
        Dim fpelren As Single = mCalcolo.tEL.fpelren

        Erase QhAuxZ, QwAuxZ, QcAuxZ
        ReDim QhAuxZ(11), QwAuxZ(11), QcAuxZ(11)
        totCO2eqH = 0
        totCO2eqW = 0
        Erase QhAuxGenZ, QwAuxGenZ, QcAuxGenZ
        ReDim QhAuxGenZ(11), QwAuxGenZ(11), QcAuxGenZ(11)

        'suddividisione per   se 0 - 1 nominale 2 - 3 enel
        Dim suddPer As Integer = DatiC.IEnel.suddivisionePer

        Erase QwAuxGen, QhAuxGen, QcAuxGen
        ReDim QwAuxGen(11), QhAuxGen(11), QcAuxGen(11)
        Erase QwAux, QhAux, QcAux, QvAux, QlAux
        ReDim QwAux(11), QhAux(11), QcAux(11), QvAux(11), QlAux(11)

        ' Seeds the building-level arrays from DatiC.IEnel. The plain copies are later reduced by
        ' autonomous zones and the CTS1 copies by the suddPer rule, so both start from the same
        ' numbers.
        For Mese = 0 To 11
            QwAux(Mese) = DatiC.IEnel.QWElAux(Mese)
            QwAuxCTS1(Mese) = DatiC.IEnel.QWElAux(Mese)
            QhAux(Mese) = DatiC.IEnel.QHElAux(Mese)
            QhAuxCTS1(Mese) = DatiC.IEnel.QHElAux(Mese)
            QcAux(Mese) = DatiC.IEnel.QCElAux(Mese)
            QcAuxCTS1(Mese) = DatiC.IEnel.QCElAux(Mese)
            QvAux(Mese) = DatiC.IEnel.QVElAux(Mese)
            QlAux(Mese) = DatiC.IEnel.QLElAux(Mese)
            QtAux(Mese) = DatiC.IEnel.QTElAux(Mese)

            QwAuxGen(Mese) = DatiC.IEnel.QWElGen(Mese)
            QwAuxGenCTS1(Mese) = DatiC.IEnel.QWElGen(Mese)
            QhAuxGen(Mese) = DatiC.IEnel.QHElGen(Mese)
            QhAuxGenCTS1(Mese) = DatiC.IEnel.QHElGen(Mese)
            QcAuxGen(Mese) = DatiC.IEnel.QCElGen(Mese)
            QcAuxGenCTS1(Mese) = DatiC.IEnel.QCElGen(Mese)

            'Dati area esposizione meno il fotovoltaico
            qhelgrAuto(Mese) = DatiC.IEnel.FV.acQHElAux(Mese)
            qcelgrAuto(Mese) = DatiC.IEnel.FV.acQCElAux(Mese)
            qwelgrAuto(Mese) = DatiC.IEnel.FV.acQWElAux(Mese)
            qlelgridAuto(Mese) = DatiC.IEnel.FV.acQLElAux(Mese)
            qtelgridAuto(Mese) = DatiC.IEnel.FV.acQTElAux(Mese)
            qvelgridAuto(Mese) = DatiC.IEnel.FV.acQVElAux(Mese)

            'elettrico prodotto
            qfvupresh(Mese) = DatiC.IEnel.FV.acQHElGen(Mese)
            qfvupresc(Mese) = DatiC.IEnel.FV.acQCElGen(Mese)
            qfvupresw(Mese) = DatiC.IEnel.FV.acQWElGen(Mese)
        Next

        ' Clears the zone DHW arrays before the zone loop; the loop also resets every Z array at
        ' the start of each zone.
        Erase QwAuxGenZ, QwAuxZ
        ReDim QwAuxGenZ(11), QwAuxZ(11)

        'ciclo sulle zone
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            ' First zone pass. Every generator listed under the zone is totalled here, whether
            ' autonomous or not, and the results are written to zona.Value.FabbEp. Autonomous
            ' systems in zones without on-site electricity are also subtracted from the
            ' building-level arrays, so the centralised part after the loop starts without them.
            fRisc = False
            fRaff = False
            fACS = False
            CO2EqRisc = 0
            CO2EqACS = 0
            CO2EqRaff = 0
            CO2EqL = 0
            CO2EqV = 0
            CO2EqT = 0
            Dim guid As String = zona.Value.Guid
            ' ApeConv decides whether this zone's fuel records carry their consumption in
            ' ApeConvenzionale or 0. It also decides whether ConsumoENELAPEC is filled at the end,
            ' which happens only when ApeConv is False.
            ApeConv = zona.Value.ApeConvenzionale

            ' All per-zone accumulators are zeroed here, so nothing from the previous zone carries
            ' into this one. The building-level arrays are left as they are.
            Erase QhRen, QwRen, QcRen
            ReDim QhRen(11), QwRen(11), QcRen(11)
            Erase QhElRen, QwElRen
            ReDim QhElRen(11), QwElRen(11)
            Erase QhPren, QwPren, QcPren, QlPren, QvPren, QtPren
            ReDim QhPren(11), QwPren(11), QcPren(11), QlPren(11), QvPren(11), QtPren(11)
            Erase QhPtot, QwPtot, QcPtot, QlPtot, QvPtot, QtPtot
            ReDim QhPtot(11), QwPtot(11), QcPtot(11), QlPtot(11), QvPtot(11), QtPtot(11)
            Erase QwAuxGenZ, QhAuxGenZ, QcAuxGenZ
            ReDim QhAuxGenZ(11), QwAuxGenZ(11), QcAuxGenZ(11)
            Erase QwAuxZ, QhAuxZ, QcAuxZ, QvAuxZ, QlAuxZ, QtAuxZ
            ReDim QwAuxZ(11), QhAuxZ(11), QcAuxZ(11), QvAuxZ(11), QlAuxZ(11), QtAuxZ(11)
            Erase qhelgrAutoZ, qwelgrAutoZ, qcelgrAutoZ, qvelgridAutoZ, qlelgridAutoZ, qtelgridAutoZ, qfvupreshZ, qfvupreswZ, qfvuprescZ, EELPVExp
            ReDim qhelgrAutoZ(11), qwelgrAutoZ(11), qcelgrAutoZ(11), qvelgridAutoZ(11), qlelgridAutoZ(11), qtelgridAutoZ(11), qfvupreshZ(11), qfvupreswZ(11), qfvuprescZ(11), EELPVExp(11)

            ' Loads this zone's monthly auxiliary, generator, self-consumption and export arrays
            ' from zona.Value.Enel and its FV object.
            For Mese = 0 To 11
                QwAuxZ(Mese) = zona.Value.Enel.QWElAux(Mese)
                QhAuxZ(Mese) = zona.Value.Enel.QHElAux(Mese)
                QcAuxZ(Mese) = zona.Value.Enel.QCElAux(Mese)
                QvAuxZ(Mese) = zona.Value.Enel.QVElAux(Mese)
                QlAuxZ(Mese) = zona.Value.Enel.QLElAux(Mese)
                QtAuxZ(Mese) = zona.Value.Enel.QTElAux(Mese)
                QwAuxGenZ(Mese) = zona.Value.Enel.QWElGen(Mese)
                QhAuxGenZ(Mese) = zona.Value.Enel.QHElGen(Mese)
                QcAuxGenZ(Mese) = zona.Value.Enel.QCElGen(Mese)
                qhelgrAutoZ(Mese) = zona.Value.Enel.FV.acQHElAux(Mese)
                qcelgrAutoZ(Mese) = zona.Value.Enel.FV.acQCElAux(Mese)
                qwelgrAutoZ(Mese) = zona.Value.Enel.FV.acQWElAux(Mese)
                qlelgridAutoZ(Mese) = zona.Value.Enel.FV.acQLElAux(Mese)
                qtelgridAutoZ(Mese) = zona.Value.Enel.FV.acQTElAux(Mese)
                qvelgridAutoZ(Mese) = zona.Value.Enel.FV.acQVElAux(Mese)
                qfvupreshZ(Mese) = zona.Value.Enel.FV.acQHElGen(Mese)
                qfvuprescZ(Mese) = zona.Value.Enel.FV.acQCElGen(Mese)
                qfvupreswZ(Mese) = zona.Value.Enel.FV.acQWElGen(Mese)
                EELPVExp(Mese) = zona.Value.Enel.EELPVExp(Mese)
            Next

            ' Zones with on-site electricity add their self-consumption shares into the Tot
            ' arrays, month by month.
            fEnergiaElettricaOnSite = zona.Value.Enel.fEnergiaElettricaOnSite
            If fEnergiaElettricaOnSite Then
                For Mese = 0 To 11
                    qhelgrAutoTot(Mese) = qhelgrAutoTot(Mese) + qhelgrAutoZ(Mese)
                    qwelgrAutoTot(Mese) = qwelgrAutoTot(Mese) + qwelgrAutoZ(Mese)
                    qcelgrAutoTot(Mese) = qcelgrAutoTot(Mese) + qcelgrAutoZ(Mese)
                    qvelgridAutoTot(Mese) = qvelgridAutoTot(Mese) + qvelgridAutoZ(Mese)
                    qlelgridAutoTot(Mese) = qlelgridAutoTot(Mese) + qlelgridAutoZ(Mese)
                    qtelgridAutoTot(Mese) = qtelgridAutoTot(Mese) + qtelgridAutoZ(Mese)
                    qfvupreshTot(Mese) = qfvupreshTot(Mese) + qfvupreshZ(Mese)
                    qfvupreswTot(Mese) = qfvupreswTot(Mese) + qfvupreswZ(Mese)
                    qfvuprescTot(Mese) = qfvuprescTot(Mese) + qfvuprescZ(Mese)
                Next
            End If

            ' The production arrays are zeroed for every zone and filled only when the zone has
            ' on-site electricity. The cogeneration split below therefore sees zeros for zones
            ' without it.
            Erase QelPv, Qelcgren, QelCg
            ReDim QelPv(11), Qelcgren(11), QelCg(11)
            If fEnergiaElettricaOnSite Then
                For Mese = 0 To 11
                    QelPv(Mese) = zona.Value.Enel.QelPv(Mese)
                    Qelcgren(Mese) = zona.Value.Enel.Qelcgren(Mese)
                    QelCg(Mese) = zona.Value.Enel.Qelcg(Mese)
                Next
            End If

            'acqua calda sanitaria
            Erase QwDel, QwPtot, QwPren, QwRen, QwEres
            ' DHW section. The same steps repeat for heating and, with a single system instead of
            ' a generator list, for cooling.
            ReDim QwDel(11), QwPtot(11), QwPren(11), QwRen(11), QwEres(11)
            fACS = zona.Value.FabbACS.Impianto_Autonomo
            ' With suddPer equal to 3 (the only value tested in this function), a zone whose QMXEL
            ' is 0 is removed from the CTS1 copies, whatever its autonomy. Those copies only shape
            ' the building PV split denominator.
            If suddPer = 3 AndAlso zona.Value.QMXEL = 0 Then
                For Mese = 0 To 11
                    QwAuxCTS1(Mese) = QwAuxCTS1(Mese) - QwAuxZ(Mese)
                    QwAuxGenCTS1(Mese) = QwAuxGenCTS1(Mese) - QwAuxGenZ(Mese)
                Next
            End If
            ' An autonomous DHW system in a zone without on-site electricity is taken out of the
            ' building auxiliary, generator and self-consumption arrays. Zones with on-site
            ' electricity stay in the building arrays.
            If fACS Then
                For Mese = 0 To 11
                    If Not fEnergiaElettricaOnSite Then
                        QwAux(Mese) = QwAux(Mese) - QwAuxZ(Mese)
                        QwAuxGen(Mese) = QwAuxGen(Mese) - QwAuxGenZ(Mese)
                        qwelgrAuto(Mese) = qwelgrAuto(Mese) - qwelgrAutoZ(Mese)
                        qfvupresw(Mese) = qfvupresw(Mese) - qfvupreswZ(Mese)
                    End If
                Next
            End If
            ' ConsumoEl collects electric-generator consumption for this zone's DHW. It is booked
            ' as a single record after the generator loop.
            ConsumoEl = 0
            ' For a non-electric generator (Combustibile_id192 other than "0"), the loop adds
            ' CO2emdel, QPdel and QPtot. Every generator adds QPren to QwPren. An electric
            ' generator also adds QPren to QwPtot, because its QPtot is not summed.
            For Each gen As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbACS.gt.Gen
                fpren = gen.Value.fpren
                If gen.Value.Combustibile_id192 <> "0" Then
                    For Mese = 0 To 11
                        CO2EqACS += gen.Value.CO2emdel(Mese)
                        QwDel(Mese) = QwDel(Mese) + gen.Value.QPdel(Mese)
                        QwPtot(Mese) = QwPtot(Mese) + gen.Value.QPtot(Mese)
                    Next
                End If
                For Mese = 0 To 11
                    QwPren(Mese) = QwPren(Mese) + gen.Value.QPren(Mese)
                    If gen.Value.Combustibile_id192 = "0" Then
                        QwPtot(Mese) = QwPtot(Mese) + gen.Value.QPren(Mese)
                    End If
                    If fpren > 0 Then
                        QwRen(Mese) = QwRen(Mese) + gen.Value.QPren(Mese)
                    End If
                    QwEres(Mese) = QwEres(Mese) + gen.Value.GenPdc.QpEres(Mese)
                Next
                ' Electric generators add their monthly consumption to ConsumoEl. Any other fuel
                ' gets one consumo record per generator, holding the annual sum, and only when
                ' that sum is positive. Example: 100 per month gives valore 1200, stored as
                ' CombustibileConsumo and, for an ApeConv zone, also as ApeConvenzionale.
                If gen.Value.Combustibile_id192 = "0" Then
                    For Mese = 0 To 11
                        ConsumoEl += gen.Value.Combustibile_Consumo(Mese)
                    Next
                Else
                    valore = 0
                    For Mese = 0 To 11
                        valore += gen.Value.Combustibile_Consumo(Mese)
                    Next
                    If valore > 0 Then
                        Dim cons As New consumo()
                        cons.combustibileId192 = gen.Value.Combustibile_id192
                        cons.combustibileDescrizione = gen.Value.Combustibile_Descrizione
                        cons.CombustibileUM = gen.Value.Combustibile_Unita_Misura
                        cons.CombustibileConsumo = valore
                        If ApeConv Then
                            cons.ApeConvenzionale = valore
                        Else
                            cons.ApeConvenzionale = 0
                        End If
                        zona.Value.FabbEp.ConsumoW.Add(common.getGUID(), cons)
                        cons = Nothing
                    End If
                End If
            Next
            ' The zone's PV share for DHW, divided by 1000, is taken off the electric consumption.
            ' The positive test is made before this subtraction. Example: ConsumoEl 500 with
            ' qfvupreswZ summing 120000 gives a record of 380 kWh.
            If ConsumoEl > 0 Then
                ConsumoEl -= mFunctionCalc1.sumArray(qfvupreswZ) / 1000
                Dim consEl As New consumo()
                ' CStr(0) yields "0", the same id that the other electricity records use as a
                ' literal.
                consEl.combustibileId192 = CStr(0)
                consEl.combustibileDescrizione = "Energia elettrica da rete"
                consEl.CombustibileUM = "kWh"
                consEl.CombustibileConsumo = ConsumoEl
                If ApeConv Then
                    consEl.ApeConvenzionale = ConsumoEl
                Else
                    consEl.ApeConvenzionale = 0
                End If
                zona.Value.FabbEp.ConsumoW.Add(common.getGUID(), consEl)
                consEl = Nothing
            End If

            'riscaldamento
            ConsumoEl = 0
            ' Heating section. It follows the DHW steps but writes to ConsumoH and uses the
            ' heating PV share qfvupreshZ.
            Erase QhDel, QhPtot, QhPren, QhRen, QhEres
            ReDim QhDel(11), QhPtot(11), QhPren(11), QhRen(11), QhEres(11)
            fRisc = zona.Value.FabbRisc.Impianto_Autonomo
            ' As in DHW, suddPer 3 with QMXEL 0 removes this zone's heating values from the CTS1
            ' copies.
            If suddPer = 3 AndAlso zona.Value.QMXEL = 0 Then
                For Mese = 0 To 11
                    QhAuxCTS1(Mese) = QhAuxCTS1(Mese) - QhAuxZ(Mese)
                    QhAuxGenCTS1(Mese) = QhAuxGenCTS1(Mese) - QhAuxGenZ(Mese)
                Next
            End If
            ' An autonomous heating system in a zone without on-site electricity leaves the
            ' building arrays, as in the DHW case.
            If fRisc Then
                For Mese = 0 To 11
                    If Not fEnergiaElettricaOnSite Then
                        QhAux(Mese) = QhAux(Mese) - QhAuxZ(Mese)
                        QhAuxGen(Mese) = QhAuxGen(Mese) - QhAuxGenZ(Mese)
                        qhelgrAuto(Mese) = qhelgrAuto(Mese) - qhelgrAutoZ(Mese)
                        qfvupresh(Mese) = qfvupresh(Mese) - qfvupreshZ(Mese)
                    End If
                Next
            End If
            ConsumoEl = 0
            ' Same accumulation as for DHW: fuel generators contribute CO2emdel, QPdel and QPtot,
            ' every generator contributes QPren, and electric ones also put QPren into QhPtot.
            For Each gen As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbRisc.gt.Gen
                fpren = gen.Value.fpren
                If gen.Value.Combustibile_id192 <> "0" Then
                    For Mese = 0 To 11
                        CO2EqRisc += gen.Value.CO2emdel(Mese)
                        QhDel(Mese) = QhDel(Mese) + gen.Value.QPdel(Mese)
                        QhPtot(Mese) = QhPtot(Mese) + gen.Value.QPtot(Mese)
                    Next
                End If
                For Mese = 0 To 11
                    QhPren(Mese) = QhPren(Mese) + gen.Value.QPren(Mese)
                    If gen.Value.Combustibile_id192 = "0" Then
                        QhPtot(Mese) = QhPtot(Mese) + gen.Value.QPren(Mese)
                    End If
                    If fpren > 0 Then
                        QhRen(Mese) = QhRen(Mese) + gen.Value.QPren(Mese)
                    End If
                    QhEres(Mese) = QhEres(Mese) + gen.Value.GenPdc.QpEres(Mese)
                Next
                If gen.Value.Combustibile_id192 = "0" Then
                    For Mese = 0 To 11
                        ConsumoEl += gen.Value.Combustibile_Consumo(Mese)
                    Next
                Else
                    valore = 0
                    For Mese = 0 To 11
                        valore += gen.Value.Combustibile_Consumo(Mese)
                    Next
                    If valore > 0 Then
                        Dim cons As New consumo()
                        cons.combustibileId192 = gen.Value.Combustibile_id192
                        cons.combustibileDescrizione = gen.Value.Combustibile_Descrizione
                        cons.CombustibileUM = gen.Value.Combustibile_Unita_Misura
                        cons.CombustibileConsumo = valore
                        If ApeConv Then
                            cons.ApeConvenzionale = valore
                        Else
                            cons.ApeConvenzionale = 0
                        End If
                        zona.Value.FabbEp.ConsumoH.Add(common.getGUID(), cons)
                        cons = Nothing
                    End If
                End If
            Next
            ' One electric record for all of the zone's heating generators, less the annual
            ' qfvupreshZ divided by 1000. The check is made before that subtraction.
            If ConsumoEl > 0 Then
                ConsumoEl -= mFunctionCalc1.sumArray(qfvupreshZ) / 1000
                Dim consEl As New consumo()
                consEl.combustibileId192 = "0"
                consEl.combustibileDescrizione = "Energia elettrica da rete"
                consEl.CombustibileUM = "kWh"
                consEl.CombustibileConsumo = ConsumoEl
                If ApeConv Then
                    consEl.ApeConvenzionale = ConsumoEl
                Else
                    consEl.ApeConvenzionale = 0
                End If
                zona.Value.FabbEp.ConsumoH.Add(common.getGUID(), consEl)
                consEl = Nothing
            End If

            'raffrescamento
            ConsumoEl = 0
            ' Cooling section. It uses one system per zone (FabbRaff) instead of a generator list.
            ' QcRen is assigned rather than summed, which gives the same result because it was
            ' just zeroed.
            Erase QcDel, QcPren, QcPtot, QcRen
            ReDim QcDel(11), QcPren(11), QcPtot(11), QcRen(11)
            CO2EqRaff = 0
            fRaff = zona.Value.FabbRaff.Impianto_Autonomo
            If suddPer = 3 AndAlso zona.Value.QMXEL = 0 Then
                For Mese = 0 To 11
                    QcAuxCTS1(Mese) = QcAuxCTS1(Mese) - QcAuxZ(Mese)
                    QcAuxGenCTS1(Mese) = QcAuxGenCTS1(Mese) - QcAuxGenZ(Mese)
                Next
            End If
            If fRaff Then
                For Mese = 0 To 11
                    If Not fEnergiaElettricaOnSite Then
                        QcAux(Mese) = QcAux(Mese) - QcAuxZ(Mese)
                        QcAuxGen(Mese) = QcAuxGen(Mese) - QcAuxGenZ(Mese)
                        qcelgrAuto(Mese) = qcelgrAuto(Mese) - qcelgrAutoZ(Mese)
                        qfvupresc(Mese) = qfvupresc(Mese) - qfvuprescZ(Mese)
                    End If
                Next
            End If
            fpren = zona.Value.FabbRaff.fpren
            ' Only a non-electric cooling system contributes its Qpdel, Qpren and Qptot. With an
            ' electric one, this zone's QcPren and QcPtot come only from the auxiliary-electricity
            ' terms added later.
            If zona.Value.FabbRaff.Combustibile_id192 <> "0" Then
                For Mese = 0 To 11
                    CO2EqRaff += zona.Value.FabbRaff.CO2emdel(Mese)
                    QcDel(Mese) = QcDel(Mese) + zona.Value.FabbRaff.Qpdel(Mese)
                    QcPren(Mese) = QcPren(Mese) + zona.Value.FabbRaff.Qpren(Mese)
                    QcPtot(Mese) = QcPtot(Mese) + zona.Value.FabbRaff.Qptot(Mese)
                Next
            End If
            If fpren > 0 Then
                For Mese = 0 To 11
                    QcRen(Mese) = zona.Value.FabbRaff.Qpren(Mese)
                Next
            End If
            ' For electric cooling, the PV share is subtracted before the positive test, unlike
            ' the DHW and heating branches. The record takes the system's own id, description and
            ' unit. Example: consumption 300 with qfvuprescZ summing 400000 gives -100, so no
            ' record is added.
            If zona.Value.FabbRaff.Combustibile_id192 = "0" Then
                For Mese = 0 To 11
                    ConsumoEl += zona.Value.FabbRaff.Combustibile_Consumo(Mese)
                Next
                ConsumoEl -= mFunctionCalc1.sumArray(qfvuprescZ) / 1000
                If ConsumoEl > 0 Then
                    Dim consEl As New consumo()
                    consEl.combustibileId192 = zona.Value.FabbRaff.Combustibile_id192
                    consEl.combustibileDescrizione = zona.Value.FabbRaff.Combustibile_Descrizione
                    consEl.CombustibileUM = zona.Value.FabbRaff.Combustibile_Unita_Misura
                    consEl.CombustibileConsumo = ConsumoEl
                    If ApeConv Then
                        consEl.ApeConvenzionale = ConsumoEl
                    Else
                        consEl.ApeConvenzionale = 0
                    End If
                    zona.Value.FabbEp.ConsumoC.Add(common.getGUID(), consEl)
                    consEl = Nothing
                End If
            Else
                valore = 0
                For Mese = 0 To 11
                    valore += zona.Value.FabbRaff.Combustibile_Consumo(Mese)
                Next
                If valore > 0 Then
                    Dim cons As New consumo()
                    cons.combustibileId192 = zona.Value.FabbRaff.Combustibile_id192
                    cons.combustibileDescrizione = zona.Value.FabbRaff.Combustibile_Descrizione
                    cons.CombustibileUM = zona.Value.FabbRaff.Combustibile_Unita_Misura
                    cons.CombustibileConsumo = valore
                    If ApeConv Then
                        cons.ApeConvenzionale = valore
                    Else
                        cons.ApeConvenzionale = 0
                    End If
                    zona.Value.FabbEp.ConsumoC.Add(common.getGUID(), cons)
                    cons = Nothing
                End If
            End If

            'CO2 equivalente dei consumi elettrici
            For Mese = 0 To 11
                ' CO2 of the zone's electricity at full value: each monthly figure is divided by
                ' 1000, multiplied by femel and added per service. The self-consumed part is taken
                ' back out further down, once the shares are known.
                CO2EqRisc += femel * (QhAuxZ(Mese) / 1000)
                CO2EqACS += femel * (QwAuxZ(Mese) / 1000)
                CO2EqRaff += femel * (QcAuxZ(Mese) / 1000)
                CO2EqL += femel * (QlAuxZ(Mese) / 1000)
                CO2EqV += femel * (QvAuxZ(Mese) / 1000)
                CO2EqT += femel * (QtAuxZ(Mese) / 1000)
                CO2EqRisc += femel * (QhAuxGenZ(Mese) / 1000)
                CO2EqACS += femel * (QwAuxGenZ(Mese) / 1000)
                CO2EqRaff += femel * (QcAuxGenZ(Mese) / 1000)
            Next

            ' Removes the self-consumed shares, so the Z arrays now hold only the electricity
            ' still drawn. The next loop floors a negative result at zero. Example: QhAuxZ 300 and
            ' qhelgrAutoZ 350 give -50, then 0.
            For Mese = 0 To 11
                QhAuxZ(Mese) = QhAuxZ(Mese) - qhelgrAutoZ(Mese)
                QwAuxZ(Mese) = QwAuxZ(Mese) - qwelgrAutoZ(Mese)
                QcAuxZ(Mese) = QcAuxZ(Mese) - qcelgrAutoZ(Mese)
                QvAuxZ(Mese) = QvAuxZ(Mese) - qvelgridAutoZ(Mese)
                QlAuxZ(Mese) = QlAuxZ(Mese) - qlelgridAutoZ(Mese)
                QtAuxZ(Mese) = QtAuxZ(Mese) - qtelgridAutoZ(Mese)
                QhAuxGenZ(Mese) = QhAuxGenZ(Mese) - qfvupreshZ(Mese)
                QwAuxGenZ(Mese) = QwAuxGenZ(Mese) - qfvupreswZ(Mese)
                QcAuxGenZ(Mese) = QcAuxGenZ(Mese) - qfvuprescZ(Mese)
            Next

            For Mese = 0 To 11
                If QhAuxZ(Mese) < 0 Then QhAuxZ(Mese) = 0
                If QwAuxZ(Mese) < 0 Then QwAuxZ(Mese) = 0
                If QcAuxZ(Mese) < 0 Then QcAuxZ(Mese) = 0
                If QvAuxZ(Mese) < 0 Then QvAuxZ(Mese) = 0
                If QlAuxZ(Mese) < 0 Then QlAuxZ(Mese) = 0
                If QtAuxZ(Mese) < 0 Then QtAuxZ(Mese) = 0
                If QhAuxGenZ(Mese) < 0 Then QhAuxGenZ(Mese) = 0
                If QwAuxGenZ(Mese) < 0 Then QwAuxGenZ(Mese) = 0
                If QcAuxGenZ(Mese) < 0 Then QcAuxGenZ(Mese) = 0
            Next

            ' Rete defaults to the net Z values. Those values stay when there is no cogeneration
            ' or when Ctot is 0.
            For Mese = 0 To 11
                QhAuxRete(Mese) = QhAuxZ(Mese)
                QwAuxRete(Mese) = QwAuxZ(Mese)
                QcAuxRete(Mese) = QcAuxZ(Mese)
                QlAuxRete(Mese) = QlAuxZ(Mese)
                QvAuxRete(Mese) = QvAuxZ(Mese)
                QtAuxRete(Mese) = QtAuxZ(Mese)
                QhAuxGenRete(Mese) = QhAuxGenZ(Mese)
                QwAuxGenRete(Mese) = QwAuxGenZ(Mese)
                QcAuxGenRete(Mese) = QcAuxGenZ(Mese)
            Next

            'energia elettrica prodotta in sito
            If fEnergiaElettricaOnSite Then
                ' Cogeneration split, run when the zone's annual QelCg plus Qelcgren is positive.
                ' Each month's production covers at most Ctot and is shared in proportion to each
                ' service. Example: QhAuxZ 600, QwAuxZ 400, others 0 and production 250 give Ctot
                ' 1000, ElarB 250, QhAuxRete 450 and QwAuxRete 300. Production of 1500 would make
                ' ElarB 1000 and every Rete 0. The Ctot > 0 test keeps the division defined.
                valore = mFunctionCalc1.sumArray(QelCg)
                valore += mFunctionCalc1.sumArray(Qelcgren)
                If valore > 0 Then
                    For Mese = 0 To 11
                        ElarB = 0
                        Ctot = 0
                        Ctot = QhAuxZ(Mese) + QwAuxZ(Mese) + QcAuxZ(Mese) + QlAuxZ(Mese) + QvAuxZ(Mese) + QtAuxZ(Mese)
                        Ctot = Ctot + QhAuxGenZ(Mese) + QwAuxGenZ(Mese) + QcAuxGenZ(Mese)
                        If Ctot > 0 Then
                            ' IIf evaluates both branches and returns Object, hence the CDbl. The
                            ' result is the smaller of Ctot and production.
                            ElarB = CDbl(IIf(Ctot < QelCg(Mese) + Qelcgren(Mese), Ctot, QelCg(Mese) + Qelcgren(Mese)))
                            QhAuxRete(Mese) = Math.Round(QhAuxZ(Mese) - ElarB * (QhAuxZ(Mese) / Ctot), 0)
                            QwAuxRete(Mese) = Math.Round(QwAuxZ(Mese) - ElarB * (QwAuxZ(Mese) / Ctot), 0)
                            QcAuxRete(Mese) = Math.Round(QcAuxZ(Mese) - ElarB * (QcAuxZ(Mese) / Ctot), 0)
                            QlAuxRete(Mese) = Math.Round(QlAuxZ(Mese) - ElarB * (QlAuxZ(Mese) / Ctot), 0)
                            QvAuxRete(Mese) = Math.Round(QvAuxZ(Mese) - ElarB * (QvAuxZ(Mese) / Ctot), 0)
                            QtAuxRete(Mese) = Math.Round(QtAuxZ(Mese) - ElarB * (QtAuxZ(Mese) / Ctot), 0)
                            QhAuxGenRete(Mese) = Math.Round(QhAuxGenZ(Mese) - ElarB * (QhAuxGenZ(Mese) / Ctot), 0)
                            QwAuxGenRete(Mese) = Math.Round(QwAuxGenZ(Mese) - ElarB * (QwAuxGenZ(Mese) / Ctot), 0)
                            QcAuxGenRete(Mese) = Math.Round(QcAuxGenZ(Mese) - ElarB * (QcAuxGenZ(Mese) / Ctot), 0)
                        End If
                    Next
                End If
            End If

            ' Primary energy of auxiliary electricity, rounded to whole units per term. Pren gets
            ' Rete × fpelren, and Ptot gets Z × fpel plus Rete × fpelren. Example with QhAuxZ
            ' 1000, QhAuxRete 800, fpel 2 and fpelren 0.5: QhPren rises by 400 and QhPtot by 2400.
            ' The Gen arrays for h, w and c get the same treatment.
            For Mese = 0 To 11
                QhPren(Mese) = QhPren(Mese) + Math.Round(QhAuxRete(Mese) * fpelren, 0)
                QwPren(Mese) = QwPren(Mese) + Math.Round(QwAuxRete(Mese) * fpelren, 0)
                QcPren(Mese) = QcPren(Mese) + Math.Round(QcAuxRete(Mese) * fpelren, 0)
                QvPren(Mese) = QvPren(Mese) + Math.Round(QvAuxRete(Mese) * fpelren, 0)
                QlPren(Mese) = QlPren(Mese) + Math.Round(QlAuxRete(Mese) * fpelren, 0)
                QtPren(Mese) = QtPren(Mese) + Math.Round(QtAuxRete(Mese) * fpelren, 0)
                QhPtot(Mese) = QhPtot(Mese) + Math.Round(QhAuxZ(Mese) * fpel + QhAuxRete(Mese) * fpelren, 0)
                QwPtot(Mese) = QwPtot(Mese) + Math.Round(QwAuxZ(Mese) * fpel + QwAuxRete(Mese) * fpelren, 0)
                QcPtot(Mese) = QcPtot(Mese) + Math.Round(QcAuxZ(Mese) * fpel + QcAuxRete(Mese) * fpelren, 0)
                QvPtot(Mese) = QvPtot(Mese) + Math.Round(QvAuxZ(Mese) * fpel + QvAuxRete(Mese) * fpelren, 0)
                QlPtot(Mese) = QlPtot(Mese) + Math.Round(QlAuxZ(Mese) * fpel + QlAuxRete(Mese) * fpelren, 0)
                QtPtot(Mese) = QtPtot(Mese) + Math.Round(QtAuxZ(Mese) * fpel + QtAuxRete(Mese) * fpelren, 0)
                QhPren(Mese) = QhPren(Mese) + Math.Round(QhAuxGenRete(Mese) * fpelren, 0)
                QwPren(Mese) = QwPren(Mese) + Math.Round(QwAuxGenRete(Mese) * fpelren, 0)
                QcPren(Mese) = QcPren(Mese) + Math.Round(QcAuxGenRete(Mese) * fpelren, 0)
                QhPtot(Mese) = QhPtot(Mese) + Math.Round(QhAuxGenZ(Mese) * fpel + QhAuxGenRete(Mese) * fpelren, 0)
                QwPtot(Mese) = QwPtot(Mese) + Math.Round(QwAuxGenZ(Mese) * fpel + QwAuxGenRete(Mese) * fpelren, 0)
                QcPtot(Mese) = QcPtot(Mese) + Math.Round(QcAuxGenZ(Mese) * fpel + QcAuxGenRete(Mese) * fpelren, 0)
            Next

            ' Self-consumed on-site electricity counts one for one in both renewable and total
            ' primary energy. The PV-covered generator share exists only for h, w and c.
            For Mese = 0 To 11
                QhPren(Mese) = QhPren(Mese) + qhelgrAutoZ(Mese) + qfvupreshZ(Mese)
                QwPren(Mese) = QwPren(Mese) + qwelgrAutoZ(Mese) + qfvupreswZ(Mese)
                QcPren(Mese) = QcPren(Mese) + qcelgrAutoZ(Mese) + qfvuprescZ(Mese)
                QvPren(Mese) = QvPren(Mese) + qvelgridAutoZ(Mese)
                QlPren(Mese) = QlPren(Mese) + qlelgridAutoZ(Mese)
                QtPren(Mese) = QtPren(Mese) + qtelgridAutoZ(Mese)
                QhPtot(Mese) = QhPtot(Mese) + qhelgrAutoZ(Mese) + qfvupreshZ(Mese)
                QwPtot(Mese) = QwPtot(Mese) + qwelgrAutoZ(Mese) + qfvupreswZ(Mese)
                QcPtot(Mese) = QcPtot(Mese) + qcelgrAutoZ(Mese) + qfvuprescZ(Mese)
                QvPtot(Mese) = QvPtot(Mese) + qvelgridAutoZ(Mese)
                QlPtot(Mese) = QlPtot(Mese) + qlelgridAutoZ(Mese)
                QtPtot(Mese) = QtPtot(Mese) + qtelgridAutoZ(Mese)
            Next

            ' QP?Aux is the net auxiliary electricity weighted by fpel, here for h, w and c only.
            ' The ...AuxEne totals sum the twelve net monthly values and are then rounded.
            QhAuxEne = 0
            QwAuxEne = 0
            QcAuxEne = 0
            QvAuxEne = 0
            QlAuxEne = 0
            QtrAuxEne = 0
            For Mese = 0 To 11
                QPhAux(Mese) = Math.Round(QhAuxZ(Mese) * fpel, 0)
                QPwAux(Mese) = Math.Round(QwAuxZ(Mese) * fpel, 0)
                QPcAux(Mese) = Math.Round(QcAuxZ(Mese) * fpel, 0)
                QhAuxEne += QhAuxZ(Mese)
                QwAuxEne += QwAuxZ(Mese)
                QcAuxEne += QcAuxZ(Mese)
                QvAuxEne += QvAuxZ(Mese)
                QlAuxEne += QlAuxZ(Mese)
                QtrAuxEne += QtAuxZ(Mese)
            Next
            QhAuxEne = Math.Round(QhAuxEne, 0)
            QwAuxEne = Math.Round(QwAuxEne, 0)
            QcAuxEne = Math.Round(QcAuxEne, 0)
            QvAuxEne = Math.Round(QvAuxEne, 0)
            QlAuxEne = Math.Round(QlAuxEne, 0)
            QtrAuxEne = Math.Round(QtrAuxEne, 0)

            ' Qp is total minus renewable, for heating plus DHW. Example: QhPtot 900, QhPren 300,
            ' QwPtot 200 and QwPren 250 give 600 + (-50) = 550. Only a negative monthly result is
            ' raised to 0.
            Erase Qp
            ReDim Qp(11)
            For Mese = 0 To 11
                Qp(Mese) = QhPtot(Mese) - QhPren(Mese) + (QwPtot(Mese) - QwPren(Mese))
                If Qp(Mese) < 0 Then
                    Qp(Mese) = 0
                End If
            Next

            ' ElRen sums the self-consumed electricity per service. Ren adds the fpelren-weighted
            ' Rete terms for auxiliaries and generators without rounding, unlike the Pren sums.
            valore = 0
            Erase QhElRen, QwElRen, QcElRen, QvElRen, QlElRen, QtElRen
            ReDim QhElRen(11), QwElRen(11), QcElRen(11), QvElRen(11), QlElRen(11), QtElRen(11)
            For Mese = 0 To 11
                valore = qhelgrAutoZ(Mese) + qfvupreshZ(Mese)
                QhElRen(Mese) = QhElRen(Mese) + valore
                valore = qwelgrAutoZ(Mese) + qfvupreswZ(Mese)
                QwElRen(Mese) = QwElRen(Mese) + valore
                valore = qcelgrAutoZ(Mese) + qfvuprescZ(Mese)
                QcElRen(Mese) = QcElRen(Mese) + valore
                valore = qvelgridAutoZ(Mese)
                QvElRen(Mese) = QvElRen(Mese) + valore
                valore = qlelgridAutoZ(Mese)
                QlElRen(Mese) = QlElRen(Mese) + valore
                valore = qtelgridAutoZ(Mese)
                QtElRen(Mese) = QtElRen(Mese) + valore
                QhRen(Mese) = QhRen(Mese) + QhAuxRete(Mese) * fpelren + QhAuxGenRete(Mese) * fpelren
                QwRen(Mese) = QwRen(Mese) + QwAuxRete(Mese) * fpelren + QwAuxGenRete(Mese) * fpelren
                QcRen(Mese) = QcRen(Mese) + QcAuxRete(Mese) * fpelren + QcAuxGenRete(Mese) * fpelren
            Next

            'quote rinnovabili
            sumRenTot = 0
            ' Each share is annual Pren over annual Ptot times 100, rounded to four decimals, and
            ' 0 when the total is not positive. Example: Pren 300 and Ptot 1200 give 25.
            sumTotTot = 0
            sumRen = 0
            sumTot = 0
            For Mese = 0 To 11
                sumRen += QhPren(Mese)
                sumTot += QhPtot(Mese)
            Next
            sumRenTot = sumRen
            sumTotTot = sumTot
            QrH = 0
            If sumTot > 0 Then
                QrH = Math.Round(sumRen / sumTot * 100, 4)
            End If
            sumRen = 0
            sumTot = 0
            For Mese = 0 To 11
                sumRen += QwPren(Mese)
                sumTot += QwPtot(Mese)
            Next
            sumRenTot += sumRen
            sumTotTot += sumTot
            QrW = 0
            If sumTot > 0 Then
                QrW = Math.Round(sumRen / sumTot * 100, 4)
            End If
            sumRen = 0
            sumTot = 0
            For Mese = 0 To 11
                sumRen += QcPren(Mese)
                sumTot += QcPtot(Mese)
            Next
            sumRenTot += sumRen
            sumTotTot += sumTot
            QrC = 0
            If sumTot > 0 Then
                QrC = Math.Round(sumRen / sumTot * 100, 4)
            End If
            ' Qr pools heating, DHW and cooling only, because it is taken before the lighting,
            ' transport and ventilation sums are formed.
            Qr = 0
            If sumTotTot > 0 Then
                Qr = Math.Round(sumRenTot / sumTotTot * 100, 4)
            End If
            sumRen = 0
            sumTot = 0
            For Mese = 0 To 11
                sumRen += QlPren(Mese)
                sumTot += QlPtot(Mese)
            Next
            QrL = 0
            If sumTot > 0 Then
                QrL = Math.Round(sumRen / sumTot * 100, 4)
            End If
            sumRen = 0
            sumTot = 0
            For Mese = 0 To 11
                sumRen += QtPren(Mese)
                sumTot += QtPtot(Mese)
            Next
            QrT = 0
            If sumTot > 0 Then
                QrT = Math.Round(sumRen / sumTot * 100, 4)
            End If
            sumRen = 0
            sumTot = 0
            For Mese = 0 To 11
                sumRen += QvPren(Mese)
                sumTot += QvPtot(Mese)
            Next
            QrV = 0
            If sumTot > 0 Then
                QrV = Math.Round(sumRen / sumTot * 100, 4)
            End If

            ' The stored delivered energy is recomputed as total minus renewable minus the
            ' fpel-weighted auxiliaries. This replaces the generator QPdel sums gathered above.
            For Mese = 0 To 11
                QhDel(Mese) = QhPtot(Mese) - QhPren(Mese) - QPhAux(Mese)
                QwDel(Mese) = QwPtot(Mese) - QwPren(Mese) - QPwAux(Mese)
                QcDel(Mese) = QcPtot(Mese) - QcPren(Mese) - QPcAux(Mese)
            Next

            ' Takes self-consumed electricity back out of the CO2 totals. The PV shares of
            ' generator electricity are subtracted only in months where they are positive; the
            ' auxiliary shares are subtracted in every month.
            For Mese = 0 To 11
                If qfvupreshZ(Mese) > 0 Then
                    CO2EqRisc -= femel * (qfvupreshZ(Mese) / 1000)
                End If
                If qfvupreswZ(Mese) > 0 Then
                    CO2EqACS -= femel * (qfvupreswZ(Mese) / 1000)
                End If
                If qfvuprescZ(Mese) > 0 Then
                    CO2EqRaff -= femel * (qfvuprescZ(Mese) / 1000)
                End If
                CO2EqRisc -= femel * (qhelgrAutoZ(Mese) / 1000)
                CO2EqACS -= femel * (qwelgrAutoZ(Mese) / 1000)
                CO2EqRaff -= femel * (qcelgrAutoZ(Mese) / 1000)
                CO2EqV -= femel * (qvelgridAutoZ(Mese) / 1000)
                CO2EqL -= femel * (qlelgridAutoZ(Mese) / 1000)
                CO2EqT -= femel * (qtelgridAutoZ(Mese) / 1000)
                ' Copies the per-zone monthly results into FabbEp. Delivered energy, net
                ' auxiliaries, weighted auxiliaries, Qp and the Pren arrays are stored side by
                ' side, together with the fpel used.
                zona.Value.FabbEp.QHC(Mese) = QhDel(Mese)
                zona.Value.FabbEp.QWC(Mese) = QwDel(Mese)
                zona.Value.FabbEp.QCC(Mese) = QcDel(Mese)
                zona.Value.FabbEp.QhAux(Mese) = QhAuxZ(Mese)
                zona.Value.FabbEp.Qwaux(Mese) = QwAuxZ(Mese)
                zona.Value.FabbEp.QCaux(Mese) = QcAuxZ(Mese)
                zona.Value.FabbEp.QLaux(Mese) = QlAuxZ(Mese)
                zona.Value.FabbEp.QVaux(Mese) = QvAuxZ(Mese)
                zona.Value.FabbEp.QTaux(Mese) = QtAuxZ(Mese)
                zona.Value.FabbEp.fpel = fpel
                zona.Value.FabbEp.QPHaux(Mese) = QPhAux(Mese)
                zona.Value.FabbEp.QPWaux(Mese) = QPwAux(Mese)
                zona.Value.FabbEp.QPCaux(Mese) = QPcAux(Mese)
                zona.Value.FabbEp.Qp(Mese) = Qp(Mese)
                zona.Value.FabbEp.QHpren(Mese) = QhPren(Mese)
                zona.Value.FabbEp.QCpren(Mese) = QcPren(Mese)
                zona.Value.FabbEp.QWpren(Mese) = QwPren(Mese)
                zona.Value.FabbEp.QVpren(Mese) = QvPren(Mese)
                zona.Value.FabbEp.QLpren(Mese) = QlPren(Mese)
                zona.Value.FabbEp.QTpren(Mese) = QtPren(Mese)
            Next

            ' QPnren is a single scratch array reused for each service. Each element is copied
            ' into FabbEp straight away, before the next loop overwrites the buffer.
            For Mese = 0 To 11
                QPnren(Mese) = QhPtot(Mese) - QhPren(Mese)
                zona.Value.FabbEp.QHpnren(Mese) = QPnren(Mese)
            Next
            For Mese = 0 To 11
                QPnren(Mese) = QcPtot(Mese) - QcPren(Mese)
                zona.Value.FabbEp.QCpnren(Mese) = QPnren(Mese)
            Next
            For Mese = 0 To 11
                QPnren(Mese) = QwPtot(Mese) - QwPren(Mese)
                zona.Value.FabbEp.QWpnren(Mese) = QPnren(Mese)
            Next
            For Mese = 0 To 11
                QPnren(Mese) = QvPtot(Mese) - QvPren(Mese)
                zona.Value.FabbEp.QVpnren(Mese) = QPnren(Mese)
            Next
            For Mese = 0 To 11
                QPnren(Mese) = QlPtot(Mese) - QlPren(Mese)
                zona.Value.FabbEp.QLpnren(Mese) = QPnren(Mese)
            Next
            For Mese = 0 To 11
                QPnren(Mese) = QtPtot(Mese) - QtPren(Mese)
                zona.Value.FabbEp.QTpnren(Mese) = QPnren(Mese)
            Next
            For Mese = 0 To 11
                zona.Value.FabbEp.QHptot(Mese) = QhPtot(Mese)
                zona.Value.FabbEp.QCptot(Mese) = QcPtot(Mese)
                zona.Value.FabbEp.QWptot(Mese) = QwPtot(Mese)
                zona.Value.FabbEp.QVptot(Mese) = QvPtot(Mese)
                zona.Value.FabbEp.QLptot(Mese) = QlPtot(Mese)
                zona.Value.FabbEp.QTptot(Mese) = QtPtot(Mese)
                zona.Value.FabbEp.QHEres(Mese) = QhEres(Mese)
                zona.Value.FabbEp.QWEres(Mese) = QwEres(Mese)
            Next

            ' Annual figures for FabbEp come from SumRange over the monthly arrays. The
            ' percentages and CO2 values are already annual.
            zona.Value.FabbEp.QHren = mFunctionCalc1.SumRange(QhRen, 0, 12)
            zona.Value.FabbEp.QWren = mFunctionCalc1.SumRange(QwRen, 0, 12)
            zona.Value.FabbEp.QCren = mFunctionCalc1.SumRange(QcRen, 0, 12)
            zona.Value.FabbEp.QHelren = mFunctionCalc1.SumRange(QhElRen, 0, 12)
            zona.Value.FabbEp.QWelren = mFunctionCalc1.SumRange(QwElRen, 0, 12)
            zona.Value.FabbEp.QCelren = mFunctionCalc1.SumRange(QcElRen, 0, 12)
            zona.Value.FabbEp.QLelren = mFunctionCalc1.SumRange(QlElRen, 0, 12)
            zona.Value.FabbEp.QVelren = mFunctionCalc1.SumRange(QvElRen, 0, 12)
            zona.Value.FabbEp.QTelren = mFunctionCalc1.SumRange(QtElRen, 0, 12)
            zona.Value.FabbEp.QHtot = mFunctionCalc1.SumRange(QhPtot, 0, 12)
            zona.Value.FabbEp.QWtot = mFunctionCalc1.SumRange(QwPtot, 0, 12)
            zona.Value.FabbEp.QCtot = mFunctionCalc1.SumRange(QcPtot, 0, 12)
            zona.Value.FabbEp.QVtot = mFunctionCalc1.SumRange(QvPtot, 0, 12)
            zona.Value.FabbEp.QLtot = mFunctionCalc1.SumRange(QlPtot, 0, 12)
            zona.Value.FabbEp.QTtot = mFunctionCalc1.SumRange(QtPtot, 0, 12)
            zona.Value.FabbEp.QRH = QrH
            zona.Value.FabbEp.QRW = QrW
            zona.Value.FabbEp.QRC = QrC
            zona.Value.FabbEp.QRV = QrV
            zona.Value.FabbEp.QRL = QrL
            zona.Value.FabbEp.QRT = QrT
            zona.Value.FabbEp.QR = Qr

            ' The zone total is rounded to five decimals. The per-service CO2 values stored below
            ' keep full precision.
            CO2EqZona = 0
            CO2EqZona = CO2EqRisc + CO2EqACS + CO2EqRaff + CO2EqL + CO2EqV + CO2EqT
            CO2EqZona = Math.Round(CO2EqZona, 5)
            zona.Value.FabbEp.CO2eqH = CO2EqRisc
            zona.Value.FabbEp.CO2eqW = CO2EqACS
            zona.Value.FabbEp.CO2eqC = CO2EqRaff
            zona.Value.FabbEp.CO2eqV = CO2EqV
            zona.Value.FabbEp.CO2eqT = CO2EqT
            zona.Value.FabbEp.CO2eqL = CO2EqL
            zona.Value.FabbEp.CO2eq = CO2EqZona

            ' Net auxiliary electricity in kWh goes to TotaliCombustibile with 0 as the second
            ' argument, whereas the building call at the end passes the same total twice.
            ' ConsumoENEL gets the per-service kWh, rounded to three decimals.
            valore = (QhAuxEne + QwAuxEne + QcAuxEne + QlAuxEne + QvAuxEne + QtrAuxEne) / 1000
            zona.Value.FabbEp.ConsumoTOT = TotaliCombustibile(valore, 0, zona.Value.FabbEp)
            zona.Value.FabbEp.ConsumoENEL.CEnelH = Math.Round(QhAuxEne / 1000, 3)
            zona.Value.FabbEp.ConsumoENEL.CEnelW = Math.Round(QwAuxEne / 1000, 3)
            zona.Value.FabbEp.ConsumoENEL.CEnelC = Math.Round(QcAuxEne / 1000, 3)
            zona.Value.FabbEp.ConsumoENEL.CEnelV = Math.Round(QvAuxEne / 1000, 3)
            zona.Value.FabbEp.ConsumoENEL.CEnelL = Math.Round(QlAuxEne / 1000, 3)
            zona.Value.FabbEp.ConsumoENEL.CEnelT = Math.Round(QtrAuxEne / 1000, 3)
            ' ConsumoENELAPEC is filled only for zones that are not ApeConv. This is the opposite
            ' of the fuel records, where ApeConvenzionale carries the value only for ApeConv
            ' zones.
            If Not ApeConv Then
                zona.Value.FabbEp.ConsumoENELAPEC.CEnelH = Math.Round(QhAuxEne / 1000, 3)
                zona.Value.FabbEp.ConsumoENELAPEC.CEnelW = Math.Round(QwAuxEne / 1000, 3)
                zona.Value.FabbEp.ConsumoENELAPEC.CEnelC = Math.Round(QcAuxEne / 1000, 3)
                zona.Value.FabbEp.ConsumoENELAPEC.CEnelV = Math.Round(QvAuxEne / 1000, 3)
                zona.Value.FabbEp.ConsumoENELAPEC.CEnelL = Math.Round(QlAuxEne / 1000, 3)
                zona.Value.FabbEp.ConsumoENELAPEC.CEnelT = Math.Round(QtrAuxEne / 1000, 3)
            End If
        Next

        'impianto centralizzato
        For Mese = 0 To 11
            ' Central part. The building arrays now hold what the zone pass left, and they are
            ' rounded to whole units before the self-consumption shares are worked out.
            QhAux(Mese) = Math.Round(QhAux(Mese), 0)
            QhAuxCTS1(Mese) = Math.Round(QhAuxCTS1(Mese), 0)
            QhAuxGen(Mese) = Math.Round(QhAuxGen(Mese), 0)
            QhAuxGenCTS1(Mese) = Math.Round(QhAuxGenCTS1(Mese), 0)
            QwAux(Mese) = Math.Round(QwAux(Mese), 0)
            QwAuxCTS1(Mese) = Math.Round(QwAuxCTS1(Mese), 0)
            QwAuxGen(Mese) = Math.Round(QwAuxGen(Mese), 0)
            QwAuxGenCTS1(Mese) = Math.Round(QwAuxGenCTS1(Mese), 0)
            QcAux(Mese) = Math.Round(QcAux(Mese), 0)
            QcAuxCTS1(Mese) = Math.Round(QcAuxCTS1(Mese), 0)
            QcAuxGen(Mese) = Math.Round(QcAuxGen(Mese), 0)
            QcAuxGenCTS1(Mese) = Math.Round(QcAuxGenCTS1(Mese), 0)
            QlAux(Mese) = Math.Round(QlAux(Mese), 0)
            QvAux(Mese) = Math.Round(QvAux(Mese), 0)
            QtAux(Mese) = Math.Round(QtAux(Mese), 0)
            qhelgrAuto(Mese) = Math.Round(qhelgrAuto(Mese), 0)
            qfvupresh(Mese) = Math.Round(qfvupresh(Mese), 0)
            qwelgrAuto(Mese) = Math.Round(qwelgrAuto(Mese), 0)
            qfvupresw(Mese) = Math.Round(qfvupresw(Mese), 0)
            qcelgrAuto(Mese) = Math.Round(qcelgrAuto(Mese), 0)
            qfvupresc(Mese) = Math.Round(qfvupresc(Mese), 0)
            qlelgridAuto(Mese) = Math.Round(qlelgridAuto(Mese), 0)
            qvelgridAuto(Mese) = Math.Round(qvelgridAuto(Mese), 0)
            qtelgridAuto(Mese) = Math.Round(qtelgridAuto(Mese), 0)
        Next

        ' Arrays are reference types, so EELPVExp now refers to the DatiC.IEnel array itself.
        ' Export values written below land there, and months not written keep what that array
        ' already held.
        EELPVExp = DatiC.IEnel.EELPVExp

        ' Building CO2 from the remaining auxiliary electricity. Central generators add their
        ' CO2emdel in the generator loops below.
        For Mese = 0 To 11
            totCO2eqH += femel * (QhAux(Mese) / 1000)
            totCO2eqW += femel * (QwAux(Mese) / 1000)
            totCO2eqC += femel * (QcAux(Mese) / 1000)
            totCO2eqL += femel * (QlAux(Mese) / 1000)
            totCO2eqV += femel * (QvAux(Mese) / 1000)
            totCO2eqT += femel * (QtAux(Mese) / 1000)
        Next

        ' From here on, the building-level flags replace the values left by the last zone.
        fEnergiaElettricaOnSite = DatiC.IEnel.fEnergiaElettricaOnSite
        suddPer = DatiC.IEnel.suddivisionePer

        ' Building production is loaded only when the building has on-site electricity.
        If fEnergiaElettricaOnSite Then
            For Mese = 0 To 11
                QelPv(Mese) = DatiC.IEnel.QelPv(Mese)
                Qelcgren(Mese) = DatiC.IEnel.Qelcgren(Mese)
                QelCg(Mese) = DatiC.IEnel.Qelcg(Mese)
            Next
        End If

        ' QprodElEn starts from zero and receives the month's total on-site production from the
        ' three production arrays.
        Erase QprodElEn
        ReDim QprodElEn(11)

        For Mese = 0 To 11
            QprodElEn(Mese) = QprodElEn(Mese) + (QelPv(Mese) + Qelcgren(Mese) + QelCg(Mese))
        Next

        ' The listed self-consumption arrays are zeroed and recomputed below from production,
        ' replacing the FV values read at the start. qtelgridAuto is not in this list and keeps
        ' its value.
        Erase qhelgrAuto, qwelgrAuto, qcelgrAuto, qvelgridAuto, qlelgridAuto, qfvupresh, qfvupresw, qfvupresc
        ReDim qhelgrAuto(11), qwelgrAuto(11), qcelgrAuto(11), qvelgridAuto(11), qlelgridAuto(11), qfvupresh(11), qfvupresw(11), qfvupresc(11)

        ' Building PV split, run only when on-site electricity is flagged and the annual QelPv is
        ' positive. Ctot uses the CTS1 copies for h, w and c plus the plain l, v and t arrays.
        ' ElarB is the smaller of Ctot and QprodElEn, and each share is ElarB times the plain
        ' value over Ctot. Example: Ctot 800, production 1000 and QhAux 400 give ElarB 800,
        ' qhelgrAuto 400 and EELPVExp 200.
        If fEnergiaElettricaOnSite AndAlso mFunctionCalc1.sumArray(QelPv) > 0 Then
            For Mese = 0 To 11
                ElarB = 0
                Ctot = 0
                Ctot = QhAuxCTS1(Mese) + QwAuxCTS1(Mese) + QcAuxCTS1(Mese) + QlAux(Mese) + QvAux(Mese) + QtAux(Mese)
                Ctot = Ctot + QhAuxGenCTS1(Mese) + QwAuxGenCTS1(Mese) + QcAuxGenCTS1(Mese)
                If Ctot > 0 Then
                    ElarB = CDbl(IIf(Ctot < QprodElEn(Mese), Ctot, QprodElEn(Mese)))
                    qhelgrAuto(Mese) = Math.Round(ElarB * (QhAux(Mese) / Ctot), 0)
                    qwelgrAuto(Mese) = Math.Round(ElarB * (QwAux(Mese) / Ctot), 0)
                    qcelgrAuto(Mese) = Math.Round(ElarB * (QcAux(Mese) / Ctot), 0)
                    qlelgridAuto(Mese) = Math.Round(ElarB * (QlAux(Mese) / Ctot), 0)
                    qvelgridAuto(Mese) = Math.Round(ElarB * (QvAux(Mese) / Ctot), 0)
                    qfvupresh(Mese) = Math.Round(ElarB * (QhAuxGen(Mese) / Ctot), 0)
                    qfvupresw(Mese) = Math.Round(ElarB * (QwAuxGen(Mese) / Ctot), 0)
                    qfvupresc(Mese) = Math.Round(ElarB * (QcAuxGen(Mese) / Ctot), 0)
                    ' Only production above Ctot is written as export. A month with Ctot of 0 or
                    ' less exports all of its production.
                    If QprodElEn(Mese) > Ctot Then
                        EELPVExp(Mese) = QprodElEn(Mese) - Ctot
                    End If
                Else
                    EELPVExp(Mese) = QprodElEn(Mese)
                End If
                EELPVExp(Mese) = EELPVExp(Mese)
            Next
        End If

        ' The shares are subtracted from the building arrays. Unlike the zone pass, the results
        ' are not floored at zero.
        For Mese = 0 To 11
            QhAux(Mese) = QhAux(Mese) - qhelgrAuto(Mese)
            QwAux(Mese) = QwAux(Mese) - qwelgrAuto(Mese)
            QcAux(Mese) = QcAux(Mese) - qcelgrAuto(Mese)
            QvAux(Mese) = QvAux(Mese) - qvelgridAuto(Mese)
            QlAux(Mese) = QlAux(Mese) - qlelgridAuto(Mese)
            QtAux(Mese) = QtAux(Mese) - qtelgridAuto(Mese)
            QhAuxGen(Mese) = QhAuxGen(Mese) - qfvupresh(Mese)
            QwAuxGen(Mese) = QwAuxGen(Mese) - qfvupresw(Mese)
            QcAuxGen(Mese) = QcAuxGen(Mese) - qfvupresc(Mese)
        Next

        ' Rete copies and the cogeneration split repeat the zone logic on the building arrays: the
        ' same min(Ctot, production) and the same proportional shares.
        For Mese = 0 To 11
            QhAuxRete(Mese) = QhAux(Mese)
            QwAuxRete(Mese) = QwAux(Mese)
            QcAuxRete(Mese) = QcAux(Mese)
            QlAuxRete(Mese) = QlAux(Mese)
            QvAuxRete(Mese) = QvAux(Mese)
            QtAuxRete(Mese) = QtAux(Mese)
            QhAuxGenRete(Mese) = QhAuxGen(Mese)
            QwAuxGenRete(Mese) = QwAuxGen(Mese)
            QcAuxGenRete(Mese) = QcAuxGen(Mese)
        Next

        If fEnergiaElettricaOnSite Then
            valore = mFunctionCalc1.sumArray(QelCg)
            valore += mFunctionCalc1.sumArray(Qelcgren)
            If valore > 0 Then
                For Mese = 0 To 11
                    ElarB = 0
                    Ctot = 0
                    Ctot = QhAux(Mese) + QwAux(Mese) + QcAux(Mese) + QlAux(Mese) + QvAux(Mese) + QtAux(Mese)
                    Ctot = Ctot + QhAuxGen(Mese) + QwAuxGen(Mese) + QcAuxGen(Mese)
                    If Ctot > 0 Then
                        ElarB = CDbl(IIf(Ctot < QelCg(Mese) + Qelcgren(Mese), Ctot, QelCg(Mese) + Qelcgren(Mese)))
                        QhAuxRete(Mese) = Math.Round(QhAux(Mese) - ElarB * (QhAux(Mese) / Ctot), 0)
                        QwAuxRete(Mese) = Math.Round(QwAux(Mese) - ElarB * (QwAux(Mese) / Ctot), 0)
                        QcAuxRete(Mese) = Math.Round(QcAux(Mese) - ElarB * (QcAux(Mese) / Ctot), 0)
                        QlAuxRete(Mese) = Math.Round(QlAux(Mese) - ElarB * (QlAux(Mese) / Ctot), 0)
                        QvAuxRete(Mese) = Math.Round(QvAux(Mese) - ElarB * (QvAux(Mese) / Ctot), 0)
                        QtAuxRete(Mese) = Math.Round(QtAux(Mese) - ElarB * (QtAux(Mese) / Ctot), 0)
                        QhAuxGenRete(Mese) = Math.Round(QhAuxGen(Mese) - ElarB * (QhAuxGen(Mese) / Ctot), 0)
                        QwAuxGenRete(Mese) = Math.Round(QwAuxGen(Mese) - ElarB * (QwAuxGen(Mese) / Ctot), 0)
                        QcAuxGenRete(Mese) = Math.Round(QcAuxGen(Mese) - ElarB * (QcAuxGen(Mese) / Ctot), 0)
                    End If
                Next
            End If
        End If

        ' The accumulators restart from zero before the building sums. The zone results already
        ' written to FabbEp are not affected.
        Erase QhRen, QwRen, QcRen
        ReDim QhRen(11), QwRen(11), QcRen(11)
        Erase QhElRen, QwElRen
        ReDim QhElRen(11), QwElRen(11)
        Erase QhPren, QwPren, QcPren, QlPren, QvPren, QtPren
        ReDim QhPren(11), QwPren(11), QcPren(11), QlPren(11), QvPren(11), QtPren(11)
        Erase QhPtot, QwPtot, QcPtot, QlPtot, QvPtot, QtPtot
        ReDim QhPtot(11), QwPtot(11), QcPtot(11), QlPtot(11), QvPtot(11), QtPtot(11)

        ' Building auxiliary electricity is weighted as in the zone pass. EpH to EpT also collect
        ' the Rete values times fpel.
        For Mese = 0 To 11
            QhPren(Mese) = QhPren(Mese) + Math.Round(QhAuxRete(Mese) * fpelren, 0)
            QwPren(Mese) = QwPren(Mese) + Math.Round(QwAuxRete(Mese) * fpelren, 0)
            QcPren(Mese) = QcPren(Mese) + Math.Round(QcAuxRete(Mese) * fpelren, 0)
            QvPren(Mese) = QvPren(Mese) + Math.Round(QvAuxRete(Mese) * fpelren, 0)
            QlPren(Mese) = QlPren(Mese) + Math.Round(QlAuxRete(Mese) * fpelren, 0)
            QtPren(Mese) = QtPren(Mese) + Math.Round(QtAuxRete(Mese) * fpelren, 0)
            EpH(Mese) = EpH(Mese) + Math.Round(QhAuxRete(Mese) * fpel, 0)
            EpW(Mese) = EpW(Mese) + Math.Round(QwAuxRete(Mese) * fpel, 0)
            EpC(Mese) = EpC(Mese) + Math.Round(QcAuxRete(Mese) * fpel, 0)
            EpV(Mese) = EpV(Mese) + Math.Round(QvAuxRete(Mese) * fpel, 0)
            EpL(Mese) = EpL(Mese) + Math.Round(QlAuxRete(Mese) * fpel, 0)
            EpT(Mese) = EpT(Mese) + Math.Round(QtAuxRete(Mese) * fpel, 0)
            QhPtot(Mese) = QhPtot(Mese) + Math.Round(QhAux(Mese) * fpel + QhAuxRete(Mese) * fpelren, 0)
            QwPtot(Mese) = QwPtot(Mese) + Math.Round(QwAux(Mese) * fpel + QwAuxRete(Mese) * fpelren, 0)
            QcPtot(Mese) = QcPtot(Mese) + Math.Round(QcAux(Mese) * fpel + QcAuxRete(Mese) * fpelren, 0)
            QvPtot(Mese) = QvPtot(Mese) + Math.Round(QvAux(Mese) * fpel + QvAuxRete(Mese) * fpelren, 0)
            QlPtot(Mese) = QlPtot(Mese) + Math.Round(QlAux(Mese) * fpel + QlAuxRete(Mese) * fpelren, 0)
            QtPtot(Mese) = QtPtot(Mese) + Math.Round(QtAux(Mese) * fpel + QtAuxRete(Mese) * fpelren, 0)
            QhPren(Mese) = QhPren(Mese) + Math.Round(QhAuxGenRete(Mese) * fpelren, 0)
            QwPren(Mese) = QwPren(Mese) + Math.Round(QwAuxGenRete(Mese) * fpelren, 0)
            QcPren(Mese) = QcPren(Mese) + Math.Round(QcAuxGenRete(Mese) * fpelren, 0)
            EpH(Mese) = EpH(Mese) + Math.Round(QhAuxGenRete(Mese) * fpel, 0)
            EpW(Mese) = EpW(Mese) + Math.Round(QwAuxGenRete(Mese) * fpel, 0)
            EpC(Mese) = EpC(Mese) + Math.Round(QcAuxGenRete(Mese) * fpel, 0)
            QhPtot(Mese) = QhPtot(Mese) + Math.Round(QhAuxGen(Mese) * fpel + QhAuxGenRete(Mese) * fpelren, 0)
            QwPtot(Mese) = QwPtot(Mese) + Math.Round(QwAuxGen(Mese) * fpel + QwAuxGenRete(Mese) * fpelren, 0)
            QcPtot(Mese) = QcPtot(Mese) + Math.Round(QcAuxGen(Mese) * fpel + QcAuxGenRete(Mese) * fpelren, 0)
        Next

        ' Self-consumed building electricity enters Pren and Ptot one for one, as in the zone
        ' pass.
        For Mese = 0 To 11
            QhPren(Mese) = QhPren(Mese) + qhelgrAuto(Mese) + qfvupresh(Mese)
            QwPren(Mese) = QwPren(Mese) + qwelgrAuto(Mese) + qfvupresw(Mese)
            QcPren(Mese) = QcPren(Mese) + qcelgrAuto(Mese) + qfvupresc(Mese)
            QvPren(Mese) = QvPren(Mese) + qvelgridAuto(Mese)
            QlPren(Mese) = QlPren(Mese) + qlelgridAuto(Mese)
            QtPren(Mese) = QtPren(Mese) + qtelgridAuto(Mese)
            QhPtot(Mese) = QhPtot(Mese) + qhelgrAuto(Mese) + qfvupresh(Mese)
            QwPtot(Mese) = QwPtot(Mese) + qwelgrAuto(Mese) + qfvupresw(Mese)
            QcPtot(Mese) = QcPtot(Mese) + qcelgrAuto(Mese) + qfvupresc(Mese)
            QvPtot(Mese) = QvPtot(Mese) + qvelgridAuto(Mese)
            QlPtot(Mese) = QlPtot(Mese) + qlelgridAuto(Mese)
            QtPtot(Mese) = QtPtot(Mese) + qtelgridAuto(Mese)
        Next

        ' Here QP?Aux includes lighting, ventilation and transport, which the zone pass leaves
        ' out.
        QhAuxEne = 0
        QwAuxEne = 0
        QcAuxEne = 0
        QlAuxEne = 0
        QvAuxEne = 0
        QtrAuxEne = 0
        For Mese = 0 To 11
            QPhAux(Mese) = Math.Round(QhAux(Mese) * fpel, 0)
            QPwAux(Mese) = Math.Round(QwAux(Mese) * fpel, 0)
            QPcAux(Mese) = Math.Round(QcAux(Mese) * fpel, 0)
            QPlAux(Mese) = Math.Round(QlAux(Mese) * fpel, 0)
            QPvAux(Mese) = Math.Round(QvAux(Mese) * fpel, 0)
            QPtAux(Mese) = Math.Round(QtAux(Mese) * fpel, 0)
            QhAuxEne += QhAux(Mese)
            QwAuxEne += QwAux(Mese)
            QcAuxEne += QcAux(Mese)
            QvAuxEne += QvAux(Mese)
            QlAuxEne += QlAux(Mese)
            QtrAuxEne += QtAux(Mese)
        Next
        QhAuxEne = Math.Round(QhAuxEne, 0)
        QwAuxEne = Math.Round(QwAuxEne, 0)
        QcAuxEne = Math.Round(QcAuxEne, 0)
        QvAuxEne = Math.Round(QvAuxEne, 0)
        QlAuxEne = Math.Round(QlAuxEne, 0)
        QtrAuxEne = Math.Round(QtrAuxEne, 0)

        ' Only the Del and Eres arrays restart here. Pren, Ptot and Ren keep the auxiliary terms
        ' just added, and the generator sums below build on top of them.
        Erase QhDel, QwDel, QcDel, QhEres, QwEres
        ReDim QhDel(11), QwDel(11), QcDel(11), QhEres(11), QwEres(11)
        ConsumoEl = 0

        'ciclo sulle zone: impianti non autonomi
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            ' Second zone pass. Only systems that are not autonomous add to the building totals,
            ' and their fuel records go to DatiC.IEp with ApeConvenzionale always equal to the
            ' consumption.
            ConsumoEl = 0
            For Each gen As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbRisc.gt.Gen
                ' ConsumoEl restarts for each generator, so every electric generator gets its own
                ' record, and each such record has the building's whole annual qfvupresh divided
                ' by 1000 deducted. For an autonomous zone it stays 0, and no record is added.
                ConsumoEl = 0
                If Not zona.Value.FabbRisc.Impianto_Autonomo Then
                    fpren = gen.Value.fpren
                    If gen.Value.Combustibile_id192 <> "0" Then
                        For Mese = 0 To 11
                            QhDel(Mese) = QhDel(Mese) + gen.Value.QPdel(Mese)
                            QhPtot(Mese) = QhPtot(Mese) + gen.Value.QPtot(Mese)
                        Next
                    End If
                    For Mese = 0 To 11
                        QhPren(Mese) = QhPren(Mese) + gen.Value.QPren(Mese)
                        If gen.Value.Combustibile_id192 = "0" Then
                            QhPtot(Mese) = QhPtot(Mese) + gen.Value.QPren(Mese)
                        End If
                        If fpren > 0 Then
                            QhRen(Mese) = QhRen(Mese) + gen.Value.QPren(Mese)
                        End If
                        QhEres(Mese) = QhEres(Mese) + gen.Value.GenPdc.QpEres(Mese)
                    Next
                    ' CO2emdel is summed for every non-autonomous generator, electric or not. The
                    ' zone pass adds it only for non-electric generators.
                    totCO2eqH += mFunctionCalc1.SumRange(gen.Value.CO2emdel, 0, 12)
                    If gen.Value.Combustibile_id192 = "0" Then
                        ConsumoEl += mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
                    Else
                        valore = mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
                        If valore > 0 Then
                            Dim cons As New consumo()
                            cons.combustibileId192 = gen.Value.Combustibile_id192
                            cons.combustibileDescrizione = gen.Value.Combustibile_Descrizione
                            cons.CombustibileUM = gen.Value.Combustibile_Unita_Misura
                            cons.CombustibileConsumo = valore
                            cons.ApeConvenzionale = valore
                            DatiC.IEp.ConsumoH.Add(common.getGUID(), cons)
                            cons = Nothing
                        End If
                    End If
                End If
                If ConsumoEl > 0 Then
                    ConsumoEl -= mFunctionCalc1.sumArray(qfvupresh) / 1000
                    Dim consEl As New consumo()
                    consEl.combustibileId192 = "0"
                    consEl.combustibileDescrizione = "Energia elettrica da rete"
                    consEl.CombustibileUM = "kWh"
                    consEl.CombustibileConsumo = ConsumoEl
                    consEl.ApeConvenzionale = ConsumoEl
                    DatiC.IEp.ConsumoH.Add(common.getGUID(), consEl)
                    consEl = Nothing
                End If
            Next

            ' Non-autonomous DHW generators follow the same rules, writing to DatiC.IEp.ConsumoW
            ' and deducting qfvupresw.
            For Each gen As KeyValuePair(Of String, Sottosistema) In zona.Value.FabbACS.gt.Gen
                ConsumoEl = 0
                If Not zona.Value.FabbACS.Impianto_Autonomo Then
                    fpren = gen.Value.fpren
                    If gen.Value.Combustibile_id192 <> "0" Then
                        For Mese = 0 To 11
                            QwDel(Mese) = QwDel(Mese) + gen.Value.QPdel(Mese)
                            QwPtot(Mese) = QwPtot(Mese) + gen.Value.QPtot(Mese)
                        Next
                    End If
                    For Mese = 0 To 11
                        QwPren(Mese) = QwPren(Mese) + gen.Value.QPren(Mese)
                        If gen.Value.Combustibile_id192 = "0" Then
                            QwPtot(Mese) = QwPtot(Mese) + gen.Value.QPren(Mese)
                        End If
                        If fpren > 0 Then
                            QwRen(Mese) = QwRen(Mese) + gen.Value.QPren(Mese)
                        End If
                        QwEres(Mese) = QwEres(Mese) + gen.Value.GenPdc.QpEres(Mese)
                    Next
                    totCO2eqW += mFunctionCalc1.SumRange(gen.Value.CO2emdel, 0, 12)
                    If gen.Value.Combustibile_id192 = "0" Then
                        ConsumoEl += mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
                    Else
                        valore = mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
                        If valore > 0 Then
                            Dim cons As New consumo()
                            cons.combustibileId192 = gen.Value.Combustibile_id192
                            cons.combustibileDescrizione = gen.Value.Combustibile_Descrizione
                            cons.CombustibileUM = gen.Value.Combustibile_Unita_Misura
                            cons.CombustibileConsumo = valore
                            cons.ApeConvenzionale = valore
                            DatiC.IEp.ConsumoW.Add(common.getGUID(), cons)
                            cons = Nothing
                        End If
                    End If
                End If
                If ConsumoEl > 0 Then
                    ConsumoEl -= mFunctionCalc1.sumArray(qfvupresw) / 1000
                    Dim consEl As New consumo()
                    consEl.combustibileId192 = "0"
                    consEl.combustibileDescrizione = "Energia elettrica da rete"
                    consEl.CombustibileUM = "kWh"
                    consEl.CombustibileConsumo = ConsumoEl
                    consEl.ApeConvenzionale = ConsumoEl
                    DatiC.IEp.ConsumoW.Add(common.getGUID(), consEl)
                    consEl = Nothing
                End If
            Next
        Next

        'riscaldamento centralizzato
        ConsumoEl = 0
        ' Building heating generators from DatiC.IRisc follow the same rules as the non-autonomous
        ' zone generators, with no autonomy test.
        For Each gen As KeyValuePair(Of String, Sottosistema) In DatiC.IRisc.gt.Gen
            ConsumoEl = 0
            fpren = gen.Value.fpren
            If gen.Value.Combustibile_id192 <> "0" Then
                For Mese = 0 To 11
                    QhDel(Mese) = QhDel(Mese) + gen.Value.QPdel(Mese)
                    QhPtot(Mese) = QhPtot(Mese) + gen.Value.QPtot(Mese)
                Next
            End If
            For Mese = 0 To 11
                QhPren(Mese) = QhPren(Mese) + gen.Value.QPren(Mese)
                If gen.Value.Combustibile_id192 = "0" Then
                    QhPtot(Mese) = QhPtot(Mese) + gen.Value.QPren(Mese)
                End If
                If fpren > 0 Then
                    QhRen(Mese) = QhRen(Mese) + gen.Value.QPren(Mese)
                End If
                QhEres(Mese) = QhEres(Mese) + gen.Value.GenPdc.QpEres(Mese)
            Next
            totCO2eqH += mFunctionCalc1.SumRange(gen.Value.CO2emdel, 0, 12)
            If gen.Value.Combustibile_id192 = "0" Then
                ConsumoEl += mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
            Else
                valore = mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
                If valore > 0 Then
                    Dim cons As New consumo()
                    cons.combustibileId192 = gen.Value.Combustibile_id192
                    cons.combustibileDescrizione = gen.Value.Combustibile_Descrizione
                    cons.CombustibileUM = gen.Value.Combustibile_Unita_Misura
                    cons.CombustibileConsumo = valore
                    cons.ApeConvenzionale = valore
                    DatiC.IEp.ConsumoH.Add(common.getGUID(), cons)
                    cons = Nothing
                End If
            End If
            If ConsumoEl > 0 Then
                ConsumoEl -= mFunctionCalc1.sumArray(qfvupresh) / 1000
                Dim consEl As New consumo()
                consEl.combustibileId192 = "0"
                consEl.combustibileDescrizione = "Energia elettrica da rete"
                consEl.CombustibileUM = "kWh"
                consEl.CombustibileConsumo = ConsumoEl
                consEl.ApeConvenzionale = ConsumoEl
                DatiC.IEp.ConsumoH.Add(common.getGUID(), consEl)
                consEl = Nothing
            End If
        Next

        'acqua calda sanitaria centralizzata
        For Each gen As KeyValuePair(Of String, Sottosistema) In DatiC.IACS.gt.Gen
            ' Building DHW generators from DatiC.IACS add to the same DHW sums and records, again
            ' one electric record per generator.
            ConsumoEl = 0
            fpren = gen.Value.fpren
            If gen.Value.Combustibile_id192 <> "0" Then
                For Mese = 0 To 11
                    QwDel(Mese) = QwDel(Mese) + gen.Value.QPdel(Mese)
                    QwPtot(Mese) = QwPtot(Mese) + gen.Value.QPtot(Mese)
                Next
            End If
            For Mese = 0 To 11
                QwPren(Mese) = QwPren(Mese) + gen.Value.QPren(Mese)
                If gen.Value.Combustibile_id192 = "0" Then
                    QwPtot(Mese) = QwPtot(Mese) + gen.Value.QPren(Mese)
                End If
                If fpren > 0 Then
                    QwRen(Mese) = QwRen(Mese) + gen.Value.QPren(Mese)
                End If
                QwEres(Mese) = QwEres(Mese) + gen.Value.GenPdc.QpEres(Mese)
            Next
            totCO2eqW += mFunctionCalc1.SumRange(gen.Value.CO2emdel, 0, 12)
            If gen.Value.Combustibile_id192 = "0" Then
                ConsumoEl += mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
            Else
                valore = mFunctionCalc1.SumRange(gen.Value.Combustibile_Consumo, 0, 12)
                If valore > 0 Then
                    Dim cons As New consumo()
                    cons.combustibileId192 = gen.Value.Combustibile_id192
                    cons.combustibileDescrizione = gen.Value.Combustibile_Descrizione
                    cons.CombustibileUM = gen.Value.Combustibile_Unita_Misura
                    cons.CombustibileConsumo = valore
                    cons.ApeConvenzionale = valore
                    DatiC.IEp.ConsumoW.Add(common.getGUID(), cons)
                    cons = Nothing
                End If
            End If
            If ConsumoEl > 0 Then
                ConsumoEl -= mFunctionCalc1.sumArray(qfvupresw) / 1000
                Dim consEl As New consumo()
                consEl.combustibileId192 = "0"
                consEl.combustibileDescrizione = "Energia elettrica da rete"
                consEl.CombustibileUM = "kWh"
                consEl.CombustibileConsumo = ConsumoEl
                consEl.ApeConvenzionale = ConsumoEl
                DatiC.IEp.ConsumoW.Add(common.getGUID(), consEl)
                consEl = Nothing
            End If
        Next

        'raffrescamento
        ConsumoEl = 0
        ' Non-autonomous zone cooling systems add to the building cooling sums. Their electric
        ' consumption accumulates across all zones into ConsumoEl and is booked once, after the
        ' loop.
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            If Not zona.Value.FabbRaff.Impianto_Autonomo Then
                totCO2eqC += mFunctionCalc1.SumRange(zona.Value.FabbRaff.CO2emdel, 0, 12)
                If zona.Value.FabbRaff.Combustibile_id192 <> "0" Then
                    For Mese = 0 To 11
                        QcDel(Mese) = QcDel(Mese) + zona.Value.FabbRaff.Qpdel(Mese)
                        QcPren(Mese) = QcPren(Mese) + zona.Value.FabbRaff.Qpren(Mese)
                        QcPtot(Mese) = QcPtot(Mese) + zona.Value.FabbRaff.Qptot(Mese)
                    Next
                End If
                fpren = zona.Value.FabbRaff.fpren
                If fpren > 0 Then
                    For Mese = 0 To 11
                        QcRen(Mese) = QcRen(Mese) + zona.Value.FabbRaff.Qpren(Mese)
                    Next
                End If
                If zona.Value.FabbRaff.Combustibile_id192 = "0" Then
                    ConsumoEl += mFunctionCalc1.SumRange(zona.Value.FabbRaff.Combustibile_Consumo, 0, 12)
                Else
                    valore = mFunctionCalc1.SumRange(zona.Value.FabbRaff.Combustibile_Consumo, 0, 12)
                    If valore > 0 Then
                        Dim cons As New consumo()
                        cons.combustibileId192 = zona.Value.FabbRaff.Combustibile_id192
                        cons.combustibileDescrizione = zona.Value.FabbRaff.Combustibile_Descrizione
                        cons.CombustibileUM = zona.Value.FabbRaff.Combustibile_Unita_Misura
                        cons.CombustibileConsumo = valore
                        cons.ApeConvenzionale = valore
                        DatiC.IEp.ConsumoC.Add(common.getGUID(), cons)
                        cons = Nothing
                    End If
                End If
            End If
        Next
        ' One record covers all electric zone cooling, less the annual qfvupresc divided by 1000.
        If ConsumoEl > 0 Then
            ConsumoEl -= mFunctionCalc1.sumArray(qfvupresc) / 1000
            Dim consElZ As New consumo()
            consElZ.combustibileId192 = "0"
            consElZ.combustibileDescrizione = "Energia elettrica da rete"
            consElZ.CombustibileUM = "kWh"
            consElZ.CombustibileConsumo = ConsumoEl
            consElZ.ApeConvenzionale = ConsumoEl
            DatiC.IEp.ConsumoC.Add(common.getGUID(), consElZ)
            consElZ = Nothing
            ' ConsumoEl is reset after the record, so the building cooling system below starts
            ' from zero.
            ConsumoEl = 0
        End If
        ' The building cooling system counts only when it is not autonomous, and it gets its own
        ' electric record, again less the annual qfvupresc divided by 1000.
        If Not DatiC.IRaff.Impianto_Autonomo Then
            totCO2eqC += mFunctionCalc1.SumRange(DatiC.IRaff.CO2emdel, 0, 12)
            If DatiC.IRaff.Combustibile_id192 <> "0" Then
                For Mese = 0 To 11
                    QcDel(Mese) = QcDel(Mese) + DatiC.IRaff.Qpdel(Mese)
                    QcPren(Mese) = QcPren(Mese) + DatiC.IRaff.Qpren(Mese)
                    QcPtot(Mese) = QcPtot(Mese) + DatiC.IRaff.Qptot(Mese)
                Next
            End If
            fpren = DatiC.IRaff.fpren
            If fpren > 0 Then
                For Mese = 0 To 11
                    QcRen(Mese) = QcRen(Mese) + DatiC.IRaff.Qpren(Mese)
                Next
            End If
            If DatiC.IRaff.Combustibile_id192 = "0" Then
                ConsumoEl += mFunctionCalc1.SumRange(DatiC.IRaff.Combustibile_Consumo, 0, 12)
            Else
                valore = mFunctionCalc1.SumRange(DatiC.IRaff.Combustibile_Consumo, 0, 12)
                If valore > 0 Then
                    Dim consR As New consumo()
                    consR.combustibileId192 = DatiC.IRaff.Combustibile_id192
                    consR.combustibileDescrizione = DatiC.IRaff.Combustibile_Descrizione
                    consR.CombustibileUM = DatiC.IRaff.Combustibile_Unita_Misura
                    consR.CombustibileConsumo = valore
                    consR.ApeConvenzionale = valore
                    DatiC.IEp.ConsumoC.Add(common.getGUID(), consR)
                    consR = Nothing
                End If
            End If
        End If
        If ConsumoEl > 0 Then
            ConsumoEl -= mFunctionCalc1.sumArray(qfvupresc) / 1000
            Dim consElR As New consumo()
            consElR.combustibileId192 = "0"
            consElR.combustibileDescrizione = "Energia elettrica da rete"
            consElR.CombustibileUM = "kWh"
            consElR.CombustibileConsumo = ConsumoEl
            consElR.ApeConvenzionale = ConsumoEl
            DatiC.IEp.ConsumoC.Add(common.getGUID(), consElR)
            consElR = Nothing
        End If

        ' Self-consumed building electricity is taken out of the building CO2, as in the zone
        ' pass: the PV generator shares only when positive, the auxiliary shares in every month.
        For Mese = 0 To 11
            If qfvupresh(Mese) > 0 Then
                totCO2eqH -= femel * (qfvupresh(Mese) / 1000)
            End If
            If qfvupresw(Mese) > 0 Then
                totCO2eqW -= femel * (qfvupresw(Mese) / 1000)
            End If
            If qfvupresc(Mese) > 0 Then
                totCO2eqC -= femel * (qfvupresc(Mese) / 1000)
            End If
            totCO2eqH -= femel * (qhelgrAuto(Mese) / 1000)
            totCO2eqW -= femel * (qwelgrAuto(Mese) / 1000)
            totCO2eqC -= femel * (qcelgrAuto(Mese) / 1000)
            totCO2eqV -= femel * (qvelgridAuto(Mese) / 1000)
            totCO2eqL -= femel * (qlelgridAuto(Mese) / 1000)
            totCO2eqT -= femel * (qtelgridAuto(Mese) / 1000)
        Next

        ' Each service is rounded to five decimals before summing, and the sum is rounded again.
        totCO2eq = 0
        totCO2eqH = Math.Round(totCO2eqH, 5)
        totCO2eqW = Math.Round(totCO2eqW, 5)
        totCO2eqC = Math.Round(totCO2eqC, 5)
        totCO2eqL = Math.Round(totCO2eqL, 5)
        totCO2eqV = Math.Round(totCO2eqV, 5)
        totCO2eqT = Math.Round(totCO2eqT, 5)
        totCO2eq = totCO2eqH + totCO2eqW + totCO2eqC + totCO2eqL + totCO2eqV + totCO2eqT
        totCO2eq = Math.Round(totCO2eq, 5)

        ' Building Qp uses the same heating-plus-DHW rule, with negative months floored at zero.
        Erase Qp
        ReDim Qp(11)
        For Mese = 0 To 11
            Qp(Mese) = QhPtot(Mese) - QhPren(Mese) + (QwPtot(Mese) - QwPren(Mese))
            If Qp(Mese) < 0 Then
                Qp(Mese) = 0
            End If
        Next

        ' ElRen and Ren for the building use the recomputed self-consumption arrays and the
        ' building Rete arrays.
        Erase QhElRen, QwElRen, QcElRen, QvElRen, QlElRen, QtElRen
        ReDim QhElRen(11), QwElRen(11), QcElRen(11), QvElRen(11), QlElRen(11), QtElRen(11)
        For Mese = 0 To 11
            valore = qhelgrAuto(Mese) + qfvupresh(Mese)
            QhElRen(Mese) = QhElRen(Mese) + valore
            valore = qwelgrAuto(Mese) + qfvupresw(Mese)
            QwElRen(Mese) = QwElRen(Mese) + valore
            valore = qcelgrAuto(Mese) + qfvupresc(Mese)
            QcElRen(Mese) = QcElRen(Mese) + valore
            valore = qlelgridAuto(Mese)
            QlElRen(Mese) = QlElRen(Mese) + valore
            valore = qvelgridAuto(Mese)
            QvElRen(Mese) = QvElRen(Mese) + valore
            valore = qtelgridAuto(Mese)
            QtElRen(Mese) = QtElRen(Mese) + valore
            QhRen(Mese) = QhRen(Mese) + QhAuxRete(Mese) * fpelren + QhAuxGenRete(Mese) * fpelren
            QwRen(Mese) = QwRen(Mese) + QwAuxRete(Mese) * fpelren + QwAuxGenRete(Mese) * fpelren
            QcRen(Mese) = QcRen(Mese) + QcAuxRete(Mese) * fpelren + QcAuxGenRete(Mese) * fpelren
        Next

        'quote rinnovabili
        sumRenTot = 0
        ' The building shares use the same formula as the zone shares. Qr again covers only
        ' heating, DHW and cooling.
        sumTotTot = 0
        sumRen = 0
        sumTot = 0
        For Mese = 0 To 11
            sumRen += QhPren(Mese)
            sumTot += QhPtot(Mese)
        Next
        sumRenTot = sumRen
        sumTotTot = sumTot
        QrH = 0
        If sumTot > 0 Then
            QrH = Math.Round(sumRen / sumTot * 100, 4)
        End If
        sumRen = 0
        sumTot = 0
        For Mese = 0 To 11
            sumRen += QwPren(Mese)
            sumTot += QwPtot(Mese)
        Next
        sumRenTot += sumRen
        sumTotTot += sumTot
        QrW = 0
        If sumTot > 0 Then
            QrW = Math.Round(sumRen / sumTot * 100, 4)
        End If
        sumRen = 0
        sumTot = 0
        For Mese = 0 To 11
            sumRen += QcPren(Mese)
            sumTot += QcPtot(Mese)
        Next
        sumRenTot += sumRen
        sumTotTot += sumTot
        QrC = 0
        If sumTot > 0 Then
            QrC = Math.Round(sumRen / sumTot * 100, 4)
        End If
        Qr = 0
        If sumTotTot > 0 Then
            Qr = Math.Round(sumRenTot / sumTotTot * 100, 4)
        End If
        sumRen = 0
        sumTot = 0
        For Mese = 0 To 11
            sumRen += QlPren(Mese)
            sumTot += QlPtot(Mese)
        Next
        QrL = 0
        If sumTot > 0 Then
            QrL = Math.Round(sumRen / sumTot * 100, 4)
        End If
        sumRen = 0
        sumTot = 0
        For Mese = 0 To 11
            sumRen += QvPren(Mese)
            sumTot += QvPtot(Mese)
        Next
        QrV = 0
        If sumTot > 0 Then
            QrV = Math.Round(sumRen / sumTot * 100, 4)
        End If
        sumRen = 0
        sumTot = 0
        For Mese = 0 To 11
            sumRen += QtPren(Mese)
            sumTot += QtPtot(Mese)
        Next
        QrT = 0
        If sumTot > 0 Then
            QrT = Math.Round(sumRen / sumTot * 100, 4)
        End If

        ' Building delivered energy is total minus renewable minus the fpel-weighted auxiliaries.
        ' This replaces the generator QPdel sums.
        For Mese = 0 To 11
            QhDel(Mese) = QhPtot(Mese) - QhPren(Mese) - QPhAux(Mese)
            QwDel(Mese) = QwPtot(Mese) - QwPren(Mese) - QPwAux(Mese)
            QcDel(Mese) = QcPtot(Mese) - QcPren(Mese) - QPcAux(Mese)
        Next

        ' Building monthly results go to DatiC.IEp, mirroring what each zone's FabbEp received.
        For Mese = 0 To 11
            DatiC.IEp.QHC(Mese) = QhDel(Mese)
            DatiC.IEp.QWC(Mese) = QwDel(Mese)
            DatiC.IEp.QCC(Mese) = QcDel(Mese)
            DatiC.IEp.QhAux(Mese) = QhAux(Mese)
            DatiC.IEp.Qwaux(Mese) = QwAux(Mese)
            DatiC.IEp.QCaux(Mese) = QcAux(Mese)
            DatiC.IEp.QLaux(Mese) = QlAux(Mese)
            DatiC.IEp.QVaux(Mese) = QvAux(Mese)
            DatiC.IEp.QTaux(Mese) = QtAux(Mese)
            DatiC.IEp.QPHaux(Mese) = QPhAux(Mese)
            DatiC.IEp.QPWaux(Mese) = QPwAux(Mese)
            DatiC.IEp.QPCaux(Mese) = QPcAux(Mese)
            DatiC.IEp.Qp(Mese) = Qp(Mese)
            DatiC.IEp.QHpren(Mese) = QhPren(Mese)
            DatiC.IEp.QCpren(Mese) = QcPren(Mese)
            DatiC.IEp.QWpren(Mese) = QwPren(Mese)
            DatiC.IEp.QVpren(Mese) = QvPren(Mese)
            DatiC.IEp.QLpren(Mese) = QlPren(Mese)
            DatiC.IEp.QTpren(Mese) = QtPren(Mese)
            DatiC.IEp.QHEres(Mese) = QhEres(Mese)
            DatiC.IEp.QWEres(Mese) = QwEres(Mese)
        Next
        DatiC.IEp.fpel = fpel

        ' The non-renewable part per service is Ptot minus Pren, built in the reused scratch array
        ' and copied element by element.
        For Mese = 0 To 11
            QPnren(Mese) = QhPtot(Mese) - QhPren(Mese)
            DatiC.IEp.QHpnren(Mese) = QPnren(Mese)
        Next
        For Mese = 0 To 11
            QPnren(Mese) = QcPtot(Mese) - QcPren(Mese)
            DatiC.IEp.QCpnren(Mese) = QPnren(Mese)
        Next
        For Mese = 0 To 11
            QPnren(Mese) = QwPtot(Mese) - QwPren(Mese)
            DatiC.IEp.QWpnren(Mese) = QPnren(Mese)
        Next
        For Mese = 0 To 11
            QPnren(Mese) = QvPtot(Mese) - QvPren(Mese)
            DatiC.IEp.QVpnren(Mese) = QPnren(Mese)
        Next
        For Mese = 0 To 11
            QPnren(Mese) = QlPtot(Mese) - QlPren(Mese)
            DatiC.IEp.QLpnren(Mese) = QPnren(Mese)
        Next
        For Mese = 0 To 11
            QPnren(Mese) = QtPtot(Mese) - QtPren(Mese)
            DatiC.IEp.QTpnren(Mese) = QPnren(Mese)
        Next
        For Mese = 0 To 11
            DatiC.IEp.QHptot(Mese) = QhPtot(Mese)
            DatiC.IEp.QCptot(Mese) = QcPtot(Mese)
            DatiC.IEp.QWptot(Mese) = QwPtot(Mese)
            DatiC.IEp.QVptot(Mese) = QvPtot(Mese)
            DatiC.IEp.QLptot(Mese) = QlPtot(Mese)
            DatiC.IEp.QTptot(Mese) = QtPtot(Mese)
        Next

        ' Annual building totals via SumRange, followed by the shares and the CO2 values rounded
        ' above.
        DatiC.IEp.QHren = mFunctionCalc1.SumRange(QhRen, 0, 12)
        DatiC.IEp.QWren = mFunctionCalc1.SumRange(QwRen, 0, 12)
        DatiC.IEp.QCren = mFunctionCalc1.SumRange(QcRen, 0, 12)
        DatiC.IEp.QHelren = mFunctionCalc1.SumRange(QhElRen, 0, 12)
        DatiC.IEp.QWelren = mFunctionCalc1.SumRange(QwElRen, 0, 12)
        DatiC.IEp.QCelren = mFunctionCalc1.SumRange(QcElRen, 0, 12)
        DatiC.IEp.QVelren = mFunctionCalc1.SumRange(QvElRen, 0, 12)
        DatiC.IEp.QLelren = mFunctionCalc1.SumRange(QlElRen, 0, 12)
        DatiC.IEp.QTelren = mFunctionCalc1.SumRange(QtElRen, 0, 12)
        DatiC.IEp.QHtot = mFunctionCalc1.SumRange(QhPtot, 0, 12)
        DatiC.IEp.QWtot = mFunctionCalc1.SumRange(QwPtot, 0, 12)
        DatiC.IEp.QCtot = mFunctionCalc1.SumRange(QcPtot, 0, 12)
        DatiC.IEp.QVtot = mFunctionCalc1.SumRange(QvPtot, 0, 12)
        DatiC.IEp.QLtot = mFunctionCalc1.SumRange(QlPtot, 0, 12)
        DatiC.IEp.QTtot = mFunctionCalc1.SumRange(QtPtot, 0, 12)
        DatiC.IEp.QRH = QrH
        DatiC.IEp.QRW = QrW
        DatiC.IEp.QRC = QrC
        DatiC.IEp.QRV = QrV
        DatiC.IEp.QRL = QrL
        DatiC.IEp.QRT = QrT
        DatiC.IEp.QR = Qr
        DatiC.IEp.CO2eqH = totCO2eqH
        DatiC.IEp.CO2eqW = totCO2eqW
        DatiC.IEp.CO2eqC = totCO2eqC
        DatiC.IEp.CO2eqL = totCO2eqL
        DatiC.IEp.CO2eqV = totCO2eqV
        DatiC.IEp.CO2eqT = totCO2eqT
        DatiC.IEp.CO2eq = totCO2eq

        ' Building auxiliary electricity in kWh is passed to TotaliCombustibile as both of its
        ' first two arguments. The per-service kWh are stored rounded to three decimals.
        valore = (QhAuxEne + QwAuxEne + QcAuxEne + QlAuxEne + QvAuxEne + QtrAuxEne) / 1000
        DatiC.IEp.ConsumoTOT = TotaliCombustibile(valore, valore, DatiC.IEp)
        DatiC.IEp.ConsumoENEL.CEnelH = Math.Round(QhAuxEne / 1000, 3)
        DatiC.IEp.ConsumoENEL.CEnelW = Math.Round(QwAuxEne / 1000, 3)
        DatiC.IEp.ConsumoENEL.CEnelC = Math.Round(QcAuxEne / 1000, 3)
        DatiC.IEp.ConsumoENEL.CEnelV = Math.Round(QvAuxEne / 1000, 3)
        DatiC.IEp.ConsumoENEL.CEnelL = Math.Round(QlAuxEne / 1000, 3)
        DatiC.IEp.ConsumoENEL.CEnelT = Math.Round(QtrAuxEne / 1000, 3)

        ' Reached after all building and zone results have been written.
        Return True

    End Function

End Module
