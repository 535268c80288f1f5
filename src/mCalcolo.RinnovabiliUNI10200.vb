' Builds two results for the renewable energy and UNI10200 parts of the calculation.
' verificaCoperturaQuotaRinnovabile looks up the renewable-coverage thresholds in the shared
' requirements table and raises them for historic-centre or public buildings. It then compares
' them with the primary-energy figures already computed for one zone (DatiC.ZoneT) or for the
' plant (DatiC.IFer), storing each value, limit and pass/fail text. OutputUNI10200 walks the
' plant's generation subsystems and appends a UNI10200 subtree to the shared xmlOUT document,
' listing generators, energy carriers and services. It takes its energy figures from the
' Fabbisogno_Termico nodes, so it must run after those nodes are filled. Option Compare Text makes
' every string comparison below case-insensitive, including the "True" flag checks and the
' description matches.
Option Compare Text

Imports c1.WPF.FlexGrid
Imports Chilkat
Imports System.Windows
Imports System.Windows.Controls

Partial Module mCalcolo

#Region "Variabili"

#End Region

#Region "Verifica copertura rinnovabile"

    ''' <summary>
    ''' Fills the Fer record of the chosen section from its EPcalc results, then grades two checks:
    ''' DHW renewable share QRW against qrACS, and the total renewable share against qrTOT.
    ''' xmlImpiantoIn is not read here.
    ''' </summary>
    Public Sub verificaCoperturaQuotaRinnovabile(ByVal xProgetto As Xml,
                                                 ByVal xmlImpiantoIn As Xml, ByVal guidz As String, ByVal sezione As String)

        Dim quotaRinnovabile As Integer
        Dim qrACS As Double = 0
        Dim qrTOT As Double = 0
        Dim QRW As Double

        Dim xProcedura As Xml
        Dim EdificioCentroStorico As Double = 0
        Dim EdificioPubblico As Double = 0

        Dim xScaglione As Xml

        Dim Qht As Double
        Dim Qw As Double
        Dim Qc As Double
        Dim Qhren As Double

        ' Starts from the Procedura whose id_proc is 0. If that node carries id_base, it is
        ' swapped for the procedure with that id, so thresholds and building bonuses come from the
        ' base entry. If either lookup finds nothing, both thresholds stay 0.
        xProcedura = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|FER").SearchForAttribute(Nothing, "Procedura", "id_proc", 0)

        If Not (xProcedura Is Nothing) Then
            If xProcedura.HasAttribute("id_base") Then
                xProcedura = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|FER").SearchForAttribute(Nothing, "Procedura", "id_proc", xProcedura.GetAttrValue("id_base"))
            End If

            If Not (xProcedura Is Nothing) Then
                ' The project's chosen renewable band code selects which Scaglione supplies the
                ' DHW and global coverage percentages.
                quotaRinnovabile = LoadNum(XMLValueFromPath(xProgetto, "Dati_Generali|Quota_Rinnovabile|Codice"))
                xScaglione = xProcedura.FindChild("Scaglioni|Scaglione")
                While Not (xScaglione Is Nothing)

                    ' The first band whose Codice matches wins. If no band matches, qrACS and
                    ' qrTOT keep their initial 0.
                    If LoadNum(XMLValueFromPath(xScaglione, "Codice")) = quotaRinnovabile Then
                        qrACS = LoadNum(XMLValueFromPath(xScaglione, "Copertura_ACS"))
                        qrTOT = LoadNum(XMLValueFromPath(xScaglione, "Copertura_Globale"))
                        Exit While
                    End If

                    xScaglione = xScaglione.NextSibling
                End While

                ' The percentage bonuses are read from the procedure whether or not the project
                ' flags apply. They are used only when the matching project flag is "True" and the
                ' bonus is non-zero.
                EdificioCentroStorico = LoadNum(XMLValueFromPath(xProcedura, "Edificio_Centro_Storico"))
                EdificioPubblico = LoadNum(XMLValueFromPath(xProcedura, "Edificio_Pubblico"))

                If XMLValueFromPath(xProgetto, "Dati_Generali|Edificio_Centro_Storico") = "True" Then
                    If Not (EdificioCentroStorico = 0) Then
                        ' Each bonus raises the threshold by a percentage of its current value.
                        ' Example: qrACS 50 with a bonus of 10 becomes 55. If the public-building
                        ' bonus of 10 also applies, it compounds to 60.5, because the second step
                        ' works on the already raised value.
                        qrACS = qrACS + ((qrACS * EdificioCentroStorico) / 100)
                        qrTOT = qrTOT + ((qrTOT * EdificioCentroStorico) / 100)
                    End If
                End If

                If XMLValueFromPath(xProgetto, "Dati_Generali|Edificio_Pubblico") = "True" Then
                    If Not (EdificioPubblico = 0) Then
                        qrACS = qrACS + ((qrACS * EdificioPubblico) / 100)
                        qrTOT = qrTOT + ((qrTOT * EdificioPubblico) / 100)
                    End If

                End If

                ' Rounds the thresholds to 4 decimals before they are stored and compared.
                ' Math.Round on Double rounds midpoints to even.
                qrACS = Math.Round(qrACS, 4)
                qrTOT = Math.Round(qrTOT, 4)

            End If
        End If


        Dim numeratore, denominatore As Double
        Dim qrt As Double
        ' The literal "Zona" selects the per-zone record keyed by guidz. Any other value, matched
        ' case-insensitively, writes the plant-level DatiC.IFer/IEPcalc record, and guidz is then
        ' ignored.
        If sezione = "Zona" Then

            ' Copies renewable and total primary energy for heating, DHW and cooling into Fer. The
            ' ratio below reads these copies rather than EPcalc directly.
            DatiC.ZoneT(guidz).Fer.Qphren = DatiC.ZoneT(guidz).EPcalc.fRiscaldamento.QPren
            DatiC.ZoneT(guidz).Fer.Qphtot = DatiC.ZoneT(guidz).EPcalc.fRiscaldamento.QPtot
            DatiC.ZoneT(guidz).Fer.Qpwren = DatiC.ZoneT(guidz).EPcalc.fACS.QPren
            DatiC.ZoneT(guidz).Fer.Qpwtot = DatiC.ZoneT(guidz).EPcalc.fACS.QPtot
            DatiC.ZoneT(guidz).Fer.Qpcren = DatiC.ZoneT(guidz).EPcalc.fRaffrescamento.QPren
            DatiC.ZoneT(guidz).Fer.Qpctot = DatiC.ZoneT(guidz).EPcalc.fRaffrescamento.QPtot


            '*************************ACQUA*******************************************************
            DatiC.ZoneT(guidz).Fer.QRW = DatiC.ZoneT(guidz).EPcalc.fACS.QR
            ' The limit is stored even when the DHW check is not required, so output always shows
            ' the threshold.
            DatiC.ZoneT(guidz).Fer.QRWlim = qrACS

            QRW = DatiC.ZoneT(guidz).Fer.QRW
            ' Without a DHW service the check is "Non richiesta" regardless of QRW. Otherwise QRW
            ' equal to the threshold counts as "Positiva".
            If DatiC.ZoneT(guidz).EPcalc.fACS.presente Then
                If QRW >= qrACS Then
                    DatiC.ZoneT(guidz).Fer.QRWVerifica = "Positiva"
                Else
                    DatiC.ZoneT(guidz).Fer.QRWVerifica = "Negativa"
                End If
            Else
                DatiC.ZoneT(guidz).Fer.QRWVerifica = "Non richiesta"
            End If


            'valuto tot
            Qht = DatiC.ZoneT(guidz).Fer.Qphtot
            ' Qw and Qc are reused for both sums. The denominator must be formed before they are
            ' overwritten with the renewable parts.
            Qw = DatiC.ZoneT(guidz).Fer.Qpwtot
            Qc = DatiC.ZoneT(guidz).Fer.Qpctot
            denominatore = Qht + Qw + Qc

            'valuto FER
            Qhren = DatiC.ZoneT(guidz).Fer.Qphren
            Qw = DatiC.ZoneT(guidz).Fer.Qpwren
            Qc = DatiC.ZoneT(guidz).Fer.Qpcren
            ' The numerator is the renewable primary energy of heating, DHW and cooling, matching
            ' the three totals in the denominator.
            numeratore = Qhren + Qw + Qc

            ' Expresses the renewable share as a percentage. Example: renewable 30 over total 120
            ' gives 25. With a zero or negative total, qrt stays 0, so the check below passes only
            ' if qrTOT is 0 or less.
            If denominatore > 0 Then qrt = Math.Round((numeratore / denominatore) * 100, 4)

            DatiC.ZoneT(guidz).Fer.QRT = qrt

            '*********************Rinnovabili*************************************************************************

            DatiC.ZoneT(guidz).Fer.QRTlim = qrTOT

            ' The total-share check has no "Non richiesta" case: it is always graded Positiva or
            ' Negativa.
            If qrt >= qrTOT Then
                DatiC.ZoneT(guidz).Fer.QRtVerifica = "Positiva"
            Else
                DatiC.ZoneT(guidz).Fer.QRtVerifica = "Negativa"
            End If


        Else  'sez apparecchio

            ' Same steps as the zone branch, applied to the plant-level records.
            DatiC.IFer.Qphren = DatiC.IEPcalc.fRiscaldamento.QPren
            DatiC.IFer.Qphtot = DatiC.IEPcalc.fRiscaldamento.QPtot
            DatiC.IFer.Qpwren = DatiC.IEPcalc.fACS.QPren
            DatiC.IFer.Qpwtot = DatiC.IEPcalc.fACS.QPtot
            DatiC.IFer.Qpcren = DatiC.IEPcalc.fRaffrescamento.QPren
            DatiC.IFer.Qpctot = DatiC.IEPcalc.fRaffrescamento.QPtot

            '*************************ACQUA*******************************************************
            DatiC.IFer.QRW = DatiC.IEPcalc.fACS.QR
            DatiC.IFer.QRWlim = qrACS

            QRW = DatiC.IFer.QRW
            ' DHW grading mirrors the zone branch: not required when DHW is absent, otherwise
            ' passing at or above qrACS.
            If DatiC.IEPcalc.fACS.presente Then
                If QRW >= qrACS Then
                    DatiC.IFer.QRWVerifica = "Positiva"
                Else
                    DatiC.IFer.QRWVerifica = "Negativa"
                End If
            Else
                DatiC.IFer.QRWVerifica = "Non richiesta"
            End If

            'valuto tot
            Qht = DatiC.IFer.Qphtot
            Qw = DatiC.IFer.Qpwtot
            Qc = DatiC.IFer.Qpctot
            ' As in the zone branch, the totals are summed before Qw and Qc are reused for the
            ' renewable parts.
            denominatore = Qht + Qw + Qc

            'valuto FER
            Qhren = DatiC.IFer.Qphren
            Qw = DatiC.IFer.Qpwren
            Qc = DatiC.IFer.Qpcren
            numeratore = Qhren + Qw + Qc

            ' A zero total leaves qrt at 0, as in the zone branch.
            If denominatore > 0 Then qrt = Math.Round((numeratore / denominatore) * 100, 4)
            DatiC.IFer.QRT = qrt

            '*********************Rinnovabili*************************************************************************

            DatiC.IFer.QRTlim = qrTOT

            ' An equal share passes. With qrTOT left at 0 because no band matched, any
            ' non-negative share passes.
            If qrt >= qrTOT Then
                DatiC.IFer.QRtVerifica = "Positiva"
            Else
                DatiC.IFer.QRtVerifica = "Negativa"
            End If

        End If


    End Sub

#End Region

#Region "Output UNI10200"

    ''' <summary>
    ''' Writes into the shared xmlOUT document under Calcolo_11300|Edifici|Edificio|EP. Generator
    ''' data comes from xmlImpiantoIn. xmlIn, erif and sezione are not read.
    ''' </summary>
    Public Sub OutputUNI10200(ByVal xmlIn As Xml, ByVal xmlImpiantoIn As Xml,
                              ByVal erif As Boolean, ByVal sezione As String)

        Dim combustibileid As Integer
        Dim combustibile As String

        Dim idsist As Integer
        Dim sist As String
        Dim Pci As Single

        Dim Riscaldamento, ACS, ERaffr As Boolean

        Dim Qgnin, Etagn, Qgnout As Single

        Dim xEP As Xml
        Dim xEd As Xml
        Dim xGlobale As Xml
        Dim util As Integer
        Dim xGen As Xml
        Dim xVet As Xml
        Dim xVetServ As Xml
        Dim xVetServizio As Xml
        Dim xVetemp As Xml

        ' Both pointers refer to the first Edificio found along the path. Every lookup of
        ' generator energy below reads that building's Fabbisogno_Termico.
        xEP = XMLPointerToPath(xmlOUT, "Calcolo_11300|Edifici|Edificio|EP")
        xEd = XMLPointerToPath(xmlOUT, "Calcolo_11300|Edifici|Edificio")

        ' Without an Impianto node nothing is written at all, including the UNI10200 node and its
        ' services.
        If Not (xmlImpiantoIn.FindChild("Impianto") Is Nothing) Then

            xGen = XMLPointerToPath(xmlImpiantoIn, "Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
            xGlobale = XMLPointerToPath(xEP, "Edificio|Globale")
            XMLPointerToPath(xEd, "Fabbisogno_Energia_Primaria_Globale|Impianto")

            'OUTPUT 10200
            Dim tmp10200 As Xml = xEP.NewChild("UNI10200", "")
            Dim xGenout As Xml = tmp10200.NewChild("Generatori", "")
            Dim xVetFinali As Xml = tmp10200.NewChild("Vettori_Energetici", "")
            Dim xServout As Xml = tmp10200.NewChild("Servizi", "")

            ' Visits the first generation Sottosistema and then each of its following siblings,
            ' adding one Generatore entry per subsystem.
            While Not (xGen Is Nothing)
                'GENERATORI 
                xVet = xGenout.NewChild("Generatore", "")
                Dim Gen10200 As String = XMLValueFromPath(xGen, "Descrizione")
                xVet.NewChild("Descrizione", Gen10200)

                idsist = LoadNum(XMLValueFromPath(xGen, "Tipo|Codice"))
                sist = XMLValueFromPath(xGen, "Tipo|Descrizione")
                xVet.NewChild("Codice", idsist)
                xVet.NewChild("Tipo", sist)

                'CERCO A QUALE USO è ASSOCIATO IL GENERATORE e COME NEW CH INSERICO I SERVIZI
                util = LoadNum(XMLValueFromPath(xGen, "Utilizzo|Codice"))
                xVet.NewChild("Utilizzo", util)

                Select Case util

                    Case 1 'ACQUA

                        xVetemp = XMLPointerToPath(xEd, "Fabbisogno_Termico|Acqua_Calda_Sanitaria|Impianto|Gruppo_Termico|Sottosistema")

                        While Not (xVetemp Is Nothing)

                            ' Matches the generator to a demand subsystem by its Descrizione
                            ' attribute, case-insensitively. If none matches, this generator gets
                            ' no DHW or heating node.
                            If Gen10200 = xVetemp.GetAttrValue("Descrizione") Then

                                Etagn = 0
                                ' Sums the per-period attributes and divides by 1000. Etagn is
                                ' output over input, so the scaling cancels out. Example: 900 out
                                ' over 1000 in gives 0.9. It stays 0 when the input is 0.
                                Qgnout = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Q1gnout")) / 1000
                                Qgnin = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Qgnin")) / 1000
                                If Qgnin > 0 Then Etagn = Qgnout / Qgnin

                                Dim xAcs As Xml = xVet.NewChild("Acqua_Calda_Sanitaria", "")
                                xAcs.NewChild("Presente", "True")
                                xAcs.NewChild("Qgnout", ReplaceComma(Qgnout))
                                xAcs.NewChild("Qgnin", ReplaceComma(Qgnin))
                                xAcs.NewChild("Etagn", ReplaceComma(Etagn))
                                ' A DHW-only generator also gets an explicit heating node marked
                                ' not present.
                                xVet.NewChild("Riscaldamento", "").NewChild("Presente", "False")
                                ' Any matched generator sets the DHW service flag, which is
                                ' written under Servizi at the end.
                                ACS = True

                                Exit While
                            End If
                            xVetemp = xVetemp.NextSibling

                        End While

                    ' Mirrors the DHW case for heating and adds a DHW node marked not present.
                    Case 2 'RISCALDAMENTO
                        xVetemp = XMLPointerToPath(xEd, "Fabbisogno_Termico|Riscaldamento|Impianto|Gruppo_Termico|Sottosistema")

                        While Not (xVetemp Is Nothing)
                            If Gen10200 = xVetemp.GetAttrValue("Descrizione") Then
                                Etagn = 0
                                Qgnout = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Q1gnout")) / 1000
                                Qgnin = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Qgnin")) / 1000
                                If Qgnin > 0 Then Etagn = Qgnout / Qgnin

                                Dim xRisc As Xml = xVet.NewChild("Riscaldamento", "")

                                xRisc.NewChild("Presente", "True")
                                xRisc.NewChild("Qgnout", ReplaceComma(Qgnout))
                                xRisc.NewChild("Qgnin", ReplaceComma(Qgnin))
                                xRisc.NewChild("Etagn", ReplaceComma(Etagn))
                                xVet.NewChild("Acqua_Calda_Sanitaria", "").NewChild("Presente", "False")
                                Riscaldamento = True
                                Exit While
                            End If
                            xVetemp = xVetemp.NextSibling
                        End While

                    ' These generator types may serve both services, so both demand branches are
                    ' searched and each match adds its own node. No not-present placeholder is
                    ' written for a service that does not match.
                    Case 3, 4 'GENERATORE DI ARIA CALDA E WASSERLUFT

                        xVetemp = Nothing
                        ' The Gruppo_Termico node is checked first, so a building without that
                        ' branch leaves xVetemp as Nothing and the loop is skipped.
                        If Not XMLPointerToPath(xEd, "Fabbisogno_Termico|Riscaldamento|Impianto|Gruppo_Termico") Is Nothing Then
                            xVetemp = XMLPointerToPath(xEd, "Fabbisogno_Termico|Riscaldamento|Impianto|Gruppo_Termico|Sottosistema")
                        End If
                        While Not (xVetemp Is Nothing)

                            If Gen10200 = xVetemp.GetAttrValue("Descrizione") Then
                                Etagn = 0
                                Qgnout = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Q1gnout")) / 1000
                                Qgnin = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Qgnin")) / 1000
                                If Qgnin > 0 Then Etagn = Qgnout / Qgnin

                                Dim xRisc As Xml = xVet.NewChild("Riscaldamento", "")

                                xRisc.NewChild("Presente", "True")
                                xRisc.NewChild("Qgnout", ReplaceComma(Qgnout))
                                xRisc.NewChild("Qgnin", ReplaceComma(Qgnin))
                                xRisc.NewChild("Etagn", ReplaceComma(Etagn))

                                Riscaldamento = True
                                Exit While
                            End If
                            xVetemp = xVetemp.NextSibling
                        End While

                        xVetemp = Nothing
                        ' The same guard is repeated for the DHW branch before searching it.
                        If Not (XMLPointerToPath(xEd, "Fabbisogno_Termico|Acqua_Calda_Sanitaria|Impianto|Gruppo_Termico") Is Nothing) Then
                            xVetemp = XMLPointerToPath(xEd, "Fabbisogno_Termico|Acqua_Calda_Sanitaria|Impianto|Gruppo_Termico|Sottosistema")
                        End If
                        While Not (xVetemp Is Nothing)
                            If Gen10200 = xVetemp.GetAttrValue("Descrizione") Then
                                Etagn = 0
                                Qgnout = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Q1gnout")) / 1000
                                Qgnin = XMLSumArrayOfAttributes(XMLPointerToPath(xVetemp, "Qgnin")) / 1000
                                If Qgnin > 0 Then Etagn = Qgnout / Qgnin

                                Dim xAcs As Xml = xVet.NewChild("Acqua_Calda_Sanitaria", "")

                                xAcs.NewChild("Presente", "True")
                                xAcs.NewChild("Qgnout", ReplaceComma(Qgnout))
                                xAcs.NewChild("Qgnin", ReplaceComma(Qgnin))
                                xAcs.NewChild("Etagn", ReplaceComma(Etagn))
                                ACS = True
                                Exit While
                            End If
                            xVetemp = xVetemp.NextSibling
                        End While
                End Select
                ' Heat generators never serve cooling here; cooling gets its own Generatore entry
                ' after this loop.
                xVet.NewChild("Raffrescamento", "").NewChild("Presente", "False")

                Dim VeTec As Xml = XMLPointerToPath(xGen, "Vettore_Energetico")

                'VETTORI ENERGETICI
                If Not (VeTec Is Nothing) Then
                    ' Reads the fuel code, description and lower calorific value when a
                    ' Vettore_Energetico node exists. Otherwise all three are reset, so no value
                    ' carries over from the previous generator.
                    combustibileid = (mGlobalFunctions.LoadNum(XMLValueFromPath(xGen, "Vettore_Energetico|Tipo_Combustibile|Codice")))
                    combustibile = XMLValueFromPath(xGen, "Vettore_Energetico|Tipo_Combustibile|Descrizione")
                    Pci = (mGlobalFunctions.LoadNum(XMLValueFromPath(xGen, "Vettore_Energetico|Potere_Calorifico_Inferiore")))
                Else
                    combustibileid = 0
                    combustibile = ""
                    Pci = 0
                End If

                ' Generation type 2 clears the fuel, so the carrier block below is skipped for it.
                If idsist = 2 Then 'SISTEMA ELETTRICO 
                    combustibileid = -1
                    combustibile = ""
                End If

                ' Only generators with a fuel description get carrier and calorific-value nodes.
                If combustibile > "" Then 'ho scartato il sistema a teleriscaldamento in questo modo...
                    Dim tmpVet As Xml = xVet.NewChild("Vettore_Energetico", "")
                    tmpVet.NewChild("Codice", combustibileid)
                    tmpVet.NewChild("Descrizione", combustibile)
                    xVet.NewChild("Potere_Calorifico_Inferiore", ReplaceComma(Pci))

                    'Creo i Vettori Energetici Finali
                    xVetServ = xVetFinali.SearchForAttribute(xVetFinali, "Vettore_Energetico", "id", combustibileid)
                    If xVetServ Is Nothing Then
                        SistemaVettoriX10200(xGlobale, xVetFinali, combustibileid, combustibile)
                    End If

                End If

                ' Advancing to the next sibling ends the loop after the last generation subsystem.
                xGen = xGen.NextSibling

            End While


            'RAFFRESCAMENTO

            If Not (XMLPointerToPath(xmlImpiantoIn, "Impianto|Raffrescamento") Is Nothing) Then
                ' Cooling appears as a generator only when its output/input ratio is positive. The
                ' inputs are the summed Qgnout and Qdel of the building's cooling branch, scaled
                ' by 1000.
                xGen = XMLPointerToPath(xmlImpiantoIn, "Impianto|Raffrescamento|Generazione")
                Etagn = 0
                Qgnout = XMLSumArrayOfAttributes(XMLPointerToPath(xEd, "Fabbisogno_Termico|Raffrescamento|Impianto|Qgnout")) / 1000
                Qgnin = XMLSumArrayOfAttributes(XMLPointerToPath(xEd, "Fabbisogno_Termico|Raffrescamento|Impianto|Qdel")) / 1000
                If Qgnin <> 0 Then Etagn = Qgnout / Qgnin
                If Etagn > 0 Then
                    sist = "Pompa di calore"
                    xVet = xGenout.NewChild("Generatore", "")
                    xVet.NewChild("Descrizione", XMLValueFromPath(xGen, "Descrizione"))
                    ' The cooling generator is always written with code 4, type "Pompa di calore"
                    ' and usage 5, whatever the input data says about its type.
                    xVet.NewChild("Codice", 4) '4 pompa di calore elettrica
                    xVet.NewChild("Tipo", sist)
                    xVet.NewChild("Utilizzo", 5)

                    Dim PsistTMP As Xml = XMLPointerToPath(xGen, "Vettore_Energetico|Tipo_Combustibile")
                    ' Takes the fuel code from the id192 child of Tipo_Combustibile, unlike the
                    ' Codice child used for the heat generators.
                    combustibileid = LoadNum(PsistTMP.FindChild("id192").Content)
                    combustibile = XMLValueFromPath(PsistTMP, "Descrizione")
                    Pci = (mGlobalFunctions.LoadNum(XMLValueFromPath(xGen, "Vettore_Energetico|Potere_Calorifico_Inferiore")))
                    ' A fuel code of 0 forces the calorific value to 1.
                    If combustibileid = 0 Then Pci = 1

                    Dim xVettori10200 As Xml = xVet.NewChild("Vettore_Energetico", "")
                    xVettori10200.NewChild("Codice", combustibileid)
                    xVettori10200.NewChild("Descrizione", combustibile)
                    xVet.NewChild("Potere_Calorifico_Inferiore", ReplaceComma(Pci))

                    Dim xRaffr10200 As Xml = xVet.NewChild("Raffrescamento", "")
                    xRaffr10200.NewChild("Presente", "True")
                    ERaffr = True
                    xRaffr10200.NewChild("Etagn", ReplaceComma(Etagn))
                    xRaffr10200.NewChild("Qgnout", ReplaceComma(Qgnout))
                    xRaffr10200.NewChild("Qgnin", ReplaceComma(Qgnin))
                    'SISTEMO I VETTORI PRIMARI CORRISPONDENTI NELL'ALTRA PARTE DELL'XML DI OUTPUT: A PARTIRE DAL PUNTO C10
                    xVetServ = xVetFinali.SearchForAttribute(xVetFinali, "Vettore_Energetico", "id", combustibileid)
                    If xVetServ Is Nothing Then
                        SistemaVettoriX10200(xGlobale, xVetFinali, combustibileid, combustibile)
                    End If

                End If

                ' Second pass on cooling, covering only the generation node's Vettore_Energetico.
                ' If that node is absent, combustibile keeps whatever value was last assigned
                ' above.
                If Not (XMLPointerToPath(xmlImpiantoIn, "Impianto|Raffrescamento|Generazione") Is Nothing) Then
                    xGen = xmlImpiantoIn.FindChild("Impianto|Raffrescamento|Generazione|Vettore_Energetico")

                    If Not (xGen Is Nothing) Then
                        combustibileid = LoadNum(xGen.FindChild("Tipo_Combustibile|Codice").Content)
                        combustibile = xGen.FindChild("Tipo_Combustibile|Descrizione").Content
                    End If

                    If combustibile > "" Then
                        ' If the carrier already exists, cooling consumption is attached under it.
                        ' Otherwise a new Vettore_Energetico is created without an id to hold that
                        ' consumption.
                        xVetServ = xVetFinali.SearchForAttribute(xVetFinali, "Vettore_Energetico", "id", combustibileid)
                        If Not (xGen Is Nothing) Then
                            ' The global Consumo_Combustibile_Raffrescamento node decides whether
                            ' cooling is marked present on the carrier. When it is missing, a
                            ' carrier with cooling marked not present is appended instead.
                            If Not (xGlobale.FindChild("Consumo_Combustibile_Raffrescamento") Is Nothing) Then
                                If Not (xVetServ Is Nothing) Then
                                    xVetServizio = xVetServ.NewChild("Raffrescamento", "")
                                    xVetServizio.NewChild("Presente", "True")
                                    Dim xConsumo As Xml = xGlobale.FindChild("Consumo_Combustibile_Raffrescamento|Vettore_Energetico|Combustibile_Consumo")
                                    If Not (xConsumo Is Nothing) Then
                                        xVetServizio.NewChild("Combustibile_Consumo", xConsumo.Content)
                                    End If
                                Else
                                    xVetServizio = xVetFinali.NewChild("Vettore_Energetico", "")
                                    Dim xRaffrServizio As Xml = xVetServizio.NewChild("Raffrescamento", "")
                                    xRaffrServizio.NewChild("Presente", "True")
                                    xRaffrServizio.NewChild("Combustibile_Consumo", xGlobale.FindChild("Consumo_Combustibile_Raffrescamento|Vettore_Energetico|Combustibile_Consumo").Content)
                                End If
                            Else
                                xVetServizio = xVetFinali.NewChild("Vettore_Energetico", "")
                                xVetServizio.NewChild("Raffrescamento", "").NewChild("Presente", "False")
                            End If
                        Else
                            xVetServizio = xVetFinali.NewChild("Vettore_Energetico", "")
                            xVetServizio.NewChild("Raffrescamento", "").NewChild("Presente", "False")
                        End If
                    End If

                End If

            End If

            'SERVIZI
            xServout.NewChild("Riscaldamento", IIf(Riscaldamento = True, "True", "False"))
            xServout.NewChild("Acqua_Calda_Sanitaria", IIf(ACS = True, "True", "False"))
            xServout.NewChild("Raffrescamento", IIf(ERaffr = True, "True", "False"))

        End If


    End Sub

#End Region

End Module
