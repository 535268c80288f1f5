' Computes whole-building energy indices for heating, hot water, cooling, ventilation, lighting
' and transport, service by service and always in that order, then builds an energy-class scale
' from the summed non-renewable index. Heating, hot water and cooling add monthly values from
' every zone in DatiC.ZoneT; the other three read monthly arrays held on DatiC. Each totals its
' months, applies fixed efficiencies or Wfix/Wvar weights, and divides by the reference area AL1;
' results go to the matching DatiC.IEPcalc block. One set of monthly arrays and totals is reset
' and reused between services, while EpInvol and ApglRen2 carry the running non-renewable and
' renewable sums into DatiC.IEPgl.
Option Compare Text

Imports Chilkat

Partial Module mDML90

#Region "PES"
#End Region


    ' NOTE:
    ' mCalcolo.DatiC.IEnv.NumUC e mCalcolo.DatiC.IEnv.NumUCEst
    ' vanno usati per determinare Qgnin nei modelli a 7 parametri per tener conto di situazioni con solo parti Est
    '-------------------------------------------------------------------------------
    Private Sub CalcoloEpglLimDM90Impianto(ByVal xmlPERif As Xml, ByVal xmlIn As Xml)
        ' Monthly accumulators with indices 0 to 11, one per month; they are re-dimensioned to
        ' fresh zeroed arrays before each service reuses them.
        Dim IEPnren_mese(11) As Double
        Dim IEQgnOut_mese(11) As Double
        Dim IEQgnIn_mese(11) As Double
        Dim IEQtot_mese(11) As Double
        Dim IEQtotren_mese(11) As Double
        Dim IEQh1_mese(11) As Double
        Dim IEQlu_mese(11) As Double
        Dim IEQvmc_mese(11) As Double

        ' Weights that turn monthly delivered energy into its non-renewable (Wfix) and renewable
        ' (Wvar) parts; each service sets its own pair before use.
        Dim Wfix As Single, Wvar As Single
        Dim valEta As Single
        Dim EpglNren As Double
        Dim i As Integer
        Dim EtaG As Single
        Dim EpglRen2 As Double, ApglRen2 As Double

        ' EpInvol is the running non-renewable index over all services, and AL1 is the area every
        ' index is divided by.
        Dim EpInvolTot As Double, AL1 As Single
        Dim QIdeale_tot As Double, QTotIdealRaff_tot As Double, QtotrenDRaff_tot As Double
        Dim QVentTot As Double

        Dim EpInvol As Double, EpApi As Double
        Dim EpInvolConv As Double

        Dim QsolareDim As Boolean
        Dim AFineSup As Single, AFineInf As Single
        Dim xmlbis As Xml
        ' presente holds whether the current service is present. With Option Compare Text the match
        ' against "True" ignores case.
        Dim presente As Boolean = IIf(xmlIn.FindChild("Dati_Generali|Servizi_Inclusi|Riscaldamento|Presente").Content = "True", True, False)

        QsolareDim = True 'valore predefinito x Qsup e Qinf
        ' When Dati_Generali|ApeConvenzionale is "True", QsolareDim is False and EpInvolConv stays
        ' 0 for heating and cooling.
        QsolareDim = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|ApeConvenzionale") = "True", False, True)
        'In AFineSup non uso AU modificata, ma SplV
        AFineSup = mCalcolo.DatiC.IDim.SUCnd
        AFineInf = mCalcolo.DatiC.IDim.SUHnd
        AL1 = mCalcolo.DatiC.IDim.SUH

        xmlbis = xmlIn.FindChild("Dati_Generali|Servizi_Inclusi")
        ' A positive heating Superficie_Utile from the input wins; otherwise AL1 is the larger of
        ' AFineInf and AFineSup. For example, AFineInf = 120 and AFineSup = 95 give AL1 = 120. If
        ' AL1 ends at 0, every "If AL1 > 0" guard below leaves its index at 0, which avoids a
        ' division by zero.
        If LoadNum(xmlbis.FindChild("Riscaldamento|Superficie_Utile").Content) > 0 Then
            AL1 = LoadNum(xmlbis.FindChild("Riscaldamento|Superficie_Utile").Content)
        Else
            AL1 = IIf(AFineInf > AFineSup, AFineInf, AFineSup)
        End If
        'la AL in ingresso a scostamento, è la AU inf, che che viene in PDR sostituita con la superficie climatizzata inferiore

        'La superficie utile non puo essere maggiore di quella climatizzata 
        'inizializzazioni riscaldamento
        IEPnren_mese = Nothing
        IEQgnOut_mese = Nothing
        IEQgnIn_mese = Nothing
        IEQtot_mese = Nothing
        IEQtotren_mese = Nothing
        ' ReDim without Preserve yields new arrays of 12 zeros, so sums start clean.
        ReDim IEPnren_mese(11)
        ReDim IEQgnOut_mese(11)
        ReDim IEQgnIn_mese(11)
        ReDim IEQtot_mese(11)
        ReDim IEQtotren_mese(11)

        QTotIdealRaff_tot = 0
        QIdeale_tot = 0
        QtotrenDRaff_tot = 0

        'riscaldamento
        For Each Item In DatiC.ZoneT
            For i = 0 To 11
                IEPnren_mese(i) = IEPnren_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qmese(i)
                QIdeale_tot += Item.Value.EPcalc.fRiscaldamento.Qmese(i)
                If presente Then
                    IEQh1_mese(i) = IEQh1_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qh1(i)
                    IEQlu_mese(i) = IEQlu_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qlu(i)
                    IEQvmc_mese(i) = IEQvmc_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qve_vmc(i)
                    IEQgnOut_mese(i) = IEQgnOut_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qgnout(i)
                    IEQgnIn_mese(i) = IEQgnIn_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qgnin(i)
                    IEQtot_mese(i) = IEQtot_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qtot(i)
                    IEQtotren_mese(i) = IEQtotren_mese(i) + Item.Value.EPcalc.fRiscaldamento.Qtotren(i)
                    QTotIdealRaff_tot += Item.Value.EPcalc.fRiscaldamento.Qtot(i)
                    QtotrenDRaff_tot += Item.Value.EPcalc.fRiscaldamento.Qtotren(i)
                End If
            Next
        Next

        ' Presence and monthly ideal needs are written whether or not heating is present.
        DatiC.IEPcalc.fRiscaldamento.presente = presente
        For i = 0 To 11
            DatiC.IEPcalc.fRiscaldamento.Qmese(i) = IEPnren_mese(i)
        Next
        If AL1 > 0 Then
            ' Ideal index = total / 1000 / AL1, rounded to 4 decimals. For example, 1,500,000 /
            ' 1000 / 120 gives 12.5.
            EpInvolTot = Math.Round(QIdeale_tot / 1000 / AL1, 4)
            If QsolareDim Then EpInvolConv = Math.Round(QIdeale_tot / 1000, 4)
        End If
        DatiC.IEPcalc.fRiscaldamento.Q = QIdeale_tot
        DatiC.IEPcalc.fRiscaldamento.Epinvol = EpInvolTot
        DatiC.IEPcalc.fRiscaldamento.EpinvolConv = EpInvolConv

        If presente Then
            EtaG = EtaDRisc
            DatiC.IEPcalc.fRiscaldamento.EtaE = EtaG
            'per inserire un rendimento convenzionale a seconda dei dispersori: vedi da mChiamateJson
            ' riscaldamento       
            valEta = (1 - EtaG) / EtaG
            'il rendimento diventerà una variabile con il modello reale
            For i = 0 To 11
                ' These are the zone sums before the clamp and ventilation addition below, so the
                ' stored Qgnout can hold negative months.
                DatiC.IEPcalc.fRiscaldamento.Qh1(i) = IEQh1_mese(i)
                DatiC.IEPcalc.fRiscaldamento.Qlu(i) = IEQlu_mese(i)
                DatiC.IEPcalc.fRiscaldamento.Qve_vmc(i) = IEQvmc_mese(i)
                DatiC.IEPcalc.fRiscaldamento.Qgnout(i) = IEQgnOut_mese(i)
            Next
            For i = 0 To 11
                ' Negative generator output is clamped to zero before the mechanical-ventilation
                ' share Qve_vmc is added to it.
                If IEQgnOut_mese(i) < 0 Then IEQgnOut_mese(i) = 0
                'aggiunta il 14 Marzo 2013
                IEQgnOut_mese(i) += IEQvmc_mese(i)
            Next
            ' A fixed generation efficiency of 0.95 gives valEta = 0.05 / 0.95 ≈ 0.0526. For
            ' example, Qgnout 10000 gives round(526.3) = 526 extra, so Qgnin is 10526. Math.Round
            ' with 0 digits rounds halves to even.
            EtaG = 0.95
            DatiC.IEPcalc.fRiscaldamento.EtaG = EtaG
            'per inserire un rendimento convenzionale a seconda dei dispersori: vedi da mChiamateJson
            valEta = (1 - EtaG) / EtaG
            'il rendimento diventerà una variabile con il modello reale
            For i = 0 To 11
                'Calcolo l'energia fornita
                IEQgnIn_mese(i) = IEQgnOut_mese(i) + Math.Round((IEQgnOut_mese(i) * valEta), 0)
            Next
            ' Only the non-renewable total restarts here. QtotrenDRaff_tot keeps the zone Qtotren
            ' sums from the loop above, and with Wvar = 0 this loop adds nothing to it.
            QTotIdealRaff_tot = 0
            Wfix = 1.05
            Wvar = 0
            For i = 0 To 11
                'anche qui moltiplica per la percentuale di costo rispetto all' Elettrico
                IEQtot_mese(i) = Math.Round(IEQgnIn_mese(i) * Wfix, 0)
                IEQtotren_mese(i) = Math.Round(IEQgnIn_mese(i) * Wvar, 0)
                QTotIdealRaff_tot += IEQtot_mese(i)
                QtotrenDRaff_tot += IEQtotren_mese(i)
            Next
            If AL1 > 0 Then EpglNren = Math.Round(QTotIdealRaff_tot / 1000 / AL1, 4)
            ' EpInvol is assigned, not added to, so heating starts the overall non-renewable sum;
            ' if heating is absent, it stays at its default of 0 until hot water adds to it.
            EpInvol = EpglNren
            If AL1 > 0 Then EpglRen2 = Math.Round(QtotrenDRaff_tot / 1000 / AL1, 4)
            EpApi = EpglNren + EpglRen2
            ' ApglRen2 likewise starts the overall renewable sum from heating.
            ApglRen2 = EpglRen2
            For i = 0 To 11
                DatiC.IEPcalc.fRiscaldamento.Qgnin(i) = IEQgnIn_mese(i)
                DatiC.IEPcalc.fRiscaldamento.Qtot(i) = IEQtot_mese(i)
                DatiC.IEPcalc.fRiscaldamento.Qtotren(i) = IEQtotren_mese(i)
            Next
            DatiC.IEPcalc.fRiscaldamento.SUEp = AL1
            DatiC.IEPcalc.fRiscaldamento.Qpnren = QTotIdealRaff_tot
            DatiC.IEPcalc.fRiscaldamento.Epnren = EpglNren
            DatiC.IEPcalc.fRiscaldamento.Qren = QtotrenDRaff_tot
            DatiC.IEPcalc.fRiscaldamento.Epren = EpglRen2
            DatiC.IEPcalc.fRiscaldamento.Eptot = EpApi
        End If

        ' QIdeale_tot is not cleared between heating and hot water, so its hot-water sum builds on
        ' the heating one.
        IEPnren_mese = Nothing
        ' Clears per-service totals and arrays for hot water. QIdeale_tot is deliberately left
        ' alone.
        QTotIdealRaff_tot = 0
        QtotrenDRaff_tot = 0
        ReDim IEQtotren_mese(11)
        IEQlu_mese = Nothing
        IEQtot_mese = Nothing
        IEQgnIn_mese = Nothing
        IEQgnOut_mese = Nothing

        ReDim IEPnren_mese(11)
        ReDim IEQlu_mese(11)
        ReDim IEQtot_mese(11)
        ReDim IEQgnIn_mese(11)
        ReDim IEQgnOut_mese(11)
        EpglNren = 0
        EpApi = 0
        EpglRen2 = 0

        ' Hot-water presence is read the same way as heating, and with Option Compare Text the
        ' test ignores case.
        presente = IIf(xmlIn.FindChild("Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Presente").Content = "True", True, False)
        DatiC.IEPcalc.fACS.presente = presente
        If presente Then
            'acqua calda sanitaria
            For Each Item In DatiC.ZoneT
                For i = 0 To 11
                    'zona            
                    IEPnren_mese(i) = IEPnren_mese(i) + Item.Value.EPcalc.fACS.Qmese(i)
                    QIdeale_tot += Item.Value.EPcalc.fACS.Qmese(i)
                    If presente Then
                        IEQlu_mese(i) = IEQlu_mese(i) + Item.Value.EPcalc.fACS.Qlu(i)
                        IEQgnOut_mese(i) = IEQgnOut_mese(i) + Item.Value.EPcalc.fACS.Qgnout(i)
                        IEQgnIn_mese(i) = IEQgnIn_mese(i) + Item.Value.EPcalc.fACS.Qgnin(i)
                        IEQtot_mese(i) = IEQtot_mese(i) + Item.Value.EPcalc.fACS.Qtot(i)
                        IEQtotren_mese(i) = IEQtotren_mese(i) + Item.Value.EPcalc.fACS.Qtotren(i)
                        QTotIdealRaff_tot += Item.Value.EPcalc.fACS.Qtot(i)
                        QtotrenDRaff_tot += Item.Value.EPcalc.fACS.Qtotren(i)
                    End If
                Next

            Next
        End If
        'l'indice viene calcolato con la tot, anche quella a comb. solido in quanto durante l'anno si quota in parti
        'ben distribuite con il riscaldamento riscaldamento
        If AL1 > 0 Then EpglNren = Math.Round(QTotIdealRaff_tot / 1000 / AL1, 4)
        EpInvol += EpglNren
        DatiC.IEPcalc.fACS.SuperficieUtile = AL1
        For i = 0 To 11
            DatiC.IEPcalc.fACS.Qmese(i) = IEPnren_mese(i)
        Next
        ' EtaE comes from EtaDACS; the fixed EtaG of 0.85 set below is only stored, and no
        ' hot-water quantity here is derived from it.
        EtaG = EtaDACS
        DatiC.IEPcalc.fACS.EtaE = EtaG
        For i = 0 To 11
            'zona
            DatiC.IEPcalc.fACS.Qlu(i) = IEQlu_mese(i)
            DatiC.IEPcalc.fACS.Qgnout(i) = IEQgnOut_mese(i)
            DatiC.IEPcalc.fACS.Qgnin(i) = IEQgnIn_mese(i)
            DatiC.IEPcalc.fACS.Qtot(i) = IEQtot_mese(i)
            DatiC.IEPcalc.fACS.Qtotren(i) = IEQtotren_mese(i)
        Next
        EtaG = 0.85
        DatiC.IEPcalc.fACS.EtaG = EtaG
        'per inserire un rendimento convenzionale a seconda dei dispersori: vedi da mChiamateJson

        If AL1 > 0 Then EpglRen2 = Math.Round(QtotrenDRaff_tot / 1000 / AL1, 4)
        EpApi = EpglNren + EpglRen2
        ApglRen2 += EpglRen2
        DatiC.IEPcalc.fACS.SUEp = AL1
        DatiC.IEPcalc.fACS.Qpnren = QTotIdealRaff_tot
        DatiC.IEPcalc.fACS.Epnren = EpglNren
        DatiC.IEPcalc.fACS.Qren = QtotrenDRaff_tot
        DatiC.IEPcalc.fACS.Epren = EpglRen2
        DatiC.IEPcalc.fACS.Eptot = EpApi
        'raffrescamento
        IEPnren_mese = Nothing
        IEQh1_mese = Nothing
        IEQvmc_mese = Nothing
        IEQlu_mese = Nothing
        ReDim IEPnren_mese(11)
        ReDim IEQh1_mese(11)
        ReDim IEQvmc_mese(11)
        ReDim IEQlu_mese(11)
        QTotIdealRaff_tot = 0
        IEQtot_mese = Nothing
        IEQgnIn_mese = Nothing
        IEQgnOut_mese = Nothing
        ReDim IEQtot_mese(11)
        ReDim IEQgnIn_mese(11)
        ReDim IEQgnOut_mese(11)
        EpglNren = 0
        EpApi = 0
        EpglRen2 = 0
        ' QIdeale_tot restarts here, so the cooling ideal total holds only cooling needs, unlike
        ' hot water.
        QIdeale_tot = 0
        EpInvolTot = 0

        presente = IIf(xmlIn.FindChild("Dati_Generali|Servizi_Inclusi|Raffrescamento|Presente").Content = "True", True, False)
        DatiC.IEPcalc.fRaffrescamento.presente = presente

        For Each Item In DatiC.ZoneT
            For i = 0 To 11
                'zona
                IEPnren_mese(i) = IEPnren_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qmese(i)
                QIdeale_tot += Item.Value.EPcalc.fRaffrescamento.Qmese(i)
                If presente Then
                    IEQh1_mese(i) = IEQh1_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qh1(i)
                    IEQlu_mese(i) = IEQlu_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qlu(i)
                    IEQvmc_mese(i) = IEQvmc_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qve_vmc(i)
                    IEQgnOut_mese(i) = IEQgnOut_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qgnout(i)
                    IEQgnIn_mese(i) = IEQgnIn_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qgnin(i)
                    IEQtot_mese(i) = IEQtot_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qtot(i)
                    IEQtotren_mese(i) = IEQtotren_mese(i) + Item.Value.EPcalc.fRaffrescamento.Qtotren(i)
                    QTotIdealRaff_tot += Item.Value.EPcalc.fRaffrescamento.Qtot(i)
                    QtotrenDRaff_tot += Item.Value.EPcalc.fRaffrescamento.Qtotren(i)
                End If
            Next
        Next

        ' Cleared so that, when QsolareDim is False, cooling stores 0 rather than the heating
        ' value.
        EpInvolConv = 0
        If AL1 > 0 Then
            EpInvolTot = Math.Round(QIdeale_tot / 1000 / AL1, 4)
            If QsolareDim Then EpInvolConv = Math.Round(QIdeale_tot / 1000, 4)
        End If

        DatiC.IEPcalc.fRaffrescamento.SuperficieUtile = AFineSup
        'per inserire un rendimento convenzionale a seconda dei dispersori: vedi da mChiamateJson
        For i = 0 To 11
            DatiC.IEPcalc.fRaffrescamento.Qmese(i) = IEPnren_mese(i)
        Next
        DatiC.IEPcalc.fRaffrescamento.Q = QIdeale_tot
        DatiC.IEPcalc.fRaffrescamento.Epinvol = EpInvolTot
        DatiC.IEPcalc.fRaffrescamento.EpinvolConv = EpInvolConv

        If presente Then
            'raffrescamento
            EtaG = EtaDRaff
            DatiC.IEPcalc.fRaffrescamento.EtaE = EtaG

            For i = 0 To 11
                ' As for heating, negative monthly generator output is clamped to zero and then
                ' Qve_vmc is added; the stored Qgnout below reflects both steps.
                If IEQgnOut_mese(i) < 0 Then IEQgnOut_mese(i) = 0
                'inumidificazione gli/rende negativi: 14 Marzo 2013
                IEQgnOut_mese(i) += IEQvmc_mese(i)
            Next
            For i = 0 To 11
                ' Qh1 for cooling is taken from the zone Qh1 sums.
                DatiC.IEPcalc.fRaffrescamento.Qh1(i) = IEQh1_mese(i)
                'zona
                DatiC.IEPcalc.fRaffrescamento.Qlu(i) = IEQlu_mese(i)
                DatiC.IEPcalc.fRaffrescamento.Qve_vmc(i) = IEQvmc_mese(i)
                DatiC.IEPcalc.fRaffrescamento.Qgnout(i) = IEQgnOut_mese(i)
            Next
            ' With EtaG = 2.5, valEta = (1 − 2.5) / 2.5 = −0.6, so IEQlu becomes a negative loss
            ' and Qgnin = 0.4 × Qgnout. For example, Qgnout 10000 gives Qlu −6000 and Qgnin 4000.
            ' IEQlu is refilled with these values after the zone Qlu sums were already stored
            ' above.
            EtaG = 2.5
            DatiC.IEPcalc.fRaffrescamento.EtaG = EtaG

            IEQlu_mese = Nothing
            ReDim IEQlu_mese(11)
            valEta = (1 - EtaG) / EtaG

            'il rendimento diventerà una variabile cone il modello reale
            For i = 0 To 11
                IEQlu_mese(i) = Math.Round((IEQgnOut_mese(i) * valEta), 0)
                IEQgnIn_mese(i) = IEQgnOut_mese(i) + IEQlu_mese(i)
            Next
            QTotIdealRaff_tot = 0
            QtotrenDRaff_tot = 0
            ' Cooling weights: for example, Qgnin 4000 gives Qtot 7800 (× 1.95) and Qtotren 1880
            ' (× 0.47).
            Wfix = 1.95
            Wvar = 0.47

            For i = 0 To 11
                IEQtot_mese(i) = Math.Round(IEQgnIn_mese(i) * Wfix, 0)
                IEQtotren_mese(i) = Math.Round(IEQgnIn_mese(i) * Wvar, 0)
                QTotIdealRaff_tot += IEQtot_mese(i)
                QtotrenDRaff_tot += IEQtotren_mese(i)
            Next

            EpglNren = 0
            ' Non-renewable and renewable cooling indices are each total / 1000 / AL1, rounded to
            ' 4 decimals, and are added to the overall sums.
            If AL1 > 0 Then EpglNren = Math.Round(QTotIdealRaff_tot / 1000 / (AL1), 4)
            EpInvol += EpglNren
            If AL1 > 0 Then EpglRen2 = Math.Round(QtotrenDRaff_tot / 1000 / AL1, 4)
            EpApi = EpglRen2 + EpglNren
            ApglRen2 += EpglRen2

            For i = 0 To 11
                DatiC.IEPcalc.fRaffrescamento.Qgnin(i) = IEQgnIn_mese(i)
                DatiC.IEPcalc.fRaffrescamento.Qtot(i) = IEQtot_mese(i)
                DatiC.IEPcalc.fRaffrescamento.Qtotren(i) = IEQtotren_mese(i)
            Next

            DatiC.IEPcalc.fRaffrescamento.SUEp = AL1
            DatiC.IEPcalc.fRaffrescamento.Qpnren = QTotIdealRaff_tot
            DatiC.IEPcalc.fRaffrescamento.Epnren = EpglNren
            DatiC.IEPcalc.fRaffrescamento.Qren = QtotrenDRaff_tot
            DatiC.IEPcalc.fRaffrescamento.Epren = EpglRen2
            DatiC.IEPcalc.fRaffrescamento.Eptot = EpApi
        End If
        'ventilazione
        IEPnren_mese = Nothing
        ReDim IEPnren_mese(11)
        QTotIdealRaff_tot = 0
        IEQtot_mese = Nothing
        ReDim IEQtot_mese(11)
        IEQgnIn_mese = Nothing
        IEQgnOut_mese = Nothing
        ReDim IEQgnIn_mese(11)
        ReDim IEQgnOut_mese(11)
        EpglNren = 0

        presente = IIf(xmlIn.FindChild("Dati_Generali|Servizi_Inclusi|Ventilazione|Presente").Content = "True", True, False)
        DatiC.IEPcalc.fVentilazione.presente = presente
        ' IEVi è calcolata già provvedendo all'autovenila
        If presente Then
            For i = 0 To 11
                'indice zona
                IEPnren_mese(i) = IEPnren_mese(i) + DatiC.IVent.EVi(i)
                If IEPnren_mese(i) < 0 Then IEPnren_mese(i) = 0
                QVentTot += IEPnren_mese(i)
                'quota generata
            Next
            Wfix = 1.95
            Wvar = 0.47
            ' The total is divided by 1000 here, once, so the index formulas below omit the /1000
            ' used by other services. For example, 2,400,000 becomes 2400, and 2400 × 1.95 / 120 =
            ' 39.
            QVentTot = QVentTot / 1000

            If AL1 > 0 Then EpglNren = Math.Round(QVentTot * Wfix / AL1, 4)
            EpInvol += EpglNren

            IEQtot_mese = Nothing
            IEQtotren_mese = Nothing
            ReDim IEQtot_mese(11)
            ReDim IEQtotren_mese(11)
            For i = 0 To 11
                ' Monthly Qtot and Qtotren are weighted from the undivided monthly values, so they
                ' are not in the same units as the divided QVentTot.
                IEQtot_mese(i) = Math.Round(IEPnren_mese(i) * Wfix, 0)
                IEQtotren_mese(i) = Math.Round(IEPnren_mese(i) * Wvar, 0)
            Next
            For i = 0 To 11
                DatiC.IEPcalc.fVentilazione.Qtot(i) = IEQtot_mese(i)
                DatiC.IEPcalc.fVentilazione.Qtotren(i) = IEQtotren_mese(i)
            Next
            If AL1 > 0 Then EpglRen2 = Math.Round(QVentTot * Wvar / AL1, 4)
            EpApi = EpglRen2 + EpglNren
            ApglRen2 += EpglRen2
            DatiC.IEPcalc.fVentilazione.SUEp = AL1
            ' For ventilation, Qpnren stores the divided sum with Wfix, like lighting and
            ' transport.
            DatiC.IEPcalc.fVentilazione.Qpnren = Math.Round(QVentTot * Wfix, 0)
            DatiC.IEPcalc.fVentilazione.Epnren = EpglNren
            'anno 2013
            DatiC.IEPcalc.fVentilazione.EtaG = 0.25
            DatiC.IEPcalc.fVentilazione.Epren = EpglRen2
            DatiC.IEPcalc.fVentilazione.Eptot = EpApi
        End If

        'illuminazione
        IEPnren_mese = Nothing
        QTotIdealRaff_tot = 0
        IEQtot_mese = Nothing
        IEQgnIn_mese = Nothing
        IEQgnOut_mese = Nothing
        ReDim IEPnren_mese(11)
        ReDim IEQtot_mese(11)
        ReDim IEQgnIn_mese(11)
        ReDim IEQgnOut_mese(11)
        EpglNren = 0
        EpApi = 0
        EpglRen2 = 0

        presente = IIf(xmlIn.FindChild("Dati_Generali|Servizi_Inclusi|Illuminazione|Presente").Content = "True", True, False)
        DatiC.IEPcalc.fIlluminazione.presente = presente
        If presente Then
            For i = 0 To 11
                ' Lighting takes monthly values from DatiC.IIll.Qill and clamps negative months to
                ' zero; the total is not divided in place.
                IEPnren_mese(i) = IEPnren_mese(i) + DatiC.IIll.Qill(i)
                If IEPnren_mese(i) < 0 Then IEPnren_mese(i) = 0
                QTotIdealRaff_tot += IEPnren_mese(i)
            Next
            Wfix = 1.95
            Wvar = 0.47

            ' The /1000 sits in the formula here, so Q and Qpnren below keep the undivided total.
            If AL1 > 0 Then EpglNren = Math.Round(QTotIdealRaff_tot * Wfix / (1000) / AL1, 4)
            EpInvol += EpglNren

            If AL1 > 0 Then EpglRen2 = Math.Round(QTotIdealRaff_tot * Wvar / (1000) / AL1, 4)
            EpApi = EpglRen2 + EpglNren
            ApglRen2 += EpglRen2
            DatiC.IEPcalc.fIlluminazione.SUEp = AL1
            DatiC.IEPcalc.fIlluminazione.Q = QTotIdealRaff_tot
            DatiC.IEPcalc.fIlluminazione.Qpnren = Math.Round(QTotIdealRaff_tot * Wfix, 0)
            DatiC.IEPcalc.fIlluminazione.Epnren = EpglNren
            DatiC.IEPcalc.fIlluminazione.Epren = EpglRen2
            DatiC.IEPcalc.fIlluminazione.Eptot = EpApi
        End If

        'trasporto
        IEPnren_mese = Nothing
        QTotIdealRaff_tot = 0
        IEQtot_mese = Nothing
        IEQgnIn_mese = Nothing
        IEQgnOut_mese = Nothing
        ReDim IEPnren_mese(11)
        ReDim IEQtot_mese(11)
        ReDim IEQgnIn_mese(11)
        ReDim IEQgnOut_mese(11)
        EpglNren = 0
        EpglRen2 = 0
        EpApi = 0

        presente = IIf(xmlIn.FindChild("Dati_Generali|Servizi_Inclusi|Trasporto|Presente").Content = "True", True, False)
        DatiC.IEPcalc.fTrasporto.presente = presente

        If presente Then
            For i = 0 To 11
                ' Transport adds four monthly arrays, EA, EH, EM and ES, into one value per month.
                IEPnren_mese(i) = IEPnren_mese(i) + DatiC.ITrasp.EA(i)
                IEPnren_mese(i) = IEPnren_mese(i) + DatiC.ITrasp.EH(i)
                IEPnren_mese(i) = IEPnren_mese(i) + DatiC.ITrasp.EM(i)
                IEPnren_mese(i) = IEPnren_mese(i) + DatiC.ITrasp.ES(i)
            Next
            For i = 0 To 11
                If IEPnren_mese(i) < 0 Then IEPnren_mese(i) = 0
                ' Each month is clamped to zero and rounded to a whole number before it is added
                ' to the total.
                IEPnren_mese(i) = Math.Round(IEPnren_mese(i), 0)
                QTotIdealRaff_tot += IEPnren_mese(i)
            Next
            Wfix = 1.95
            Wvar = 0.47
            'valglrenfix trasp
            QTotIdealRaff_tot = QTotIdealRaff_tot / 1000
            If AL1 > 0 Then EpglNren = Math.Round(QTotIdealRaff_tot * Wfix / AL1, 4)
            EpInvol += EpglNren

            If AL1 > 0 Then EpglRen2 = Math.Round(QTotIdealRaff_tot * Wvar / (AL1), 4)
            EpApi = EpglRen2 + EpglNren
            ApglRen2 += EpglRen2
            DatiC.IEPcalc.fTrasporto.SUEp = AL1
            DatiC.IEPcalc.fTrasporto.Q = QTotIdealRaff_tot
            DatiC.IEPcalc.fTrasporto.Qpnren = Math.Round(QTotIdealRaff_tot * Wfix, 0)
            DatiC.IEPcalc.fTrasporto.Epnren = EpglNren
            DatiC.IEPcalc.fTrasporto.Epren = EpglRen2
            DatiC.IEPcalc.fTrasporto.Eptot = EpApi
        End If

        'classe energetica per scala < 120
        Dim valTras(9) As Double, ScalaTras(9) As String
        ' Ten class labels, from A4 (best) to G, paired by index with the thresholds below.
        ScalaTras(0) = "A4" : ScalaTras(1) = "A3" : ScalaTras(2) = "A2" : ScalaTras(3) = "A1" : ScalaTras(4) = "B" : ScalaTras(5) = "C" : ScalaTras(6) = "D"
        ScalaTras(7) = "E" : ScalaTras(8) = "F" : ScalaTras(9) = "G"
        ' Each threshold is a fixed multiple of EpInvol (0.4, 0.6, 0.8, 1.0, 1.2, 1.5, 2, 2.6,
        ' 3.5, 3.5). For example, EpInvol = 50 gives 20, 30, 40, 50, 60, 75, 100, 130, 175 and
        ' 175.
        valTras(0) = EpInvol * 0.4 : valTras(1) = EpInvol * 0.6 : valTras(2) = EpInvol * 0.8 : valTras(3) = EpInvol * 1.0
        valTras(4) = EpInvol * 1.2 : valTras(5) = EpInvol * 1.5 : valTras(6) = EpInvol * 2 : valTras(7) = EpInvol * 2.6 : valTras(8) = EpInvol * 3.5
        valTras(9) = EpInvol * 3.5

        ' Overall results: Epnren is the sum of the non-renewable indices added above, Epren is
        ' the renewable sum, Eptot is their total, and EpApec is set to 0; the label and threshold
        ' arrays are stored by reference.
        DatiC.IEPgl.Epnren = EpInvol
        DatiC.IEPgl.Epren = ApglRen2
        DatiC.IEPgl.Eptot = EpInvol + ApglRen2
        DatiC.IEPgl.EpApec = 0
        DatiC.IEPgl.ScalaStr = ScalaTras
        DatiC.IEPgl.ScalaVal = valTras
    End Sub

End Module
