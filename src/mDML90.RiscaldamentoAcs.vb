' Computes the reference-building monthly heating and hot-water (ACS) needs, the losses of each
' subsystem, and the generator groups, first for each zone and then for the shared system.
' CalcoloSottosistemiDM90 sets the order: the heating need for "Zona", then the thermal group for
' "Zona", then both again for "Impianto". The "Impianto" pass reads totals that Static variables
' and the shared DatiC and tRiscER records kept from the "Zona" pass, so a zone call must come
' first. Every monthly array runs from 0 to 11. Option Compare Text makes string tests such as =
' "True" or = "Aria" ignore case.
Option Compare Text

Imports Chilkat
Imports C1.WPF

Partial Module mDML90

    'INSTALLAZIONE IMPIANTO ACS DM 90
    Public Function mainCalcoloImpiantoACSDM90(ByRef pImpianto As Chilkat.Xml, ByRef xmlPhPw As Chilkat.Xml) As Boolean
        ' NZone counts the zones in the second XML pass of the shared-need branch.
        Dim NZone As Integer
        Dim iz As Chilkat.Xml
        Dim iiz As Chilkat.Xml          'prima zona

        ' Each of these monthly arrays has 12 slots, 0 to 11. FabbTermico holds the hot-water need
        ' that calcoloFabbisognoACS fills in place. Rd and Ng hold the heating and hot-water
        ' shares of a zone, or of the whole system at the end.
        Dim FabbTermico(11) As Double
        ' Starts at zero. Each zone's procRendimentoComplessivoACSDM90 call adds that zone's
        ' Qgnout to it, so it ends as the system hot-water demand.
        Dim QhW(11) As Double
        Dim Qhza(11) As Double
        Dim Rd(11) As Double
        Dim Ng(11) As Double
        Dim sommaCarichiT As Double

        Dim ApeConvenzionaleV As Boolean
        Dim QMXElV As Double

        ' SommaPh and SmmaPw add up, over the zones, the heating and hot-water loads. Only the
        ' loads the selection rules admit are counted. The system-wide shares are worked out from
        ' these two sums after the branches.
        Dim SommaPh(11) As Double
        Dim SmmaPw(11) As Double

        ' zvW is the water volume passed to wVolumeACS and then to calcoloFabbisognoACS. In the
        ' shared branch it is later set to an equal per-zone share of zvWt.
        Dim zvW As Single
        Dim zvWt As Double
        Dim recDocce As Single
        Dim ImpAutonomoV As Boolean

        Dim guidZ As String
        Dim totTV As Integer

        ' The result stays False unless the final system efficiency step succeeds, so every GoTo
        ' to the closing label returns False.
        mainCalcoloImpiantoACSDM90 = False

        '--------------------------------------------------------
        Erase SommaPh
        ' Erase followed by New leaves fresh zero-filled 12-month arrays, so a repeat call does
        ' not carry sums over.
        Erase SmmaPw
        Erase QhW

        SommaPh = New Double(11) {}
        SmmaPw = New Double(11) {}
        QhW = New Double(11) {}

        ' Holds each zone's equal share of the system need. It outlives the first loop, and the
        ' second XML loop copies it into every zone. If DatiC.ZoneT is empty it stays all zeros.
        Dim QhW1Z(11) As Double

        '' se le zone non hanno acs autonomo
        '' e l'impianto sì devo calcolare il carico e i rendimenti sull'impianto
        '' per le zone prendo quelli dell'impianto divisi per il numero di zone

        If IIf(XMLValueFromPath(pImpianto, "Dati_Generali|Fabbisogno_ACS") = "True", True, False) Then

            'CARICO an/
            iiz = pImpianto
            ' iiz was just set to pImpianto, so this only guards against a missing system node.
            If Not iiz Is Nothing Then
                DatiC.IACS.QhW = New Double(11) {}
                DatiC.IACS.QhW1 = New Double(11) {}

                ImpAutonomoV = False

                ' If the volume cannot be read, control jumps to the closing label and the
                ' function returns False.
                If wVolumeACS(iiz, zvW) = False Then GoTo fineCalcolocarichiTermiciACSdm90

                iz = iiz.FindChild("Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona")
                ' The shower heat recovery is read from the system's own Acqua_Calda_Sanitaria
                ' zone node, not from each zone.
                recDocce = calcoloRecuperodocce(iz)

                'set-up
                Erase FabbTermico
                FabbTermico = New Double(11) {}
                calcoloFabbisognoACS(zvW, FabbTermico, recDocce)

                'CQA - memorizzo il carico termico risultante da quello per ZONA nel caso ERIF std 
                For idx = 0 To 11
                    ' The system-level need is stored here. At the end it is overwritten by QhW,
                    ' the sum of the zone outputs.
                    DatiC.IACS.QhW(idx) = FabbTermico(idx)
                    DatiC.IACS.QhW1(idx) = FabbTermico(idx)
                Next

                ' The number of zones in DatiC.ZoneT is the divisor that splits the system need
                ' and volume equally.
                totTV = DatiC.ZoneT.Count

                'determinazione del carico termico per la singola zona
                For Each zona In DatiC.ZoneT
                    Erase Rd
                    Erase Ng
                    Rd = New Double(11) {}
                    Ng = New Double(11) {}

                    ' Linear search of the XML zones for the node whose guid matches this
                    ' dictionary key. If none matches, acsAutonomoZ stays False.
                    Dim zNodo As Chilkat.Xml = pImpianto.FindChild("Zone|Zona")
                    Do Until zNodo Is Nothing OrElse zNodo.GetAttrValue("guid") = zona.Key
                        zNodo = zNodo.NextSibling()
                    Loop
                    Dim acsAutonomoZ As Boolean = False
                    If Not zNodo Is Nothing Then acsAutonomoZ = (XMLValueFromPath(zNodo, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Impianto_Autonomo") = "True")

                    'memorizzo i consumi assegnati alla zona considerata
                    For m = 0 To 11
                        'carico termico per il calcolo della percentuale 
                        'per questo prendo quello relativo all'impianto e lo metto uguale per tutte le zone
                        QhW1Z(m) = FabbTermico(m) / totTV
                        Qhza(m) = zona.Value.RappFabb.Qh(m)

                        ' This reads the flag from the zone's XML node. The XML zone loop below
                        ' stores it in FabbACS.Impianto_Autonomo afterwards.
                        If acsAutonomoZ = True Then SommaPh(m) = SommaPh(m) + Qhza(m)
                        ' Each zone's share is added without any condition, so SmmaPw adds back up
                        ' to the system need.
                        SmmaPw(m) = SmmaPw(m) + QhW1Z(m)

                        Dim SommaQh As Double
                        ' Shares per month: Rd = Qh / (Qh + Qw) and Ng = 1 - Rd, both rounded to 5
                        ' decimals. Example: Qh 600 and Qw 400 give Rd 0.6 and Ng 0.4. When the
                        ' sum is 0, both keep the zero they got from the fresh arrays at the top
                        ' of the zone loop.
                        SommaQh = Qhza(m) + QhW1Z(m)

                        If SommaQh > 0 Then
                            Rd(m) = Qhza(m) / SommaQh
                            Rd(m) = Math.Round(Rd(m), 5)
                            Ng(m) = 1 - Rd(m)
                            Ng(m) = Math.Round(Ng(m), 5)
                        End If
                        ' Rounding to whole units happens after the shares are computed, so the
                        ' shares use the unrounded value.
                        QhW1Z(m) = Math.Round(QhW1Z(m))
                        'trasferisco i risultati nelle aree 
                        DatiC.ZoneT(zona.Key).RappFabb.Qw(m) = QhW1Z(m)
                        DatiC.ZoneT(zona.Key).RappFabb.Ph(m) = Rd(m)
                        DatiC.ZoneT(zona.Key).RappFabb.Pw(m) = Ng(m)
                    Next
                Next
            End If

            ' zvWt keeps the whole system volume, because zvW is overwritten with the per-zone
            ' share inside the loop.
            zvWt = zvW
            NZone = 0
            ' Second pass, over the XML zones. Each zone gets its identity, flags, volume share
            ' and need share, and then runs the efficiency step.
            iiz = pImpianto.FindChild("Zone|Zona")
            Do Until iiz Is Nothing

                guidZ = iiz.GetAttrValue("guid")
                ' The two reads of the same flags below give the values actually stored. This read
                ' also goes through XMLValueFromPath.
                ImpAutonomoV = IIf(XMLValueFromPath(iiz, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Impianto_Autonomo") = "True", True, False)
                'aperturaestiva
                ApeConvenzionaleV = IIf(XMLValueFromPath(iiz, "Dati_Generali|ApeConvenzionale") = "True", True, False)
                QMXElV = LoadNum(XMLValueFromPath(iiz, "Dati_Generali|QM_XEl"))

                ' DatiC.ZoneT must already hold an entry for every guid found in the XML zones.
                DatiC.ZoneT(guidZ).FabbACS.Guid = iiz.GetAttrValue("guid")
                DatiC.ZoneT(guidZ).FabbACS.Id = iiz.GetChildContent("Descrizione")
                ImpAutonomoV = IIf(XMLValueFromPath(iiz, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Impianto_Autonomo") = "True", True, False)
                DatiC.ZoneT(guidZ).FabbACS.Impianto_Autonomo = ImpAutonomoV
                'aperturaestiva
                ApeConvenzionaleV = IIf(XMLValueFromPath(iiz, "Dati_Generali|ApeConvenzionale") = "True", True, False)
                QMXElV = LoadNum(XMLValueFromPath(iiz, "Dati_Generali|QM_XEl"))
                DatiC.ZoneT(guidZ).QMXEL = QMXElV
                '---
                zvW = zvWt / totTV
                DatiC.ZoneT(guidZ).FabbACS.ZVw = zvW

                'cerco il terminale acs
                iz = iiz.FindChild("Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona")

                ' Ng takes the hot-water share stored for this zone in the first pass. The
                ' efficiency step copies it into FabbACS.Pw.
                Ng = New Double(11) {}
                For idx = 0 To 11
                    Ng(idx) = DatiC.ZoneT(guidZ).RappFabb.Pw(idx)
                    ' Every zone gets the same QhW1Z values: those left by the last pass of the
                    ' first loop, already rounded.
                    DatiC.ZoneT(guidZ).FabbACS.QhW(idx) = QhW1Z(idx)
                    DatiC.ZoneT(guidZ).FabbACS.QhW1(idx) = QhW1Z(idx)
                Next


                'CALCOLO I RENDIMENTI E PERDITE DEGLI ELEMENTI DELL'IMPIANTO NON SOLARE
                If procRendimentoComplessivoACSDM90(iiz.FindChild("Impianto"), QhW, Ng, True, DatiC.ZoneT(guidZ).FabbACS) = False Then GoTo fineCalcolocarichiTermiciACSdm90
                NZone = NZone + 1

                iiz = iiz.NextSibling()
            Loop

        Else

            'CARICO an/
            iiz = pImpianto.FindChild("Zone|Zona")
            ' Per-zone branch: each zone computes its own volume, recovery and hot-water need from
            ' its own XML node.
            Do Until iiz Is Nothing

                guidZ = iiz.GetAttrValue("guid")
                DatiC.ZoneT(guidZ).Guid = guidZ
                ImpAutonomoV = IIf(XMLValueFromPath(iiz, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Impianto_Autonomo") = "True", True, False)
                ApeConvenzionaleV = False
                ApeConvenzionaleV = IIf(XMLValueFromPath(iiz, "Dati_Generali|ApeConvenzionale") = "True", True, False)
                QMXElV = 0
                QMXElV = LoadNum(XMLValueFromPath(iiz, "Dati_Generali|QM_XEl"))

                DatiC.ZoneT(guidZ).FabbACS.Guid = iiz.GetAttrValue("guid")
                DatiC.ZoneT(guidZ).FabbACS.Id = iiz.GetChildContent("Descrizione")
                ' Identity and flags go into the zone's FabbACS before the need is computed.
                DatiC.ZoneT(guidZ).FabbACS.Impianto_Autonomo = ImpAutonomoV
                'aperturaestiva
                DatiC.ZoneT(guidZ).FabbACS.ApeConvenzionale = ApeConvenzionaleV
                '----- 

                'calcolo il volume di acqua riferito alla zona
                If wVolumeACS(iiz, zvW) = False Then GoTo fineCalcolocarichiTermiciACSdm90

                DatiC.ZoneT(guidZ).FabbACS.ZVw = zvW

                'TENGO CONTO DEI RECUPERI DI CALORE DELLE ACQUE DI SCARICO
                iz = Nothing
                ' Reset so that the recovery of a previous zone is never reused when this zone has
                ' no Fabbisogno_ACS node.
                recDocce = 0
                ' The recovery is recalculated only when the zone has a hot-water need node.
                ' Otherwise no recovery is applied.
                If Not iiz.FindChild("Acqua_Calda_Sanitaria|Fabbisogno_ACS") Is Nothing Then
                    iz = iiz.FindChild("Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona")
                End If
                If Not iz Is Nothing Then
                    recDocce = calcoloRecuperodocce(iz)
                End If

                Erase FabbTermico
                FabbTermico = New Double(11) {}
                ' The zone's own monthly hot-water need, from its volume and recovery.
                calcoloFabbisognoACS(zvW, FabbTermico, recDocce)

                'CQA - passo il  fabbisogno acs calcolato 
                'della zona
                For idx = 0 To 11
                    DatiC.ZoneT(guidZ).FabbACS.QhW(idx) = FabbTermico(idx)
                    DatiC.ZoneT(guidZ).FabbACS.QhW1(idx) = FabbTermico(idx)
                Next

                'CQA - solo se non c'è IA per il riscaldamento, sommo il fbb riscl 

                Dim abiRisc As Boolean = False
                ' Zones with autonomous heating leave their heating need out of the system sum
                ' below.
                abiRisc = IIf(XMLValueFromPath(iiz, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Impianto_Autonomo") = "True", True, False)

                Erase Rd
                Erase Ng
                Rd = New Double(11) {}
                Ng = New Double(11) {}

                For m = 0 To 11
                    Qhza(m) = DatiC.ZoneT(iiz.GetAttrValue("guid")).RappFabb.Qh(m)

                    ' The system sums admit a zone's heating need only without autonomous heating,
                    ' and its hot-water need only without autonomous hot water. The system shares
                    ' therefore reflect only the services on the shared plant.
                    If abiRisc = False Then SommaPh(m) = SommaPh(m) + Qhza(m)
                    If ImpAutonomoV = False Then SmmaPw(m) = SmmaPw(m) + FabbTermico(m)

                    Dim SommaQh As Double
                    ' The zone's own shares use its full heating and hot-water needs whatever its
                    ' autonomy flags, and Qw is stored unrounded in this branch.
                    SommaQh = Qhza(m) + FabbTermico(m)

                    If SommaQh > 0 Then
                        Rd(m) = Qhza(m) / SommaQh
                        Rd(m) = Math.Round(Rd(m), 5)
                        Ng(m) = 1 - Rd(m)
                        Ng(m) = Math.Round(Ng(m), 5)
                    End If

                    'trasferisco i risultati nelle aree 
                    DatiC.ZoneT(iiz.GetAttrValue("guid")).RappFabb.Qw(m) = FabbTermico(m)
                    DatiC.ZoneT(iiz.GetAttrValue("guid")).RappFabb.Ph(m) = Rd(m)
                    DatiC.ZoneT(iiz.GetAttrValue("guid")).RappFabb.Pw(m) = Ng(m)

                Next

                'CALCOLO I RENDIMENTI E PERDITE DEGLI ELEMENTI DELL'IMPIANTO NON SOLARE
                If procRendimentoComplessivoACSDM90(iiz.FindChild("Impianto"), QhW, Ng, True, DatiC.ZoneT(guidZ).FabbACS) = False Then GoTo fineCalcolocarichiTermiciACSdm90

                iiz = iiz.NextSibling
            Loop

        End If


        'determinazione delle aliquote complessive di riscaldamento
        Erase Rd
        Erase Ng

        Rd = New Double(11) {}
        Ng = New Double(11) {}

        For m = 0 To 11

            sommaCarichiT = SommaPh(m) + SmmaPw(m)

            If sommaCarichiT > 0 Then
                Rd(m) = SommaPh(m) / sommaCarichiT
                Rd(m) = Math.Round(Rd(m), 5)
                Ng(m) = 1 - Rd(m)
                Ng(m) = Math.Round(Ng(m), 5)
            End If

            ' Rounded only after the share is computed, as for the zone values.
            SmmaPw(m) = Math.Round(SmmaPw(m))

        Next

        For m = 0 To 11
            DatiC.IRappFabb.Qh(m) = SommaPh(m)
            DatiC.IRappFabb.Qw(m) = SmmaPw(m)
            DatiC.IRappFabb.Ph(m) = Rd(m)
            DatiC.IRappFabb.Pw(m) = Ng(m)
        Next

        For m = 0 To 11
            ' The system hot-water demand becomes the summed zone outputs, replacing what the
            ' shared branch wrote earlier.
            DatiC.IACS.QhW(m) = QhW(m)
            DatiC.IACS.QhW1(m) = QhW(m)
        Next

        iiz = pImpianto.FindChild("Impianto")
        ' bZona False keeps the system output from being added into QhW again. Only here can the
        ' function return True.
        If procRendimentoComplessivoACSDM90(iiz, QhW, Ng, False, DatiC.IACS) = True Then
            mainCalcoloImpiantoACSDM90 = True
        End If


' Reached either by a failing step, with the result False, or by falling through after the system
' step.
fineCalcolocarichiTermiciACSdm90:

    End Function

    Public Function mainCalcoloFabbisognoRiscaldamentoDM90(ByVal pXML As Chilkat.Xml, ByRef pImpianto As Chilkat.Xml, ByVal pOggetto As String, ByVal ErifStd As Boolean) As Boolean
        ' Static, so the values set by the "Zona" call survive until the "Impianto" call. An
        ' "Impianto" call with no earlier "Zona" call sees whatever the last zone pass left, or
        ' zeros.
        Static PotenzaTerminaliT As Double
        Static QhImpianto(11) As Double

        Dim iz As Chilkat.Xml
        Dim i As Integer
        Dim Medie(11) As ArrClass
        Dim ApeConvenzionaleV As Boolean
        Dim guidZ As String
        Dim ImpAutonomoV As Boolean

        ' Zone phase: it resets the totals and then accumulates them over every XML zone.
        If pOggetto = "Zona" Then
            PotenzaTerminaliT = 0
            Erase QhImpianto
            QhImpianto = New Double(11) {}
            PotenzaTerminaliT = 0

            ' New weighted-mean accumulators for each month, so means from an earlier run are not
            ' mixed in.
            For i = 0 To 11
                Medie(i).cGamma = New clsMedia()
                Medie(i).cEtaGn = New clsMedia()
            Next

            iz = pImpianto.FindChild("Zone|Zona")
            Do Until iz Is Nothing
                guidZ = iz.GetAttrValue("guid")
                ImpAutonomoV = IIf(XMLValueFromPath(iz, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Impianto_Autonomo") = "True", True, False)
                ApeConvenzionaleV = False
                ' A missing ApeConvenzionale node leaves the flag False.
                If Not iz.FindChild("Dati_Generali|ApeConvenzionale") Is Nothing Then
                    ApeConvenzionaleV = IIf(iz.FindChild("Dati_Generali|ApeConvenzionale").Content = "True", True, False)
                End If

                DatiC.ZoneT(guidZ).FabbRisc.Guid = iz.GetAttrValue("guid")
                DatiC.ZoneT(guidZ).FabbRisc.Id = iz.GetChildContent("Descrizione")
                DatiC.ZoneT(guidZ).FabbRisc.Impianto_Autonomo = ImpAutonomoV
                DatiC.ZoneT(guidZ).FabbRisc.ApeConvenzionale = ApeConvenzionaleV

                ' tRiscER is the shared working record. Its Qh is loaded with the zone's QIdronico
                ' before cFabbisognoTermicoRiscaldamentoDM90 reads it.
                tRiscER.Qh = Nothing
                tRiscER.Qh = New Double(11) {}
                For i = 0 To 11
                    tRiscER.Qh(i) = DatiC.ZoneT(iz.GetAttrValue("guid")).ScambiH.QIdronico(i)
                Next

                tRiscER.gamma = Nothing
                tRiscER.gamma = New Single(11) {}
                tRiscER.EtaGn = Nothing
                tRiscER.EtaGn = New Single(11) {}
                For i = 0 To 11
                    tRiscER.gamma(i) = CSng(DatiC.ZoneT(iz.GetAttrValue("guid")).ScambiH.gamma(i))
                    tRiscER.EtaGn(i) = CSng(DatiC.ZoneT(iz.GetAttrValue("guid")).ScambiH.EtaGn(i))
                Next

                'medie pesate sul fabbisogno
                For i = 0 To 11
                    ' The zone's monthly need is the weight, so zones with larger needs pull the
                    ' system gamma and EtaGn means toward their values.
                    Medie(i).cGamma.addWeighted(tRiscER.gamma(i), tRiscER.Qh(i))
                    Medie(i).cEtaGn.addWeighted(tRiscER.EtaGn(i), tRiscER.Qh(i))
                Next

                ' Reset before each zone so that the value read after the call belongs to this
                ' zone alone.
                tRiscER.PotenzaTerminali = 0
                ' bZona True makes the callee store the zone's QgnOut and add it into QhImpianto,
                ' which is passed by reference.
                cFabbisognoTermicoRiscaldamentoDM90(iz.FindChild("Impianto"), QhImpianto, True, ErifStd, iz.GetAttrValue("guid"))
                PotenzaTerminaliT += tRiscER.PotenzaTerminali

                iz = iz.NextSibling()
            Loop

            ' Qh and Qh1 are set to the same array object as the Static QhImpianto, so a later
            ' write through any one of them shows in all three.
            DatiC.IRisc.Qh = QhImpianto
            DatiC.IRisc.Qh1 = QhImpianto
            ' tRiscER is left holding the system totals and means, ready for the "Impianto" phase.
            For i = 0 To 11
                tRiscER.Qh(i) = QhImpianto(i)
                tRiscER.gamma(i) = CSng(Medie(i).cGamma.weightedMean())
                tRiscER.EtaGn(i) = CSng(Medie(i).cEtaGn.weightedMean())
            Next
        End If

        ' System phase: it reuses the terminal power total and the summed QgnOut from the zone
        ' phase. Any other pOggetto value does nothing, and the function still returns True.
        If pOggetto = "Impianto" Then
            tRiscER.PotenzaTerminali = PotenzaTerminaliT
            DatiC.IRisc.PotenzaTerminali = PotenzaTerminaliT
            tRiscER.Qh = Nothing
            tRiscER.Qh = New Double(11) {}
            For i = 0 To 11
                tRiscER.Qh(i) = DatiC.IRisc.Qh(i)
            Next
            ' bZona False, so QhImpianto is left untouched, and the results go to DatiC.IRisc.
            cFabbisognoTermicoRiscaldamentoDM90(pImpianto.FindChild("Impianto"), QhImpianto, False, ErifStd, "")
        End If

        mainCalcoloFabbisognoRiscaldamentoDM90 = True

    End Function

    Private Sub cFabbisognoTermicoRiscaldamentoDM90(ByVal pImpianto As Chilkat.Xml, ByRef gtImpianto() As Double, ByVal bZona As Boolean, ByVal ErifStd As Boolean, ByVal guidZ As String)

        Dim SistemaRG As Chilkat.Xml

        Dim i As Integer

        ' Monthly arrays: 12 slots each. Qhr is cleared on each call.
        tRiscER.Qhr = New Double(11) {}          'Fabbrisogno termico netto [KWh]

        ' With no Impianto node there is no subsystem, so the net need equals Qh.
        If pImpianto Is Nothing Then
            SistemaRG = Nothing
            For i = 0 To 11         'Fabbrisogno termico netto [KWh]
                tRiscER.Qhr(i) = tRiscER.Qh(i)
            Next

        Else
            SistemaRG = pImpianto.FindChild("Riscaldamento")
        End If
        ' Every loss and auxiliary array is reallocated per call, so values from the previous zone
        ' do not leak into this one.
        tRiscER.Qle = Nothing
        tRiscER.ne = Nothing
        tRiscER.QAuxE = Nothing
        tRiscER.QAuxElrh = Nothing
        tRiscER.QlRg = Nothing
        tRiscER.nrg = Nothing
        tRiscER.Qle = New Double(11) {}         'Ausiliario elettrico della generazione [KWh]
        tRiscER.ne = New Double(11) {}          'Rendimento medio stagionale dell'unità generatrice
        tRiscER.QAuxE = New Double(11) {}       'apporto della potenza elettrica dovuto a ausiliari dell'unità generatrice [KWh]
        tRiscER.QAuxElrh = New Double(11) {}    'Perdite Ausiliari elettrici Generazione [Kwh]
        tRiscER.QlRg = New Double(11) {}        'Perdite unità generatrice [KWh]
        tRiscER.nrg = New Double(11) {}

        tRiscER.QlD = Nothing
        tRiscER.QlrhD = Nothing
        tRiscER.QAuxDlrh = Nothing
        tRiscER.Qls = Nothing
        tRiscER.Qlrhs = Nothing
        tRiscER.QlD = New Double(11) {}         'Perdite di distribuzione capacità termica durante l'erogazione invernale
        tRiscER.QlrhD = New Double(11) {}       'Perdite di distribuzione capacità termica durante l'erogazione invernale. [kwh]
        tRiscER.QAuxDlrh = New Double(11) {}    'Apporto di calore causato dal funzionamento dei gruppi ausiliari di pompaggio del mezzo termovettore [Kwh]
        tRiscER.Qls = New Double(11) {}         'Perdite di emissione nell'ambiente [kWh]
        tRiscER.Qlrhs = New Double(11) {}       'Perdite di emissione recuperate [kWh]
        tRiscER.Qh1 = New Double(11) {}     'Apporto degli impianti a fonti rinnovabili
        '-----------------------------
        tRiscER.Qlpp = Nothing
        tRiscER.Qlrhpp = Nothing
        tRiscER.Qauxpp = Nothing
        tRiscER.Qauxrhpp = Nothing
        tRiscER.Qlpp = New Double(11) {}        'Perdita generazione [kWh]
        tRiscER.Qlrhpp = New Double(11) {}      'Perdita generazione recuperata[kWh]
        tRiscER.Qauxpp = New Double(11) {}      'Energia elettrica ausiliaria [kWh]
        tRiscER.Qauxrhpp = New Double(11) {}    'Energia elettrica ausiliaria recuper [kWh]
        tRiscER.CaricoTermico = 0

        'CALCOLO PER IL COMBI -----------------------
        'DETERMINO IL FABBISOGNO TERMICO AL NETTO DELL'USCITA DEL GENERATORE BIOMASSA
        If Not ErifStd AndAlso Not pImpianto Is Nothing AndAlso Not pImpianto.FindChild("Riscaldamento_ACS") Is Nothing Then
            Dim Generazione As Chilkat.Xml
            Generazione = pImpianto.FindChild("Riscaldamento_ACS|Generazione|Sottosistema")
            Do Until Generazione Is Nothing
                If LoadNum(XMLValueFromPath(Generazione, "Tipo|Codice")) = 3 Then
                    If LoadNum(XMLValueFromPath(Generazione, "Specifica_Tecnica_Calcolo|Codice")) = 1 Then
                        'Riscaldamento Acs
                        If LoadNum(Generazione.FindChild("Utilizzo|Codice").Content) = 2 Then
                            If Generazione.FindChild("Dati_Generali|Fluido_Termovettore").Content = "Aria" Then
                                Dim qq As Single
                                qq = LoadNum(Generazione.FindChild("Generatore|Quota_Energia_Utile").Content)
                                ' A missing or zero quota counts as 100 percent. Example: Qh 1000
                                ' with quota 30 gives Qh1 300 and a remaining Qh of 700. A quota
                                ' of 100 leaves Qh at 0.
                                If qq = 0 Then qq = 100
                                For i = 0 To 11
                                    tRiscER.Qhr(i) = tRiscER.Qh(i)
                                    tRiscER.Qh1(i) = tRiscER.Qh(i) * qq / 100
                                    tRiscER.Qh(i) = tRiscER.Qhr(i) - tRiscER.Qh1(i)
                                Next
                                ' The split is stored in the zone's ScambiH or the system's
                                ' ISTermiciH, depending on bZona.
                                If bZona Then
                                    For i = 0 To 11
                                        DatiC.ZoneT(guidZ).ScambiH.Q1(i) = tRiscER.Qh(i)
                                        DatiC.ZoneT(guidZ).ScambiH.QBiomassa(i) = tRiscER.Qh1(i)
                                    Next
                                Else
                                    For i = 0 To 11
                                        DatiC.ISTermiciH.Q1(i) = tRiscER.Qh(i)
                                        DatiC.ISTermiciH.QBiomassa(i) = tRiscER.Qh1(i)
                                    Next
                                End If
                                ' Only the first matching generator is applied.
                                Exit Do
                            End If
                        End If
                    End If
                End If
                Generazione = Generazione.NextSibling()
            Loop
        End If
        '----------------------------------------------------------------------------------

        If Not SistemaRG Is Nothing Then
            ' The losses come from the Riscaldamento|Rendimento_Complessivo nodes. The net need
            ' then adds them to Qh, which the combined step above may already have reduced.
            cRendimentoGlobaleSottosistemi(pImpianto, bZona, guidZ)

            For i = 0 To 11             'Fabbrisogno termico netto [KWh]
                tRiscER.Qhr(i) = tRiscER.Qh(i) + tRiscER.QlH(i)
            Next

        Else
            For i = 0 To 11         'Fabbrisogno termico netto [KWh]
                tRiscER.Qhr(i) = tRiscER.Qh(i)
            Next
        End If

        ' The emission and generation arrays are cleared again before QgnOut is derived.
        tRiscER.Qls = Nothing
        tRiscER.Qlrhs = Nothing
        tRiscER.Qlpp = Nothing
        tRiscER.Qlrhpp = Nothing
        tRiscER.Qls = New Double(11) {}         'Perdite di emissione nell'ambiente [kWh]
        tRiscER.Qlrhs = New Double(11) {}       'Perdite di emissione recuperate [kWh]

        tRiscER.Qlpp = New Double(11) {}        'Perdita generazione [kWh]
        tRiscER.Qlrhpp = New Double(11) {}
        tRiscER.QgnOut = New Double(11) {}

        If Not pImpianto Is Nothing Then
            pImpianto.FindChild("Riscaldamento_ACS")
        End If
        '-----------------------------------------------------------------------------------------------------------
        For i = 0 To 11
            tRiscER.QgnOut(i) = tRiscER.Qhr(i)
            If tRiscER.QgnOut(i) < 0 Then
                tRiscER.QgnOut(i) = 0
            End If
        Next

        If bZona Then
            For i = 0 To 11
                DatiC.ZoneT(guidZ).FabbRisc.Qgnout(i) = tRiscER.QgnOut(i)
            Next
        Else
            For i = 0 To 11
                DatiC.IRisc.Qgnout(i) = tRiscER.QgnOut(i)
            Next
        End If

        ' Only zone calls add into the caller's total. That total becomes the system need in
        ' mainCalcoloFabbisognoRiscaldamentoDM90.
        If bZona Then
            For i = 0 To 11
                gtImpianto(i) = gtImpianto(i) + tRiscER.QgnOut(i)
            Next
        End If

    End Sub


    Private Sub cRendimentoGlobaleSottosistemi(ByVal pRiscaldamento As Chilkat.Xml, ByVal bzona As Boolean, ByVal zguid As String)

        Dim giorniStagione As Double        'Numero di giorni su valori della zona.

        Dim EtaAccH(11) As Single
        Dim sottosistema As Chilkat.Xml
        Dim i As Integer

        If Not pRiscaldamento Is Nothing Then

            ' Length of the heating season in days from the climate data. The absolute value makes
            ' it independent of the order of the two dates.
            giorniStagione = Math.Abs(Val(DateDiff("d", DClimatici.accensione, DClimatici.spegnimento)))

            ' Every sibling after the first efficiency node is read as a further node through its
            ' Valore child, without a tag check.
            sottosistema = pRiscaldamento.FindChild("Riscaldamento|Rendimento_Complessivo")

            Dim RendimentoComplessivo As Single

            tRiscER.QlH = Nothing
            tRiscER.EtaH = Nothing
            tRiscER.QlH = New Double(11) {}
            tRiscER.EtaH = New Single(11) {}
            tRiscER.Qhr = New Double(11) {}
            Do Until sottosistema Is Nothing
                RendimentoComplessivo = LoadNum(sottosistema.FindChild("Valore").Content)

                For i = 0 To 11
                    ' Loss = Qh·(1 - η)/η, rounded. Example: Qh 900 with η 0.9 gives 100. The
                    ' losses of successive nodes add up, while EtaH keeps the value of the last
                    ' node.
                    EtaAccH(i) = CSng(Math.Round(tRiscER.Qh(i) * ((1 - RendimentoComplessivo) / RendimentoComplessivo)))
                    tRiscER.QlH(i) = tRiscER.QlH(i) + EtaAccH(i)
                    tRiscER.EtaH(i) = RendimentoComplessivo
                Next

                sottosistema = sottosistema.NextSibling()
            Loop

            sottosistema = Nothing

            'Fabbrisogno termico netto [KWh]
            For i = 0 To 11
                ' Qhr here is not the tRiscER field but an array visible at module level, and it
                ' is the one stored in FabbRisc or IRisc below.
                Qhr(i) = tRiscER.Qh(i) + tRiscER.QlH(i)
            Next

            If bzona Then
                For i = 0 To 11
                    DatiC.ZoneT(zguid).FabbRisc.Qle(i) = tRiscER.QlH(i)
                    DatiC.ZoneT(zguid).FabbRisc.Ne(i) = tRiscER.EtaH(i)
                    DatiC.ZoneT(zguid).FabbRisc.Qhr(i) = Qhr(i)
                Next

            Else
                For i = 0 To 11
                    DatiC.IRisc.Qle(i) = tRiscER.QlH(i)
                    DatiC.IRisc.Ne(i) = tRiscER.EtaH(i)
                    DatiC.IRisc.Qhr(i) = Qhr(i)
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds a pipe-separated path from the given node up to the root. Each tag gets a [guid=…] or
    ''' [id=…] filter when it has that attribute. A Nothing node returns Nothing.
    ''' </summary>
    Public Function XMLPathToImpiantoReale(ByVal currentNode As Chilkat.Xml) As String

        Dim s As String = Nothing
        Do Until (currentNode Is Nothing)
            If Len(s) > 0 Then s = "|" & s
            If currentNode.HasAttribute("guid") Then
                ' Prepending builds the path from the root down. Example: Zona (guid g) under Zone
                ' under Edificio_Riferimento gives "Edificio_Riferimento|Zone|Zona[guid=g]" before
                ' renaming.
                s = currentNode.Tag & "[guid=" & currentNode.GetAttrValue("guid") & "]" & s
            ElseIf currentNode.HasAttribute("id") Then
                s = currentNode.Tag & "[id=" & currentNode.GetAttrValue("id") & "]" & s
            Else
                s = currentNode.Tag & s
            End If
            currentNode = currentNode.GetParent()
        Loop
        If Len(s) > 0 Then
            ' The _Standard name must be replaced first. Otherwise its "Edificio_Riferimento"
            ' prefix would turn it into "Calcolo_11300_Standard". All three building tags map to
            ' Calcolo_11300, ignoring case.
            s = Replace(s, "Edificio_Riferimento_Standard", "Calcolo_11300", 1, -1, vbTextCompare)
            s = Replace(s, "Edificio_Riferimento", "Calcolo_11300", 1, -1, vbTextCompare)
            s = Replace(s, "Edificio_Zero", "Calcolo_11300", 1, -1, vbTextCompare)
        End If
        Return s

    End Function

    ''' <summary>
    ''' As with the heating need, the Static PotenzaNominale is reset only by the "Zona" call and
    ''' rounded by the "Impianto" call. It sums the generators' nominal power of the zones and the plant.
    ''' </summary>
    Public Function mainCalcoloGruppoTermicoDM90(ByVal pXML As Chilkat.Xml, ByRef pImpianto As Chilkat.Xml, ByVal pOggetto As String) As Boolean
        Static PotenzaNominale As Double

        Dim iz As Chilkat.Xml
        Dim generazione As Chilkat.Xml
        Dim QgnoutRisc(11) As Double
        Dim QgnoutACS(11) As Double

        Dim ICidhvac As Chilkat.Xml
        Dim i As Integer
        Dim guidz As String

        mainCalcoloGruppoTermicoDM90 = False

        'TOTALE GENERAZIONE
        If pOggetto = "Zona" Then
            PotenzaNominale = 0
            iz = pImpianto.FindChild("Zone|Zona")
        Else
            iz = pImpianto
        End If

        Do Until iz Is Nothing

            ' Only nodes whose Impianto|Riscaldamento_ACS|Generazione has at least one child take
            ' part.
            If Not iz.FindChild("Impianto") Is Nothing AndAlso Not iz.FindChild("Impianto|Riscaldamento_ACS") Is Nothing Then
                generazione = iz.FindChild("Impianto|Riscaldamento_ACS|Generazione")
                If Not generazione Is Nothing AndAlso generazione.NumChildren > 0 Then

                    If pOggetto = "Zona" Then
                        guidz = iz.GetAttrValue("guid")
                    Else
                        guidz = ""
                    End If

                    Erase QgnoutACS
                    QgnoutACS = New Double(11) {}

                    ' The hot-water generator output comes from the zone's FabbACS or from the
                    ' system IACS.
                    For i = 0 To 11
                        If pOggetto = "Zona" Then
                            QgnoutACS(i) = DatiC.ZoneT(guidz).FabbACS.Qgnout(i)
                        Else
                            QgnoutACS(i) = DatiC.IACS.Qgnout(i)
                        End If
                    Next

                    XMLPathToImpiantoReale(ICidhvac)
                    'leggo qghw e qghvac
                    Erase QgnoutRisc
                    QgnoutRisc = New Double(11) {}
                    If pOggetto = "Zona" Then
                        For i = 0 To 11
                            QgnoutRisc(i) = DatiC.ZoneT(guidz).FabbRisc.Qgnout(i)
                        Next

                    Else
                        For i = 0 To 11
                            QgnoutRisc(i) = DatiC.IRisc.Qgnout(i)
                        Next

                    End If

                    '-----------------------------------------
                    'aggiunto perditaTermoventilazione x ventilconvettori 7-7-2014
                    'impiantoAutonomoVentilazione x gestire il caso dell'impianto di ventilazione della vmc collegato a ventilconvettori
                    If pOggetto = "Zona" Then
                        If DatiC.ZoneT(guidz).FabbRisc.ImpiantoAutonomoV Then
                            For i = 0 To 11
                                QgnoutRisc(i) = QgnoutRisc(i) + DatiC.ZoneT(guidz).FabbRisc.Qve_vmc(i)
                            Next
                        End If

                    Else
                        For i = 0 To 11
                            QgnoutRisc(i) = QgnoutRisc(i) + DatiC.IRisc.Qve_vmc(i)
                        Next
                    End If
                    '----------------------------

                    calcoloGruppoTermicoDM90(iz, QgnoutRisc, QgnoutACS, generazione, pOggetto, guidz)
                    ' Adds the nominal power recorded on the hot-water group of the zone or of the
                    ' system.
                    PotenzaNominale += If(pOggetto = "Zona", DatiC.ZoneT(guidz).FabbACS.gt.PotenzaNominale, DatiC.IACS.gt.PotenzaNominale)
                End If
            End If

            iz = iz.NextSibling()
        Loop


        'IMPIANTO
        If pOggetto = "Impianto" Then

            DatiC.IRisc.gt.PotenzaNominale = Math.Round(PotenzaNominale, 3)

        End If


        ' Returns True on every path.
        mainCalcoloGruppoTermicoDM90 = True


    End Function

    ''' <summary>
    ''' Hot-water subsystems of the reference building: each
    ''' Acqua_Calda_Sanitaria|Rendimento_Complessivo node of the system (zone or building) adds the
    ''' losses QhW·(1 - η)/η; Qgnout = QhW plus losses. A zone on the shared system adds its Qgnout
    ''' into QhW, the system's demand. Ng: monthly hot-water share of the total need. False if an
    ''' efficiency is invalid.
    ''' </summary>
    Private Function procRendimentoComplessivoACSDM90(ByVal xmlImpianto As Chilkat.Xml, ByRef QhW() As Double, ByVal Ng() As Double, ByVal bZona As Boolean, ByVal rAcs As FAcs) As Boolean
        Dim eta As Double
        Dim xRend As Chilkat.Xml

        ' The subsystem data are cleared first. The default efficiencies of 1 then mean a system
        ' with no efficiency node has no losses.
        azzeraSottosistemiACS(rAcs)
        With rAcs
            For m As Integer = 0 To 11
                .Etaer(m) = 1 : .ETaD(m) = 1 : .EtaS(m) = 1
            Next
        End With

        xRend = XMLPointerToPath(xmlImpianto, "Acqua_Calda_Sanitaria|Rendimento_Complessivo")
        Do Until xRend Is Nothing
            ' Siblings with other tags are skipped, so only Rendimento_Complessivo nodes
            ' contribute.
            If xRend.Tag = "Rendimento_Complessivo" Then
                eta = LoadNum(XMLValueFromPath(xRend, "Valore"))
                If eta <= 0 Then
                    cNuovoMessaggio(0, "Rendimento complessivo dell'impianto di acqua calda sanitaria di riferimento non valido. L'elaborazione viene interrotta.")
                    Return False
                End If
                For m As Integer = 0 To 11
                    ' Example: QhW 900 with η 0.75 gives a loss of 300. Several nodes add their
                    ' losses, and Etaer keeps the last η.
                    rAcs.QlWer(m) += Math.Round(rAcs.QhW(m) * (1 - eta) / eta, 0)
                    rAcs.Etaer(m) = eta
                Next
            End If
            xRend = xRend.NextSibling
        Loop

        For m As Integer = 0 To 11
            rAcs.Qgnout(m) = rAcs.QhW(m) + rAcs.QlWer(m)
            If Ng IsNot Nothing Then rAcs.Pw(m) = Ng(m)
            ' Example: a non-autonomous zone with Qgnout 1200 adds 1200 to the caller's QhW for
            ' that month.
            If bZona AndAlso Not rAcs.Impianto_Autonomo Then QhW(m) += rAcs.Qgnout(m)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reference-building generator given by the efficiencies of its Rendimento node (Riscaldamento,
    ''' Acqua_Calda_Sanitaria, El): it covers the remaining demand of the services it serves (Utilizzo
    ''' 1 hot water, 2 heating, otherwise both) with Qgnin = Qgnout / η. For cogeneration (type 6) El
    ''' is the electrical efficiency and the output goes to Qcg, otherwise the auxiliary electricity
    ''' per unit of heat delivered. Results go to the thermal group of zone sguid ("Zona") or of the
    ''' system.
    ''' </summary>
    Private Sub rendimentoGeneratoreDM90(ByVal CodTipo As Integer, ByVal xmlG As Chilkat.Xml, ByRef QgnOutH() As Double, ByRef QgnOutW() As Double, ByRef Qcg() As Double, ByVal pOggetto As String, ByVal sguid As String)
        Dim guid As String
        Dim fpnren, fpren, fCO2, PCI As Single
        Dim descrVettore As String = ""

        ' A generator without a guid gets one, written back to the XML node, so later calls reuse
        ' it as the registry key.
        guid = xmlG.GetAttrValue("guid")
        If guid Is Nothing OrElse guid = "" Then
            guid = getGUID()
            xmlG.AddAttribute("guid", guid)
        End If

        Dim Rc As Double = LoadNum(XMLValueFromPath(xmlG, "Rendimento|Riscaldamento"))
        Dim Racs As Double = LoadNum(XMLValueFromPath(xmlG, "Rendimento|Acqua_Calda_Sanitaria"))
        Dim Rel As Double = LoadNum(XMLValueFromPath(xmlG, "Rendimento|El"))
        Dim codUtilizzo As Integer = CInt(LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice")))

        Dim xVett As Chilkat.Xml = XMLPointerToPath(xmlG, "Vettore_Energetico")
        wLeggiDatiVettoreEnergetico(xVett, fpnren, fpren, fCO2, PCI, descrVettore)
        Dim id192 As String = XMLValueFromPath(xVett, "Tipo_Combustibile|id192")
        Dim um As String = XMLValueFromPath(xVett, "Unita_Misura")

        Dim gH As Sottosistema = nuovoSottosistemaDM90(xmlG, xVett)
        Dim gW As Sottosistema = nuovoSottosistemaDM90(xmlG, xVett)

        ' A service is covered only when the use code allows it and its efficiency is positive.
        ' Code 1 excludes heating and code 2 excludes hot water.
        Dim serveH As Boolean = (codUtilizzo <> 1) AndAlso Rc > 0
        Dim serveW As Boolean = (codUtilizzo <> 2) AndAlso Racs > 0

        ' One pass for heating, then one for hot water. Qout refers to the caller's array, so
        ' zeroing a month below also zeroes it for the generators that follow.
        For Each g As Sottosistema In New Sottosistema() {gH, gW}
            Dim riscaldamento As Boolean = (g Is gH)
            Dim serve As Boolean = If(riscaldamento, serveH, serveW)
            Dim eta As Double = If(riscaldamento, Rc, Racs)
            Dim Qout() As Double = If(riscaldamento, QgnOutH, QgnOutW)
            g.fpnren = fpnren
            g.fpren = fpren
            g.fptot = fpnren + fpren
            g.kemdel = fCO2
            g.fpaux = fpaux
            g.kemaux = kemaux
            g.Combustibile_id192 = id192
            g.Combustibile_Descrizione = descrVettore
            g.Combustibile_Unita_Misura = um
            For m As Integer = 0 To 11
                g.Qgnout(m) = Qout(m)
                If serve AndAlso Qout(m) > 0 Then
                    g.Q1gnout(m) = Qout(m)
                    ' Example: Qout 900 with η 0.9 gives Qgnin 1000. With fpnren 1.05, QPdel is
                    ' 1050.
                    g.Qgnin(m) = Math.Round(Qout(m) / eta, 0)
                    g.Qdel(m) = g.Qgnin(m)
                    g.QPdel(m) = Math.Round(g.Qgnin(m) * fpnren, 0)
                    ' When id192 is "0", the input is also booked as Qel and the renewable part
                    ' goes to QPren_EL. Otherwise it goes to QPren.
                    If id192 = "0" Then
                        g.Qel(m) = g.Qgnin(m)
                        g.QPdel_EL(m) = g.QPdel(m)
                        g.QPren_EL(m) = Math.Round(g.Qgnin(m) * fpren, 0)
                    Else
                        g.QPren(m) = Math.Round(g.Qgnin(m) * fpren, 0)
                    End If
                    g.QPtot(m) = g.QPdel(m) + g.QPren(m) + g.QPren_EL(m)
                    ' Emissions and consumption divide by 1000. Consumption also divides by PCI
                    ' when PCI is positive.
                    g.CO2emdel(m) = Math.Round(fCO2 * g.Qgnin(m) / 1000, 5)
                    If PCI > 0 Then
                        g.Combustibile_Consumo(m) = Math.Round(g.Qgnin(m) / 1000 / PCI, 3)
                    Else
                        g.Combustibile_Consumo(m) = Math.Round(g.Qgnin(m) / 1000, 3)
                    End If
                    ' Cogeneration adds Qgnin·El to the shared Qcg. Other types book El per unit
                    ' of heat delivered as auxiliary electricity.
                    If CodTipo = 6 Then
                        Qcg(m) += Math.Round(g.Qgnin(m) * Rel, 0)
                    Else
                        g.QgnAuxEl(m) = Math.Round(g.Q1gnout(m) * Rel, 0)
                        g.CO2emaux(m) = Math.Round(kemaux * g.QgnAuxEl(m) / 1000, 5)
                    End If
                    ' Covered demand does not pass to the next generators.
                    Qout(m) = 0
                End If
            Next
        Next

        ' Only the sub-systems the use code allows are registered. Use code 2 registers heating
        ' only, 1 hot water only, and any other code both.
        Select Case codUtilizzo
            Case 1
                registraGeneratoreDM90(guid, Nothing, gW, pOggetto, sguid)
            Case 2
                registraGeneratoreDM90(guid, gH, Nothing, pOggetto, sguid)
            Case Else
                registraGeneratoreDM90(guid, gH, gW, pOggetto, sguid)
        End Select
    End Sub

    Private Function nuovoSottosistemaDM90(ByVal xmlG As Chilkat.Xml, ByVal xVett As Chilkat.Xml) As Sottosistema
        Dim g As New Sottosistema
        g.Descrizione = XMLValueFromPath(xmlG, "Descrizione")
        ' A missing description defaults to "Generatore di calore".
        If g.Descrizione Is Nothing OrElse g.Descrizione = "" Then g.Descrizione = "Generatore di calore"
        g.TipoCod = CInt(LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice")))
        g.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        g.UtilizzoCod = CInt(LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice")))
        g.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        g.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")
        If xVett IsNot Nothing Then
            g.Vett.TipoCombCod = XMLValueFromPath(xVett, "Tipo_Combustibile|Codice")
            g.Vett.TipoCombDescr = XMLValueFromPath(xVett, "Tipo_Combustibile|Descrizione")
            g.Vett.TipoCombId192 = XMLValueFromPath(xVett, "Tipo_Combustibile|id192")
            g.Vett.fpnren = CSng(LoadNum(XMLValueFromPath(xVett, "Fattore_Conversione_Energia_Primaria")))
            g.Vett.fpren = CSng(LoadNum(XMLValueFromPath(xVett, "Fattore_Conversione_Energia_Primaria_Rinnovabile")))
            g.Vett.fCo2 = CSng(LoadNum(XMLValueFromPath(xVett, "Fattore_Emissione_CO2_Eq")))
            g.Vett.Umisura = XMLValueFromPath(xVett, "Unita_Misura")
            ' The stored PCI is the XML value multiplied by 1000.
            g.Vett.PCI = CSng(LoadNum(XMLValueFromPath(xVett, "Potere_Calorifico_Inferiore")) * 1000)
        End If
        Return g
    End Function

    Private Sub registraGeneratoreDM90(ByVal guid As String, ByVal gH As Sottosistema, ByVal gW As Sottosistema, ByVal pOggetto As String, ByVal sguid As String)
        Dim gtH, gtW As GruppoTermico
        If pOggetto = "Zona" Then
            gtH = DatiC.ZoneT(sguid).FabbRisc.gt
            gtW = DatiC.ZoneT(sguid).FabbACS.gt
        Else
            gtH = DatiC.IRisc.gt
            gtW = DatiC.IACS.gt
        End If
        ' A guid already present is not replaced, so the first registration of a generator wins.
        If gH IsNot Nothing AndAlso Not gtH.Gen.ContainsKey(guid) Then gtH.Gen.Add(guid, gH)
        If gW IsNot Nothing AndAlso Not gtW.Gen.ContainsKey(guid) Then gtW.Gen.Add(guid, gW)
    End Sub

    ''' <summary>
    ''' Reference-building calculation after the useful energy need: heating and hot-water subsystems
    ''' and generation (zones, then system), ventilation, cooling, lighting, transport, electricity and
    ''' primary energy; for the reference building (not standard, EdRif False) also the performance
    ''' indices. False if a step fails.
    ''' </summary>
    Private Function CalcoloSottosistemiDM90(ByVal xmlE As Chilkat.Xml, ByVal pXmlProgettoER As Chilkat.Xml, ByVal EdRif As Boolean) As Boolean
        ' The zone heating need must run before the zone thermal group, because that group reads
        ' each zone's FabbRisc.Qgnout.
        If Not mainCalcoloFabbisognoRiscaldamentoDM90(pXmlProgettoER, xmlE, "Zona", EdRif) Then Return False
        mVentilazione.MainVentilazione(xmlE)
        If Not mainCalcoloGruppoTermicoDM90(pXmlProgettoER, xmlE, "Zona") Then Return False
        ' The generator outputs are recalculated between the zone and system passes.
        mCalcolo.ricalcoloQgnOutRiscaldamento()
        mCalcolo.ricalcoloQgnOutAcs()
        ' The system pass relies on the Static totals that the zone pass just built.
        If Not mainCalcoloFabbisognoRiscaldamentoDM90(pXmlProgettoER, xmlE, "Impianto", EdRif) Then Return False
        If Not mainCalcoloGruppoTermicoDM90(pXmlProgettoER, xmlE, "Impianto") Then Return False
        If Not mainCalcoloFabbisognoRaffrescamentoDM90(xmlE) Then Return False
        If Not mIlluminazione.mainCalcoloFabbisognoIlluminazione(xmlE) Then Return False
        mVentilazione.MainFabbisognoVentilazione(xmlE, True)
        If Not mTrasporto.mainCalcoloFabbisognoTrasporto(xmlE) Then Return False
        mCalcolo.CalcoloQuoteMillesimali(pXmlProgettoER)
        If Not mEnergiaPrimaria.cFabbisognoEnergiaElettrica(xmlE, True, True) Then Return False
        If Not mEnergiaPrimaria.cFabbisognoEnergiaPrimaria(True) Then Return False
        mEnergiaPrimaria.MainFabbisognoEnergiaPrimaria(xmlE)
        ' The performance indices are computed only when EdRif is False: each zone first, then the
        ' whole building.
        If Not EdRif Then
            Dim xmlZona As Chilkat.Xml = XMLPointerToPath(xmlE, "Zone|Zona")
            Do Until xmlZona Is Nothing
                mEnergiaPrimaria.CalcoloEp(pXmlProgettoER, xmlZona, True, "Zona")
                xmlZona = xmlZona.NextSibling
            Loop
            mEnergiaPrimaria.CalcoloEp(pXmlProgettoER, xmlE, True, "Edificio")
        End If
        Return True
    End Function

End Module
