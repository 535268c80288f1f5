' Writes computed energy-performance results into Chilkat XML trees: per-zone and building or
' plant totals for primary energy, fuel and electricity use, FER checks and surface data. Each of
' the three writers gets a parent node and adds one container element under it. It then walks
' DatiC.ZoneT to emit one Zona element per zone, followed by a single aggregate element read from
' the DatiC totals. The data comes from shared state not passed as parameters (DatiC, DClimatici,
' xmlProgetto), which must be filled before these calls, and numeric fields pass through
' ReplaceComma before becoming element text. Because NewChild appends, element order in the output
' follows call order.
Imports Chilkat

Partial Module mCreaXMLRes
    ''' <summary>
    ''' Builds the EP element. For each zone it writes a Zona element with the CreaXmlEP output, a
    ''' Globale block of four fuel groups and six electricity values, then the FER data and the
    ''' Verifica flag. After the loop it adds the climate data, the results of two XMLCopyTree calls
    ''' and an Edificio element with the zone layout. With two zones, EP gets two Zona children,
    ''' then Zona_Climatica, Gradi_Giorno, the copied content and Edificio.
    ''' </summary>
    Private Sub ScriviTagEP(xnE As Chilkat.Xml)
        Dim xnZ, xnEPgl, xnCons As Xml
        ' Content Nothing makes this a pure container; every element written later in this method
        ' hangs beneath it.
        Dim xnz0 As Xml = xnE.NewChild("EP", Nothing)
        ' ZoneT is enumerated as key/value pairs and read through Zona.Value; an empty ZoneT skips
        ' straight to the climate and building part.
        For Each Zona In DatiC.ZoneT
            xnZ = xnz0.NewChild("Zona", "")
            xnZ.AddAttribute("guid", Zona.Value.Guid)
            xnZ.AddAttribute("id", Zona.Value.Id)
            xnZ.AddAttribute("ApeConvenzionale", Zona.Value.ApeConvenzionale)
            ' The "Zona" label and the zone Guid are passed to CreaXmlEP; the building call
            ' further down passes "Edificio" and an empty Guid instead.
            CreaXmlEP(xnZ, Zona.Value.EPcalc, "Zona", Zona.Value.Guid)
            ' Globale is created after CreaXmlEP, so it follows whatever that helper appended
            ' among the zone's children.
            xnEPgl = xnZ.NewChild("Globale", "")
            CreaXmlEPgl(xnEPgl, Zona.Value.Epgl)
            ' Each fuel container is added even when its dictionary is empty, so all four
            ' Consumo_Combustibile_* elements are always present. With two fuels used for heating,
            ' this one gets two Vettore_Energetico children.
            xnCons = xnEPgl.NewChild("Consumo_Combustibile_Riscaldamento", "")
            ' Inside the With block every NewChild hangs off the new Vettore_Energetico element;
            ' the five children come from one consumo value, and the dictionary key itself is not
            ' written.
            For Each xC As KeyValuePair(Of String, consumo) In Zona.Value.EPcalc.fRiscaldamento.Consumo
                With xnCons.NewChild("Vettore_Energetico", "")
                    .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                    .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                    .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                    .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                    .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
                End With
            Next
            ' Hot-water fuel use comes from fACS, with the same five-field layout as heating.
            xnCons = xnEPgl.NewChild("Consumo_Combustibile_ACS", "")
            For Each xC As KeyValuePair(Of String, consumo) In Zona.Value.EPcalc.fACS.Consumo
                With xnCons.NewChild("Vettore_Energetico", "")
                    .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                    .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                    .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                    .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                    .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
                End With
            Next
            ' Cooling fuel use comes from fRaffrescamento.
            xnCons = xnEPgl.NewChild("Consumo_Combustibile_Raffrescamento", "")
            For Each xC As KeyValuePair(Of String, consumo) In Zona.Value.EPcalc.fRaffrescamento.Consumo
                With xnCons.NewChild("Vettore_Energetico", "")
                    .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                    .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                    .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                    .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                    .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
                End With
            Next
            ' Unlike the three service groups, the total reads ConsumoTOT directly off EPcalc
            ' rather than from a per-service sub-object.
            xnCons = xnEPgl.NewChild("Consumo_Combustibile_Totale", "")
            For Each xC As KeyValuePair(Of String, consumo) In Zona.Value.EPcalc.ConsumoTOT
                With xnCons.NewChild("Vettore_Energetico", "")
                    .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                    .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                    .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                    .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                    .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
                End With
            Next
            ' Electricity is written as six flat elements under Globale, one per service, after
            ' the fuel groups; lighting, ventilation and transport appear only here, with no fuel
            ' group.
            xnEPgl.NewChild("Consumo_Energia_Elettrica_Riscaldamento", ReplaceComma(Zona.Value.EPcalc.fRiscaldamento.consumoENEL))
            xnEPgl.NewChild("Consumo_Energia_Elettrica_ACS", ReplaceComma(Zona.Value.EPcalc.fACS.consumoENEL))
            xnEPgl.NewChild("Consumo_Energia_Elettrica_Raffrescamento", ReplaceComma(Zona.Value.EPcalc.fRaffrescamento.consumoENEL))
            xnEPgl.NewChild("Consumo_Energia_Elettrica_Illuminazione", ReplaceComma(Zona.Value.EPcalc.fIlluminazione.consumoENEL))
            xnEPgl.NewChild("Consumo_Energia_Elettrica_Ventilazione", ReplaceComma(Zona.Value.EPcalc.fVentilazione.consumoENEL))
            xnEPgl.NewChild("Consumo_Energia_Elettrica_Trasporto", ReplaceComma(Zona.Value.EPcalc.fTrasporto.consumoENEL))

            ' FER data and EZero are read again from ZoneT by the zone Guid rather than from
            ' Zona.Value; CreaFer also appends Potenza and Pannelli to the zone element itself.
            CreaFer(xnZ, DatiC.ZoneT(Zona.Value.Guid).Fer)
            xnZ.NewChild("Verifica", DatiC.ZoneT(Zona.Value.Guid).EZero)
        Next
        ' These are written once, after all zones, so they follow the last Zona; the returned
        ' nodes are not used afterwards.
        xnZ = xnz0.NewChild("Zona_Climatica", DClimatici.pZonaClimatica)
        xnZ = xnz0.NewChild("Gradi_Giorno", DClimatici.gradigiorno)
        ' FindChild takes a pipe-separated tag path below xmlProgetto; the node found is handed to
        ' XMLCopyTree with EP as the target.
        Dim pxnEnergiaPrimaria As Chilkat.Xml = xmlProgetto.FindChild("Dati_Generali|Calcolo_Prestazione_Energetica")
        XMLCopyTree(pxnEnergiaPrimaria, xnz0)

        ' The variable is reused for a second path, and the order of the two copy calls decides
        ' the order of the copied content under EP.
        pxnEnergiaPrimaria = xmlProgetto.FindChild("Dati_Generali|Ambito_Intervento")
        XMLCopyTree(pxnEnergiaPrimaria, xnz0)

        ' The building element repeats the zone layout but draws every value from the I-prefixed
        ' totals on DatiC.
        xnZ = xnz0.NewChild("Edificio", "")
        xnZ.AddAttribute("guid", DatiC.IDGenerali.Guid)
        ' id is written empty; unlike a zone, the building element gets no ApeConvenzionale
        ' attribute.
        xnZ.AddAttribute("id", "")

        CreaXmlEP(xnZ, DatiC.IEPcalc, "Edificio", "")
        xnEPgl = xnZ.NewChild("Globale", "")
        CreaXmlEPgl(xnEPgl, DatiC.IEPgl)
        ' The four fuel groups below mirror the per-zone loops but read IEPcalc instead of a
        ' zone's EPcalc.
        xnCons = xnEPgl.NewChild("Consumo_Combustibile_Riscaldamento", "")
        For Each xC As KeyValuePair(Of String, consumo) In DatiC.IEPcalc.fRiscaldamento.Consumo
            With xnCons.NewChild("Vettore_Energetico", "")
                .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
            End With
        Next
        xnCons = xnEPgl.NewChild("Consumo_Combustibile_ACS", "")
        For Each xC As KeyValuePair(Of String, consumo) In DatiC.IEPcalc.fACS.Consumo
            With xnCons.NewChild("Vettore_Energetico", "")
                .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
            End With
        Next
        xnCons = xnEPgl.NewChild("Consumo_Combustibile_Raffrescamento", "")
        For Each xC As KeyValuePair(Of String, consumo) In DatiC.IEPcalc.fRaffrescamento.Consumo
            With xnCons.NewChild("Vettore_Energetico", "")
                .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
            End With
        Next
        xnCons = xnEPgl.NewChild("Consumo_Combustibile_Totale", "")
        For Each xC As KeyValuePair(Of String, consumo) In DatiC.IEPcalc.ConsumoTOT
            With xnCons.NewChild("Vettore_Energetico", "")
                .NewChild("Combustibile_id192", xC.Value.combustibileId192)
                .NewChild("Combustibile_Descrizione", xC.Value.combustibileDescrizione)
                .NewChild("Combustibile_Unita_Misura", xC.Value.CombustibileUM)
                .NewChild("Combustibile_Consumo", ReplaceComma(xC.Value.CombustibileConsumo))
                .NewChild("ApeConvenzionale", ReplaceComma(xC.Value.ApeConvenzionale))
            End With
        Next

        ' Building electricity totals are written in the same service order as the zone ones.
        xnEPgl.NewChild("Consumo_Energia_Elettrica_Riscaldamento", ReplaceComma(DatiC.IEPcalc.fRiscaldamento.consumoENEL))
        xnEPgl.NewChild("Consumo_Energia_Elettrica_ACS", ReplaceComma(DatiC.IEPcalc.fACS.consumoENEL))
        xnEPgl.NewChild("Consumo_Energia_Elettrica_Raffrescamento", ReplaceComma(DatiC.IEPcalc.fRaffrescamento.consumoENEL))
        xnEPgl.NewChild("Consumo_Energia_Elettrica_Illuminazione", ReplaceComma(DatiC.IEPcalc.fIlluminazione.consumoENEL))
        xnEPgl.NewChild("Consumo_Energia_Elettrica_Ventilazione", ReplaceComma(DatiC.IEPcalc.fVentilazione.consumoENEL))
        xnEPgl.NewChild("Consumo_Energia_Elettrica_Trasporto", ReplaceComma(DatiC.IEPcalc.fTrasporto.consumoENEL))

        ' IFer and EZero are read directly from DatiC here, whereas zones take them from their
        ' ZoneT entries.
        CreaFer(xnZ, DatiC.IFer)
        xnZ.NewChild("Verifica", DatiC.EZero)
    End Sub
    ''' <summary>
    ''' Writes a FER element with six Qp values in ren/tot pairs for H, W and C, then two coverage
    ''' blocks. Potenza and Pannelli are added to the node passed in, as siblings of FER, not inside
    ''' it.
    ''' </summary>
    Private Sub CreaFer(xnz As Chilkat.Xml, ByVal Fer As cFer)
        Dim xnFer, xnfercop As Xml
        xnFer = xnz.NewChild("FER", Nothing)

        xnFer.NewChild("QpHren", ReplaceComma(Fer.Qphren))
        xnFer.NewChild("QpHtot", ReplaceComma(Fer.Qphtot))
        xnFer.NewChild("QpWren", ReplaceComma(Fer.Qpwren))
        xnFer.NewChild("QpWtot", ReplaceComma(Fer.Qpwtot))
        xnFer.NewChild("QpCren", ReplaceComma(Fer.Qpcren))
        xnFer.NewChild("QpCtot", ReplaceComma(Fer.Qpctot))

        ' Copertura_ACS and Copertura_Globale have the same three children: QR, QR_limite and
        ' Verifica_QR; the Verifica_QR values are written without ReplaceComma.
        xnfercop = xnFer.NewChild("Copertura_ACS", Nothing)
        xnfercop.NewChild("QR", ReplaceComma(Fer.QRW))
        xnfercop.NewChild("QR_limite", ReplaceComma(Fer.QRWlim))
        xnfercop.NewChild("Verifica_QR", Fer.QRWVerifica)
        xnfercop = xnFer.NewChild("Copertura_Globale", Nothing)
        xnfercop.NewChild("QR", ReplaceComma(Fer.QRT))
        xnfercop.NewChild("QR_limite", ReplaceComma(Fer.QRTlim))
        xnfercop.NewChild("Verifica_QR", Fer.QRtVerifica)

        ' The string literals make the element text exactly True or False, whatever the default
        ' formatting of the flag would be.
        xnz.NewChild("Potenza", IIf(Fer.Potenza, "True", "False"))
        xnz.NewChild("Pannelli", IIf(Fer.Pannelli, "True", "False"))
    End Sub

    ''' <summary>
    ''' Builds Fabbisogno_Energia_Primaria_Globale. Each zone gets optional apec figures, its six
    ''' primary-energy values through CreaEnergiaPrimariaGlobale and its total fuel list. One
    ''' Impianto element follows with the same content from the plant totals, but it has no
    ''' attributes and no conditional block.
    ''' </summary>
    Private Sub ScriviEnergiaPrimariaGlobale(xnE As Chilkat.Xml)

        Dim xnEP As Xml = xnE.NewChild("Fabbisogno_Energia_Primaria_Globale", Nothing)
        For Each Zona In DatiC.ZoneT
            Dim xnZ As Xml = xnEP.NewChild("Zona", "")
            xnZ.AddAttribute("guid", Zona.Value.Guid)
            xnZ.AddAttribute("id", Zona.Value.Id)
            xnZ.AddAttribute("ApeConvenzionale", Zona.Value.ApeConvenzionale)
            ' The nested block is written only for zones whose ApeConvenzionale flag is False; a
            ' zone with True carries the flag only as an attribute. The block pairs Qht and Qct
            ' with six electricity figures from apec.consumoenel.
            If Zona.Value.ApeConvenzionale = False Then
                With xnZ.NewChild("ApeConvenzionale", "")
                    .NewChild("Qht", ReplaceComma(Zona.Value.FabbEp.apec.Qht))
                    .NewChild("Consumo_Energia_Elettrica_Riscaldamento", ReplaceComma(Zona.Value.FabbEp.apec.consumoenel.CEnelH))
                    .NewChild("Consumo_Energia_Elettrica_ACS", ReplaceComma(Zona.Value.FabbEp.apec.consumoenel.CEnelW))
                    .NewChild("Qct", ReplaceComma(Zona.Value.FabbEp.apec.Qct))
                    .NewChild("Consumo_Energia_Elettrica_Raffrescamento", ReplaceComma(Zona.Value.FabbEp.apec.consumoenel.CEnelC))
                    .NewChild("Consumo_Energia_Elettrica_Ventilazione", ReplaceComma(Zona.Value.FabbEp.apec.consumoenel.CEnelV))
                    .NewChild("Consumo_Energia_Elettrica_Illuminazione", ReplaceComma(Zona.Value.FabbEp.apec.consumoenel.CEnelL))
                    .NewChild("Consumo_Energia_Elettrica_Trasporto", ReplaceComma(Zona.Value.FabbEp.apec.consumoenel.CEnelT))
                End With
            End If
            ' Arguments are positional, so this H, C, W, V, L, T order must match
            ' CreaEnergiaPrimariaGlobale's parameter list; the plant call below keeps the same
            ' order.
            CreaEnergiaPrimariaGlobale(xnZ, Zona.Value.EPH, Zona.Value.EPC, Zona.Value.EPW, Zona.Value.EPV, Zona.Value.EPL, Zona.Value.EPT)
            ' In the nested With, the inner dot binds to Vettore_Energetico, so the five fields go
            ' under each entry and not on the container; an empty EPglobale.Consumo leaves the
            ' container empty.
            With xnZ.NewChild("Consumo_Combustibile_Totale", "")
                For Each e As KeyValuePair(Of String, consumo) In Zona.Value.EPglobale.Consumo
                    With .NewChild("Vettore_Energetico", "")
                        .NewChild("Combustibile_id192", e.Value.combustibileId192)
                        .NewChild("Combustibile_Descrizione", e.Value.combustibileDescrizione)
                        .NewChild("Combustibile_Unita_Misura", e.Value.CombustibileUM)
                        .NewChild("Combustibile_Consumo", ReplaceComma(e.Value.CombustibileConsumo))
                        .NewChild("ApeConvenzionale", ReplaceComma(e.Value.ApeConvenzionale))
                    End With
                Next
            End With
        Next
        ' The plant-level element comes after every zone and takes its values from the IEPgl*
        ' fields and IEPglobale.
        Dim xnI As Xml = xnEP.NewChild("Impianto", "")
        CreaEnergiaPrimariaGlobale(xnI, DatiC.IEPglH, DatiC.IEPglC, DatiC.IEPglW, DatiC.IEPglV, DatiC.IEPglL, DatiC.IEPglT)
        With xnI.NewChild("Consumo_Combustibile_Totale", "")
            For Each e As KeyValuePair(Of String, consumo) In DatiC.IEPglobale.Consumo
                With .NewChild("Vettore_Energetico", "")
                    .NewChild("Combustibile_id192", e.Value.combustibileId192)
                    .NewChild("Combustibile_Descrizione", e.Value.combustibileDescrizione)
                    .NewChild("Combustibile_Unita_Misura", e.Value.CombustibileUM)
                    .NewChild("Combustibile_Consumo", ReplaceComma(e.Value.CombustibileConsumo))
                    .NewChild("ApeConvenzionale", ReplaceComma(e.Value.ApeConvenzionale))
                End With
            Next
        End With

    End Sub
    ''' <summary>
    ''' Writes Dati_Dimensionali with two sections, Superficie_Disperdente and Superficie_Utile.
    ''' Each section lists every zone and then one Impianto element from DatiC.IDim. xnFZ holds the
    ''' current section node.
    ''' </summary>
    Public Sub ScriviDatiDimensionali(xne As Chilkat.Xml)
        Dim xnz As Xml = xne.NewChild("Dati_Dimensionali", "")
        Dim xnFZ As Xml = xnz.NewChild("Superficie_Disperdente", "")
        For Each zona In DatiC.ZoneT
            With xnFZ.NewChild("Zona", "")
                .AddAttribute("guid", zona.Value.Guid)
                .AddAttribute("id", zona.Value.Id)
                ' Sdh and Awh come from the zone's DDim; the ApeConvenzionale child holds
                ' ApeconvSdh.
                .NewChild("Sdh", ReplaceComma(zona.Value.DDim.Sdh))
                .NewChild("Awh", ReplaceComma(zona.Value.DDim.Awh))
                .NewChild("ApeConvenzionale", ReplaceComma(zona.Value.DDim.ApeconvSdh))
            End With
        Next
        ' Impianto closes the section after all zones and carries no guid or id.
        With xnFZ.NewChild("Impianto", "")
            .NewChild("Sdh", ReplaceComma(DatiC.IDim.Sdh))
            .NewChild("Awh", ReplaceComma(DatiC.IDim.Awh))
            .NewChild("ApeConvenzionale", ReplaceComma(DatiC.IDim.ApeconvSdh))
        End With
        ' Reassigning xnFZ sends later children to the new section; Superficie_Disperdente is
        ' complete by this point.
        xnFZ = xnz.NewChild("Superficie_Utile", "")
        For Each zona In DatiC.ZoneT
            With xnFZ.NewChild("Zona", "")
                .AddAttribute("guid", zona.Value.Guid)
                .AddAttribute("id", zona.Value.Id)
                ' Nine surface values are written per zone; in this section the zone element has
                ' no ApeConvenzionale child.
                .NewChild("SuHnd", ReplaceComma(zona.Value.DDim.SUHnd))
                .NewChild("SuCnd", ReplaceComma(zona.Value.DDim.SUCnd))
                .NewChild("SuEP", ReplaceComma(zona.Value.DDim.SUEP))
                .NewChild("Suh", ReplaceComma(zona.Value.DDim.SUH))
                .NewChild("Suc", ReplaceComma(zona.Value.DDim.SUc))
                .NewChild("SuW", ReplaceComma(zona.Value.DDim.SUW))
                .NewChild("SuV", ReplaceComma(zona.Value.DDim.SUV))
                .NewChild("SuL", ReplaceComma(zona.Value.DDim.SUL))
                .NewChild("SuT", ReplaceComma(zona.Value.DDim.SUT))

            End With
        Next

        With xnFZ.NewChild("Impianto", "")
            .NewChild("SuHnd", ReplaceComma(DatiC.IDim.SUHnd))
            .NewChild("SuCnd", ReplaceComma(DatiC.IDim.SUCnd))
            .NewChild("SuEP", ReplaceComma(DatiC.IDim.SUEP))
            .NewChild("Suh", ReplaceComma(DatiC.IDim.SUH))
            .NewChild("Suc", ReplaceComma(DatiC.IDim.SUc))
            .NewChild("SuW", ReplaceComma(DatiC.IDim.SUW))
            .NewChild("SuV", ReplaceComma(DatiC.IDim.SUV))
            .NewChild("SuL", ReplaceComma(DatiC.IDim.SUL))
            .NewChild("SuT", ReplaceComma(DatiC.IDim.SUT))
            ' Only the Impianto entry of Superficie_Utile gets ApeconvSU, so it has ten children
            ' against a zone's nine.
            .NewChild("ApeConvenzionale", ReplaceComma(DatiC.IDim.ApeconvSU))
        End With
    End Sub

End Module
