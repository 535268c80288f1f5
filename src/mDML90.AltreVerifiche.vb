' Computes extra efficiency checks for either the whole building or a single zone and appends them
' under Altre_Verifiche in the output XML. The inputs are the calculation result XML, the project
' XML and the limit tables held in mFunctionXml. The module also runs the reference-building
' calculation in three ordered steps that share the module-level xmlPERif: ErifStep1 loads and
' rewrites the project, ErifStep2 loads climate data and computes the envelope, and ErifStep3 runs
' CalcoloQhDM90. CaricaTrasmittanze and CaricaTrasmittanze2019 fill TLimite2015 and TLimite2019
' for the current climate zone. Option Compare Text makes every string = and <> here
' case-insensitive.
Option Compare Text

Partial Module mDML90
    '*** Extension of DM90 PDL2015 and PDL20190119

#Region "Altre verifiche"

    ''' <summary>
    ''' Calcolo altri parametri per le verifiche di efficienza energetica
    ''' </summary>
    ''' <param name="xmlris">XML di ritorno del calcolo con tutti i risultati</param>
    ''' <param name="xmlOut">XML di output</param>
    Public Function CalcoloAltriParametriPerVerifiche(ByVal xmlris As Chilkat.Xml, ByVal xmlOut As Chilkat.Xml, ByVal edzero As Boolean, ByVal sezione As String, ByVal guidz As String, ByVal xmlprogetto1 As Chilkat.Xml) As Single
        ' Works in four passes, each appending one node under Altre_Verifiche. VerificaH1T
        ' compares the summed Ht over the summed surface with a table limit. Verifica_ASolEst
        ' compares the summed Asol with the cooled area. Verifica_YIE averages the periodic
        ' transmittance of qualifying opaque elements. Verifica_Prestazione_Est_Involucro grades
        ' the last two together. When sezione is "Edificio" every zone is aggregated; any other
        ' value restricts each pass to the zone whose guid attribute equals guidz.
        Dim xmlZ As Chilkat.Xml
        Dim xmlzN As Chilkat.Xml
        Dim xmlT As Chilkat.Xml
        Dim xmlAS As Chilkat.Xml
        Dim xmlE As Chilkat.Xml
        Dim Asi As Single
        Dim Hz As Single
        Dim Hs As Single
        Dim Sh1 As Double
        Dim rf As Single
        Dim rfl As Single
        Dim rf_def As Single
        Dim Suh As Single
        Dim r1 As Single
        Dim descLimitRad As String
        Dim descLimitDef As String
        Dim LimitRad As Single
        Dim cstruttura As String
        Dim trasmittanza_termica_periodica As Single
        Dim migliore As New clsMedia
        Dim migliore_def As New clsMedia
        Dim YIE As Single
        Dim YIE_def As Single
        Dim AsoleSum As Single
        Dim AsoleSumDef As Single
        Dim Asoleest As Single
        Dim s As Single
        Dim trasmittanza_periodica As Single
        Dim k As Integer
        Dim conteggio As Integer
        Dim cliccato As Boolean 'ci sono aprosolar 

        ' Intervention code from the global project; codes 2 and 4 later select the limit row with
        ' id 1 instead of a row chosen by the S/V ratio.
        Dim TipoIntervento As Integer = CInt(LoadNum(mFunctionXml.xmlProgetto.FindChild("Dati_Generali|Ambito_Intervento|Codice").Content))
        ' True only when ApeConvenzionale|Incluso reads "True"; it gates the second grading that
        ' is written as ApeConvenzionale at the end.
        Dim DefinitivoSI As Boolean = CBool(IIf(XMLValueFromPath(xmlprogetto1, "Dati_Generali|ApeConvenzionale|Incluso") = "True", True, False))



        ' Created first so that every result node below becomes a child of this single node.
        xmlzN = xmlOut.NewChild("Altre_Verifiche", "")
        '*** Verifica RAPPORTO DI FORMA E
        Hs = 0
        Hz = 0
        ' Whole-building case: Hs and Hz sum Riscaldamento|Ht and Riscaldamento|Superficie over
        ' every zone, and Asoleest sums every Asol. Zones flagged ApeConvenzionale also add their
        ' own Asol to AsoleSum and their surface to AsoleSumDef.
        If sezione = "Edificio" Then
            xmlZ = xmlris.FindChild("Scambi_Termici|Zone|Zona")
            While xmlZ IsNot Nothing
                Asi = 0
                ' The attribute text is converted implicitly to Boolean; it decides whether this
                ' zone feeds the ApeConvenzionale totals.
                cliccato = xmlZ.GetAttrValue("ApeConvenzionale")
                xmlT = xmlZ.FindChild("Apporti_Solari")
                ' Asi restarts at 0 for each zone, so only this zone's Asol reaches AsoleSum,
                ' while Asoleest keeps accumulating across all zones.
                For k = 0 To xmlT.NumChildren - 1
                    xmlAS = xmlT.GetChild(k)
                    s = LoadNum(xmlAS.FindChild("Asol").Content)
                    Asi = Asi + s
                    Asoleest = Asoleest + s
                Next
                r1 = LoadNum(xmlZ.FindChild("Riscaldamento|Ht").Content)
                Sh1 = LoadNum(xmlZ.FindChild("Riscaldamento|Superficie").Content)
                Hs = Hs + r1
                Hz = Hz + Sh1
                If cliccato = True Then
                    AsoleSum = AsoleSum + Asi
                    AsoleSumDef = AsoleSumDef + Sh1
                End If
                xmlZ = xmlZ.NextSibling
            End While
        Else
            ' Single-zone case: the zone is found by guid and only its values are summed. AsoleSum
            ' and AsoleSumDef stay 0 here, so rf_def also stays 0 later.
            xmlZ = xmlris.FindChild("Scambi_Termici|Zone")
            xmlZ = xmlZ.SearchForAttribute(xmlZ, "Zona", "guid", guidz)
            cliccato = xmlZ.GetAttrValue("ApeConvenzionale") 'ho il riferimento all'oggetto
            If xmlZ IsNot Nothing Then
                xmlT = xmlZ.FindChild("Apporti_Solari")
                For k = 0 To xmlT.NumChildren - 1
                    xmlAS = xmlT.GetChild(k)
                    s = LoadNum(xmlAS.FindChild("Asol").Content)
                    Asoleest = Asoleest + s
                Next
                r1 = LoadNum(xmlZ.FindChild("Riscaldamento|Ht").Content)
                Sh1 = LoadNum(xmlZ.FindChild("Riscaldamento|Superficie").Content)
                Hs = Hs + r1
                Hz = Hz + Sh1
            End If
        End If
        'verifica trasmittanza unitario senza pareti verticali opache con isolamento interno
        Dim zonaclima As String = xmlris.FindChild("EP|Zona_Climatica").Content
        Dim rapportoSVED As Single
        Dim xmlet As Chilkat.Xml
        ' xmlet outlives this block: it later supplies Destinazione_Uso and Raffrescamento|Suc, so
        ' both checks read the same building or zone node.
        If sezione = "Edificio" Then
            xmlet = xmlris.FindChild("EP|Edificio")
            rapportoSVED = LoadNum(xmlet.FindChild("Riscaldamento|Rapporto_SV").Content)
        Else
            Dim xmlel As Chilkat.Xml = xmlris.FindChild("EP")
            xmlet = xmlel.SearchForAttribute(xmlel, "Zona", "guid", guidz)
            rapportoSVED = LoadNum(xmlet.FindChild("Riscaldamento|Rapporto_SV").Content)
        End If
        xmlT = mFunctionXml.xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|Altre_Verifiche|Ht")
        ' For intervention types 2 and 4, Limite id 1 is used directly. Other types take the first
        ' child and pick a Rapporto_di_Forma by S/V: for example, 0.55 fails >= 0.7 and passes >=
        ' 0.4, giving Confronto 2. In every case the limit is read from the Zona_Climatica
        ' attribute named after the climate zone.
        If TipoIntervento = 2 Or TipoIntervento = 4 Then
            xmlT = xmlT.SearchForAttribute(xmlT, "Limite", "id", "1")
            xmlT = xmlT.FindChild("Zona_Climatica")
            LimitRad = LoadNum(xmlT.GetAttrValue(zonaclima))
        Else
            xmlT = xmlT.FirstChild
            Select Case rapportoSVED
                Case Is >= 0.7F
                    xmlT = xmlT.SearchForAttribute(xmlT, "Rapporto_di_Forma", "Confronto", "1")
                    xmlT = xmlT.FindChild("Zona_Climatica")
                    LimitRad = LoadNum(xmlT.GetAttrValue(zonaclima))
                Case Is >= 0.4F
                    xmlT = xmlT.SearchForAttribute(xmlT, "Rapporto_di_Forma", "Confronto", "2")
                    xmlT = xmlT.FindChild("Zona_Climatica")
                    LimitRad = LoadNum(xmlT.GetAttrValue(zonaclima))
                Case Is < 0.4F
                    xmlT = xmlT.SearchForAttribute(xmlT, "Rapporto_di_Forma", "Confronto", "3")
                    xmlT = xmlT.FindChild("Zona_Climatica")
                    LimitRad = LoadNum(xmlT.GetAttrValue(zonaclima))
            End Select
        End If
        ' Starts as failed; only a value strictly below the limit turns it positive.
        descLimitRad = "Negativa"
        If sezione = "Edificio" Then
            'migliorata
            Dim xmlSD As Chilkat.Xml = xmlris.FindChild("Dati_Dimensionali|Superficie_Disperdente|Impianto")
            Dim xmlSU As Chilkat.Xml = xmlris.FindChild("Dati_Dimensionali|Superficie_Utile|Impianto")
            Suh = LoadNum(xmlSU.FindChild("Suh").Content)
        Else
            xmlZ = xmlris.FindChild("Dati_Dimensionali|Superficie_Disperdente")
            Dim xmlsdN As Chilkat.Xml = xmlZ.SearchForAttribute(xmlZ, "Zona", "guid", guidz)
            xmlZ = xmlris.FindChild("Dati_Dimensionali|Superficie_Utile")
            Dim xmlsUN As Chilkat.Xml = xmlZ.SearchForAttribute(xmlZ, "Zona", "guid", guidz)
            If xmlsdN IsNot Nothing Then
                Suh = LoadNum(xmlsUN.FindChild("Suh").Content)
            End If
        End If
        ' When Hz is 0, rfl stays 0 and therefore passes against any positive limit. Example: Hs
        ' 120 and Hz 300 give 0.4, which is positive against a limit of 0.58.
        If Hz > 0 Then
            rfl = Math.Round(Hs / Hz, 3)
        End If
        If rfl < LimitRad Then
            descLimitRad = "Positiva"
        End If
        xmlZ = xmlzN.NewChild("VerificaH1T", "")
        xmlZ.NewChild("Zona_Climatica", zonaclima)
        xmlZ.NewChild("Rapporto_SV", ReplaceComma(rapportoSVED))
        xmlZ.NewChild("Tipologia_Intervento", TipoIntervento)
        xmlZ.NewChild("Sdh", ReplaceComma(Hz))
        xmlZ.NewChild("Htradj", ReplaceComma(Hs))
        xmlZ.NewChild("Valore", ReplaceComma(rfl))
        xmlZ.NewChild("Limite", ReplaceComma(LimitRad))
        xmlZ.NewChild("Verifica", descLimitRad)

        ' A failed check clears edzero; the Asol check below does the same.
        If descLimitRad = "Negativa" Then edzero = False
        'verifica rapporto di rendimeno solare estivo
        xmlT = mFunctionXml.xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|Altre_Verifiche|Asol|Limite")
        Dim descLimit As String = "Negativa"
        Dim DestUso As Integer
        ' Use codes 0 and 2 map to table category 0, and codes above 2 map to category 1. Code 1
        ' stays 1, and a negative code passes through unchanged.
        DestUso = CInt(LoadNum(xmlet.FindChild("Destinazione_Uso|Codice").Content))

        If DestUso = 0 Or DestUso = 2 Then 'Residenziale
            DestUso = 0
        ElseIf DestUso > 2 Then ' terziario
            DestUso = 1
        End If
        xmlZ = xmlT.SearchForAttribute(xmlT, "Categoria", "id", DestUso)
        LimitRad = LoadNum(xmlZ.GetAttrValue("Value"))
        r1 = LoadNum(xmlet.FindChild("Raffrescamento|Suc").Content)
        ' rf is Asoleest divided by Raffrescamento|Suc, rounded to 4 places; for example, 6 / 150
        ' gives 0.04. When Suc is 0, both rf and rf_def stay 0.
        If r1 > 0 Then
            rf = Math.Round(Asoleest / r1, 4)
            If AsoleSumDef > 0 Then rf_def = Math.Round(AsoleSum / AsoleSumDef, 4)
        End If
        ' A table value of 0 means the check is not required, and "-" is written as the limit.
        ' Otherwise, rf at or below the limit passes.
        If LimitRad = 0 Then
            descLimit = "Non richiesta"
        Else
            If rf <= LimitRad Then descLimit = "Positiva"
        End If
        xmlZ = xmlzN.NewChild("Verifica_ASolEst", "")
        xmlZ.NewChild("Categoria", "")
        xmlZ.NewChild("Suh", ReplaceComma(r1))
        xmlZ.NewChild("Asol", ReplaceComma(Asoleest))
        xmlZ.NewChild("Valore", ReplaceComma(rf))
        xmlZ.NewChild("ApeConvenzionale", ReplaceComma(AsoleSum))
        xmlZ.NewChild("Limite", ReplaceCommastr(IIf(LimitRad = 0, "-", LimitRad)))
        xmlZ.NewChild("Verifica", descLimit)
        If descLimit = "Negativa" Then edzero = False
        'cerco le finestre con casso raffrescamento non provenienti da zona non climatizzata
        Dim contaPositiva As Boolean = True
        Dim countN As Boolean = False 'e-->false verifica positiva// countN--true ci sono finestre nord
        conteggio = 0

        If sezione = "Edificio" Then
            xmlT = xmlprogetto1.FindChild("Edifici|Edificio|Zone|Zona")
            While xmlT IsNot Nothing
                cliccato = False
                ' cliccato is True when the zone's Dati_Generali|ApeConvenzionale is not "True",
                ' the opposite of the attribute test in the first pass; it decides which elements
                ' also feed migliore_def.
                cliccato = IIf(XMLValueFromPath(xmlT, "Dati_Generali|ApeConvenzionale") = "True", False, True)
                xmlZ = xmlT.FindChild("Ambienti|Ambiente")
                While xmlZ IsNot Nothing
                    xmlE = xmlZ.FindChild("Elementi|Esterno|Elemento")
                    While xmlE IsNot Nothing

                        If XMLValueFromPath(xmlE, "Ambiente_confinante|Acronimo") = "D" Then
                            If xmlE.FindChild("Tipo_Di_Componente|Acronimo").Content = "OP" Then
                                If xmlE.FindChild("Origine_Dei_Dati|Descrizione").Content = "Da progetto" Then
                                    If xmlE.FindChild("Raffrescamento").Content = "True" Then
                                        countN = True
                                        ' For a non-north element, its Valore|Raffrescamento and
                                        ' its structure's periodic transmittance, looked up by
                                        ' Codice_Struttura, go into migliore. A structure with no
                                        ' value or a value of 0 is left out of the mean but still
                                        ' counted in conteggio.
                                        If xmlE.FindChild("Esposizione|Acronimo").Content <> "N" Then
                                            contaPositiva = False
                                            conteggio = conteggio + 1
                                            trasmittanza_periodica = LoadNum(xmlE.FindChild("Valore|Raffrescamento").Content)
                                            cstruttura = xmlE.FindChild("Codice_Struttura").Content
                                            xmlAS = mFunctionXml.xmlStrutturePRJ.SearchForAttribute(mFunctionXml.xmlStrutturePRJ, "Struttura", "id", cstruttura)
                                            trasmittanza_termica_periodica = 0
                                            If XMLPointerToPath(xmlAS, "Dati_Componente|Output|Periodic_Thermal_Transmittance|Value") Is Nothing = False Then
                                                trasmittanza_termica_periodica = LoadNum(xmlAS.FindChild("Dati_Componente|Output|Periodic_Thermal_Transmittance|Value").Content)
                                            End If
                                            If trasmittanza_termica_periodica > 0 Then
                                                migliore.addWeighted(trasmittanza_termica_periodica, trasmittanza_periodica)
                                                If cliccato = True Then
                                                    migliore_def.addWeighted(trasmittanza_termica_periodica, trasmittanza_periodica)
                                                End If
                                            End If
                                        Else
                                            ' A north-facing element seen before any non-north one
                                            ' sets YIE to 0.14; the block after the loops decides
                                            ' whether that value is kept.
                                            If conteggio = 0 Then
                                                YIE = 0.14
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        xmlE = xmlE.NextSibling
                    End While
                    xmlZ = xmlZ.NextSibling
                End While
                xmlT = xmlT.NextSibling
            End While
        Else
            xmlT = xmlprogetto1.FindChild("Edifici|Edificio|Zone")
            If xmlT Is Nothing = False Then
                xmlT = xmlT.SearchForAttribute(xmlT, "Zona", "guid", guidz)
                If xmlT Is Nothing = False Then
                    xmlZ = xmlT.FindChild("Ambienti|Ambiente")
                    While xmlZ IsNot Nothing
                        xmlE = xmlZ.FindChild("Elementi|Esterno|Elemento")
                        While xmlE IsNot Nothing
                            If XMLValueFromPath(xmlE, "Ambiente_confinante|Acronimo") = "D" Then
                                If xmlE.FindChild("Tipo_Di_Componente|Acronimo").Content = "OP" Then
                                    If xmlE.FindChild("Origine_Dei_Dati|Descrizione").Content = "Da progetto" Then
                                        If xmlE.FindChild("Raffrescamento").Content = "True" Then
                                            countN = True
                                            If xmlE.FindChild("Esposizione|Acronimo").Content <> "N" Then
                                                contaPositiva = False
                                                conteggio = conteggio + 1
                                                trasmittanza_periodica = LoadNum(xmlE.FindChild("Valore|Raffrescamento").Content)
                                                cstruttura = xmlE.FindChild("Codice_Struttura").Content
                                                ' In the zone case the structure is searched under
                                                ' the Opachi node, whereas the building case
                                                ' searches the whole structure document.
                                                Dim xmls As Chilkat.Xml = XMLPointerToPath(mFunctionXml.xmlStrutturePRJ, "Opachi")
                                                xmlAS = xmls.SearchForAttribute(xmls, "Struttura", "id", cstruttura)
                                                trasmittanza_termica_periodica = 0
                                                If XMLPointerToPath(xmlAS, "Dati_Componente|Output|Periodic_Thermal_Transmittance|Value") Is Nothing = False Then
                                                    trasmittanza_termica_periodica = LoadNum(xmlAS.FindChild("Dati_Componente|Output|Periodic_Thermal_Transmittance|Value").Content)
                                                End If
                                                If trasmittanza_termica_periodica > 0 Then
                                                    migliore.addWeighted(trasmittanza_termica_periodica, trasmittanza_periodica)
                                                End If
                                            Else
                                                If conteggio = 0 Then
                                                    YIE = 0.14
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            xmlE = xmlE.NextSibling
                        End While
                        xmlZ = xmlZ.NextSibling
                    End While
                End If
            End If

        End If
        ' If qualifying elements exist and all face north, YIE is 0.14. If any face another way,
        ' YIE is the weighted mean rounded to 2 places and YIE_def is rounded to 4. With no
        ' qualifying elements, YIE stays 0.
        If contaPositiva = True And countN = True Then
            YIE = 0.14
        Else
            If conteggio > 0 Then
                YIE = Math.Round(migliore.weightedMean, 2)
                YIE_def = Math.Round(migliore_def.weightedMean, 4)
            End If

        End If
        xmlZ = xmlzN.NewChild("Verifica_YIE", "")
        xmlZ.NewChild("Valore", ReplaceComma(YIE))
        xmlZ.NewChild("ApeConvenzionale", ReplaceComma(YIE_def))
        xmlZ.NewChild("Limite", "0.14")
        ' The grade combines two thresholds: rf <= 0.03 and YIE <= 0.14 give Alta, exceeding
        ' exactly one gives Media, and exceeding both gives Bassa. For example, rf 0.025 with YIE
        ' 0.20 gives Media.
        If rf <= 0.03F Then
            If YIE <= 0.14 Then
                descLimit = "Alta"
            Else
                descLimit = "Media"
            End If
        ElseIf rf > 0.03F Then
            If YIE <= 0.14 Then
                descLimit = "Media"
            Else
                descLimit = "Bassa"
            End If
        End If
        ' The ApeConvenzionale grade applies the same thresholds to rf_def and YIE_def, and is
        ' computed only when DefinitivoSI is True.
        If DefinitivoSI Then
            If rf_def <= 0.03F Then
                If YIE_def <= 0.14 Then
                    descLimitDef = "Alta"
                Else
                    descLimitDef = "Media"
                End If
            ElseIf rf_def > 0.03F Then
                If YIE_def <= 0.14 Then
                    descLimitDef = "Media"
                Else
                    descLimitDef = "Bassa"
                End If
            End If
        End If
        xmlZ = xmlzN.NewChild("Verifica_Prestazione_Est_Involucro", "")
        xmlZ.NewChild("Asol", ReplaceComma(rf))
        xmlZ.NewChild("YIE", ReplaceComma(YIE))
        xmlZ.NewChild("Verifica", descLimit)
        xmlZ.NewChild("ApeConvenzionale", descLimitDef)
        ' Always written as the fixed text "false", whatever edzero holds.
        xmlzN.NewChild("Edificio_Energia_Quasi_Zero", "false")
    End Function
#End Region

    ''' <summary>
    ''' First reference-building step: loads Progetto.xml from the MC folder under the temp path
    ''' into the module-level xmlPERif. It then passes the first Edifici|Edificio node to
    ''' ModificaXMLINput together with TLimite2015, so whatever TLimite2015 holds at that moment is
    ''' used. Always returns True.
    ''' </summary>
    Public Function ErifStep1()
        'Creo l'xmlprogettoErif
        xmlPERif = New Chilkat.Xml
        Dim wdir As String = IO.Path.GetTempPath + "MC\"
        xmlPERif.LoadXmlFile(wdir & "\Progetto.xml")
        Dim xmledificio = xmlPERif.FindChild("Edifici|Edificio")
        ModificaXMLINput(xmledificio, False, TLimite2015)
        Return True
    End Function

    ''' <summary>
    ''' Second step: reads the heating period from Durata_DPR412 in xmlres, taking the day from the
    ''' first two characters and the month from the fourth character onward; for example, "15/04"
    ''' gives day 15 and month 4. Climate data are reloaded only when both months are positive, and
    ''' a failed load returns False. It then computes the envelope of xmlPERif and returns True on
    ''' success; otherwise it falls through to the default False.
    ''' </summary>
    Public Function ErifStep2() As Boolean
        xmlDC = xmlres.FindChild("Dati_Climatici")
        Dim xmlp As Chilkat.Xml = xmlDC.FindChild("Durata_DPR412")

        DClimatici.spegnimento = xmlp.GetAttrValue("spegnimento")
        DClimatici.pmmOff = Val(Mid(DClimatici.spegnimento, 4))
        DClimatici.pddOff = Val(Left(DClimatici.spegnimento, 2))
        DClimatici.accensione = xmlp.GetAttrValue("accensione")
        DClimatici.pmmOn = Val(Mid(DClimatici.accensione, 4))
        DClimatici.pddOn = Val(Left(DClimatici.accensione, 2))
        DClimatici.platitudinePrj = LoadNum(xmlDC.FindChild("Latitudine_Progetto").Content)
        DClimatici.platitudine = LoadNum(xmlDC.FindChild("Latitudine").Content)
        DClimatici.pZonaClimatica = xmlDC.FindChild("Zona_Climatica").Content
        If DClimatici.pmmOn > 0 And DClimatici.pmmOff > 0 Then
            If mDatiClimatici.CaricaDatiClimatici(xmlDC, _
            DClimatici.pmmOff, _
            DClimatici.pmmOn, _
            DClimatici.pddOff, _
            DClimatici.pddOn, 0, 0, 0, 0) = False Then
                Return False
            End If
        End If

        If CalcoloInvolucro(xmlPERif, True) Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Third step: runs the DM90 chain on xmlPERif with EdRif False, so xmlPERif must already hold
    ''' the project loaded by ErifStep1.
    ''' </summary>
    Public Function ErifStep3()
        Return CalcoloQhDM90(xmlPERif, False)
    End Function
    ''' <summary>
    ''' Step 1 and the step 2/3 pair are confirmed separately, so the calculation can run on
    ''' whatever xmlPERif holds from an earlier call.
    ''' </summary>
    Public Sub EdificioDIRiferimento()
        Dim xmlEdrif As New Chilkat.Xml
        ' Each step runs only when the user answers OK; Cancel skips it.
        If MsgBox("Creo xml input eriferimento", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then ErifStep1()
        ' ErifStep3 runs only when ErifStep2 returns True.
        If MsgBox("calcolo eriferimento", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then If ErifStep2() Then ErifStep3()
    End Sub

    ''' <summary>
    ''' Reads the reference-building transmittances for the given Anno id and the current climate
    ''' zone into TLimite2015. Each Trasmittanza_Termica child is matched by its Giacitura text to
    ''' one of five fields. Unmatched texts are ignored, and a field with no matching child keeps
    ''' its previous value.
    ''' </summary>
    Public Sub CaricaTrasmittanze(ByVal anno As String)
        Dim zonaclima As String = mCalcolo.DClimatici.pZonaClimatica
        Dim tipoIntervento As String = mFunctionXml.xmlProgetto.FindChild("Dati_Generali|Verifica_Trasmittanza_Termica|Descrizione").Content

        Dim xmlTL As Chilkat.Xml = mFunctionXml.xmlTabelle_DM_RequisitiMinimi.FindChild("Edificio_Riferimento|Fabbricato")

        If xmlTL IsNot Nothing Then
            Dim xmlTLc As Chilkat.Xml = xmlTL.SearchForAttribute(xmlTL, "Anno", "id", anno)
            xmlTLc = xmlTLc.FindChild("Trasmittanza_Termica")
            If xmlTLc IsNot Nothing Then
                Dim xmlTL1 As Chilkat.Xml
                Dim xmlTL2 As Chilkat.Xml
                For k As Integer = 0 To xmlTLc.NumChildren - 1
                    xmlTL1 = xmlTLc.GetChild(k)
                    Dim giacitura As String = xmlTL1.GetAttrValue("Giacitura")
                    If giacitura = "Verticale verso l'esterno, gli ambienti non climatizzati o contro terra" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        ' The attribute name is the climate zone itself, so
                        ' DClimatici.pZonaClimatica must be set before this call; an unknown zone
                        ' name yields whatever LoadNum returns for that attribute.
                        TLimite2015.T_VE = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Copertura orizzontale o inclinata verso l'esterno o gli ambienti non climatizzati" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2015.T_SE = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Pavimento verso l'esterno, gli ambienti non climatizzati o contro terra" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2015.T_PAV = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Verso l'esterno e verso ambienti non climatizzati" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2015.T_FIN = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Verticali e orizzontali di separazione tra edifici e unità immobiliari confinanti" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2015.T_DIV = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as CaricaTrasmittanze, with the Anno id fixed to "2019/2021" and the results
    ''' written to TLimite2019.
    ''' </summary>
    Public Sub CaricaTrasmittanze2019()
        Dim zonaclima As String = mCalcolo.DClimatici.pZonaClimatica
        Dim xmlTL As Chilkat.Xml = mFunctionXml.xmlTabelle_DM_RequisitiMinimi.FindChild("Edificio_Riferimento|Fabbricato")


        If xmlTL IsNot Nothing Then
            Dim xmlTLc As Chilkat.Xml = xmlTL.SearchForAttribute(xmlTL, "Anno", "id", "2019/2021")
            xmlTLc = xmlTLc.FindChild("Trasmittanza_Termica")
            If xmlTLc IsNot Nothing Then
                Dim xmlTL1 As Chilkat.Xml
                Dim xmlTL2 As Chilkat.Xml
                For k As Integer = 0 To xmlTLc.NumChildren - 1
                    xmlTL1 = xmlTLc.GetChild(k)
                    Dim giacitura As String = xmlTL1.GetAttrValue("Giacitura")
                    If giacitura = "Verticale verso l'esterno, gli ambienti non climatizzati o contro terra" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2019.T_VE = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Copertura orizzontale o inclinata verso l'esterno o gli ambienti non climatizzati" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2019.T_SE = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Pavimento verso l'esterno, gli ambienti non climatizzati o contro terra" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2019.T_PAV = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Verso l'esterno e verso ambienti non climatizzati" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2019.T_FIN = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    ElseIf giacitura = "Verticali e orizzontali di separazione tra edifici e unità immobiliari confinanti" Then
                        xmlTL2 = xmlTL1.FindChild("Zona_Climatica")
                        TLimite2019.T_DIV = LoadNum(xmlTL2.GetAttrValue(zonaclima))
                    End If
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Verifca applicabilità per Medi Edifici con casso di riferimento tipicizzato (DM) Art. 4.2.
    ''' </summary>
    Public Function CalcoloQhDM90(ByVal pXmlProgettoER As Chilkat.Xml, ByVal EdRif As Boolean) As Boolean
        ' A missing project returns the default False. Any stage below that fails also ends with
        ' False, and True is returned only after the whole chain completes.
        If pXmlProgettoER Is Nothing Then Exit Function

        Dim AppL = 1
        pRiferimentoClassificazione = pXmlProgettoER.FindChild("Dati_Generali|Calcolo_Prestazione_Energetica|Codice").Content
        pEdificioPubblico = (pXmlProgettoER.FindChild("Dati_Generali|Edificio_Pubblico").Content = "True")


        ' AppL is 1, so this And test always passes and the block always runs.
        If AppL And 1 Then
            ' Verifica Presenza zone non climatizzate
            If cZone_Non_Climatizzate(pXmlProgettoER) Then
                ' Only the first child of Edifici is calculated; its guid and id are stored in
                ' DatiC.IDGenerali.
                Dim xmlE = pXmlProgettoER.FindChild("Edifici").FirstChild
                If xmlE.FindChild("Dati_Generali") Is Nothing Then
                    cNuovoMessaggio(1, "L'edificio '" & xmlE.GetAttrValue("id") & "' (scheda 'Fabbricato') non è correttamente definito. I risultati potrebbero non essere validi.")
                End If
                DatiC.IDGenerali.Guid = xmlE.GetAttrValue("guid")
                DatiC.IDGenerali.Id = xmlE.GetAttrValue("id")
                ' trasmissione (ex Calcolo_Prestazione
                If cScambio_Termico(xmlE) Then
                    ' Stages run in this order: thermal exchange, operating limits for the climate
                    ' zone, heating table load, ACS plant, useful energy need, and then the
                    ' subsystems with EdRif. Each stage runs only if the previous one returned
                    ' True.
                    If cLimitiFunzionamento(pXmlProgettoER, DClimatici.pZonaClimatica) Then

                        ' xmlRapp is a new Rapporto_Fabbisogno node handed to the ACS calculation;
                        ' nothing shown here attaches it to the project.
                        Dim xmlRapp As New Chilkat.Xml
                        xmlRapp.Tag = "Rapporto_Fabbisogno"
                        Call caricaRiscaldamentoxmlPhPw()


                        If mainCalcoloImpiantoACSDM90(xmlE, xmlRapp) Then
                            If cFabbisognoEnergiaUtile(xmlE) Then
                                CalcoloSottosistemiDM90(xmlE, pXmlProgettoER, EdRif)
                                Return True
                            End If
                        End If

                    End If
                End If
            End If

        End If
    End Function

End Module
