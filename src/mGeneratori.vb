' Allocates monthly heating and hot-water demand across the generators listed under a
' generation-system XML node, and records the results for either a thermal zone or the whole
' building. calcoloGruppoTermico walks the child generators in document order and dispatches each
' one by its type code to a generator routine. Each routine reduces the shared remaining-demand
' arrays QgnOutH/QgnOutW and adds to the auxiliary-energy arrays; negatives are then clamped, so
' the next generator only sees unmet demand. gCaldaiaElettrica is one such routine: it sizes the
' generator, derives monthly running hours, losses, input energy, primary energy and CO2 for each
' enabled service, and files the results under the generator's guid. The module field kemaux is
' set by calcoloGruppoTermico before the loop and read by gCaldaiaElettrica, and Option Compare
' Text makes string tests such as "Zona", "Aria", "True" and "0" case-insensitive.
Option Compare Text

Imports IXDEZA.mGlobalFunctions
Imports IXDEZA.mFunctionXml
Imports IXDEZA.mFunctionCalc1
Imports IXDEZA.mCalcoloGT
Imports IXDEZA.mConstCalc
Imports IXDEZA.mProceduraAnalitica
Imports IXDEZA.mCalcolo
Imports IXDEZA.common
Imports IXDEZA.mRiscaldamentoAcs

