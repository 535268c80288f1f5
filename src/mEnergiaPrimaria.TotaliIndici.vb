Option Compare Text

Partial Module mEnergiaPrimaria

    ''' <summary>
    ''' Index of a carrier in the per-fuel arrays: "*99*" goes to the separate-entry index 13
    ''' before it could be converted to an integer (Option Compare Text makes the comparison
    ''' case-insensitive); any other id is its number.
    ''' </summary>
    Private Function IndiceCombustibile(id192 As String) As Integer
        If id192 = CODICE_VETTORE_ENERGETICO_ALTRO Then Return 13
        ' Relies on implicit String-to-Integer conversion. A numeric string such as "02" becomes
        ' 2, while text that is not a number throws here, before any array is touched.
        Return id192
    End Function

    ''' <summary>
    ''' Sums consumption and conventional primary energy per fuel over heating, hot water and
    ''' cooling, adding auxiliary electricity to fuel 0. Fuel ids 0 to 12 are merged into one entry
    ''' each, while every id-13 entry stays a separate item. Any id outside 0 to 13, or a
    ''' non-numeric id other than "*99*", fails when it is used as an array index.
    ''' </summary>
    Public Function TotaliCombustibile(dlbAux As Double, dlbAuxAPEc As Double, ep As EnergiaPrimaria) As Dictionary(Of String, Consumo)
        'Calcolo dei totali per combustibile
        Dim vstrCombustibili(13) As String
        ' The arrays share one index: slot n holds the running totals of fuel n. Upper bound 13
        ' gives slots 0 to 13. Slot 13 is never written, since id 13 takes the separate branch, so
        ' its zero consumption keeps it out of the final list.
        Dim vdlbCmb_Consumo(13) As Double
        Dim vdlbAPEc(13) As Double
        Dim vstrUM(13) As String
        Dim vstrCmb_Descr(13) As String
        Dim intId As Integer
        Dim dlbAPEc As Double
        ' Every entry is stored under a new key from getGUID, so callers find a fuel by its
        ' combustibileId192 field, not by the key.
        Dim tmpConsumi As New Dictionary(Of String, Consumo)
        Dim AppoDict As KeyValuePair(Of String, Consumo)
        Dim AppoConsumo As Consumo

        For Each AppoDict In ep.ConsumoH
            ' The index is resolved once per entry. Everything after it either adds into the slot
            ' arrays or copies the entry whole, never both.
            intId = IndiceCombustibile(AppoDict.Value.combustibileId192)
            ' Example: heating 100 m3 with APEc 1000 and hot water 40 m3 with APEc 400, both on
            ' fuel 2, give one entry of 140 m3 with APEc 1400.
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            If intId <> 13 Then
                ' Stores the id text of the latest entry for this slot. Ids such as "2" and "02"
                ' both map to slot 2, so the output uses whichever was read last.
                vstrCombustibili(intId) = AppoDict.Value.combustibileId192
                ' Consumption and APEc accumulate from zero, since the Double arrays start at 0. A
                ' negative consumption lowers the total and can push the fuel below the listing
                ' threshold.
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
                ' Clearing the local does not affect the stored copy; the dictionary keeps its own
                ' reference.
                AppoConsumo = Nothing
            End If
        Next
        ' Hot water entries follow exactly the heating logic. The sums do not depend on order, so
        ' reading them second only affects the description, unit and id text kept for a shared
        ' fuel.
        For Each AppoDict In ep.ConsumoW
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            intId = IndiceCombustibile(AppoDict.Value.combustibileId192)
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
        ' Cooling is read last. Its id-13 items are added after those from heating and hot water,
        ' and its description, unit and id text win for a shared fuel.
        For Each AppoDict In ep.ConsumoC
            dlbAPEc = AppoDict.Value.ApeConvenzionale
            intId = IndiceCombustibile(AppoDict.Value.combustibileId192)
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
            ' Auxiliary electricity is always booked under fuel 0 with id "0", replacing any id
            ' text such as "00" left by the sources. Example: fuel 0 summed at 1200 kWh with APEc
            ' 300, plus dlbAux 500 and dlbAuxAPEc 100, gives 1700 kWh with APEc 400.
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
                ' The id text is the one kept from the last source entry for this slot, or "0"
                ' when auxiliary electricity was added.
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
            ' There is no IndiceCombustibile mapping here: the id string converts straight to
            ' Integer. So "*99*" cannot be read here, and only the numeric id 13 reaches the
            ' separate branch. An id outside 0 to 13 fails on the array index.
            intId = AppoDict.Value.combustibileId192
            dlbAPEc = AppoDict.Value.ApeConvenzionale

            If intId <> 13 Then
                ' In this function vstrCombustibili is an Integer array holding the slot's numeric
                ' id.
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
                ' The Integer id converts back to text, so an input id "02" is output as "2".
                ' TotaliCombustibile instead keeps the input text.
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
            ' Uses IndiceCombustibile, so "*99*" entries map to 13 and are kept apart, as in
            ' TotaliCombustibile.
            intId = IndiceCombustibile(AppoDict.Value.combustibileId192)
            dlbAPEc = AppoDict.Value.ApeConvenzionale

            ' An id outside 0 to 13 fails on the array index. Id 13 entries are copied one by one
            ' and never summed.
            If intId <> 13 Then
                ' The slot number, not the input text, becomes the id, so an input "02" is output
                ' as "2".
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
            intId = IndiceCombustibile(AppoDict.Value.combustibileId192)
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
            intId = IndiceCombustibile(AppoDict.Value.combustibileId192)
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
        ' Every zone is computed first because the plant step sums the zones' EPH to EPT results.
        ' Running the plant step earlier would miss zone results not yet computed.
        For Each app As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
            AppoGuid = app.Value.Guid
            AppoId = app.Value.Id
            cFabbisognoEnergiaPrimariaZona(AppoGuid, AppoId)
        Next
        cFabbisognoEnergiaPrimariaImpianto()

    End Function

#Region "Heating season length"

    ''' <summary>
    ''' Heating period allowed by DPR 412/93 for the climate zone, from the table of
    ''' calcoloDurataRiscaldamento, into mHeatingP412.ds. False for an unknown zone.
    ''' </summary>
    Public Function cLimitiFunzionamentoDPR412(ByVal xmlProgetto As Chilkat.Xml, ByVal zonaClimatica As String) As Boolean
        Dim zona As String = zonaClimatica
        ' An empty zone argument falls back to the climate zone stored in the project XML.
        If Len(zona) = 0 Then zona = XMLValueFromPath(xmlProgetto, "Dati_Climatici|Zona_Climatica")
        Dim accensione As String = Nothing, spegnimento As String = Nothing
        ' periodoDPR412 returns the switch-on and switch-off values through its ByRef arguments.
        ' The code treats a Nothing switch-on value as an unrecognised zone.
        mParametriClimatici.periodoDPR412(zona, accensione, spegnimento)
        If accensione Is Nothing Then
            cNuovoMessaggio(1, "Zona climatica '" & zona & "' non riconosciuta: periodo di accensione del DPR 412/93 non determinato.")
            Return False
        End If
        ' The result is written into the shared mHeatingP412.ds, so it holds the period of the
        ' last zone passed to this function.
        With mCalcolo.mHeatingP412.ds
            ' dates are "dd/mm"
            .gOn = CInt(Left(accensione, 2)) : .mOn = CInt(Right(accensione, 2))
            ' Example for the day count below: switch-on at day 15 of month 10 and switch-off at
            ' day 15 of month 4 span 182 days across the two anchor years, with February counted
            ' at 28 days. Adding 1 gives ng = 183. Math.Abs keeps the count positive.
            .gOff = CInt(Left(spegnimento, 2)) : .mOff = CInt(Right(spegnimento, 2))
            ' The period crosses the year end; both ends count.
            .ng = CInt(Math.Abs(DateDiff("d", DateSerial(2010, .mOn, .gOn), DateSerial(2011, .mOff, .gOff)))) + 1
        End With
        Return True
    End Function

#End Region

#Region "Plant primary energy"

    ''' <summary>
    ''' Building primary energy per service (IEPglH, W, C, V, L, T) as the sum of the zones, which
    ''' already hold their share of the common plant. Renewable share redone on the totals, fuel
    ''' consumption merged into IEPglobale.
    ''' </summary>
    Public Function cFabbisognoEnergiaPrimariaImpianto() As Boolean
        ' All seven totals are rebuilt from new objects on each call, so repeated runs do not add
        ' onto earlier results.
        With mCalcolo.DatiC
            .IEPglH = New EPGlobale
            .IEPglW = New EPGlobale
            .IEPglC = New EPGlobale
            .IEPglV = New EPGlobale
            .IEPglL = New EPGlobale
            .IEPglT = New EPGlobale
            .IEPglobale = New EPGlobale
            Dim tutti() As EPGlobale = {.IEPglH, .IEPglW, .IEPglC, .IEPglV, .IEPglL, .IEPglT, .IEPglobale}
            For Each ep As EPGlobale In tutti
                ep.guid = .IDGenerali.Guid
                ep.id = .IDGenerali.Id
                ' Zeroing must come before summing, because sommaEPGlobale writes into the total's
                ' monthly arrays, Consumo and ConsumoENEL without checking them.
                azzeraEPGlobale(ep)
            Next

            Dim consumoAperto As Double = 0
            ' A zone whose service result is Nothing is skipped for that service by
            ' sommaEPGlobale.
            For Each zona As KeyValuePair(Of String, Fzone) In .ZoneT
                sommaEPGlobale(.IEPglH, zona.Value.EPH)
                sommaEPGlobale(.IEPglW, zona.Value.EPW)
                sommaEPGlobale(.IEPglC, zona.Value.EPC)
                sommaEPGlobale(.IEPglV, zona.Value.EPV)
                sommaEPGlobale(.IEPglL, zona.Value.EPL)
                sommaEPGlobale(.IEPglT, zona.Value.EPT)
                ' consumoAperto collects the six per-service electricity figures kept under each
                ' zone's FabbEp.apec. It becomes the APEc added to fuel 0 in the global
                ' consumption.
                With zona.Value.FabbEp.apec.consumoenel
                    consumoAperto += .CEnelH + .CEnelW + .CEnelC + .CEnelV + .CEnelL + .CEnelT
                End With
            Next

            Dim consumoTerm As Double = 0
            For Each ep As EPGlobale In New EPGlobale() {.IEPglH, .IEPglW, .IEPglC, .IEPglV, .IEPglL, .IEPglT}
                ' After summing, a fuel used in several zones appears once per zone, and merging
                ' with dlbAux 0 leaves one entry per id. Example: fuel "2" at 100 in one zone and
                ' 50 in another becomes one entry of 150.
                ep.Consumo = SommaCombustibiliUguali(ep.Consumo, 0)
                ' The renewable share is recomputed on the summed totals rather than averaged from
                ' zone shares. Example: QrenT 300 over Qtot 1200 gives QR 25. With Qtot zero, QR
                ' is not set here.
                If ep.Qtot > 0 Then ep.QR = Math.Round(ep.QrenT / ep.Qtot * 100, 4)
                ' IEPglobale gets no sommaEPGlobale call, so its CO2eq is built only here from the
                ' six service totals.
                .IEPglobale.CO2eq += ep.CO2eq
            Next
            ' Only the matching field of each service is taken (CEnelH from heating, CEnelW from
            ' hot water, and so on). This electricity becomes dlbAux and is added to fuel 0 only
            ' when above zero.
            consumoTerm = .IEPglH.ConsumoENEL.CEnelH + .IEPglW.ConsumoENEL.CEnelW + .IEPglC.ConsumoENEL.CEnelC +
                          .IEPglV.ConsumoENEL.CEnelV + .IEPglL.ConsumoENEL.CEnelL + .IEPglT.ConsumoENEL.CEnelT

            ' Arguments follow the parameter order eph, epc, epw. Only the heating, hot water and
            ' cooling fuel lists are merged. Ventilation, lighting and transport reach the global
            ' list only through the electricity in consumoTerm.
            .IEPglobale.Consumo = TotaliCombustibileEpgl(consumoTerm, consumoAperto, .IEPglH, .IEPglC, .IEPglW)
        End With
        Return True
    End Function

    ''' <summary>
    ''' Gives each monthly array 12 slots (upper bound 11) at zero and replaces the collections with
    ''' empty ones. Scalar totals are not touched, which suffices because the caller passes freshly
    ''' created objects.
    ''' </summary>
    Private Sub azzeraEPGlobale(ByVal ep As EPGlobale)
        ep.Q = New Double(11) {} : ep.Q_eff = New Double(11) {} : ep.Qc = New Double(11) {}
        ep.Qpren = New Double(11) {} : ep.Qpnren = New Double(11) {} : ep.Qptot = New Double(11) {}
        ep.QP_Eres = New Double(11) {}
        ep.Consumo = New Dictionary(Of String, consumo)
        ep.ConsumoENEL = New ConsumoENEL
    End Sub

    ''' <summary>
    ''' Adds one zone's service result into a building total. The total must already hold 12-slot
    ''' arrays and non-null Consumo and ConsumoENEL, as left by azzeraEPGlobale. A source array that
    ''' is Nothing is skipped; any other must have at least 12 slots.
    ''' </summary>
    Private Sub sommaEPGlobale(ByVal tot As EPGlobale, ByVal ep As EPGlobale)
        If ep Is Nothing Then Exit Sub
        For m As Integer = 0 To 11
            If ep.Q IsNot Nothing Then tot.Q(m) += ep.Q(m)
            If ep.Q_eff IsNot Nothing Then tot.Q_eff(m) += ep.Q_eff(m)
            If ep.Qc IsNot Nothing Then tot.Qc(m) += ep.Qc(m)
            If ep.Qpren IsNot Nothing Then tot.Qpren(m) += ep.Qpren(m)
            If ep.Qpnren IsNot Nothing Then tot.Qpnren(m) += ep.Qpnren(m)
            If ep.Qptot IsNot Nothing Then tot.Qptot(m) += ep.Qptot(m)
            If ep.QP_Eres IsNot Nothing Then tot.QP_Eres(m) += ep.QP_Eres(m)
        Next
        ' Season totals are added field by field; unlike the monthly arrays, they are read without
        ' a null check.
        tot.Qt += ep.Qt
        tot.Qteff += ep.Qteff
        tot.Qct += ep.Qct
        tot.Qren += ep.Qren
        tot.Qelren += ep.Qelren
        tot.QrenT += ep.QrenT
        tot.QNrenT += ep.QNrenT
        tot.Qtot += ep.Qtot
        tot.CO2eq += ep.CO2eq
        If ep.Consumo IsNot Nothing Then
            For Each c As KeyValuePair(Of String, consumo) In ep.Consumo
                ' Each source entry is copied under a fresh key, so later merging and rounding of
                ' the building list never change the zone's own Consumo objects.
                tot.Consumo.Add(common.getGUID(), copiaConsumo(c.Value))
            Next
        End If
        ' Electricity is summed per service, so each service total keeps all six figures, although
        ' the caller reads only the matching one.
        If ep.ConsumoENEL IsNot Nothing Then
            tot.ConsumoENEL.CEnelH += ep.ConsumoENEL.CEnelH
            tot.ConsumoENEL.CEnelW += ep.ConsumoENEL.CEnelW
            tot.ConsumoENEL.CEnelC += ep.ConsumoENEL.CEnelC
            tot.ConsumoENEL.CEnelV += ep.ConsumoENEL.CEnelV
            tot.ConsumoENEL.CEnelL += ep.ConsumoENEL.CEnelL
            tot.ConsumoENEL.CEnelT += ep.ConsumoENEL.CEnelT
        End If
    End Sub

    ''' <summary>
    ''' Field-by-field copy of the five values the summing code reads and writes.
    ''' </summary>
    Private Function copiaConsumo(ByVal c As consumo) As consumo
        Dim n As New consumo
        n.combustibileId192 = c.combustibileId192
        n.combustibileDescrizione = c.combustibileDescrizione
        n.CombustibileUM = c.CombustibileUM
        n.CombustibileConsumo = c.CombustibileConsumo
        n.ApeConvenzionale = c.ApeConvenzionale
        Return n
    End Function

    ''' <summary>
    ''' Merges entries of the same fuel (id192), summing consumption and conventional APE share.
    ''' "*99*" entries stay separate and entries without consumption are dropped. A positive
    ''' dlbAux is electricity [kWh] added to fuel "0".
    ''' </summary>
    Public Function SommaCombustibiliUguali(ByVal consumi As Dictionary(Of String, consumo), ByVal dlbAux As Double) As Dictionary(Of String, consumo)
        ' risultato is the output, while perVettore groups the entries by id. Each group starts as
        ' a copy of its first entry, so the input objects are never changed.
        Dim risultato As New Dictionary(Of String, consumo)
        Dim perVettore As New Dictionary(Of String, consumo)
        If consumi IsNot Nothing Then
            For Each c As KeyValuePair(Of String, consumo) In consumi
                Dim id As String = c.Value.combustibileId192
                ' A missing id is grouped under the empty key, since a Dictionary key cannot be
                ' Nothing.
                If id Is Nothing Then id = ""
                ' Under Option Compare Text this match ignores case.
                If id = CODICE_VETTORE_ENERGETICO_ALTRO Then
                    ' These entries are copied one by one, without rounding, and land in the
                    ' output before any merged fuel.
                    If c.Value.CombustibileConsumo > 0 Then risultato.Add(common.getGUID(), copiaConsumo(c.Value))
                ElseIf perVettore.ContainsKey(id) Then
                    ' Only consumption and APEc add up; description and unit stay those of the
                    ' id's first entry, unlike TotaliCombustibile, where the last one wins.
                    ' Example: "2" at 100 with APEc 1000, then "2" at 40 with APEc 400, give 140
                    ' and 1400.
                    perVettore(id).CombustibileConsumo += c.Value.CombustibileConsumo
                    perVettore(id).ApeConvenzionale += c.Value.ApeConvenzionale
                Else
                    ' Ids are compared as text, so "2" and "02" form separate groups here.
                    perVettore.Add(id, copiaConsumo(c.Value))
                End If
            Next
        End If
        ' dlbAux adds consumption only; the APEc of fuel 0 is not changed. Example: with no fuel
        ' "0" yet, dlbAux 250 creates an entry of 250 kWh with APEc 0.
        If dlbAux > 0 Then
            If Not perVettore.ContainsKey("0") Then
                Dim el As New consumo
                el.combustibileId192 = "0"
                el.combustibileDescrizione = "Energia elettrica"
                el.CombustibileUM = "kWh"
                perVettore.Add("0", el)
            End If
            perVettore("0").CombustibileConsumo += dlbAux
        End If
        For Each c As KeyValuePair(Of String, consumo) In perVettore
            ' Groups with consumption of zero or less are dropped. The kept ones round consumption
            ' to 3 decimals (140.12345 becomes 140.123), while APEc stays unrounded.
            If c.Value.CombustibileConsumo > 0 Then
                c.Value.CombustibileConsumo = Math.Round(c.Value.CombustibileConsumo, 3)
                risultato.Add(common.getGUID(), c.Value)
            End If
        Next
        Return risultato
    End Function

