Option Compare Text

Imports Chilkat

''' <summary>
''' Impianto di riscaldamento e di produzione di acqua calda sanitaria dell'edificio reale
''' (UNI/TS 11300-2): fabbisogno di acqua calda sanitaria, perdite dei sottosistemi di erogazione,
''' emissione, regolazione, distribuzione, accumulo e circuito primario, fabbisogno del gruppo di
''' generazione. I risultati vanno in mCalcolo.DatiC (zone e impianto), dove li leggono i passi
''' successivi del calcolo e mCreaXMLRes. Energie in Wh, potenze in W salvo dove indicato.
''' </summary>
Partial Module mRiscaldamentoAcs

    ''' <summary>
    ''' Grandezze mensili di un oggetto (zona o impianto) lungo la catena del riscaldamento.
    ''' </summary>
    Public Structure tOggettoIR
        Public Qh() As Double           'fabbisogno termico utile [Wh]
        Public Qh1() As Double          'quota coperta da generatori ad aria [Wh]
        Public Qhr() As Double          'fabbisogno termico lordo [Wh]
        Public gamma() As Single
        Public EtaGn() As Single
        Public Qle() As Double          'perdite di emissione [Wh]
        Public ne() As Double           'rendimento di emissione
        Public QAuxE() As Double        'ausiliari elettrici di emissione [Wh]
        Public QAuxElrh() As Double     'ausiliari di emissione recuperati [Wh]
        Public QlRg() As Double         'perdite di regolazione [Wh]
        Public nrg() As Double          'rendimento di regolazione
        Public QlD() As Double          'perdite di distribuzione [Wh]
        Public QlrhD() As Double        'perdite di distribuzione recuperate [Wh]
        Public QAuxDlrh() As Double     'ausiliari di distribuzione recuperati [Wh]
        Public Qls() As Double          'perdite di accumulo [Wh]
        Public Qlrhs() As Double        'perdite di accumulo recuperate [Wh]
        Public Qlpp() As Double         'perdite del circuito primario [Wh]
        Public Qlrhpp() As Double       'perdite del circuito primario recuperate [Wh]
        Public Qauxpp() As Double       'ausiliari del circuito primario [Wh]
        Public Qauxrhpp() As Double     'ausiliari del circuito primario recuperati [Wh]
        Public QlH() As Double          'perdite complessive dei sottosistemi [Wh]
        Public EtaH() As Single         'rendimento complessivo dei sottosistemi
        Public QgnOut() As Double       'richiesta al sottosistema di generazione [Wh]
        Public CaricoTermico As Double  'potenza di progetto delle unità terminali [kW]
        Public PotenzaTerminali As Double
    End Structure

    ''' <summary>
    ''' Fabbisogno termico lordo (utile più perdite dei sottosistemi) dell'ultimo oggetto
    ''' calcolato dall'edificio di riferimento (mDML90) [Wh].
    ''' </summary>
    Public Qhr(11) As Double

    ''' <summary>
    ''' Quota dell'energia elettrica delle pompe di circolazione ceduta al fluido termovettore e
    ''' quindi recuperata (UNI/TS 11300-2).
    ''' </summary>
    Private Const kRecuperoAusiliariPompe As Double = 0.85

