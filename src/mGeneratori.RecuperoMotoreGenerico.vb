' Works out, for each month, how much heating and hot-water demand a heat generator covers, and
' registers the result as Sottosistema entries in the shared calculation data (DatiC), either
' under a zone or at building level. gRecuperoMotore handles a generator that recovers energy from
' another generator, found by matching description. gGenerico handles a generic generator from a
' seasonal efficiency, a nominal power and an energy carrier. Both routines reduce the caller's
' remaining demand arrays in place, so the order in which generators are processed decides what
' each one gets. CalcoloPrecalcolatoBiomassa fills losses, auxiliary energy and input energy for a
' biomass generator from its output. Option Compare Text makes the string tests below
' case-insensitive, including the description match and the "Zona" checks.
Option Compare Text
Imports IXDEZA.mCalcolo
Partial Module mGeneratori
    ''' <summary>
    ''' Builds a recovery generator for the usages in the Utilizzo code. Its energy is the input
    ''' energy of the already registered generators whose Descrizione matches Sottosistema_Recupero,
    ''' split between heating and hot water. QgnOutH and QgnOutW are read and then reduced by the
    ''' recovered shares. QAUxH and QAUxW are not touched here.
    ''' </summary>
    Private Sub gRecuperoMotore(xmlG As Chilkat.Xml, QgnOutH() As Double, QgnOutW() As Double, QAUxH() As Double, QAUxW() As Double, poggetto As String, sguid As String)
        Dim Qgnout(11) As Double
        Dim Ph(11) As Single
        Dim Pw(11) As Single
        Dim Qgninrh As Double
        Dim Ut As Integer
        Dim gt1 As Sottosistema
        Dim gt2 As Sottosistema
        Dim Qgnout1(11) As Double
        Dim Qgnout2(11) As Double
        Dim TonW(11) As Single
        Dim SSist_Recupero As String
        Dim SSist_Recupero_Guid As String
        Dim attG As Chilkat.Xml
        ' The guid attribute is the dictionary key used when the subsystems are added at the end.
        ' Writing it back onto the node lets a later pass over the same node object reuse the same
        ' key.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            SSist_Recupero_Guid = common.getGUID()
            xmlG.AddAttribute("guid", SSist_Recupero_Guid)
        Else
            SSist_Recupero_Guid = xmlG.GetAttrValue("guid")
        End If

        ' An empty or blank recovery reference skips the whole routine: nothing is registered and
        ' the demand arrays stay unchanged.
        SSist_Recupero = Trim(XMLValueFromPath(xmlG, "Sottosistema_Recupero"))
        If Len(SSist_Recupero) <> 0 Then
            gt1 = New Sottosistema
            gt2 = New Sottosistema

            attG = xmlG.FindChild("Descrizione")
            If Not attG Is Nothing Then
                gt1.Descrizione = xmlG.FindChild("Descrizione").Content
                gt2.Descrizione = xmlG.FindChild("Descrizione").Content
            Else
                gt1.Descrizione = "Generatore di calore"
                gt2.Descrizione = "Generatore di calore"
            End If
            ' Only gt1 receives the type and usage fields; gt2 carries just the description.
            gt1.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
            gt1.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
            gt1.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
            gt1.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
            gt1.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

            ' Qgnout collects, per month, the input energy of the generators being recovered from.
            Qgnout = Nothing
            ReDim Qgnout(11)
            ' For heating, a non-zero month overwrites the slot. If several heating generators
            ' match, the last non-zero one wins for that month.
            If poggetto = "Zona" Then
                For Each UtCalc As KeyValuePair(Of String, Sottosistema) In DatiC.ZoneT(sguid).FabbRisc.gt.Gen
                    If UtCalc.Value.Descrizione = SSist_Recupero Then
                        For m As Integer = 0 To 11
                            Qgninrh = UtCalc.Value.Qgninrh(m)
                            If Qgninrh <> 0 Then
                                Qgnout(m) = Qgninrh
                            End If
                        Next
                    End If
                Next
                ' Hot-water input is added on top of the heating value. With 500 Wh from the
                ' matching heating generator and 200 Wh from the matching hot-water one in
                ' January, Qgnout(0) becomes 700.
                For Each UtCalc As KeyValuePair(Of String, Sottosistema) In DatiC.ZoneT(sguid).FabbACS.gt.Gen
                    If UtCalc.Value.Descrizione = SSist_Recupero Then
                        For m As Integer = 0 To 11
                            Qgninrh = UtCalc.Value.Qgninrh(m)
                            If Qgninrh <> 0 Then
                                Qgnout(m) += Qgninrh
                            End If
                        Next
                    End If
                Next
            Else

                For Each UtCalc As KeyValuePair(Of String, Sottosistema) In DatiC.IRisc.gt.Gen
                    If UtCalc.Value.Descrizione = SSist_Recupero Then
                        For m As Integer = 0 To 11
                            Qgninrh = UtCalc.Value.Qgninrh(m)
                            If Qgninrh <> 0 Then
                                Qgnout(m) = Qgninrh
                            End If
                        Next
                    End If
                Next
                For Each UtCalc As KeyValuePair(Of String, Sottosistema) In DatiC.IACS.gt.Gen
                    If UtCalc.Value.Descrizione = SSist_Recupero Then
                        For m As Integer = 0 To 11
                            Qgninrh = UtCalc.Value.Qgninrh(m)
                            If Qgninrh <> 0 Then
                                Qgnout(m) += Qgninrh
                            End If
                        Next
                    End If
                Next
            End If


            ' Ut is a bit set: bit 2 selects heating and bit 1 selects hot water, so 3 means both.
            Ut = xmlG.FindChild("Utilizzo|Codice").ContentInt
            ' Ph and Pw are passed in here and then read below as per-month multipliers on the
            ' recovered energy. Only positive values produce a share.
            wRapportoFabbisogno(QgnOutH, QgnOutW, Ph, Pw, Ut)
            Qgnout1 = Nothing
            Qgnout2 = Nothing
            ReDim Qgnout1(11)
            ReDim Qgnout2(11)
            For m As Integer = 0 To 11
                'Riscaldamento
                'E_Q_out,mmr= E_Q_out,H,rif × FC,p
                If Ph(m) > 0 Then Qgnout1(m) = Qgnout(m) * Ph(m)
                'Acs
                ' α_w = Q_out,W Q_out,H =⁄  ⌀
                '  E_Q_out,W,rif=  α_w * E_Q_out,H,tot,rif
                If Pw(m) > 0 Then Qgnout2(m) = Qgnout(m) * Pw(m)
            Next


            '''''''''Calcolo separato
            If (Ut And 2) > 0 Then '''''''''Riscaldamento

                ' The heating entry reports only the demand seen and the recovered share. Every
                ' energy, primary-energy, emission and factor field is zeroed, so the recovered
                ' energy carries no fuel or primary-energy cost.
                For m As Integer = 0 To 11
                    gt1.Qgnout(m) = QgnOutH(m)
                    gt1.Q1gnout(m) = Qgnout1(m)
                    gt1.Ton(m) = 0.0F
                    gt1.Qgnin(m) = 0
                    gt1.Qdel(m) = 0
                    gt1.QPdel(m) = 0
                    gt1.QPren(m) = 0
                    gt1.QPtot(m) = 0
                    gt1.CO2emdel(m) = 0
                    gt1.Qaux(m) = 0
                    gt1.QgnAuxEl(m) = 0
                    gt1.CO2emaux(m) = 0
                    gt1.Energia_da_rete(m) = 0
                Next
                gt1.fpnren = 0
                gt1.fpren = 0
                gt1.fptot = 0
                gt1.kemdel = 0
                gt1.fpaux = 0
                gt1.kemaux = 0
            End If

            If (Ut And 1) > 0 Then '''''''''ACS

                For m As Integer = 0 To 11
                    ' This copies QgnOutW month by month. QgnOutW is reduced
                    ' in place further down.
                    gt2.Qgnout(m) = QgnOutW(m)
                    gt2.Q1gnout(m) = Qgnout2(m)
                    gt2.Qgnin(m) = 0
                    gt2.Qdel(m) = 0
                    gt2.QPdel(m) = 0
                    gt2.QPren(m) = 0
                    gt2.QPtot(m) = 0
                    gt2.CO2emdel(m) = 0
                    gt2.Qaux(m) = 0
                    gt2.QgnAuxEl(m) = 0
                    gt2.CO2emaux(m) = 0
                    gt2.Combustibile_Consumo(m) = 0
                    gt2.Energia_da_rete(m) = 0
                Next

                ' TonW is never filled in this routine, so the hot-water entry gets an all-zero
                ' activation-time array by reference.
                gt2.Ton = TonW
                gt2.fpnren = 0
                gt2.fpren = 0
                gt2.fptot = 0
                gt2.kemdel = 0
                gt2.fpaux = 0
                gt2.kemaux = 0
            End If
            ' Both demand arrays are reduced whatever the usage bits are. A share stays zero when
            ' its Ph or Pw month is not positive, and then that month's demand is unchanged.
            For m As Integer = 0 To 11
                QgnOutW(m) = QgnOutW(m) - Qgnout2(m)
                QgnOutH(m) = QgnOutH(m) - Qgnout1(m)
            Next
            ' Any code other than 1 or 2, including 3, registers both entries under the same key
            ' in the heating and hot-water collections.
            Select Case Ut
                Case 1 'ACS
                    If poggetto = "Zona" Then
                        DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(SSist_Recupero_Guid, gt2)
                    Else
                        DatiC.IACS.gt.Gen.Add(SSist_Recupero_Guid, gt2)
                    End If
                Case 2 'Riscaldamento
                    If poggetto = "Zona" Then
                        DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(SSist_Recupero_Guid, gt1)
                    Else
                        DatiC.IRisc.gt.Gen.Add(SSist_Recupero_Guid, gt1)
                    End If
                Case Else
                    If poggetto = "Zona" Then
                        DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(SSist_Recupero_Guid, gt1)
                        DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(SSist_Recupero_Guid, gt2)
                    Else
                        DatiC.IRisc.gt.Gen.Add(SSist_Recupero_Guid, gt1)
                        DatiC.IACS.gt.Gen.Add(SSist_Recupero_Guid, gt2)
                    End If
            End Select


        End If
    End Sub

    ''' <summary>
    ''' Computes one generic generator for heating (bit 2 of Utilizzo) and/or hot water (bit 1). It
    ''' caps output by nominal power and operating hours, adds losses from the seasonal efficiency,
    ''' then derives delivered and primary energy, CO2, auxiliary electricity and fuel consumption.
    ''' It finally registers gt1/gt2 and subtracts the covered output from QgnOutH/QgnOutW, adding
    ''' auxiliary energy to QAUxH/QAUxW.
    ''' </summary>
    Private Sub gGenerico(xmlG As Chilkat.Xml, QgnOutH() As Double, QgnOutW() As Double, QAUxH() As Double, QAUxW() As Double, poggetto As String, sguid As String)

        Dim Qlttmes(11) As Double
        Dim Qlttw(11) As Double

        Dim S_Rend_Stag As Double
        Dim Rat_Perd_Dim As Double

        Dim TonH(11) As Single
        Dim TonW(11) As Single
        Dim Qgnoutt(11) As Double
        Dim Q1gnoutW(11) As Double
        Dim QgnAuxEl(11) As Double
        Dim QgnAuxElw(11) As Double


        Dim QgninhR(11) As Double
        Dim QPdelH(11) As Double
        Dim QPrenH(11) As Double
        Dim QPtotH(11) As Double
        Dim CO2emdelh(11) As Double

        Dim Qgninhw(11) As Double
        Dim QPdelW(11) As Double
        Dim QPrenW(11) As Double
        Dim QPtotW(11) As Double
        Dim CO2emdelW(11) As Double

        Dim Qelhr(11) As Double
        Dim Qelhw(11) As Double

        Dim QPdel_el_hr(11) As Double

        Dim QPdel_el_hw(11) As Double
        Dim QPren_el_hr(11) As Double

        Dim QPren_el_hw(11) As Double
        Dim CO2emAux(11) As Double
        Dim CO2emAuxW(11) As Double

        Dim attG As Chilkat.Xml

        Dim ss As String
        Dim CombConsumoH(11) As Double
        Dim CombConsumoW(11) As Double


        Dim Comb12PCI As Single
        Dim Comb22PCI As Single

        Dim Utilizzo As Integer
        Dim gt1 As Sottosistema
        Dim gt2 As Sottosistema

        Dim Etagn(11) As Single
        Dim Combustibile_id192 As String

        Dim Pn As Double
        Dim sguidgen As String
        Dim fpnrenS As Single
        Dim fprenS As Single
        Dim fpTotS As Single
        Dim KemDelS As Single
        Dim fcombPcS As Single


        ' The guid becomes the dictionary key for both subsystems, and it is stored on the node
        ' when it is missing.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            sguidgen = common.getGUID()
            xmlG.AddAttribute("guid", sguidgen)
        Else
            sguidgen = xmlG.GetAttrValue("guid")
        End If
        gt1 = New Sottosistema
        gt2 = New Sottosistema

        Dim Descrizione As String
        attG = xmlG.FindChild("Descrizione")
        If Not attG Is Nothing Then
            Descrizione = xmlG.FindChild("Descrizione").Content
        Else
            Descrizione = "Generatore di calore"
        End If
        gt1.Descrizione = Descrizione
        gt2.Descrizione = Descrizione
        gt1.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        gt1.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        gt1.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        gt1.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        gt1.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")


        gt2.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        gt2.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        gt2.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        gt2.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        gt2.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")
        Dim attVett As Chilkat.Xml
        ' Both subsystems get identical energy-carrier data. When Vettore_Energetico is absent,
        ' the Vett fields keep whatever Sottosistema sets them to.
        attVett = xmlG.FindChild("Vettore_Energetico")
        If Not attVett Is Nothing Then

            gt1.Vett.TipoCombCod = attVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            gt1.Vett.TipoCombDescr = attVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            gt1.Vett.TipoCombId192 = LoadNum(attVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            gt1.Vett.fpnren = LoadNum(attVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            gt1.Vett.fpren = LoadNum(attVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            gt1.Vett.fCo2 = LoadNum(attVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            gt1.Vett.Umisura = attVett.FindChild("Unita_Misura").Content

            ' The lower calorific value read from XML is multiplied by 1000 and later serves as
            ' the divisor that turns input energy into fuel quantity.
            gt1.Vett.PCI = LoadNum(attVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

            gt2.Vett.TipoCombCod = attVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            gt2.Vett.TipoCombDescr = attVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            gt2.Vett.TipoCombId192 = LoadNum(attVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            gt2.Vett.fpnren = LoadNum(attVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            gt2.Vett.fpren = LoadNum(attVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            gt2.Vett.fCo2 = LoadNum(attVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            gt2.Vett.Umisura = attVett.FindChild("Unita_Misura").Content

            gt2.Vett.PCI = LoadNum(attVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

        End If
        'recupero dati specifici per generatore combustibile
        fpnrenS = gt1.Vett.fpnren
        fprenS = gt1.Vett.fpren
        KemDelS = gt1.Vett.fCo2
        fcombPcS = gt1.Vett.PCI
        Combustibile_id192 = gt1.Vett.TipoCombId192
        ' fpTotS is the sum of the non-renewable and renewable conversion factors, stored as fptot
        ' on each subsystem.
        fpTotS = fpnrenS + fprenS

        ' The code string is converted implicitly to Integer and used only for the final
        ' registration switch; the two usage blocks re-read the same code as Long bits.
        Utilizzo = XMLValueFromPath(xmlG, "Utilizzo|Codice")

        ' Type code 10 reads Eta_Gn as a fraction as given. Every other type reads
        ' Rendimento_Stagionale as a percentage, so 90 becomes 0.9.
        If LoadNum(xmlG.FindChild("Tipo|Codice").Content) <> 10 Then
            S_Rend_Stag = LoadNum(XMLValueFromPath(xmlG, "Rendimento_Stagionale")) / 100.0
        Else
            S_Rend_Stag = LoadNum(XMLValueFromPath(xmlG, "Dati_Generali|Eta_Gn"))
        End If

        ' These arrays are recreated zeroed so that a usage whose block does not run contributes
        ' zeros to the final decrement. Etagn is shared by both blocks and holds the same value in
        ' each.
        QgninhR = Nothing
        Qgninhw = Nothing
        Etagn = Nothing
        Qgnoutt = Nothing
        Q1gnoutW = Nothing

        ReDim QgninhR(11)
        ReDim Qgninhw(11)
        ReDim Etagn(11)
        ReDim Qgnoutt(11)
        ReDim Q1gnoutW(11)

        '''''''''Calcolo separato
        If (CLng(XMLValueFromPath(xmlG, "Utilizzo|Codice")) And 2) > 0 Then '''''''''Riscaldamento

            Qlttmes = Nothing
            CO2emdelh = Nothing
            QPdelH = Nothing
            QPrenH = Nothing
            QPtotH = Nothing

            ReDim Qlttmes(11)
            ReDim CO2emdelh(11)
            ReDim QPdelH(11)
            ReDim QPrenH(11)
            ReDim QPtotH(11)

            ' Potenza_Termica_Nominale is multiplied by 1000 to give W, which matches demand in Wh
            ' so that the division below yields hours.
            Pn = LoadNum(xmlG.FindChild("Potenza_Termica_Nominale").Content) * 1000

            ' Loss ratio from efficiency: with 0.9 it is 0.1/0.9, about 0.111, so 9000 Wh of
            ' output gives 1000 Wh of losses and 10000 Wh of input.
            Rat_Perd_Dim = (1 - S_Rend_Stag) / S_Rend_Stag

            For m As Integer = 0 To 11

                If Pn > 0 Then

                    ' Full-load hours are the demand in Wh over the nominal power in W: 1200000 Wh
                    ' at 24000 W is 50 h. The cap limits this generator to nominal power over the
                    ' operating hours. 31 days allow 744 h, or 17856000 Wh at 24 kW, and the rest
                    ' stays in QgnOutH for the caller. TonH is Single, so Qgnoutt can differ
                    ' slightly from QgnOutH even without the cap.
                    TonH(m) = CSng(QgnOutH(m) / Pn)
                    If TonH(m) > fGiorniFunzionamentoMeseRiscaldamento(m) * 24 Then TonH(m) = fGiorniFunzionamentoMeseRiscaldamento(m) * 24
                    Qgnoutt(m) = Pn * TonH(m)
                Else
                    ' Without a nominal power the generator covers the whole demand, and the
                    ' activation time defaults to all operating hours of the month.
                    If fGiorniFunzionamentoMeseRiscaldamento(m) > 0 Then
                        TonH(m) = fGiorniFunzionamentoMeseRiscaldamento(m) * 24
                    Else
                        TonH(m) = 0
                    End If
                    Qgnoutt(m) = QgnOutH(m)
                End If

                Etagn(m) = S_Rend_Stag

                ' Losses are rounded to whole Wh and computed only when output is positive;
                ' otherwise they stay zero from the ReDim.
                If Qgnoutt(m) > 0 Then Qlttmes(m) = Math.Round(Qgnoutt(m) * Rat_Perd_Dim, 0)
                QgninhR(m) = Qgnoutt(m) + Qlttmes(m)

                ' Non-renewable primary energy is always input times fpnren. For an electric
                ' carrier (id192 "0") the same values also go to the electric fields, and the
                ' renewable part is kept in QPren_el_hr instead of QPrenH.
                QPdelH(m) = Math.Round(QgninhR(m) * fpnrenS, 0)
                If Combustibile_id192 = "0" Then 'elettrica
                    Qelhr(m) = QgninhR(m)
                    QPdel_el_hr(m) = Math.Round(QgninhR(m) * fpnrenS, 0)
                    QPren_el_hr(m) = Math.Round(QgninhR(m) * fprenS, 0)
                Else
                    QPrenH(m) = Math.Round(QgninhR(m) * fprenS, 0)
                End If
                ' Exactly one of QPrenH and QPren_el_hr is non-zero, so the total is non-renewable
                ' plus renewable primary energy in both cases.
                QPtotH(m) = QPdelH(m) + QPrenH(m) + QPren_el_hr(m)

                ' Hours are rounded only after Qgnoutt has been computed from them, so the
                ' rounding affects the reported time and the auxiliary calculation but not the
                ' energy.
                TonH(m) = Math.Round(TonH(m), 2)

                If QgninhR(m) > 0 Then
                    ' Emissions use kWh: 10000 Wh of input with a factor of 0.25 gives 2.5,
                    ' rounded to five decimals.
                    CO2emdelh(m) = Math.Round(KemDelS * (QgninhR(m) / 1000), 5)
                End If

            Next
            ' Auxiliary electricity for the generator circuit is derived from the rounded
            ' activation hours; the last argument 2 selects the heating usage, matching its
            ' Utilizzo bit.
            Call wAuxElCircuitoGeneratore(xmlG, TonH, QgnAuxEl, xmlG.FindChild("Circuito_Generazione").Content, 2)

            CO2emAux = Nothing
            ReDim CO2emAux(11)
            gt1.fpnren = fpnrenS
            gt1.fpren = fprenS
            gt1.fptot = fpTotS
            gt1.kemdel = KemDelS
            gt1.fpaux = fpaux

            For m As Integer = 0 To 11
                ' Auxiliary energy is dropped in months with no input energy; emissions use kemaux
                ' in kWh, like the delivered-energy emissions.
                If QgninhR(m) > 0 Then
                    If QgnAuxEl(m) > 0 Then
                        CO2emAux(m) = Math.Round(kemaux * (QgnAuxEl(m) / 1000), 5)
                    End If
                Else
                    QgnAuxEl(m) = 0
                End If

                gt1.Qgnout(m) = QgnOutH(m)
                gt1.Q1gnout(m) = Qgnoutt(m)
                gt1.Ton(m) = TonH(m)
                gt1.GenGen.Etagn(m) = Etagn(m)
                gt1.GenGen.Qgnlt(m) = Qlttmes(m)
                gt1.Qgnin(m) = QgninhR(m)
                gt1.Qdel(m) = QgninhR(m)
                gt1.QPdel(m) = QPdelH(m)
                gt1.QPren(m) = QPrenH(m)
                gt1.QPtot(m) = QPtotH(m)
                gt1.Qel(m) = Qelhr(m)
                gt1.QPdel_EL(m) = QPdel_el_hr(m)
                gt1.QPren_EL(m) = QPren_el_hr(m)
                gt1.CO2emdel(m) = CO2emdelh(m)
                gt1.Qaux(m) = 0
                gt1.QgnAuxEl(m) = QgnAuxEl(m)
                ' The caller's auxiliary total accumulates across all generators processed, so it
                ' must be zeroed by the caller beforehand.
                QAUxH(m) = QAUxH(m) + QgnAuxEl(m)
                ' The same CO2emAux array is assigned by reference on every pass, so gt1 ends up
                ' holding the fully filled array.
                gt1.CO2emaux = CO2emAux
            Next
            gt1.kemaux = kemaux

            'uM=MI,MC,LT,mc
            Comb12PCI = fcombPcS
            CombConsumoH = Nothing
            ReDim CombConsumoH(11)
            For m As Integer = 0 To 11
                ' Fuel quantity is input energy over the scaled calorific value: 10000 Wh over
                ' 10000 gives 1 unit. Without a calorific value the input is reported in kWh.
                If Comb12PCI > 0 Then
                    'metto la divisione solo affinche nn mi esca negativo
                    CombConsumoH(m) = Math.Round(QgninhR(m) / Comb12PCI, 3)
                Else
                    CombConsumoH(m) = Math.Round(QgninhR(m) / 1000, 3)
                End If

            Next
            gt1.Combustibile_id192 = Combustibile_id192
            gt1.Combustibile_Descrizione = gt1.Vett.TipoCombDescr
            gt1.Combustibile_Unita_Misura = gt1.Vett.Umisura
            gt1.Combustibile_Consumo = CombConsumoH

            For m As Integer = 0 To 11
                gt1.Energia_da_rete(m) = 0
            Next

        End If

        '''''''''Calcolo separato
        If (CLng(XMLValueFromPath(xmlG, "Utilizzo|Codice")) And 1) > 0 Then '''''''''ACS
            Qlttw = Nothing
            CO2emdelW = Nothing
            QPdelW = Nothing
            QPrenW = Nothing
            QPtotW = Nothing
            ReDim Qlttw(11)
            ReDim CO2emdelW(11)
            ReDim QPdelW(11)
            ReDim QPrenW(11)
            ReDim QPtotW(11)
            Pn = 0
            ' Unlike the heating block, this block tolerates a missing nominal power node and then
            ' treats the generator as unlimited.
            If Not xmlG.FindChild("Potenza_Termica_Nominale") Is Nothing Then
                Pn = LoadNum(xmlG.FindChild("Potenza_Termica_Nominale").Content) * 1000
            End If


            Rat_Perd_Dim = (1 - S_Rend_Stag) / S_Rend_Stag

            For m As Integer = 0 To 11

                'EN 15316-5 3.2.4.3.3
                'TonW(m) = Qgn,out,cons/Q_gn,nom * t * 1000  [kwh]

                If Pn > 0 Then

                    TonW(m) = CSng(QgnOutW(m) / Pn)
                    ' Hot water is capped by calendar days (GGMese) rather than by the heating
                    ' season's operating days, so every month can run.
                    If TonW(m) > GGMese(m) * 24 Then TonW(m) = GGMese(m) * 24
                    Q1gnoutW(m) = Pn * TonW(m)

                Else

                    ' With no nominal power the whole hot-water demand is covered and the
                    ' activation time is the full month, even for a month with zero days.
                    TonW(m) = GGMese(m) * 24
                    Q1gnoutW(m) = QgnOutW(m)

                End If

                Etagn(m) = S_Rend_Stag
                If Q1gnoutW(m) > 0 Then Qlttw(m) = Math.Round(Q1gnoutW(m) * Rat_Perd_Dim, 0)
                Qgninhw(m) = Q1gnoutW(m) + Qlttw(m)
                QPdelW(m) = Math.Round(Qgninhw(m) * fpnrenS, 0)
                ' Same carrier split as for heating: an electric carrier moves the renewable part
                ' into QPren_el_hw, keeping the total as non-renewable plus renewable.
                If Combustibile_id192 = "0" Then 'elettrica
                    Qelhw(m) = Qgninhw(m)
                    QPdel_el_hw(m) = Math.Round(Qgninhw(m) * fpnrenS, 0)
                    QPren_el_hw(m) = Math.Round(Qgninhw(m) * fprenS, 0)
                Else
                    QPrenW(m) = Math.Round(Qgninhw(m) * fprenS, 0)
                End If
                QPtotW(m) = QPdelW(m) + QPrenW(m) + QPren_el_hw(m)

                TonW(m) = Math.Round(TonW(m), 2)

                If Qgninhw(m) > 0 Then
                    CO2emdelW(m) = Math.Round(KemDelS * (Qgninhw(m) / 1000), 5)
                End If

            Next

            If Not xmlG.FindChild("Circuito_Generazione") Is Nothing Then
                ss = xmlG.FindChild("Circuito_Generazione").Content
            End If
            ' ss is passed as it stands when Circuito_Generazione is missing; the argument 1
            ' selects the hot-water usage.
            Call wAuxElCircuitoGeneratore(xmlG, TonW, QgnAuxElw, ss, 1)

            CO2emAuxW = Nothing
            ReDim CO2emAuxW(11)

            For m As Integer = 0 To 11
                ' Same rule as heating: months without input energy carry no auxiliary energy or
                ' auxiliary CO2.
                If Qgninhw(m) > 0 Then
                    If QgnAuxElw(m) > 0 Then
                        CO2emAuxW(m) = Math.Round(kemaux * (QgnAuxElw(m) / 1000), 5)
                    End If
                Else
                    QgnAuxElw(m) = 0


                End If
                gt2.Qgnout(m) = QgnOutW(m)
                gt2.Q1gnout(m) = Q1gnoutW(m)
                gt2.Ton(m) = TonW(m)
                gt2.GenGen.Etagn(m) = Etagn(m)
                gt2.GenGen.Qgnlt(m) = Qlttw(m)
                gt2.Qgnin(m) = Qgninhw(m)
                gt2.Qdel(m) = Qgninhw(m)
                gt2.QPdel(m) = QPdelW(m)
                gt2.QPren(m) = QPrenW(m)
                gt2.QPtot(m) = QPtotW(m)
                gt2.Qel(m) = Qelhw(m)
                gt2.QPdel_EL(m) = QPdel_el_hw(m)
                gt2.QPren_EL(m) = QPren_el_hw(m)
                gt2.Qaux(m) = 0
                gt2.CO2emdel(m) = CO2emdelW(m)
                gt2.QgnAuxEl(m) = QgnAuxElw(m)

            Next
            gt2.fpnren = fpnrenS
            gt2.fpren = fprenS
            gt2.fptot = fpTotS
            gt2.kemdel = KemDelS
            'controllare, nel prospetto dovrebbe essere solo QAux
            'cmq calcolo il totale
            For m As Integer = 0 To 11
                ' The full auxiliary electricity is added to the caller's hot-water total, not
                ' only Qaux, which is set to zero.
                QAUxW(m) = QAUxW(m) + QgnAuxElw(m)
            Next

            gt2.fpaux = fpaux
            gt2.CO2emaux = CO2emAuxW
            gt2.kemaux = kemaux
            'energia elettrica
            Comb22PCI = 1000
            CombConsumoW = Nothing
            ReDim CombConsumoW(11)
            For m As Integer = 0 To 11
                CombConsumoW(m) = Math.Round(Qgninhw(m) / Comb22PCI, 3)
            Next

            ' These values are what is stored: input over the scaled calorific value, or kWh when
            ' no calorific value is set, as in the heating block.
            For m As Integer = 0 To 11
                If fcombPcS > 0 Then
                    CombConsumoW(m) = Math.Round(Qgninhw(m) / fcombPcS, 3)
                Else
                    CombConsumoW(m) = Math.Round(Qgninhw(m) / 1000, 3)
                End If

            Next
            gt2.Combustibile_id192 = Combustibile_id192
            gt2.Combustibile_Descrizione = gt2.Vett.TipoCombDescr
            gt2.Combustibile_Unita_Misura = gt2.Vett.Umisura
            gt2.Combustibile_Consumo = CombConsumoW

            For m As Integer = 0 To 11
                gt2.Energia_da_rete(m) = 0
            Next
        End If

        ' Registration follows the integer code: 1 adds only gt2 and 2 adds only gt1. Any other
        ' value, such as 3, adds both under the same guid to the heating and hot-water collections
        ' of the zone or of the building.
        Select Case Utilizzo
            Case 1 'ACS
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(sguidgen, gt2)
                Else
                    DatiC.IACS.gt.Gen.Add(sguidgen, gt2)
                End If

            Case 2 'Riscaldamento
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(sguidgen, gt1)
                Else
                    DatiC.IRisc.gt.Gen.Add(sguidgen, gt1)
                End If

            Case Else
                If poggetto = "Zona" Then
                    DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(sguidgen, gt1)
                    DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(sguidgen, gt2)
                Else
                    DatiC.IRisc.gt.Gen.Add(sguidgen, gt1)
                    DatiC.IACS.gt.Gen.Add(sguidgen, gt2)
                End If

        End Select

        'Decremento carichi
        For mect As Integer = 0 To 11

            ' The caller's demand arrays are reduced by what this generator delivered. Q1gnoutW and
            ' Qgnoutt are re-created zeroed above, so a usage whose bit is not set leaves its
            ' demand unchanged.
            QgnOutW(mect) = QgnOutW(mect) - Q1gnoutW(mect)
            QgnOutH(mect) = QgnOutH(mect) - Qgnoutt(mect)

        Next
    End Sub
    ''' <summary>
    ''' Fills losses, auxiliary energy, activation time and input energy of a biomass generator from
    ''' its monthly output. DatiGen is updated in place: FCuPint holds the intermediate load factor
    ''' and FcuPx is left at the last month's load factor. When erif is True, auxiliary energy stays
    ''' zero every month.
    ''' </summary>
    Private Sub CalcoloPrecalcolatoBiomassa(ByRef DatiGen As mDatiCalcolo.DatiGeneratore, ByRef ResGen As mDatiCalcolo.RisultatiGeneratori, Qgnout() As Double, erif As Boolean)
        Dim WgnAuxPx As Double
        ResGen.Qgnlt = Nothing
        ReDim ResGen.Qgnlt(11)
        For m As Integer = 0 To 11
            ' Losses follow from efficiency: EtaGn 0.8 and 8000 Wh of output give 8000 × 0.25 =
            ' 2000 Wh. With a non-positive efficiency the losses stay zero.
            If DatiGen.EtaGn > 0 Then ResGen.Qgnlt(m) = Qgnout(m) * ((1 - DatiGen.EtaGn) / DatiGen.EtaGn)
        Next

        ResGen.QgnAux = Nothing
        ResGen.TempoAttivazione = Nothing
        ReDim ResGen.QgnAux(11)
        ReDim ResGen.TempoAttivazione(11)

        ' The intermediate load factor is the intermediate power over the nominal power, for
        ' example 6 over 20 gives 0.3.
        DatiGen.FCuPint = DatiGen.FignPint / DatiGen.FignPn
        For m As Integer = 0 To 11
            ' The load factor is reset each month, so months without operating time report no
            ' activation time.
            DatiGen.FcuPx = 0
            If DatiGen.Tgn(m) > 0 Then
                'fattore di carice

                DatiGen.FcuPx = Qgnout(m) / (DatiGen.FignPn * DatiGen.Tgn(m))
                If Not erif Then
                    If DatiGen.FcuPx >= 0 And DatiGen.FcuPx < DatiGen.FCuPint Then
                        If DatiGen.FCuPint = 0 Then
                            WgnAuxPx = DatiGen.WgnAuxPo
                        Else

                            ' Below the intermediate point the auxiliary power is interpolated
                            ' linearly from WgnAuxPo at zero load. With FCuPint 0.3, FcuPx 0.15,
                            ' Po 10 and Pint 40 it gives 10 + 0.5 × 30 = 25.
                            WgnAuxPx = DatiGen.WgnAuxPo + (DatiGen.FcuPx / DatiGen.FCuPint) * (DatiGen.WgnAuxPint - DatiGen.WgnAuxPo)
                        End If

                    Else 'BC

                        If 1 - DatiGen.FCuPint = 0 Then
                            WgnAuxPx = DatiGen.WgnAuxPint
                        Else
                            ' At or above the intermediate point it interpolates between
                            ' WgnAuxPint and WgnAuxPn at full load, with a load factor of 1.
                            ' Factors above 1 continue along the same line.
                            WgnAuxPx = DatiGen.WgnAuxPint + ((DatiGen.FcuPx - DatiGen.FCuPint) * (DatiGen.WgnAuxPn - DatiGen.WgnAuxPint)) / (1 - DatiGen.FCuPint)
                        End If


                    End If
                End If

            End If
            ' WgnAuxPx is not reset per month. It is never set when erif is True, and months with
            ' zero Tgn multiply by zero, so in both cases the result is 0.
            ResGen.QgnAux(m) = WgnAuxPx * DatiGen.Tgn(m)
            ' Activation time is the load factor times the month's hours, which equals output over
            ' nominal power; with the numbers above it is 0.15 h.
            If DatiGen.FcuPx > 0 Then ResGen.TempoAttivazione(m) = DatiGen.FcuPx * DatiGen.Tgn(m)
        Next

        ResGen.Qgnin = Nothing
        ReDim ResGen.Qgnin(11)
        For m As Integer = 0 To 11
            ' Input energy is output plus the losses computed above, so a month with zero output
            ' and no losses has zero input.
            ResGen.Qgnin(m) = Qgnout(m) + ResGen.Qgnlt(m)
        Next
    End Sub

End Module
