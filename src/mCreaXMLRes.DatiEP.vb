' Writes one energy-performance record into a Chilkat XML node. General fields come first, then a
' services block copied from the module-level xmlProgetto document, then one child per service
' (heating, cooling, hot water, lighting, transport, ventilation). Every numeric field is passed
' through ReplaceComma before it is written. The services block is taken from the zone whose guid
' attribute equals sguid when sezione is "Zona", and from the building's general data otherwise.
' xmlProgetto must already be loaded before the call.
Option Compare Text
Imports Chilkat
Partial Module mCreaXMLRes

    ''' <summary>
    ''' Appends children to xn3 in a fixed order and removes nothing, so calling it twice on the
    ''' same node adds the whole block twice. item supplies all values, while sezione and sguid only
    ''' decide where the services block is read from.
    ''' </summary>
    Private Sub CreaXmlEP(ByVal xn3 As Chilkat.Xml, ByVal item As DatiEP, ByVal sezione As String, ByVal sguid As String)


        xn3.NewChild("Volume_Lordo", ReplaceComma(item.VolumeL))
        ' xn4 is reused as the current section node and is reassigned before each later group, so
        ' each NewChild call goes under the most recent section.
        Dim xn4 As Chilkat.Xml = xn3.NewChild("Destinazione_Uso", "")
        xn4.NewChild("Codice", item.DestinazioneUsoCod)
        xn4.NewChild("Descrizione", item.DestinazioneUsoDesc)

        xn3.NewChild("Unita_Misura_KWH", item.UMKWH)
        xn3.NewChild("Unita_Misura_CO2", item.UMCO2)
        xn3.NewChild("Superficie_Volume_Descrizione", item.SUoVolDescr)
        xn3.NewChild("Superficie_Volume_UM", item.SUoVolUm)

        ' This element gets no value of its own; its content comes from the services node copied
        ' below.
        xn4 = xn3.NewChild("Servizi_Energetici", Nothing)
        ' Option Compare Text makes this comparison case-insensitive, so "zona" or "ZONA" also
        ' picks the zone branch. Any other string, including an empty one, falls through to the
        ' building-level copy.
        If sezione = "Zona" Then
            ' Lookup is by the zone's guid attribute, not by position. A Zona carrying sguid must
            ' exist, because the result is dereferenced on the next line without a check.
            Dim xnZone = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone")
            Dim xZona = xnZone.SearchForAttribute(xnZone, "Zona", "guid", sguid)
            Dim xZonaS As New Chilkat.Xml
            ' Reloading the zone's XML into a separate document makes the FindChild path below
            ' resolve from the zone root, independent of its place in the project tree.
            xZonaS.LoadXml(xZona.GetXml())
            ' In Chilkat, "|" separates path steps, so this finds Servizi_Inclusi under
            ' Dati_Generali.
            Dim xZS As Chilkat.Xml = xZonaS.FindChild("Dati_Generali|Servizi_Inclusi")
            XMLCopyChildTree(xZS, xn4)
        Else
            Dim xZS As New Chilkat.Xml
            ' Same copy step as the zone branch, but the path runs from the project root to the
            ' building's own Dati_Generali.
            xZS.LoadXml(xmlProgetto.FindChild("Edifici|Edificio|Dati_Generali|Servizi_Inclusi").GetXml())
            XMLCopyChildTree(xZS, xn4)
        End If

        'servizi specifici
        xn4 = xn3.NewChild("Riscaldamento", "")
        ' Incluso is written as the literal text "True" or "False" for every service, whether or
        ' not the service is present.
        xn4.NewChild("Incluso", IIf(item.fRiscaldamento.presente = True, "True", "False"))
        ' Heating writes all of its fields unconditionally, unlike the other services, so absent
        ' heating still produces every element with whatever values item holds.
        xn4.NewChild("Superficie_Disperdente", ReplaceComma(item.fRiscaldamento.SuperficieDisperdente))
        xn4.NewChild("Suh", ReplaceComma(item.fRiscaldamento.SuperficieUtile))
        xn4.NewChild("Volume_Lordo", ReplaceComma(item.fRiscaldamento.VolumeL))
        xn4.NewChild("Rapporto_SV", ReplaceComma(item.fRiscaldamento.SVRAtio))
        xn4.NewChild("Rapporto_Strasparente_Su", ReplaceComma(item.fRiscaldamento.RapportoStrapSu))
        xn4.NewChild("Quota_Millesimale", ReplaceComma(item.fRiscaldamento.QM))
        xn4.NewChild("Qhi", ReplaceComma(item.fRiscaldamento.Q))
        xn4.NewChild("Qh_eff", ReplaceComma(item.fRiscaldamento.Qeff))
        xn4.NewChild("Epiinvol", ReplaceComma(item.fRiscaldamento.Epinvol))
        ' Carries the same SuperficieUtile value already written as Suh, so the element appears
        ' under both tags.
        xn4.NewChild("Superficie_Utile", ReplaceComma(item.fRiscaldamento.SuperficieUtile))
        xn4.NewChild("QHren", ReplaceComma(item.fRiscaldamento.Qren))
        xn4.NewChild("QHelren", ReplaceComma(item.fRiscaldamento.Qelren))
        xn4.NewChild("QPnren", ReplaceComma(item.fRiscaldamento.Qpnren))
        xn4.NewChild("EP", ReplaceComma(item.fRiscaldamento.Epnren))
        xn4.NewChild("Etae", ReplaceComma(item.fRiscaldamento.EtaE))
        xn4.NewChild("Etac", ReplaceComma(item.fRiscaldamento.EtaC))
        xn4.NewChild("Etad", ReplaceComma(item.fRiscaldamento.EtaD))
        xn4.NewChild("Etag", ReplaceComma(item.fRiscaldamento.EtaG))
        xn4.NewChild("Etagms", ReplaceComma(item.fRiscaldamento.Etagms))
        xn4.NewChild("QPren", ReplaceComma(item.fRiscaldamento.QPren))
        xn4.NewChild("EPren", ReplaceComma(item.fRiscaldamento.Epren))
        xn4.NewChild("QPtot", ReplaceComma(item.fRiscaldamento.QPtot))
        xn4.NewChild("EPtot", ReplaceComma(item.fRiscaldamento.Eptot))
        xn4.NewChild("QR", ReplaceComma(item.fRiscaldamento.QR))

        ' Cooling is a hybrid: the eight fields before the If are always written, and the rest
        ' only when presente is True.
        xn4 = xn3.NewChild("Raffrescamento", "")
        xn4.NewChild("Incluso", IIf(item.fRaffrescamento.presente = True, "True", "False"))
        xn4.NewChild("Superficie_Disperdente", ReplaceComma(item.fRaffrescamento.SuperficieDisperdente))
        xn4.NewChild("Suc", ReplaceComma(item.fRaffrescamento.SuperficieUtile))
        xn4.NewChild("Volume_Lordo", ReplaceComma(item.fRaffrescamento.VolumeL))
        xn4.NewChild("Quota_Millesimale", ReplaceComma(item.fRaffrescamento.QM))
        xn4.NewChild("Qc", ReplaceComma(item.fRaffrescamento.Q))
        xn4.NewChild("Qc_Eff", ReplaceComma(item.fRaffrescamento.Qeff))
        xn4.NewChild("Epeinvol", ReplaceComma(item.fRaffrescamento.Epinvol))
        ' When cooling is absent, the element ends after Epeinvol with no energy totals.
        If item.fRaffrescamento.presente = True Then
            xn4.NewChild("Superficie_Utile", ReplaceComma(item.fRaffrescamento.SuperficieUtile))
            xn4.NewChild("QCren", ReplaceComma(item.fRaffrescamento.Qren))
            xn4.NewChild("QCelren", ReplaceComma(item.fRaffrescamento.Qelren))
            xn4.NewChild("QPnren", ReplaceComma(item.fRaffrescamento.Qpnren))
            xn4.NewChild("EP", ReplaceComma(item.fRaffrescamento.Epnren))
            xn4.NewChild("Etagms", ReplaceComma(item.fRaffrescamento.Etagms))
            xn4.NewChild("QPren", ReplaceComma(item.fRaffrescamento.QPren))
            xn4.NewChild("EPren", ReplaceComma(item.fRaffrescamento.Epren))
            xn4.NewChild("QPtot", ReplaceComma(item.fRaffrescamento.QPtot))
            xn4.NewChild("EPtot", ReplaceComma(item.fRaffrescamento.Eptot))
            xn4.NewChild("QR", ReplaceComma(item.fRaffrescamento.QR))
        End If

        ' From here on, each service writes only Incluso when it is absent, and its detail fields
        ' only when presente is True.
        xn4 = xn3.NewChild("Acqua_Calda_Sanitaria", "")
        xn4.NewChild("Incluso", IIf(item.fACS.presente = True, "True", "False"))
        If item.fACS.presente = True Then
            xn4.NewChild("Quota_Millesimale", ReplaceComma(item.fACS.QM))
            xn4.NewChild("QpW", ReplaceComma(item.fACS.Q))
            xn4.NewChild("QPnren", ReplaceComma(item.fACS.Qpnren))
            xn4.NewChild("Etagacs", ReplaceComma(item.fACS.Etagms))
            xn4.NewChild("QWren", ReplaceComma(item.fACS.Qren))
            xn4.NewChild("QWelren", ReplaceComma(item.fACS.Qelren))
            xn4.NewChild("Su", ReplaceComma(item.fACS.SuperficieUtile))
            xn4.NewChild("Volume_Lordo", ReplaceComma(item.fACS.VolumeL))
            ' The EPacs tag is filled from Epinvol, while EP below takes Epnren.
            xn4.NewChild("EPacs", ReplaceComma(item.fACS.Epinvol))
            xn4.NewChild("EP", ReplaceComma(item.fACS.Epnren))
            xn4.NewChild("QPren", ReplaceComma(item.fACS.QPren))
            xn4.NewChild("EPren", ReplaceComma(item.fACS.Epren))
            xn4.NewChild("QPtot", ReplaceComma(item.fACS.QPtot))
            xn4.NewChild("EPtot", ReplaceComma(item.fACS.Eptot))
            xn4.NewChild("QR", ReplaceComma(item.fACS.QR))
        End If

        ' Lighting has no volume or Q/Qeff figures; it starts from the millesimal share and the
        ' electric renewable quantity.
        xn4 = xn3.NewChild("Illuminazione", "")
        xn4.NewChild("Incluso", IIf(item.fIlluminazione.presente = True, "True", "False"))
        If item.fIlluminazione.presente = True Then
            xn4.NewChild("Quota_Millesimale", ReplaceComma(item.fIlluminazione.QM))
            xn4.NewChild("QLelren", ReplaceComma(item.fIlluminazione.Qelren))
            xn4.NewChild("QPnren", ReplaceComma(item.fIlluminazione.Qpnren))
            xn4.NewChild("Su", ReplaceComma(item.fIlluminazione.SuperficieUtile))
            xn4.NewChild("EP", ReplaceComma(item.fIlluminazione.Epnren))
            xn4.NewChild("QPren", ReplaceComma(item.fIlluminazione.QPren))
            xn4.NewChild("EPren", ReplaceComma(item.fIlluminazione.Epren))
            xn4.NewChild("QPtot", ReplaceComma(item.fIlluminazione.QPtot))
            xn4.NewChild("EPtot", ReplaceComma(item.fIlluminazione.Eptot))
        End If
        ' Transport follows the same field layout as lighting, with QTelren in place of QLelren.
        xn4 = xn3.NewChild("Trasporto", "")
        xn4.NewChild("Incluso", IIf(item.fTrasporto.presente = True, "True", "False"))
        If item.fTrasporto.presente = True Then
            xn4.NewChild("Quota_Millesimale", ReplaceComma(item.fTrasporto.QM))
            xn4.NewChild("QTelren", ReplaceComma(item.fTrasporto.Qelren))
            xn4.NewChild("QPnren", ReplaceComma(item.fTrasporto.Qpnren))
            xn4.NewChild("Su", ReplaceComma(item.fTrasporto.SuperficieUtile))
            xn4.NewChild("EP", ReplaceComma(item.fTrasporto.Epnren))
            xn4.NewChild("QPren", ReplaceComma(item.fTrasporto.QPren))
            xn4.NewChild("EPren", ReplaceComma(item.fTrasporto.Epren))
            xn4.NewChild("QPtot", ReplaceComma(item.fTrasporto.QPtot))
            xn4.NewChild("EPtot", ReplaceComma(item.fTrasporto.Eptot))
        End If
        xn4 = xn3.NewChild("Ventilazione", "")
        xn4.NewChild("Incluso", IIf(item.fVentilazione.presente = True, "True", "False"))
        If item.fVentilazione.presente = True Then
            xn4.NewChild("Quota_Millesimale", ReplaceComma(item.fVentilazione.QM))
            xn4.NewChild("QVelren", ReplaceComma(item.fVentilazione.Qelren))
            xn4.NewChild("QPnren", ReplaceComma(item.fVentilazione.Qpnren))
            xn4.NewChild("Su", ReplaceComma(item.fVentilazione.SuperficieUtile))
            xn4.NewChild("EP", ReplaceComma(item.fVentilazione.Epnren))
            ' The tag here is Qren, while its value comes from QPren, the field that other
            ' services write under QPren.
            xn4.NewChild("Qren", ReplaceComma(item.fVentilazione.QPren))
            xn4.NewChild("EPren", ReplaceComma(item.fVentilazione.Epren))
            xn4.NewChild("QPtot", ReplaceComma(item.fVentilazione.QPtot))
            xn4.NewChild("EPtot", ReplaceComma(item.fVentilazione.Eptot))
        End If
    End Sub


End Module
