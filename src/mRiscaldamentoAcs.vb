Option Compare Text

Imports Chilkat

''' <summary>
''' Heating and domestic hot water systems of the real building (UNI/TS 11300-2): hot water
''' need, emission, regulation, distribution, storage and primary circuit losses, generation.
''' Results go to mCalcolo.DatiC. Energies in Wh, powers in W unless stated.
''' </summary>
Partial Module mRiscaldamentoAcs

    ''' <summary>
    ''' Monthly values of an object (zone or system) along the heating chain.
    ''' </summary>
    Public Structure tOggettoIR
        Public Qh() As Double           'useful heat need [Wh]
        Public Qh1() As Double          'share covered by air generators [Wh]
        Public Qhr() As Double          'gross heat need [Wh]
        Public gamma() As Single
        Public EtaGn() As Single
        Public Qle() As Double          'emission losses [Wh]
        Public ne() As Double           'emission efficiency
        Public QAuxE() As Double        'emission auxiliary energy [Wh]
        Public QAuxElrh() As Double     'recovered emission auxiliaries [Wh]
        Public QlRg() As Double         'regulation losses [Wh]
        Public nrg() As Double          'regulation efficiency
        Public QlD() As Double          'distribution losses [Wh]
        Public QlrhD() As Double        'recovered distribution losses [Wh]
        Public QAuxDlrh() As Double     'recovered distribution auxiliaries [Wh]
        Public Qls() As Double          'storage losses [Wh]
        Public Qlrhs() As Double        'recovered storage losses [Wh]
        Public Qlpp() As Double         'primary circuit losses [Wh]
        Public Qlrhpp() As Double       'recovered primary circuit losses [Wh]
        Public Qauxpp() As Double       'primary circuit auxiliaries [Wh]
        Public Qauxrhpp() As Double     'recovered primary circuit auxiliaries [Wh]
        Public QlH() As Double          'total subsystem losses [Wh]
        Public EtaH() As Single         'total subsystem efficiency
        Public QgnOut() As Double       'demand on the generation subsystem [Wh]
        Public CaricoTermico As Double  'design power of the terminals [kW]
        Public PotenzaTerminali As Double
    End Structure

    ''' <summary>
    ''' Gross heat need (useful plus subsystem losses) of the last object computed by the
    ''' reference building (mDML90) [Wh].
    ''' </summary>
    Public Qhr(11) As Double

    ''' <summary>
    ''' Share of the circulation pumps' electricity passed to the fluid and so recovered (UNI/TS 11300-2).
    ''' </summary>
    Private Const kRecuperoAusiliariPompe As Double = 0.85

#Region "Rapporto di fabbisogno"

    ''' <summary>
    ''' Loads each zone's useful heating need (Wh, heating season days only) into RappFabb.Qh; with
    ''' the hot water need it gives the PH and PW shares. Needs heat exchange and season length first.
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
    ''' Splits each month's load between heating (pH) and hot water (pW) by the generator's service
    ''' (Utilizzo|Codice: 1 hot water, 2 heating, 3 and 4 both): combined, pH = QgnOutH / (QgnOutH +
    ''' QgnOutW) and pW = 1 - pH. A month with no demand gets 0 for both.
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
    ''' Share of the month inside the heating season.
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
    ''' Indoor heating temperature of the object owning the Impianto node: the zone's, or for the
    ''' building the mean of its zones.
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
    ''' Monthly flow and return temperatures of the heating circuit of a generator
    ''' (Temperature_Acqua|Riscaldamento). Origin 2: entered values (12, ";"-separated). Otherwise by
    ''' regulation type: 1 weather-compensated, with load factor FC = Qh / (Φdes × ore),
    ''' θm = θi + (θm,des - θi)·FC^(1/n) and difference (θf,des - θr,des)·FC; 2 thermostatic valves, flow
    ''' at set-point and return giving the network's seasonal mean; 3 room control, design flow and
    ''' return. ore: the month's active hours; if none, the heating days.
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
    ''' Daily hot water volume [l/G] of the zone or building (Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona|Vw).
    ''' No node gives 0 (warned if the service is declared); a negative volume stops the calculation.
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
    ''' Share of the hot water need recovered from shower drains: exchanger efficiency times the share
    ''' of outlets (showers and baths) fitted with it. xmlFabbisogno is Acqua_Calda_Sanitaria|Fabbisogno_ACS|Zona;
    ''' 0 without recovery.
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
    ''' Monthly useful energy for hot water [Wh]: Qh,W = ρ·c·Vw·(θer - θ0)·G, less the share recovered
    ''' from showers. Vw in l/G.
    ''' </summary>
    Public Sub calcoloFabbisognoACS(ByVal zvW As Single, ByRef FabbTermico() As Double, ByVal recDocce As Single)
        Dim rho As Double = MASSA_VOLUMICA_ACQUA
        Dim c As Double = CALORE_SPECIFICO_ACQUA
        Dim dT As Double = TEMP_EROGAZIONE_ACS - TEMP_INGRESSO_ACS
        If FabbTermico Is Nothing Then FabbTermico = New Double(11) {}
        For m As Integer = 0 To 11
            FabbTermico(m) = Math.Round(rho * c * (zvW / 1000.0) * dT * GGMese(m) * (1 - recDocce), 0)
        Next
    End Sub

#End Region

#Region "Impianto ACS"

    ''' <summary>
    ''' Hot water of the real building: need per zone (or the building's, split evenly among the zones
    ''' when Dati_Generali|Fabbisogno_ACS is "True"), PH/PW shares, delivery, distribution, storage and
    ''' primary circuit losses of the zones and the common system, demand on generation and losses
    ''' recovered for heating. False stops the calculation.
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

                ' need shares of the zone
                zona.RappFabb.Qw(m) = FabbTermico(m)
                quoteFabbisogno(zona.RappFabb, m, zona.RappFabb.Qh(m), FabbTermico(m))
                If Not ImpAutonomoH Then SommaPh(m) += zona.RappFabb.Qh(m)
                If Not ImpAutonomoW Then SommaPw(m) += FabbTermico(m)
            Next

            wSottosistemiACS(XMLPointerToPath(iz, "Impianto"), QhWImpianto, True, zona.FabbACS, zona.RappFabb)

            iz = iz.NextSibling
        Loop

        ' shares of the common system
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

        ' the common system's recovered losses go to the zones it serves, by their demand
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
    ''' Month m shares of heating PH = Qh / (Qh + Qw) and hot water PW = 1 - PH in rapp; both 0
    ''' with no demand.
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
    ''' Hot water subsystems of a zone (bZona) or the system: delivery and distribution
    ''' (Impianto|Acqua_Calda_Sanitaria), storage and primary circuit (Impianto|Riscaldamento_ACS).
    ''' Qgnout = QhW + QlWer + QlWd + QlWs + Qldpp; losses recoverable for heating go to tQwrhZ. A zone
    ''' served by the common system adds its Qgnout to QhWImpianto.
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
        Dim Ter As Double = TEMP_EROGAZIONE_ACS

        azzeraSottosistemiACS(rAcs)

        Dim xAcs As Chilkat.Xml = XMLPointerToPath(xmlImp, "Acqua_Calda_Sanitaria")

        ' delivery
        eta = LoadNum(XMLValueFromPath(xAcs, "Erogazione|Rendimento_Erogazione"))
        For m As Integer = 0 To 11
            rAcs.Etaer(m) = 1
            If eta > 0 Then
                rAcs.Etaer(m) = eta
                rAcs.QlWer(m) = Math.Round(rAcs.QhW(m) * (1 - eta) / eta, 0)
            End If
            Qbase(m) = rAcs.QhW(m) + rAcs.QlWer(m)
        Next

        ' distribution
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

        ' hot water storage and primary circuit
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
    ''' New zeroed monthly arrays of rAcs's hot water subsystem losses, efficiencies and generation
    ''' demand; the reference building (mDML90) uses it too.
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
    ''' Pipe network losses per Appendix A (Appendice_A and Appendice_A3 under xmlIn). Mean water
    ''' temperature: entered (Temp_Media), else from the circuit data (Appendice_A3) with load factor
    ''' Qcarico / (Φn × ore), else Tdefault. Surrounding temperature by pipe position.
    ''' Ql = (L + Leq)·U·(θm - θa)·ore; the recovery percentage counts only in the oreRec hours.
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

        ' mean water temperature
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
            Dim cAcqua As Double = CALORE_SPECIFICO_ACQUA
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

        ' temperature of the space the pipes run through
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

        ' linear transmittance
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
    ''' Analytic method for hot water pipes without recirculation: the water left in the run
    ''' (volume π·d²/4·L, d in mm) cools to the surrounding temperature once per day of use.
    ''' Ambiente_confinante: 1 known temperature (Parametro), 2 unheated with factor btr,x (Parametro),
    ''' else outdoor.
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
        Dim rhoc As Double = MASSA_VOLUMICA_ACQUA * CALORE_SPECIFICO_ACQUA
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
    ''' Circulation pump electricity (Ad_Acqua node): power times active hours; for intermittent or
    ''' variable flow (Tipo_Funzionamento 2) also times the load factor Qcarico / (PotenzaNominale × ore),
    ''' if the power is known.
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
    ''' Storage losses (Riscaldamento_ACS|Accumulo|Sottosistema) for the service asked (1 hot water,
    ''' 2 heating); a combined store (Utilizzo 3) is split by the PW/PH shares of the heating months.
    ''' Measured hourly losses or KBoll·(θacc - θamb); recovered in heating months if the store is in a
    ''' heated space.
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
    ''' The month's share for the service asked (1 hot water, 2 heating) of a store or primary circuit
    ''' with Utilizzo uso: 1 if dedicated; if combined (uso 3), PW or PH in heating months with shares
    ''' set, otherwise all to hot water.
    ''' </summary>
    Private Function quotaServizio(ByVal uso As Integer, ByVal servizio As Integer, ByVal rapp As RapportoFabbisogno, ByVal oreH() As Double, ByVal m As Integer) As Double
        If uso = 3 AndAlso oreH(m) > 0 AndAlso rapp.Ph(m) + rapp.Pw(m) > 0 Then Return If(servizio = 1, rapp.Pw(m), rapp.Ph(m))
        If uso = 3 AndAlso servizio = 2 Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Primary circuits (Riscaldamento_ACS|Circuito_Primario|Sottosistema) for the service asked:
    ''' pipe losses between generator and store (Appendix A, unless directly connected) and pump
    ''' energy, split as for combined stores.
    ''' </summary>
    Private Sub wCircuitoPrimario(ByVal xmlRA As Chilkat.Xml, ByVal servizio As Integer, ByVal rapp As RapportoFabbisogno, ByVal Qcarico() As Double, ByVal Tacqua As Double, ByVal Tint As Double,
                                  ByVal oreW() As Double, ByVal oreH() As Double,
                                  ByRef Qlpp() As Double, ByRef Qrhpp() As Double, ByRef Qauxpp() As Double, ByRef Qauxrhpp() As Double)
        Dim x As Chilkat.Xml = XMLPointerToPath(xmlRA, "Circuito_Primario|Sottosistema")
        Dim Ql(11), Qrh(11), Qaux(11) As Double
        ' the pump of a circuit named as a generator's Circuito_Generazione is already counted
        ' in that generator's auxiliaries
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
    ''' Energy carrier factors of a Vettore_Energetico node: non-renewable and renewable primary
    ''' energy factors, CO2 emission factor, lower heating value and fuel description ("" if undefined).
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

    ''' <summary>
    ''' Heating chain values of the object being computed (zone or system).
    ''' </summary>
    Private tRisc As tOggettoIR

#Region "Fabbisogno di energia utile"

    ''' <summary>
    ''' Useful heat of the zones (Wh). Heating: the heat exchange need over heating season days only
    ''' (Q, Qeff with mechanical ventilation), less the hot water system's recovered losses (Q1, Q1eff);
    ''' the mechanical ventilation part (QAeraulico) goes to the air system, the rest (QIdronico) to the
    ''' hydronic subsystems. Cooling: the same over active days. Building totals go to
    ''' ISTermiciH/ISTermiciC. False if the building has no zones.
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
            ' recovered hot water losses reduce the heating need only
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
    ''' Q, Qeff from the net need (QndWh, Qnd_effWh) for the active share of the month; heating
    ''' (giaSuGiorni False) applies the share, the cooling need is already on active days.
    ''' Q1 = Q - recupero; QAeraulico = mechanical ventilation losses (Qvevmc) of the period, at most
    ''' Q1eff; QIdronico = Q1eff - QAeraulico.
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
    ''' Heating subsystems of the real building. "Zona" (run first): for each zone, from the hydronic
    ''' need, its emission, regulation, distribution, storage and primary circuit losses; zones served
    ''' by the common system add their demand to its need (IRisc.Qh). "Impianto": the same chain on
    ''' the common system's subsystems, from IRisc.Qh.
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
    ''' Heating chain of an object from tRisc.Qh: any share covered by an air biomass generator,
    ''' emission and regulation (each subsystem by its share of the served volume), distribution (runs
    ''' in series), heating storage and primary circuit. Writes the FRisc record of the zone (bZona) or
    ''' system and adds to gtImpianto the demand of a zone served by the common system.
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

        ' share of the need covered by an air biomass generator (heating only)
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

        ' emission and regulation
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
            ' terminal fan electricity goes to the heated space
            tRisc.QAuxElrh(m) = tRisc.QAuxE(m)
            If tRisc.PotenzaTerminali > 0 AndAlso oreH(m) > 0 Then Fce(m) = Math.Round(Qh / (tRisc.PotenzaTerminali * 1000 * oreH(m)), 4)
            Qdout(m) = fMax(0, Qh + tRisc.Qle(m) + tRisc.QlRg(m) - tRisc.QAuxElrh(m))
            Qcur(m) = Qdout(m)
        Next

        ' distribution: runs in series from the terminals towards generation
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

        ' heating storage and primary circuit
        Dim xRA As Chilkat.Xml = XMLPointerToPath(xImp, "Riscaldamento_ACS")
        wPerditeAccumulo(xRA, 2, rapp, oreW, oreH, tRisc.Qls, tRisc.Qlrhs)
        For m = 0 To 11
            EtaS(m) = 1
            Dim Qin As Double = Qcur(m) + tRisc.Qls(m) - tRisc.Qlrhs(m)
            If Qin > 0 Then EtaS(m) = CSng(Math.Round(Qcur(m) / Qin, 4))
            Qcur(m) = fMax(0, Qin)
        Next
        wCircuitoPrimario(xRA, 2, rapp, Qcur, Tint, Tint, oreW, oreH, tRisc.Qlpp, tRisc.Qlrhpp, tRisc.Qauxpp, tRisc.Qauxrhpp)

        ' gross need and demand on generation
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
    ''' Generation subsystem of the real building (Impianto|Riscaldamento_ACS|Generazione) of each
    ''' zone that has one ("Zona") or of the common system ("Impianto"): the generators cover in turn
    ''' the heating demand (Qgnout plus ventilation air treatment) and the hot water demand, with
    ''' mGeneratori.calcoloGruppoTermico. False stops the calculation.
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