#Region "Rapporto di fabbisogno"

    ''' <summary>
    ''' Carica per ogni zona il fabbisogno di energia utile per riscaldamento (Wh, sui soli giorni
    ''' della stagione di riscaldamento) in RappFabb.Qh; da esso e dal fabbisogno di acqua calda
    ''' sanitaria si ricavano poi le quote PH e PW. Richiede lo scambio termico e la durata della
    ''' stagione già calcolati.
    ''' </summary>
    Public Sub caricaRiscaldamentoxmlPhPw()
        Dim tot(11) As Double
        For Each zona As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            zona.Value.RappFabb.Qh = New Double(11) {}
            For m As Integer = 0 To 11
                zona.Value.RappFabb.Qh(m) = Math.Round(zona.Value.ScambiH.QndWh(m) * quotaGiorniRiscaldamento(m), 0)
                tot(m) += zona.Value.RappFabb.Qh(m)
            Next
        Next
        For m As Integer = 0 To 11
            DatiC.IRappFabb.Qh(m) = tot(m)
        Next
    End Sub

    ''' <summary>
    ''' Ripartisce mese per mese il carico tra riscaldamento (pH) e acqua calda sanitaria (pW)
    ''' secondo il servizio del generatore (Utilizzo|Codice: 1 solo ACS, 2 solo riscaldamento,
    ''' 3 e 4 entrambi): per il servizio combinato pH = QgnOutH / (QgnOutH + QgnOutW) e pW = 1 - pH.
    ''' Un mese senza richiesta ha entrambe le quote a 0.
    ''' </summary>
    Public Sub wRapportoFabbisogno(ByVal QgnOutH() As Double, ByVal QgnOutW() As Double, ByRef pH() As Single, ByRef pW() As Single, ByVal utilizzo As Integer)
        Dim somma As Double
        For m As Integer = 0 To 11
            pH(m) = 0
            pW(m) = 0
            Select Case utilizzo
                Case 1
                    If QgnOutW(m) > 0 Then pW(m) = 1
                Case 2
                    If QgnOutH(m) > 0 Then pH(m) = 1
                Case Else
                    somma = fMax(0, QgnOutH(m)) + fMax(0, QgnOutW(m))
                    If somma > 0 Then
                        pH(m) = CSng(Math.Round(fMax(0, QgnOutH(m)) / somma, 5))
                        pW(m) = CSng(Math.Round(1 - pH(m), 5))
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Frazione del mese compresa nella stagione di riscaldamento.
    ''' </summary>
    Private Function quotaGiorniRiscaldamento(ByVal mese As Integer) As Double
        If GGMese(mese) = 0 Then Return 0
        Return fGiorniFunzionamentoMeseRiscaldamento(mese) / GGMese(mese)
    End Function

    Private Function oreRiscaldamento() As Double()
        Dim ore(11) As Double
        For m As Integer = 0 To 11
            ore(m) = fGiorniFunzionamentoMeseRiscaldamento(m) * 24
        Next
        Return ore
    End Function

    Private Function oreAnno() As Double()
        Dim ore(11) As Double
        For m As Integer = 0 To 11
            ore(m) = GGMese(m) * 24
        Next
        Return ore
    End Function

    ''' <summary>
    ''' Temperatura interna di riscaldamento dell'oggetto che possiede il nodo Impianto: quella della
    ''' zona, oppure per l'edificio la media delle sue zone.
    ''' </summary>
    Private Function temperaturaInterna(ByVal xmlImpianto As Chilkat.Xml) As Double
        If xmlImpianto Is Nothing Then Return 0
        Dim xOgg As Chilkat.Xml = xmlImpianto.GetParent()
        If xOgg Is Nothing Then Return 0
        Const percorso As String = "Dati_Generali|Temperatura_Interna|Riscaldamento|Temperatura"
        Dim valore As String = XMLValueFromPath(xOgg, percorso)
        If valore IsNot Nothing Then Return LoadNum(valore)
        Dim somma As Double = 0
        Dim n As Integer = 0
        Dim xz As Chilkat.Xml = XMLPointerToPath(xOgg, "Zone|Zona")
        Do Until xz Is Nothing
            somma += LoadNum(XMLValueFromPath(xz, percorso))
            n += 1
            xz = xz.NextSibling
        Loop
        If n = 0 Then Return 0
        Return somma / n
    End Function

#End Region

#Region "Temperature dell'acqua"

    ''' <summary>
    ''' Temperature mensili di mandata e ritorno del circuito di riscaldamento servito da un
    ''' generatore (nodo Temperature_Acqua|Riscaldamento). Origine 2: valori inseriti (12 valori
    ''' separati da ";"). Altrimenti secondo il tipo di regolazione: 1 climatica, la temperatura
    ''' media segue il fattore di carico FC = Qh / (Φdes × ore) con θm = θi + (θm,des - θi)·FC^(1/n)
    ''' e salto termico (θf,des - θr,des)·FC; 2 valvole termostatiche, mandata al set-point e
    ''' ritorno che dà la temperatura media stagionale della rete; 3 regolazione ambiente, mandata e
    ''' ritorno di progetto. ore: ore di attivazione del mese; se nulle si usano i giorni di
    ''' riscaldamento.
    ''' </summary>
    Public Sub wTemperatureAcquaRiscaldamento(ByRef Tacs As mDatiCalcolo.TpTemperatureAcqua, ByVal xmlTemperature As Chilkat.Xml, ByVal QgnOutH() As Double, ByVal ore() As Double)
        Tacs.TempMandataPint = New Single(11) {}
        Tacs.TempRitornoPint = New Single(11) {}
        Tacs.FCux = New Double(11) {}
        If xmlTemperature Is Nothing Then
            cNuovoMessaggio(1, "Temperature dell'acqua di mandata e ritorno del generatore non definite.")
            Exit Sub
        End If

        Tacs.origineDati = CInt(LoadNum(XMLValueFromPath(xmlTemperature, "Origine_Dei_Dati|Codice")))
        If Tacs.origineDati = 2 Then
            SPLITStr(XMLValueFromPath(xmlTemperature, "Temperatura_Mandata"), Tacs.TempMandataPint, ";")
            SPLITStr(XMLValueFromPath(xmlTemperature, "Temperatura_Ritorno"), Tacs.TempRitornoPint, ";")
            Exit Sub
        End If

        With Tacs
            .TipoRegolazione = LoadNum(XMLValueFromPath(xmlTemperature, "Tipo_Regolazione|Codice"))
            .EsponenteCurvaCaratteristica = LoadNum(XMLValueFromPath(xmlTemperature, "Esponente_Curva_Caratteristica"))
            .TempMandataProgetto = LoadNum(XMLValueFromPath(xmlTemperature, "Temperatura_Mandata_Progetto"))
            .TempRitornoProgetto = LoadNum(XMLValueFromPath(xmlTemperature, "Temperatura_Ritorno_Progetto"))
            .TempSetPoint = LoadNum(XMLValueFromPath(xmlTemperature, "Temperatura_Setpoint"))
            .PotenzaTermicaUnitaTerminali = LoadNum(XMLValueFromPath(xmlTemperature, "Potenza_Termica_Unita_Terminali"))
            .TempAmbiente = LoadNum(XMLValueFromPath(xmlTemperature, "Temperatura_Ambiente_Progetto"))
            .TempMediaStagionale = LoadNum(XMLValueFromPath(xmlTemperature, "Temperatura_Media_Stagionale_Della_Rete|Valore"))
            .OrigineTempMediaReti = CInt(LoadNum(XMLValueFromPath(xmlTemperature, "Temperatura_Media_Stagionale_Della_Rete|Origine_Dei_Dati|Codice")))
            .TipoRete = CInt(LoadNum(XMLValueFromPath(xmlTemperature, "Temperatura_Media_Stagionale_Della_Rete|Tipo_Di_Rete|Codice")))
        End With

        Dim n As Double = Tacs.EsponenteCurvaCaratteristica
        If n <= 0 Then n = 1
        Dim Pdes As Double = Tacs.PotenzaTermicaUnitaTerminali * 1000
        Dim TmDes As Double = (Tacs.TempMandataProgetto + Tacs.TempRitornoProgetto) / 2
        Dim DtDes As Double = Tacs.TempMandataProgetto - Tacs.TempRitornoProgetto
        Dim h, fc, tm As Double

        For m As Integer = 0 To 11
            h = 0
            If ore IsNot Nothing Then h = ore(m)
            If h <= 0 Then h = fGiorniFunzionamentoMeseRiscaldamento(m) * 24
            fc = 0
            If Pdes > 0 AndAlso h > 0 Then fc = fMin(1, fMax(0, QgnOutH(m)) / (Pdes * h))
            Tacs.FCux(m) = Math.Round(fc, 4)

            Select Case CInt(Tacs.TipoRegolazione)
                Case 1
                    tm = Tacs.TempAmbiente + (TmDes - Tacs.TempAmbiente) * fc ^ (1 / n)
                    Tacs.TempMandataPint(m) = CSng(Math.Round(tm + DtDes * fc / 2, 2))
                    Tacs.TempRitornoPint(m) = CSng(Math.Round(tm - DtDes * fc / 2, 2))
                Case 2
                    Tacs.TempMandataPint(m) = CSng(Tacs.TempSetPoint)
                    Tacs.TempRitornoPint(m) = CSng(2 * Tacs.TempMediaStagionale - Tacs.TempSetPoint)
                Case Else
                    Tacs.TempMandataPint(m) = CSng(Tacs.TempMandataProgetto)
                    Tacs.TempRitornoPint(m) = CSng(Tacs.TempRitornoProgetto)
            End Select
        Next
    End Sub

#End Region

#Region "Fabbisogno di acqua calda sanitaria"

    ''' <summary>
    ''' Volume giornaliero di acqua calda sanitaria [l/G] della zona o dell'edificio
    ''' (Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona|Vw). Senza nodo il volume è 0 (con un avviso se
    ''' il servizio è dichiarato presente); un volume negativo ferma il calcolo.
    ''' </summary>
    Public Function wVolumeACS(ByVal xmlIn As Chilkat.Xml, ByRef zvW As Single) As Boolean
        zvW = 0
        If xmlIn Is Nothing Then Return True
        Dim xFabb As Chilkat.Xml = XMLPointerToPath(xmlIn, "Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona")
        Dim nome As String = xmlIn.GetChildContent("Descrizione")
        If nome = "" Then nome = xmlIn.GetAttrValue("id")
        If xFabb Is Nothing Then
            If XMLValueFromPath(xmlIn, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Presente") = "True" Then
                cNuovoMessaggio(1, "Fabbisogno di acqua calda sanitaria non definito per '" & nome & "': si assume nullo.")
            End If
            Return True
        End If
        zvW = CSng(LoadNum(XMLValueFromPath(xFabb, "Vw")))
        If zvW < 0 Then
            cNuovoMessaggio(0, "Volume giornaliero di acqua calda sanitaria non valido per '" & nome & "'. L'elaborazione viene interrotta.")
            zvW = 0
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Frazione del fabbisogno di acqua calda sanitaria recuperata dagli scarichi delle docce:
    ''' efficienza dello scambiatore per la quota di erogatori (docce e vasche) che ne sono dotati.
    ''' xmlFabbisogno è il nodo Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona; senza recupero 0.
    ''' </summary>
    Public Function calcoloRecuperodocce(ByVal xmlFabbisogno As Chilkat.Xml) As Single
        If xmlFabbisogno Is Nothing Then Return 0
        Dim xRec As Chilkat.Xml = xmlFabbisogno.FindChild("Recupero_Da_Docce")
        If xRec Is Nothing Then Return 0
        If XMLValueFromPath(xRec, "Presente") <> "True" Then Return 0
        Dim eff As Double = LoadNum(XMLValueFromPath(xRec, "Efficienza"))
        Dim nRec As Double = LoadNum(XMLValueFromPath(xRec, "Numero_Docce_ConRecupero"))
        Dim nErog As Double = LoadNum(XMLValueFromPath(xRec, "Numero_Docce_Totali")) + LoadNum(XMLValueFromPath(xRec, "Numero_Vasche"))
        If eff <= 0 OrElse nRec <= 0 OrElse nErog <= 0 Then Return 0
        Return CSng(Math.Round(fMin(1, eff) * fMin(1, nRec / nErog), 4))
    End Function

    ''' <summary>
    ''' Fabbisogno mensile di energia utile per acqua calda sanitaria [Wh]:
    ''' Qh,W = ρ·c·Vw·(θer - θ0)·G, ridotto della quota recuperata dalle docce. Vw in l/G.
    ''' </summary>
    Public Sub calcoloFabbisognoACS(ByVal zvW As Single, ByRef FabbTermico() As Double, ByVal recDocce As Single)
        Dim rho As Double = LoadNum(ACSMassaH2O)
        Dim c As Double = LoadNum(ACSCaloreSpecH2O)
        Dim dT As Double = LoadNum(ACSTempErogazione) - LoadNum(ACSTempIngresso)
        If FabbTermico Is Nothing Then FabbTermico = New Double(11) {}
        For m As Integer = 0 To 11
            FabbTermico(m) = Math.Round(rho * c * (zvW / 1000.0) * dT * GGMese(m) * (1 - recDocce), 0)
        Next
    End Sub

#End Region

#Region "Impianto ACS"

    ''' <summary>
    ''' Acqua calda sanitaria dell'edificio reale: fabbisogno per zona (o dell'edificio ripartito
    ''' in parti uguali tra le zone quando Dati_Generali|Fabbisogno_ACS è "True"), quote di
    ''' fabbisogno PH/PW, perdite di erogazione, distribuzione, accumulo e circuito primario delle
    ''' zone e dell'impianto comune, energia richiesta alla generazione e perdite recuperate per il
    ''' riscaldamento. False ferma il calcolo.
    ''' </summary>
    Public Function mainCalcoloImpiantoACS(ByRef pImpianto As Chilkat.Xml) As Boolean
        Dim iz As Chilkat.Xml
        Dim guidZ As String
        Dim FabbTermico(11) As Double
        Dim FabbEdificio(11) As Double
        Dim QhWImpianto(11) As Double
        Dim SommaPh(11) As Double
        Dim SommaPw(11) As Double
        Dim zvW As Single
        Dim zvWEdificio As Single
        Dim zvWImpianto As Double
        Dim recDocce As Single
        Dim nZone As Integer
        Dim ImpAutonomoW, ImpAutonomoH As Boolean

        mainCalcoloImpiantoACS = False
        If pImpianto Is Nothing Then
            cNuovoMessaggio(0, "Edificio non definito: impianto di acqua calda sanitaria non calcolabile. L'elaborazione viene interrotta.")
            Exit Function
        End If

        Dim bEdificio As Boolean = (XMLValueFromPath(pImpianto, "Dati_Generali|Fabbisogno_ACS") = "True")
        If bEdificio Then
            If Not wVolumeACS(pImpianto, zvWEdificio) Then Exit Function
            recDocce = calcoloRecuperodocce(XMLPointerToPath(pImpianto, "Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona"))
            calcoloFabbisognoACS(zvWEdificio, FabbEdificio, recDocce)
            nZone = DatiC.ZoneT.Count
        End If

        iz = XMLPointerToPath(pImpianto, "Zone|Zona")
        Do Until iz Is Nothing
            guidZ = iz.GetAttrValue("guid")
            Dim zona As Fzone = DatiC.ZoneT(guidZ)
            zona.Guid = guidZ
            ImpAutonomoW = (XMLValueFromPath(iz, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Impianto_Autonomo") = "True")
            ImpAutonomoH = (XMLValueFromPath(iz, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Impianto_Autonomo") = "True")
            zona.QMXEL = LoadNum(XMLValueFromPath(iz, "Dati_Generali|QM_XEl"))
            With zona.FabbACS
                .Guid = guidZ
                .Id = iz.GetChildContent("Descrizione")
                .Impianto_Autonomo = ImpAutonomoW
                .ApeConvenzionale = (XMLValueFromPath(iz, "Dati_Generali|ApeConvenzionale") = "True")
            End With

            FabbTermico = New Double(11) {}
            If bEdificio Then
                zvW = 0
                If nZone > 0 Then
                    zvW = zvWEdificio / nZone
                    For m As Integer = 0 To 11
                        FabbTermico(m) = Math.Round(FabbEdificio(m) / nZone, 0)
                    Next
                End If
            Else
                If Not wVolumeACS(iz, zvW) Then Exit Function
                recDocce = calcoloRecuperodocce(XMLPointerToPath(iz, "Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona"))
                calcoloFabbisognoACS(zvW, FabbTermico, recDocce)
            End If

            zona.FabbACS.ZVw = zvW
            If Not ImpAutonomoW Then zvWImpianto += zvW
            zona.FabbACS.QhW = New Double(11) {}
            zona.FabbACS.QhW1 = New Double(11) {}
            zona.FabbACS.totQhw = 0
            For m As Integer = 0 To 11
                zona.FabbACS.QhW(m) = FabbTermico(m)
                zona.FabbACS.QhW1(m) = FabbTermico(m)
                zona.FabbACS.totQhw += FabbTermico(m)

                ' quote di fabbisogno della zona
                zona.RappFabb.Qw(m) = FabbTermico(m)
                quoteFabbisogno(zona.RappFabb, m, zona.RappFabb.Qh(m), FabbTermico(m))
                If Not ImpAutonomoH Then SommaPh(m) += zona.RappFabb.Qh(m)
                If Not ImpAutonomoW Then SommaPw(m) += FabbTermico(m)
            Next

            wSottosistemiACS(XMLPointerToPath(iz, "Impianto"), QhWImpianto, True, zona.FabbACS, zona.RappFabb)

            iz = iz.NextSibling
        Loop

        ' quote dell'impianto comune
        For m As Integer = 0 To 11
            DatiC.IRappFabb.Qh(m) = SommaPh(m)
            DatiC.IRappFabb.Qw(m) = Math.Round(SommaPw(m), 0)
            quoteFabbisogno(DatiC.IRappFabb, m, SommaPh(m), SommaPw(m))
        Next

        With DatiC.IACS
            .Guid = DatiC.IDGenerali.Guid
            .Id = DatiC.IDGenerali.Id
            .ZVw = If(bEdificio, CDbl(zvWEdificio), zvWImpianto)
            .QhW = New Double(11) {}
            .QhW1 = New Double(11) {}
            .totQhw = 0
            For m As Integer = 0 To 11
                .QhW(m) = Math.Round(QhWImpianto(m), 0)
                .QhW1(m) = .QhW(m)
                .totQhw += .QhW(m)
            Next
        End With
        Dim nessuno(11) As Double
        wSottosistemiACS(XMLPointerToPath(pImpianto, "Impianto"), nessuno, False, DatiC.IACS, DatiC.IRappFabb)

        ' le perdite recuperate dell'impianto comune vanno alle zone che serve, in proporzione
        ' alla loro richiesta
        Dim Qz As Double
        For Each coppia As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            If Not coppia.Value.FabbACS.Impianto_Autonomo Then
                For m As Integer = 0 To 11
                    If QhWImpianto(m) > 0 Then
                        Qz = coppia.Value.FabbACS.Qgnout(m)
                        coppia.Value.FabbACS.tQwrhZ(m) += Math.Round(DatiC.IACS.tQwrhZ(m) * Qz / QhWImpianto(m), 0)
                    End If
                Next
            End If
        Next

        mainCalcoloImpiantoACS = True
    End Function

    ''' <summary>
    ''' Quote del mese m di riscaldamento PH = Qh / (Qh + Qw) e di acqua calda sanitaria PW = 1 - PH
    ''' in rapp; entrambe 0 se non c'è richiesta.
    ''' </summary>
    Private Sub quoteFabbisogno(ByVal rapp As RapportoFabbisogno, ByVal m As Integer, ByVal Qh As Double, ByVal Qw As Double)
        Dim somma As Double = Qh + Qw
        rapp.Ph(m) = 0
        rapp.Pw(m) = 0
        If somma > 0 Then
            rapp.Ph(m) = Math.Round(Qh / somma, 5)
            rapp.Pw(m) = Math.Round(1 - rapp.Ph(m), 5)
        End If
    End Sub

    ''' <summary>
    ''' Sottosistemi ACS di una zona (bZona) o dell'impianto: erogazione e distribuzione
    ''' (Impianto|Acqua_Calda_Sanitaria), accumulo e circuito primario al servizio dell'ACS
    ''' (Impianto|Riscaldamento_ACS). Qgnout = QhW + QlWer + QlWd + QlWs + Qldpp; le perdite
    ''' recuperabili per il riscaldamento vanno in tQwrhZ. Una zona servita dall'impianto comune
    ''' aggiunge il proprio Qgnout a QhWImpianto.
    ''' </summary>
    Private Sub wSottosistemiACS(ByVal xmlImp As Chilkat.Xml, ByRef QhWImpianto() As Double, ByVal bZona As Boolean, ByVal rAcs As FAcs, ByVal rapp As RapportoFabbisogno)
        Dim Tint As Double = temperaturaInterna(xmlImp)
        Dim oreW() As Double = oreAnno()
        Dim oreH() As Double = oreRiscaldamento()
        Dim Qbase(11) As Double
        Dim Ql(11) As Double
        Dim Qrh(11) As Double
        Dim Qaux(11) As Double
        Dim eta As Double
        Dim Ter As Double = LoadNum(ACSTempErogazione)

        azzeraSottosistemiACS(rAcs)

        Dim xAcs As Chilkat.Xml = XMLPointerToPath(xmlImp, "Acqua_Calda_Sanitaria")

        ' erogazione
        eta = LoadNum(XMLValueFromPath(xAcs, "Erogazione|Rendimento_Erogazione"))
        For m As Integer = 0 To 11
            rAcs.Etaer(m) = 1
            If eta > 0 Then
                rAcs.Etaer(m) = eta
                rAcs.QlWer(m) = Math.Round(rAcs.QhW(m) * (1 - eta) / eta, 0)
            End If
            Qbase(m) = rAcs.QhW(m) + rAcs.QlWer(m)
        Next

        ' distribuzione
        Dim xDist As Chilkat.Xml = XMLPointerToPath(xAcs, "Distribuzione|Zona")
        Do Until xDist Is Nothing
            Dim xRend As Chilkat.Xml = xDist.FindChild("Rendimento_Distribuzione_ACS")
            Ql = New Double(11) {}
            Qrh = New Double(11) {}
            Select Case CInt(LoadNum(XMLValueFromPath(xRend, "Metodo_Di_Calcolo|Codice")))
                Case 1
                    wPerditeTubazioni(xRend, Ter, Tint, 0, Qbase, oreW, oreH, Ql, Qrh)
                Case 2
                    Dim fl As Double = LoadNum(XMLValueFromPath(xRend, "Dati_Da_Prospetto_30|Coefficiente_Perdita"))
                    Dim frh As Double = LoadNum(XMLValueFromPath(xRend, "Dati_Da_Prospetto_30|Coefficiente_Recupero"))
                    For m As Integer = 0 To 11
                        Ql(m) = Math.Round(Qbase(m) * fl, 0)
                        If oreW(m) > 0 Then Qrh(m) = Math.Round(Ql(m) * frh * oreH(m) / oreW(m), 0)
                    Next
                Case 3
                    wPerditeTubazioniAnalitico(XMLPointerToPath(xRend, "Metodo_Analitico"), Ter, Tint, Qbase, oreW, oreH, Ql, Qrh)
                Case 4
                    eta = LoadNum(XMLValueFromPath(xRend, "Inserimento_Manuale|Rendimento"))
                    If eta > 0 Then
                        For m As Integer = 0 To 11
                            Ql(m) = Math.Round(Qbase(m) * (1 - eta) / eta, 0)
                        Next
                    End If
            End Select
            Qaux = New Double(11) {}
            wAusiliariPompa(XMLPointerToPath(xDist, "Ausiliari_Dist_ACS|Ad_Acqua"), Qbase, 0, oreW, Qaux)
            For m As Integer = 0 To 11
                rAcs.QlWd(m) += Ql(m)
                rAcs.QrhWd(m) += Qrh(m)
                rAcs.Qauxd(m) += Qaux(m)
                rAcs.Qauxdlrh(m) += Math.Round(Qaux(m) * kRecuperoAusiliariPompe, 0)
            Next
            xDist = xDist.NextSibling
        Loop
        For m As Integer = 0 To 11
            rAcs.ETaD(m) = 1
            If Qbase(m) + rAcs.QlWd(m) > 0 Then rAcs.ETaD(m) = Math.Round(Qbase(m) / (Qbase(m) + rAcs.QlWd(m)), 5)
            Qbase(m) += rAcs.QlWd(m)
        Next

        ' accumulo e circuito primario al servizio dell'ACS
        Dim xRA As Chilkat.Xml = XMLPointerToPath(xmlImp, "Riscaldamento_ACS")
        wPerditeAccumulo(xRA, 1, rapp, oreW, oreH, rAcs.Qlws, rAcs.Qrhws)
        For m As Integer = 0 To 11
            rAcs.EtaS(m) = 1
            If Qbase(m) + rAcs.Qlws(m) > 0 Then rAcs.EtaS(m) = Math.Round(Qbase(m) / (Qbase(m) + rAcs.Qlws(m)), 5)
            Qbase(m) += rAcs.Qlws(m)
        Next
        wCircuitoPrimario(xRA, 1, rapp, Qbase, Ter, Tint, oreW, oreH, rAcs.Qldpp, rAcs.Qrhdpp, rAcs.Qauxdpp, rAcs.Qauxdlrhpp)

        For m As Integer = 0 To 11
            rAcs.Qgnout(m) = rAcs.QhW(m) + rAcs.QlWer(m) + rAcs.QlWd(m) + rAcs.Qlws(m) + rAcs.Qldpp(m)
            rAcs.tQwrhZ(m) = rAcs.QrhWd(m) + rAcs.Qrhws(m) + rAcs.Qrhdpp(m)
            rAcs.Pw(m) = rapp.Pw(m)
            If bZona AndAlso Not rAcs.Impianto_Autonomo Then QhWImpianto(m) += rAcs.Qgnout(m)
        Next
    End Sub

    ''' <summary>
    ''' Nuovi vettori mensili (a zero) delle perdite, dei rendimenti e della richiesta alla
    ''' generazione dei sottosistemi ACS di rAcs; li usa anche l'edificio di riferimento (mDML90).
    ''' </summary>
    Public Sub azzeraSottosistemiACS(ByVal rAcs As FAcs)
        With rAcs
            .QlWer = New Double(11) {} : .Etaer = New Double(11) {}
            .QlWd = New Double(11) {} : .QrhWd = New Double(11) {} : .ETaD = New Double(11) {}
            .Qauxd = New Double(11) {} : .Qauxdlrh = New Double(11) {}
            .Qlws = New Double(11) {} : .Qrhws = New Double(11) {} : .EtaS = New Double(11) {}
            .Qldpp = New Double(11) {} : .Qrhdpp = New Double(11) {}
            .Qauxdpp = New Double(11) {} : .Qauxdlrhpp = New Double(11) {}
            .Qgnout = New Double(11) {} : .tQwrhZ = New Double(11) {}
        End With
    End Sub

#End Region

#Region "Perdite dei sottosistemi (comuni a riscaldamento e ACS)"

    ''' <summary>
    ''' Perdite di una rete di tubazioni secondo l'Appendice A (nodi Appendice_A e Appendice_A3 sotto
    ''' xmlIn). Temperatura media dell'acqua: inserita (Temp_Media), oppure dai dati del circuito
    ''' (Appendice_A3) con il fattore di carico Qcarico / (Φn × ore), altrimenti Tdefault.
    ''' Temperatura dell'ambiente attraversato secondo la posizione delle tubazioni.
    ''' Ql = (L + Leq)·U·(θm - θa)·ore; la percentuale di recupero vale solo nelle ore oreRec.
    ''' </summary>
    Private Sub wPerditeTubazioni(ByVal xmlIn As Chilkat.Xml, ByVal Tdefault As Double, ByVal Tint As Double, ByVal PotenzaNominale As Double,
                                  ByVal Qcarico() As Double, ByVal ore() As Double, ByVal oreRec() As Double,
                                  ByRef Ql() As Double, ByRef Qrh() As Double)
        Dim xA As Chilkat.Xml = XMLPointerToPath(xmlIn, "Appendice_A")
        Dim Tm(11) As Double
        Dim Ta(11) As Double
        Dim UL(11) As Double
        Dim m As Integer
        Ql = New Double(11) {}
        Qrh = New Double(11) {}
        If xA Is Nothing Then Exit Sub

        ' temperatura media dell'acqua
        Dim xTM As Chilkat.Xml = xA.FindChild("Dati_Temperatura_Media|Riscaldamento")
        Dim xA3 As Chilkat.Xml = XMLPointerToPath(xmlIn, "Appendice_A3")
        If XMLValueFromPath(xTM, "Origine_Dei_Dati|Descrizione") = "Inserimento manuale" OrElse XMLPointerToPath(xTM, "Temp_Media") IsNot Nothing Then
            For m = 0 To 11 : Tm(m) = LoadNum(XMLValueFromPath(xTM, "Temp_Media")) : Next
        ElseIf xA3 IsNot Nothing Then
            Dim xD As Chilkat.Xml = xA3.FindChild("Dati_Circuito")
            Dim Pn As Double = LoadNum(XMLValueFromPath(xD, "Potenza_Nominale")) * 1000
            If Pn <= 0 Then Pn = PotenzaNominale
            Dim n As Double = LoadNum(XMLValueFromPath(xD, "Esponente_Curva"))
            If n <= 0 Then n = 1
            Dim Ti As Double = LoadNum(XMLValueFromPath(xD, "Temperatura_Setpoint"))
            If Ti <= 0 Then Ti = Tint
            Dim DtRif As Double = LoadNum(XMLValueFromPath(xD, "Salto_termico_Rif"))
            Dim regolato As Boolean = (LoadNum(XMLValueFromPath(xA3, "Tipo_Circuito|Codice")) = 1) OrElse XMLValueFromPath(xD, "Regolazione") = "True"
            Dim Tmt As Double = LoadNum(XMLValueFromPath(xD, "Temperatura_Media_Teorica"))
            Dim Tf As Double = LoadNum(XMLValueFromPath(xD, "Temperatura_Mandata"))
            Dim portata As Double = LoadNum(XMLValueFromPath(xD, "Portata_Acqua"))
            Dim cAcqua As Double = LoadNum(ACSCaloreSpecH2O)
            Dim fc As Double
            For m = 0 To 11
                fc = 0
                If Pn > 0 AndAlso ore(m) > 0 Then fc = fMin(1, fMax(0, Qcarico(m)) / (Pn * ore(m)))
                If Tmt > 0 Then
                    Tm(m) = Ti + (Tmt - Ti) * fc ^ (1 / n)
                ElseIf regolato OrElse Tf <= 0 Then
                    Tm(m) = Ti + DtRif * fc ^ (1 / n)
                ElseIf portata > 0 Then
                    Tm(m) = Tf - fc * Pn / (cAcqua * portata) / 2
                Else
                    Tm(m) = Tf
                End If
                If XMLValueFromPath(xA3, "Valvole_Miscelatrici") = "True" Then
                    Tm(m) += LoadNum(XMLValueFromPath(xA3, "Sovratemperatura_X_Valvola"))
                End If
            Next
        Else
            For m = 0 To 11 : Tm(m) = Tdefault : Next
        End If

        ' temperatura dell'ambiente in cui corrono le tubazioni
        Dim posizione As Integer = CInt(LoadNum(XMLValueFromPath(xA, "Posizione_Tubazioni|Codice")))
        Dim btrx As Double = LoadNum(XMLValueFromPath(xA, "Fattore_Di_Correzione_Btrx"))
        For m = 0 To 11
            Select Case posizione
                Case 3, 4, 6, 10
                    Ta(m) = DClimatici.Tmae(m)
                Case 7, 8
                    Ta(m) = Tint - btrx * (Tint - DClimatici.Tmae(m))
                Case 9
                    Ta(m) = CalcoloTMediaStagionaleAnnua()
                Case Else
                    Ta(m) = Tint
            End Select
        Next

        ' trasmittanza lineica
        Dim De As Double = LoadNum(XMLValueFromPath(xA, "Trasmittanza_Tubazioni_Dati_Calcolo|Diametro_Esterno_Tubi"))
        Dim Ue As Double = LoadNum(XMLValueFromPath(xA, "Trasmittanza_Tubazioni_Dati_Calcolo|Trasmittanza_Elementi"))
        Dim tipoTub As Integer = CInt(LoadNum(XMLValueFromPath(xA, "Trasmittanza_Tubazioni_Dati_Calcolo|Tipo_Tubazioni|Codice")))
        For m = 0 To 11
            If posizione <> 5 AndAlso tipoTub = 1 Then
                If posizione = 2 Then
                    UL(m) = 51.83627878423154 * De
                Else
                    UL(m) = 10.17876019763092 * De * fMax(0, Tm(m) - Ta(m)) ^ 0.3
                End If
            Else
                UL(m) = Ue
            End If
        Next

        Dim L As Double = LoadNum(XMLValueFromPath(xA, "Lunghezza_Elementi"))
        If XMLValueFromPath(xA, "Trasmittanza_Tubazioni_Dati_Calcolo|Singolarita|Staffe_Presenti") = "True" Then
            L += LoadNum(XMLValueFromPath(xA, "Trasmittanza_Tubazioni_Dati_Calcolo|Singolarita|Lunghezza_Equivalente"))
        End If
        Dim Lct As Double = 0
        If posizione = 10 Then
            Lct = LoadNum(XMLValueFromPath(xA, "Trasmittanza_Tubazioni_Dati_Calcolo|Singolarita|In_Centrale_Termica|Lunghezza_Equivalente"))
        End If
        Dim P As Double = LoadNum(XMLValueFromPath(xA, "Percentuale_Di_Utilizzo_Recupero"))

        For m = 0 To 11
            If ore(m) > 0 AndAlso Qcarico(m) > 0 Then
                Ql(m) = fMax(0, (L * UL(m) + Lct * 10.17876019763092 * De * fMax(0, Tm(m) - Ta(m)) ^ 0.3) * (Tm(m) - Ta(m)) * ore(m))
                Ql(m) = Math.Round(Ql(m), 0)
                Qrh(m) = Math.Round(Ql(m) * P / 100 * fMin(1, oreRec(m) / ore(m)), 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Metodo analitico per tubazioni di distribuzione ACS senza ricircolo: l'acqua che resta nel
    ''' tratto (volume π·d²/4·L, d in mm) si raffredda fino alla temperatura dell'ambiente
    ''' attraversato una volta al giorno di utilizzo. Ambiente_confinante: 1 temperatura nota
    ''' (Parametro), 2 non riscaldato con fattore btr,x (Parametro), altrimenti esterno.
    ''' </summary>
    Private Sub wPerditeTubazioniAnalitico(ByVal xmlIn As Chilkat.Xml, ByVal Ter As Double, ByVal Tint As Double, ByVal Qcarico() As Double,
                                           ByVal ore() As Double, ByVal oreRec() As Double, ByRef Ql() As Double, ByRef Qrh() As Double)
        Ql = New Double(11) {}
        Qrh = New Double(11) {}
        If xmlIn Is Nothing Then Exit Sub
        Dim L As Double = LoadNum(XMLValueFromPath(xmlIn, "Lunghezza"))
        Dim d As Double = LoadNum(XMLValueFromPath(xmlIn, "Diametro_Interno")) / 1000
        Dim codAmb As Integer = CInt(LoadNum(XMLValueFromPath(xmlIn, "Ambiente_confinante|Codice")))
        Dim par As Double = LoadNum(XMLValueFromPath(xmlIn, "Ambiente_confinante|Parametro"))
        Dim P As Double = LoadNum(XMLValueFromPath(xmlIn, "Percentuale_Di_Utilizzo_Recupero"))
        Dim V As Double = Math.PI * d * d / 4 * L
        Dim rhoc As Double = LoadNum(ACSMassaH2O) * LoadNum(ACSCaloreSpecH2O)
        Dim Ta As Double
        For m As Integer = 0 To 11
            Select Case codAmb
                Case 1
                    Ta = par
                Case 2
                    Ta = Tint - par * (Tint - DClimatici.Tmae(m))
                Case Else
                    Ta = DClimatici.Tmae(m)
            End Select
            If Qcarico(m) > 0 AndAlso ore(m) > 0 Then
                Ql(m) = Math.Round(fMax(0, rhoc * V * (Ter - Ta)) * ore(m) / 24, 0)
                Qrh(m) = Math.Round(Ql(m) * P / 100 * fMin(1, oreRec(m) / ore(m)), 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Energia elettrica di una pompa di circolazione (nodo Ad_Acqua): potenza per ore di
    ''' attivazione; con funzionamento intermittente o a portata variabile (Tipo_Funzionamento 2)
    ''' per il fattore di carico Qcarico / (PotenzaNominale × ore), se la potenza è nota.
    ''' </summary>
    Private Sub wAusiliariPompa(ByVal xAd As Chilkat.Xml, ByVal Qcarico() As Double, ByVal PotenzaNominale As Double, ByVal ore() As Double, ByRef Qaux() As Double)
        Qaux = New Double(11) {}
        If xAd Is Nothing Then Exit Sub
        If XMLValueFromPath(xAd, "Ausiliari_Presenti") = "False" Then Exit Sub
        Dim W As Double = LoadNum(XMLValueFromPath(xAd, "Potenza_Elettrica_Pompa"))
        If W <= 0 Then Exit Sub
        Dim intermittente As Boolean = (LoadNum(XMLValueFromPath(xAd, "Tipo_Funzionamento|Codice")) = 2)
        Dim fc As Double
        For m As Integer = 0 To 11
            If ore(m) > 0 AndAlso Qcarico(m) > 0 Then
                fc = 1
                If intermittente AndAlso PotenzaNominale > 0 Then fc = fMin(1, Qcarico(m) / (PotenzaNominale * ore(m)))
                Qaux(m) = Math.Round(W * fc * ore(m), 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Perdite dei sistemi di accumulo (Riscaldamento_ACS|Accumulo|Sottosistema) per il servizio
    ''' richiesto (1 ACS, 2 riscaldamento); un accumulo combinato (Utilizzo 3) è ripartito con le
    ''' quote PW/PH dei mesi di riscaldamento. Perdite orarie misurate oppure KBoll·(θacc - θamb);
    ''' recuperate nei mesi di riscaldamento se l'accumulo è in ambiente riscaldato.
    ''' </summary>
    Private Sub wPerditeAccumulo(ByVal xmlRA As Chilkat.Xml, ByVal servizio As Integer, ByVal rapp As RapportoFabbisogno,
                                 ByVal oreW() As Double, ByVal oreH() As Double, ByRef Qls() As Double, ByRef Qrhs() As Double)
        Dim x As Chilkat.Xml = XMLPointerToPath(xmlRA, "Accumulo|Sottosistema")
        Dim ore() As Double
        Dim quota, perditaOraria As Double
        Do Until x Is Nothing
            Dim uso As Integer = CInt(LoadNum(XMLValueFromPath(x, "Utilizzo|Codice")))
            If uso = servizio OrElse uso = 3 Then
                If LoadNum(XMLValueFromPath(x, "Origine_Dei_Dati|Codice")) = 2 Then
                    perditaOraria = LoadNum(XMLValueFromPath(x, "Perdite_Orarie_Accumulo"))
                Else
                    perditaOraria = LoadNum(XMLValueFromPath(x, "Calcolo_KBoll|KBoll")) *
                                    (LoadNum(XMLValueFromPath(x, "TMedia_Accumulo")) - LoadNum(XMLValueFromPath(x, "T_Ambiente")))
                End If
                Dim recuperabile As Boolean = (XMLValueFromPath(x, "In_Ambiente_Non_Risc") <> "True")
                ore = If(uso = 2, oreH, oreW)
                For m As Integer = 0 To 11
                    quota = quotaServizio(uso, servizio, rapp, oreH, m)
                    Dim q As Double = Math.Round(fMax(0, perditaOraria) * ore(m) * quota, 0)
                    Qls(m) += q
                    If recuperabile AndAlso ore(m) > 0 Then Qrhs(m) += Math.Round(q * fMin(1, oreH(m) / ore(m)), 0)
                Next
            End If
            x = x.NextSibling
        Loop
    End Sub

    ''' <summary>
    ''' Quota del mese che spetta al servizio richiesto (1 ACS, 2 riscaldamento) di un accumulo o
    ''' circuito primario con Utilizzo uso: 1 se dedicato; se combinato (uso 3) PW o PH nei mesi di
    ''' riscaldamento con quote definite, altrimenti tutto all'ACS.
    ''' </summary>
    Private Function quotaServizio(ByVal uso As Integer, ByVal servizio As Integer, ByVal rapp As RapportoFabbisogno, ByVal oreH() As Double, ByVal m As Integer) As Double
        If uso = 3 AndAlso oreH(m) > 0 AndAlso rapp.Ph(m) + rapp.Pw(m) > 0 Then Return If(servizio = 1, rapp.Pw(m), rapp.Ph(m))
        If uso = 3 AndAlso servizio = 2 Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Circuiti primari (Riscaldamento_ACS|Circuito_Primario|Sottosistema) al servizio richiesto:
    ''' perdite delle tubazioni tra generatore e accumulo (Appendice A, se il collegamento non è
    ''' diretto) ed energia della pompa, con la stessa ripartizione degli accumuli combinati.
    ''' </summary>
    Private Sub wCircuitoPrimario(ByVal xmlRA As Chilkat.Xml, ByVal servizio As Integer, ByVal rapp As RapportoFabbisogno, ByVal Qcarico() As Double, ByVal Tacqua As Double, ByVal Tint As Double,
                                  ByVal oreW() As Double, ByVal oreH() As Double,
                                  ByRef Qlpp() As Double, ByRef Qrhpp() As Double, ByRef Qauxpp() As Double, ByRef Qauxrhpp() As Double)
        Dim x As Chilkat.Xml = XMLPointerToPath(xmlRA, "Circuito_Primario|Sottosistema")
        Dim Ql(11), Qrh(11), Qaux(11) As Double
        ' la pompa di un circuito indicato come Circuito_Generazione di un generatore è già
        ' contata negli ausiliari di quel generatore
        Dim circuitiGeneratori As New List(Of String)
        Dim xg As Chilkat.Xml = XMLPointerToPath(xmlRA, "Generazione|Sottosistema")
        Do Until xg Is Nothing
            Dim nomeCircuito As String = XMLValueFromPath(xg, "Circuito_Generazione")
            If nomeCircuito <> "" AndAlso nomeCircuito <> "(assente)" Then circuitiGeneratori.Add(nomeCircuito)
            xg = xg.NextSibling
        Loop
        Dim ore() As Double
        Dim quota As Double
        Do Until x Is Nothing
            Dim uso As Integer = CInt(LoadNum(XMLValueFromPath(x, "Utilizzo|Codice")))
            If uso = servizio OrElse uso = 3 Then
                ore = If(uso = 2 OrElse servizio = 2, oreH, oreW)
                Dim Pn As Double = LoadNum(XMLValueFromPath(x, "Potenza_Termica")) * 1000
                Ql = New Double(11) {}
                Qrh = New Double(11) {}
                If LoadNum(XMLValueFromPath(x, "Collegamento_Serbatoio_Generatore|Codice")) > 1 Then
                    wPerditeTubazioni(x, Tacqua, Tint, Pn, Qcarico, ore, oreH, Ql, Qrh)
                End If
                Qaux = New Double(11) {}
                If Not circuitiGeneratori.Contains(XMLValueFromPath(x, "Descrizione")) Then
                    wAusiliariPompa(XMLPointerToPath(x, "Ausiliari|Ad_Acqua"), Qcarico, Pn, ore, Qaux)
                End If
                For m As Integer = 0 To 11
                    quota = quotaServizio(uso, servizio, rapp, oreH, m)
                    Qlpp(m) += Math.Round(Ql(m) * quota, 0)
                    Qrhpp(m) += Math.Round(Qrh(m) * quota, 0)
                    Qauxpp(m) += Math.Round(Qaux(m) * quota, 0)
                    Qauxrhpp(m) += Math.Round(Qaux(m) * quota * kRecuperoAusiliariPompe, 0)
                Next
            End If
            x = x.NextSibling
        Loop
    End Sub

#End Region

#Region "Vettore energetico"

    ''' <summary>
    ''' Fattori del vettore energetico di un nodo Vettore_Energetico: fattori di conversione in
    ''' energia primaria non rinnovabile e rinnovabile, fattore di emissione di CO2, potere
    ''' calorifico inferiore e descrizione del combustibile ("" se il vettore non è definito).
    ''' </summary>
    Public Sub wLeggiDatiVettoreEnergetico(ByVal xmlVettore As Chilkat.Xml, ByRef fpnren As Single, ByRef fpren As Single,
                                           ByRef fattoreEmissione As Single, ByRef PCI As Single, ByRef vettore As String)
        fpnren = 0 : fpren = 0 : fattoreEmissione = 0 : PCI = 0 : vettore = ""
        If xmlVettore Is Nothing Then Exit Sub
        fpnren = CSng(LoadNum(XMLValueFromPath(xmlVettore, "Fattore_Conversione_Energia_Primaria")))
        fpren = CSng(LoadNum(XMLValueFromPath(xmlVettore, "Fattore_Conversione_Energia_Primaria_Rinnovabile")))
        fattoreEmissione = CSng(LoadNum(XMLValueFromPath(xmlVettore, "Fattore_Emissione_CO2_Eq")))
        PCI = CSng(LoadNum(XMLValueFromPath(xmlVettore, "Potere_Calorifico_Inferiore")))
        vettore = XMLValueFromPath(xmlVettore, "Tipo_Combustibile|Descrizione")
        If vettore Is Nothing Then vettore = ""
    End Sub

#End Region

End Module
