' Works out the monthly figures for one precalculated heat generator described by a Chilkat XML
' node, then registers them in the shared calculation data. The efficiency comes either from a
' base value plus correction penalties (erif False) or from a stored efficiency (erif True). The
' code caps each month's requested energy at nominal power times operating hours and runs
' CalcoloPrecalcolatoBiomassa on it. It splits the results into heating and domestic hot water,
' adds primary energy, CO2 and fuel use, and subtracts the energy served from the caller's demand
' arrays. Option Compare Text makes every string comparison here case-insensitive, including
' "Aria", "Zona", "(assente)" and id192 = "0".
Option Compare Text

Partial Module mGeneratori
    'Dati comuni agli elementi corrispondenti per i risultati


    Sub gPrecalcolatoBiomassa(ByVal xmlG As Chilkat.Xml, ByRef QgnOutH() As Double, ByRef QgnOutW() As Double, ByRef QAUxH() As Double, ByRef QAUxW() As Double, ByVal pOggetto As String, ByVal erif As Boolean, ByVal sguid As String)
        ' QgnOutH and QgnOutW are the monthly heating and hot-water demands, which this routine
        ' reduces in place by what it serves. QAUxH and QAUxW are running auxiliary totals that it
        ' adds to. pOggetto = "Zona" with sguid selects a zone's collections rather than the
        ' building-level ones. erif chooses stored efficiencies over the computed one.
        Dim gtG As New Chilkat.Xml()
        Dim DatiGenCG As New mDatiCalcolo.DatiGeneratore
        Dim RisultatoCG As New mDatiCalcolo.RisultatiGeneratori
        Dim codUtilizzo As Integer
        Dim i As Integer
        Dim Uteff As Double
        Dim qderif As Double
        Dim wm As Double

        ' Starts out as the sum of both demands, but every month is overwritten inside whichever
        ' usage branch runs below.
        Dim dQgnout(11) As Double  ' [kWh]  Energia complessiva richiesta al generatore
        Dim dQ1gnout(11) As Double  ' [kWh]  Energia termica lorda utilizzata per il riscaldamento
        Dim dQ2gnout(11) As Double  ' [kWh]  Energia termica lorda utilizzata per l'acs

        Dim CO2emdelH(11) As Double   'Emissioni CO2 mensili
        Dim CO2emdelW(11) As Double   'Emissioni CO2 mensili
        Dim CO2emaux51(11) As Double   'Emissioni CO2 ausiliarie mensili
        Dim CO2emaux52(11) As Double   'Emissioni CO2 ausiliarie mensili

        Dim Combustibile_ConsumoH(11) As Double     'Consumo di combustibile [kg]
        Dim Combustibile_ConsumoW(11) As Double     'Consumo di combustibile [kg]

        ' Quote dell'utile effettivamente utilizzato nei vari mesi per il riscaldamento e l'acs
        Dim Ph(11) As Single
        Dim Pw(11) As Single
        Dim Descrizione As String
        ' PCI is copied from Vett.PCI, which has already been scaled by 1000, and is later only a
        ' divisor for fuel consumption.
        Dim PCI, fpnren, fpren, fptottot As Single
        Dim kemdel As Single   'Fattore emissione CO2

        'Dati per Oggetto DatiGeneratore
        Dim QgninH(11) As Double  '[kWh]  Energia lorda fornita dal generatore
        Dim QgninW(11) As Double  '[kWh]  Energia lorda fornita dal generatore
        Dim QltH(11) As Double   ' [kWh]  Perdite termiche sull'involucro del generatore
        Dim QltW(11) As Double   ' [kWh]  Perdite termiche sull'involucro del generatore
        Dim QgnrlH(11) As Double  '   [kWh] 		Energia recuperata
        Dim QgnrlW(11) As Double  '   [kWh] 		Energia recuperata
        Dim QgnAuxH(11) As Double  '[kWh]   Energia ausiliaria
        Dim QgnAuxW(11) As Double  '[kWh]   Energia ausiliaria
        Dim QgnAuxEL(11) As Double  '[kWh]   Energia elettrica ausiliaria del circuito di generazione
        Dim QgnAuxELH(11) As Double
        Dim QgnAuxELW(11) As Double
        Dim TempoAttivazioneH(11) As Single
        Dim TempoAttivazioneW(11) As Single

        'Array ausiliari
        Dim QPdelH0(11) As Double   ' [kWh]
        Dim QPrenH0(11) As Double   '[kWh]
        Dim QPtotH0(11) As Double
        Dim QPdelW0(11) As Double   ' [kWh]
        Dim QPrenW0(11) As Double   '[kWh]
        Dim QPtotW0(11) As Double

        Dim QPdelHe(11) As Double
        Dim QPrenHe(11) As Double
        Dim QPdelWe(11) As Double
        Dim QPrenWe(11) As Double
        Dim QelH(11) As Double
        Dim QelW(11) As Double

        'Fattori di correzione del rendimento
        Dim F1, F2, F3, F4, F5, F6, F7 As Double
        ' Sum of the percentage-point penalties added to RendBase before it is divided by 100.
        Dim SommaF As Double
        Dim TipoGen, RapportoPotenze, TempRitorno As Integer
        Dim GenInstallatoEsterno, CaminoMaggiore10m, TemperaturaMediaCaldaia, GeneratoreMonostadio, AssenzaChiusuraAria As Boolean
        Dim RendBase As Double
        Dim xCorrezione As Chilkat.Xml


        'Generazione guid se non presente
        Dim guid As String
        ' The guid is written back onto the node when missing, so later runs reuse it; it is the
        ' key under which both subsystems are registered at the end.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            guid = getGUID()
            xmlG.AddAttribute("guid", guid)
        Else
            guid = xmlG.GetAttrValue("guid")
        End If


        ' DatiCG collects the heating results and DatiCGW the hot-water results; both carry the
        ' same descriptive data read here.
        Dim DatiCG As New Sottosistema
        Dim DatiCGW As New Sottosistema

        Descrizione = "Generatore di calore"
        If Not xmlG.FindChild("Descrizione") Is Nothing Then
            Descrizione = xmlG.FindChild("Descrizione").Content
        End If
        DatiCG.Descrizione = Descrizione
        DatiCGW.Descrizione = Descrizione
        DatiCG.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        DatiCG.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        DatiCG.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        DatiCG.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        DatiCG.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        DatiCGW.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        DatiCGW.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        DatiCGW.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        DatiCGW.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        DatiCGW.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")


        DatiCG.GenPrecalc.fluidoTermovettore = XMLValueFromPath(xmlG, "Dati_Generali|Fluido_Termovettore")

        Dim ynode As Chilkat.Xml
        ' The carrier node is optional: if absent, the Vett fields keep whatever Sottosistema
        ' starts them with. When present, every child read below must exist, because Content is
        ' taken directly from each FindChild result.
        ynode = xmlG.FindChild("Vettore_Energetico")
        If ynode IsNot Nothing Then
            DatiCG.Vett.TipoCombCod = ynode.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            DatiCG.Vett.TipoCombDescr = ynode.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            DatiCG.Vett.TipoCombId192 = ynode.FindChild("Tipo_Combustibile").FindChild("id192").Content
            DatiCG.Vett.fpnren = LoadNum(ynode.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            DatiCG.Vett.fpren = LoadNum(ynode.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            DatiCG.Vett.fCo2 = LoadNum(ynode.FindChild("Fattore_Emissione_CO2_Eq").Content)
            DatiCG.Vett.Umisura = ynode.FindChild("Unita_Misura").Content
            ' Example: a value of 4.3 is stored as 4300, and monthly consumption later becomes
            ' Qgnin / 4300.
            DatiCG.Vett.PCI = LoadNum(ynode.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

            DatiCGW.Vett.TipoCombCod = ynode.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            DatiCGW.Vett.TipoCombDescr = ynode.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            DatiCGW.Vett.TipoCombId192 = ynode.FindChild("Tipo_Combustibile").FindChild("id192").Content
            DatiCGW.Vett.fpnren = LoadNum(ynode.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            DatiCGW.Vett.fpren = LoadNum(ynode.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            DatiCGW.Vett.fCo2 = LoadNum(ynode.FindChild("Fattore_Emissione_CO2_Eq").Content)
            DatiCGW.Vett.Umisura = ynode.FindChild("Unita_Misura").Content
            DatiCGW.Vett.PCI = LoadNum(ynode.FindChild("Potere_Calorifico_Inferiore").Content) * 1000
        End If

        fpnren = DatiCG.Vett.fpnren
        fpren = DatiCG.Vett.fpren
        kemdel = DatiCG.Vett.fCo2
        PCI = DatiCG.Vett.PCI
        Dim id192 As String
        id192 = DatiCG.Vett.TipoCombId192
        ' Total conversion factor, exported as fptot for both services.
        fptottot = fpnren + fpren

        ' Erase followed by ReDim leaves zeroed 12-element arrays, index 0 to 11 by month. Tgn and
        ' aEtaGn on DatiGenCG are allocated here because they are indexed before any result
        ' exists.
        Erase dQgnout
        Erase Combustibile_ConsumoH
        Erase Combustibile_ConsumoW
        Erase Ph
        Erase Pw
        ReDim dQgnout(11)
        ReDim Combustibile_ConsumoH(11)
        ReDim Combustibile_ConsumoW(11)
        ReDim Ph(11)
        ReDim Pw(11)
        ReDim DatiGenCG.Tgn(11)
        ReDim DatiGenCG.aEtaGn(11)

        ' Only a starting value; each usage branch replaces it with the capped, service-specific
        ' amount.
        For i = 0 To 11
            dQgnout(i) = QgnOutH(i) + QgnOutW(i)
        Next

        'Il rapporto di fabbisogno è lo stesso sia per acs che per rsc
        Call wRapportoFabbisogno(QgnOutH, QgnOutW, Ph, Pw, 3)

        ' Usage code: 1 is hot water, 2 heating, 3 both. The same values are later tested as bit
        ' flags, with bit 1 for hot water and bit 2 for heating.
        codUtilizzo = xmlG.FindChild("Utilizzo|Codice").ContentInt

        ' Operating hours per month as days times 24; each usage branch recomputes them with its
        ' own day count.
        For i = 0 To 11
            DatiGenCG.Tgn(i) = GGMese(i) * 24
        Next i
        Uteff = LoadNum(xmlG.FindChild("Generatore|Quota_Energia_Utile").Content)
        ' Forcing 100 disables the share scaling below, since that applies only strictly between 0
        ' and 100. The hot-water and combined branches reload Uteff from the XML, so this override
        ' reaches only the heating branch.
        If xmlG.FindChild("Dati_Generali|Fluido_Termovettore").Content = "Aria" Then Uteff = 100

        If erif = False Then
            'Rendimento dal valore base e dai fattori di correzione
            ynode = xmlG
            ' XML codes are 1-based; subtracting 1 maps codes 1 to 6 onto Select cases 0 to 5.
            TipoGen = LoadNum(ynode.FindChild("Dati_Generali|Tipo_Generatore|Codice").Content) - 1
            LoadNum(ynode.FindChild("Generatore|Potenza_Termica_Utile").Content)
            ' Auxiliary powers at nominal, intermediate and zero load are stored on DatiGenCG,
            ' which is later passed to CalcoloPrecalcolatoBiomassa.
            DatiGenCG.WgnAuxPn = LoadNum(ynode.FindChild("Ausiliari|Potenza_Ausiliari_Potenza_Nominale").Content)
            DatiGenCG.WgnAuxPint = LoadNum(ynode.FindChild("Ausiliari|Potenza_Ausiliari_Potenza_Intermedia").Content)
            DatiGenCG.WgnAuxPo = LoadNum(ynode.FindChild("Ausiliari|Potenza_Ausiliari_Carico_Nullo").Content)
            ' SearchForTag with Nothing searches from the start of the node's subtree for the
            ' first Fattori_Di_Correzione element; that element must exist for the reads that
            ' follow.
            xCorrezione = ynode.SearchForTag(Nothing, "Fattori_Di_Correzione")
            ' Power-ratio code shifted to 0 to 2; any other value matches no case, and F1 stays 0.
            RapportoPotenze = LoadNum(xCorrezione.FindChild("Rapporto_Potenze|Codice").Content) - 1
            ' When the return-temperature node is missing, code 0 selects F7 = 0, so no penalty
            ' applies.
            TempRitorno = 0
            If xCorrezione.FindChild("Temperatura_Ritorno_In_Caldaia") IsNot Nothing Then
                TempRitorno = LoadNum(xCorrezione.FindChild("Temperatura_Ritorno_In_Caldaia|Codice").Content)
            End If
            ' The flags are reset, so only the conditions read by the chosen generator type can
            ' add a penalty.
            GenInstallatoEsterno = False
            CaminoMaggiore10m = False
            TemperaturaMediaCaldaia = False
            GeneratoreMonostadio = False
            AssenzaChiusuraAria = False
            RendBase = LoadNum(xCorrezione.FindChild("Valore_Base_Rendimento|Valore").Content)
            ' Each case sets F1 from the power ratio and assigns only the penalties that type
            ' supports; the F variables are procedure locals and start at 0 on every call. Type 5
            ' uses F1 alone.
            Select Case TipoGen
                Case 0
                    Select Case RapportoPotenze
                        Case 0
                            F1 = 0
                        Case 1
                            F1 = -2
                        Case 2
                            F1 = -6
                    End Select
                    F3 = -4
                    ' Each flag is the CBool of the child's text, so content such as "True" or "1"
                    ' switches the matching penalty on.
                    CaminoMaggiore10m = IIf(CBool(xCorrezione.GetChildContent("Camino_Maggiore_10m")), True, False)
                Case 1
                    Select Case RapportoPotenze
                        Case 0
                            F1 = 0
                        Case 1
                            F1 = -2
                        Case 2
                            F1 = -6
                    End Select
                    F2 = -9
                    F3 = -2
                    F4 = -2
                    GenInstallatoEsterno = IIf(CBool(xCorrezione.GetChildContent("Gen_Installato_Esterno")), True, False)
                    CaminoMaggiore10m = IIf(CBool(xCorrezione.GetChildContent("Camino_Maggiore_10m")), True, False)
                    TemperaturaMediaCaldaia = IIf(CBool(xCorrezione.GetChildContent("Temperatura_Media_caldaia")), True, False)
                Case 2
                    Select Case RapportoPotenze
                        Case 0
                            F1 = 0
                        Case 1
                            F1 = -1
                        Case 2
                            F1 = -2
                    End Select
                    F2 = -2
                    F4 = -1
                    F5 = -1
                    F6 = -2
                    GenInstallatoEsterno = IIf(CBool(xCorrezione.GetChildContent("Gen_Installato_Esterno")), True, False)
                    TemperaturaMediaCaldaia = IIf(CBool(xCorrezione.GetChildContent("Temperatura_Media_caldaia")), True, False)
                    GeneratoreMonostadio = IIf(CBool(xCorrezione.GetChildContent("Generatore_Monostadio")), True, False)
                    AssenzaChiusuraAria = IIf(CBool(xCorrezione.GetChildContent("Assenza_Chiusura_Aria_Comburente")), True, False)
                Case 3
                    Select Case RapportoPotenze
                        Case 0
                            F1 = 0
                        Case 1
                            F1 = -1
                        Case 2
                            F1 = -2
                    End Select
                    F2 = -1
                    F5 = -2
                    F6 = -2
                    Select Case TempRitorno
                        Case 0
                            F7 = 0
                        Case 1
                            F7 = -3
                        Case 2
                            F7 = -5
                        Case 3
                            F7 = -6
                    End Select
                    GenInstallatoEsterno = IIf(CBool(xCorrezione.GetChildContent("Gen_Installato_Esterno")), True, False)
                    GeneratoreMonostadio = IIf(CBool(xCorrezione.GetChildContent("Generatore_Monostadio")), True, False)
                    AssenzaChiusuraAria = IIf(CBool(xCorrezione.GetChildContent("Assenza_Chiusura_Aria_Comburente")), True, False)
                Case 4
                    Select Case RapportoPotenze
                        Case 0
                            F1 = 0
                        Case 1
                            F1 = -2
                        Case 2
                            F1 = -6
                    End Select
                    F3 = -4
                    CaminoMaggiore10m = IIf(CBool(xCorrezione.GetChildContent("Camino_Maggiore_10m")), True, False)
                Case 5
                    Select Case RapportoPotenze
                        Case 0
                            F1 = 0
                        Case 1
                            F1 = -1
                        Case 2
                            F1 = -2
                    End Select
            End Select
            ' Example: type code 2 (case 1), ratio code 2 (F1 = -2) and external installation only
            ' (F2 = -9) give SommaF = -11; with RendBase 85, EtaGn = (85 - 11) / 100 = 0.74.
            SommaF = F1
            If GenInstallatoEsterno Then SommaF += F2
            If CaminoMaggiore10m Then SommaF += F3
            If TemperaturaMediaCaldaia Then SommaF += F4
            If GeneratoreMonostadio Then SommaF += F5
            If AssenzaChiusuraAria Then SommaF += F6
            ' The return-temperature penalty F7 has no flag and applies whenever the type is 3.
            If TipoGen = 3 Then SommaF += F7
            DatiGenCG.EtaGn = (RendBase + SommaF) / 100
        End If

        ' Scaled by 1000 and multiplied by monthly hours to give the most the generator may
        ' deliver in a month.
        DatiGenCG.FignPn = LoadNum(xmlG.FindChild("Generatore|Potenza_Termica_Utile").Content) * 1000
        DatiGenCG.FignPint = LoadNum(xmlG.FindChild("Generatore|Potenza_utile_Intermedia").Content) * 1000

        ' A usage code outside 1 to 3 runs no branch, so every result array stays at zero and
        ' nothing is registered.
        Select Case codUtilizzo
            Case 1
                'Acqua calda sanitaria
                If erif = True Then
                    ' With erif True the stored efficiency is used as is, and the same value is
                    ' placed in every month.
                    DatiGenCG.EtaGn = LoadNum(xmlG.FindChild("Rendimento|Acqua_Calda_Sanitaria").Content)
                    For i = 0 To 11
                        DatiGenCG.aEtaGn(i) = DatiGenCG.EtaGn
                    Next i
                End If

                ' Hot water runs all calendar days, while heating below uses only the
                ' heating-season days.
                For i = 0 To 11
                    DatiGenCG.Tgn(i) = GGMese(i) * 24
                Next i
                Uteff = LoadNum(xmlG.FindChild("Generatore|Quota_Energia_Utile").Content)
                For i = 0 To 11
                    qderif = QgnOutW(i)
                    ' Example: demand 1000 with Uteff 60 gives 600; a share of 0, 100 or above
                    ' leaves the full demand.
                    If Uteff > 0 And Uteff < 100 Then
                        qderif *= Uteff / 100
                    End If
                    'Verificare massimo di energia che puo' produrre il generatore
                    wm = DatiGenCG.FignPn * DatiGenCG.Tgn(i)
                    ' The served energy is the smaller of the scaled demand and the monthly
                    ' capacity wm.
                    If wm < qderif Then
                        dQgnout(i) = wm
                    Else
                        dQgnout(i) = qderif
                    End If
                    dQ2gnout(i) = dQgnout(i)
                Next i
                'Dati complessivi
                CalcoloPrecalcolatoBiomassa(DatiGenCG, RisultatoCG, dQgnout, erif)
                ' Fills QgnAuxEL with pump electricity from the activation times; service 1
                ' selects hot-water or combined circuits.
                wAuxElCircuitoGeneratore(xmlG, RisultatoCG.TempoAttivazione, QgnAuxEL, xmlG.FindChild("Circuito_Generazione").Content, 1)
                For i = 0 To 11
                    ' In the hot-water-only case the whole result belongs to DHW, and the heating
                    ' arrays stay zero.
                    QgninW(i) = RisultatoCG.Qgnin(i)
                    QgnAuxW(i) = RisultatoCG.QgnAux(i)
                    QltW(i) = RisultatoCG.Qgnlt(i)
                    TempoAttivazioneW(i) = RisultatoCG.TempoAttivazione(i)
                    QgnAuxELW(i) = QgnAuxEL(i)
                Next

            Case 2
                'Riscaldamento
                If erif = True Then
                    DatiGenCG.EtaGn = LoadNum(xmlG.FindChild("Rendimento|Riscaldamento").Content)
                    For i = 0 To 11
                        DatiGenCG.aEtaGn(i) = DatiGenCG.EtaGn
                    Next i
                End If

                For i = 0 To 11
                    ' Heating hours come from the heating-season operating days instead of
                    ' calendar days.
                    DatiGenCG.Tgn(i) = fGiorniFunzionamentoMeseRiscaldamento(i) * 24
                Next i
                For i = 0 To 11
                    ' This branch does not reload Uteff, so it keeps the value from before,
                    ' including the 100 forced for air.
                    qderif = QgnOutH(i)
                    If Uteff > 0 And Uteff < 100 Then
                        qderif *= Uteff / 100
                    End If
                    'Verificare massimo di energia che puo' produrre il generatore
                    wm = DatiGenCG.FignPn * DatiGenCG.Tgn(i)
                    If wm < qderif Then
                        dQgnout(i) = wm
                    Else
                        dQgnout(i) = qderif
                    End If
                    dQ1gnout(i) = dQgnout(i)
                Next i
                'Dati complessivi
                CalcoloPrecalcolatoBiomassa(DatiGenCG, RisultatoCG, dQgnout, erif)
                wAuxElCircuitoGeneratore(xmlG, RisultatoCG.TempoAttivazione, QgnAuxEL, xmlG.FindChild("Circuito_Generazione").Content, 2)
                For i = 0 To 11
                    QgninH(i) = RisultatoCG.Qgnin(i)
                    QgnAuxH(i) = RisultatoCG.QgnAux(i)
                    QltH(i) = RisultatoCG.Qgnlt(i)
                    TempoAttivazioneH(i) = RisultatoCG.TempoAttivazione(i)
                    QgnAuxELH(i) = QgnAuxEL(i)
                Next

            Case 3
                'Servizi combinati
                ' One efficiency serves both shares; the heating value is taken.
                If erif = True Then
                    DatiGenCG.EtaGn = LoadNum(xmlG.FindChild("Rendimento|Riscaldamento").Content)
                    For i = 0 To 11
                        DatiGenCG.aEtaGn(i) = DatiGenCG.EtaGn
                    Next i
                End If

                For i = 0 To 11
                    DatiGenCG.Tgn(i) = GGMese(i) * 24
                Next i
                Uteff = LoadNum(xmlG.FindChild("Generatore|Quota_Energia_Utile").Content)
                For i = 0 To 11
                    ' The combined case caps the total of both demands against one capacity, then
                    ' splits the result.
                    qderif = QgnOutH(i) + QgnOutW(i)
                    If Uteff > 0 And Uteff < 100 Then
                        qderif *= Uteff / 100
                    End If
                    'Verificare massimo di energia che puo' produrre il generatore
                    wm = DatiGenCG.FignPn * DatiGenCG.Tgn(i)
                    If wm < qderif Then
                        dQgnout(i) = wm
                    Else
                        dQgnout(i) = qderif
                    End If
                    ' Example: 900 served with Ph 0.7 and Pw 0.3 gives 630 for heating and 270 for
                    ' hot water.
                    dQ1gnout(i) = dQgnout(i) * Ph(i)
                    dQ2gnout(i) = dQgnout(i) * Pw(i)
                Next i
                'Dati complessivi
                CalcoloPrecalcolatoBiomassa(DatiGenCG, RisultatoCG, dQgnout, erif)
                wAuxElCircuitoGeneratore(xmlG, RisultatoCG.TempoAttivazione, QgnAuxEL, xmlG.FindChild("Circuito_Generazione").Content, 3)
                For i = 0 To 11
                    ' Every combined result, including activation time and pump electricity, is
                    ' split by the same monthly shares.
                    QgninH(i) = RisultatoCG.Qgnin(i) * Ph(i)
                    QgninW(i) = RisultatoCG.Qgnin(i) * Pw(i)
                    QgnAuxH(i) = RisultatoCG.QgnAux(i) * Ph(i)
                    QgnAuxW(i) = RisultatoCG.QgnAux(i) * Pw(i)
                    QltH(i) = RisultatoCG.Qgnlt(i) * Ph(i)
                    QltW(i) = RisultatoCG.Qgnlt(i) * Pw(i)
                    TempoAttivazioneH(i) = RisultatoCG.TempoAttivazione(i) * Ph(i)
                    TempoAttivazioneW(i) = RisultatoCG.TempoAttivazione(i) * Pw(i)
                    QgnAuxELH(i) = QgnAuxEL(i) * Ph(i)
                    QgnAuxELW(i) = QgnAuxEL(i) * Pw(i)
                Next
        End Select
        ' Energies are rounded to whole units and times to two decimals; recovered energy is
        ' always set to zero.
        For i = 0 To 11
            dQ1gnout(i) = Math.Round(dQ1gnout(i), 0)
            dQ2gnout(i) = Math.Round(dQ2gnout(i), 0)
            QgninH(i) = Math.Round(QgninH(i), 0)
            QgninW(i) = Math.Round(QgninW(i), 0)
            QgnAuxH(i) = Math.Round(QgnAuxH(i), 0)
            QgnAuxW(i) = Math.Round(QgnAuxW(i), 0)
            QltH(i) = Math.Round(QltH(i), 0)
            QltW(i) = Math.Round(QltW(i), 0)
            QgnrlH(i) = 0
            QgnrlW(i) = 0
            TempoAttivazioneH(i) = Math.Round(TempoAttivazioneH(i), 2)
            TempoAttivazioneW(i) = Math.Round(TempoAttivazioneW(i), 2)
            QgnAuxELH(i) = Math.Round(QgnAuxELH(i), 0)
            QgnAuxELW(i) = Math.Round(QgnAuxELW(i), 0)
        Next

        ' Fresh zeroed primary-energy arrays, so the sums below start from zero.
        Erase QPdelH0
        Erase QPrenH0
        Erase QPtotH0
        ReDim QPdelH0(11)
        ReDim QPrenH0(11)
        ReDim QPtotH0(11)
        Erase QPdelW0
        Erase QPrenW0
        Erase QPtotW0
        ReDim QPdelW0(11)
        ReDim QPrenW0(11)
        ReDim QPtotW0(11)

        ' Example: Qgnin 1000, fpnren 0.2, fpren 0.8 and id192 not "0" give QPdel 200, QPren 800,
        ' QPtot 1000.
        For i = 0 To 11
            QPdelH0(i) = Math.Round(QgninH(i) * fpnren, 0)
            QPdelW0(i) = Math.Round(QgninW(i) * fpnren, 0)
            'Eventuale energia elettrica
            If id192 = "0" Then
                QelW(i) = QgninW(i)
                QelH(i) = QgninH(i)
                QPdelHe(i) = Math.Round(QgninH(i) * fpnren, 0)
                QPrenHe(i) = Math.Round(QgninH(i) * fpren, 0)
                QPdelWe(i) = Math.Round(QgninW(i) * fpnren, 0)
                QPrenWe(i) = Math.Round(QgninW(i) * fpren, 0)
            Else
                QPrenH0(i) = Math.Round(QgninH(i) * fpren, 0)
                QPrenW0(i) = Math.Round(QgninW(i) * fpren, 0)
            End If
            ' Only one of the two renewable terms can be non-zero in a month, because the electric
            ' arrays are filled only in the id192 "0" case.
            QPtotH0(i) = QPdelH0(i) + QPrenH0(i) + QPrenHe(i)
            QPtotW0(i) = QPdelW0(i) + QPrenW0(i) + QPrenWe(i)
        Next

        Erase CO2emaux51
        Erase CO2emaux52
        ReDim CO2emaux51(11)
        ReDim CO2emaux52(11)
        ' Auxiliary CO2 is kemaux times energy / 1000, rounded to 5 decimals; generator
        ' auxiliaries and circuit pump electricity both add in, and only positive months count.
        For i = 0 To 11
            If QgnAuxH(i) > 0 Then
                CO2emaux51(i) = Math.Round(kemaux * (QgnAuxH(i) / 1000), 5)
            End If
            If QgnAuxW(i) > 0 Then
                CO2emaux52(i) = Math.Round(kemaux * (QgnAuxW(i) / 1000), 5)
            End If
            If QgnAuxELH(i) > 0 Then
                CO2emaux51(i) = CO2emaux51(i) + Math.Round(kemaux * (QgnAuxELH(i) / 1000), 5)
            End If
            If QgnAuxELW(i) > 0 Then
                CO2emaux52(i) = CO2emaux52(i) + Math.Round(kemaux * (QgnAuxELW(i) / 1000), 5)
            End If
        Next

        ' Heating export runs for codes 2 and 3.
        If codUtilizzo = 2 Or codUtilizzo = 3 Then

            For i = 0 To 11
                If QgninH(i) > 0 Then
                    CO2emdelH(i) = Math.Round(kemdel * (QgninH(i) / 1000), 5)
                    ' Consumption is skipped when PCI is 0 or negative, which avoids dividing by
                    ' zero and leaves that month at 0.
                    If PCI > 0 Then Combustibile_ConsumoH(i) = Math.Round(QgninH(i) / PCI, 3)
                End If
            Next
            For i = 0 To 11
                ' Every month's efficiency is set to the single EtaGn before export, whichever way
                ' it was obtained.
                DatiGenCG.aEtaGn(i) = DatiGenCG.EtaGn
                DatiCG.Qgnout(i) = QgnOutH(i)
            Next i
            DatiCG.Q1gnout = dQ1gnout
            DatiCG.Ton = TempoAttivazioneH
            DatiCG.GenPrecalc.Qgnlt = QltH
            DatiCG.GenPrecalc.aEtaGn = DatiGenCG.aEtaGn
            DatiCG.GenPrecalc.QgnAux = QgnAuxH
            DatiCG.GenPrecalc.Qgnrl = QgnrlH
            'Energia lorda utilizzata
            DatiCG.Qgnin = QgninH
            ' Delivered energy is reported equal to the generator input.
            DatiCG.Qdel = QgninH
            DatiCG.fpnren = fpnren
            DatiCG.fpren = fpren
            DatiCG.fptot = fptottot
            DatiCG.QPdel = QPdelH0
            DatiCG.QPren = QPrenH0
            DatiCG.QPtot = QPtotH0
            DatiCG.Qel = QelH
            DatiCG.QPdel_EL = QPdelHe
            DatiCG.QPren_EL = QPrenHe
            DatiCG.CO2emdel = CO2emdelH
            DatiCG.kemdel = kemdel
            DatiCG.Qaux = QgnAuxH
            DatiCG.QgnAuxEl = QgnAuxELH
            For i = 0 To 11
                ' The caller's totals are added to, not replaced, so several generators can
                ' accumulate into the same arrays.
                QAUxH(i) = QAUxH(i) + QgnAuxH(i) + QgnAuxELH(i)
            Next
            DatiCG.fpaux = fpaux
            DatiCG.CO2emaux = CO2emaux51
            DatiCG.kemaux = kemaux
            DatiCG.Combustibile_id192 = id192
            DatiCG.Combustibile_Descrizione = DatiCG.Vett.TipoCombDescr
            DatiCG.Combustibile_Unita_Misura = DatiCG.Vett.Umisura
            DatiCG.Combustibile_Consumo = Combustibile_ConsumoH
            ' Only the generator's own auxiliaries go here; pump electricity is reported
            ' separately as QgnAuxEl.
            DatiCG.Energia_da_rete = QgnAuxH
        End If

        ' The hot-water export mirrors the heating one and runs for codes 1 and 3.
        If codUtilizzo = 1 Or codUtilizzo = 3 Then

            For i = 0 To 11
                If QgninW(i) > 0 Then
                    CO2emdelW(i) = Math.Round(kemdel * (QgninW(i) / 1000), 5)
                    If PCI > 0 Then Combustibile_ConsumoW(i) = Math.Round(QgninW(i) / PCI, 3)
                End If
            Next
            For i = 0 To 11
                DatiGenCG.aEtaGn(i) = DatiGenCG.EtaGn
                DatiCGW.Qgnout(i) = QgnOutW(i)
            Next i
            DatiCGW.Q1gnout = dQ2gnout
            DatiCGW.Ton = TempoAttivazioneW
            DatiCGW.GenPrecalc.Qgnlt = QltW
            DatiCGW.GenPrecalc.aEtaGn = DatiGenCG.aEtaGn
            DatiCGW.GenPrecalc.QgnAux = QgnAuxW
            DatiCGW.GenPrecalc.Qgnrl = QgnrlW
            'Energia lorda utilizzata
            DatiCGW.Qgnin = QgninW
            DatiCGW.Qdel = QgninW
            DatiCGW.fpnren = fpnren
            DatiCGW.fpren = fpren
            DatiCGW.fptot = fptottot
            DatiCGW.QPdel = QPdelW0
            DatiCGW.QPren = QPrenW0
            DatiCGW.QPtot = QPtotW0
            DatiCGW.Qel = QelW
            DatiCGW.QPdel_EL = QPdelWe
            DatiCGW.QPren_EL = QPrenWe
            DatiCGW.CO2emdel = CO2emdelW
            DatiCGW.kemdel = kemdel
            DatiCGW.Qaux = QgnAuxW
            DatiCGW.QgnAuxEl = QgnAuxELW
            For i = 0 To 11
                QAUxW(i) = QAUxW(i) + QgnAuxW(i) + QgnAuxELW(i)
            Next
            DatiCGW.fpaux = fpaux
            DatiCGW.CO2emaux = CO2emaux52
            DatiCGW.kemaux = kemaux
            DatiCGW.Combustibile_id192 = id192
            DatiCGW.Combustibile_Descrizione = DatiCGW.Vett.TipoCombDescr
            DatiCGW.Combustibile_Unita_Misura = DatiCGW.Vett.Umisura
            DatiCGW.Combustibile_Consumo = Combustibile_ConsumoW
            DatiCGW.Energia_da_rete = QgnAuxW
        End If

        ' Codes 2 and 3 have bit 2 set. The remaining heating demand passes on after the served
        ' energy is removed, truncated toward zero; for example, 1234.7 - 1000 gives 234.
        If (codUtilizzo And 2) > 0 Then
            For i = 0 To 11
                QgnOutH(i) = Fix(QgnOutH(i) - dQ1gnout(i))
            Next
        End If
        ' Codes 1 and 3 have bit 1 set, so only they reduce the hot-water demand.
        If (codUtilizzo And 1) > 0 Then
            For i = 0 To 11
                QgnOutW(i) = Fix(QgnOutW(i) - dQ2gnout(i))
            Next
        End If

        ' "Zona" registers under the zone keyed by sguid, and anything else uses the
        ' building-level collections. The combined code registers both subsystems under the same
        ' guid.
        Select Case codUtilizzo
            Case 1
                If pOggetto = "Zona" Then
                    mCalcolo.DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid, DatiCGW)
                Else
                    mCalcolo.DatiC.IACS.gt.Gen.Add(guid, DatiCGW)
                End If
            Case 2
                If pOggetto = "Zona" Then
                    mCalcolo.DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid, DatiCG)
                Else
                    mCalcolo.DatiC.IRisc.gt.Gen.Add(guid, DatiCG)
                End If
            Case 3
                If pOggetto = "Zona" Then
                    mCalcolo.DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid, DatiCG)
                    mCalcolo.DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid, DatiCGW)
                Else
                    mCalcolo.DatiC.IRisc.gt.Gen.Add(guid, DatiCG)
                    mCalcolo.DatiC.IACS.gt.Gen.Add(guid, DatiCGW)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Rebuilds Qgnel as zeros, then searches for primary circuits matching the generator's circuit
    ''' description. For each match it sets monthly pump energy to activation time times pump power,
    ''' rounded to whole units; for example, 120 h at 0.05 gives 6. A later match overwrites an
    ''' earlier one's months.
    ''' </summary>
    Private Sub wAuxElCircuitoGeneratore(ByRef xGeneratore As Chilkat.Xml, ByRef Tattivazione() As Single, ByRef Qgnel() As Double, ByVal codicecg As String, ByVal servizio As Integer)
        Erase Qgnel
        ReDim Qgnel(11)
        ' An empty or Nothing code compares equal to Nothing in Visual Basic, so it is skipped
        ' like "(assente)", and Qgnel stays zero.
        If codicecg <> Nothing AndAlso codicecg <> "(assente)" Then
            Dim im As Integer
            Dim PotenzaPompa As Double
            ' Requires the generator node to have a grandparent; the search starts at that
            ' grandparent's Circuito_Primario|Sottosistema child.
            Dim xCircuito As Chilkat.Xml = xGeneratore.GetParent().GetParent().FindChild("Circuito_Primario|Sottosistema")
            Do While xCircuito IsNot Nothing
                ' A circuit matches when its description equals the code (case-insensitively) and
                ' its usage is this service or the combined code 3.
                If codicecg = xCircuito.FindChild("Descrizione").Content AndAlso (LoadNum(xCircuito.FindChild("Utilizzo|Codice").Content) = servizio Or LoadNum(xCircuito.FindChild("Utilizzo|Codice").Content) = 3) Then
                    PotenzaPompa = LoadNum(xCircuito.FindChild("Ausiliari|Ad_Acqua|Potenza_Elettrica_Pompa").Content)
                    For im = 0 To 11
                        ' Months with no activation time keep zero pump energy.
                        If Tattivazione(im) > 0 Then
                            Qgnel(im) = Math.Round(Tattivazione(im) * PotenzaPompa, 0)
                        End If
                    Next
                End If
                ' Walks every following sibling, whatever its tag, until NextSibling returns
                ' Nothing.
                xCircuito = xCircuito.NextSibling()
            Loop
        End If
    End Sub
End Module