#End Region

#Region "Energy performance indices"

    ''' <summary>
    ''' Performance indices of the zone (sezione "Zona") or the building ("Edificio") per service,
    ''' from the primary energy already computed: energy in kWh, indices in kWh/m² on the service
    ''' area, seasonal efficiencies, consumption per fuel; then EPgl over the present services,
    ''' renewable share and emissions. Results go to EPcalc and Epgl.
    ''' </summary>
    Public Function CalcoloEp(ByVal xmlProgetto As Chilkat.Xml, ByVal xmlIn As Chilkat.Xml, ByVal erif As Boolean, ByVal sezione As String) As Boolean
        If xmlIn Is Nothing Then Return False
        ' Under Option Compare Text "zona" also selects the zone branch; any other value computes
        ' the building.
        Dim bZona As Boolean = (sezione = "Zona")
        Dim guid As String = ""
        Dim ep As New DatiEP
        Dim gl As Epgl
        Dim dd As DDimensionali
        Dim epH, epW, epC, epV, epL, epT, epG As EPGlobale
        Dim fR As FRisc
        Dim fW As FAcs
        Dim fC As FRaff
        Dim qmV, qmL, qmT As QMillesimali
        Dim stH, stC As STermici
        Dim enel As EnergiaElettrica

        With mCalcolo.DatiC
            ' From here on the locals point at either the zone's or the building's data, so the
            ' rest of the method serves both cases with one code path.
            If bZona Then
                guid = xmlIn.GetAttrValue("guid")
                ' The guid attribute must be a key of ZoneT, otherwise the lookup throws.
                Dim z As Fzone = .ZoneT(guid)
                ' ep is attached before it is filled because wProcACS writes its results into the
                ' stored object, which must therefore be this same instance.
                z.EPcalc = ep
                gl = z.Epgl
                dd = z.DDim
                epH = z.EPH : epW = z.EPW : epC = z.EPC : epV = z.EPV : epL = z.EPL : epT = z.EPT : epG = z.EPglobale
                fR = z.FabbRisc : fW = z.FabbACS : fC = z.FabbRaff
                qmV = z.FabbVent.QMill : qmL = z.Fill.QMill : qmT = z.FTrasp.QMill
                stH = z.ScambiH : stC = z.ScambiC
                enel = z.Enel
            Else
                .IEPcalc = ep
                gl = .IEPgl
                dd = .IDim
                epH = .IEPglH : epW = .IEPglW : epC = .IEPglC : epV = .IEPglV : epL = .IEPglL : epT = .IEPglT : epG = .IEPglobale
                fR = .IRisc : fW = .IACS : fC = .IRaff
                qmV = .IVent.QMill : qmL = .IIll.QMill : qmT = .ITrasp.QMill
                stH = .ISTermiciH : stC = .ISTermiciC
                enel = .IEnel
            End If
        End With

        ' general data
        ep.DestinazioneUsoCod = XMLValueFromPath(xmlIn, "Dati_Generali|Destinazione_Uso|Codice")
        ep.DestinazioneUsoDesc = XMLValueFromPath(xmlIn, "Dati_Generali|Destinazione_Uso|Descrizione")
        ep.VolumeL = volumeLordo(xmlIn)
        ep.UMKWH = "kWh/m²"
        ep.UMCO2 = "kg/m²"
        ep.SUoVolDescr = "Superficie utile"
        ep.SUoVolUm = "m²"

        Dim xServ As Chilkat.Xml = XMLPointerToPath(xmlIn, "Dati_Generali|Servizi_Inclusi")

        ' heating
        With ep.fRiscaldamento
            ' Presence is true only when the node text equals "True", case ignored.
            .presente = (XMLValueFromPath(xServ, "Riscaldamento|Presente") = "True")
            .SuperficieDisperdente = dd.Sdh
            .VolumeL = ep.VolumeL
            ' The S/V ratio is set only for a positive volume. Example: Sdh 250 m² over 1000 m³
            ' gives 0.25.
            If .VolumeL > 0 Then .SVRAtio = Math.Round(dd.Sdh / .VolumeL, 4)
            .QM = quotaMillesimale(fR.QMill)
            ' wIndicatoriServizio sets SuperficieUtile, which the next line reads, so it must run
            ' first.
            wIndicatoriServizio(ep.fRiscaldamento, epH, superficieServizio(xServ, "Riscaldamento", dd.SUH))
            If .SuperficieUtile > 0 Then .RapportoStrapSu = Math.Round(stH.Aw / .SuperficieUtile, 4)
            ' These sums run over all twelve months and feed the seasonal efficiencies below.
            Dim sQh, sQe, sQrg, sQd, sQdl As Double
            For m As Integer = 0 To 11
                .Qmese(m) = stH.Q(m)
                .Qh1(m) = stH.Q1(m)
                .Qve_vmc(m) = fR.Qve_vmc(m)
                .Qgnout(m) = fR.Qgnout(m)
                ' Qlu is the monthly gap between Qhr and Qh.
                .Qlu(m) = fR.Qhr(m) - fR.Qh(m)
                .Qtot(m) = epH.Qptot(m)
                .Qtotren(m) = epH.Qpren(m)
                sQh += fR.Qh(m) : sQe += fR.Qle(m) : sQrg += fR.Qlrg(m)
                sQd += fR.Qdout(m) : sQdl += fR.Qld(m) - fR.Qrhd(m)
            Next
            ' Ratios go through rapporto, which returns 0 on a zero denominator. Example: sQh 9000
            ' and sQe 1000 give EtaE 0.9.
            .EtaE = rapporto(sQh, sQh + sQe)
            .EtaC = rapporto(sQh + sQe, sQh + sQe + sQrg)
            ' The distribution losses used here are net of the recovered part (Qld less Qrhd).
            .EtaD = rapporto(sQd, sQd + sQdl)
            ' rendimentoGenerazione adds into .Qgnin and .Ql rather than overwriting them, so it
            ' must be called once per service, on arrays that start at zero.
            rendimentoGenerazione(fR.gt, .Qgnin, .Ql, .EtaG)
            ' Consumo is the same dictionary object as epH.Consumo, not a copy.
            .Consumo = epH.Consumo
            .consumoENEL = epH.ConsumoENEL.CEnelH
        End With

        ' domestic hot water
        Dim presenteW As Boolean = (XMLValueFromPath(xServ, "Acqua_Calda_Sanitaria|Presente") = "True")
        ' The full wProcACS path runs only when hot water is present and has its own
        ' Superficie_Utile node. Otherwise the indicators come from the summed primary energy, as
        ' for the other services.
        If XMLPointerToPath(xServ, "Acqua_Calda_Sanitaria|Superficie_Utile") IsNot Nothing AndAlso presenteW Then
            ' wProcACS writes into ep (ZoneT(guid).EPcalc or IEPcalc)
            wProcACS(xmlIn, xmlIn, True, sezione, guid)
        Else
            ep.fACS.presente = presenteW
            ep.fACS.QM = quotaMillesimale(fW.QMill)
            wIndicatoriServizio(ep.fACS, epW, superficieServizio(xServ, "Acqua_Calda_Sanitaria", dd.SUW))
        End If
        With ep.fACS
            ' Fills the share only if the branch above left it at zero.
            If .QM = 0 Then .QM = quotaMillesimale(fW.QMill)
            .SUEp = .SuperficieUtile
            .VolumeL = ep.VolumeL
            Dim sQw, sQg As Double
            For m As Integer = 0 To 11
                .Qmese(m) = fW.QhW(m)
                .Qh1(m) = fW.QhW(m)
                .Qgnout(m) = fW.Qgnout(m)
                ' Qlu is generator output less useful hot water energy.
                .Qlu(m) = fW.Qgnout(m) - fW.QhW(m)
                .Qtot(m) = epW.Qptot(m)
                .Qtotren(m) = epW.Qpren(m)
                sQw += fW.QhW(m) : sQg += fW.Qgnout(m)
            Next
            ' EtaE here is useful hot water energy over generator output for the whole season.
            .EtaE = rapporto(sQw, sQg)
            rendimentoGenerazione(fW.gt, .Qgnin, .Ql, .EtaG)
            .Consumo = epW.Consumo
            .consumoENEL = epW.ConsumoENEL.CEnelW
        End With

        ' cooling
        With ep.fRaffrescamento
            .presente = (XMLValueFromPath(xServ, "Raffrescamento|Presente") = "True")
            .SuperficieDisperdente = dd.Sdh
            .VolumeL = ep.VolumeL
            .QM = quotaMillesimale(fC.QMill)
            wIndicatoriServizio(ep.fRaffrescamento, epC, superficieServizio(xServ, "Raffrescamento", dd.SUC))
            Dim sQc, sQcl, sQgn, sQdel As Double
            For m As Integer = 0 To 11
                .Qmese(m) = stC.Q1(m)
                .Qh1(m) = stC.QIdronico(m)
                .Qve_vmc(m) = fC.Qvmc(m)
                .Qgnout(m) = fC.Qgnout(m)
                .Qlu(m) = fC.Qgnout(m) - fC.Qc(m)
                ' Qgnin and Ql both take Qdel, and the generation efficiency below is the seasonal
                ' generator output over Qdel.
                .Qgnin(m) = fC.Qdel(m)
                .Ql(m) = fC.Qdel(m)
                .Qtot(m) = epC.Qptot(m)
                .Qtotren(m) = epC.Qpren(m)
                sQc += fC.Qc(m) : sQcl += fC.Qle(m) : sQgn += fC.Qgnout(m) : sQdel += fC.Qdel(m)
            Next
            .EtaE = rapporto(sQc, sQc + sQcl)
            .EtaG = rapporto(sQgn, sQdel)
            .Consumo = epC.Consumo
            .consumoENEL = epC.ConsumoENEL.CEnelC
        End With

        ' ventilation, lighting, transport
        With ep.fVentilazione
            .presente = (XMLValueFromPath(xServ, "Ventilazione|Presente") = "True")
            .QM = quotaMillesimale(qmV)
            wIndicatoriServizio(ep.fVentilazione, epV, superficieServizio(xServ, "Ventilazione", dd.SUV))
            ' Ventilation has no generator here; its EtaG copies the global seasonal efficiency
            ' set by wIndicatoriServizio just above.
            .EtaG = .Etagms
            .consumoENEL = epV.ConsumoENEL.CEnelV
        End With
        With ep.fIlluminazione
            .presente = (XMLValueFromPath(xServ, "Illuminazione|Presente") = "True")
            .QM = quotaMillesimale(qmL)
            wIndicatoriServizio(ep.fIlluminazione, epL, superficieServizio(xServ, "Illuminazione", dd.SUL))
            .consumoENEL = epL.ConsumoENEL.CEnelL
        End With
        With ep.fTrasporto
            .presente = (XMLValueFromPath(xServ, "Trasporto|Presente") = "True")
            .QM = quotaMillesimale(qmT)
            wIndicatoriServizio(ep.fTrasporto, epT, superficieServizio(xServ, "Trasporto", dd.SUT))
            .consumoENEL = epT.ConsumoENEL.CEnelT
        End With

        ' total consumption
        ep.ConsumoTOT = epG.Consumo
        ' The electricity total covers all six services whether present or not, while the indices
        ' below count only present services.
        ep.consumoENEL = ep.fRiscaldamento.consumoENEL + ep.fACS.consumoENEL + ep.fRaffrescamento.consumoENEL +
                         ep.fVentilazione.consumoENEL + ep.fIlluminazione.consumoENEL + ep.fTrasporto.consumoENEL

        ' global index
        Dim Epnren, Epren, QPnren, QPren, QPtot, Qren, Qelren As Double
        ' Only services flagged present enter EPgl, QR and the energy balance.
        For Each s As servizio In New servizio() {ep.fRiscaldamento, ep.fACS, ep.fRaffrescamento, ep.fVentilazione, ep.fIlluminazione, ep.fTrasporto}
            If s.presente Then
                Epnren += s.Epnren
                Epren += s.Epren
                QPnren += s.Qpnren
                QPren += s.QPren
                QPtot += s.QPtot
                Qren += s.Qren
                Qelren += s.Qelren
            End If
        Next
        gl.Epnren = Math.Round(Epnren, 4)
        gl.Epren = Math.Round(Epren, 4)
        ' Eptot is built from the unrounded sums and then rounded, so it can differ in the last
        ' digit from Epnren plus Epren.
        gl.Eptot = Math.Round(Epnren + Epren, 4)
        gl.QR = 0
        ' Example: QPren 30 over QPtot 120 gives QR 25.
        If QPtot > 0 Then gl.QR = Math.Round(QPren / QPtot * 100, 4)
        gl.CO2eqH = epH.CO2eq
        gl.CO2eqW = epW.CO2eq
        gl.CO2eqC = epC.CO2eq
        gl.CO2eqV = epV.CO2eq
        gl.CO2eqL = epL.CO2eq
        gl.CO2eqT = epT.CO2eq
        ' CO2eq adds all six services without checking presence.
        gl.CO2eq = gl.CO2eqH + gl.CO2eqW + gl.CO2eqC + gl.CO2eqV + gl.CO2eqL + gl.CO2eqT
        gl.Consumo = epG.Consumo
        gl.ConsumoENEL = epG.ConsumoENEL

        ' energy balance: primary energy and on-site electricity [kWh]
        Dim Eelpvout, Eelpvexp As Double
        ' A Nothing array leaves the figure at 0.
        If enel.EELOut IsNot Nothing Then Eelpvout = SumRange(enel.EELOut, 0, 12)
        If enel.EELPVExp IsNot Nothing Then Eelpvexp = SumRange(enel.EELPVExp, 0, 12)
        gl.CE_QPdel = Math.Round(QPnren, 4)
        gl.CE_EPglren = gl.Epren
        gl.CE_Qren = Math.Round(Qren, 4)
        gl.CE_Qelren = Math.Round(Qelren, 4)
        gl.CE_EPglTot = gl.Eptot
        ' Divided by 1000 to match the kWh of this balance, then rounded to 4 decimals.
        gl.CE_Eelpvout = Math.Round(Eelpvout / 1000, 4)
        gl.CE_Eelpvexp = Math.Round(Eelpvexp / 1000, 4)

        ' non-renewable primary energy of the zones in the conventional APE [Wh]
        gl.EpApec = 0
        ' With erif set, EpApec stays 0.
        If Not erif Then
            If bZona Then
                ' A zone flagged ApeConvenzionale gets 0. Otherwise its non-renewable primary
                ' energy goes back to Wh as a whole number. Example: QPnren 12.3456 kWh gives
                ' 12346.
                If XMLValueFromPath(xmlIn, "Dati_Generali|ApeConvenzionale") <> "True" Then gl.EpApec = Math.Round(QPnren * 1000, 0)
            Else
                ' The building value is the sum of the zones' stored EpApec, so each zone must be
                ' computed before the building.
                For Each zona As KeyValuePair(Of String, Fzone) In mCalcolo.DatiC.ZoneT
                    gl.EpApec += zona.Value.Epgl.EpApec
                Next
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Service indicators as in wProcACS: useful, non-renewable, renewable and total primary
    ''' energy [kWh] and per area [kWh/m²], and the global seasonal efficiency (useful energy over
    ''' primary energy less the exported).
    ''' </summary>
    Private Sub wIndicatoriServizio(ByVal s As servizio, ByVal epS As EPGlobale, ByVal SU As Double)
        ' Total useful energy is Qt, or the sum of the monthly values when Qt is zero.
        Dim Q As Double = epS.Qt
        If Q = 0 AndAlso epS.Q IsNot Nothing Then Q = SumRange(epS.Q, 0, 12)
        ' Qeff falls back to Q while Q is still in Wh, before the conversion below, so both are
        ' converted alike.
        Dim Qeff As Double = If(epS.Qteff > 0, epS.Qteff, Q)
        Dim Qesp As Double = 0
        If epS.QP_Eres IsNot Nothing Then Qesp = SumRange(epS.QP_Eres, 0, 12)
        ' Energies arrive in Wh and are turned into kWh with 4 decimals.
        Q = Math.Round(Q / 1000, 4)
        Qeff = Math.Round(Qeff / 1000, 4)
        Dim QPnren As Double = Math.Round(epS.QNrenT / 1000, 4)
        Dim QPren As Double = Math.Round(epS.QrenT / 1000, 4)
        ' Exported energy is converted but not rounded, and it is used only in the efficiency
        ' below.
        Qesp = Qesp / 1000

        s.SuperficieUtile = Math.Round(SU, 4)
        s.SUEp = s.SuperficieUtile
        s.Q = Q
        s.Qeff = Qeff
        s.Qren = Math.Round(epS.Qren, 4)
        s.Qelren = Math.Round(epS.Qelren, 4)
        s.Qpnren = QPnren
        s.QPren = QPren
        s.QPtot = Math.Round(QPnren + QPren, 4)
        s.QR = Math.Round(epS.QR, 4)
        s.Etagms = 0
        ' The efficiency stays 0 when primary energy less exported is not positive. Example: Q 9,
        ' QPnren 10, QPren 2 and Qesp 0 give 9 over 12, which is 0.75.
        If QPnren + QPren - Qesp > 0 Then s.Etagms = Math.Round(Q / (QPnren + QPren - Qesp), 4)
        s.Epinvol = 0 : s.Epnren = 0 : s.Epren = 0
        ' Per-area indices use the unrounded SU and stay 0 without an area. Example: QPnren 12000
        ' kWh over 100 m² gives Epnren 120.
        If SU > 0 Then
            s.Epinvol = Math.Round(Q / SU, 4)
            s.Epnren = Math.Round(QPnren / SU, 4)
            s.Epren = Math.Round(QPren / SU, 4)
        End If
        ' Eptot adds the already rounded per-area values.
        s.Eptot = Math.Round(s.Epnren + s.Epren, 4)
    End Sub

    ''' <summary>
    ''' Input energy (Qgnin), generation losses and mean efficiency of a thermal group's
    ''' generators.
    ''' </summary>
    Private Sub rendimentoGenerazione(ByVal gt As GruppoTermico, ByVal Qgnin() As Double, ByVal Ql() As Double, ByRef EtaG As Double)
        ' Monthly input and losses are added into the caller's arrays, while EtaG is the ratio of
        ' seasonal sums over all generators. Example: inputs totalling 1000 and outputs 920 give
        ' losses 80 and EtaG 0.92.
        Dim sOut, sIn As Double
        For Each g As KeyValuePair(Of String, Sottosistema) In gt.Gen
            For m As Integer = 0 To 11
                Qgnin(m) += g.Value.Qgnin(m)
                Ql(m) += g.Value.Qgnin(m) - g.Value.Q1gnout(m)
                sOut += g.Value.Q1gnout(m)
                sIn += g.Value.Qgnin(m)
            Next
        Next
        EtaG = rapporto(sOut, sIn)
    End Sub

    ''' <summary>
    ''' Returns 0 instead of dividing by a zero or negative denominator; otherwise the quotient is
    ''' rounded to 4 decimals.
    ''' </summary>
    Private Function rapporto(ByVal a As Double, ByVal b As Double) As Double
        If b > 0 Then Return Math.Round(a / b, 4)
        Return 0
    End Function

    ''' <summary>
    ''' An entered share other than zero wins over the computed one; with no QMillesimali object the
    ''' share is 0.
    ''' </summary>
    Private Function quotaMillesimale(ByVal qm As QMillesimali) As Double
        If qm Is Nothing Then Return 0
        If qm.QM <> 0 Then Return qm.QM
        Return qm.QMCalc
    End Function

    ''' <summary>
    ''' Service floor area: the one entered in Servizi_Inclusi when positive, otherwise the computed
    ''' one.
    ''' </summary>
    Private Function superficieServizio(ByVal xServ As Chilkat.Xml, ByVal servizio As String, ByVal calcolata As Double) As Double
        ' A value of zero or less entered for the service falls back to the area computed by the
        ' caller.
        Dim s As Double = LoadNum(XMLValueFromPath(xServ, servizio & "|Superficie_Utile"))
        If s > 0 Then Return s
        Return calcolata
    End Function

    ''' <summary>
    ''' Gross volume entered for the zone (Servizi_Inclusi|Riscaldamento) or the building when
    ''' positive, otherwise the sum of the room volumes of the zone, or of all the building's zones.
    ''' </summary>
    Private Function volumeLordo(ByVal xmlIn As Chilkat.Xml) As Double
        ' A zone reads the gross volume under its heating service, while the building reads it
        ' under Dati_Generali.
        Dim v As Double = LoadNum(XMLValueFromPath(xmlIn, If(xmlIn.Tag = "Zona", "Dati_Generali|Servizi_Inclusi|Riscaldamento|Volume_Lordo", "Dati_Generali|Volume_Lordo")))
        If v > 0 Then Return v
        Dim xz As Chilkat.Xml
        ' A zone sums only its own rooms; the building starts at the first Zona and walks the
        ' sibling zones.
        If xmlIn.Tag = "Zona" Then
            xz = xmlIn
        Else
            xz = XMLPointerToPath(xmlIn, "Zone|Zona")
        End If
        ' Each room adds its Dati_Generali|Volume, with the inner loop walking the sibling rooms
        ' of the zone.
        Do Until xz Is Nothing
            Dim xa As Chilkat.Xml = XMLPointerToPath(xz, "Ambienti|Ambiente")
            Do Until xa Is Nothing
                v += LoadNum(XMLValueFromPath(xa, "Dati_Generali|Volume"))
                xa = xa.NextSibling
            Loop
            ' A zone stops after its own rooms, so siblings of the zone element are not added.
            If xmlIn.Tag = "Zona" Then Exit Do
            xz = xz.NextSibling
        Loop
        ' Rounded to 4 decimals; for example 1234.56789 becomes 1234.5679.
        Return Math.Round(v, 4)
    End Function

#End Region

End Module
