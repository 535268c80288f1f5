' Builds XML result sections with the Chilkat Xml library for three building variants: the
' reference building, the standard reference building and the zero building, each added under the
' shared xmlOUTEr root. Each builder adds a variant element, attaches the unconditioned-zone
' trees, then writes one Edificio through the shared Scrivi* helpers plus three season-duration
' blocks. The reference and zero builders then add per-zone electricity and primary-energy nodes,
' each followed by a whole-system Impianto node. The standard builder instead adds a per-zone
' calculation section and first repoints xmlOUTEr to xmlresER, so any builder run after it writes
' into that document.
Partial Module mCreaXMLRes

    Public xmlOUT As New Chilkat.Xml
    ''' <summary>
    ''' Root that every builder in this module appends to; it starts as an empty document and
    ''' CreaXMLResErifstandard replaces it with xmlresER.
    ''' </summary>
    Public xmlOUTEr As New Chilkat.Xml


    ''' <summary>
    ''' Runs the common section and then the 11300 section in that order; it returns True
    ''' unconditionally, so callers cannot detect failure from the result.
    ''' </summary>
    Function CreaXMLRes() As Boolean

        CreaXMLResComune()

        CreaxmlRes11300()

        Return True

    End Function


    ''' <summary>
    ''' Writes the Edificio_Riferimento section into whatever xmlOUTEr currently refers to, reading
    ''' zone and season data from DatiC and mCalcolo, which must already be filled.
    ''' </summary>
    Sub CreaXMLResErif()

        Dim xmlBui As Chilkat.Xml
        Dim xmlMete As Chilkat.Xml
        Dim xmlBuiE As Chilkat.Xml
        Dim xmlNode As Chilkat.Xml

        xmlBuiE = xmlOUTEr.NewChild("Edificio_Riferimento", "")

        ' Both unconditioned-zone trees are attached before Edifici is created, so they come first
        ' in the output.
        xmlBuiE.AddChildTree(xmlZoneNonClimatizzate_IU)
        xmlBuiE.AddChildTree(xmlZoneNonClimatizzate)

        ' The chained NewChild keeps only the inner Edificio node; Edifici is reached again only
        ' through it.
        xmlBui = xmlBuiE.NewChild("Edifici", Nothing).NewChild("Edificio", Nothing)

        xmlBui.AddAttribute("id", DatiC.IDGenerali.Id)
        xmlBui.AddAttribute("guid", DatiC.IDGenerali.Guid)

        ' These helpers append in call order, so moving a call changes the element order inside
        ' Edificio.
        ScriviScambiTermici(xmlBui)

        ScriviDatiDimensionali(xmlBui)

        ScriviRapportoFabbisogno(xmlBui)

        xmlMete = xmlBui.NewChild("Durata_Stagione", "")
        Dim xmlDur As Chilkat.Xml

        xmlDur = xmlMete.NewChild("Riscaldamento", Nothing)

        Dim dsHeat As cStagione = DatiC.IStagione.dsH

        ' Only heating gets a Calcolo child holding the computed dates; the DPR 412 values below
        ' go straight into Riscaldamento as siblings of Calcolo.
        Dim xmlNodeC As Chilkat.Xml = xmlDur.NewChild("Calcolo", Nothing)

        xmlNodeC.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.1")
        ' Dates are day/month with two digits each, e.g. gOn = 5 and mOn = 11 give "05/11".
        xmlNodeC.NewChild("Data_Inizio", Format(dsHeat.gOn, "00") & "/" & Format(dsHeat.mOn, "00"))
        xmlNodeC.NewChild("Data_Fine", Format(dsHeat.gOff, "00") & "/" & Format(dsHeat.mOff, "00"))
        xmlNodeC.NewChild("Giorni_Attivazione", dsHeat.ng)

        ' Clearing the local only drops this reference; the cStagione object stays reachable
        ' through DatiC.
        dsHeat = Nothing

        Dim ds412 As cStagione = mCalcolo.mHeatingP412.ds

        xmlDur.NewChild("Origine_Dei_Dati", "Decreto Presidente Repubblica 412/1993")
        xmlDur.NewChild("Data_Inizio", Format(ds412.gOn, "00") & "/" & Format(ds412.mOn, "00"))
        xmlDur.NewChild("Data_Fine", Format(ds412.gOff, "00") & "/" & Format(ds412.mOff, "00"))

        xmlDur.NewChild("Giorni_Attivazione", ds412.ng)

        ds412 = Nothing

        Dim dsCool As cStagione = DatiC.IStagione.dsC

        ' Cooling has no Calcolo wrapper and only one set of dates.
        xmlDur = xmlMete.NewChild("Raffrescamento", "")

        xmlDur.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.2")
        xmlDur.NewChild("Data_Inizio", Format(dsCool.gOn, "00") & "/" & Format(dsCool.mOn, "00"))
        xmlDur.NewChild("Data_Fine", Format(dsCool.gOff, "00") & "/" & Format(dsCool.mOff, "00"))

        xmlDur.NewChild("Giorni_Attivazione", dsCool.ng)

        dsCool = Nothing

        ScriviAcquaCaldaSaniataria(xmlBui, True)

        ScriviEnergiaTermicaUtileEffettiva(xmlBui)

        ScriviFabbisognoTermico(xmlBui, True)

        'energia elettrica 
        xmlMete = xmlBui.NewChild("Energia_Elettrica", Nothing)

        ' One Zona per entry in DatiC.ZoneT, in the collection's enumeration order; an empty
        ' collection leaves Energia_Elettrica with only Impianto.
        For Each item In DatiC.ZoneT

            xmlNode = xmlMete.NewChild("Zona", "")
            xmlNode.AddAttribute("guid", item.Value.Guid)
            xmlNode.AddAttribute("id", item.Value.Id)

            xmlNode.AddAttribute("Quote_Millesimali", ReplaceComma(item.Value.QMXEL))
            ' IIf with literal strings writes exactly "True" or "False" whatever the culture.
            xmlNode.AddAttribute("Elettrico_On_Site", IIf(item.Value.Enel.fEnergiaElettricaOnSite, "True", "False"))

            CreaEnergiaElettrica(xmlNode, item.Value.Enel)

        Next

        'Impianti
        xmlMete = xmlMete.NewChild("Impianto", "")

        ' Impianto is created under Energia_Elettrica after the loop, so it follows all Zona
        ' siblings; it gets the building guid but no id.
        xmlMete.AddAttribute("guid", DatiC.IDGenerali.Guid)

        xmlMete.AddAttribute("Elettrico_On_Site", IIf(DatiC.IEnel.fEnergiaElettricaOnSite, "True", "False"))

        CreaEnergiaElettrica(xmlMete, DatiC.IEnel)


        'energia primaria 
        xmlMete = xmlBui.NewChild("Fabbisogno_Energia_Primaria", Nothing)

        ' Same zone order as the electricity loop, so Zona nodes line up between the two sections.
        For Each item In DatiC.ZoneT

            xmlNode = xmlMete.NewChild("Zona", "")
            xmlNode.AddAttribute("guid", item.Value.Guid)
            xmlNode.AddAttribute("id", item.Value.Id)

            ' CStr formats with the current culture.
            xmlNode.AddAttribute("ApeConvenzionale", CStr(item.Value.ApeConvenzionale))

            CreaXMLEnergiaPrimaria(xmlNode, item.Value.FabbEp, item.Value.Epgl)

        Next

        'Impianti
        xmlMete = xmlMete.NewChild("Impianto", "")

        ' This Impianto node, unlike the electricity one, gets no attributes.
        CreaXMLEnergiaPrimaria(xmlMete, DatiC.IEp, DatiC.IEPgl)

        ' Building-wide totals and tags are appended last, after both per-zone sections.
        ScriviEnergiaPrimariaGlobale(xmlBui)

        ScriviTagEP(xmlBui)

    End Sub

    ''' <summary>
    ''' Writes the Edificio_Riferimento_Standard section; it has no electricity or primary-energy
    ''' blocks and ends with a per-zone calculation section.
    ''' </summary>
    Sub CreaXMLResErifstandard()

        ' After this assignment xmlOUTEr refers to xmlresER, so the section below and any later
        ' CreaXMLResErif or CreaXMLEdificioZero calls write into that document.
        xmlOUTEr = xmlresER

        Dim xmlBui As Chilkat.Xml
        Dim xmlMete As Chilkat.Xml
        Dim xmlBuiE As Chilkat.Xml
        Dim xmlNode As Chilkat.Xml

        xmlBuiE = xmlOUTEr.NewChild("Edificio_Riferimento_Standard", "")

        xmlBuiE.AddChildTree(xmlZoneNonClimatizzate_IU)
        xmlBuiE.AddChildTree(xmlZoneNonClimatizzate)

        ' Here xmlBui holds Edifici and xmlNode holds Edificio, unlike the other two builders, so
        ' the helpers below receive xmlNode.
        xmlBui = xmlBuiE.NewChild("Edifici", Nothing)

        xmlNode = xmlBui.NewChild("Edificio", Nothing)

        xmlNode.AddAttribute("id", DatiC.IDGenerali.Id)
        xmlNode.AddAttribute("guid", DatiC.IDGenerali.Guid)

        ScriviScambiTermici(xmlNode)

        ScriviDatiDimensionali(xmlNode)

        ScriviRapportoFabbisogno(xmlNode)

        xmlMete = xmlNode.NewChild("Durata_Stagione", "")
        Dim xmlDur As Chilkat.Xml

        xmlDur = xmlMete.NewChild("Riscaldamento", Nothing)

        Dim dsHeat As cStagione = DatiC.IStagione.dsH

        Dim xmlNodeC As Chilkat.Xml = xmlDur.NewChild("Calcolo", Nothing)

        xmlNodeC.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.1")
        xmlNodeC.NewChild("Data_Inizio", Format(dsHeat.gOn, "00") & "/" & Format(dsHeat.mOn, "00"))
        xmlNodeC.NewChild("Data_Fine", Format(dsHeat.gOff, "00") & "/" & Format(dsHeat.mOff, "00"))
        xmlNodeC.NewChild("Giorni_Attivazione", dsHeat.ng)

        dsHeat = Nothing

        Dim ds412 As cStagione = mCalcolo.mHeatingP412.ds

        xmlDur.NewChild("Origine_Dei_Dati", "Decreto Presidente Repubblica 412/1993")
        xmlDur.NewChild("Data_Inizio", Format(ds412.gOn, "00") & "/" & Format(ds412.mOn, "00"))
        xmlDur.NewChild("Data_Fine", Format(ds412.gOff, "00") & "/" & Format(ds412.mOff, "00"))
        xmlDur.NewChild("Giorni_Attivazione", ds412.ng)

        ds412 = Nothing

        Dim dsCool As cStagione = DatiC.IStagione.dsC

        xmlDur = xmlMete.NewChild("Raffrescamento", "")

        xmlDur.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.2")
        xmlDur.NewChild("Data_Inizio", Format(dsCool.gOn, "00") & "/" & Format(dsCool.mOn, "00"))
        xmlDur.NewChild("Data_Fine", Format(dsCool.gOff, "00") & "/" & Format(dsCool.mOff, "00"))
        xmlDur.NewChild("Giorni_Attivazione", dsCool.ng)

        dsCool = Nothing

        ScriviAcquaCaldaSaniataria(xmlNode, True)

        ScriviEnergiaTermicaUtileEffettiva(xmlNode)

        ScriviFabbisognoTermico(xmlNode, True)

        ' xmlBui is reused for a node that is a sibling of Edifici, not a child of it.
        xmlBui = xmlBuiE.NewChild("Calcolo_Edificio_Riferimento_Standard", Nothing)

        For Each item In DatiC.ZoneT

            ' These Zona nodes carry only the guid, without the id used in the other sections.
            xmlNode = xmlBui.NewChild("Zona", "")
            xmlNode.AddAttribute("guid", item.Value.Guid)

            ' Passes each zone's own EPcalc, heating, cooling and hot-water needs and Epgl to the
            ' shared writer.
            ScriviErifStandard(xmlNode, item.Value.EPcalc, item.Value.FabbRisc, item.Value.FabbRaff, item.Value.FabbACS, item.Value.Epgl)

        Next


        'Impianti
        xmlNode = xmlBui.NewChild("Edificio", "")
        ' The whole-building totals use DatiC's I-prefixed fields and go under a node named
        ' Edificio rather than Impianto.
        xmlNode.AddAttribute("guid", DatiC.IDGenerali.Guid)

        ScriviErifStandard(xmlNode, DatiC.IEPcalc, DatiC.IRisc, DatiC.IRaff, DatiC.IACS, DatiC.IEPgl)

    End Sub

    ''' <summary>
    ''' Matches CreaXMLResErif step by step except for the Edificio_Zero element name, and writes
    ''' into whatever xmlOUTEr refers to at call time.
    ''' </summary>
    Sub CreaXMLEdificioZero()

        Dim xmlBui As Chilkat.Xml
        Dim xmlMete As Chilkat.Xml
        Dim xmlBuiE As Chilkat.Xml
        Dim xmlNode As Chilkat.Xml

        ' Written as a sibling of any section the other builders already added to xmlOUTEr.
        xmlBuiE = xmlOUTEr.NewChild("Edificio_Zero", "")

        xmlBuiE.AddChildTree(xmlZoneNonClimatizzate_IU)
        xmlBuiE.AddChildTree(xmlZoneNonClimatizzate)

        xmlBui = xmlBuiE.NewChild("Edifici", Nothing).NewChild("Edificio", Nothing)

        xmlBui.AddAttribute("id", DatiC.IDGenerali.Id)
        xmlBui.AddAttribute("guid", DatiC.IDGenerali.Guid)

        ScriviScambiTermici(xmlBui)

        ScriviDatiDimensionali(xmlBui)

        ScriviRapportoFabbisogno(xmlBui)

        xmlMete = xmlBui.NewChild("Durata_Stagione", "")
        Dim xmlDur As Chilkat.Xml

        xmlDur = xmlMete.NewChild("Riscaldamento", Nothing)

        Dim dsHeat As cStagione = DatiC.IStagione.dsH

        Dim xmlNodeC As Chilkat.Xml = xmlDur.NewChild("Calcolo", Nothing)

        xmlNodeC.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.1")
        xmlNodeC.NewChild("Data_Inizio", Format(dsHeat.gOn, "00") & "/" & Format(dsHeat.mOn, "00"))
        xmlNodeC.NewChild("Data_Fine", Format(dsHeat.gOff, "00") & "/" & Format(dsHeat.mOff, "00"))
        ' ng is passed straight to NewChild as the element content, with no formatting applied.
        xmlNodeC.NewChild("Giorni_Attivazione", dsHeat.ng)

        dsHeat = Nothing

        Dim ds412 As cStagione = mCalcolo.mHeatingP412.ds

        xmlDur.NewChild("Origine_Dei_Dati", "Decreto Presidente Repubblica 412/1993")
        xmlDur.NewChild("Data_Inizio", Format(ds412.gOn, "00") & "/" & Format(ds412.mOn, "00"))
        xmlDur.NewChild("Data_Fine", Format(ds412.gOff, "00") & "/" & Format(ds412.mOff, "00"))

        xmlDur.NewChild("Giorni_Attivazione", ds412.ng)

        ds412 = Nothing

        Dim dsCool As cStagione = DatiC.IStagione.dsC

        xmlDur = xmlMete.NewChild("Raffrescamento", "")

        xmlDur.NewChild("Origine_Dei_Dati", "Calcolo secondo UNI/TS 11300-1:2014 10.2")
        xmlDur.NewChild("Data_Inizio", Format(dsCool.gOn, "00") & "/" & Format(dsCool.mOn, "00"))
        xmlDur.NewChild("Data_Fine", Format(dsCool.gOff, "00") & "/" & Format(dsCool.mOff, "00"))

        xmlDur.NewChild("Giorni_Attivazione", dsCool.ng)

        dsCool = Nothing

        ScriviAcquaCaldaSaniataria(xmlBui, True)

        ScriviEnergiaTermicaUtileEffettiva(xmlBui)

        ScriviFabbisognoTermico(xmlBui, True)

        'energia elettrica 
        xmlMete = xmlBui.NewChild("Energia_Elettrica", Nothing)

        For Each item In DatiC.ZoneT

            xmlNode = xmlMete.NewChild("Zona", "")
            xmlNode.AddAttribute("guid", item.Value.Guid)
            xmlNode.AddAttribute("id", item.Value.Id)

            ' Same per-zone attributes as the reference building, so both sections read the same
            ' zone fields.
            xmlNode.AddAttribute("Quote_Millesimali", ReplaceComma(item.Value.QMXEL))
            xmlNode.AddAttribute("Elettrico_On_Site", IIf(item.Value.Enel.fEnergiaElettricaOnSite, "True", "False"))

            CreaEnergiaElettrica(xmlNode, item.Value.Enel)

        Next

        'Impianti
        xmlMete = xmlMete.NewChild("Impianto", "")

        ' Only the electricity Impianto carries the building guid and on-site flag.
        xmlMete.AddAttribute("guid", DatiC.IDGenerali.Guid)

        xmlMete.AddAttribute("Elettrico_On_Site", IIf(DatiC.IEnel.fEnergiaElettricaOnSite, "True", "False"))

        CreaEnergiaElettrica(xmlMete, DatiC.IEnel)


        'energia primaria 
        xmlMete = xmlBui.NewChild("Fabbisogno_Energia_Primaria", Nothing)

        For Each item In DatiC.ZoneT

            xmlNode = xmlMete.NewChild("Zona", "")
            xmlNode.AddAttribute("guid", item.Value.Guid)
            xmlNode.AddAttribute("id", item.Value.Id)

            xmlNode.AddAttribute("ApeConvenzionale", CStr(item.Value.ApeConvenzionale))

            CreaXMLEnergiaPrimaria(xmlNode, item.Value.FabbEp, item.Value.Epgl)

        Next

        'Impianti
        xmlMete = xmlMete.NewChild("Impianto", "")

        ' Building-level primary energy comes from DatiC.IEp and DatiC.IEPgl rather than from
        ' summing the Zona nodes here.
        CreaXMLEnergiaPrimaria(xmlMete, DatiC.IEp, DatiC.IEPgl)

        ScriviEnergiaPrimariaGlobale(xmlBui)

        ' Tags are written last, after the global primary energy block.
        ScriviTagEP(xmlBui)

    End Sub


End Module
