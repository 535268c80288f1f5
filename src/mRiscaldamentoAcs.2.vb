Option Compare Text

Imports Chilkat

Partial Module mRiscaldamentoAcs

    ''' <summary>
    ''' Grandezze della catena di riscaldamento dell'oggetto in calcolo (zona o impianto).
    ''' </summary>
    Private tRisc As tOggettoIR

#Region "Fabbisogno di energia utile"

    ''' <summary>
    ''' Energia termica utile delle zone (Wh). Riscaldamento: fabbisogno dello scambio termico sui
    ''' soli giorni della stagione di riscaldamento (Q, Qeff con la ventilazione meccanica), al netto
    ''' delle perdite recuperate dell'impianto ACS (Q1, Q1eff); la parte dovuta alla ventilazione
    ''' meccanica (QAeraulico) è trattata dall'impianto aeraulico, il resto (QIdronico) dai
    ''' sottosistemi idronici. Raffrescamento: come sopra sui giorni di attivazione. I totali
    ''' dell'edificio vanno in ISTermiciH/ISTermiciC. False se l'edificio non ha zone.
    ''' </summary>
    Public Function cFabbisognoEnergiaUtile(ByRef pImpianto As Chilkat.Xml) As Boolean
        Dim iz As Chilkat.Xml = XMLPointerToPath(pImpianto, "Zone|Zona")
        If iz Is Nothing Then
            cNuovoMessaggio(0, "Nessuna zona termica definita nell'edificio. L'elaborazione viene interrotta.")
            Return False
        End If

        Dim totH As STermici = DatiC.ISTermiciH
        Dim totC As STermici = DatiC.ISTermiciC
        azzeraEnergiaUtile(totH)
        azzeraEnergiaUtile(totC)

        Do Until iz Is Nothing
            Dim z As Fzone = DatiC.ZoneT(iz.GetAttrValue("guid"))
            Dim quotaH() As Double = New Double(11) {}
            Dim quotaC() As Double = New Double(11) {}
            Dim gg() As Integer = New Integer(11) {}
            For m As Integer = 0 To 11
                gg(m) = fGiorniFunzionamentoMeseRiscaldamento(m)
                If GGMese(m) > 0 Then
                    quotaH(m) = gg(m) / GGMese(m)
                    quotaC(m) = z.ScambiC.gg_attivazione(m) / GGMese(m)
                End If
            Next
            ' le perdite ACS recuperate riducono il solo fabbisogno di riscaldamento
            wEnergiaUtileServizio(z.ScambiH, quotaH, z.FabbACS.tQwrhZ, False)
            wEnergiaUtileServizio(z.ScambiC, quotaC, Nothing, True)
            z.ScambiH.gg_attivazione = gg
            z.ScambiH.gg_attivazione_eff = gg
            z.ScambiH.TotGiorni = 0
            For m As Integer = 0 To 11
                z.ScambiH.TotGiorni += gg(m)
            Next
            sommaEnergiaUtile(totH, z.ScambiH)
            sommaEnergiaUtile(totC, z.ScambiC)
            iz = iz.NextSibling
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Q, Qeff dal fabbisogno netto (QndWh, Qnd_effWh) per la frazione di mese attiva; scaldando
    ''' (giaSuGiorni False) si applica la frazione, per il raffrescamento il fabbisogno è già sui
    ''' giorni di attivazione. Q1 = Q - recupero; QAeraulico = perdite di ventilazione meccanica
    ''' (Qvevmc) del periodo, al più Q1eff; QIdronico = Q1eff - QAeraulico.
    ''' </summary>
    Private Sub wEnergiaUtileServizio(ByVal st As STermici, ByVal quota() As Double, ByVal recupero() As Double, ByVal giaSuGiorni As Boolean)
        st.Q = New Double(11) {} : st.Qeff = New Double(11) {}
        st.Q1 = New Double(11) {} : st.Q1eff = New Double(11) {}
        st.QIdronico = New Double(11) {} : st.QAeraulico = New Double(11) {}
        st.QTot = 0 : st.QTot_eff = 0
        If st.QndWh Is Nothing OrElse st.Qnd_effWh Is Nothing Then Exit Sub
        Dim f, rec, aer As Double
        For m As Integer = 0 To 11
            f = If(giaSuGiorni, 1.0, quota(m))
            st.Q(m) = Math.Round(st.QndWh(m) * f, 0)
            st.Qeff(m) = Math.Round(st.Qnd_effWh(m) * f, 0)
            rec = 0
            If recupero IsNot Nothing Then rec = recupero(m)
            st.Q1(m) = fMax(0, st.Q(m) - rec)
            st.Q1eff(m) = fMax(0, st.Qeff(m) - rec)
            aer = 0
            If st.HveVmc > 0 AndAlso st.Qvevmc IsNot Nothing Then
                aer = fMin(st.Q1eff(m), fMax(0, st.Qvevmc(m) / 0.0036 * quota(m)))
            End If
            st.QAeraulico(m) = Math.Round(aer, 0)
            st.QIdronico(m) = st.Q1eff(m) - st.QAeraulico(m)
            st.QTot += st.Q(m)
            st.QTot_eff += st.Qeff(m)
        Next
    End Sub

    Private Sub azzeraEnergiaUtile(ByVal st As STermici)
        st.Q = New Double(11) {} : st.Qeff = New Double(11) {}
        st.Q1 = New Double(11) {} : st.Q1eff = New Double(11) {}
        st.QIdronico = New Double(11) {} : st.QAeraulico = New Double(11) {}
        st.QBiomassa = New Double(11) {}
        st.QTot = 0 : st.QTot_eff = 0
    End Sub

    Private Sub sommaEnergiaUtile(ByVal tot As STermici, ByVal st As STermici)
        For m As Integer = 0 To 11
            tot.Q(m) += st.Q(m)
            tot.Qeff(m) += st.Qeff(m)
            tot.Q1(m) += st.Q1(m)
            tot.Q1eff(m) += st.Q1eff(m)
            tot.QIdronico(m) += st.QIdronico(m)
            tot.QAeraulico(m) += st.QAeraulico(m)
        Next
        tot.QTot += st.QTot
        tot.QTot_eff += st.QTot_eff
    End Sub

#End Region

#Region "Fabbisogno di energia termica per riscaldamento"

    ''' <summary>
    ''' Sottosistemi di riscaldamento dell'edificio reale. "Zona" (da eseguire per primo): per ogni
    ''' zona, dal fabbisogno idronico, le perdite di emissione, regolazione, distribuzione, accumulo
    ''' e circuito primario della zona; le zone servite dall'impianto comune sommano la loro
    ''' richiesta nel fabbisogno dell'impianto (IRisc.Qh). "Impianto": la stessa catena sui
    ''' sottosistemi dell'impianto comune, a partire da IRisc.Qh.
    ''' </summary>
    Public Function mainCalcoloFabbisognoRiscaldamento(ByRef pImpianto As Chilkat.Xml, ByVal pOggetto As String) As Boolean
        Static PotenzaTerminaliT As Double
        Static QhImpianto(11) As Double
        Dim iz As Chilkat.Xml
        Dim guidZ As String
        Dim autonomo As Boolean

        If pImpianto Is Nothing Then
            cNuovoMessaggio(0, "Edificio non definito: fabbisogno di energia termica per riscaldamento non calcolabile. L'elaborazione viene interrotta.")
            Return False
        End If

        If pOggetto = "Zona" Then
            PotenzaTerminaliT = 0
            QhImpianto = New Double(11) {}
            DatiC.ISTermiciH.QBiomassa = New Double(11) {}

            iz = XMLPointerToPath(pImpianto, "Zone|Zona")
            Do Until iz Is Nothing
                guidZ = iz.GetAttrValue("guid")
                Dim z As Fzone = DatiC.ZoneT(guidZ)
                autonomo = (XMLValueFromPath(iz, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Impianto_Autonomo") = "True")
                With z.FabbRisc
                    .Guid = guidZ
                    .Id = iz.GetChildContent("Descrizione")
                    .Impianto_Autonomo = autonomo
                    .ApeConvenzionale = (XMLValueFromPath(iz, "Dati_Generali|ApeConvenzionale") = "True")
                    .Qh = New Double(11) {}
                    .Qh1 = New Double(11) {}
                End With
                z.ScambiH.QBiomassa = New Double(11) {}

                tRisc.Qh = New Double(11) {}
                tRisc.gamma = New Single(11) {} : tRisc.EtaGn = New Single(11) {}
                For m As Integer = 0 To 11
                    tRisc.Qh(m) = z.ScambiH.QIdronico(m)
                    tRisc.gamma(m) = CSng(z.ScambiH.gamma(m)) : tRisc.EtaGn(m) = CSng(z.ScambiH.EtaGn(m))
                    z.FabbRisc.Qh(m) = tRisc.Qh(m)
                    z.FabbRisc.Qh1(m) = tRisc.Qh(m)
                Next

                cFabbisognoTermicoRiscaldamento(XMLPointerToPath(iz, "Impianto"), QhImpianto, True, guidZ, autonomo)
                PotenzaTerminaliT += tRisc.PotenzaTerminali

                iz = iz.NextSibling
            Loop

            With DatiC.IRisc
                .Guid = DatiC.IDGenerali.Guid
                .Id = DatiC.IDGenerali.Id
                .Qh = New Double(11) {}
                .Qh1 = New Double(11) {}
                For m As Integer = 0 To 11
                    .Qh(m) = Math.Round(QhImpianto(m), 0)
                    .Qh1(m) = .Qh(m)
                Next
            End With
        Else
            tRisc.Qh = New Double(11) {}
            For m As Integer = 0 To 11
                tRisc.Qh(m) = fMax(0, DatiC.IRisc.Qh(m))
            Next
            ' gains/losses ratio and utilisation factor of the zones served, weighted on their need
            tRisc.gamma = New Single(11) {} : tRisc.EtaGn = New Single(11) {}
            Dim peso(11) As Double
            For Each z As Fzone In DatiC.ZoneT.Values
                If z.FabbRisc.Impianto_Autonomo Then Continue For
                For m As Integer = 0 To 11
                    peso(m) += z.FabbRisc.Qh(m)
                    tRisc.gamma(m) += CSng(z.ScambiH.gamma(m) * z.FabbRisc.Qh(m))
                    tRisc.EtaGn(m) += CSng(z.ScambiH.EtaGn(m) * z.FabbRisc.Qh(m))
                Next
            Next
            For m As Integer = 0 To 11
                If peso(m) > 0 Then tRisc.gamma(m) = CSng(tRisc.gamma(m) / peso(m)) : tRisc.EtaGn(m) = CSng(tRisc.EtaGn(m) / peso(m))
            Next
            Dim nessuno(11) As Double
            cFabbisognoTermicoRiscaldamento(XMLPointerToPath(pImpianto, "Impianto"), nessuno, False, "", False)
            DatiC.IRisc.PotenzaTerminali = PotenzaTerminaliT + tRisc.PotenzaTerminali
        End If

        Return True
    End Function

    ''' <summary>
    ''' Catena di riscaldamento di un oggetto a partire da tRisc.Qh: eventuale quota coperta da un
    ''' generatore a biomassa ad aria, emissione e regolazione (per ogni sottosistema in proporzione
    ''' al volume servito), distribuzione (tratti in serie), accumulo e circuito primario al
    ''' servizio del riscaldamento. Scrive il record FRisc della zona (bZona) o dell'impianto e
    ''' somma in gtImpianto la richiesta di una zona servita dall'impianto comune.
    ''' </summary>
    Private Sub cFabbisognoTermicoRiscaldamento(ByVal xImp As Chilkat.Xml, ByRef gtImpianto() As Double, ByVal bZona As Boolean, ByVal guidZ As String, ByVal autonomo As Boolean)
        Dim fR As FRisc
        Dim rapp As RapportoFabbisogno
        Dim st As STermici
        If bZona Then
            fR = DatiC.ZoneT(guidZ).FabbRisc
            rapp = DatiC.ZoneT(guidZ).RappFabb
            st = DatiC.ZoneT(guidZ).ScambiH
        Else
            fR = DatiC.IRisc
            rapp = DatiC.IRappFabb
            st = DatiC.ISTermiciH
        End If

        With tRisc
            .Qh1 = New Double(11) {} : .Qhr = New Double(11) {}
            .Qle = New Double(11) {} : .ne = New Double(11) {}
            .QAuxE = New Double(11) {} : .QAuxElrh = New Double(11) {}
            .QlRg = New Double(11) {} : .nrg = New Double(11) {}
            .QlD = New Double(11) {} : .QlrhD = New Double(11) {} : .QAuxDlrh = New Double(11) {}
            .Qls = New Double(11) {} : .Qlrhs = New Double(11) {}
            .Qlpp = New Double(11) {} : .Qlrhpp = New Double(11) {}
            .Qauxpp = New Double(11) {} : .Qauxrhpp = New Double(11) {}
            .QlH = New Double(11) {} : .QgnOut = New Double(11) {}
            .PotenzaTerminali = 0
        End With

        Dim oreH() As Double = oreRiscaldamento()
        Dim oreW() As Double = oreAnno()
        Dim Tint As Double = temperaturaInterna(xImp)
        Dim QauxD() As Double = New Double(11) {}
        Dim Fce() As Double = New Double(11) {}
        Dim EtaD() As Single = New Single(11) {}
        Dim EtaS() As Single = New Single(11) {}
        Dim Qdout() As Double = New Double(11) {}
        Dim Qcur() As Double = New Double(11) {}
        Dim m As Integer

        ' quota del fabbisogno coperta da un generatore a biomassa ad aria (solo riscaldamento)
        Dim xGen As Chilkat.Xml = XMLPointerToPath(xImp, "Riscaldamento_ACS|Generazione|Sottosistema")
        Do Until xGen Is Nothing
            If LoadNum(XMLValueFromPath(xGen, "Tipo|Codice")) = 3 AndAlso LoadNum(XMLValueFromPath(xGen, "Specifica_Tecnica_Calcolo|Codice")) = 1 AndAlso
               LoadNum(XMLValueFromPath(xGen, "Utilizzo|Codice")) = 2 AndAlso XMLValueFromPath(xGen, "Dati_Generali|Fluido_Termovettore") = "Aria" Then
                Dim qq As Double = LoadNum(XMLValueFromPath(xGen, "Generatore|Quota_Energia_Utile"))
                If qq = 0 Then qq = 100
                For m = 0 To 11
                    tRisc.Qh1(m) = Math.Round(tRisc.Qh(m) * qq / 100, 0)
                    tRisc.Qh(m) = tRisc.Qh(m) - tRisc.Qh1(m)
                    st.Q1(m) = tRisc.Qh(m)
                    st.QBiomassa(m) = tRisc.Qh1(m)
                Next
                Exit Do
            End If
            xGen = xGen.NextSibling
        Loop

        Dim xRisc As Chilkat.Xml = XMLPointerToPath(xImp, "Riscaldamento")

        ' emissione e regolazione
        Dim volTot As Double = 0
        Dim nSub As Integer = 0
        Dim xER As Chilkat.Xml = XMLPointerToPath(xRisc, "Emissione_Regolazione|Sottosistema")
        Do Until xER Is Nothing
            volTot += LoadNum(XMLValueFromPath(xER, "Volume"))
            nSub += 1
            xER = xER.NextSibling
        Loop
        xER = XMLPointerToPath(xRisc, "Emissione_Regolazione|Sottosistema")
        Do Until xER Is Nothing
            Dim quota As Double = If(volTot > 0, LoadNum(XMLValueFromPath(xER, "Volume")) / volTot, 1.0 / nSub)
            Dim etaE As Double = LoadNum(XMLValueFromPath(xER, "Emissione|Rendimento_Emissione"))
            Dim etaRg As Double = LoadNum(XMLValueFromPath(xER, "Regolazione|Rendimento_Regolazione"))
            Dim Pte As Double = LoadNum(XMLValueFromPath(xER, "Potenza_Totale_Terminali"))
            ' not typed: from the table, on the mean load of the subsystem [W/m³]
            If etaE <= 0 Then
                Dim vol As Double = LoadNum(XMLValueFromPath(xER, "Volume"))
                Dim Qa As Double = 0, oreA As Double = 0
                For m = 0 To 11
                    Qa += fMax(0, tRisc.Qh(m)) * quota
                    oreA += oreH(m)
                Next
                Dim carico As Double = 0
                If LoadNum(XMLValueFromPath(xER, "Emissione|Carico_Termico|Origine_Dei_Dati|Codice")) = 1 Then
                    If vol > 0 Then carico = Pte * 1000 / vol
                ElseIf vol > 0 AndAlso oreA > 0 Then
                    carico = Qa / (oreA * vol)
                End If
                etaE = rendimentoEmissioneProspetto(xER, carico)
            End If
            Dim regCalc As Boolean = (XMLValueFromPath(xER, "Regolazione|Rendimento_Regolazione") = "CALC")
            Dim Fpe As Double = 0
            If XMLValueFromPath(xER, "Emissione|Ausiliari|Ausiliari_Presenti") <> "False" Then
                Fpe = LoadNum(XMLValueFromPath(xER, "Emissione|Ausiliari|Fabbisogni_Elettrici"))
            End If
            Dim sempreAcceso As Boolean = (LoadNum(XMLValueFromPath(xER, "Emissione|Ausiliari|Funzionamento_Elettroventilatore|Codice")) = 1)
            tRisc.PotenzaTerminali += Pte
            Dim Qi, le, fc As Double
            For m = 0 To 11
                Qi = fMax(0, tRisc.Qh(m)) * quota
                le = 0
                If etaE > 0 Then le = Math.Round(Qi * (1 - etaE) / etaE, 0)
                tRisc.Qle(m) += le
                If regCalc Then
                    etaRg = CalcoloRendimentoRegolazione(CSng(LoadNum(XMLValueFromPath(xER, "Altezza_Locale"))),
                        CInt(LoadNum(XMLValueFromPath(xER, "Emissione|Terminali|Codice"))),
                        CInt(LoadNum(XMLValueFromPath(xER, "Emissione|Terminali|Tipo_Pannelli|Codice"))),
                        CInt(LoadNum(XMLValueFromPath(xER, "Regolazione|Tipo_Regolazione|Codice"))),
                        CInt(LoadNum(XMLValueFromPath(xER, "Regolazione|Caratteristiche|Codice"))), tRisc.EtaGn(m), tRisc.gamma(m))
                End If
                If etaRg > 0 Then tRisc.QlRg(m) += Math.Round((Qi + le) * (1 - etaRg) / etaRg, 0)
                If Fpe > 0 AndAlso oreH(m) > 0 AndAlso Qi > 0 Then
                    fc = 1
                    If Not sempreAcceso AndAlso Pte > 0 Then fc = fMin(1, Qi / (Pte * 1000 * oreH(m)))
                    tRisc.QAuxE(m) += Math.Round(Fpe * fc * oreH(m), 0)
                End If
            Next
            xER = xER.NextSibling
        Loop

        For m = 0 To 11
            Dim Qh As Double = fMax(0, tRisc.Qh(m))
            tRisc.ne(m) = 1
            If Qh + tRisc.Qle(m) > 0 Then tRisc.ne(m) = Math.Round(Qh / (Qh + tRisc.Qle(m)), 4)
            tRisc.nrg(m) = 1
            If Qh + tRisc.Qle(m) + tRisc.QlRg(m) > 0 Then tRisc.nrg(m) = Math.Round((Qh + tRisc.Qle(m)) / (Qh + tRisc.Qle(m) + tRisc.QlRg(m)), 4)
            ' l'energia elettrica dei ventilatori dei terminali è ceduta all'ambiente riscaldato
            tRisc.QAuxElrh(m) = tRisc.QAuxE(m)
            If tRisc.PotenzaTerminali > 0 AndAlso oreH(m) > 0 Then Fce(m) = Math.Round(Qh / (tRisc.PotenzaTerminali * 1000 * oreH(m)), 4)
            Qdout(m) = fMax(0, Qh + tRisc.Qle(m) + tRisc.QlRg(m) - tRisc.QAuxElrh(m))
            Qcur(m) = Qdout(m)
        Next

        ' distribuzione: tratti in serie dai terminali verso la generazione
        Dim xD As Chilkat.Xml = XMLPointerToPath(xRisc, "Distribuzione|Zona")
        Do Until xD Is Nothing
            Dim xRend As Chilkat.Xml = xD.FindChild("Rendimento_Distribuzione")
            Dim Ql() As Double = New Double(11) {}
            Dim Qrh() As Double = New Double(11) {}
            Dim Qaux() As Double = New Double(11) {}
            Dim eta As Double = 0
            Select Case CInt(LoadNum(XMLValueFromPath(xRend, "Metodo_Di_Calcolo|Codice")))
                Case 1
                    eta = LoadNum(XMLValueFromPath(xRend, "Valori_Da_Prospetti|Riscaldamento|Valore"))
                    Dim fcorr As Double = LoadNum(XMLValueFromPath(xRend, "Valori_Da_Prospetti|Riscaldamento|Fattore_Di_Correzione"))
                    If eta > 0 AndAlso fcorr > 0 Then eta = 1 - (1 - eta) * fcorr
                Case 2
                    wPerditeTubazioni(xRend, Tint, Tint, tRisc.PotenzaTerminali * 1000, Qcur, oreH, oreH, Ql, Qrh)
                Case 3
                    eta = LoadNum(XMLValueFromPath(xRend, "Inserimento_Manuale|Riscaldamento"))
            End Select
            If eta > 0 Then
                For m = 0 To 11
                    Ql(m) = Math.Round(Qcur(m) * (1 - eta) / eta, 0)
                Next
            End If
            wAusiliariPompa(XMLPointerToPath(xD, "Ausiliari_Distribuzione|Ad_Acqua"), Qcur, tRisc.PotenzaTerminali * 1000, oreH, Qaux)
            For m = 0 To 11
                tRisc.QlD(m) += Ql(m)
                tRisc.QlrhD(m) += Qrh(m)
                QauxD(m) += Qaux(m)
                Dim auxRec As Double = Math.Round(Qaux(m) * kRecuperoAusiliariPompe, 0)
                tRisc.QAuxDlrh(m) += auxRec
                Qcur(m) = fMax(0, Qcur(m) + Ql(m) - Qrh(m) - auxRec)
            Next
            xD = xD.NextSibling
        Loop
        For m = 0 To 11
            EtaD(m) = 1
            If Qcur(m) > 0 Then EtaD(m) = CSng(Math.Round(Qdout(m) / Qcur(m), 4))
        Next

        ' accumulo e circuito primario al servizio del riscaldamento
        Dim xRA As Chilkat.Xml = XMLPointerToPath(xImp, "Riscaldamento_ACS")
        wPerditeAccumulo(xRA, 2, rapp, oreW, oreH, tRisc.Qls, tRisc.Qlrhs)
        For m = 0 To 11
            EtaS(m) = 1
            Dim Qin As Double = Qcur(m) + tRisc.Qls(m) - tRisc.Qlrhs(m)
            If Qin > 0 Then EtaS(m) = CSng(Math.Round(Qcur(m) / Qin, 4))
            Qcur(m) = fMax(0, Qin)
        Next
        wCircuitoPrimario(xRA, 2, rapp, Qcur, Tint, Tint, oreW, oreH, tRisc.Qlpp, tRisc.Qlrhpp, tRisc.Qauxpp, tRisc.Qauxrhpp)

        ' fabbisogno lordo e richiesta alla generazione
        For m = 0 To 11
            tRisc.QlH(m) = tRisc.Qle(m) + tRisc.QlRg(m) - tRisc.QAuxElrh(m) +
                           tRisc.QlD(m) - tRisc.QlrhD(m) - tRisc.QAuxDlrh(m) +
                           tRisc.Qls(m) - tRisc.Qlrhs(m) +
                           tRisc.Qlpp(m) - tRisc.Qlrhpp(m) - tRisc.Qauxrhpp(m)
            tRisc.Qhr(m) = fMax(0, tRisc.Qh(m)) + tRisc.QlH(m)
            tRisc.QgnOut(m) = Math.Round(fMax(0, tRisc.Qhr(m)), 0)
        Next

        With fR
            .CaricoTermico = tRisc.PotenzaTerminali
            .PotenzaTerminali = tRisc.PotenzaTerminali
            .Qle = tRisc.Qle
            .Ne = New Single(11) {}
            .Nrg = tRisc.nrg
            .QauxE = tRisc.QAuxE
            .QauxElrh = tRisc.QAuxElrh
            .Qlrg = tRisc.QlRg
            .Qhr = tRisc.Qhr
            .Fce = Fce
            .Qdout = Qdout
            .Qld = tRisc.QlD
            .Qrhd = tRisc.QlrhD
            .QauxD = QauxD
            .QauxDlrh = tRisc.QAuxDlrh
            .Qls = tRisc.Qls
            .Qrhs = tRisc.Qlrhs
            .Qlcp = tRisc.Qlpp
            .Qlrhcp = tRisc.Qlrhpp
            .Qauxdpp = tRisc.Qauxpp
            .Qauxdlrhpp = tRisc.Qauxrhpp
            .EtaD = EtaD
            .EtaS = EtaS
            .Qgnout = tRisc.QgnOut
            .QhauxDistrTOT = 0
            For m = 0 To 11
                .Ne(m) = CSng(tRisc.ne(m))
                .QhauxDistrTOT += QauxD(m)
            Next
            .AuxDTot = .QhauxDistrTOT
        End With

        If bZona AndAlso Not autonomo Then
            For m = 0 To 11
                gtImpianto(m) += tRisc.QgnOut(m)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Emission efficiency of UNI/TS 11300-2:2014 for the saved terminal code (1-based, in the list
    ''' common.cambiaArrayTipoTerminali gives for the room height) and the mean thermal load [W/m³]:
    ''' columns below 4, 4 to 10 and above 10. Up to 4 m prospetto 17; above, prospetto 18, read
    ''' at 6, 10 and 14 m and interpolated on the height. Radiators on an insulated outside wall
    ''' gain 0.01 with a reflecting wall and lose 0.04 on an uninsulated one; embedded panels are
    ''' multiplied by their correction. An unknown code gives 0.
    ''' </summary>
    Private Function rendimentoEmissioneProspetto(ByVal xER As Chilkat.Xml, ByVal carico As Double) As Double
        Dim hLoc As Single = CSng(LoadNum(XMLValueFromPath(xER, "Altezza_Locale")))
        Dim cod As Integer = CInt(LoadNum(XMLValueFromPath(xER, "Emissione|Terminali|Codice")))
        Dim col As Integer = If(carico < 4, 0, If(carico <= 10, 1, 2))
        Dim eta As Double
        Dim pannelli As Boolean
        If hLoc <= 4 Then
            Dim p17(,) As Single = {{0.98, 0.97, 0.95}, {0.96, 0.95, 0.92}, {0.96, 0.95, 0.94},
                                   {0.94, 0.93, 0.92}, {0.94, 0.92, 0.9}, {0.99, 0.98, 0.97},
                                   {0.97, 0.95, 0.93}, {0.97, 0.95, 0.93}, {0.99, 0.98, 0.97}}
            If cod < 1 OrElse cod > 9 Then Return 0
            eta = p17(cod - 1, col)
            pannelli = (cod >= 6 AndAlso cod <= 8)
        Else
            ' per load band: 6, 10 and 14 m
            Dim p18(,) As Single = {{0.96, 0.94, 0.92, 0.95, 0.93, 0.91, 0.93, 0.91, 0.89},
                                   {0.94, 0.92, 0.9, 0.93, 0.91, 0.89, 0.9, 0.88, 0.86},
                                   {0.94, 0.92, 0.9, 0.93, 0.91, 0.89, 0.92, 0.9, 0.88},
                                   {0.97, 0.96, 0.95, 0.95, 0.94, 0.93, 0.93, 0.92, 0.91},
                                   {0.97, 0.96, 0.95, 0.95, 0.94, 0.93, 0.93, 0.92, 0.91},
                                   {0.96, 0.95, 0.94, 0.94, 0.93, 0.92, 0.92, 0.91, 0.9},
                                   {0.98, 0.97, 0.96, 0.96, 0.95, 0.94, 0.94, 0.93, 0.92},
                                   {0.99, 0.98, 0.97, 0.97, 0.97, 0.96, 0.96, 0.96, 0.95},
                                   {0.98, 0.97, 0.96, 0.96, 0.96, 0.95, 0.95, 0.95, 0.94},
                                   {0.98, 0.97, 0.96, 0.96, 0.96, 0.95, 0.95, 0.95, 0.95},
                                   {0.99, 0.98, 0.97, 0.97, 0.97, 0.96, 0.96, 0.96, 0.95}}
            If cod < 1 OrElse cod > 11 Then Return 0
            eta = InterpLineare({6, 10, 14}, {p18(cod - 1, col * 3), p18(cod - 1, col * 3 + 1), p18(cod - 1, col * 3 + 2)}, 2, hLoc)
            pannelli = (cod >= 10)
        End If
        If cod = 1 Then
            If LoadBool(XMLValueFromPath(xER, "Emissione|Terminali|Correzioni|Per_Parete_Riflettente")) Then eta += 0.01
            If LoadBool(XMLValueFromPath(xER, "Emissione|Terminali|Correzioni|Per_Parete_Esterna_Non_Iso")) Then eta -= 0.04
        End If
        Dim fPannelli As Double = LoadNum(XMLValueFromPath(xER, "Emissione|Terminali|Correzioni|Correzione_Pannelli"))
        If pannelli AndAlso fPannelli > 0 Then eta *= fPannelli
        Return Math.Round(eta, 4)
    End Function

    ''' <summary>
    ''' Looks up the regulation efficiency from the zone and the regulation and characteristics
    ''' codes, all 1-based. The zone is 1 by default. It is 2 for panel terminals when TipoPannelli
    ''' is 1, and 3 for other panel types. Panel terminals are codes 6 to 8 below 4 m and codes 10
    ''' to 11 otherwise. Example: zone 2, TipoRegolazione 3, Caratteristiche 2 gives 0.99. A
    ''' Caratteristiche outside 1 to 5 matches no case and returns 0. Types 1 and 2 take the
    ''' month's utilisation factor EtaU and gains/losses ratio Gamma (UNI/TS 11300-2, prospetto 20).
    ''' </summary>
    Public Function CalcoloRendimentoRegolazione(HLoc As Single, TipoTerminali As Integer, TipoPannelli As Integer, TipoRegolazione As Integer, Caratteristiche As Integer, Optional EtaU As Single = 1.0, Optional Gamma As Single = 1.0) As Single
        Dim RendReg As Single
        Dim Rendim As Single
        Dim iZona As Integer

        If HLoc <= 4 Then
            Select Case TipoTerminali
                Case 6, 7, 8
                    iZona = IIf(TipoPannelli = 1, 2, 3)
                Case Else
                    iZona = 1
            End Select
        Else
            Select Case TipoTerminali
                Case 10, 11
                    iZona = IIf(TipoPannelli = 1, 2, 3)
                Case Else
                    iZona = 1
            End Select
        End If
        ' iZona is always set to 1, 2 or 3 above, so this block always runs. Choose then picks the
        ' first, second or third value.
        If iZona <> 0 Then
            ' Example: zone 1, type 2, EtaU 1 and Gamma 0.1 give 1.0 - 0.06 = 0.94; type 1 takes
            ' 0.05 less. The page writes "CALC" for these types; the calculation passes each month's.
            If TipoRegolazione <= 2 Then
                Rendim = Choose(iZona, 1.0, 0.98, 0.94)
                If TipoRegolazione = 1 Then
                    Rendim = Rendim - 0.05
                End If
                Rendim = Rendim - 0.6 * EtaU * Gamma
            Else
                Select Case TipoRegolazione
                    Case 3
                        Select Case Caratteristiche
                            Case 1
                                Rendim = Choose(iZona, 0.94, 0.92, 0.88)
                            Case 2
                                Rendim = Choose(iZona, 0.995, 0.99, 0.97)
                            Case 3
                                Rendim = Choose(iZona, 0.99, 0.98, 0.96)
                            Case 4
                                Rendim = Choose(iZona, 0.98, 0.97, 0.95)
                            Case 5
                                Rendim = Choose(iZona, 0.95, 0.93, 0.89)
                        End Select
                    Case 4
                        Select Case Caratteristiche
                            Case 1
                                Rendim = Choose(iZona, 0.97, 0.95, 0.93)
                            Case 2
                                Rendim = Choose(iZona, 0.995, 0.99, 0.97)
                            Case 3
                                Rendim = Choose(iZona, 0.99, 0.98, 0.96)
                            Case 4
                                Rendim = Choose(iZona, 0.98, 0.97, 0.95)
                            Case 5
                                Rendim = Choose(iZona, 0.97, 0.96, 0.94)
                        End Select
                    Case 5
                        Select Case Caratteristiche
                            Case 1
                                Rendim = Choose(iZona, 0.93, 0.91, 0.87)
                            Case 2
                                Rendim = Choose(iZona, 0.99, 0.97, 0.93)
                            Case 3
                                Rendim = Choose(iZona, 0.98, 0.96, 0.92)
                            Case 4
                                Rendim = Choose(iZona, 0.97, 0.95, 0.91)
                            Case 5
                                Rendim = Choose(iZona, 0.94, 0.92, 0.88)
                        End Select
                    Case 6
                        Select Case Caratteristiche
                            Case 1
                                Rendim = Choose(iZona, 0.96, 0.94, 0.92)
                            Case 2
                                Rendim = Choose(iZona, 0.995, 0.98, 0.96)
                            Case 3
                                Rendim = Choose(iZona, 0.98, 0.97, 0.95)
                            Case 4
                                Rendim = Choose(iZona, 0.97, 0.96, 0.94)
                            Case 5
                                Rendim = Choose(iZona, 0.96, 0.95, 0.93)
                        End Select
                End Select
            End If

            RendReg = Rendim

        End If

        Return RendReg

    End Function

#End Region

#Region "Generazione"

    ''' <summary>
    ''' Sottosistema di generazione dell'edificio reale (Impianto|Riscaldamento_ACS|Generazione)
    ''' di ogni zona che lo possiede ("Zona") o dell'impianto comune ("Impianto"): i generatori
    ''' coprono in ordine la richiesta di riscaldamento (Qgnout più l'energia di trattamento
    ''' dell'aria di ventilazione) e di acqua calda sanitaria, con mGeneratori.calcoloGruppoTermico.
    ''' False ferma il calcolo.
    ''' </summary>
    Public Function mainCalcoloGruppoTermico(ByRef pImpianto As Chilkat.Xml, ByVal pOggetto As String) As Boolean
        Dim iz As Chilkat.Xml
        Dim generazione As Chilkat.Xml
        Dim guidZ As String

        If pImpianto Is Nothing Then
            cNuovoMessaggio(0, "Edificio non definito: sottosistema di generazione non calcolabile. L'elaborazione viene interrotta.")
            Return False
        End If
        If pOggetto = "Zona" Then
            iz = XMLPointerToPath(pImpianto, "Zone|Zona")
        Else
            iz = pImpianto
        End If

        Do Until iz Is Nothing
            generazione = XMLPointerToPath(iz, "Impianto|Riscaldamento_ACS|Generazione")
            If generazione IsNot Nothing AndAlso generazione.NumChildren > 0 Then
                Dim fR As FRisc
                Dim fW As FAcs
                Dim ventilazione As Boolean
                If pOggetto = "Zona" Then
                    guidZ = iz.GetAttrValue("guid")
                    fR = DatiC.ZoneT(guidZ).FabbRisc
                    fW = DatiC.ZoneT(guidZ).FabbACS
                    ventilazione = fR.ImpiantoAutonomoV
                Else
                    guidZ = ""
                    fR = DatiC.IRisc
                    fW = DatiC.IACS
                    ventilazione = True
                End If

                Dim QgnoutRisc() As Double = New Double(11) {}
                Dim QgnoutACS() As Double = New Double(11) {}
                Dim QAuxH() As Double = New Double(11) {}
                Dim QAuxW() As Double = New Double(11) {}
                For m As Integer = 0 To 11
                    QgnoutRisc(m) = fR.Qgnout(m)
                    If ventilazione AndAlso fR.Qve_vmc IsNot Nothing Then QgnoutRisc(m) += fR.Qve_vmc(m)
                    QgnoutACS(m) = fW.Qgnout(m)
                Next

                If Not calcoloGruppoTermico(QgnoutRisc, QgnoutACS, generazione, QAuxH, QAuxW, pOggetto, XMLPointerToPath(iz, "Impianto|Riscaldamento"), guidZ) Then
                    Dim nome As String = iz.GetChildContent("Descrizione")
                    If nome = "" Then nome = iz.GetAttrValue("id")
                    cNuovoMessaggio(0, "Errore nel calcolo del sottosistema di generazione di '" & nome & "'. L'elaborazione viene interrotta.")
                    Return False
                End If
                fR.gt.PotenzaNominale = fW.gt.PotenzaNominale
            End If
            If pOggetto <> "Zona" Then Exit Do
            iz = iz.NextSibling
        Loop

        Return True
    End Function

#End Region

End Module