Partial Module mGeneratori
    ''' <summary>
    ''' Auxiliary primary-energy factor copied into each subsystem built by gCaldaiaElettrica as its
    ''' fpaux; it is initialised once from fpNrenEl and not reset per calculation.
    ''' </summary>
    Public fpaux As Single = fpNrenEl 'fp elettrico non rinnovabile
    ''' <summary>
    ''' Auxiliary CO2 factor, reassigned from tEL.femel at the start of every calcoloGruppoTermico
    ''' call and used by gCaldaiaElettrica to turn auxiliary electricity into CO2.
    ''' </summary>
    Public kemaux As Single
    ''' <summary>
    ''' Returns True on every path except a failing solar thermal generator. Arrays are reference
    ''' types, so changes the generator routines make to QgnOutH, QgnOutW, QAuxH and QAuxW reach the
    ''' caller even though they are passed ByVal.
    ''' </summary>
    Public Function calcoloGruppoTermico(ByVal QgnOutH() As Double, ByVal QgnOutW() As Double, ByVal xmlSistemaGenerazione As Chilkat.Xml, _
                                         ByVal QAUxH() As Double, ByVal QAUxW() As Double, ByVal pOggetto As String, _
                                         ByVal xQh As Chilkat.Xml, ByVal sguid As String) As Boolean
        ' Scratch heating demand used only for heating-only biomass boilers with air as fluid:
        ' filled by CalcoloSottosistemiBiomassaAria and handed to gPrecalcolatoBiomassa in place
        ' of QgnOutH.
        Dim fabbProvv() As Double = New Double(11) {}
        Dim enelProv() As Double = New Double(11) {}
        ' Set only by a photovoltaic node that has production data, or by a cogeneration unit; the
        ' electrical-production arrays are written to the results only when it is True.
        Dim flagEnel As Boolean = False
        Dim Ph() As Single = New Single(11) {}
        Dim Pw() As Single = New Single(11) {}
        Dim codSpecTecnica, codTipoImpianto, codUtilizzo, suddivisione As Integer

        ' Monthly electricity sums over all generators: PV production, and cogeneration output
        ' split by whether that generator's stored fpren is zero.
        Dim QelPV() As Double = New Double(11) {}
        Dim QElCg() As Double = New Double(11) {}
        Dim QElCgRen() As Double = New Double(11) {}
        Dim QAuxNRen() As Double = New Double(11) {}
        Dim QAuxRen() As Double = New Double(11) {}
        Dim QAuxH_Tot() As Double = New Double(11) {}
        Dim QAuxW_Tot() As Double = New Double(11) {}

        calcoloGruppoTermico = True
        Dim xmlGenerazione As Chilkat.Xml = xmlSistemaGenerazione
        ' CALCOLO DEI FABBISOGNI MENSILI
        wRapportoFabbisogno(QgnOutH, QgnOutW, Ph, Pw, 3)
        ' Ph and Pw come from the demand arrays before any generator has reduced them. They go to
        ' the zone keyed by sguid when pOggetto is "Zona", otherwise to IRisc and IACS.
        If pOggetto = "Zona" Then
            For i As Integer = 0 To 11
                DatiC.ZoneT(sguid).FabbRisc.Ph(i) = Ph(i)
                DatiC.ZoneT(sguid).FabbACS.Pw(i) = Pw(i)
            Next
        Else
            For i As Integer = 0 To 11
                DatiC.IRisc.Ph(i) = Ph(i)
                DatiC.IACS.Pw(i) = Pw(i)
            Next
        End If
        ' Must be set before the generator loop, because gCaldaiaElettrica reads kemaux for
        ' auxiliary CO2.
        kemaux = tEL.femel
        ' Sum of nominal powers of generators whose Utilizzo code is 2, 3 or 4 (only 2 or 3 for
        ' cogeneration). Generic generators add theirs for any code, and the furnace, recovery and
        ' electric boiler types add nothing. The sum is stored as PotenzaNominale of the hot-water
        ' result.
        Dim pot As Double = 0
        ' Order matters: every routine draws down the same remaining-demand arrays, so an earlier
        ' node covers demand first and later ones only see what is left.
        Dim xGTermico As Chilkat.Xml = xmlGenerazione.FirstChild()
        Do Until xGTermico Is Nothing
            codTipoImpianto = LoadNum(XMLValueFromPath(xGTermico, "Tipo|Codice"))
            codSpecTecnica = LoadNum(XMLValueFromPath(xGTermico, "Specifica_Tecnica_Calcolo|Codice"))
            codUtilizzo = LoadNum(XMLValueFromPath(xGTermico, "Utilizzo|Codice"))
            ' Unlisted codes, including 0 from a missing Tipo, run no calculation, but the
            ' clamping and auxiliary totals after the Select still run.
            Select Case codTipoImpianto
                Case 2 'fotovoltaico
                    ' A photovoltaic node inside a zone only produces a warning and is skipped, so
                    ' it never sets flagEnel there.
                    If pOggetto = "Zona" Then
                        cNuovoMessaggio(1, "L'impianto fotovoltaico non può essere inserito in una zona termica! Nel calcolo verrà ignorato.")
                        Exit Select
                    End If
                    ' A missing Suddivisione gives 0; with several PV nodes the last one read is
                    ' the one stored.
                    If XMLPointerToPath(xGTermico, "Suddivisione|Codice") Is Nothing Then
                        suddivisione = 0
                    Else
                        suddivisione = LoadNum(XMLValueFromPath(xGTermico, "Suddivisione|Codice"))
                    End If
                    ' Origine code 2 runs gSolareFotovoltaico on the node before its production is
                    ' read below.
                    If LoadNum(XMLValueFromPath(xGTermico, "Fotovoltaico|Origine_Dei_Dati|Codice")) = 2 Then
                        'SECONDO LETTERATO ONLINE
                        gSolareFotovoltaico(xGTermico)
                    End If
                    ' Production is read by attribute index 0 to 11 as months and scaled by 1000,
                    ' e.g. an attribute value of 12.5 adds 12500 to that month; several PV nodes
                    ' add up.
                    Dim xEnePV As Chilkat.Xml = XMLPointerToPath(xGTermico, "Fotovoltaico|Energia_Elettrica_Prodotta")
                    If Not xEnePV Is Nothing Then
                        For i As Integer = 0 To 11
                            QelPV(i) += LoadNum(xEnePV.GetAttributeValue(i)) * 1000
                        Next
                        flagEnel = True
                    End If
                Case 1 'SOLARE TERMICO
                    ' The only branch that aborts: the remaining generators are not processed and
                    ' no totals or results are stored.
                    If Not gSolareTermico(xGTermico, QgnOutH, QgnOutW, Ph, Pw, QAuxH, QAuxW, pOggetto, sguid) Then Return False

                Case 3 'biomassa
                    Select Case codSpecTecnica
                        Case 1 'caldaia a biomassa
                            If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                                pot += LoadNum(xGTermico.FindChild("Generatore|Potenza_Termica_Utile").Content)
                            End If
                            ' On this path gPrecalcolatoBiomassa receives fabbProvv as its heating
                            ' demand instead of QgnOutH.
                            If codUtilizzo = 2 And xGTermico.FindChild("Dati_Generali|Fluido_Termovettore").Content = "Aria" Then
                                CalcoloSottosistemiBiomassaAria(xGTermico, fabbProvv, False, pOggetto, sguid)
                                gPrecalcolatoBiomassa(xGTermico, fabbProvv, QgnOutW, QAuxH, QAuxW, pOggetto, False, sguid)
                            Else
                                gPrecalcolatoBiomassa(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, False, sguid)
                            End If
                        Case 2 'procedura semplificata
                            If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                                pot += LoadNum(xGTermico.FindChild("Potenza_Termica_Utile").Content)
                            End If
                            ' Biomass and fossil nodes share gDirettivaB2 and gAnaliticoB3 for the
                            ' simplified and analytic specifications; only the XML path of the
                            ' power read for pot differs per specification.
                            gDirettivaB2(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                        Case 3 'procedura analitica DIRETTIVA
                            If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                                pot += LoadNum(xGTermico.FindChild("Potenza_Termica_Focolare").Content)
                            End If
                            gAnaliticoB3(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                    End Select

                Case 4 'pdc
                    ' Heat pumps with any specification other than 1 are skipped entirely.
                    If codSpecTecnica = 1 Then
                        If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                            pot += LoadNum(xGTermico.FindChild("Riscaldamento|Potenza_Termica_Utile").Content)
                        End If
                        Call gPompaDiCalore(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                    End If
                Case 5 'teleriscaldamento
                    If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                        pot += LoadNum(xGTermico.FindChild("Dati_Sottostazione|Potenza_Nominale").Content)
                    End If
                    gTeleriscaldamento(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)

                Case 6 'cogenerazione
                    If codUtilizzo = 2 Or codUtilizzo = 3 Then
                        pot += LoadNum(xGTermico.FindChild("Potenza_Termica_Nominale").Content)
                    End If
                    Dim QelprovCo() As Double = New Double(11) {}
                    ' The unit's electricity lands in a per-generator scratch array before joining
                    ' QElCg or QElCgRen.
                    gCogenerazione(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, QelprovCo, pOggetto, sguid)
                    Dim fp As Double
                    If pOggetto = "Zona" Then
                        ' The generator entry is looked up by the node's guid attribute in the
                        ' zone or building heating collection; fpren zero sends the electricity to
                        ' QElCg, any other value to QElCgRen.
                        fp = DatiC.ZoneT(sguid).FabbRisc.gt.Gen(xGTermico.GetAttrValue("guid")).fpren
                    Else
                        fp = DatiC.IRisc.gt.Gen(xGTermico.GetAttrValue("guid")).fpren

                    End If
                    If fp = 0 Then
                        For i As Integer = 0 To 11
                            QElCg(i) += QelprovCo(i)
                        Next
                    Else
                        For i As Integer = 0 To 11
                            QElCgRen(i) += QelprovCo(i)
                        Next
                    End If
                    flagEnel = True
                    Exit Select
                Case 7 'Fossile

                    Select Case codSpecTecnica
                        Case 1 'caldaia 

                            If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                                pot += LoadNum(xGTermico.FindChild("Dati_Generali|Potenza_Termica_Utile").Content)
                            End If
                            Call gPrecalcolatoFossile(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                        Case 2 'procedura semplificata
                            If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                                pot += LoadNum(xGTermico.FindChild("Potenza_Termica_Utile").Content)
                            End If
                            gDirettivaB2(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                        Case 3 'procedura analitica DIRETTIVA
                            If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                                pot += LoadNum(xGTermico.FindChild("Potenza_Termica_Focolare").Content)
                            End If
                            gAnaliticoB3(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                    End Select
                Case 8    'GENERICO

                    ' Generic generators add to pot whatever their Utilizzo code; the furnace type
                    ' (10) uses the same routine but adds nothing.
                    pot += LoadNum(XMLValueFromPath(xGTermico, "Potenza_Termica_Nominale"))
                    Call gGenerico(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                Case 10 'forno
                    Call gGenerico(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                Case 9 'recupero
                    Call gRecuperoMotore(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
                Case 11 'caldaia elettrica
                    Call gCaldaiaElettrica(xGTermico, QgnOutH, QgnOutW, QAuxH, QAuxW, pOggetto, sguid)
            End Select
            ' Clamping after each generator stops an overshoot from handing negative demand to the
            ' next one.
            For i As Integer = 0 To 11
                If QgnOutW(i) < 0 Then
                    QgnOutW(i) = 0
                End If
                If QgnOutH(i) < 0 Then
                    QgnOutH(i) = 0
                End If
                QAuxH_Tot(i) += QAuxH(i)
                QAuxW_Tot(i) += QAuxW(i)
            Next
            ' NextSibling2 moves this same object to its next sibling; a zero result means there
            ' are no more generators and ends the loop.
            If xGTermico.NextSibling2() = 0 Then
                xGTermico = Nothing
            End If
        Loop
        For i As Integer = 0 To 11
            ' Auxiliary primary energy is QAuxH as left by the generator routines, times tEL.fpel
            ' and tEL.fpelren, rounded to 2 decimals; e.g. 1000 with factors 1.95 and 0.47 gives
            ' 1950 and 470.
            QAuxNRen(i) = Math.Round(QAuxH(i) * tEL.fpel, 2)
            QAuxRen(i) = Math.Round(QAuxH(i) * tEL.fpelren, 2)
            If pOggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbRisc.gt.QPauxNRen(i) = QAuxNRen(i)
                DatiC.ZoneT(sguid).FabbRisc.gt.QPauxRen(i) = QAuxRen(i)
            Else
                DatiC.IRisc.gt.QPauxNRen(i) = QAuxNRen(i)
                DatiC.IRisc.gt.QPauxRen(i) = QAuxRen(i)
            End If
        Next
        ' Same split for hot water, derived from QAuxW.
        For i As Integer = 0 To 11
            QAuxRen(i) = Math.Round(QAuxW(i) * tEL.fpelren, 2)
            QAuxNRen(i) = Math.Round(QAuxW(i) * tEL.fpel, 2)
            If pOggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbACS.gt.QPauxNRen(i) = QAuxNRen(i)
                DatiC.ZoneT(sguid).FabbACS.gt.QPauxRen(i) = QAuxRen(i)
            Else
                DatiC.IACS.gt.QPauxNRen(i) = QAuxNRen(i)
                DatiC.IACS.gt.QPauxRen(i) = QAuxRen(i)
            End If
        Next

        ' Qgnout_Next receives the arrays themselves, so it holds the demand left after every
        ' generator, and any later change to QgnOutH/QgnOutW shows through.
        If pOggetto = "Zona" Then
            DatiC.ZoneT(sguid).FabbRisc.gt.Qgnout_Next = QgnOutH
            DatiC.ZoneT(sguid).FabbACS.gt.Qgnout_Next = QgnOutW
            DatiC.ZoneT(sguid).FabbACS.gt.PotenzaNominale = pot
            ' Without PV or cogeneration, this call leaves the electrical fields untouched.
            If flagEnel Then
                DatiC.ZoneT(sguid).Enel.suddivisionePer = suddivisione
                DatiC.ZoneT(sguid).Enel.QelPv = QelPV
                DatiC.ZoneT(sguid).Enel.Qelcg = QElCg
                DatiC.ZoneT(sguid).Enel.Qelcgren = QElCgRen
            End If
        Else
            DatiC.IRisc.gt.Qgnout_Next = QgnOutH
            DatiC.IACS.gt.Qgnout_Next = QgnOutW
            DatiC.IACS.gt.PotenzaNominale = pot
            If flagEnel Then
                DatiC.IEnel.suddivisionePer = suddivisione
                DatiC.IEnel.QelPv = QelPV
                DatiC.IEnel.Qelcg = QElCg
                DatiC.IEnel.Qelcgren = QElCgRen
            End If

        End If
        calcoloGruppoTermico = True
exit_:
        Return calcoloGruppoTermico
    End Function

    ''' <summary>
    ''' Models one generator node. Heating (bit 2 of the Utilizzo code) and hot water (bit 1) are
    ''' computed independently from the same power, loss factor and carrier factors, and each
    ''' service's produced energy is subtracted from its remaining demand. Codes 2 and 1 file one
    ''' subsystem; any other code, including 4 where neither bit test passes, files both.
    ''' </summary>
    Public Sub gCaldaiaElettrica(ByVal xmlG As Chilkat.Xml, ByVal QgnOutH() As Double, _
                                       ByVal QgnOutW() As Double, _
                                       ByVal QAUxH() As Double, ByVal QAUxW() As Double, ByVal poggetto As String, ByVal sguid As String)
        Dim etagn() As Single = New Single(11) {}
        Dim Qgnlt() As Double = New Double(11) {}
        Dim QgnltW() As Double = New Double(11) {}
        Dim CO2emDel() As Double = New Double(11) {}
        Dim Co2EmVett() As Double = New Double(11) {}
        Dim Qgn() As Double = New Double(11) {}
        Dim Qgnw() As Double = New Double(11) {}
        Dim QenIn() As Double = New Double(11) {}
        Dim QenInW() As Double = New Double(11) {}
        Dim Qcombgn() As Double = New Double(11) {}
        Dim tonfabbW() As Single = New Single(11) {}
        Dim tonfabb() As Single = New Single(11) {}
        Dim mese As Integer
        Dim deltaT, t1 As Double
        Dim bLocaleRiscaldato As Boolean
        Dim tauxamb As Double
        Dim aux As Double
        Dim pest As Double
        Dim fpNren As Single 'FONTI PREVALENTI PER EDIFICIO
        Dim fpUsato As Single
        Dim fpren As Single
        Dim Co2em As Single 'emissioni co2 KG/KWH

        Dim QPelW() As Double = New Double(11) {}
        Dim QPrenW() As Double = New Double(11) {}
        Dim QPtotW() As Double = New Double(11) {}
        Dim QelPDCRen() As Double = New Double(11) {}
        Dim QelPDCen() As Double = New Double(11) {}
        Dim Qel() As Double = New Double(11) {}
        Dim QPel() As Double = New Double(11) {}
        Dim QPren() As Double = New Double(11) {}
        Dim QPtot() As Double = New Double(11) {}
        Dim QPel_Ren() As Double = New Double(11) {}
        Dim QPelA() As Double = New Double(11) {}
        Dim QelW() As Double = New Double(11) {}
        Dim QgnAusEl() As Double = New Double(11) {}
        Dim QgnAuxEl_PH() As Double = New Double(11) {}

        Dim QFabbrisott() As Double = New Double(11) {}
        Dim QFabbrisott2() As Double = New Double(11) {}
        Dim QPprim() As Double = New Double(11) {}
        Dim Pprim() As Double = New Double(11) {}

        Dim CO2emAus() As Double = New Double(11) {}
        Dim CO2EmVett_Aus() As Double = New Double(11) {}

        Dim xmlSottosistema As New Chilkat.Xml
        Dim rend() As Single = New Single(11) {}

        Dim idesccomb As String
        Dim guid As String

        'Parte aggiunta 02/05/2014
        Dim sottoInv, sottoeInv As Sottosistema
        ' A node without a guid gets a new one written back into the XML, so later passes over the
        ' same node reuse that key.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            guid = getGUID()
            xmlG.AddAttribute("guid", guid)
        Else
            guid = xmlG.GetAttrValue("guid")
        End If

        ' sottoInv holds the heating results and sottoeInv the hot-water results; both share
        ' description, type and carrier data.
        sottoInv = New Sottosistema
        sottoeInv = New Sottosistema
        Dim dett As String
        If Not xmlG.FindChild("Descrizione") Is Nothing Then
            dett = xmlG.FindChild("Descrizione").Content
        Else
            dett = "Generatore di calore"
        End If


        sottoInv.Descrizione = dett
        sottoeInv.Descrizione = dett
        sottoInv.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        sottoInv.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        sottoInv.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        sottoInv.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        sottoInv.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        sottoeInv.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        sottoeInv.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        sottoeInv.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        sottoeInv.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        sottoeInv.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        Dim xmlVett As Chilkat.Xml
        xmlVett = xmlG.FindChild("Vettore_Energetico")
        ' Without a Vettore_Energetico node, the carrier factors stay as the Sottosistema
        ' constructor leaves them, and they feed every primary-energy and CO2 figure below.
        If Not xmlVett Is Nothing Then
            sottoInv.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            sottoInv.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            sottoInv.Vett.TipoCombId192 = LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)

            sottoInv.Vett.fpnren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            sottoInv.Vett.fpren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            sottoInv.Vett.fCo2 = LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            sottoInv.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            sottoInv.Vett.PCI = LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

            sottoeInv.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            sottoeInv.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            sottoeInv.Vett.TipoCombId192 = LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)

            sottoeInv.Vett.fpnren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            sottoeInv.Vett.fpren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            sottoeInv.Vett.fCo2 = LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            sottoeInv.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            sottoeInv.Vett.PCI = LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000
        End If
        fpNren = sottoInv.Vett.fpnren
        fpren = sottoInv.Vett.fpren
        Co2em = sottoInv.Vett.fCo2
        ' The numeric id192 becomes a string here; the "0" test below chooses where renewable
        ' primary energy is reported.
        idesccomb = sottoInv.Vett.TipoCombId192

        fpUsato = fpNren + fpren
        'NUOVA GESTIONE MESI E GIORNI 02/2014

        Dim codUtilizzo As Integer
        ' The string value is converted to Integer so it can be bit-tested with And.
        codUtilizzo = XMLValueFromPath(xmlG, "Utilizzo|Codice")
        ' Nominal power is scaled by 1000 before demand is divided by it to get running hours.
        pest = LoadNum(XMLValueFromPath(xmlG, "Potenza_Termica_Nominale")) * 1000

        ' With no nominal power, the largest daily demand is used: e.g. heating of 3,100,000 over
        ' GGMese 31 gives 100,000. For Utilizzo 3, the heating and hot-water peaks are added.
        If pest = 0 Then
            Dim maxqh, maxqw, qw_gg, qh_gg As Double
            maxqh = 0
            If (codUtilizzo And 2) > 0 Then
                For i As Integer = 0 To 11
                    qh_gg = QgnOutH(i) / GGMese(i)
                    maxqh = fMax(maxqh, qh_gg)
                Next
            End If

            maxqw = 0
            If (codUtilizzo And 1) > 0 Then
                For i As Integer = 0 To 11
                    qw_gg = QgnOutW(i) / GGMese(i)
                    maxqw = fMax(maxqw, qw_gg)
                Next
            End If
            pest = maxqh + maxqw
        End If

        Dim pdp As Double
        pdp = LoadNum(XMLValueFromPath(xmlG, "Fattore_Di_Perdita"))
        ' Derived only when absent and pest is positive. 1.5 − 0.44·ln(pest) is clamped at 0,
        ' which happens once ln(pest) exceeds about 3.41, i.e. pest above about 30.
        If pdp = 0 And pest > 0 Then
            pdp = 1.5 - 0.44 * Math.Log(pest)
            If pdp < 0 Then
                pdp = 0
            End If
        End If
        tauxamb = LoadNum(XMLValueFromPath(xmlG, "Temp_Media"))
        deltaT = LoadNum(XMLValueFromPath(xmlG, "Delta_T_Generatore_Ambiente"))
        ' A zero deltaT defaults to 50, which also keeps the loss term from dividing by zero.
        If deltaT = 0 Then
            deltaT = 50
        End If
        t1 = LoadNum(XMLValueFromPath(xmlG, "Temperatura_Locale_Installazione"))
        bLocaleRiscaldato = XMLValueFromPath(xmlG, "Installazione_In_locale_Riscaldato") = "True"
        QenIn = Nothing
        QenInW = Nothing
        etagn = Nothing
        Qgn = Nothing
        Qgnw = Nothing
        ' Qgn and Qgnw start at zero, so the final subtraction leaves a disabled service's demand
        ' unchanged.
        QenIn = New Double(11) {}
        QenInW = New Double(11) {}
        etagn = New Single(11) {}
        Qgn = New Double(11) {}
        Qgnw = New Double(11) {}
        If (codUtilizzo And 2) > 0 Then
            Qgnlt = Nothing
            CO2emDel = Nothing
            QPel = Nothing
            QPren = Nothing
            QPtot = Nothing
            Qgnlt = New Double(11) {}
            CO2emDel = New Double(11) {}
            QPel = New Double(11) {}
            QPren = New Double(11) {}
            QPtot = New Double(11) {}
            ' Running hours are demand divided by power, capped at heating days × 24; e.g.
            ' 3,600,000 / 24,000 = 150 h is below a 31-day cap of 744 h, so Qgn covers the whole
            ' demand. Above the cap, the rest is left for later generators.
            For mese = 0 To 11
                If pest > 0 Then
                    tonfabb(mese) = QgnOutH(mese) / pest
                Else
                    tonfabb(mese) = 0
                End If
                If tonfabb(mese) > fGiorniFunzionamentoMeseRiscaldamento(mese) * 24 Then
                    tonfabb(mese) = fGiorniFunzionamentoMeseRiscaldamento(mese) * 24
                End If
                Qgn(mese) = pest * tonfabb(mese)

                ' Losses count only outside a heated room: pest × pdp% × (tauxamb − t1)/deltaT for
                ' each hour. The value is rounded into Qgnlt but added unrounded to QenIn.
                If bLocaleRiscaldato = False Then
                    aux = ((pest * pdp / 100) * ((tauxamb - t1) / deltaT)) * tonfabb(mese)
                    Qgnlt(mese) = Math.Round(aux, 0)
                Else
                    aux = 0
                    Qgnlt(mese) = 0
                End If
                QenIn(mese) = Qgn(mese) + aux

                ' A zero or negative loss (pdp 0, or tauxamb at or below t1) leaves efficiency at
                ' 1, while QenIn still includes any negative term.
                If aux > 0 Then
                    etagn(mese) = Math.Round(Qgn(mese) / QenIn(mese), 4)
                Else
                    etagn(mese) = 1
                End If

                QPel(mese) = Math.Round(QenIn(mese) * fpNren, 0)

                ' For id192 "0", the input is also reported as electricity and renewable primary
                ' goes to QelPDCRen instead of QPren. Either way QPtot adds the rounded
                ' non-renewable and renewable parts, because the other array stays zero.
                If idesccomb = "0" Then
                    Qel(mese) = QenIn(mese)
                    QelPDCen(mese) = Math.Round(QenIn(mese) * fpNren, 0)
                    QelPDCRen(mese) = Math.Round(QenIn(mese) * fpren, 0)
                Else
                    QPren(mese) = Math.Round(QenIn(mese) * fpren, 0)
                End If

                QPtot(mese) = QPel(mese) + QPren(mese) + QelPDCRen(mese)

                ' Hours are rounded only after Qgn is computed, so Qgn uses the exact ratio while
                ' the stored Ton and the auxiliary calculation see 2 decimals.
                tonfabb(mese) = Math.Round(tonfabb(mese), 2)
                If QenIn(mese) > 0 Then
                    ' CO2 is the carrier factor × QenIn/1000, e.g. 0.46 × 150,000/1000 = 69;
                    ' months with no input stay 0.
                    CO2emDel(mese) = Math.Round(Co2em * (QenIn(mese) / 1000), 5)
                End If
            Next
            'calcolo aux el circuito generazione
            wAuxElCircuitoGeneratore(xmlG, tonfabb, QgnAusEl, xmlG.FindChild("Circuito_Generazione").Content, 2)
            ' Auxiliary electricity from wAuxElCircuitoGeneratore (rounded hours,
            ' Circuito_Generazione content, service flag 2) is converted to CO2 with kemaux.
            CO2emAus = Nothing
            CO2emAus = New Double(11) {}
            For mese = 0 To 11
                If QgnAusEl(mese) > 0 Then
                    CO2emAus(mese) = Math.Round(kemaux * (QgnAusEl(mese) / 1000), 5)
                End If
            Next

            'riscaldamento
            For i As Integer = 0 To 11
                ' This element-wise copy keeps the demand as it was before this generator's
                ' subtraction; most other arrays are stored by reference.
                sottoInv.Qgnout(i) = QgnOutH(i)
            Next
            sottoInv.Q1gnout = Qgn

            sottoInv.Ton = tonfabb
            sottoInv.GenGen.Etagn = etagn
            sottoInv.GenGen.Qgnlt = Qgnlt

            sottoInv.Qgnin = QenIn
            sottoInv.Qdel = QenIn
            sottoInv.fpnren = fpNren
            sottoInv.fpren = fpren
            sottoInv.fptot = fpUsato
            sottoInv.QPdel = QPel
            sottoInv.QPren = QPren
            sottoInv.QPtot = QPtot
            sottoInv.Qel = Qel
            sottoInv.QPdel_EL = QelPDCen
            sottoInv.QPren_EL = QelPDCRen
            sottoInv.CO2emdel = CO2emDel
            sottoInv.kemdel = Co2em
            sottoInv.QgnAuxEl = QgnAusEl

            For i As Integer = 0 To 11
                ' Auxiliary electricity is added to the caller's running QAUxH total, and the
                ' subsystem carries it only in QgnAuxEl, with Qaux left at 0.
                QAUxH(i) = QAUxH(i) + QgnAusEl(i)

                sottoInv.Qaux(i) = 0
            Next



            sottoInv.fpaux = fpaux
            sottoInv.CO2emaux = CO2emAus
            sottoInv.kemaux = kemaux

            Qcombgn = Nothing
            Qcombgn = New Double(11) {}

            For i As Integer = 0 To 11
                ' Fuel consumption is the input energy divided by 1000, rounded to 3 decimals.
                Qcombgn(i) = Math.Round(QenIn(i) / 1000, 3)
            Next
            sottoInv.Combustibile_id192 = idesccomb
            sottoInv.Combustibile_Descrizione = sottoInv.Vett.TipoCombDescr
            sottoInv.Combustibile_Unita_Misura = sottoInv.Vett.Umisura
            sottoInv.Combustibile_Consumo = Qcombgn


            For i As Integer = 0 To 11
                ' No grid-drawn energy is recorded for this generator.
                sottoInv.Energia_da_rete(i) = 0
            Next

        End If
        ' The hot-water branch mirrors heating, but caps hours at GGMese × 24 rather than heating
        ' days, and counts losses whatever the installation room.
        If (codUtilizzo And 1) > 0 Then
            QgnltW = Nothing
            Co2EmVett = Nothing
            QPelW = Nothing
            QPrenW = Nothing
            QPtotW = Nothing
            QgnltW = New Double(11) {}
            Co2EmVett = New Double(11) {}
            QPelW = New Double(11) {}
            QPrenW = New Double(11) {}
            QPtotW = New Double(11) {}
            ' A new array is required because sottoInv.GenGen.Etagn still references the heating
            ' efficiencies, which would otherwise be overwritten.
            etagn = New Single(11) {}

            For mese = 0 To 11
                If pest > 0 Then
                    tonfabbW(mese) = QgnOutW(mese) / pest
                Else
                    tonfabbW(mese) = 0
                End If
                If tonfabbW(mese) > GGMese(mese) * 24 Then
                    tonfabbW(mese) = GGMese(mese) * 24
                End If

                Qgnw(mese) = pest * tonfabbW(mese)
                ' Unlike heating, this loss ignores bLocaleRiscaldato.
                aux = ((pest * pdp / 100) * ((tauxamb - t1) / deltaT)) * tonfabbW(mese)
                QgnltW(mese) = Math.Round(aux, 0)

                QenInW(mese) = Qgnw(mese) + aux

                If aux > 0 Then
                    etagn(mese) = Math.Round(Qgnw(mese) / QenInW(mese), 4)
                Else
                    etagn(mese) = 1
                End If
                QPelW(mese) = Math.Round(QenInW(mese) * fpNren, 0)
                If idesccomb = "0" Then

                    QelW(mese) = QenInW(mese)
                    QPelA(mese) = Math.Round(QenInW(mese) * fpNren, 0)
                    QPel_Ren(mese) = Math.Round(QenInW(mese) * fpren, 0)

                Else
                    QPrenW(mese) = Math.Round(QenInW(mese) * fpren, 0)

                End If

                ' QPtotW sums the non-renewable part with whichever renewable array the id192 test
                ' filled.
                QPtotW(mese) = QPelW(mese) + QPrenW(mese) + QPel_Ren(mese)

                tonfabbW(mese) = Math.Round(tonfabbW(mese), 2)
                'calcolo co2
                If QenInW(mese) > 0 Then
                    Co2EmVett(mese) = Math.Round(Co2em * (QenInW(mese) / 1000), 5)
                End If


            Next

            ' Same auxiliary routine as heating, with service flag 1 and the hours rounded above.
            wAuxElCircuitoGeneratore(xmlG, tonfabbW, QgnAuxEl_PH, mFunctionXml.XMLValueFromPath(xmlG, "Circuito_Generazione"), 1)
            'CALCOLO CO2 Elettrici AUSILIARI
            CO2EmVett_Aus = Nothing
            CO2EmVett_Aus = New Double(11) {}
            For mese = 0 To 11
                If QgnAuxEl_PH(mese) > 0 Then
                    CO2EmVett_Aus(mese) = Math.Round(kemaux * (QgnAuxEl_PH(mese) / 1000), 5)
                End If
            Next


            For i As Integer = 0 To 11

                sottoeInv.Qgnout(i) = QgnOutW(i)
                ' Copied into the subsystem's own Q1gnout, whereas heating stores Qgn itself.
                sottoeInv.Q1gnout(i) = Qgnw(i)
            Next
            sottoeInv.Ton = tonfabbW

            sottoeInv.GenGen.Etagn = etagn
            sottoeInv.GenGen.Qgnlt = QgnltW
            sottoeInv.Qgnin = QenInW
            sottoeInv.Qdel = QenInW
            sottoeInv.fpnren = fpNren
            sottoeInv.fpren = fpren
            sottoeInv.fptot = fpUsato
            sottoeInv.QPdel = QPelW
            sottoeInv.QPren = QPrenW
            sottoeInv.QPtot = QPtotW
            sottoeInv.Qel = QelW
            sottoeInv.QPdel_EL = QPelA
            sottoeInv.QPren_EL = QPel_Ren
            sottoeInv.CO2emdel = Co2EmVett
            sottoeInv.kemdel = Co2em
            sottoeInv.QgnAuxEl = QgnAuxEl_PH

            For i As Integer = 0 To 11
                ' Hot-water auxiliary electricity joins the caller's QAUxW running total.
                QAUxW(i) = QAUxW(i) + QgnAuxEl_PH(i)
                sottoeInv.Qaux(i) = 0

            Next
            sottoeInv.fpaux = fpaux
            sottoeInv.CO2emaux = CO2EmVett_Aus
            sottoeInv.kemaux = kemaux


            ' A new array is needed because sottoInv.Combustibile_Consumo still references the
            ' heating consumption.
            Qcombgn = Nothing
            Qcombgn = New Double(11) {}

            For i As Integer = 0 To 11
                Qcombgn(i) = Math.Round(QenInW(i) / 1000, 3)
            Next


            sottoeInv.Combustibile_id192 = idesccomb
            sottoeInv.Combustibile_Descrizione = sottoeInv.Vett.TipoCombDescr
            sottoeInv.Combustibile_Unita_Misura = sottoeInv.Vett.Umisura
            sottoeInv.Combustibile_Consumo = Qcombgn

            For i As Integer = 0 To 11
                sottoeInv.Energia_da_rete(i) = 0
            Next
        End If
        ' Rounded production is subtracted from the remaining demand; calcoloGruppoTermico clamps
        ' any negative result before the next generator.
        For i As Integer = 0 To 11
            QgnOutW(i) = QgnOutW(i) - Math.Round(Qgnw(i), 0)
            QgnOutH(i) = QgnOutH(i) - Math.Round(Qgn(i), 0)
        Next


        ' Filing by exact Utilizzo code, independent of the bit tests above.
        Select Case codUtilizzo
            Case 2 'riscaldamento
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid, sottoInv)
                Else
                    DatiC.IRisc.gt.Gen.Add(guid, sottoInv)
                End If

            Case 1
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid, sottoeInv)
                Else
                    DatiC.IACS.gt.Gen.Add(guid, sottoeInv)
                End If
            ' Any other code files both subsystems under the same guid, one in the heating
            ' collection and one in the hot-water collection.
            Case Else
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid, sottoInv)
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid, sottoeInv)
                Else
                    DatiC.IRisc.gt.Gen.Add(guid, sottoInv)
                    DatiC.IACS.gt.Gen.Add(guid, sottoeInv)
                End If
        End Select


    End Sub


End Module
