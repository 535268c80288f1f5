Option Compare Text

Partial Module mEnergiaPrimaria

    ''' <summary>
    ''' Sums consumption and conventional primary energy per fuel over heating, hot water and
    ''' cooling, adding auxiliary electricity to fuel 0. Fuel ids 0 to 12 are merged into one entry
    ''' each, while every id-13 entry stays a separate item. Any id outside 0 to 13, or a
    ''' non-numeric id other than "*99*", fails when it is used as an array index.
    ''' </summary>
    Public Function TotaliCombustibile(dlbAux As Double, dlbAuxAPEc As Double, ep As EnergiaPrimaria) As Dictionary(Of String, Consumo)
        'Calcolo dei totali per combustibile
        Dim vstrCombustibili(13) As String
        Dim vdlbCmb_Consumo(13) As Double
        Dim vdlbAPEc(13) As Double
        Dim vstrUM(13) As String
        Dim vstrCmb_Descr(13) As String
        Dim intId As Integer
        Dim dlbAPEc As Double
        Dim tmpConsumi As New Dictionary(Of String, Consumo)
        Dim AppoDict As KeyValuePair(Of String, Consumo)
        Dim AppoConsumo As Consumo

        For Each AppoDict In ep.ConsumoH
            ' Option Compare Text makes this comparison case-insensitive. "*99*" is routed to the
            ' separate-entry branch before it could be converted to an integer.
            If AppoDict.Value.combustibileId192 = "*99*" Then
                intId = 13
            Else
                intId = AppoDict.Value.combustibileId192
            End If
            ' Example: heating 100 m3 with APEc 1000 and hot water 40 m3 with APEc 400, both on
            ' fuel 2, give one entry of 140 m3 with APEc 1400.
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            If intId <> 13 Then
                vstrCombustibili(intId) = AppoDict.Value.combustibileId192
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                ' The description and unit are overwritten by each later entry for the same fuel,
                ' so the last source read wins (cooling over hot water over heating).
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                ' Each id-13 entry gets its own copy under a fresh key. Dictionary.Add throws if
                ' getGUID ever repeats a key.
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next
        For Each AppoDict In ep.ConsumoW
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            If AppoDict.Value.combustibileId192 = "*99*" Then
                intId = 13
            Else
                intId = AppoDict.Value.combustibileId192
            End If
            If intId <> 13 Then
                vstrCombustibili(intId) = AppoDict.Value.combustibileId192
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next
        For Each AppoDict In ep.ConsumoC
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            intId = AppoDict.Value.combustibileId192
            If intId <> 13 Then
                vstrCombustibili(intId) = AppoDict.Value.combustibileId192
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next

        'il caso entra quando il calcolo del verde non è attivo
        If dlbAux > 0 Then
            vstrCombustibili(0) = "0"
            vdlbCmb_Consumo(0) = vdlbCmb_Consumo(0) + dlbAux
            vdlbAPEc(0) = vdlbAPEc(0) + dlbAuxAPEc
            ' The defaults apply only when no heating, hot water or cooling entry already set a
            ' description or unit for fuel 0.
            If Len(vstrCmb_Descr(0)) = 0 Then vstrCmb_Descr(0) = "Energia elettrica"
            If Len(vstrUM(0)) = 0 Then vstrUM(0) = "kWh"
        End If
        ' Only fuels with a consumption above zero are listed. A fuel with zero or negative summed
        ' consumption is dropped even if its APEc is not zero.
        For intId = 0 To 13
            ' The id-13 items were added while reading the sources, so they enter the dictionary
            ' before the summed fuels.
            If vdlbCmb_Consumo(intId) > 0 Then
                Dim AppoConsumi As New Consumo
                AppoConsumi.combustibileId192 = vstrCombustibili(intId)
                AppoConsumi.combustibileDescrizione = vstrCmb_Descr(intId)
                AppoConsumi.CombustibileUM = vstrUM(intId)
                AppoConsumi.CombustibileConsumo = vdlbCmb_Consumo(intId)
                AppoConsumi.ApeConvenzionale = vdlbAPEc(intId)
                tmpConsumi.Add(getGUID, AppoConsumi)
                AppoConsumi = Nothing
            End If
        Next intId
        TotaliCombustibile = tmpConsumi
    End Function

    ''' <summary>
    ''' This does the same per-fuel summing as TotaliCombustibile, reading the Consumo collections
    ''' of fRiscaldamento, fACS and fRaffrescamento. Here the id is used directly as an integer, and
    ''' 13 is the only value kept as separate entries.
    ''' </summary>
    Public Function TotaliCombustibileDatiEp(dlbAux As Double, dlbAuxAPEc As Double, ep As DatiEP) As Dictionary(Of String, Consumo)
        'Calcolo dei totali per combustibile
        Dim vstrCombustibili(13) As Integer
        Dim vdlbCmb_Consumo(13) As Double
        Dim vdlbAPEc(13) As Double
        Dim vstrUM(13) As String
        Dim vstrCmb_Descr(13) As String
        Dim intId As Integer
        Dim dlbAPEc As Double
        Dim tmpConsumi As New Dictionary(Of String, Consumo)
        Dim AppoDict As KeyValuePair(Of String, Consumo)
        Dim AppoConsumo As Consumo

        For Each AppoDict In ep.fRiscaldamento.Consumo
            intId = AppoDict.Value.combustibileId192
            dlbAPEc = AppoDict.Value.ApeConvenzionale

            If intId <> 13 Then
                vstrCombustibili(intId) = intId
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                ' Later sources overwrite the description and unit for the same fuel, so hot water
                ' replaces heating and cooling replaces both.
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next
        For Each AppoDict In ep.fACS.Consumo
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            intId = AppoDict.Value.combustibileId192
            If intId <> 13 Then
                vstrCombustibili(intId) = intId
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next

        For Each AppoDict In ep.fRaffrescamento.Consumo
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            intId = AppoDict.Value.combustibileId192
            If intId <> 13 Then
                vstrCombustibili(intId) = intId
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next

        'il caso entra quando il calcolo del verde non è attivo
        If dlbAux > 0 Then
            vstrCombustibili(0) = 0
            vdlbCmb_Consumo(0) = vdlbCmb_Consumo(0) + dlbAux
            vdlbAPEc(0) = vdlbAPEc(0) + dlbAuxAPEc
            If Len(vstrCmb_Descr(0)) = 0 Then vstrCmb_Descr(0) = "Energia elettrica"
            If Len(vstrUM(0)) = 0 Then vstrUM(0) = "kWh"
        End If

        For intId = 0 To 13
            ' A summed fuel is listed only if its total consumption is above zero.
            If vdlbCmb_Consumo(intId) > 0 Then
                Dim AppoConsumi As New Consumo
                AppoConsumi.combustibileId192 = vstrCombustibili(intId)
                AppoConsumi.combustibileDescrizione = vstrCmb_Descr(intId)
                AppoConsumi.CombustibileUM = vstrUM(intId)
                AppoConsumi.CombustibileConsumo = vdlbCmb_Consumo(intId)
                AppoConsumi.ApeConvenzionale = vdlbAPEc(intId)

                tmpConsumi.Add(getGUID, AppoConsumi)
                AppoConsumi = Nothing
            End If
        Next intId

        TotaliCombustibileDatiEp = tmpConsumi
    End Function

    ''' <summary>
    ''' This does the same per-fuel summing over three EPGlobale results. They are read in the order
    ''' eph, epw, epc, so for a shared fuel the description and unit from epc win.
    ''' </summary>
    Public Function TotaliCombustibileEpgl(dlbAux As Double, dlbAuxAPEc As Double, eph As EPGlobale, epc As EPGlobale, epw As EPGlobale) As Dictionary(Of String, Consumo)
        'Calcolo dei totali per combustibile
        Dim vstrCombustibili(13) As Integer
        Dim vdlbCmb_Consumo(13) As Double
        Dim vdlbAPEc(13) As Double
        Dim vstrUM(13) As String
        Dim vstrCmb_Descr(13) As String
        Dim intId As Integer
        Dim dlbAPEc As Double
        Dim tmpConsumi As New Dictionary(Of String, Consumo)
        Dim AppoDict As KeyValuePair(Of String, Consumo)
        Dim AppoConsumo As Consumo

        For Each AppoDict In eph.Consumo
            intId = AppoDict.Value.combustibileId192
            dlbAPEc = AppoDict.Value.ApeConvenzionale

            ' An id outside 0 to 13 fails on the array index. Id 13 entries are copied one by one
            ' and never summed.
            If intId <> 13 Then
                vstrCombustibili(intId) = intId
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next
        For Each AppoDict In epw.Consumo
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            intId = AppoDict.Value.combustibileId192
            If intId <> 13 Then
                vstrCombustibili(intId) = intId
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next
        For Each AppoDict In epc.Consumo
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            intId = AppoDict.Value.combustibileId192
            If intId <> 13 Then
                vstrCombustibili(intId) = intId
                vdlbCmb_Consumo(intId) = vdlbCmb_Consumo(intId) + AppoDict.Value.CombustibileConsumo
                vdlbAPEc(intId) = vdlbAPEc(intId) + dlbAPEc
                vstrCmb_Descr(intId) = AppoDict.Value.combustibileDescrizione
                vstrUM(intId) = AppoDict.Value.CombustibileUM
            Else
                AppoConsumo = New Consumo
                AppoConsumo.combustibileId192 = AppoDict.Value.combustibileId192
                AppoConsumo.combustibileDescrizione = AppoDict.Value.combustibileDescrizione
                AppoConsumo.CombustibileUM = AppoDict.Value.CombustibileUM
                AppoConsumo.CombustibileConsumo = AppoDict.Value.CombustibileConsumo
                AppoConsumo.ApeConvenzionale = dlbAPEc
                tmpConsumi.Add(getGUID, AppoConsumo)
                AppoConsumo = Nothing
            End If
        Next

        'il caso entra quando il calcolo del verde non è attivo
        If dlbAux > 0 Then
            vstrCombustibili(0) = 0
            vdlbCmb_Consumo(0) = vdlbCmb_Consumo(0) + dlbAux
            vdlbAPEc(0) = vdlbAPEc(0) + dlbAuxAPEc
            If Len(vstrCmb_Descr(0)) = 0 Then vstrCmb_Descr(0) = "Energia elettrica"
            If Len(vstrUM(0)) = 0 Then vstrUM(0) = "kWh"
        End If

        For intId = 0 To 13
            ' A summed fuel is listed only if its total consumption is above zero.
            If vdlbCmb_Consumo(intId) > 0 Then
                Dim AppoConsumi As New Consumo
                AppoConsumi.combustibileId192 = vstrCombustibili(intId)
                AppoConsumi.combustibileDescrizione = vstrCmb_Descr(intId)
                AppoConsumi.CombustibileUM = vstrUM(intId)
                AppoConsumi.CombustibileConsumo = vdlbCmb_Consumo(intId)
                AppoConsumi.ApeConvenzionale = vdlbAPEc(intId)

                tmpConsumi.Add(getGUID, AppoConsumi)
                AppoConsumi = Nothing
            End If
        Next intId
        TotaliCombustibileEpgl = tmpConsumi
    End Function

    ''' <summary>
    ''' Runs the zone calculation for every entry of DatiC.ZoneT, passing each zone's Guid and Id.
    ''' The plant-level calculation then runs once, only after every zone has been processed.
    ''' </summary>
    Public Function MainFabbisognoEnergiaPrimaria(xmlIn As Chilkat.Xml) As Boolean

        Dim AppoGuid As String
        Dim AppoId As String
        For Each app As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            AppoGuid = app.Value.Guid
            AppoId = app.Value.Id
            cFabbisognoEnergiaPrimariaZona(AppoGuid, AppoId)
        Next
        cFabbisognoEnergiaPrimariaImpianto()

    End Function

End Module
