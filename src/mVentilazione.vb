' Computes ventilation figures for a building model held in Chilkat XML and writes them into the
' shared DatiC structures. wVentilazione turns a room's or zone's Ventilazione node into natural
' and mechanical conductances, and uses calcoloQve_10339 and calcoloQop_10339 when the flow comes
' from the occupancy tables. MainVentilazione runs over every Zona and then over the whole
' building. For each it calls sistemaVMC_Riscaldamento, which rebuilds the extraction and supply
' duct trees with caricaAlberoDistribuzioneAria, carries monthly temperatures along them with
' cTout_i and cTin_i, and derives heating ventilation loads. It then calls
' sistemaVMC_Raffrescamento, which derives cooling loads from outdoor Pve and Tmae.
' MainFabbisognoVentilazione separately totals monthly figures from the power and flow of the
' Sottosistema nodes. The zone passes must run before the building pass, because the building pass
' reads flags and flows stored for each zone.
Option Compare Text

Module mVentilazione

    ''' <summary>
    '''     calcolo del fabbisogno di ventilazione di una zona
    ''' </summary>
    ''' <param name="xmlzona"></param>
    ''' <param name="xmlAmbiente"></param>
    ''' <param name="tHveH"></param>
    ''' <param name="tHveC"></param>
    ''' <param name="HveVMCH"></param>
    ''' <param name="HveVMCC"></param>
    ''' <param name="HveNaturaleH"></param>
    ''' <param name="HveNaturaleC"></param>
    ''' <param name="qvesupH"></param>
    ''' <param name="qvesupC"></param>
    ''' <param name="noreFunz"></param>
    ''' <returns></returns>
    '''<remarks>
    ''' variabili in uscita
    ''' W/°C  tHveH  Conduttanza Termica di ventilazione naturale riscaldamento
    ''' W/°C  tHveC  Conduttanza Termica di ventilazione naturale raffrescamento
    ''' W/°C  HveVMCH  Conduttanza Termica di ventilazione meccanica riscaldamento
    ''' W/°C  HveVMCC  Conduttanza Termica di ventilazione meccanica raffrescamento
    ''' W/°C  HveNaturaleH  Conduttanza Termica di ventilazione naturale invernale
    ''' W/°C  HveNaturaleC  Conduttanza Termica di ventilazione naturale estivo
    ''' m3/h qvesupH portata supplementare aria esterna in regime invernale non trattata (form.2.41)
    ''' m3/h qvesupC portata supplementare aria esterna in regime estivo trattata (form.2.41)
    '''</remarks>
    Public Function wVentilazione(ByVal xmlzona As Chilkat.Xml, ByVal xmlAmbiente As Chilkat.Xml,
                                  ByRef tHveH As Double, ByRef tHveC As Double,
                                  ByRef HveVMCH As Double, ByRef HveVMCC As Double,
                                  ByRef HveNaturaleH As Double, ByRef HveNaturaleC As Double, ByRef qvesupH As Double, ByRef qvesupC As Double,
                                  noreFunz As Integer) As Boolean

        ' Results are added to the ByRef conductances tHveH, tHveC, HveVMCH, HveVMCC, HveNaturaleH
        ' and HveNaturaleC, not assigned, so the caller must zero them before summing several
        ' rooms. qvesupH and qvesupC are overwritten instead, and only in the mechanical branch.
        Dim volumePar, Qvne, Fvet As Double
        Dim prefDestinazioneUso, prefAmbiente As Integer
        Dim Tidx As Integer
        Dim portataArea, Qve As Double
        Dim QveH, QveC, Ns, coeffH, coeffEe, coeffEf, coeffFcve, ricambi As Double
        Dim Qvei, moltRicambi, Qvesp, Qvee As Double
        Dim Tweight As Double
        Dim QvisH, QvisC As Double
        Dim Qop, Qos, fattoreQvee As Double
        Dim xnInd As Chilkat.Xml

        QveH = 0
        QveC = 0
        QvisH = 0
        QvisC = 0

        '***********************Nuova Gestione <AMBIENTE>
        Dim ventEpersonalizzata As String
        ' Room volume drives every flow below. A zero volume skips the whole computation, which
        ' also keeps the later divisions by volume from running.
        volumePar = LoadNum(XMLValueFromPath(xmlAmbiente, "Dati_Generali|Volume"))

        ' The room's own Ventilazione node is used only when its Ventilazione_Personalizzata value
        ' reads True. When the value is anything else, or the node is not found, the zone's
        ' Ventilazione node supplies all the parameters.
        If XMLPointerToPath(xmlAmbiente, "Ventilazione|Ventilazione_Personalizzata") IsNot Nothing Then
            ventEpersonalizzata = XMLValueFromPath(xmlAmbiente, "Ventilazione|Ventilazione_Personalizzata")
            ' Option Compare Text makes this test, and the other string tests in the module,
            ' case-insensitive, so "true" also selects the room node.
            If ventEpersonalizzata = "True" Then
                xnInd = XMLPointerToPath(xmlAmbiente, "Ventilazione")
            Else
                xnInd = XMLPointerToPath(xmlzona, "Ventilazione")
            End If
        Else
            xnInd = XMLPointerToPath(xmlzona, "Ventilazione")
        End If

        ' The function returns True on every path, including those that add nothing, so callers
        ' cannot use the result to tell whether any value was added.
        wVentilazione = True

        If volumePar <> 0 Then

            If xnInd Is Nothing Then
            Else
                If xnInd.NumChildren <> 0 Then

                    ' Tipo_Ventilazione code: 0 computes nothing, 1 ends in the
                    ' natural-ventilation totals, and values above 1 add a mechanical part; values
                    ' above 2 also allow the two-flow blend.
                    Tidx = LoadNum(XMLValueFromPath(xnInd, "Tipo_Ventilazione|Codice"))

                    If Tidx <> 0 Then

                        Dim renParam As Double
                        ' Origine_Tasso_Ricambio selects how the design flow Qve is found. Code 1
                        ' uses the occupancy tables or a fixed air-change rate, code 2 uses an
                        ' air-change rate times volume, and any other value uses the Qop, Qos and
                        ' Ns stored in the node.
                        renParam = LoadNum(XMLValueFromPath(xnInd, "Origine_Tasso_Ricambio|Codice"))

                        If renParam = 1 Then
                            ' The stored codes are 1-based; subtracting 1 gives the 0-based Case
                            ' labels that calcoloQve_10339 expects.
                            prefDestinazioneUso = LoadNum(XMLValueFromPath(xnInd, "Destinazione_Uso|Codice")) - 1
                            prefAmbiente = -1

                            prefAmbiente = LoadNum(XMLValueFromPath(xnInd, "Ambiente|Codice")) - 1

                            portataArea = LoadNum(XMLValueFromPath(xmlAmbiente, "Dati_Generali|Area"))

                            ' And binds tighter than Or, so this reads (Tidx = 1 And use <= 1) Or
                            ' use = 13. Use code 13 therefore always takes the air-change rate,
                            ' whatever the ventilation type.
                            If Tidx = 1 And prefDestinazioneUso <= 1 Or prefDestinazioneUso = 13 Then
                                ricambi = LoadNum(XMLValueFromPath(xnInd, "Tasso_Ricambio_Aria"))
                                Qve = volumePar * ricambi
                            Else
                                ' A zero dC2 is replaced by 1 so that the table flow below is not
                                ' multiplied away; dC2 is therefore never 0 at that
                                ' multiplication.
                                If DClimatici.dC2 = 0 Then DClimatici.dC2 = 1
                                ' portataArea is reused: it enters as the room floor area and
                                ' comes back as the table flow for the whole room volume.
                                portataArea = calcoloQve_10339(prefDestinazioneUso, prefAmbiente, portataArea, volumePar)
                                ' A zero table flow is not treated as an error. The message is
                                ' recorded and the computation goes on with Qve = 0.
                                If portataArea = 0 Then
                                    cNuovoMessaggio(1, "La zona: '" + xmlzona.GetChildContent("Descrizione") + "' , ambiente: '" + xmlAmbiente.GetAttrValue("id") + "' non prevede dispersioni per ventilazione (probabilmente dato inesistente in UNI 10339: indice di affollamento o portata d'aria).")
                                End If
                                Qve = portataArea * DClimatici.dC2
                            End If
                        ElseIf renParam = 2 Then
                            ricambi = LoadNum(XMLValueFromPath(xnInd, "Tasso_Ricambio_Aria"))
                            Qve = volumePar * ricambi
                        Else
                            portataArea = LoadNum(XMLValueFromPath(xmlAmbiente, "Dati_Generali|Area"))
                            Qop = LoadNum(XMLValueFromPath(xnInd, "Qop")) ' calcolati secondo i metodi della 11300-3
                            Qos = LoadNum(XMLValueFromPath(xnInd, "Qos")) ' calcolati secondo i metodi della 11300-3
                            Ns = LoadNum(XMLValueFromPath(xnInd, "Ns")) ' calcolati secondo i metodi della 11300-3
                            ' Each term is rounded to 2 decimals before summing, and a term whose
                            ' value is not positive is skipped. Example: Qop 11, Ns 0.1, Qos 2,
                            ' area 20, volume 60 gives 11*3.6*0.1*(20/60) = 1.32 plus
                            ' 2*3.6*(20/60) = 2.4, so Qvei 3.72 and Qve = 60*3.72 = 223.2.
                            Qvei = 0
                            If Qop > 0 Then
                                Qvei = System.Math.Round(Qop * 3.6 * Ns * (portataArea / volumePar), 2)
                            End If
                            If Qos > 0 Then
                                Qvei = Qvei + System.Math.Round(Qos * 3.6 * (portataArea / volumePar), 2)
                            End If
                            Qve = volumePar * Qvei

                        End If

                        ' A missing or zero Fvet leaves the flow unchanged, so Qvne equals Qve
                        ' unless a factor is given.
                        Fvet = LoadNum(XMLValueFromPath(xnInd, "Fvet"))
                        If Fvet = 0 Then Fvet = 1

                        Qvne = Qve * Fvet

                        coeffH = 1 ' al netto dei rendimenti
                        ' Dividing the hourly flow by 3600 gives a per-second flow, which is then
                        ' scaled by PaCa to form the conductance added below.
                        QveH = PaCa * coeffH * (Qvne / 3600)
                        'QveH = qve del form.2.44 (w)
                        'ql di cui al form 2.11 in funzione del mese e versa riscald passo per passo

                        Dim ventMeccanica As Chilkat.Xml
                        ventMeccanica = XMLPointerToPath(xnInd, "Ventilazione_Meccanica")

                        ' With night ventilation on, the cooling value blends 0.67 of the day flow
                        ' with 0.33 of 1.5 times the night air-change flow. Example: Qvne 100 and
                        ' Qven 60 give PaCa*(67 + 29.7)/3600 = PaCa*96.7/3600. Otherwise cooling
                        ' reuses the heating value.
                        If XMLValueFromPath(ventMeccanica, "Ventilazione_Notturna|Stato") = "True" Then
                            Dim Qven As Double
                            Qven = LoadNum(XMLValueFromPath(ventMeccanica, "Ventilazione_Notturna|Tasso_Ricambio_Aria")) * volumePar
                            QveC = PaCa * coeffH * Qvne * 0.67 / 3600 ' 2/3 di ore notturne
                            QveC = QveC + PaCa * coeffH * 1.5 * Qven * 0.33 / 3600

                        Else
                            QveC = QveH
                        End If

                        ' Values are rounded to 3 decimals before being added, so a sum over many
                        ' rooms can differ slightly from rounding the total.
                        tHveH = tHveH + System.Math.Round(QveH, 3)
                        tHveC = tHveC + System.Math.Round(QveC, 3)

                        Dim Qvitot As Double
                        Qvitot = 0
                        ' Only mechanical types reach this block; type 1 goes to the Else branch.
                        ' Each room thus adds to either the HveVMC or the HveNaturale pair, never
                        ' both, while tHveH and tHveC receive every room that gets this far.
                        If Tidx > 1 Then
                            Dim Tipoportata As Double
                            Tipoportata = LoadNum(XMLValueFromPath(ventMeccanica, "Tipo_Portata|Codice"))
                            ' Tipo_Portata places the design flow: 1 puts Qve only in QvisC, 2
                            ' only in QvisH, and any other value in both. QvisH and QvisC hold
                            ' flows here and are reused as conductances further down.
                            If Tipoportata = 1 Then
                                QvisH = 0
                                QvisC = Qve
                            ElseIf Tipoportata = 2 Then
                                QvisH = Qve
                                QvisC = 0
                            Else
                                QvisH = Qve
                                QvisC = Qve
                            End If

                            moltRicambi = LoadNum(XMLValueFromPath(ventMeccanica, "Ricambi_50"))
                            coeffEe = LoadNum(XMLValueFromPath(ventMeccanica, "Coefficiente_e"))
                            coeffEf = LoadNum(XMLValueFromPath(ventMeccanica, "Coefficiente_f"))

                            ' Qvesp is volume * Ricambi_50 * Coefficiente_e. It is used directly
                            ' for the hours the system is off and, divided by fattoreQvee, as
                            ' Qvee.
                            Qvesp = volumePar * moltRicambi * coeffEe
                            coeffFcve = LoadNum(XMLValueFromPath(ventMeccanica, "Fcve"))

                            Qvee = 0
                            ' fattoreQvee grows with the squared imbalance between QvisH and QvisC
                            ' relative to volume*Ricambi_50, so equal slots give factor 1 and Qvee
                            ' = Qvesp. Example: volume 100, Ricambi_50 2, e 0.07, f 15, Qve 50 in
                            ' one slot only gives Qvesp 14, ratio 50/200 = 0.25, factor 1 +
                            ' 15/0.07*0.0625 = 14.39, Qvee 0.97. If e or Ricambi_50 is not
                            ' positive, Qvee stays 0.
                            If coeffEe > 0 And moltRicambi > 0 Then
                                fattoreQvee = ((QvisH - QvisC) / (volumePar * moltRicambi)) ^ 2
                                fattoreQvee = 1 + coeffEf / coeffEe * fattoreQvee
                                Qvee = Qvesp / fattoreQvee
                            End If

                            ' Tweight is the share of the day the system runs. In VB the /
                            ' operator divides in floating point, so 12 hours gives 0.5; 24 hours
                            ' gives 1, and then only the running term counts.
                            Tweight = noreFunz / 24
                            Qvei = Qve

                            ' With a type above 2 and a partial day, the off hours use Qvesp plus
                            ' a natural flow from Ricambi_Naturale; otherwise the off hours use
                            ' Qvesp alone. Example in the single-flow formula: Tweight 0.5, Qvesp
                            ' 14, Qvei 50, Fcve 1 and Qvee 0.97 give 14*0.5 + 50.97*0.5 = 32.49. A
                            ' zero Fcve drops Qvei from the running term.
                            If Tidx > 2 And Tweight <> 1 And Tweight <> 0 Then ' doppia portata
                                moltRicambi = LoadNum(XMLValueFromPath(ventMeccanica, "Ricambi_Naturale"))

                                ' Qvne is reused for the natural flow here; its earlier value has
                                ' already been consumed by QveH and QveC.
                                Qvne = volumePar * moltRicambi
                                Qvitot = (Qvne + Qvesp) * (1 - Tweight) + (Qvei * coeffH * coeffFcve + Qvee) * Tweight
                            Else
                                Qvitot = Qvesp * (1 - Tweight) + (Qvei * coeffH * coeffFcve + Qvee) * Tweight
                            End If

                            ' Both conductances take the same blended flow, so the heating and
                            ' cooling mechanical values added here are always equal.
                            QvisH = PaCa * coeffH * (Qvitot / 3600)
                            QvisC = QvisH

                            ' The blended hourly flow is also returned as the supplementary flow,
                            ' and it is assigned rather than added.
                            qvesupH = Qvitot
                            qvesupC = Qvitot
                            HveVMCH = HveVMCH + System.Math.Round(QvisH, 3)
                            HveVMCC = HveVMCC + System.Math.Round(QvisC, 3)
                        Else
                            ' Natural ventilation adds the same rounded values already added to
                            ' tHveH and tHveC.
                            HveNaturaleH = HveNaturaleH + System.Math.Round(QveH, 3)
                            HveNaturaleC = HveNaturaleC + System.Math.Round(QveC, 3)
                        End If
                        wVentilazione = True
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the design outdoor-air flow for a room from a 0-based use code and a 0-based room
    ''' code. Each Case sets one of four modes: ZeroValue, a fixed rate Qopi times volume, a
    ''' QopValue scaled by Ns and area, or a per-area QopArea. Codes with no matching Case leave
    ''' every mode unset, so the result is 0.
    ''' </summary>
    Function calcoloQve_10339(ByVal pDestinazioneUso As Integer, ByVal pTipoAmbiente As Integer, ByVal pArea As Double, ByVal pVolume As Double) As Double

        Dim r As Double
        Dim ZeroValue, FixedRate As Boolean
        Dim QopValue, QopArea, Ns, Qopi As Double

        r = 0

        ZeroValue = False
        FixedRate = False
        QopValue = 0
        QopArea = 0
        Ns = 0
        Qopi = 0

        ' Use code 11, negative codes and codes above 12 fall to Case Else and give 0.
        Select Case (pDestinazioneUso)

            Case 0, 1 ' Residenziale - Residenziale isolato
                Select Case pTipoAmbiente
                    Case 0 ' Soggiorno/tinello/sala
                        Ns = 0.04
                        QopValue = 11
                    Case 1 ' Camera da letto
                        Qopi = 4
                        FixedRate = True
                    Case 2 ' Cucina
                        Ns = 0.6
                        ' Some rooms pass their base value through calcoloQop_10339, which lowers
                        ' it once area*Ns rises above 15.
                        QopValue = calcoloQop_10339(9, Ns, pVolume, pArea)
                    Case 3 ' Bagno/WC/ripostiglio
                        QopValue = 11
                        Ns = 0.1
                    Case 4 ' soffitta/corridoio/vano scale
                        QopValue = 11
                        Ns = 0.05
                    Case 5 ' autorimessa privata
                        QopArea = 16.5
                    Case 6 ' Studio
                        Qopi = 4
                        FixedRate = True
                End Select
            Case 2 ' Residenziale - Collettivo
                Select Case pTipoAmbiente
                    Case 0 ' Sala da gioco/soggiorno/sala da pranzo/
                        QopValue = 11
                        Ns = 0.2
                    Case 1 ' Cucina/servizio
                        Ns = 0.6
                        QopValue = calcoloQop_10339(5.5, Ns, pVolume, pArea)
                    Case 2 ' Camera da letto con armadio a muro
                        ZeroValue = True
                    Case 3 ' Sala lettura 
                        ' ZeroValue is checked first in the final step, so this room returns 0
                        ' even though QopValue is set.
                        QopValue = 10
                        ZeroValue = True
                    Case 4 ' Soffitta/cantina
                        QopValue = 11
                        Ns = 0.05
                    Case 5 ' Autorimessa
                        ZeroValue = True
                End Select

            Case 3 ' Uffici
                Select Case pTipoAmbiente
                    Case 0 ' 'Locali di abitazione ed in generale accessibili al pubblico
                        QopValue = 11
                        Ns = 0.06
                    Case 1 ' uffici
                        QopValue = 11
                        Ns = 0.12
                    Case 2 ' sale conferenze
                        Ns = 0.6
                        QopValue = calcoloQop_10339(10, Ns, pVolume, pArea)
                    Case 3 ' sale lettura
                        QopValue = 7
                        Ns = 0.08
                    Case 4 ' corridoi e scale
                        Qopi = 8
                        FixedRate = True
                End Select

            Case 4 ' Scuole
                Select Case pTipoAmbiente
                    Case 0 ' uffici/aule/
                        QopValue = 11
                        Ns = 0.08
                    Case 1 ' soffitta
                        QopValue = 11
                        Ns = 0.12
                    Case 2 ' cantina
                        QopValue = 11
                        Ns = 0.08
                    Case 3 ' Locali di abitazione ed in generale accessibili al pubblico
                        ZeroValue = True
                    Case 4 ' Locali di abitazione ed in generale accessibili al pubblico
                        QopValue = 8.5
                        Ns = 0.2
                    Case 5 ' Locali di abitazione ed in generale accessibili al pubblico
                        QopValue = 11
                        Ns = 0.2
                    Case 6 ' Biblioteche
                        ZeroValue = True
                    Case 7 ' corridoi e sale di riunione
                        Qopi = 8
                        FixedRate = True
                End Select

            Case 5 ' Cinema - Teatri

                Select Case pTipoAmbiente
                    Case 0 ' 'stalle/fienili
                        ZeroValue = True
                    Case 1 ' preparatori di attori
                        Ns = 1.5
                        QopValue = calcoloQop_10339(5.5, Ns, pVolume, pArea)
                    Case 2 ' preparatori di attori
                        Ns = 1.5
                        QopValue = calcoloQop_10339(12.5, Ns, pVolume, pArea)
                    Case 3 ' ristoranti
                        Ns = 1.5
                        QopValue = calcoloQop_10339(10, Ns, pVolume, pArea)

                    Case 4 ' corridoi e scale
                        Qopi = 8
                        FixedRate = True
                    Case 5 ' cucine
                        Ns = 0.5
                        QopValue = calcoloQop_10339(10, Ns, pVolume, pArea)
                    Case 6 ' Sale da spettacolo con concerti, inaugurazioni, consigli comunali
                        Qopi = 8
                        FixedRate = True

                End Select

            Case 6 ' Ospedali
                Select Case pTipoAmbiente
                    Case 0 ' 'bagni
                        Ns = 0.3
                        QopValue = calcoloQop_10339(6, Ns, pVolume, pArea)
                    Case 1 ' ambulatori
                        Ns = 0.3
                        QopValue = calcoloQop_10339(5.5, Ns, pVolume, pArea)
                    Case 2 ' ripostiglio
                        QopArea = 1.5
                    Case 3 ' camere
                        Ns = 0.8
                        QopValue = calcoloQop_10339(6, Ns, pVolume, pArea)
                    Case 4 ' Sale da spettacolo con concerti, inaugurazioni, consigli comunali
                        Qopi = 8
                        FixedRate = True

                End Select

            Case 7 ' Alberghi
                Select Case pTipoAmbiente
                    Case 0 ' 'stanze albergo
                        Ns = 0.8
                        QopValue = 11
                    Case 1 ' ristoranti
                        Ns = 0.8
                        QopValue = 6
                    Case 2 ' preparatori di attori
                        Ns = 0.6
                        QopValue = 10
                    Case 3 ' cucine
                        Ns = 1
                        QopValue = calcoloQop_10339(16.5, Ns, pVolume, pArea)
                    Case 4 ' autorimessa con ricambi appropriati
                        QopArea = 16.5
                    Case 5 ' corridoi e scale
                        Qopi = 8
                        FixedRate = True

                End Select

            Case 8 ' Palestre
                Select Case pTipoAmbiente
                    Case 0 ' 'stalle/fienili
                        ZeroValue = True
                    Case 1 ' aree gioco b
                        Ns = 0.25
                        QopValue = 6.5
                    Case 2 ' bagni
                        Ns = 0.2
                        QopValue = 14
                    Case 3 ' palestre indoor
                        Ns = 0.1
                        QopValue = 11.5
                    Case 4  ' settori scherma/ginnastica
                        Ns = 0.1
                        QopValue = 9
                    Case 5 ' autorimessa sprovvista di ricambi appropriati
                        Ns = 0.2
                        QopValue = 9
                    Case 6 ' autorimessa con ricambi appropriati
                        Ns = 0.2
                        QopValue = 10
                End Select

            Case 9 ' Biblioteche
                Select Case pTipoAmbiente
                    Case 0 ' 'uffici/aule/
                        QopArea = 2.5
                    Case 1 ' corridoi ascensori
                        Qopi = 8
                        FixedRate = True
                    Case 2 ' protocollo
                        QopArea = 2.5
                End Select

            Case 10 ' Locali commerciali
                Select Case pTipoAmbiente
                    Case 0 ' 'stalle/fienili
                        ZeroValue = True
                    Case 1 ' grandi magazzini
                        Ns = 0.6
                        QopValue = 10
                    Case 2 ' negozio
                        Ns = 0.2
                        QopValue = calcoloQop_10339(16.5, Ns, pVolume, pArea)
                    Case 3 ' esposizione
                        Ns = 1.5
                        QopValue = calcoloQop_10339(6.5, Ns, pVolume, pArea)
                    Case 4, 5 ' corridoi e scale
                        Qopi = 8
                        FixedRate = True
                End Select

            Case 12
                Select Case pTipoAmbiente
                    Case 0 ' studio
                        Ns = 0.4
                        QopValue = 4
                    Case 1 ' corridoio
                        Ns = 0.45
                        QopValue = 5
                    Case 2 ' soggiorno
                        Ns = 0.45
                        QopValue = 6
                    Case 3 ' cucina
                        Ns = 0.45
                        QopValue = 7
                    Case 4 ' bagno
                        Ns = 0.6
                        QopValue = 7
                    Case 5 ' Orinatoi e latrine utenti
                        ZeroValue = True
                    Case 6 ' docce, vani svestizione collettivi con molti utilizzatori
                        Qopi = 8
                        FixedRate = True
                    Case 7 ' locale caldaia
                        QopValue = 6
                        ZeroValue = True
                    Case 8 ' lavanderia/stireria
                        Ns = 0.5
                        QopValue = 7
                    Case 9 ' cantina
                        Ns = 0.3
                        QopValue = 7
                    Case 10 ' soffitta
                        Ns = 0.3
                        QopValue = 6
                End Select
            Case Else
                ZeroValue = True

        End Select

        ' The modes are checked in this order: ZeroValue, then FixedRate, then QopValue, then
        ' QopArea. A room with none of them set returns 0.
        If ZeroValue = True Then
            r = 0
        ElseIf FixedRate = True Then
            ' Fixed-rate rooms ignore area and Ns. Example: Qopi 8 and volume 100 give 800.
            r = Qopi * pVolume
        ElseIf QopValue > 0 Then
            ' The rate is rounded to 2 decimals before being multiplied back by volume. Example:
            ' QopValue 11, Ns 0.12, area 50, volume 150 gives 1.584, rounded to 1.58, so 237
            ' instead of 237.6 m3/h.
            Qopi = System.Math.Round(QopValue * 3.6 * Ns * (pArea / pVolume), 2)
            r = Qopi * pVolume
        ElseIf QopArea > 0 Then
            ' Volume cancels here apart from the rounding. Example: QopArea 16.5, area 20 and
            ' volume 60 give 16.5*3.6*20/60 = 19.8, then 19.8*60 = 1188.
            Qopi = System.Math.Round(QopArea * 3.6 * pArea / pVolume, 2)
            r = Qopi * pVolume
        End If

        Return r

    End Function

    ''' <summary>
    ''' Adjusts a base value pQop by occupancy. coord is volume/area/Ns, so pVolume / coord equals
    ''' area*Ns. Up to 15 the base value is kept, from 45 upward the band limit is returned, and in
    ''' between the value moves linearly from pQop toward the limit over the 30-unit span.
    ''' </summary>
    Private Function calcoloQop_10339(ByVal pQop As Double, ByVal pNs As Double, ByVal pVolume As Double, ByVal pArea As Double) As Double

        Dim coord As Double
        Dim mw As Double
        Dim QopLimite As Double

        coord = pVolume / pArea / pNs

        If pVolume / coord <= 15 Then
            calcoloQop_10339 = pQop
        Else
            If pQop < 7 Then
                QopLimite = 4
            ElseIf pQop >= 7 And pQop < 10 Then
                QopLimite = 5.5
            ElseIf pQop >= 10 And pQop < 12.5 Then
                QopLimite = 7
            Else
                QopLimite = 8.5
            End If

            If pVolume / coord >= 45 Then
                calcoloQop_10339 = QopLimite
                Exit Function
            End If

            ' Example: pQop 9, Ns 0.6 and area 50 give area*Ns = 30 and limit 5.5. The slope is
            ' (5.5 - 9)/30 = -0.1167, so the result is 9 - 0.1167*15 = 7.25.
            mw = (QopLimite - pQop) / 30

            calcoloQop_10339 = pQop + mw * (pVolume / coord - 15)

        End If

    End Function

    ''' <summary>
    ''' Runs the heating and cooling passes for each Zona, then once for the whole input as
    ''' "Impianto". QVemVi and QvemVe are shared across all calls, so the building pass receives the
    ''' zone totals. The Impianto node goes in as the first argument of sistemaVMC_Riscaldamento,
    ''' where it only serves as a fallback source of the recovery record; the zone node, or the
    ''' whole input, is the node searched for "Impianto|Ventilazione".
    ''' </summary>
    Public Sub MainVentilazione(ByVal xmlIn As Chilkat.Xml)

        Dim xn As Chilkat.Xml
        Dim QVemVi(11) As Double
        Dim QvemVe(11) As Double
        Dim guidz, idz As String
        Dim xImpianto As Chilkat.Xml

        xImpianto = XMLPointerToPath(xmlIn, "Impianto")

        xn = XMLPointerToPath(xmlIn, "Zone|Zona")
        Do While xn IsNot Nothing

            guidz = xn.GetAttrValue("guid")
            idz = xn.GetAttrValue("id")
            ' For each zone, heating must run before cooling. The heating pass stores the zone's
            ' ImpiantoAutonomoV flag, which sistemaVMC_Raffrescamento reads and on which
            ' getPortataAria in the building pass relies.
            sistemaVMC_Riscaldamento(xImpianto, xn, "Zona", guidz, QVemVi, Id:=idz)
            sistemaVMC_Raffrescamento(xn, "Zona", guidz, QvemVe)

            xn = xn.NextSibling()
        Loop

        ' Without an Impianto node, the building pass is labelled "Edificio" with an empty guid.
        ' The guid is used only for Zona lookups, so the building pass does not depend on it.
        If xImpianto IsNot Nothing Then
            guidz = xImpianto.GetAttrValue("guid")
            idz = xImpianto.GetAttrValue("id")
        Else
            idz = "Edificio"
            guidz = ""
        End If

        ' The building pass receives the whole input, so its "Impianto|Ventilazione|..." paths
        ' resolve from the root.
        sistemaVMC_Riscaldamento(xImpianto, xmlIn, "Impianto", guidz, QVemVi, Id:=idz)
        sistemaVMC_Raffrescamento(xmlIn, "Impianto", guidz, QvemVe)

    End Sub

    ''' <summary>
    ''' Builds a nested tree of Node elements in xmlDestinazione from the flat list of duct segments
    ''' in xmlSorgente. Each segment names itself in Descrizione and its parent in Riferimento. The
    ''' root is the first segment fed from "(Aria esterna)", and each Node carries id, U1, Lrete,
    ''' QV, btrx and Qex_pm attributes read from its segment.
    ''' </summary>
    Private Sub caricaAlberoDistribuzioneAria(ByVal xmlSorgente As Chilkat.Xml, ByVal xmlDestinazione As Chilkat.Xml)

        Dim xmlSrcBK, xn, xmlDest As Chilkat.Xml
        Dim bFound As Boolean
        Dim Riferimento, guidLocale As String

        ' The copy is taken before pruning: the pruning loop removes entries from xmlSorgente,
        ' while lookups and tree building use the copy.
        xmlSrcBK = New Chilkat.Xml
        xmlSrcBK.LoadXml(xmlSorgente.GetXml())

        xn = xmlSorgente.GetSelf()
        xmlDest = xmlDestinazione

        ' Walks the segments from last to first and drops any whose Riferimento names no
        ' Descrizione in the copy, except segments fed from outside air. A segment without
        ' Riferimento ends the whole method before any Node is built.
        bFound = xn.LastChild2()
        Do While (bFound)

            If XMLPointerToPath(xn, "Riferimento") Is Nothing Then Exit Sub

            Riferimento = XMLValueFromPath(xn, "Riferimento")
            If (Riferimento <> "(Aria esterna)") Then

                If xmlSrcBK.SearchForContent(xmlSrcBK.GetSelf, "Descrizione", Riferimento) Is Nothing Then
                    xn.RemoveFromTree()
                End If

            End If

            bFound = xn.PreviousSibling2

        Loop

        Riferimento = "(Aria esterna)"
        xn = xmlSrcBK.GetSelf()

        ' Only the first segment fed from "(Aria esterna)" becomes the root; Exit Do stops the
        ' search after it.
        bFound = xn.FirstChild2
        Do While (bFound)

            If XMLValueFromPath(xn, "Riferimento") = Riferimento Then

                Dim nodo As Chilkat.Xml
                ' The root becomes the first Node of xmlDestinazione, and later passes hang every
                ' other Node below it.
                nodo = xmlDest.NewChild("Node", Nothing)
                Riferimento = XMLValueFromPath(xn, "Descrizione")
                nodo.AddAttribute("id", Riferimento)
                ' An id attribute with no value marks a segment of the copy as placed; later
                ' passes skip marked segments and then remove them.
                xn.AddAttribute("id", Nothing)
                nodo.AddAttribute("U1", XMLValueFromPath(xn, "Calcolo_Analitico|Trasmittanza_Termica|Valore"))
                nodo.AddAttribute("Lrete", XMLValueFromPath(xn, "Calcolo_Analitico|Lunghezza"))
                nodo.AddAttribute("QV", XMLValueFromPath(xn, "Portata_Effettiva"))
                ' A Ubicazione Ambiente code of 2 takes the segment's own btrx; any other location
                ' stores 1. sistemaVMC_Riscaldamento reads 1 as duct surroundings at outdoor
                ' temperature.
                If LoadNum(xn.FindChild("Calcolo_Analitico|Ubicazione|Ambiente|Codice").Content) = "2" Then
                    nodo.AddAttribute("btrx", xn.FindChild("Calcolo_Analitico|Ubicazione|btrx").Content)
                Else
                    nodo.AddAttribute("btrx", "1")
                End If

                nodo.AddAttribute("Qex_pm", ReplaceComma(perditeDiMassaCondotta(xn)))

                Exit Do

            End If
            bFound = xn.NextSibling2

        Loop

        ' Without a root fed from outside air, nothing is attached and the destination stays
        ' empty, which the callers test through NumChildren.
        If xmlDest.NumChildren > 0 Then

            ' Each pass hangs the segments that reference an already placed Node under the Node
            ' with that id. It then drops placed segments and orphans, and ends when the working
            ' copy has no children or when a pass neither places nor drops a segment (segments
            ' that reference each other in a loop).
            Do

                ' This is the child count at the start of the pass; it is compared at the end to
                ' detect a pass that changed nothing.
                Dim nSegmenti As Integer = xmlSrcBK.NumChildren
                xn = xmlSrcBK.GetSelf()

                bFound = xn.LastChild2
                Do While (bFound)

                    If Not xn.HasAttribute("id") Then

                        ' The parent is found by matching the segment's Riferimento against the id
                        ' of any Node already placed anywhere in the destination, so a segment is
                        ' attached only once its parent is in place.
                        Dim padre As Chilkat.Xml = xmlDest.SearchForAttribute(xmlDest.GetSelf(), "Node", "id", xn.FindChild("Riferimento").Content)
                        If padre IsNot Nothing Then

                            Dim nodo As Chilkat.Xml

                            nodo = padre.NewChild("Node", Nothing)
                            guidLocale = xn.FindChild("Descrizione").Content
                            nodo.AddAttribute("id", guidLocale)
                            xn.AddAttribute("id", Nothing)
                            ' ChilkatPath with a trailing * returns the content of the named
                            ' descendant.
                            nodo.AddAttribute("U1", xn.ChilkatPath("Calcolo_Analitico|Trasmittanza_Termica|Valore|*"))
                            nodo.AddAttribute("Lrete", xn.ChilkatPath("Calcolo_Analitico|Lunghezza|*"))
                            nodo.AddAttribute("QV", xn.ChilkatPath("Portata_Effettiva|*"))
                            If xn.ChilkatPath("Calcolo_Analitico|Ubicazione|Ambiente|Codice|*") = "2" Then
                                nodo.AddAttribute("btrx", xn.ChilkatPath("Calcolo_Analitico|Ubicazione|btrx|*"))
                            Else
                                nodo.AddAttribute("btrx", "1")
                            End If

                            nodo.AddAttribute("Qex_pm", ReplaceComma(perditeDiMassaCondotta(xn)))

                        End If

                    End If

                    bFound = xn.PreviousSibling2
                Loop

                xn = xmlSrcBK.GetSelf()

                bFound = xn.LastChild2
                Do While (bFound)

                    ' The cleanup removes placed segments. It also removes segments whose
                    ' Riferimento matches neither a placed Node nor any remaining Descrizione,
                    ' since they can never be attached.
                    If xn.HasAttribute("id") Then
                        xn.RemoveFromTree()
                    End If

                    If xmlDest.SearchForAttribute(xmlDest.GetSelf(), "Node", "id", xn.FindChild("Riferimento").Content) Is Nothing AndAlso xmlSrcBK.SearchForContent(xmlSrcBK.GetSelf, "Descrizione", xn.FindChild("Riferimento").Content) Is Nothing Then
                        xn.RemoveFromTree()
                    End If

                    bFound = xn.PreviousSibling2
                Loop

                If xmlSrcBK.NumChildren = 0 Or xmlSrcBK.NumChildren = nSegmenti Then Exit Do

            Loop

        End If


    End Sub

    ''' <summary>
    ''' Returns the value stored as Qex_pm: surface times the class coefficient Rm times Pressione
    ''' raised to 0.65, divided by 1000 and rounded to 4 decimals. Example: surface 10, pressure 100
    ''' and class B (Rm 0.009) give 10*0.009*19.95/1000 = 0.0018.
    ''' </summary>
    Private Function perditeDiMassaCondotta(ByVal xmlsrc As Chilkat.Xml) As Double

        Dim Superficie, Pressione, Rm As Double
        Dim response As Double

        Dim classeCondotta As Integer
        Dim chClasse As String
        Dim Tipo_condotta As Integer
        'Tabella 3

        Superficie = LoadNum(xmlsrc.FindChild("Calcolo_Analitico|Superficie").Content) 'S 
        Pressione = LoadNum(xmlsrc.FindChild("Pressione").Content) 'Pressione

        ' A class code of 0 is treated as 1. Chr(&H40 + code) then maps 1 to "A", 2 to "B" and so
        ' on.
        classeCondotta = LoadNum(xmlsrc.FindChild("Classe|Codice").Content)
        If classeCondotta = 0 Then classeCondotta = 1


        chClasse = Chr(&H40 + classeCondotta)

        Tipo_condotta = LoadNum(xmlsrc.FindChild("Tipo_Condotta|Codice").Content)
        ' Tipo_Condotta 3 knows only classes A to C, with C at 0.001; other types go up to D. A
        ' class with no matching Case leaves Rm at 0, and the result is then 0.
        If Tipo_condotta = 3 Then
            Select Case chClasse
                Case "A"
                    Rm = 0.027

                Case "B"
                    Rm = 0.009

                Case "C"
                    Rm = 0.001

            End Select
        Else

            Select Case chClasse
                Case "A"
                    Rm = 0.027

                Case "B"
                    Rm = 0.009

                Case "C"
                    Rm = 0.003

                Case "D"
                    Rm = 0.001

            End Select
        End If

        response = System.Math.Round(Superficie * (Rm * (Pressione ^ 0.65)) * 10 ^ -3, 4)

        perditeDiMassaCondotta = response

    End Function

    ''' <summary>
    ''' Removes every element tagged "A", starting at objNode and its following siblings, and
    ''' recurses into the child list of each element not tagged "A". It clears the done-markers that
    ''' sistemaVMC_Riscaldamento adds to processed Nodes; the tag test is case-insensitive under
    ''' Option Compare Text.
    ''' </summary>
    Private Sub eliminaTAG_A(objNode As Chilkat.Xml)

        Dim x As Chilkat.Xml

        x = objNode

        Do
            If x.Tag = "A" Then
                x.RemoveFromTree()
            Else
                If x.NumChildren > 0 Then
                    eliminaTAG_A(x.FirstChild)
                End If
            End If
            x = x.NextSibling
        Loop While x IsNot Nothing

    End Sub

    ''' <summary>
    ''' Computes the monthly heating ventilation load aRet of the mechanical system for a zone
    ''' (pOggetto "Zona") or for the whole building ("Impianto"). It rebuilds the extraction and
    ''' supply duct trees, carries monthly air temperatures along each duct, applies any heat
    ''' recovery, and stores trees, recovery data and loads in DatiC. qvi is a running total shared
    ''' between calls: zones without the autonomous flag add to it, and the building pass adds its
    ''' own load and publishes the total.
    ''' </summary>
    Sub sistemaVMC_Riscaldamento(ByRef xnI As Chilkat.Xml, ByRef pImpianto As Chilkat.Xml, _
                                 pOggetto As String, _
                                 ByVal guid As String, _
                                 qvi() As Double, Id As String)

        'Si cura la suddivisione in portate nell'ambito dell'edificio
        'Qui ci si cura dei canali e si eliminano i rami corrispondenti
        'a canali rigidi o flessibili.
        'Tramite l'introduzione dell'implicito * si uniscono i rami uguali, eliminando
        'la suddivisione del 3.3

        'Nell'impianto HVAC ogni singola unità (ad esclusione delle canalizzazioni)
        'verrà denominata HVACElement (Impianto/Depumidificatore)
        'pOggetto può essere solo "Impianto" o "Zona"

        Dim xDistribuzione, xn, xCanali As Chilkat.Xml

        '#######################
        Dim xtmp, xT0, xn1 As Chilkat.Xml
        Dim xtmp1 As New Chilkat.Xml
        Dim TinMax(11) As Double
        Dim Tsurduct(11) As Double

        Dim pU1, pLrete, Pqv, pesoQv As Double
        Dim QVIC As Double
        Dim Tin_i(11), TEout_i(11), Tout_i(11), TweightSum As Double
        Dim g As Integer
        Dim Teout_i_weighted(11) As clsMedia
        Dim TweightedN, PqvTotalN As Double

        ' Monthly outdoor temperatures, converted through Decimal before being used as Double.
        For g = 0 To 11
            TEout_i(g) = Convert.ToDouble(CDec(DClimatici.Tmae(g)))
        Next g

        xCanali = New Chilkat.Xml
        xCanali.Clear()

        ' One clsMedia accumulator per month collects the QV-weighted mean of sibling outlet
        ' temperatures.
        Teout_i_weighted(0) = New clsMedia()
        Teout_i_weighted(1) = New clsMedia()
        Teout_i_weighted(2) = New clsMedia()
        Teout_i_weighted(3) = New clsMedia()
        Teout_i_weighted(4) = New clsMedia()
        Teout_i_weighted(5) = New clsMedia()
        Teout_i_weighted(6) = New clsMedia()
        Teout_i_weighted(7) = New clsMedia()
        Teout_i_weighted(8) = New clsMedia()
        Teout_i_weighted(9) = New clsMedia()
        Teout_i_weighted(10) = New clsMedia()
        Teout_i_weighted(11) = New clsMedia()

        '#######################

        If pImpianto IsNot Nothing Then

            ' Under pImpianto, "Impianto|Ventilazione|Distribuzione_Aria" holds the extraction and
            ' supply segment lists; either list may be absent and is then skipped.
            xDistribuzione = XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Distribuzione_Aria|Estrazione")
            Dim xtmpN, xn0, xnUltimoNodo As Chilkat.Xml
            ' The building-level result tree is cleared on every call, zone calls included, so
            ' only what the final building call inserts remains in it.
            DatiC.IVent.xmlv.Clear()

            If xDistribuzione IsNot Nothing Then

                xtmp1.Clear()
                xtmp1.Tag = "Estrazione"

                xtmp = New Chilkat.Xml
                xtmp.LoadXml(xDistribuzione.GetXml())
                ' xtmp is a fresh copy, so the pruning inside caricaAlberoDistribuzioneAria does
                ' not alter the input document.
                caricaAlberoDistribuzioneAria(xtmp, xtmp1)

                If xtmp1.NumChildren > 0 Then

                    'aggiunta attributo interno

                    xn0 = xtmp1.GetSelf()
                    ' SearchAllForContent with "*" steps through every descendant in document
                    ' order. Each Node is flagged Interno "True" when it has no child Node and
                    ' "False" otherwise.
                    xn = xtmp1.SearchAllForContent(xn0, "*")

                    Do While xn IsNot Nothing

                        If xn.Tag = "Node" Then

                            xn.AddAttribute("Interno", If(xn.NumChildrenHavingTag("Node") > 0, "False", "True"))

                        End If

                        xn0 = xn
                        xn = xtmp1.SearchAllForContent(xn0, "*")

                    Loop

                    ' Each round picks the last Node in document order that has no "A" marker. Its
                    ' own descendants follow it in that order, so they are already marked and
                    ' their results are in place. The round processes that Node and its previous
                    ' siblings and writes their combined result on the parent; rounds end when
                    ' every Node is marked.
                    Do

                        xnUltimoNodo = Nothing
                        xn0 = xtmp1.GetSelf()
                        xn = xtmp1.SearchAllForContent(xn0, "*")

                        Do While xn IsNot Nothing

                            If xn.Tag = "Node" Then
                                If xn.FindChild("A") Is Nothing Then
                                    xnUltimoNodo = xn
                                End If
                            End If

                            xn0 = xn
                            xn = xtmp1.SearchAllForContent(xn0, "*")

                        Loop

                        If xnUltimoNodo Is Nothing Then Exit Do

                        For g = 0 To 11

                            Call Teout_i_weighted(g).Clear()

                        Next g

                        PqvTotalN = 0
                        TweightedN = 0
                        xtmpN = xnUltimoNodo.GetSelf()

                        ' The first walk over the group only counts the siblings and totals their
                        ' QV for the weights.
                        Do

                            TweightedN = TweightedN + 1
                            PqvTotalN = PqvTotalN + Val(xtmpN.GetAttrValue("QV"))

                        Loop While xtmpN.PreviousSibling2

                        xtmpN = xnUltimoNodo.GetSelf()

                        Do

                            For g = 0 To 11
                                Tin_i(g) = 20
                            Next g

                            ' End branches start from 20 in every month; inner Nodes use the Tin
                            ' array their children left on them.
                            If xtmpN.GetAttrValue("Interno") = "False" Then

                                xtmp = xtmpN.FindChild("Tin")
                                For g = 0 To 11
                                    Tin_i(g) = Val(xtmp.GetAttributeValue(g))
                                Next g

                            End If

                            ' A btrx other than 1 places the duct surroundings between 20 and the
                            ' outdoor temperature: btrx 0.5 with outdoor 4 gives 20 - 0.5*16 = 12.
                            ' A btrx of 1 uses the outdoor temperature directly.
                            TweightSum = Val(xtmpN.GetAttrValue("btrx"))

                            If TweightSum <> 1 Then

                                For g = 0 To 11
                                    Tsurduct(g) = System.Math.Round(20 - TweightSum * (20 - TEout_i(g)), 2)
                                Next g

                            Else

                                For g = 0 To 11
                                    Tsurduct(g) = TEout_i(g)
                                Next g

                            End If

                            pU1 = Val(xtmpN.GetAttrValue("U1")) 'U1 ha un valore moltiplicativo del prodotto Pul che è annuo
                            pLrete = Val(xtmpN.GetAttrValue("Lrete")) 'Pul si ricava dal prodotto di U1* Lrete
                            Pqv = Val(xtmpN.GetAttrValue("QV"))
                            '###############################
                            Tout_i = Nothing
                            Tout_i = New Double(11) {}
                            ' cTout_i gives the temperature at the end of this duct from its start
                            ' temperature, its surroundings, U1*Lrete and the flow QV.
                            cTout_i(Tin_i, Tsurduct, pU1, pLrete, Pqv, Tout_i)
                            XMLSaveArray12N(xtmpN, "Tin", Tin_i)
                            XMLSaveArray12N(xtmpN, "Tsurduct", Tsurduct)
                            XMLSaveArray12N(xtmpN, "Tout", Tout_i)

                            ' The "A" child marks this Node as done, so the search above skips it
                            ' in later rounds.
                            Call xtmpN.NewChild("A", Nothing)

                            ' With several siblings, each outlet temperature enters the monthly
                            ' mean weighted by its share of the group's QV; for example, QV 100
                            ' and 300 give weights 0.25 and 0.75.
                            If TweightedN > 1 Then

                                pesoQv = Val(xtmpN.GetAttrValue("QV")) / PqvTotalN
                                For g = 0 To 11
                                    Teout_i_weighted(g).addWeighted(Tout_i(g), pesoQv)
                                Next g

                            End If

                        Loop While xtmpN.PreviousSibling2

                        'chiusura e caricamento di Tin ###########
                        xn1 = xtmpN.GetParent
                        ' The parent's Tin is the single sibling's Tout, or the weighted mean
                        ' rounded to 2 decimals; the parent reads this array on its own turn.
                        If TweightedN <= 1 Then
                            XMLSaveArray12N(xn1, "Tin", Tout_i)
                        Else
                            For g = 0 To 11
                                Tout_i(g) = System.Math.Round(Teout_i_weighted(g).weightedMean(), 2)
                            Next g
                            XMLSaveArray12N(xn1, "Tin", Tout_i)

                        End If

                    Loop

                    ' After the walk, all "A" markers are removed before the tree is stored.
                    xn0 = xtmp1.GetSelf()
                    xn = xtmp1.SearchAllForContent(xn0, "*")

                    Do While xn IsNot Nothing

                        If xn.Tag = "A" Then
                            xn.RemoveFromTree()
                        End If

                        xn0 = xn
                        xn = xtmp1.SearchAllForContent(xn0, "*")

                    Loop

                    'rimozione nodo temperatura estrazione interna

                    xn = xtmp1.FirstChild.FindChild("Tin")

                    ' The root Node keeps only its Tout, the temperature arriving at the air unit,
                    ' which the recovery step reads as T_in_ext.
                    If xn IsNot Nothing Then
                        xn.RemoveFromTree()
                    End If

                    eliminaTAG_A(xtmp1)

                    Dim xtmpN1 As Chilkat.Xml
                    xtmpN1 = New Chilkat.Xml
                    xtmpN1.LoadXml(xtmp1.GetXml())

                    'Inserisco qui anche i risultati della VMC
                    If pOggetto = "Zona" Then
                        ' Extraction results go to position 0 of the result tree; the supply tree
                        ' uses 1 and the recovery record 2.
                        DatiC.ZoneT(guid).FabbVent.xmlv.InsertChildTreeBefore(0, xtmpN1)
                    Else

                        DatiC.IVent.xmlv.InsertChildTreeBefore(0, xtmpN1)
                    End If

                    ' xCanali keeps the processed trees for the recovery step below, which reads
                    ' the root of each.
                    xCanali.InsertChildTreeAfter(xCanali.NumChildren, xtmp1)

                End If

            End If


            ' Supply ducts are solved the other way round: starting from the end branches, each
            ' Node's required inlet temperature is found from the outlet temperature it must
            ' deliver.
            xDistribuzione = XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Distribuzione_Aria|Immissione")

            If xDistribuzione IsNot Nothing Then

                xtmp1.Clear()
                xtmp1.Tag = "Immissione"

                xtmp = New Chilkat.Xml
                xtmp.LoadXml(xDistribuzione.GetXml())
                caricaAlberoDistribuzioneAria(xtmp, xtmp1)

                If xtmp1.NumChildren > 0 Then

                    'aggiunta attributo interno

                    xn0 = xtmp1.GetSelf()
                    xn = xtmp1.SearchAllForContent(xn0, "*")

                    Do While xn IsNot Nothing

                        If xn.Tag = "Node" Then

                            xn.AddAttribute("Interno", If(xn.NumChildrenHavingTag("Node") > 0, "False", "True"))

                        End If

                        xn0 = xn
                        xn = xtmp1.SearchAllForContent(xn0, "*")

                    Loop

                    Do

                        xnUltimoNodo = Nothing
                        xn0 = xtmp1.GetSelf()
                        xn = xtmp1.SearchAllForContent(xn0, "*")

                        Do While xn IsNot Nothing

                            If xn.Tag = "Node" Then
                                If xn.FindChild("A") Is Nothing Then
                                    xnUltimoNodo = xn
                                End If
                            End If

                            xn0 = xn
                            xn = xtmp1.SearchAllForContent(xn0, "*")

                        Loop

                        If xnUltimoNodo Is Nothing Then Exit Do

                        PqvTotalN = 0
                        TweightedN = 0
                        xtmpN = xnUltimoNodo.GetSelf()

                        Do

                            TweightedN = TweightedN + 1
                            PqvTotalN = PqvTotalN + Val(xtmpN.GetAttrValue("QV"))

                        Loop While xtmpN.PreviousSibling2

                        xtmpN = xnUltimoNodo.GetSelf()

                        ' TinMax is reallocated for every round, so one group's maximum does not
                        ' carry into the next.
                        TinMax = Nothing
                        TinMax = New Double(11) {}

                        Do

                            For g = 0 To 11
                                Tout_i(g) = 20
                            Next g

                            ' End branches must deliver 20; inner Nodes must deliver the Tout
                            ' their children set on them.
                            If xtmpN.GetAttrValue("Interno") = "False" Then

                                xtmp = xtmpN.FindChild("Tout")
                                For g = 0 To 11
                                    Tout_i(g) = Val(xtmp.GetAttributeValue(g))
                                Next g

                            End If

                            TweightSum = Val(xtmpN.GetAttrValue("btrx"))

                            If TweightSum <> 1 Then

                                For g = 0 To 11
                                    Tsurduct(g) = System.Math.Round(20 - TweightSum * (20 - TEout_i(g)), 2)
                                Next g

                            Else

                                For g = 0 To 11
                                    Tsurduct(g) = TEout_i(g)
                                Next g

                            End If

                            pU1 = Val(xtmpN.GetAttrValue("U1")) 'U1 ha un valore moltiplicativo del prodotto Pul che è annuo
                            pLrete = Val(xtmpN.GetAttrValue("Lrete")) 'Pul si ricava dal prodotto di U1* Lrete
                            Pqv = Val(xtmpN.GetAttrValue("QV"))
                            '###############################

                            Tin_i = Nothing
                            Tin_i = New Double(11) {}
                            ' cTin_i inverts the duct relation and returns the start temperature
                            ' needed to arrive at Tout after the duct losses.
                            cTin_i(Tout_i, Tsurduct, pU1, pLrete, Pqv, Tin_i)
                            XMLSaveArray12N(xtmpN, "Tout", Tout_i)
                            XMLSaveArray12N(xtmpN, "Tsurduct", Tsurduct)
                            XMLSaveArray12N(xtmpN, "Tin", Tin_i)

                            Call xtmpN.NewChild("A", Nothing)

                            ' With several siblings, the parent must deliver the highest required
                            ' inlet temperature of the group in each month; TinMax starts at 0 for
                            ' each round.
                            If TweightedN > 1 Then

                                pesoQv = Val(xtmpN.GetAttrValue("QV")) / PqvTotalN
                                For g = 0 To 11
                                    TinMax(g) = IIf(Tin_i(g) > TinMax(g), Tin_i(g), TinMax(g))
                                Next g

                            End If

                        Loop While xtmpN.PreviousSibling2

                        'chiusura e caricamento di Tin ###########
                        xn1 = xtmpN.GetParent
                        ' A single sibling passes its Tin_i up directly.
                        If TweightedN <= 1 Then
                            XMLSaveArray12N(xn1, "Tout", Tin_i)
                        Else
                            XMLSaveArray12N(xn1, "Tout", TinMax)

                        End If

                    Loop

                    xn0 = xtmp1.GetSelf()
                    xn = xtmp1.SearchAllForContent(xn0, "*")

                    Do While xn IsNot Nothing

                        If xn.Tag = "A" Then
                            xn.RemoveFromTree()
                        End If

                        xn0 = xn
                        xn = xtmp1.SearchAllForContent(xn0, "*")

                    Loop

                    ' Removes the root Node's Tout and keeps its Tin, the temperature required
                    ' where the supply leaves the air unit, which the recovery step reads.
                    xn = xtmp1.FirstChild.FindChild("Tout")
                    If xn IsNot Nothing Then
                        xn.RemoveFromTree()
                    End If

                    eliminaTAG_A(xtmp1)

                    Dim xtmpN1 As Chilkat.Xml
                    xtmpN1 = New Chilkat.Xml
                    xtmpN1.LoadXml(xtmp1.GetXml())

                    'Inserisco qui anche i risultati della VMC
                    If pOggetto = "Zona" Then
                        DatiC.ZoneT(guid).FabbVent.xmlv.InsertChildTreeBefore(1, xtmpN1)
                    Else

                        DatiC.IVent.xmlv.InsertChildTreeBefore(1, xtmpN1)
                    End If


                    xCanali.InsertChildTreeAfter(xCanali.NumChildren, xtmp1)

                End If

            End If

            ' Recovery and load step: Tin_doppioflusso is the temperature the supply must reach,
            ' and Tt_rec_doppioflusso is the temperature after recovery, month by month.
            Dim Tin_doppioflusso(11), Text_doppioflusso(11), Tt_rec_doppioflusso(11) As Double
            Dim Qv_filtrata_rec As Double
            Dim Qv_doppioflusso_ext As Double
            Dim rendimentoDoppioFlusso As Double
            Dim tmpTAria As Boolean

            Dim aRet(11) As Double

            aRet = Nothing
            aRet = New Double(11) {}

            ' Without duct trees, the load comes from the treatment section alone. A flow is taken
            ' and a load computed only if Trattamento_Aria has children; otherwise aRet stays all
            ' zero.
            If xCanali.NumChildren = 0 Then

                tmpTAria = False
                xtmp = XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Trattamento_Aria")
                If Not (xtmp Is Nothing) Then

                    If xtmp.NumChildren > 0 Then
                        tmpTAria = True
                    End If

                End If

                If tmpTAria = True Then

                    If pOggetto = "Zona" Then
                        ' The flow is the zone's QveSup or, for the building, the sum over zones
                        ' not flagged autonomous.
                        Qv_filtrata_rec = getPortataAriaZona(guid)
                    Else
                        Qv_filtrata_rec = getPortataAria()
                    End If


                    ' Without ducts, the supply is taken to need 20 and, without recovery, to
                    ' start from the outdoor temperature.
                    For g = 0 To 11
                        Tin_doppioflusso(g) = 20.0#
                        Tt_rec_doppioflusso(g) = TEout_i(g)
                    Next g
                    xtmp = XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Trattamento_Aria|Recuperatore")
                    If Not (xtmp Is Nothing) Then

                        If xtmp.FindChild("Presente").Content = "True" Then

                            '###########################################################

                            rendimentoDoppioFlusso = getRendimentoEffettivoRecuperatore(xtmp, Qv_filtrata_rec)

                            If rendimentoDoppioFlusso > 0 Then

                                For g = 0 To 11
                                    ' Recovery raises the starting temperature by efficiency times
                                    ' the gap to 20: efficiency 0.7 and outdoor 5 give 5 + 0.7*15
                                    ' = 15.5, leaving a gap of 4.5.
                                    Tt_rec_doppioflusso(g) = System.Math.Round(TEout_i(g) + rendimentoDoppioFlusso * (Tin_doppioflusso(g) - TEout_i(g)), 4)
                                Next g

                            End If

                        End If

                    End If

                    For g = 0 To 11

                        If fGiorniFunzionamentoMeseRiscaldamento(g) > 0 Then
                            ' Monthly load is PaCa * flow * temperature gap * operating hours
                            ' (days*24) / 3600, rounded to whole units; months with no heating
                            ' days give 0.
                            QVIC = System.Math.Round(PaCa * Qv_filtrata_rec * (Tin_doppioflusso(g) - Tt_rec_doppioflusso(g)) * (fGiorniFunzionamentoMeseRiscaldamento(g) * 24) / 3600, 0)
                        Else
                            QVIC = 0
                        End If

                        aRet(g) = QVIC

                    Next g

                End If
                ' The monthly loads are also kept on xCanali, which exists only inside this call.
                XMLSaveArray12N(xCanali, "Qve_vmc", aRet)


            Else

                For g = 0 To 11
                    Tt_rec_doppioflusso(g) = TEout_i(g)
                Next g

                If Not xCanali.FindChild("Immissione") Is Nothing Then

                    ' The supply flow is the QV of the supply tree's root Node.
                    Qv_filtrata_rec = LoadNum(xCanali.FindChild("Immissione").FirstChild.GetAttrValue("QV"))


                    ' The recovery record is looked up under the searched node first, then under
                    ' xnI, the Impianto node passed in by MainVentilazione.
                    xtmp = XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Trattamento_Aria|Recuperatore")

                    If xtmp Is Nothing Then
                        xtmp = XMLPointerToPath(xnI, "Ventilazione|Trattamento_Aria|Recuperatore")
                    End If

                    If Not (xtmp Is Nothing) Then

                        If xtmp.FindChild("Presente").Content = "True" Then

                            '###########################################################
                            If Not xCanali.FindChild("Estrazione") Is Nothing Then
                                ' Recovery needs both trees. Its efficiency is evaluated at the
                                ' larger of the supply and extract flows, and
                                ' getRendimentoEffettivoRecuperatore lowers it whenever that value
                                ' differs from the nominal flow.
                                Qv_doppioflusso_ext = LoadNum(xCanali.FindChild("Estrazione").FirstChild.GetAttrValue("QV"))
                                rendimentoDoppioFlusso = getRendimentoEffettivoRecuperatore(xtmp, fMax(Qv_filtrata_rec, Qv_doppioflusso_ext))

                                xtmp1.Clear()
                                xtmp1.Tag = "Recuperatore"



                                If rendimentoDoppioFlusso > 0 Then

                                    xn = xCanali.FindChild("Estrazione").FirstChild
                                    xT0 = xn.FindChild("Tout")
                                    ' The air reaching the recovery unit is at the extraction
                                    ' root's Tout. The recovered temperature lies between outdoor
                                    ' and that value, in proportion to the efficiency.
                                    XMLLoadArrayByAttributes(Text_doppioflusso, xT0)

                                    For g = 0 To 11
                                        Tt_rec_doppioflusso(g) = System.Math.Round(TEout_i(g) + rendimentoDoppioFlusso * (Text_doppioflusso(g) - TEout_i(g)), 4)
                                    Next g

                                End If

                                ' The recovery record is written whether or not the efficiency is
                                ' positive; with zero efficiency the recovered temperature stays
                                ' at outdoor.
                                xtmp1.NewChild("Portata_Nominale", xtmp.FindChild("Portata_Nominale").Content)
                                xtmp1.NewChild("Portata_Effettiva", ReplaceComma(fMax(Qv_filtrata_rec, Qv_doppioflusso_ext)))
                                xtmp1.NewChild("Rendimento", ReplaceComma(rendimentoDoppioFlusso))
                                XMLSaveArray12N(xtmp1, "T_in_ext", Text_doppioflusso)
                                XMLSaveArray12N(xtmp1, "T_out_re", Tt_rec_doppioflusso)

                                Dim xtmpN1 As Chilkat.Xml
                                xtmpN1 = New Chilkat.Xml
                                xtmpN1.LoadXml(xtmp1.GetXml())

                                If pOggetto = "Zona" Then
                                    DatiC.ZoneT(guid).FabbVent.xmlv.InsertChildTreeBefore(2, xtmpN1)
                                Else
                                    DatiC.IVent.xmlv.InsertChildTreeBefore(2, xtmpN1)
                                End If

                                xCanali.InsertChildTreeAfter(xCanali.NumChildren, xtmp1)

                            End If
                        End If
                    End If

                    xn = xCanali.FindChild("Immissione").FirstChild
                    xn1 = xn.FindChild("Tin")
                    ' The temperature to reach is the supply root's Tin, the value the supply tree
                    ' needs at the air unit.
                    XMLLoadArrayByAttributes(Tin_doppioflusso, xn1)

                End If


                ' Same monthly formula as the no-duct case. Without a supply tree the flow stays
                ' 0, and so does every month.
                For g = 0 To 11

                    If fGiorniFunzionamentoMeseRiscaldamento(g) > 0 Then
                        QVIC = System.Math.Round(PaCa * Qv_filtrata_rec * (Tin_doppioflusso(g) - Tt_rec_doppioflusso(g)) * (fGiorniFunzionamentoMeseRiscaldamento(g) * 24) / 3600, 0)
                    Else
                        QVIC = 0
                    End If

                    aRet(g) = QVIC

                Next g

            End If

            '########################


            If pOggetto = "Impianto" Then
                ' Canali is the negation of tmpTAria, so it is False only when the no-duct branch
                ' found a treatment section.
                DatiC.IVent.Canali = (Not tmpTAria)
                DatiC.IVent.ImpiantoAutonomo = IIf(XMLValueFromPath(pImpianto, "Dati_Generali|Servizi_Inclusi|Ventilazione|Impianto_Autonomo") = "True", "True", "False")

                ' qvi already holds the loads added by the non-autonomous zone passes. The
                ' building load is added and the total published as QveH_vmc, while IRisc.Qve_vmc
                ' receives only the building's own load.
                For g = 0 To 11
                    qvi(g) = qvi(g) + aRet(g)
                Next g

                For g = 0 To 11
                    DatiC.IVent.QveH_vmc(g) = qvi(g)
                Next g

                ' PortataImmissione receives the summed QveSup of non-autonomous zones,
                ' independent of the duct trees.
                Qv_filtrata_rec = getPortataAria()
                DatiC.IRisc.PortataImmissione = Qv_filtrata_rec

                For g = 0 To 11
                    DatiC.IRisc.Qve_vmc(g) = aRet(g)
                Next g

            Else

                For g = 0 To 11
                    DatiC.ZoneT(guid).FabbRisc.Qve_vmc(g) = aRet(g)
                Next g

                Dim ImpiantoAutonomoVentilazione As Boolean
                Dim nd As Chilkat.Xml

                ImpiantoAutonomoVentilazione = False

                ' The autonomous flag is read from the zone node. An autonomous zone keeps its
                ' load in FabbRisc but does not add it to the shared total.
                nd = XMLPointerToPath(pImpianto, "Dati_Generali|Servizi_Inclusi|Ventilazione|Impianto_Autonomo")
                If nd IsNot Nothing Then
                    If nd.Content = "True" Then
                        ImpiantoAutonomoVentilazione = True
                    End If
                End If

                If (Not ImpiantoAutonomoVentilazione) Then

                    For g = 0 To 11
                        qvi(g) = qvi(g) + aRet(g)
                    Next g

                End If

                ' The flag is stored on the zone, where getPortataAria and
                ' sistemaVMC_Raffrescamento read it.
                DatiC.ZoneT(guid).FabbRisc.ImpiantoAutonomoV = IIf(ImpiantoAutonomoVentilazione, "True", "False")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Exponential duct relation per month: Tout = Tin*e^k + Tsur*(1 - e^k), with k =
    ''' -U1*Lrete/(0.34*qv). Tout thus lies between Tin and the surroundings, moving toward them as
    ''' U1*Lrete grows or the flow falls. Example: U1 0.5, Lrete 10, qv 100, Tin 20 and Tsur 5 give
    ''' k -0.147, e^k 0.863 and Tout 17.95. aTout is ByVal, but arrays are references, so filling
    ''' its elements reaches the caller's array.
    ''' </summary>
    Private Sub cTout_i(aTin() As Double, aTsurduct() As Double, pU1 As Double, pLrete As Double, ByVal pqv As Double, ByVal aTout() As Double)

        Dim i As Integer, piVn As Double

        piVn = -(pU1 * pLrete / (0.34 * pqv))

        For i = 0 To 11

            aTout(i) = System.Math.Round(aTin(i) * 2.71828182845905 ^ piVn + _
                                    aTsurduct(i) * (1 - 2.71828182845905 ^ piVn), 2)

        Next i

    End Sub

    ''' <summary>
    ''' Solves the same relation for the start temperature: Tin = (Tout - Tsur*(1 - e^k))/e^k. With
    ''' the numbers used for cTout_i, a required Tout of 20 needs Tin 22.38. Results reach the
    ''' caller's array as in cTout_i.
    ''' </summary>
    Private Sub cTin_i(aTout() As Double, aTsurduct() As Double, pU1 As Double, pLrete As Double, ByVal pqv As Double, ByVal aTin() As Double)

        Dim i As Integer, piVn As Double

        piVn = -(pU1 * pLrete / (0.34 * pqv))

        For i = 0 To 11

            aTin(i) = System.Math.Round((aTout(i) - aTsurduct(i) * (1 - 2.71828182845905 ^ piVn)) / 2.71828182845905 ^ piVn, 2)

        Next i

    End Sub

    ''' <summary>
    ''' Returns the zone's QveSup from ScambiH, so the zone's exchange data must already be filled
    ''' in DatiC.ZoneT.
    ''' </summary>
    Function getPortataAriaZona(guid As String) As Double

        getPortataAriaZona = DatiC.ZoneT(guid).ScambiH.QveSup

    End Function

    ''' <summary>
    ''' Sums QveSup over all zones whose ImpiantoAutonomoV flag is not set. The zone passes of
    ''' sistemaVMC_Riscaldamento write that flag, so they must run first.
    ''' </summary>
    Private Function getPortataAria() As Double

        Dim ind As Double
        ind = 0

        For Each objPair As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            If Not objPair.Value.FabbRisc.ImpiantoAutonomoV Then
                ind = ind + objPair.Value.ScambiH.QveSup
            End If
        Next

        getPortataAria = ind

    End Function

    ''' <summary>
    ''' Returns the rated Rendimento_Recuperatore, reduced by 0.1 and floored at 0 when the flow
    ''' differs from Portata_Nominale; the comparison is exact. Example: 0.75 at a non-nominal flow
    ''' gives 0.65, and 0.05 gives 0. A rated value of 0 or less is returned unchanged.
    ''' </summary>
    Function getRendimentoEffettivoRecuperatore(ByRef xRecordRecuperatore As Chilkat.Xml, dPortataTotale As Double) As Double

        Dim rendimentoEffettivo As Double
        Dim portataNom As Double

        rendimentoEffettivo = LoadNum(xRecordRecuperatore.FindChild("Rendimento_Recuperatore").Content)

        If rendimentoEffettivo > 0 Then
            portataNom = LoadNum(xRecordRecuperatore.FindChild("Portata_Nominale").Content)

            If dPortataTotale <> portataNom Then

                ' la portata totale è diversa da quella nominale del recuperatore

                rendimentoEffettivo = rendimentoEffettivo - 0.1
                If rendimentoEffettivo < 0 Then rendimentoEffettivo = 0
            End If
        End If

        getRendimentoEffettivoRecuperatore = rendimentoEffettivo

    End Function

    ''' <summary>
    ''' Computes monthly cooling figures for a zone or the building from outdoor Pve and Tmae and
    ''' the flow given by getPortataAriaZona or getPortataAria. It writes four monthly arrays into
    ''' the zone's FabbVent or into DatiC.IVent; with no positive flow, every array stays zero.
    ''' </summary>
    Sub sistemaVMC_Raffrescamento(ByRef pImpianto As Chilkat.Xml, _
                                  pOggetto As String, _
                                  ByVal guid As String, _
                                  Qtot() As Double)

        'Si cura la suddivisione in portate nell'ambito dell'edificio
        'Qui ci si cura dei canali e si eliminano i rami corrispondenti
        'a canali rigidi o flessibili.
        'Tramite l'introduzione dell'implicito * si uniscono i rami uguali, eliminando
        'la suddivisione del 3.3

        'Nell'impianto HVAC ogni singola unità (ad esclusione delle canalizzazioni)
        'verrà denominata HVACElement (Impianto/Depumidificatore)

        Dim pIma_i(11) As Double
        Dim pEnt_i As Double, psub As Double
        Dim i As Integer
        Dim pDeltaE As Double
        Dim TEout_i(11) As Double
        Dim pImaSpec_i(11) As Double, pEntalpiaSpec_i(11) As Double, pFR_i(11) As Double, pFabbR_i(11) As Double
        Dim GiornoLavMin_i As Double
        Dim xn As Chilkat.Xml
        Dim portataArea As Double
        Dim QsottoV_i As Double

        ' Monthly outdoor Pve and Tmae; Tmae is passed through Decimal, as in the heating pass.
        For i = 0 To 11
            pIma_i(i) = DClimatici.Pve(i)
            TEout_i(i) = Convert.ToDouble(CDec(DClimatici.Tmae(i)))
        Next i

        xn = New Chilkat.Xml
        xn.Clear()
        pFabbR_i = Nothing
        pFabbR_i = New Double(11) {}

        If pOggetto = "Impianto" Then

            portataArea = getPortataAria()

        Else

            portataArea = getPortataAriaZona(guid)


        End If

        pImaSpec_i = Nothing
        pEntalpiaSpec_i = Nothing
        pFR_i = Nothing

        pImaSpec_i = New Double(11) {}
        pEntalpiaSpec_i = New Double(11) {}
        pFR_i = New Double(11) {}


        If portataArea > 0 Then

            pDeltaE = Psat(26) * 0.5

            GiornoLavMin_i = pDeltaE / (101325 - pDeltaE)
            For i = 0 To 11
                ' pEnt_i, psub and QsottoV_i are chained per month, and only a positive QsottoV_i
                ' produces a load. Example: Pve 1500 and Tmae 25 give pEnt 9.35, psub 48.95 and
                ' QsottoV 8.11.
                pEnt_i = 622 * (pIma_i(i) / (101325 - pIma_i(i)))
                psub = 1.007 * TEout_i(i) - 0.026 + pEnt_i * (2.501 + 0.00184 * TEout_i(i))
                QsottoV_i = 1.3615 * psub - 58.54

                If QsottoV_i > 0 Then

                    ' Cooling operating days are looked up with index i + 1. The load is QsottoV
                    ' times operating hours times flow*1.293/3.6, rounded to whole units.
                    pFabbR_i(i) = System.Math.Round(QsottoV_i * (fGiorniFunzionamentoMeseRaffrescamento(i + 1) * 24) * (portataArea * 1.293) / 3.6, 0)

                End If

                pImaSpec_i(i) = System.Math.Round(pEnt_i, 4)
                pEntalpiaSpec_i(i) = System.Math.Round(psub, 4)

                If QsottoV_i > 0 Then
                    pFR_i(i) = System.Math.Round(QsottoV_i, 4)
                End If

            Next i
        End If

        If pOggetto = "Zona" Then


            For i = 0 To 11

                ' Zone results go into the zone's FabbVent; the building pass writes the same four
                ' arrays into DatiC.IVent.
                DatiC.ZoneT(guid).FabbVent.UmiditasSpec(i) = pImaSpec_i(i)
                DatiC.ZoneT(guid).FabbVent.EntalpiaAExt(i) = pEntalpiaSpec_i(i)
                DatiC.ZoneT(guid).FabbVent.FabbSpecificoOrario(i) = pFR_i(i)
                DatiC.ZoneT(guid).FabbVent.QveC_vmc(i) = pFabbR_i(i)

            Next

            ' Only zones flagged ImpiantoAutonomoV add their cooling load to Qtot.
            If DatiC.ZoneT(guid).FabbRisc.ImpiantoAutonomoV Then

                For i = 0 To 11
                    Qtot(i) = Qtot(i) + pFabbR_i(i)
                Next

            End If

        Else

            For i = 0 To 11

                DatiC.IVent.UmiditasSpec(i) = pImaSpec_i(i)
                DatiC.IVent.EntalpiaAExt(i) = pEntalpiaSpec_i(i)
                DatiC.IVent.FabbSpecificoOrario(i) = pFR_i(i)
                DatiC.IVent.QveC_vmc(i) = pFabbR_i(i)

            Next

        End If

    End Sub

    ''' <summary>
    ''' Runs mainCalcoloFabbisognoVentilazione for every Zona and then for the whole input, sharing
    ''' Evi so that the building call stores the sum of all zone values plus its own. erif selects
    ''' the flow-based method (True) or the power-based method (False) for every call.
    ''' </summary>
    Sub MainFabbisognoVentilazione(ByVal xmlIn As Chilkat.Xml, erif As Boolean)

        'Qui distinguiamo il caso dell'erogatore autonomo per ogni zona
        'dal caso dell'erogatore
        Dim xn As Chilkat.Xml
        Dim Evi(11) As Double

        Dim sguid As String

        xn = XMLPointerToPath(xmlIn, "Zone|Zona")
        While xn IsNot Nothing

            sguid = xn.GetAttrValue("guid")
            Call mainCalcoloFabbisognoVentilazione(xn, "Zona", sguid, erif, Evi)

            xn = xn.NextSibling()

        End While

        ' sguid is used only for Zona lookups, so the building call does not depend on its value.
        xn = XMLPointerToPath(xmlIn, "Impianto")
        If xn IsNot Nothing Then
            sguid = xn.GetAttrValue("guid")
        End If
        Call mainCalcoloFabbisognoVentilazione(xmlIn, "Impianto", sguid, erif, Evi)

    End Sub

    ''' <summary>
    ''' Fills monthly values evis for one zone or the building and adds them to the shared evi. With
    ''' erif True, evis = total effective flow of powered subsystems * Ev * GGMese * 24, with Ev
    ''' taken from Distribuzione_Aria or, when that is 0, from Trattamento_Aria. With erif False,
    ''' evis = total subsystem power * GGMese * 24, rounded. Returns True once the results are
    ''' stored.
    ''' </summary>
    Public Function mainCalcoloFabbisognoVentilazione(ByRef pImpianto As Chilkat.Xml, _
                                pOggetto As String, ByVal guid As String, erif As Boolean, ByRef evi() As Double) As Boolean

        Dim xN1 As Chilkat.Xml
        Dim coeffUI As New clsMedia

        Dim i As Integer
        Dim peso As Double
        Dim evis(11) As Double
        Dim Rv_EV As Single
        Dim pwist, pwisi, Ptmp As Double

        mainCalcoloFabbisognoVentilazione = False

        If erif Then

            ' The flow-based method needs a Distribuzione_Aria node; without it, evis stays zero
            ' and a zone's EV is stored as 0.
            If XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Distribuzione_Aria") IsNot Nothing Then
                Dim nd1 As Chilkat.Xml
                nd1 = XMLPointerToPath(pImpianto, "Impianto|Ventilazione")
                If nd1 IsNot Nothing Then xN1 = XMLPointerToPath(nd1, "Distribuzione_Aria")
                If xN1 IsNot Nothing Then
                    Rv_EV = LoadNum(xN1.GetAttrValue("Ev"))
                End If

                If Rv_EV = 0 Then

                    xN1 = XMLPointerToPath(nd1, "Trattamento_Aria")
                    If xN1 IsNot Nothing Then
                        Rv_EV = LoadNum(xN1.GetAttrValue("Ev"))
                    End If

                End If

                pwisi = 0
                pwist = 0

                xN1 = XMLPointerToPath(nd1, "Distribuzione_Aria|Immissione|Sottosistema")

                pwist = 0
                Do While xN1 IsNot Nothing
                    ' Only subsystems with positive power contribute their Portata_Effettiva;
                    ' supply and extract flows are summed separately and then added.
                    If CSng(LoadNum(xN1.FindChild("Fabbisogni_Elettrici|Potenza").Content)) > 0 Then
                        pwist = pwist + LoadNum(xN1.FindChild("Portata_Effettiva").Content)
                    End If
                    xN1 = xN1.NextSibling
                Loop

                xN1 = XMLPointerToPath(nd1, "Distribuzione_Aria|Estrazione|Sottosistema")

                Do While xN1 IsNot Nothing
                    If CSng(LoadNum(xN1.FindChild("Fabbisogni_Elettrici|Potenza").Content)) > 0 Then
                        pwisi = pwisi + LoadNum(xN1.FindChild("Portata_Effettiva").Content)
                    End If
                    xN1 = xN1.NextSibling
                Loop

                peso = pwisi + pwist

                Dim WR As Double

                'Architetture ventilazione.

                'Ingresso ed uscita unica fanno riferimento ad un unico sottosistema.
                'Ingresso ed uscita divisi fanno riferimento a due sottosistemi distinti
                WR = 0

                For i = 0 To 11
                    ' Example: flows 300 and 280, Ev 0.0003 and GGMese 31 give 580*0.0003*31*24 =
                    ' 129.46, not rounded.
                    evis(i) = peso * Rv_EV * GGMese(i) * 24
                    WR = WR + evis(i)
                    evi(i) = evi(i) + evis(i)
                Next i

            Else
                'senza architettura o elementi di ventilazione forzata non ci sono fabbisogni
                'Si uscita senza segnalazione di errori.
            End If

            'uscita RV e fabbisogni afferenti
        Else

            Ptmp = 0
            xN1 = XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Distribuzione_Aria|Estrazione|Sottosistema")

            Do While xN1 IsNot Nothing
                ' Every subsystem's power is summed here, whatever its sign.
                Ptmp = Ptmp + LoadNum(xN1.FindChild("Fabbisogni_Elettrici|Potenza").Content)
                xN1 = xN1.NextSibling
            Loop

            xN1 = XMLPointerToPath(pImpianto, "Impianto|Ventilazione|Distribuzione_Aria|Immissione|Sottosistema")

            Do While xN1 IsNot Nothing
                Ptmp = Ptmp + LoadNum(xN1.FindChild("Fabbisogni_Elettrici|Potenza").Content)
                xN1 = xN1.NextSibling
            Loop

            evis = Nothing
            evis = New Double(11) {}

            peso = 1

            ' peso is fixed at 1, so the test only requires a positive total power. Example: power
            ' 0.15 and 31 days give round(0.15*31*24) = 112.
            If peso > 0 And Ptmp > 0 Then

                For i = 0 To 11

                    evis(i) = System.Math.Round(Ptmp * peso * GGMese(i) * 24, 0)
                    evi(i) = evi(i) + evis(i)

                Next i

            End If
        End If

        ' A zone stores its own evis; the building stores the accumulated evi, which by then also
        ' holds every zone's values.
        If pOggetto = "Zona" Then
            DatiC.ZoneT(guid).FabbVent.Guid = guid
            If erif Then DatiC.ZoneT(guid).FabbVent.EV = Rv_EV
            For i = 0 To 11
                DatiC.ZoneT(guid).FabbVent.EVi(i) = evis(i)
            Next i

        Else

            For i = 0 To 11
                DatiC.IVent.EVi(i) = evi(i)
            Next

        End If

        mainCalcoloFabbisognoVentilazione = True

    End Function


End Module
