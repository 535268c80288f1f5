' Computes limit energy performance indices for one zone. It covers heating, hot water, cooling,
' ventilation, lighting and transport, using monthly needs already stored in DatiC.ZoneT(id_zona)
' and presence flags read from the input XML. Each present service runs its twelve monthly values
' through fixed efficiency ratios and multipliers, writes monthly and annual results into its
' EPcalc section, and adds its per-area indices to running totals. Local arrays are shared between
' sections and reset with Erase and ReDim; the accumulators QHC_n, Qh_n and EpctotRT_APE carry
' over, and heating assigns rather than adds, so the section order must be kept. At the end the
' totals go to the zone's Epgl record with a ten-step class scale built from the nonrenewable
' total.
Option Compare Text

Imports System.Math

Partial Module mDML90


    ''' <summary>
    ''' id_zona must be a key of DatiC.ZoneT. Besides xmlIn, the routine reads that zone entry and
    ''' the building-level DatiC.IRisc, IVent, IIll and ITrasp data, and overwrites the zone's
    ''' EPcalc and Epgl fields. EtaDRisc, EtaDACS, EtaDRaff and the APEC flags are not defined here,
    ''' so they must hold their values before the call.
    ''' </summary>
    Private Sub CalcoloEpglLimDM90Zona(xmlPERif As Chilkat.Xml, xmlIn As Chilkat.Xml, id_zona As String)
        Dim Q(11) As Double    'fabbisogni mese ideali (Wh)
        Dim Qgn(11) As Double  'utile da sottrarre ai fabbisogni
        Dim Qtot(11) As Double
        Dim Qtot_1(11) As Double
        Dim qve_vmc(11) As Double
        Dim Qlimite(11) As Double
        Dim Qnondisperdibile(11) As Double

        ' Qh_n collects the renewable index and QHC_n the nonrenewable index, summed over every
        ' present service; assigning Nothing starts them at zero.
        Dim Qh_n As Double = Nothing
        Dim QHC_n As Double = Nothing
        Dim Eprisc_n As Double
        Dim EpctotN As Double
        ' EpctotArr sums the renewable monthly share; heating and hot water multiply by a zero
        ' factor, so it only becomes nonzero in cooling.
        Dim EpctotArr As Double = Nothing

        Dim impianto_autonomo As Boolean
        Dim presente As Boolean
        Dim i As Integer
        Dim rapporto_energie As Single = Nothing
        Dim EtaE As Single
        Dim EtaG As Single
        Dim rid_rend As Single
        Dim rid_perdite As Single
        Dim m3V As Single

        Dim Qfabb As Double = Nothing
        Dim appo As Double
        Dim Epnren_n As Double = Nothing
        Dim QHR_rin_n As Double = Nothing
        Dim EPH_n As Double
        ' EpctotRT_APE gathers annual nonrenewable energy from services whose APEC flag is set,
        ' and only while SconvAPE is True; it ends up in Epgl.EpApec.
        Dim EpctotRT_APE As Double = Nothing
        Dim SconvAPE As Boolean

        ' Option Compare Text makes this and every other "True" comparison case-insensitive, so
        ' "true" also counts; any other text gives False.
        presente = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Presente") = "True", True, False)
        impianto_autonomo = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Impianto_Autonomo") = "True", True, False)
        ' SconvAPE is the inverse of the flag: False when ApeConvenzionale reads "True", True
        ' otherwise. It gates every addition to EpctotRT_APE.
        SconvAPE = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|ApeConvenzionale") = "True", False, True)

        'prendo le superfici delle zone
        Dim SuH As Single = DatiC.ZoneT(id_zona).DDim.SUHnd
        Dim SuC As Single = DatiC.ZoneT(id_zona).DDim.SUCnd
        Dim SuW As Single = DatiC.ZoneT(id_zona).DDim.SUW
        Dim SuV As Single = DatiC.ZoneT(id_zona).DDim.SUV
        Dim SuL As Single = DatiC.ZoneT(id_zona).DDim.SUL
        Dim SuT As Single = DatiC.ZoneT(id_zona).DDim.SUT

        Dim SuEPH As Single
        Dim xmlServiziGen As Chilkat.Xml = xmlIn.FindChild("Dati_Generali|Servizi_Inclusi")
        ' An explicit heating floor area greater than zero in the XML takes precedence; otherwise
        ' the zone's SUHnd is used.
        If LoadNum(XMLValueFromPath(xmlServiziGen, "Riscaldamento|Superficie_Utile")) > 0 Then
            SuEPH = LoadNum(xmlServiziGen.FindChild("Riscaldamento|Superficie_Utile").Content)
        Else
            SuEPH = SuH
        End If

        Erase Q
        ReDim Q(11)

        ' Q keeps the signed monthly balance, while Qfabb sums only positive months. Example:
        ' months of 500, -200 and 300 leave -200 in Q but give a Qfabb of 800.
        For i = 0 To 11
            appo = DatiC.ZoneT(id_zona).ScambiH.Q(i)
            Q(i) += appo
            If (appo < 0) Then appo = 0
            Qfabb += appo
        Next

        For i = 0 To 11
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qmese(i) = Round(Q(i), 4)
        Next

        ' Divides by 1000 and then by floor area, so a Qfabb of 12000 over an SuH of 100 gives
        ' 0.12. With SuH at zero, Eprisc_n stays 0 instead of dividing by zero.
        If SuH > 0 Then
            Eprisc_n = Round(Qfabb / 1000 / SuH, 4)
        End If
        DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Q = Qfabb
        DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Epinvol = Eprisc_n
        DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.presente = presente
        If presente Then
            Erase Q
            Erase Qtot_1
            ReDim Q(11)
            ReDim Qtot_1(11)
            ' m3V is the zone's share, falling back to QMCalc when the stored QM is zero.
            ' Building-level values are scaled by m3V/1000, so an m3V of 250 takes a quarter.
            m3V = DatiC.ZoneT(id_zona).FabbVent.QMill.QM
            If m3V = 0 Then m3V = DatiC.ZoneT(id_zona).FabbVent.QMill.QMCalc

            For i = 0 To 11
                Q(i) = DatiC.ZoneT(id_zona).ScambiH.QIdronico(i)
                'CALCOLO UTILE RECUPERO DI VENTILAZIONE
                If DatiC.ZoneT(id_zona).FabbRisc.ImpiantoAutonomoV = False Then
                    qve_vmc(i) = DatiC.IRisc.Qve_vmc(i)
                    qve_vmc(i) = (qve_vmc(i) * m3V / 1000)
                Else
                    qve_vmc(i) = DatiC.ZoneT(id_zona).FabbRisc.Qve_vmc(i)
                End If
            Next

            EtaE = EtaDRisc
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.EtaE = EtaE
            ' rapporto_energie is (1-EtaE)/EtaE, the extra energy added for distribution. If EtaE
            ' is zero or negative, the ratio keeps its initial zero and no losses are added.
            ' Example: EtaE 0.9 gives about 0.1111, so a month of 9000 gets a Qgn of 1000 and a
            ' Qtot_1 of 10000.
            If EtaE > 0 Then rapporto_energie = (1 - EtaE) / EtaE

            For i = 0 To 11
                If (Q(i) < 0) Then Q(i) = 0
                ' Math.Round without a mode rounds halves to even, so the loss is rounded to whole
                ' units and 2.5 becomes 2.
                Qgn(i) = Round(Q(i) * rapporto_energie, 0)
                Qtot_1(i) = (Q(i)) + (Qgn(i))
                If (Qtot_1(i) < 0) Then Qtot_1(i) = 0
            Next

            For i = 0 To 11
                ' Qgnout is stored before the ventilation recovery is added a few statements
                ' below. The stored output therefore excludes the recovery, while Qtot_1 carries
                ' it into generation.
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qh1(i) = (Q(i))
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qlu(i) = (Qgn(i))
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qve_vmc(i) = (qve_vmc(i))
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qgnout(i) = (Qtot_1(i))
                Qtot_1(i) = (Qtot_1(i) + qve_vmc(i))
            Next

            ' A fixed generation efficiency of 0.95 gives a ratio of about 0.0526, so a Qtot_1 of
            ' 10000 gives a Qgn of 526 and a Qtot of 10526.
            EtaG = 0.95
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.EtaG = EtaG

            Erase Qgn
            ReDim Qgn(11)
            rapporto_energie = (1 - EtaG) / EtaG

            For i = 0 To 11
                Qgn(i) = Round(Qtot_1(i) * rapporto_energie, 0)
                Qtot(i) = (Qtot_1(i)) + (Qgn(i))
            Next

            'CALCOLO STRUTTURALE DELL'INDICATORE DI PRESTAZIONE (rid. al rend. medio globale stagionale)
            EpctotN = 0
            ' rid_rend scales generator input into limit energy: 10526 × 1.05 = 11052.3, rounded
            ' to 11052. A rid_perdite of zero makes heating's renewable share zero.
            rid_rend = 1.05
            rid_perdite = 0
            For i = 0 To 11
                Qlimite(i) = Round(Qtot(i) * rid_rend, 0)
                Qnondisperdibile(i) = Round(Qtot(i) * rid_perdite, 0)
                EpctotN += Qlimite(i)
                EpctotArr += Qnondisperdibile(i)
            Next

            If SuEPH > 0 Then Epnren_n = Round(EpctotN / 1000 / SuEPH, 4)
            ' Heating assigns QHC_n instead of adding to it, so this section must run first; every
            ' later service adds with +=.
            QHC_n = Epnren_n

            'calcolo dell'utile con perdite limite 
            If SconvAPE AndAlso APECH Then
                EpctotRT_APE = EpctotN
            End If

            ' Ql holds the losses from the 0.95 generation step, Qgnin the generator input, Qtot
            ' the limit energy and Qtotren the renewable share.
            For i = 0 To 11
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Ql(i) = (Qgn(i))
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qgnin(i) = (Qtot(i))
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qtot(i) = (Qlimite(i))
                DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qtotren(i) = (Qnondisperdibile(i))
            Next
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.SUEp = (SuEPH)
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qpnren = (EpctotN)
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Epnren = (Epnren_n)
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Qren = (EpctotArr)

            If SuEPH > 0 Then QHR_rin_n = Round(EpctotArr / 1000 / SuEPH, 4)
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Epren = (QHR_rin_n)

            ' Qh_n is assigned, not added, so the renewable total starts from heating; later
            ' services add to it.
            Qh_n = QHR_rin_n
            EPH_n = Epnren_n + QHR_rin_n
            DatiC.ZoneT(id_zona).EPcalc.fRiscaldamento.Eptot = (EPH_n)
        End If

        'ACS
        Erase Qgn
        ' The arrays and totals are cleared so hot water starts from zero. Qnondisperdibile and
        ' qve_vmc are not cleared, because each later loop writes every element before reading it.
        Erase Q
        EpctotN = 0
        Erase Qlimite
        Erase Qtot
        Erase Qtot_1
        ReDim Qgn(11)
        ReDim Q(11)
        ReDim Qlimite(11)
        ReDim Qtot(11)
        ReDim Qtot_1(11)
        Epnren_n = 0
        EPH_n = 0
        QHR_rin_n = 0

        presente = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Presente") = "True", True, False)
        DatiC.ZoneT(id_zona).EPcalc.fACS.presente = (presente)

        If presente Then
            'Determinazione della presenza d'impianto autonomo ACS
            impianto_autonomo = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Impianto_Autonomo") = "True", True, False)

            'CALCOLO DEL FABBISOGNO MENSILE

            For i = 0 To 11
                ' Q is zero after the reset, so += here acts as assignment from FabbACS.QhW, and
                ' negative months are set to zero.
                Q(i) += DatiC.ZoneT(id_zona).FabbACS.QhW(i)
                If (Q(i) < 0) Then Q(i) = 0
            Next

            'CALCOLO DEL FABBISOGNO ANNUO
            EtaE = EtaDACS
            ' Uses the same distribution ratio as heating, with EtaDACS. For example, 0.8 gives
            ' 0.25, so a month of 4000 becomes 5000.
            rapporto_energie = (1 - EtaE) / EtaE

            For i = 0 To 11
                Qgn(i) = Round(Q(i) * rapporto_energie, 0)
                Qtot_1(i) = (Q(i)) + (Qgn(i))
            Next

            DatiC.ZoneT(id_zona).EPcalc.fACS.SuperficieUtile = (SuW)

            For i = 0 To 11
                DatiC.ZoneT(id_zona).EPcalc.fACS.Qmese(i) = (Q(i))
                DatiC.ZoneT(id_zona).EPcalc.fACS.Qh1(i) = (Q(i))
                DatiC.ZoneT(id_zona).EPcalc.fACS.Qlu(i) = (Qgn(i))
                DatiC.ZoneT(id_zona).EPcalc.fACS.Qgnout(i) = (Qtot_1(i))
            Next

            EtaE = EtaDACS
            DatiC.ZoneT(id_zona).EPcalc.fACS.EtaE = (EtaE)

            'CALCOLO DI F*Qht (ENERGIA TERMICA UTILE FORNITA X ACS )
            Erase Qgn
            ReDim Qgn(11)
            ' A generation efficiency of 0.85 gives a ratio of about 0.1765, so a Qtot_1 of 5000
            ' gives a Qgn of 882 and a Qtot of 5882.
            EtaG = 0.85
            rapporto_energie = (1 - EtaG) / EtaG

            For i = 0 To 11
                Qgn(i) = Round(Qtot_1(i) * rapporto_energie, 0)
                Qtot(i) = (Qtot_1(i)) + (Qgn(i))
            Next

            'CALCOLO STRUTTURALE DELL'INDICATORE DI PRESTAZIONE PER ACS (rid. al rend. medio globale stagionale)
            rid_rend = 1.05
            rid_perdite = 0
            EpctotArr = 0
            EpctotN = 0
            For i = 0 To 11
                Qlimite(i) = Round(Qtot(i) * rid_rend, 0)
                Qnondisperdibile(i) = Round(Qtot(i) * rid_perdite, 0)
                EpctotN += Qlimite(i)
                EpctotArr += Qnondisperdibile(i)
            Next

            ' The hot-water index is divided by SuW, the zone's hot-water area, and then added to
            ' QHC_n.
            If SuW > 0 Then Epnren_n = Round(EpctotN / 1000 / SuW, 4)
            QHC_n += Epnren_n

            'calcolo dell'utile con perdite limite
            If SconvAPE AndAlso APECW Then
                EpctotRT_APE += EpctotN
            End If

            DatiC.ZoneT(id_zona).EPcalc.fACS.EtaG = (EtaG)
            DatiC.ZoneT(id_zona).EPcalc.fACS.SUEp = (SuW)

            For i = 0 To 11
                DatiC.ZoneT(id_zona).EPcalc.fACS.Ql(i) = (Qgn(i))
                DatiC.ZoneT(id_zona).EPcalc.fACS.Qgnin(i) = (Qtot(i))
                DatiC.ZoneT(id_zona).EPcalc.fACS.Qtot(i) = (Qlimite(i))
                DatiC.ZoneT(id_zona).EPcalc.fACS.Qtotren(i) = (Qnondisperdibile(i))
            Next
            EtaG = 0.85
            DatiC.ZoneT(id_zona).EPcalc.fACS.EtaG = (EtaG)
            DatiC.ZoneT(id_zona).EPcalc.fACS.Qpnren = (EpctotN)
            DatiC.ZoneT(id_zona).EPcalc.fACS.Epnren = (Epnren_n)
            DatiC.ZoneT(id_zona).EPcalc.fACS.Qren = (EpctotArr)

            If SuW > 0 Then QHR_rin_n = Round(EpctotArr / 1000 / SuW, 4)
            DatiC.ZoneT(id_zona).EPcalc.fACS.Epren = (QHR_rin_n)
            EPH_n = Epnren_n + QHR_rin_n
            Qh_n = Qh_n + QHR_rin_n
            DatiC.ZoneT(id_zona).EPcalc.fACS.Eptot = (EPH_n)

        End If

        'Raffrescamento
        Erase Q
        ' Qfabb and Eprisc_n are also cleared, because cooling reuses them for its ideal need.
        ' EpctotArr is not cleared, but heating and hot water have added only zeros to it.
        EpctotN = 0
        Erase Qlimite
        Erase Qtot
        Erase Qtot_1
        ReDim Q(11)
        ReDim Qlimite(11)
        ReDim Qtot(11)
        ReDim Qtot_1(11)
        Epnren_n = 0
        EPH_n = 0
        QHR_rin_n = 0
        Qfabb = 0
        Eprisc_n = 0

        presente = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Presente") = "True", True, False)
        DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.presente = (presente)
        ' Only cooling reads this flag; ventilation uses the zone's FabbVent.ImpiantoAutonomo.
        impianto_autonomo = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Impianto_Autonomo") = "True", True, False)

        ' Unlike heating, every month of ScambiC.Q1 is summed into Qfabb, negative months
        ' included.
        For i = 0 To 11
            Q(i) += DatiC.ZoneT(id_zona).ScambiC.Q1(i)
            Qfabb += DatiC.ZoneT(id_zona).ScambiC.Q1(i)
        Next

        Dim SuEPC As Single = 0
        ' Cooling area follows the heating rule: an explicit positive XML value, otherwise the
        ' zone's SUCnd.
        If LoadNum(XMLValueFromPath(xmlServiziGen, "Raffrescamento|Superficie_Utile")) > 0 Then
            SuEPC = LoadNum(xmlServiziGen.FindChild("Raffrescamento|Superficie_Utile").Content)
        Else
            SuEPC = SuC
        End If

        If SuC > 0 Then
            Eprisc_n = Round(Qfabb / 1000 / SuEPC, 4)
        End If
        DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.SuperficieUtile = (SuC)

        For i = 0 To 11
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qmese(i) = Round(DatiC.ZoneT(id_zona).ScambiC.Q1(i), 4)
        Next
        DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Q = Qfabb
        DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Epinvol = Eprisc_n

        If presente Then
            Erase Q
            Erase Qtot_1
            ReDim Q(11)
            ReDim Qtot_1(11)

            For i = 0 To 11
                ' Cooling uses the hydronic need and the zone's own FabbRaff.Qvmc, with no m3V
                ' scaling.
                Q(i) = DatiC.ZoneT(id_zona).ScambiC.QIdronico(i)
                qve_vmc(i) = DatiC.ZoneT(id_zona).FabbRaff.Qvmc(i)
            Next

            EtaE = EtaDRaff
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.EtaE = EtaE
            ' Here a non-positive EtaE sets the ratio to zero explicitly, so no distribution
            ' losses are added.
            If EtaE > 0 Then rapporto_energie = (1 - EtaE) / EtaE Else rapporto_energie = 0

            For i = 0 To 11
                If (Q(i) < 0) Then Q(i) = 0
                Qgn(i) = Round(Q(i) * rapporto_energie, 0)
                Qtot_1(i) = (Q(i)) + (Qgn(i))
                If (Qtot_1(i) < 0) Then Qtot_1(i) = 0
            Next

            For i = 0 To 11
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qh1(i) = (Q(i))
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qlu(i) = (Qgn(i))
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qve_vmc(i) = (qve_vmc(i))
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qgnout(i) = (Qtot_1(i))
            Next

            EtaE = EtaDRaff
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.EtaE = EtaE

            For i = 0 To 11
                ' Ventilation recovery is added only after Qgnout has been stored, as in heating.
                Qtot_1(i) = (Qtot_1(i) + qve_vmc(i))
            Next

            Erase Qgn
            ReDim Qgn(11)
            ' An EtaG of 2.5 makes the ratio negative, (1-2.5)/2.5 = -0.6, so Qgn reduces the
            ' value: a Qtot_1 of 1000 gives a Qgn of -600 and a Qtot of 400.
            EtaG = 2.5
            rapporto_energie = (1 - EtaG) / EtaG

            For i = 0 To 11
                Qgn(i) = Round(Qtot_1(i) * rapporto_energie, 0)
                Qtot(i) = (Qtot_1(i)) + (Qgn(i))
            Next

            EpctotN = 0
            ' Cooling applies 1.95 for the nonrenewable share and 0.47 for the renewable share, so
            ' a Qtot of 400 gives a Qlimite of 780 and a Qnondisperdibile of 188.
            rid_rend = 1.95
            rid_perdite = 0.47
            For i = 0 To 11
                Qlimite(i) = Round(Qtot(i) * rid_rend, 0)
                Qnondisperdibile(i) = Round(Qtot(i) * rid_perdite, 0)
                EpctotN += Qlimite(i)
                EpctotArr += Qnondisperdibile(i)
            Next

            If SuEPC > 0 Then Epnren_n = Round(EpctotN / 1000 / SuEPC, 4)
            QHC_n += Epnren_n

            'calcolo dell'utile con perdite limite
            If SconvAPE AndAlso APECC Then
                EpctotRT_APE += EpctotN
            End If

            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.EtaG = EtaG

            For i = 0 To 11
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Ql(i) = (Qgn(i))
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qgnin(i) = (Qtot(i))
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qtot(i) = (Qlimite(i))
                DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qtotren(i) = (Qnondisperdibile(i))
            Next
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.SUEp = (SuEPC)
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qpnren = (EpctotN)
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Epnren = (Epnren_n)
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Qren = (EpctotArr)

            If SuEPC > 0 Then QHR_rin_n = Round(EpctotArr / 1000 / SuEPC, 4)
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Epren = (QHR_rin_n)
            EPH_n = Epnren_n + QHR_rin_n
            Qh_n += QHR_rin_n
            DatiC.ZoneT(id_zona).EPcalc.fRaffrescamento.Eptot = (EPH_n)
        End If

        'Ventilazione
        Erase Q
        ' Before ventilation only the demand arrays, EpctotN and Epnren_n are cleared; EPH_n and
        ' QHR_rin_n are assigned on every path that uses them below.
        EpctotN = 0
        Erase Qlimite
        Erase Qtot
        Erase Qtot_1
        ReDim Q(11)
        ReDim Qlimite(11)
        ReDim Qtot(11)
        ReDim Qtot_1(11)
        Epnren_n = 0

        presente = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Ventilazione|Presente") = "True", True, False)
        DatiC.ZoneT(id_zona).EPcalc.fVentilazione.presente = (presente)

        If presente Then
            ' An autonomous zone takes its own EV; otherwise the building-level energy is
            ' shared by the zone's m3V.
            If DatiC.ZoneT(id_zona).FabbVent.ImpiantoAutonomo Then
                For i = 0 To 11
                    ' The same EV is added to every month, so EpctotN ends at twelve times EV; an
                    ' EV of 50 gives 600.
                    Q(i) += DatiC.ZoneT(id_zona).FabbVent.EV
                    If (Q(i) < 0) Then Q(i) = 0
                    EpctotN += Q(i)
                Next
            ElseIf Not DatiC.ZoneT(id_zona).FabbVent.ImpiantoAutonomo Then
                Dim quota_mill As Single = LoadNum(xmlIn.FindChild("Dati_Generali|Servizi_Inclusi|Ventilazione|Quota_Millesimale").Content)
                m3V = DatiC.ZoneT(id_zona).FabbVent.QMill.QM
                If m3V = 0 Then m3V = DatiC.ZoneT(id_zona).FabbVent.QMill.QMCalc

                For i = 0 To 11
                    ' Building monthly ventilation energy is floored at zero, scaled by m3V/1000
                    ' and rounded to four decimals before summing.
                    Q(i) += DatiC.IVent.EVi(i)
                    If (Q(i) < 0) Then Q(i) = 0
                    Q(i) = Round(Q(i) * m3V / 1000, 4)
                    EpctotN += Q(i)
                Next
            End If

            rid_rend = 1.95
            rid_perdite = 0.47

            ' The APE total takes EpctotN × 1.95 before the division by 1000, matching the other
            ' services, which add annual energy before dividing.
            If SconvAPE AndAlso APECV Then
                EpctotRT_APE += EpctotN * rid_rend
            End If

            ' The index is the divided total × 1.95 / SuV: 600 becomes 0.6, and over 100 square
            ' metres gives 0.0117.
            EpctotN /= 1000
            If SuV > 0 Then Epnren_n = Round(EpctotN * rid_rend / SuV, 4)
            QHC_n += Epnren_n

            Erase Qlimite
            Erase Qnondisperdibile
            ReDim Qlimite(11)
            ReDim Qnondisperdibile(11)

            ' Monthly limit values use Q before the division by 1000, while Qpnren uses the
            ' divided total.
            For i = 0 To 11
                Qlimite(i) = Round(Q(i) * rid_rend, 0)
                Qnondisperdibile(i) = Round(Q(i) * rid_perdite, 0)
            Next

            For i = 0 To 11
                DatiC.ZoneT(id_zona).EPcalc.fVentilazione.Qtot(i) = (Qlimite(i))
                DatiC.ZoneT(id_zona).EPcalc.fVentilazione.Qtotren(i) = (Qnondisperdibile(i))
            Next
            DatiC.ZoneT(id_zona).EPcalc.fVentilazione.Qpnren = Round(EpctotN * rid_rend, 0)
            ' EtaG is stored as a fixed 0.25 and takes no part in the calculation here.
            DatiC.ZoneT(id_zona).EPcalc.fVentilazione.EtaG = 0.25
            DatiC.ZoneT(id_zona).EPcalc.fVentilazione.SUEp = (SuV)
            DatiC.ZoneT(id_zona).EPcalc.fVentilazione.Epnren = (Epnren_n)

            If SuV > 0 Then QHR_rin_n = Round(EpctotN * rid_perdite / SuV, 4) Else QHR_rin_n = 0
            DatiC.ZoneT(id_zona).EPcalc.fVentilazione.Epren = (QHR_rin_n)
            EPH_n = Epnren_n + QHR_rin_n
            Qh_n += QHR_rin_n
            DatiC.ZoneT(id_zona).EPcalc.fVentilazione.Eptot = (EPH_n)
        End If

        'Illuminazione
        Erase Q
        EpctotN = 0
        Erase Qlimite
        Erase Qtot
        Erase Qtot_1
        ReDim Q(11)
        ReDim Qlimite(11)
        ReDim Qtot(11)
        ReDim Qtot_1(11)
        Epnren_n = 0
        EPH_n = 0
        QHR_rin_n = 0

        presente = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Illuminazione|Presente") = "True", True, False)
        DatiC.ZoneT(id_zona).EPcalc.fIlluminazione.presente = (presente)

        If presente Then
            For i = 0 To 11
                ' Lighting starts from the building monthly Qill, floored at zero; the annual sum
                ' is then scaled by the zone's Fill share.
                Q(i) += DatiC.IIll.Qill(i)
                If (Q(i) < 0) Then Q(i) = 0
                EpctotN += Q(i)
            Next

            m3V = DatiC.ZoneT(id_zona).Fill.QMill.QM
            If m3V = 0 Then m3V = DatiC.ZoneT(id_zona).Fill.QMill.QMCalc

            rid_rend = 1.95
            rid_perdite = 0.47

            ' The annual total is scaled by m3V/1000 and rounded, then multiplied by 1.95; the
            ' index divides by 1000 again and by SuL. Example: 12000 with an m3V of 500 gives
            ' 6000, a Qpnren of 11700 and, over 100 square metres, an index of 0.117.
            EpctotN = Round(EpctotN * m3V / 1000, 4)
            DatiC.ZoneT(id_zona).EPcalc.fIlluminazione.Qpnren = Round(EpctotN * rid_rend, 0)
            If SuL > 0 Then Epnren_n = Round(EpctotN * rid_rend / 1000 / SuL, 4)
            QHC_n += Epnren_n

            ' The lighting APE share is EpctotN × 1.95, taken after the share scaling.
            If SconvAPE AndAlso APECL Then
                EpctotRT_APE += EpctotN * rid_rend
            End If

            DatiC.ZoneT(id_zona).EPcalc.fIlluminazione.Q = (EpctotN)
            DatiC.ZoneT(id_zona).EPcalc.fIlluminazione.SUEp = (SuL)
            DatiC.ZoneT(id_zona).EPcalc.fIlluminazione.Epnren = (Epnren_n)

            If SuL > 0 Then QHR_rin_n = Round(EpctotN * rid_perdite / 1000 / SuL, 4)
            DatiC.ZoneT(id_zona).EPcalc.fIlluminazione.Epren = (QHR_rin_n)
            EPH_n = Epnren_n + QHR_rin_n
            Qh_n += QHR_rin_n
            DatiC.ZoneT(id_zona).EPcalc.fIlluminazione.Eptot = (EPH_n)
        End If

        'Trasporto
        Erase Q
        EpctotN = 0
        Erase Qlimite
        Erase Qtot
        Erase Qtot_1
        ReDim Q(11)
        ReDim Qlimite(11)
        ReDim Qtot(11)
        ReDim Qtot_1(11)
        Epnren_n = 0
        EPH_n = 0
        QHR_rin_n = 0

        presente = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Trasporto|Presente") = "True", True, False)
        DatiC.ZoneT(id_zona).EPcalc.fTrasporto.presente = (presente)

        If presente Then
            For i = 0 To 11
                ' The four components are summed before each month is floored at zero, so a
                ' negative component can offset a positive one in the same month.
                Q(i) += DatiC.ITrasp.EA(i)
                Q(i) += DatiC.ITrasp.EH(i)
                Q(i) += DatiC.ITrasp.EM(i)
                Q(i) += DatiC.ITrasp.ES(i)
            Next

            For i = 0 To 11
                If (Q(i) < 0) Then Q(i) = 0
                EpctotN += Q(i)
            Next

            m3V = DatiC.ZoneT(id_zona).FTrasp.QMill.QM
            If m3V = 0 Then m3V = DatiC.ZoneT(id_zona).FTrasp.QMill.QMCalc

            rid_rend = 1.95
            rid_perdite = 0.47

            ' Follows the same path as lighting, using the FTrasp share and SuT.
            EpctotN = Round(EpctotN * m3V / 1000, 4)

            If SconvAPE AndAlso APECT Then
                EpctotRT_APE += EpctotN * rid_rend
            End If

            DatiC.ZoneT(id_zona).EPcalc.fTrasporto.Qpnren = Round(EpctotN * rid_rend, 0)
            If SuT > 0 Then Epnren_n = Round(EpctotN * rid_rend / 1000 / SuT, 4)
            QHC_n += Epnren_n

            DatiC.ZoneT(id_zona).EPcalc.fTrasporto.Q = (EpctotN)
            DatiC.ZoneT(id_zona).EPcalc.fTrasporto.SUEp = (SuT)
            DatiC.ZoneT(id_zona).EPcalc.fTrasporto.Epnren = (Epnren_n)

            If SuT > 0 Then QHR_rin_n = Round(EpctotN * rid_perdite / 1000 / SuT, 4)
            DatiC.ZoneT(id_zona).EPcalc.fTrasporto.Epren = (QHR_rin_n)
            EPH_n = Epnren_n + QHR_rin_n
            Qh_n += QHR_rin_n
            DatiC.ZoneT(id_zona).EPcalc.fTrasporto.Eptot = (EPH_n)
        End If

        ' Epnren and Epren are the sums of the present services' per-area indices, and Eptot is
        ' their total.
        DatiC.ZoneT(id_zona).Epgl.Epnren = QHC_n
        DatiC.ZoneT(id_zona).Epgl.Epren = Qh_n
        DatiC.ZoneT(id_zona).Epgl.Eptot = QHC_n + Qh_n
        DatiC.ZoneT(id_zona).Epgl.EpApec = EpctotRT_APE

        Dim valK(9) As Double
        Dim nomiK(9) As String
        nomiK(0) = "A4"
        nomiK(1) = "A3"
        nomiK(2) = "A2"
        nomiK(3) = "A1"
        nomiK(4) = "B"
        nomiK(5) = "C"
        nomiK(6) = "D"
        nomiK(7) = "E"
        nomiK(8) = "F"
        nomiK(9) = "G"
        ' Class limits are fixed multiples of the zone's nonrenewable total, from 0.4 for A4 to
        ' 3.5 for F and G. With a QHC_n of 50, A1 sits at 50 and B at 60.
        valK(0) = QHC_n * 0.4
        valK(1) = QHC_n * 0.6
        valK(2) = QHC_n * 0.8
        valK(3) = QHC_n * 1
        valK(4) = QHC_n * 1.2
        valK(5) = QHC_n * 1.5
        valK(6) = QHC_n * 2
        valK(7) = QHC_n * 2.6
        valK(8) = QHC_n * 3.5
        valK(9) = QHC_n * 3.5
        ' ScalaStr and ScalaVal take these two arrays, paired by index.
        DatiC.ZoneT(id_zona).Epgl.ScalaStr = nomiK
        DatiC.ZoneT(id_zona).Epgl.ScalaVal = valK
    End Sub

End Module
