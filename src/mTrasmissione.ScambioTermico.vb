' Computes, zone by zone, the monthly heat-exchange balances of a building described in a Chilkat
' XML tree, and stores them both per zone and as building-wide totals. For each Zona node it
' resets the shared mCalcolo.mHeating and mCalcolo.mCooling accumulators. It then walks the zone's
' Ambiente nodes twice, calling the w* routines that fill the transmission, ground, ventilation
' and solar coefficients, and turns those coefficients into twelve monthly energy terms and a net
' need. The first heating pass feeds cLimitiFunzionamentoZona and ScriviDatiClimatici and is then
' cleared; the second pass produces the heating and cooling results written to
' mCalcolo.DatiC.ZoneT and added into mHeatingP and mCoolingP. After all zones, the heating season
' is reconciled with mHeatingP412 and the cooling season is trimmed so it does not overlap it.
Option Compare Text

Partial Module mTrasmissione


    ''' <summary>
    ''' Returns True once every zone has been processed. A failure signalled with Err.Raise in one
    ''' of the checked calls leaves the function before that point, and the zones handled before it
    ''' may already have been written into mCalcolo. xmlIn must hold the Zone|Zona list. Results go
    ''' into module state (mCalcolo and the message list), not into the return value.
    ''' </summary>
    Public Function cScambio_Termico(ByVal xmlIn As Chilkat.Xml) As Boolean
        ' ------------------------------------------------------------------------------------
        ' Scambio_Termico.FOR 
        ' ------------------------------------------------------------------------------------


        Dim xmlOut As Chilkat.Xml
        ' Starts as Nothing and is only handed to the serra routines and to ScriviDatiClimatici.
        ' It is not reset between zones.
        Dim xmlRif As Chilkat.Xml = Nothing
        ' Points at mCalcolo.xmlZoneNonClimatizzate_IU and is used only to decide flgZnc for each
        ' zone.
        Dim xmlZncIU As Chilkat.Xml

        Dim i As Integer
        Dim F As Double
        ' Names ending in _v hold the cooling counterpart of the same quantity. The heating terms
        ' read Htr, Hg, Hu, Ha and Hve, and the cooling terms read Htr_v, Hg_v, Hu_v, Ha_v and
        ' Hve_v.
        Dim Htr, Htr_v, Hg, Hg_v, Hu, Hu_v As Double
        ' Arrays dimensioned (11) hold one value per month, indices 0 to 11, matching the
        ' twelve-step loops below; Ha is monthly while Htr, Hg and Hu are single values.
        Dim Ha(11) As Double, Ha_v(11) As Double
        ' Hve_vmc and Hve_nat split the ventilation coefficient into mechanical and natural parts.
        ' Phi_ventH and Phi_ventC carry each ambiente's hidden-ventilation flux into qvesup.
        Dim Hve, Hve_v, Phi_ventH, Phi_ventC, Hve_vmc, Hve_vmc_v, Hve_nat, Hve_nat_v As Double
        ' Qxs_U and Qxs_U_v come from wApportiU for zones flagged by flgZnc and are zero arrays
        ' otherwise; they are taken as already monthly and only rounded.
        Dim Qxs_U(11) As Double, Qxs_U_v(11) As Double
        ' fd is the heating internal-gain base and fdTR_H the cooling one; both are multiplied by
        ' the monthly day factor. Apeconv, ApeconvSdh, Af_H and Af_C are filled only when the
        ' building-level internal-gains option is on.
        Dim fd, fdTR_H, Apeconv, ApeconvSdh, Af_H, Af_C As Double
        ' SolOP and SolTR are multiplied by the day count of each month to give QsolOP and QsolTR,
        ' and QxsOP and QxsTR feed the extra loss terms. Each has a _v cooling twin, and all are
        ' filled by wApportiSolari.
        Dim SolOP(11) As Double, SolOP_v(11) As Double, SolTR(11) As Double, SolTR_v(11) As Double
        ' The U pseudo-element gains, filled by wApportiU for flagged zones, are used as monthly
        ' values without any day factor.
        Dim Qint_U(11) As Double, Qsol_U(11) As Double, Qint_U_v(11) As Double, Qsol_U_v(11) As Double
        Dim QxsOP(11) As Double, QxsOP_v(11) As Double, QxsTR(11) As Double, QxsTR_v(11) As Double
        ' Cm and Cm_v come from wCm for each zone and only enter the heating and cooling Tau.
        Dim Cm, Cm_v As Double
        ' ggmH and ggmC are F times the days of the month, recomputed in each monthly loop.
        Dim ggmH, ggmC As Double
        ' Sdh and Awh are Single accumulators that every w* call of the ambiente loop receives,
        ' and they are zeroed before each pass.
        Dim Sdh, Awh As Single
        ' Scratch sums for the monthly need balances; they are also reused as the active-day ratio
        ' in the cooling scaling.
        Dim somqnd, somqnd_v As Double
        ' Cursor over the zone's Ambiente siblings; it ends each pass as Nothing.
        Dim xmlCopia_AmbientiNC As Chilkat.Xml

        ' GTResult receives one ambiente's serra contributions, udtParziale sums them for the
        ' current zone, and udtTotale is the template both are copied from.
        Dim GTResult, udtParziale, udtTotale As mCalcoloUDT.udtTotalizzatore


        ' The template's eight monthly arrays are allocated here once, before any copy is taken
        ' from it.
        udtTotale.Heating.Phi_sd_op = New Double(11) {}
        udtTotale.Cooling.Phi_sd_op = New Double(11) {}
        udtTotale.Heating.Phi_sd_w = New Double(11) {}
        udtTotale.Cooling.Phi_sd_w = New Double(11) {}
        udtTotale.Heating.Phi_si = New Double(11) {}
        udtTotale.Cooling.Phi_si = New Double(11) {}
        udtTotale.Heating.Phi_si_part = New Double(11) {}
        udtTotale.Cooling.Phi_si_part = New Double(11) {}

        ' flgZnc marks a zone listed in the unheated-zone table and switches on the serra and
        ' U-element steps.
        Dim flgZnc As Boolean
        ' Zone floor area used to split building-level internal gains. It holds SUHnd in the first
        ' pass and SUEP in the second.
        Dim SUhNd As Double

        ' =================================================================
        ' determinazione del Sul utile
        ' =================================================================

        Dim sul As Double = CalcoloSuperficieUtileAuto(xmlIn)
        ' Building totals across zones: someAp sums the dispersing area of every zone, someApH
        ' only that of zones with ApeConvenzionale, and someApC the glazed area. They end up in
        ' DatiC.IDim.
        Dim someAp As Single, someApH As Single, someApC As Single

        someAp = 0.0
        someApC = 0.0
        someApH = 0.0

        ' GGM copies GGMese's twelve monthly values. It is declared without a type, so it holds
        ' Objects and the arithmetic done with it below is late-bound.
        Dim GGM(11)
        For i = 0 To 11
            GGM(i) = GGMese(i)
        Next

        ' Building-wide heating totals are cleared before the zone loop because each zone adds its
        ' monthly results into them with +=. Without this reset, a second call would stack onto
        ' the previous run's totals.
        With mCalcolo.mHeatingP
            .Ubasamento.Htot = 0
            .Ubasamento.Stot = 0
            .Ucopertura.Htot = 0
            .Ucopertura.Stot = 0
            .Uinfissi.Htot = 0
            .Uinfissi.Stot = 0
            .Uopachi.Htot = 0
            .Uopachi.Stot = 0
            .Umbasamento = 0
            .Umcopertura = 0
            .Uminfissi = 0
            .Umopachi = 0
            ' Each array is set to Nothing and then reallocated, so it ends up as a fresh array of
            ' twelve zeros.
            .Htradj = Nothing
            .hveadj = Nothing
            .Htradj = New Double(11) {}
            .hveadj = New Double(11) {}
            .Qd = Nothing
            .Qg = Nothing
            .Qu = Nothing
            .Qa = Nothing
            .Qve = Nothing
            .Qint = Nothing
            .Qint_U = Nothing
            .QsolOP = Nothing
            .QsolTR = Nothing
            .Qsol_U = Nothing
            .Qnd = Nothing
            .Qh = Nothing
            .Q1h = Nothing
            .Qhr = Nothing
            .Qd = New Double(11) {}
            .Qg = New Double(11) {}
            .Qu = New Double(11) {}
            .Qa = New Double(11) {}
            .Qve = New Double(11) {}
            .Qint = New Double(11) {}
            .Qint_U = New Double(11) {}
            .QsolOP = New Double(11) {}
            .QsolTR = New Double(11) {}
            .Qsol_U = New Double(11) {}
            .Qnd = New Double(11) {}
            .Qh = New Double(11) {}
            .Q1h = New Double(11) {}
            .Qhr = New Double(11) {}
            .Qnd_eff = New Double(11) {}
            ' The season dates are zeroed because a gOn or gOff of 0 is what the per-zone merge
            ' treats as "not yet set", so the first zone's dates are taken as they are.
            .ds.gOff = 0
            .ds.gOn = 0
            .ds.mOff = 0
            .ds.mOn = 0
            .Pterm = 0
            .FCe = Nothing
            .FCe = New Single(11) {}
        End With
        ' Same reset for the building-wide cooling totals; Af and Aw are zeroed here too.
        With mCalcolo.mCoolingP
            .Ubasamento.Htot = 0
            .Ubasamento.Stot = 0
            .Ucopertura.Htot = 0
            .Ucopertura.Stot = 0
            .Uinfissi.Htot = 0
            .Uinfissi.Stot = 0
            .Uopachi.Htot = 0
            .Uopachi.Stot = 0
            .Umbasamento = 0
            .Umcopertura = 0
            .Uminfissi = 0
            .Umopachi = 0
            .Htradj = Nothing
            .hveadj = Nothing
            .Htradj = New Double(11) {}
            .hveadj = New Double(11) {}
            .Qd = Nothing
            .Qg = Nothing
            .Qu = Nothing
            .Qa = Nothing
            .Qve = Nothing
            .QxsOP = Nothing
            .QxsTR = Nothing
            .Qint = Nothing
            .Qint_U = Nothing
            .QsolOP = Nothing
            .QsolTR = Nothing
            .Qsol_U = Nothing
            .Tau = Nothing
            .gamma = Nothing
            .EtaGn = Nothing
            .Qnd = Nothing
            .Qh = Nothing
            .Qd = New Double(11) {}
            .Qg = New Double(11) {}
            .Qu = New Double(11) {}
            .Qa = New Double(11) {}
            .Qve = New Double(11) {}
            .QxsOP = New Double(11) {}
            .QxsTR = New Double(11) {}
            .Qint = New Double(11) {}
            .Qint_U = New Double(11) {}
            .QsolOP = New Double(11) {}
            .QsolTR = New Double(11) {}
            .Qsol_U = New Double(11) {}
            .Tau = New Single(11) {}
            .gamma = New Single(11) {}
            .EtaGn = New Single(11) {}
            .Qnd = New Double(11) {}
            .Qh = New Double(11) {}
            .Qnd_eff = New Double(11) {}
            .Af = 0
            .Aw = 0
            .ds.gOff = 0
            .ds.gOn = 0
            .ds.mOff = 0
            .ds.mOn = 0
        End With

        ' Any value other than True, including a missing node, leaves the building-level
        ' internal-gains option off. Under Option Compare Text the match ignores case.
        Dim fApportiInterni As Boolean = IIf(XMLValueFromPath(xmlIn, "Dati_Generali|Apporti_Termici_Interni") = "True", True, False)
        Dim Ore_Funzionamento_Ventilazione As Integer
        Dim ApeConvenzionale, isImpianoAutonomo As Boolean
        Dim dsest As Date

        ' With the option on, internal gains are computed once for the whole building from xmlIn
        ' and later split among zones by floor area. A failure raises ERRRORE_DEFINITO_DALLUTENTE
        ' before the zone loop starts.
        If fApportiInterni Then
            ' xmlOut aliases xmlIn only for this call and is reassigned to the first Zona right
            ' after.
            xmlOut = xmlIn
            If Not wApportiInterni(xmlOut, Apeconv, ApeconvSdh, Af_H, Af_C) Then
                Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
            End If
        End If

        ' ciclo sulle zone
        xmlOut = XMLPointerToPath(xmlIn, "Zone|Zona")
        ' Walks the Zona siblings until NextSibling gives Nothing. If XMLPointerToPath gives
        ' Nothing, no zone runs and only the season reconciliation and the totals execute.
        Do While Not xmlOut Is Nothing

            ' A zero hour count, as returned by LoadNum, falls back to
            ' mOreFunzionamentoImpiantoAeraulico.
            Ore_Funzionamento_Ventilazione = LoadNum(XMLValueFromPath([xmlOut], "Impianto|Ventilazione|Trattamento_Aria|Numero_Ore_Funzionamento"))
            If Ore_Funzionamento_Ventilazione = 0 Then
                Ore_Funzionamento_Ventilazione = mOreFunzionamentoImpiantoAeraulico
            End If

            ' INIZIALIZZAZIONE HEATING
            With mCalcolo.mHeating
                ' The per-zone heating accumulators are reset so nothing from the previous zone
                ' leaks into this zone's monthly terms. mHeating.ds is not touched here.
                .Ubasamento.Htot = 0
                .Ubasamento.Stot = 0
                .Ucopertura.Htot = 0
                .Ucopertura.Stot = 0
                .Uinfissi.Htot = 0
                .Uinfissi.Stot = 0
                .Uopachi.Htot = 0
                .Uopachi.Stot = 0
                .Htradj = New Double(11) {}
                .hveadj = New Double(11) {}
                .Qd = New Double(11) {}
                .Qg = New Double(11) {}
                .Qu = New Double(11) {}
                .Qa = New Double(11) {}
                .Qve = New Double(11) {}
                .QxsOP = New Double(11) {}
                .QxsTR = New Double(11) {}
                .Qxs_U = New Double(11) {}
                .Qint = New Double(11) {}
                .Qint_U = New Double(11) {}
                .QsolOP = New Double(11) {}
                .QsolTR = New Double(11) {}
                .Qsol_U = New Double(11) {}
                .Tau = New Single(11) {}
                .gamma = New Single(11) {}
                .EtaGn = New Single(11) {}
                .Qnd = New Double(11) {}
                .Qve_vmc = Nothing
                .Qve_nat = Nothing
                .Qve_vmc = New Double(11) {}
                .Qve_nat = New Double(11) {}
                .Af = 0
                .Aw = 0
            End With

            ' INIZIALIZZAZIONE COOLING
            With mCalcolo.mCooling
                ' Per-zone cooling reset. Unlike heating, the cooling season dates in ds are
                ' zeroed for every zone.
                .Ubasamento.Htot = 0
                .Ubasamento.Stot = 0
                .Ucopertura.Htot = 0
                .Ucopertura.Stot = 0
                .Uinfissi.Htot = 0
                .Uinfissi.Stot = 0
                .Uopachi.Htot = 0
                .Uopachi.Stot = 0
                .Htradj = New Double(11) {}
                .hveadj = New Double(11) {}
                .Qd = New Double(11) {}
                .Qg = New Double(11) {}
                .Qu = New Double(11) {}
                .Qa = New Double(11) {}
                .Qve = New Double(11) {}
                .QxsOP = New Double(11) {}
                .QxsTR = New Double(11) {}
                .Qxs_U = New Double(11) {}
                .Qint = New Double(11) {}
                .Qint_U = New Double(11) {}
                .QsolOP = New Double(11) {}
                .QsolTR = New Double(11) {}
                .Qsol_U = New Double(11) {}
                .Tau = New Single(11) {}
                .gamma = New Single(11) {}
                .EtaGn = New Single(11) {}
                .Qnd = New Double(11) {}
                .Qh = New Double(11) {}
                .Qve_vmc = Nothing
                .Qve_nat = Nothing
                .Qve_vmc = New Double(11) {}
                .Qve_nat = New Double(11) {}
                .Af = 0
                .Aw = 0
                .ds.gOff = 0
                .ds.gOn = 0
                .ds.mOff = 0
                .ds.mOn = 0
            End With

            ' flgZnc stays False when mCalcolo.xmlZoneNonClimatizzate_IU is Nothing, so no zone
            ' gets the unheated-zone handling in that case.
            flgZnc = False
            xmlZncIU = mCalcolo.xmlZoneNonClimatizzate_IU
            If Not xmlZncIU Is Nothing Then
                ' True when some Zona element in the table has an id_iu attribute equal to this
                ' zone's id attribute.
                flgZnc = Not (xmlZncIU.SearchForAttribute(Nothing, "Zona", "id_iu", xmlOut.GetAttrValue("id")) Is Nothing)
            End If


            ' F multiplies the days of each month to give ggmH and ggmC. It is set again, to the
            ' same value, before the second pass.
            F = 0.08639999999999999

            Dim ZonaNome As String = xmlOut.GetChildContent("Descrizione")
            ' ZonaNome appears only in messages and as oServizi.Id, while ZonaGuid is the key for
            ' every mCalcolo.DatiC.ZoneT access for this zone.
            Dim ZonaGuid As String = xmlOut.GetAttrValue("guid")

            ' 20120503: zona senza aperture
            ApeConvenzionale = IIf(XMLValueFromPath(xmlOut, "Dati_Generali|ApeConvenzionale") = "True", False, True)

            ' isImpianoAutonomo is only copied into oServizi.Impianto_Autonomo.
            isImpianoAutonomo = IIf(XMLValueFromPath(xmlOut, "Dati_Generali|Impianto_Autonomo") = "True", True, False)

            Sdh = 0.0 : Awh = 0.0
            Dim xTemp As Chilkat.Xml = XMLPointerToPath(xmlOut, "Dati_Generali|Temperatura_Interna")
            Dim Ti, Te As Single
            ' Ti is the heating set-point, set against Tmae in the heating terms, and Te is the
            ' cooling one used in the cooling terms; both come from the same Temperatura_Interna
            ' node.
            Ti = LoadNum(XMLValueFromPath(xTemp, "Riscaldamento|Temperatura"))
            Te = LoadNum(XMLValueFromPath(xTemp, "Raffrescamento|Temperatura"))

            ' Both set-points at zero only post a type-1 warning. The zone is still computed, so
            ' every temperature-driven term becomes coefficient × (0 − Tmae).
            If (Ti = 0 And Te = 0) Then
                cNuovoMessaggio(1, "La zona '" & ZonaNome & "' (scheda 'Fabbricato') non è correttamente definita. I risultati potrebbero non essere validi.")
            End If

            ' Htr and the other coefficients are zeroed here, not inside the ambiente loop.
            ' Whatever the w* calls leave in them after the zone's last ambiente is what the
            ' monthly loop uses.
            Htr = 0.0 : Htr_v = 0.0
            mCalcolo.mHeating.Aw = 0 : mCalcolo.mCooling.Aw = 0
            Sdh = 0.0 : Awh = 0.0

            ' INIZIALIZZAZIONE ARRAY
            Hg = 0.0 : Hg_v = 0.0 : Hu = 0.0 : Hu_v = 0.0
            ' Monthly arrays get fresh zero arrays rather than being cleared element by element.
            Ha = New Double(11) {} : Ha_v = New Double(11) {}
            Qxs_U = New Double(11) {} : Qxs_U_v = New Double(11) {}
            Hve = 0.0 : Hve_v = 0.0
            Hve_vmc = 0.0 : Hve_vmc_v = 0.0
            Hve_nat = 0.0 : Hve_nat_v = 0.0
            SolOP = New Double(11) {} : SolOP_v = New Double(11) {} : SolTR = New Double(11) {} : SolTR_v = New Double(11) {}
            QxsOP = New Double(11) {} : QxsOP_v = New Double(11) {}
            QxsTR = New Double(11) {} : QxsTR_v = New Double(11) {}

            ' udtParziale starts from the template and then gets its own six zero arrays, so the
            ' per-ambiente sums below belong to this zone only.
            udtParziale = udtTotale

            With udtParziale
                .Heating.Phi_sd_op = New Double(11) {}
                .Cooling.Phi_sd_op = New Double(11) {}
                .Heating.Phi_sd_w = New Double(11) {}
                .Cooling.Phi_sd_w = New Double(11) {}
                .Heating.Phi_si_part = New Double(11) {}
                .Cooling.Phi_si_part = New Double(11) {}
            End With

            ' Ht_v and Su_v are handed to wTrasmissione, wTerreno and wHu for every ambiente and
            ' are later stored as the zone's Ht and Su.
            Dim Ht_v As Double = 0, Su_v As Double = 0

            ' First pass over the zone's Ambiente nodes. Here the return values of the w* calls
            ' are not checked; in the second pass each failure raises ERRRORE_DEFINITO_DALLUTENTE.
            xmlCopia_AmbientiNC = XMLPointerToPath(xmlOut, "Ambienti|Ambiente")
            Dim oServizi As ServiziTermici
            Do While Not xmlCopia_AmbientiNC Is Nothing

                ' GTResult is reset from the template for each ambiente, so only this ambiente's
                ' serra contribution is added into udtParziale below.
                GTResult = udtTotale

                ' wTrasmissione also receives mHeating.Aw and mCooling.Aw, whose values are copied
                ' into oServizi after this pass.
                Call wTrasmissione(xmlCopia_AmbientiNC, Htr, Htr_v, mCalcolo.mHeating.Aw, mCalcolo.mCooling.Aw, Sdh, Awh, Ht_v, Su_v, mCalcolo.mHeating)
                Call wTerreno(xmlCopia_AmbientiNC, Hg, Hg_v, Sdh, Ht_v, Su_v, mCalcolo.mHeating)
                Call wHu(xmlCopia_AmbientiNC, Hu, Hu_v, Sdh, Ht_v, Su_v)
                ' wHa receives both set-points and fills the monthly Ha and Ha_v. The last
                ' argument is True here and False in the second pass.
                Call wHa(xmlCopia_AmbientiNC, Ti, Te, Ha, Ha_v, True)

                ' The flux variables are zeroed for each ambiente, so each call's value is added
                ' into qvesup exactly once.
                Phi_ventH = 0.0
                Phi_ventC = 0.0
                Call mVentilazione.wVentilazione(xmlOut, xmlCopia_AmbientiNC, Hve, Hve_v, Hve_vmc, Hve_vmc_v, Hve_nat, Hve_nat_v, Phi_ventH, Phi_ventC, Ore_Funzionamento_Ventilazione)

                ' wApportiSolari is called with False here and True in the second pass.
                Call wApportiSolari(xmlCopia_AmbientiNC, SolOP, SolOP_v, SolTR, SolTR_v, QxsOP, QxsOP_v, QxsTR, QxsTR_v, False)

                ' --- 20170306: qui va chiamato la prima volta per il riscaldamento e la seconda volta per il raffrescamento
                If flgZnc = True Then

                    ' Only for zones flagged in the unheated-zone table. A False result posts a
                    ' type-0 message and the ambiente loop continues; the same failure in the
                    ' second pass raises.
                    If wApportiSerraSolareDiretti(xmlCopia_AmbientiNC, xmlZoneNonClimatizzate, GTResult, xmlRif, False) = False Then
                        cNuovoMessaggio(0, "Errore in calcolo apporti solari serra (zona: '" & xmlOut.GetAttrValue("id") & "' ambiente: '" & xmlCopia_AmbientiNC.GetAttrValue("id") & "'). L'elaborazione viene interrotta.")
                    End If

                End If


                ' Adds this ambiente's Phi_sd_op, Phi_sd_w and Phi_si_part into the zone's monthly
                ' sums. The Phi_si array that the monthly loop also reads is not part of this sum.
                For i = 0 To 11
                    With udtParziale.Heating
                        .Phi_sd_op(i) += GTResult.Heating.Phi_sd_op(i)
                        .Phi_sd_w(i) += GTResult.Heating.Phi_sd_w(i)
                        .Phi_si_part(i) += GTResult.Heating.Phi_si_part(i)
                    End With

                    With udtParziale.Cooling
                        .Phi_sd_op(i) += GTResult.Cooling.Phi_sd_op(i)
                        .Phi_sd_w(i) += GTResult.Cooling.Phi_sd_w(i)
                        .Phi_si_part(i) += GTResult.Cooling.Phi_si_part(i)
                    End With
                Next

                ' --- somma il contributo della ventilazione nascosta ---
                udtParziale.Heating.qvesup += Phi_ventH
                ' qvesup keeps growing across ambienti, starting from the value copied from the
                ' template for this zone.
                udtParziale.Cooling.qvesup += Phi_ventC

                xmlCopia_AmbientiNC = xmlCopia_AmbientiNC.NextSibling

            Loop ' ambienti

            ' The building totals take Sdh and Awh from this first pass. The second pass
            ' recomputes them for the zone, but they are not added again.
            someAp += Sdh

            ' Only zones with ApeConvenzionale add their dispersing area to someApH.
            If ApeConvenzionale Then
                someApH += Sdh
            End If

            someApC += Awh

            ' Sdh and ApeconvSdh both receive the dispersing area, and Awh receives the glazed area,
            ' each rounded to 4 places.
            mCalcolo.DatiC.ZoneT(ZonaGuid).DDim.Sdh = Math.Round(Sdh, 4)
            mCalcolo.DatiC.ZoneT(ZonaGuid).DDim.Awh = Math.Round(Awh, 4)

            mCalcolo.DatiC.ZoneT(ZonaGuid).DDim.ApeconvSdh = Math.Round(Sdh, 4)

            If fApportiInterni Then
                ' In caso di calcolo semplificato, gli apporti interni vanno ripartiti in base alla superficie affollata 
                ' nei singoli ambienti. fd = Superficie Utile particolare della zona
                SUhNd = mCalcolo.DatiC.ZoneT(ZonaGuid).DDim.SUHnd
                ' Worked example: Apeconv 1000, SUhNd 50 and sul 200 give fd = 1000 × 50 / 200 =
                ' 250. A sul of 0 makes this Double division give Infinity or NaN instead of an
                ' error.
                fd = Apeconv * SUhNd / sul
                ' fdTR_H is split from ApeconvSdh by the same area share and becomes the cooling
                ' internal-gain base.
                fdTR_H = ApeconvSdh * SUhNd / sul

                ' Both seasons take the zone area as their Af when the building-level option is
                ' on.
                mCalcolo.mHeating.Af = SUhNd
                mCalcolo.mCooling.Af = SUhNd

            Else
                ' Without the building-level option, wApportiInterni computes the zone's own gain
                ' bases and both Af values from the zone node. Its result is not checked in this
                ' pass.
                Call wApportiInterni(xmlOut, fd, fdTR_H, mCalcolo.mHeating.Af, mCalcolo.mCooling.Af)
            End If

            ' aggiungi anche lo pseudo-elemento U
            If flgZnc = True Then
                ' opachi
                If Not wApportiU(xmlOut, Qint_U, Qsol_U, Qint_U_v, Qsol_U_v, Qxs_U, Qxs_U_v) Then
                End If

            Else
                ' senza inizializzazione di opachi, trasparenti e QxsU, negli esercizi successivi all'ultima modifica
                ' rimangono i valori del precedente altrimenti.
                Qint_U = Nothing
                Qsol_U = Nothing
                Qint_U_v = Nothing
                Qsol_U_v = Nothing
                Qxs_U = Nothing
                Qxs_U_v = Nothing

                Qint_U = New Double(11) {}
                Qsol_U = New Double(11) {}
                Qint_U_v = New Double(11) {}
                Qsol_U_v = New Double(11) {}
                Qxs_U = New Double(11) {}
                Qxs_U_v = New Double(11) {}

            End If

            If flgZnc = True Then
                ' estrai gli apporti dell'ambiente sulla ZNC per associarli anche a queste zone
                If Not wApportiSerraSolareIndiretti(xmlOut, xmlRif, xmlZoneNonClimatizzate_IU, xmlZoneNonClimatizzate, udtParziale) Then
                    ' udtParziale already holds the ambiente sums when it is passed here, so the
                    ' monthly loop reads direct and indirect serra contributions together. A
                    ' failure only posts a message.
                    cNuovoMessaggio(0, "Errore in calcolo apporti solari serra (zona: '" & xmlOut.GetAttrValue("id") & "'). L'elaborazione viene interrotta.")
                End If
            End If

            ' Cm (dipende dalla tipologia di zona)
            Call wCm(xmlOut, Cm, Cm_v)

            ' oServizi collects this zone's results. Cm, Af and Aw come from this first pass,
            ' while the Riscaldamento and Raffrescamento arrays are filled after the second pass.
            oServizi = New ServiziTermici()
            oServizi.Guid = ZonaGuid
            oServizi.Id = ZonaNome
            oServizi.ApeConvenzionale = ApeConvenzionale
            oServizi.Impianto_Autonomo = isImpianoAutonomo
            oServizi.Riscaldamento.pCm = Cm
            oServizi.Raffrescamento.pCm = Cm_v
            oServizi.Riscaldamento.Af = mCalcolo.mHeating.Af
            oServizi.Raffrescamento.Af = mCalcolo.mCooling.Af
            oServizi.Riscaldamento.Aw = mCalcolo.mHeating.Aw
            oServizi.Raffrescamento.Aw = mCalcolo.mCooling.Aw

            ' First-pass monthly heating terms. Each temperature-driven term is coefficient × (Ti
            ' − Tmae) × ggmH and is written only when its coefficient is positive, otherwise the
            ' zero from the reset stays. A month with Tmae above Ti gives a negative term.
            For i = 0 To 11
                ' somma i contributi degli opachi IU e non
                mCalcolo.mHeating.Htradj(i) = Htr + Hg + Hu + Ha(i)
                mCalcolo.mHeating.hveadj(i) = Hve
                ' Worked example: a 31-day month gives ggmH = 0.0864 × 31 = 2.6784.
                ggmH = F * GGM(i)

                If Htr > 0 Then
                    ' With Htr = 100, Ti = 20, Tmae = 5 and ggmH = 2.6784, Qd = 100 × 15 × 2.6784
                    ' = 4017.6 after rounding to 3 places.
                    mCalcolo.mHeating.Qd(i) = Math.Round(Htr * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hg > 0 Then
                    mCalcolo.mHeating.Qg(i) = Math.Round(Hg * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hu > 0 Then
                    mCalcolo.mHeating.Qu(i) = Math.Round(Hu * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Ha(i) > 0 Then
                    mCalcolo.mHeating.Qa(i) = Math.Round(Ha(i) * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If

                If QxsOP(i) > 0 Then
                    ' The opaque and transparent extra terms scale with ggmH only, with no
                    ' temperature difference; the U-element value is only rounded.
                    mCalcolo.mHeating.QxsOP(i) = Math.Round(QxsOP(i) * ggmH, 3)
                End If
                If QxsTR(i) > 0 Then
                    mCalcolo.mHeating.QxsTR(i) = Math.Round(QxsTR(i) * ggmH, 3)
                End If
                If Qxs_U(i) > 0 Then
                    mCalcolo.mHeating.Qxs_U(i) = Math.Round(Qxs_U(i), 3)
                End If

                If Hve > 0 Then
                    mCalcolo.mHeating.Qve(i) = Math.Round(Hve * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hve_vmc > 0 Then
                    mCalcolo.mHeating.Qve_vmc(i) = Math.Round(Hve_vmc * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hve_nat > 0 Then
                    mCalcolo.mHeating.Qve_nat(i) = Math.Round(Hve_nat * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If

                If fd > 0 Then
                    ' Internal gains are fd × ggmH; a zero or negative fd leaves Qint at 0.
                    mCalcolo.mHeating.Qint(i) = Math.Round(fd * ggmH, 3)
                End If
                If (Qint_U(i) > 0) Then
                    mCalcolo.mHeating.Qint_U(i) = Math.Round(Qint_U(i), 3)
                End If

                If SolOP(i) > 0 Then
                    ' Solar terms use the plain day count GGM(i), not ggmH. SolOP 10 in a 30-day
                    ' month gives QsolOP 300.
                    mCalcolo.mHeating.QsolOP(i) = Math.Round(SolOP(i) * GGM(i), 3)
                End If
                If SolTR(i) > 0 Then
                    mCalcolo.mHeating.QsolTR(i) = Math.Round(SolTR(i) * GGM(i), 3)
                End If
                If Qsol_U(i) > 0 Then
                    mCalcolo.mHeating.Qsol_U(i) = Math.Round(Qsol_U(i), 3)
                End If

                ' additivi rispetto al metodo precedente (serra)
                If (udtParziale.Heating.Phi_sd_op(i) > 0 Or udtParziale.Heating.Phi_sd_w(i) > 0) Then
                    ' When either direct serra array is positive for the month, the direct opaque,
                    ' direct window and Phi_si fluxes, each times the days and rounded, are added
                    ' onto QsolTR. They then count among the gains weighted by EtaGn.
                    mCalcolo.mHeating.QsolTR(i) += Math.Round(udtParziale.Heating.Phi_sd_op(i) * GGM(i), 3)
                    mCalcolo.mHeating.QsolTR(i) += Math.Round(udtParziale.Heating.Phi_sd_w(i) * GGM(i), 3)
                    mCalcolo.mHeating.QsolTR(i) += Math.Round(udtParziale.Heating.Phi_si(i) * GGM(i), 3)
                End If

                ' costante (Tras+Vent)
                If mCalcolo.mHeating.Htradj(i) + mCalcolo.mHeating.hveadj(i) > 0.0# Then
                    ' Tau = Cm / 3.6 / (Htradj + hveadj), rounded to 4 places; for example Cm
                    ' 36000 with a total of 100 gives 100. A non-positive total leaves Tau at 0
                    ' and avoids the division.
                    mCalcolo.mHeating.Tau(i) = Math.Round(Cm / 3.6# / (mCalcolo.mHeating.Htradj(i) + mCalcolo.mHeating.hveadj(i)), 4)
                End If

            Next i


            ' These three calls consume the first-pass mHeating. Right after them mHeating is
            ' cleared and rebuilt, so the first-pass monthly terms survive only through what these
            ' routines keep.
            Call wetagnH(mCalcolo.mHeating)
            Call cLimitiFunzionamentoZona(mCalcolo.mHeating)
            Call ScriviDatiClimatici(xmlRif)


            With mCalcolo.mHeating
                ' mHeating.ds is not reset here or anywhere else in this function, so the heating
                ' season dates merged into mHeatingP after the second pass are whatever the called
                ' routines left in it.
                .Ubasamento.Htot = 0
                .Ubasamento.Stot = 0
                .Ucopertura.Htot = 0
                .Ucopertura.Stot = 0
                .Utrasparenti.Htot = 0
                .Utrasparenti.Stot = 0
                .Uopachi.Htot = 0
                .Uopachi.Stot = 0
                .Htradj = Nothing
                .hveadj = Nothing
                .Htradj = New Double(11) {}
                .hveadj = New Double(11) {}
                .Qd = Nothing
                .Qg = Nothing
                .Qu = Nothing
                .Qa = Nothing
                .Qve = Nothing
                .QxsOP = Nothing
                .QxsTR = Nothing
                .Qxs_U = Nothing
                .Qint = Nothing
                .Qint_U = Nothing
                .QsolOP = Nothing
                .QsolTR = Nothing
                .Qsol_U = Nothing
                .Tau = Nothing
                .gamma = Nothing
                .EtaGn = Nothing
                .Qnd = Nothing
                .Qd = New Double(11) {}
                .Qg = New Double(11) {}
                .Qu = New Double(11) {}
                .Qa = New Double(11) {}
                .Qve = New Double(11) {}
                .QxsOP = New Double(11) {}
                .QxsTR = New Double(11) {}
                .Qxs_U = New Double(11) {}
                .Qint = New Double(11) {}
                .Qint_U = New Double(11) {}
                .QsolOP = New Double(11) {}
                .QsolTR = New Double(11) {}
                .Qsol_U = New Double(11) {}
                .Tau = New Single(11) {}
                .gamma = New Single(11) {}
                .EtaGn = New Single(11) {}
                .Qnd = New Double(11) {}
                .Qve_vmc = Nothing
                .Qve_nat = Nothing
                .Qve_vmc = New Double(11) {}
                .Qve_nat = New Double(11) {}
                .Af = 0
                .Aw = 0
            End With

            ' Same value as in the first pass, so ggmH matches between passes.
            F = 0.08639999999999999

            Htr = 0.0 : Htr_v = 0.0
            mCalcolo.mHeating.Aw = 0
            mCalcolo.mCooling.Aw = 0
            Sdh = 0.0 : Awh = 0.0


            ' INIZIALIZZAZIONE ARRAY
            Hg = 0.0 : Hg_v = 0.0 : Hu = 0.0 : Hu_v = 0.0
            Ha = Nothing : Ha_v = Nothing
            Ha = New Double(11) {} : Ha_v = New Double(11) {}
            Qxs_U = Nothing : Qxs_U_v = Nothing
            Qxs_U = New Double(11) {} : Qxs_U_v = New Double(11) {}
            Hve = 0.0 : Hve_v = 0.0
            Hve_vmc = 0.0 : Hve_vmc_v = 0.0
            Hve_nat = 0.0 : Hve_nat_v = 0.0
            SolOP = Nothing : SolOP_v = Nothing : SolTR = Nothing : SolTR_v = Nothing
            SolOP = New Double(11) {} : SolOP_v = New Double(11) {} : SolTR = New Double(11) {} : SolTR_v = New Double(11) {}
            QxsOP = Nothing : QxsOP_v = Nothing : QxsTR = Nothing : QxsTR_v = Nothing
            QxsOP = New Double(11) {} : QxsOP_v = New Double(11) {} : QxsTR = New Double(11) {} : QxsTR_v = New Double(11) {}

            ' udtParziale is rebuilt from the template so the second pass does not add onto the
            ' first pass's serra sums.
            udtParziale = udtTotale

            With udtParziale
                .Heating.Phi_sd_op = New Double(11) {}
                .Cooling.Phi_sd_op = New Double(11) {}
                .Heating.Phi_sd_w = New Double(11) {}
                .Cooling.Phi_sd_w = New Double(11) {}
                .Heating.Phi_si_part = New Double(11) {}
                .Cooling.Phi_si_part = New Double(11) {}
            End With

            Ht_v = 0.0 : Su_v = 0.0

            Ht_v = 0 : Su_v = 0

            ' Second pass over the same Ambiente nodes with every coefficient zeroed again. Here
            ' each failing call raises ERRRORE_DEFINITO_DALLUTENTE, and no handler in this
            ' function catches it.
            xmlCopia_AmbientiNC = XMLPointerToPath(xmlOut, "Ambienti|Ambiente")
            Do While Not xmlCopia_AmbientiNC Is Nothing

                GTResult = udtTotale

                ' RE-INIZIALIZZAZIONE PER CALCOLO ESTIVO
                If Not wTrasmissione(xmlCopia_AmbientiNC, Htr, Htr_v, mCalcolo.mHeating.Aw, mCalcolo.mCooling.Aw, Sdh, Awh, Ht_v, Su_v, mCalcolo.mHeating) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If
                If Not wTerreno(xmlCopia_AmbientiNC, Hg, Hg_v, Sdh, Ht_v, Su_v, mCalcolo.mHeating) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If
                If Not wHu(xmlCopia_AmbientiNC, Hu, Hu_v, Sdh, Ht_v, Su_v) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If
                ' wHa is called with False here, and wApportiSolari below with True. The _v values
                ' left after this pass are the ones the cooling calculation uses.
                If Not wHa(xmlCopia_AmbientiNC, Ti, Te, Ha, Ha_v, False) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If

                Phi_ventH = 0.0
                Phi_ventC = 0.0
                If Not mVentilazione.wVentilazione(xmlOut, xmlCopia_AmbientiNC, Hve, Hve_v, Hve_vmc, Hve_vmc_v, Hve_nat, Hve_nat_v, Phi_ventH, Phi_ventC, Ore_Funzionamento_Ventilazione) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If

                If Not wApportiSolari(xmlCopia_AmbientiNC, SolOP, SolOP_v, SolTR, SolTR_v, QxsOP, QxsOP_v, QxsTR, QxsTR_v, True) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If

                ' --- 20170306: qui va chiamato la prima volta per il riscaldamento e la seconda volta per il raffrescamento
                If flgZnc = True Then

                    If wApportiSerraSolareDiretti(xmlCopia_AmbientiNC, xmlZoneNonClimatizzate, GTResult, xmlRif, False) = False Then
                        Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                    End If

                End If


                For i = 0 To 11
                    With udtParziale.Heating
                        .Phi_sd_op(i) += GTResult.Heating.Phi_sd_op(i)
                        .Phi_sd_w(i) += GTResult.Heating.Phi_sd_w(i)
                        .Phi_si_part(i) += GTResult.Heating.Phi_si_part(i)
                    End With

                    With udtParziale.Cooling
                        .Phi_sd_op(i) += GTResult.Cooling.Phi_sd_op(i)
                        .Phi_sd_w(i) += GTResult.Cooling.Phi_sd_w(i)
                        .Phi_si_part(i) += GTResult.Cooling.Phi_si_part(i)
                    End With
                Next

                ' --- somma il contributo della ventilazione nascosta ---
                udtParziale.Heating.qvesup += Phi_ventH
                udtParziale.Cooling.qvesup += Phi_ventC

                xmlCopia_AmbientiNC = xmlCopia_AmbientiNC.NextSibling

            Loop


            ' The second pass splits the building-level internal gains by SUEP instead of SUHnd,
            ' so fd, fdTR_H and both Af values can differ from the first pass.
            If fApportiInterni Then
                ' In caso di calcolo semplificato, gli apporti interni vanno ripartiti in base alla superficie affollata 
                ' nei singoli ambienti.
                SUhNd = mCalcolo.DatiC.ZoneT(xmlOut.GetAttrValue("guid")).DDim.SUEP

                fd = Apeconv * SUhNd / sul
                fdTR_H = ApeconvSdh * SUhNd / sul

                mCalcolo.mHeating.Af = SUhNd
                mCalcolo.mCooling.Af = SUhNd

            Else
                ' Here a False result from wApportiInterni raises instead of being ignored.
                If Not wApportiInterni(xmlOut, fd, fdTR_H, mCalcolo.mHeating.Af, mCalcolo.mCooling.Af) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If
            End If

            ' opachi, trasparenti e U
            If flgZnc = True Then

                ' opachi
                If Not wApportiU(xmlOut, Qint_U, Qsol_U, Qint_U_v, Qsol_U_v, Qxs_U, Qxs_U_v) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If

            Else
                Qint_U = Nothing
                Qsol_U = Nothing
                Qint_U_v = Nothing
                Qsol_U_v = Nothing
                Qxs_U = Nothing
                Qxs_U_v = Nothing

                Qint_U = New Double(11) {}
                Qsol_U = New Double(11) {}
                Qint_U_v = New Double(11) {}
                Qsol_U_v = New Double(11) {}
                Qxs_U = New Double(11) {}
                Qxs_U_v = New Double(11) {}

            End If

            ' estrai gli apporti dell'ambiente sulla ZNC per associarli anche a queste zone
            If flgZnc = True Then
                If Not wApportiSerraSolareIndiretti(xmlOut, xmlRif, xmlZoneNonClimatizzate_IU, xmlZoneNonClimatizzate, udtParziale) Then
                    Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
                End If
            End If

            If Not wCm(xmlOut, Cm, Cm_v) Then
                Err.Raise(ERRRORE_DEFINITO_DALLUTENTE)
            End If

            ' Second-pass heating terms, computed as in the first pass; these are the ones stored
            ' on the zone and totalled.
            For i = 0 To 11
                ' somma i contributi degli opachi IU e non
                mCalcolo.mHeating.Htradj(i) = Htr + Hg + Hu + Ha(i)
                mCalcolo.mHeating.hveadj(i) = Hve
                ggmH = F * GGM(i)

                If Htr > 0 Then
                    mCalcolo.mHeating.Qd(i) = Math.Round(Htr * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hg > 0 Then
                    mCalcolo.mHeating.Qg(i) = Math.Round(Hg * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hu > 0 Then
                    mCalcolo.mHeating.Qu(i) = Math.Round(Hu * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Ha(i) > 0 Then
                    mCalcolo.mHeating.Qa(i) = Math.Round(Ha(i) * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If

                If QxsOP(i) > 0 Then
                    mCalcolo.mHeating.QxsOP(i) = Math.Round(QxsOP(i) * ggmH, 3)
                End If
                If QxsTR(i) > 0 Then
                    mCalcolo.mHeating.QxsTR(i) = Math.Round(QxsTR(i) * ggmH, 3)
                End If
                If Qxs_U(i) > 0 Then
                    mCalcolo.mHeating.Qxs_U(i) = Math.Round(Qxs_U(i), 3)
                End If

                If Hve > 0 Then
                    mCalcolo.mHeating.Qve(i) = Math.Round(Hve * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hve_vmc > 0 Then
                    mCalcolo.mHeating.Qve_vmc(i) = Math.Round(Hve_vmc * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If
                If Hve_nat > 0 Then
                    mCalcolo.mHeating.Qve_nat(i) = Math.Round(Hve_nat * (Ti - mCalcolo.DClimaticiH.Tmae(i)) * ggmH, 3)
                End If

                If fd > 0 Then
                    mCalcolo.mHeating.Qint(i) = Math.Round(fd * ggmH, 3)
                End If
                If (Qint_U(i) > 0) Then
                    mCalcolo.mHeating.Qint_U(i) = Math.Round(Qint_U(i), 3)
                End If

                If SolOP(i) > 0 Then
                    mCalcolo.mHeating.QsolOP(i) = Math.Round(SolOP(i) * GGM(i), 3)
                End If
                If SolTR(i) > 0 Then
                    mCalcolo.mHeating.QsolTR(i) = Math.Round(SolTR(i) * GGM(i), 3)
                End If
                If Qsol_U(i) > 0 Then
                    mCalcolo.mHeating.Qsol_U(i) = Math.Round(Qsol_U(i), 3)
                End If

                ' additivi rispetto al metodo precedente (serra)
                If (udtParziale.Heating.Phi_sd_op(i) > 0 Or udtParziale.Heating.Phi_sd_w(i) > 0) Then
                    mCalcolo.mHeating.QsolTR(i) += Math.Round(udtParziale.Heating.Phi_sd_op(i) * GGM(i), 3)
                    mCalcolo.mHeating.QsolTR(i) += Math.Round(udtParziale.Heating.Phi_sd_w(i) * GGM(i), 3)
                    mCalcolo.mHeating.QsolTR(i) += Math.Round(udtParziale.Heating.Phi_si(i) * GGM(i), 3)
                End If

                ' costante (Tras+Vent)
                If mCalcolo.mHeating.Htradj(i) + mCalcolo.mHeating.hveadj(i) > 0.0# Then
                    mCalcolo.mHeating.Tau(i) = Math.Round(Cm / 3.6# / (mCalcolo.mHeating.Htradj(i) + mCalcolo.mHeating.hveadj(i)), 4)
                End If

            Next i

            ' EtaGn is read in the need sum below and nothing else in this function writes it.
            ' wetagnH therefore has to run after the monthly terms and Tau are filled and before
            ' that sum.
            Call wetagnH(mCalcolo.mHeating)

            For i = 0 To 11
                ' Heating need is the losses (Qd, Qg, Qu, Qa, the Qxs terms and Qve, less QsolOP)
                ' minus EtaGn × gains (Qint, Qint_U, QsolTR, Qsol_U), rounded and passed with 0 to
                ' fMax. Example: losses 5000, gains 2000 and EtaGn 0.9 give 5000 − 1800 = 3200.
                somqnd = mCalcolo.mHeating.Qd(i) + mCalcolo.mHeating.Qg(i) + mCalcolo.mHeating.Qu(i) + mCalcolo.mHeating.Qa(i)
                somqnd = somqnd + (mCalcolo.mHeating.QxsOP(i) + mCalcolo.mHeating.QxsTR(i)) + mCalcolo.mHeating.Qxs_U(i) - mCalcolo.mHeating.QsolOP(i) + mCalcolo.mHeating.Qve(i)
                somqnd = somqnd - mCalcolo.mHeating.EtaGn(i) * (mCalcolo.mHeating.Qint(i) + mCalcolo.mHeating.Qint_U(i) + mCalcolo.mHeating.QsolTR(i) + mCalcolo.mHeating.Qsol_U(i))
                mCalcolo.mHeating.Qnd(i) = fMax(0, Math.Round(somqnd, 3))

                ' With mechanical ventilation the same balance is redone with Qve_vmc in place of
                ' Qve to give Qnd_eff; otherwise Qnd_eff equals Qnd.
                If Hve_vmc > 0 Then
                    ' c'è VMC
                    somqnd = 0
                    somqnd = mCalcolo.mHeating.Qd(i) + mCalcolo.mHeating.Qg(i) + mCalcolo.mHeating.Qu(i) + mCalcolo.mHeating.Qa(i)
                    somqnd = somqnd + (mCalcolo.mHeating.QxsOP(i) + mCalcolo.mHeating.QxsTR(i)) + mCalcolo.mHeating.Qxs_U(i) - mCalcolo.mHeating.QsolOP(i) + mCalcolo.mHeating.Qve_vmc(i)
                    somqnd = somqnd - mCalcolo.mHeating.EtaGn(i) * (mCalcolo.mHeating.Qint(i) + mCalcolo.mHeating.Qint_U(i) + mCalcolo.mHeating.QsolTR(i) + mCalcolo.mHeating.Qsol_U(i))
                    mCalcolo.mHeating.Qnd_eff(i) = fMax(0, Math.Round(somqnd, 3))
                Else
                    mCalcolo.mHeating.Qnd_eff(i) = mCalcolo.mHeating.Qnd(i)
                End If

                ' Zone results are added into the building totals month by month; this relies on
                ' mHeatingP having been zeroed before the zone loop.
                With mCalcolo.mHeatingP
                    .Htradj(i) += mCalcolo.mHeating.Htradj(i)
                    .hveadj(i) += mCalcolo.mHeating.hveadj(i)
                    .Qd(i) += mCalcolo.mHeating.Qd(i)
                    .Qg(i) += mCalcolo.mHeating.Qg(i)
                    .Qu(i) += mCalcolo.mHeating.Qu(i)
                    .Qa(i) += mCalcolo.mHeating.Qa(i)
                    .Qve(i) += mCalcolo.mHeating.Qve(i)
                    .Qint(i) += mCalcolo.mHeating.Qint(i)
                    .Qint_U(i) += mCalcolo.mHeating.Qint_U(i)
                    .QsolOP(i) += mCalcolo.mHeating.QsolOP(i)
                    .QsolTR(i) += mCalcolo.mHeating.QsolTR(i)
                    .Qsol_U(i) += mCalcolo.mHeating.Qsol_U(i)
                    .Qnd(i) += mCalcolo.mHeating.Qnd(i)
                    .Qnd_eff(i) += mCalcolo.mHeating.Qnd_eff(i)
                End With
            Next

            ' The zone's heating record gets the second-pass coefficients and its own fresh
            ' arrays, filled element by element, so it keeps its values when mHeating is
            ' reallocated for the next zone.
            With oServizi.Riscaldamento
                .Hd = Htr
                .Hg = Hg
                .Hu = Hu
                .Hve = Hve
                .HveVmc = Hve_vmc
                .HveNat = Hve_nat
                .Ht = Ht_v
                .Su = Su_v
                .QveSup = udtParziale.Heating.qvesup

                .Ha = New Double(11) {}
                .Htradj = New Double(11) {}
                .HveAdj = New Double(11) {}
                .Qd = New Double(11) {}
                .Qg = New Double(11) {}
                .Qu = New Double(11) {}
                .Qa = New Double(11) {}
                .Qve = New Double(11) {}
                .Qvevmc = New Double(11) {}
                .QveNat = New Double(11) {}
                .QxsOP = New Double(11) {}
                .QxsTR = New Double(11) {}
                .Qxs_U = New Double(11) {}
                .Qint = New Double(11) {}
                .Qint_U = New Double(11) {}
                .QsolOP = New Double(11) {}
                .QsolTR = New Double(11) {}
                .Qsol_U = New Double(11) {}
                .Tau = New Double(11) {}
                .gamma = New Double(11) {}
                .EtaGn = New Double(11) {}
                .Qnd = New Double(11) {}
                .Qnd_eff = New Double(11) {}
                .QndWh = New Double(11) {}
                .Qnd_effWh = New Double(11) {}

                For i = 0 To 11
                    .Ha(i) = Ha(i)
                    .Htradj(i) = mCalcolo.mHeating.Htradj(i)
                    .HveAdj(i) = mCalcolo.mHeating.hveadj(i)
                    .Qd(i) = mCalcolo.mHeating.Qd(i)
                    .Qg(i) = mCalcolo.mHeating.Qg(i)
                    .Qu(i) = mCalcolo.mHeating.Qu(i)
                    .Qa(i) = mCalcolo.mHeating.Qa(i)
                    .Qve(i) = mCalcolo.mHeating.Qve(i)
                    .Qvevmc(i) = mCalcolo.mHeating.Qve_vmc(i)
                    .QveNat(i) = mCalcolo.mHeating.Qve_nat(i)
                    .QxsOP(i) = mCalcolo.mHeating.QxsOP(i)
                    .QxsTR(i) = mCalcolo.mHeating.QxsTR(i)
                    .Qxs_U(i) = mCalcolo.mHeating.Qxs_U(i)
                    .Qint(i) = mCalcolo.mHeating.Qint(i)
                    .Qint_U(i) = mCalcolo.mHeating.Qint_U(i)
                    .QsolOP(i) = mCalcolo.mHeating.QsolOP(i)
                    .QsolTR(i) = mCalcolo.mHeating.QsolTR(i)
                    .Qsol_U(i) = mCalcolo.mHeating.Qsol_U(i)
                    .Tau(i) = Math.Round(mCalcolo.mHeating.Tau(i), 4)
                    .gamma(i) = Math.Round(mCalcolo.mHeating.gamma(i), 4)
                    .EtaGn(i) = Math.Round(mCalcolo.mHeating.EtaGn(i), 4)
                    .Qnd(i) = mCalcolo.mHeating.Qnd(i)
                    .Qnd_eff(i) = mCalcolo.mHeating.Qnd_eff(i)
                    ' QndWh is Qnd divided by 0.0036, so 3.6 becomes 1000. It is not rounded.
                    .QndWh(i) = mCalcolo.mHeating.Qnd(i) / 0.0036
                    .Qnd_effWh(i) = mCalcolo.mHeating.Qnd_eff(i) / 0.0036
                Next
            End With

            ' The heating record is stored on the zone entry keyed by ZonaGuid.
            mCalcolo.DatiC.ZoneT(ZonaGuid).ScambiH = oServizi.Riscaldamento

            ' scrittura e accumulo della durata stagionale di riscaldamento
            With mCalcolo.mHeatingP
                ' The building heating start keeps the earliest zone start. An unset gOn of 0
                ' takes the zone's date, and otherwise the zone's date wins only if earlier.
                ' DateSerial with year 0 puts both dates in the same year, so only month and day
                ' decide.
                If .ds.gOn = 0 Then
                    .ds.gOn = mCalcolo.mHeating.ds.gOn : .ds.mOn = mCalcolo.mHeating.ds.mOn
                ElseIf DateSerial(0, mCalcolo.mHeating.ds.mOn, mCalcolo.mHeating.ds.gOn) < DateSerial(0, .ds.mOn, .ds.gOn) Then
                    .ds.gOn = mCalcolo.mHeating.ds.gOn : .ds.mOn = mCalcolo.mHeating.ds.mOn
                End If
                ' The building heating end keeps the latest zone end by the same rule.
                If .ds.gOff = 0 Then
                    .ds.gOff = mCalcolo.mHeating.ds.gOff : .ds.mOff = mCalcolo.mHeating.ds.mOff
                ElseIf DateSerial(0, mCalcolo.mHeating.ds.mOff, mCalcolo.mHeating.ds.gOff) > DateSerial(0, .ds.mOff, .ds.gOff) Then
                    .ds.gOff = mCalcolo.mHeating.ds.gOff : .ds.mOff = mCalcolo.mHeating.ds.mOff
                End If
            End With

            ' -----------------------------------
            ' estate / raffrescamento
            ' -----------------------------------
            For i = 0 To 11

                ' somma i contributi degli opachi IU e non
                mCalcolo.mCooling.Htradj(i) = Htr_v + Hg_v + Hu_v + Ha_v(i)
                mCalcolo.mCooling.hveadj(i) = Hve_v

                ' ggmC reads GGMese directly rather than the GGM copy; the values are the same.
                ggmC = F * GGMese(i)

                If Htr_v > 0 Then
                    mCalcolo.mCooling.Qd(i) = Math.Round(Htr_v * (Te - mCalcolo.DClimaticiH.Tmae(i)) * ggmC, 3)
                End If
                If Hg_v > 0 Then
                    mCalcolo.mCooling.Qg(i) = Math.Round(Hg_v * (Te - mCalcolo.DClimaticiH.Tmae(i)) * ggmC, 3)
                End If
                If Hu_v > 0 Then
                    mCalcolo.mCooling.Qu(i) = Math.Round(Hu_v * (Te - mCalcolo.DClimaticiH.Tmae(i)) * ggmC, 3)
                End If
                If Ha_v(i) > 0 Then
                    mCalcolo.mCooling.Qa(i) = Math.Round(Ha_v(i) * (Te - mCalcolo.DClimaticiH.Tmae(i)) * ggmC, 3)
                End If

                If QxsOP_v(i) > 0 Then
                    ' The cooling Qxs terms use the fixed factor 0.744 × 3.6 instead of the day
                    ' factor; QxsOP_v 10 gives 26.784.
                    mCalcolo.mCooling.QxsOP(i) = Math.Round(QxsOP_v(i) * 0.744 * 3.6, 3)
                End If
                If QxsTR_v(i) > 0 Then
                    mCalcolo.mCooling.QxsTR(i) = Math.Round(QxsTR_v(i) * 0.744 * 3.6, 3)
                End If
                If Qxs_U_v(i) > 0 Then
                    mCalcolo.mCooling.Qxs_U(i) = Math.Round(Qxs_U_v(i), 3)
                End If

                If Hve_v > 0 Then
                    mCalcolo.mCooling.Qve(i) = Math.Round(Hve_v * (Te - mCalcolo.DClimaticiH.Tmae(i)) * ggmC, 3)
                End If
                If Hve_vmc_v > 0 Then
                    mCalcolo.mCooling.Qve_vmc(i) = Math.Round(Hve_vmc_v * (Te - mCalcolo.DClimaticiH.Tmae(i)) * ggmC, 3)
                End If
                If Hve_nat_v > 0 Then
                    mCalcolo.mCooling.Qve_nat(i) = Math.Round(Hve_nat_v * (Te - mCalcolo.DClimaticiH.Tmae(i)) * ggmC, 3)
                End If

                If fdTR_H > 0 Then
                    ' Cooling internal gains are fdTR_H × ggmC and stay 0 when fdTR_H is not
                    ' positive.
                    mCalcolo.mCooling.Qint(i) = Math.Round(fdTR_H * ggmC, 3)
                End If
                If Qint_U_v(i) > 0 Then
                    mCalcolo.mCooling.Qint_U(i) = Math.Round(Qint_U_v(i), 3)
                End If

                If SolOP_v(i) > 0 Then
                    mCalcolo.mCooling.QsolOP(i) = Math.Round(SolOP_v(i) * GGMese(i), 3)
                End If
                If SolTR_v(i) > 0 Then
                    mCalcolo.mCooling.QsolTR(i) = Math.Round(SolTR_v(i) * GGMese(i), 3)
                End If
                If Qsol_U_v(i) > 0 Then
                    mCalcolo.mCooling.Qsol_U(i) = Math.Round(Qsol_U_v(i), 3)
                End If

                ' additivi rispetto al metodo precedente (serra)
                If (udtParziale.Cooling.Phi_sd_op(i) > 0 Or udtParziale.Cooling.Phi_sd_w(i) > 0) Then
                    ' The same serra addition as for heating, using the cooling arrays and GGMese.
                    mCalcolo.mCooling.QsolTR(i) += Math.Round(udtParziale.Cooling.Phi_sd_op(i) * GGMese(i), 3)
                    mCalcolo.mCooling.QsolTR(i) += Math.Round(udtParziale.Cooling.Phi_sd_w(i) * GGMese(i), 3)
                    mCalcolo.mCooling.QsolTR(i) += Math.Round(udtParziale.Cooling.Phi_si(i) * GGMese(i), 3)
                End If

                ' costante (Tras+Vent)
                If mCalcolo.mCooling.Htradj(i) + mCalcolo.mCooling.hveadj(i) > 0.0# Then
                    ' Cooling Tau uses Cm_v and the cooling coefficients, with the same guard
                    ' against a non-positive denominator.
                    mCalcolo.mCooling.Tau(i) = Math.Round(Cm_v / 3.6# / (mCalcolo.mCooling.Htradj(i) + mCalcolo.mCooling.hveadj(i)), 4)
                End If

            Next i


            ' numero giorni di attivazione per raffrescamento
            mCalcolo.mCooling.gg_attivazione = Nothing
            ' Both activation-day arrays are dropped and reallocated as twelve zeros before they
            ' are filled.
            mCalcolo.mCooling.gg_attivazione_eff = Nothing
            mCalcolo.mCooling.gg_attivazione = New Integer(11) {}
            mCalcolo.mCooling.gg_attivazione_eff = New Integer(11) {}

            ' gg_attivazione is passed freshly zeroed together with Qve and DClimatici.Tmae, which
            ' is a different Tmae source from the DClimaticiH one used for the cooling terms.
            cDurataStagioneRaffrescamento(mCalcolo.mCooling, mCalcolo.mCooling.gg_attivazione, mCalcolo.mCooling.Qve, mCalcolo.DClimatici.Tmae)

            mCalcolo.mCooling.Qgn = Nothing
            mCalcolo.mCooling.qht = Nothing
            mCalcolo.mCooling.Qgn = New Double(11) {}
            mCalcolo.mCooling.qht = New Double(11) {}

            For i = 0 To 11

                ' Qgn gathers the gains (Qint, Qint_U, QsolTR). qht gathers transmission, ground,
                ' U, Ha, the Qxs terms and Qve, less QsolOP and Qsol_U, so Qsol_U is subtracted on
                ' the exchange side here rather than added as a gain as in heating.
                mCalcolo.mCooling.Qgn(i) = mCalcolo.mCooling.Qint(i) + mCalcolo.mCooling.Qint_U(i) + mCalcolo.mCooling.QsolTR(i)
                somqnd_v = mCalcolo.mCooling.Qd(i) + mCalcolo.mCooling.Qg(i) + mCalcolo.mCooling.Qu(i) + mCalcolo.mCooling.Qa(i)
                somqnd_v = somqnd_v + mCalcolo.mCooling.QxsOP(i) + mCalcolo.mCooling.QxsTR(i) + mCalcolo.mCooling.Qxs_U(i)
                somqnd_v = somqnd_v - (mCalcolo.mCooling.QsolOP(i) + mCalcolo.mCooling.Qsol_U(i))

                mCalcolo.mCooling.qht(i) = somqnd_v + mCalcolo.mCooling.Qve(i)

                ' 20170802: variabili di appoggio per la verifica con ventilazione vmc.
                If Hve_vmc_v > 0 Then
                    ' c'è VMC
                    mCalcolo.mCooling.Qht_eff(i) = somqnd_v + mCalcolo.mCooling.Qve_vmc(i)
                Else
                    mCalcolo.mCooling.Qht_eff(i) = mCalcolo.mCooling.qht(i)
                End If

            Next

            ' Only with mechanical cooling ventilation is a second activation count computed, from
            ' Qve_vmc and TmaeRaff; otherwise the effective count copies the standard one.
            If Hve_vmc_v > 0 Then

                cDurataStagioneRaffrescamento(mCalcolo.mCooling, mCalcolo.mCooling.gg_attivazione_eff, mCalcolo.mCooling.Qve_vmc, TmaeRaff)

            Else
                For i = 0 To 11
                    mCalcolo.mCooling.gg_attivazione_eff(i) = mCalcolo.mCooling.gg_attivazione(i)
                Next
            End If


            For i = 0 To 11

                ' tau e eta sono nulli per qgn e qht nulle
                If mCalcolo.mCooling.gg_attivazione(i) = 0 Then
                    ' Months are scaled by their share of active days. No active days zero the
                    ' month, a full month leaves it unchanged, and 15 of 30 days halves Qgn and
                    ' qht.
                    mCalcolo.mCooling.Qgn(i) = 0
                    mCalcolo.mCooling.qht(i) = 0
                ElseIf mCalcolo.mCooling.gg_attivazione(i) = GGMese(i) Then
                Else

                    ' gg_attivazione is Integer but / gives a floating-point ratio, so 15 / 30
                    ' yields 0.5 rather than 0.
                    somqnd_v = mCalcolo.mCooling.gg_attivazione(i) / GGMese(i)

                    mCalcolo.mCooling.Qgn(i) = mCalcolo.mCooling.Qgn(i) * somqnd_v
                    mCalcolo.mCooling.qht(i) = mCalcolo.mCooling.qht(i) * somqnd_v

                End If


                ' tau e eta sono nulli per qgn e qht nulle
                If mCalcolo.mCooling.gg_attivazione_eff(i) = 0 Then
                    ' Qht_eff is scaled the same way by the effective activation days.
                    mCalcolo.mCooling.Qht_eff(i) = 0
                ElseIf mCalcolo.mCooling.gg_attivazione_eff(i) = GGMese(i) Then
                Else

                    somqnd_v = mCalcolo.mCooling.gg_attivazione_eff(i) / GGMese(i)

                    mCalcolo.mCooling.Qht_eff(i) = mCalcolo.mCooling.Qht_eff(i) * somqnd_v

                End If

                ' Rounding comes after the scaling, so the stored values are the scaled ones.
                mCalcolo.mCooling.Qgn(i) = Math.Round(mCalcolo.mCooling.Qgn(i), 3)
                mCalcolo.mCooling.qht(i) = Math.Round(mCalcolo.mCooling.qht(i), 3)
                mCalcolo.mCooling.Qht_eff(i) = Math.Round(mCalcolo.mCooling.Qht_eff(i), 3)
            Next


            ' wetagnC receives an exchange term, the EtaGn array to fill and the activation days.
            ' The second call builds EtaGn_Eff from the VMC variant.
            wetagnC(mCalcolo.mCooling.qht, mCalcolo.mCooling.EtaGn, mCalcolo.mCooling.gg_attivazione)
            wetagnC(mCalcolo.mCooling.Qht_eff, mCalcolo.mCooling.EtaGn_Eff, mCalcolo.mCooling.gg_attivazione_eff)

            For i = 0 To 11
                ' Cooling need is Qgn − EtaGn × qht, rounded and passed with 0 to fMax; Qgn 3000,
                ' qht 2000 and EtaGn 0.8 give 1400. Qnd_eff repeats this with the effective
                ' arrays.
                somqnd = mCalcolo.mCooling.Qgn(i) - mCalcolo.mCooling.EtaGn(i) * mCalcolo.mCooling.qht(i)
                mCalcolo.mCooling.Qnd(i) = fMax(0, Math.Round(somqnd, 3))
                somqnd = mCalcolo.mCooling.Qgn(i) - mCalcolo.mCooling.EtaGn_Eff(i) * mCalcolo.mCooling.Qht_eff(i)
                mCalcolo.mCooling.Qnd_eff(i) = fMax(0, Math.Round(somqnd, 3))

                ' sommatoria dei contributi della zona
                With mCalcolo.mCoolingP
                    ' The zone's cooling results are added into the building totals, which were
                    ' zeroed before the zone loop.
                    .Htradj(i) += mCalcolo.mCooling.Htradj(i)
                    .hveadj(i) += mCalcolo.mCooling.hveadj(i)
                    .Qd(i) += mCalcolo.mCooling.Qd(i)
                    .Qg(i) += mCalcolo.mCooling.Qg(i)
                    .Qu(i) += mCalcolo.mCooling.Qu(i)
                    .Qa(i) += mCalcolo.mCooling.Qa(i)
                    .Qve(i) += mCalcolo.mCooling.Qve(i)
                    .Qint(i) += mCalcolo.mCooling.Qint(i)
                    .Qint_U(i) += mCalcolo.mCooling.Qint_U(i)
                    .QsolOP(i) += mCalcolo.mCooling.QsolOP(i)
                    .QsolTR(i) += mCalcolo.mCooling.QsolTR(i)
                    .Qsol_U(i) += mCalcolo.mCooling.Qsol_U(i)
                    .Qnd(i) += mCalcolo.mCooling.Qnd(i)
                    .Qnd_eff(i) += mCalcolo.mCooling.Qnd_eff(i)
                End With
            Next

            ' scrittura e accumulo della durata stagionali
            With mCalcolo.mCoolingP
                ' al momento (03/04/2017) è necessario ricalcolare le durate sulla base degli attuali giorni di attivazione
                If .ds.gOn = 0 Then
                    ' The building cooling start keeps the earliest zone start: the zone's date
                    ' replaces it when the day difference is zero or negative.
                    .ds.gOn = mCalcolo.mCooling.ds.gOn : .ds.mOn = mCalcolo.mCooling.ds.mOn
                Else

                    ' A zone with no start date (month and day both 0) leaves the building start as
                    ' it is and never reaches New Date, which throws on a month or day of 0.
                    If mCalcolo.mCooling.ds.mOn <> 0 Or mCalcolo.mCooling.ds.gOn <> 0 Then
                        ' Both dates sit in the same year, so the difference depends on month and
                        ' day only.
                        Dim oDataFine As Date = New Date(2010, mCalcolo.mCooling.ds.mOn, mCalcolo.mCooling.ds.gOn)
                        Dim oDATAINIZIO As Date = New Date(2010, .ds.mOn, .ds.gOn)
                        Dim result As TimeSpan = oDataFine.Subtract(oDATAINIZIO)
                        If result.Days <= 0 Then
                            .ds.gOn = mCalcolo.mCooling.ds.gOn : .ds.mOn = mCalcolo.mCooling.ds.mOn
                        End If
                    End If


                End If
                If .ds.gOff = 0 Then
                    .ds.gOff = mCalcolo.mCooling.ds.gOff : .ds.mOff = mCalcolo.mCooling.ds.mOff
                Else

                    ' Likewise a zone with no end date leaves the building end as it is.
                    If mCalcolo.mCooling.ds.mOff <> 0 Or mCalcolo.mCooling.ds.gOff <> 0 Then
                        Dim oDataFine As Date = New Date(2010, mCalcolo.mCooling.ds.mOff, mCalcolo.mCooling.ds.gOff)
                        Dim oDATAINIZIO As Date = New Date(2010, .ds.mOff, .ds.gOff)
                        Dim result As TimeSpan = oDataFine.Subtract(oDATAINIZIO)
                        ' The end moves only to a strictly later zone end.
                        If result.Days > 0 Then
                            .ds.gOff = mCalcolo.mCooling.ds.gOff : .ds.mOff = mCalcolo.mCooling.ds.mOff
                        End If
                    End If
                End If
            End With

            ' The cooling record is filled with the second-pass _v coefficients and its own fresh
            ' arrays, as the heating record is.
            With oServizi.Raffrescamento

                .Hd = Htr_v
                .Hg = Hg_v
                .Hu = Hu_v
                .Hve = Hve_v
                .HveVmc = Hve_vmc_v
                .HveNat = Hve_nat_v
                .Ht = Ht_v
                .Su = Su_v

                .QveSup = udtParziale.Cooling.qvesup

                .Ha = New Double(11) {}
                .Htradj = New Double(11) {}
                .HveAdj = New Double(11) {}
                .Qd = New Double(11) {}
                .Qg = New Double(11) {}
                .Qu = New Double(11) {}
                .Qa = New Double(11) {}
                .Qve = New Double(11) {}
                .Qvevmc = New Double(11) {}
                .QveNat = New Double(11) {}
                .QxsOP = New Double(11) {}
                .QxsTR = New Double(11) {}
                .Qxs_U = New Double(11) {}
                .Qint = New Double(11) {}
                .Qint_U = New Double(11) {}
                .QsolOP = New Double(11) {}
                .QsolTR = New Double(11) {}
                .Qsol_U = New Double(11) {}
                .Tau = New Double(11) {}
                .gamma = New Double(11) {}
                .EtaGn = New Double(11) {}
                .EtaGn_eff = New Double(11) {}
                .Qnd = New Double(11) {}
                .Qnd_eff = New Double(11) {}
                .QndWh = New Double(11) {}
                .Qnd_effWh = New Double(11) {}

                ' tg totals the standard activation days over the year and is stored as TotGiorni;
                ' months with 15, 31, 31 and 15 days and the rest 0 give 92.
                Dim tg As Integer = 0
                For i = 0 To 11
                    tg += mCalcolo.mCooling.gg_attivazione(i)
                Next

                For i = 0 To 11
                    .Ha(i) = Ha_v(i)
                    .Htradj(i) = mCalcolo.mCooling.Htradj(i)
                    .HveAdj(i) = mCalcolo.mCooling.hveadj(i)
                    .Qd(i) = mCalcolo.mCooling.Qd(i)
                    .Qg(i) = mCalcolo.mCooling.Qg(i)
                    .Qu(i) = mCalcolo.mCooling.Qu(i)
                    .Qa(i) = mCalcolo.mCooling.Qa(i)
                    .Qve(i) = mCalcolo.mCooling.Qve(i)
                    .Qvevmc(i) = mCalcolo.mCooling.Qve_vmc(i)
                    .QveNat(i) = mCalcolo.mCooling.Qve_nat(i)
                    .QxsOP(i) = mCalcolo.mCooling.QxsOP(i)
                    .QxsTR(i) = mCalcolo.mCooling.QxsTR(i)
                    .Qxs_U(i) = mCalcolo.mCooling.Qxs_U(i)
                    .Qint(i) = mCalcolo.mCooling.Qint(i)
                    .Qint_U(i) = mCalcolo.mCooling.Qint_U(i)
                    .QsolOP(i) = mCalcolo.mCooling.QsolOP(i)
                    .QsolTR(i) = mCalcolo.mCooling.QsolTR(i)
                    .Qsol_U(i) = mCalcolo.mCooling.Qsol_U(i)

                    ' 20150804: Tau inserito (ricontrollare Qgn)
                    .Tau(i) = Math.Round(mCalcolo.mCooling.Tau(i), 3)

                    ' Cooling values are rounded to 3 places, where the heating record rounded
                    ' Tau, gamma and EtaGn to 4.
                    .Qgn(i) = Math.Round(mCalcolo.mCooling.Qgn(i), 3)
                    .qht(i) = Math.Round(mCalcolo.mCooling.qht(i), 3)
                    .Qht_eff(i) = Math.Round(mCalcolo.mCooling.Qht_eff(i), 3)

                    .gamma(i) = Math.Round(mCalcolo.mCooling.gamma(i), 3)
                    .EtaGn(i) = Math.Round(mCalcolo.mCooling.EtaGn(i), 3)
                    .EtaGn_eff(i) = Math.Round(mCalcolo.mCooling.EtaGn_Eff(i), 3)
                    .Qnd(i) = mCalcolo.mCooling.Qnd(i)
                    .Qnd_eff(i) = mCalcolo.mCooling.Qnd_eff(i)
                    ' QndWh is left unrounded, while Qnd_effWh is rounded to 3 places.
                    .QndWh(i) = mCalcolo.mCooling.Qnd(i) / 0.0036
                    .Qnd_effWh(i) = Math.Round(mCalcolo.mCooling.Qnd_eff(i) / 0.0036, 3)  '20180117: aggiunte cifre!

                    .gg_attivazione(i) = mCalcolo.mCooling.gg_attivazione(i)
                    .gg_attivazione_eff(i) = mCalcolo.mCooling.gg_attivazione_eff(i)

                Next

                .TotGiorni = tg

            End With

            ' The cooling record is stored on the zone entry keyed by ZonaGuid, next to ScambiH.
            mCalcolo.DatiC.ZoneT(ZonaGuid).ScambiC = oServizi.Raffrescamento

            mCalcolo.DatiC.ZoneT(ZonaGuid).ApeConvenzionale = ApeConvenzionale

            ' Moves to the next Zona; Nothing ends the zone loop.
            xmlOut = xmlOut.NextSibling

        Loop ' fine ciclo sulle zone

        ' confronto e determinazione delle durate stagionali finali
        If mCalcolo.mHeatingP.ds.mOff > mCalcolo.mHeatingP412.ds.mOff Then
            ' The final heating end, dsinv, takes the earlier of the mHeatingP and mHeatingP412
            ' ends, comparing month first and day on a tie; ends of 15 April and 31 March give 31
            ' March. A full tie keeps mHeatingP412's end.
            mCalcolo.dsinv.mOff = mCalcolo.mHeatingP412.ds.mOff
            mCalcolo.dsinv.gOff = mCalcolo.mHeatingP412.ds.gOff
        Else
            If mCalcolo.mHeatingP.ds.mOff = mCalcolo.mHeatingP412.ds.mOff Then
                If mCalcolo.mHeatingP.ds.gOff >= mCalcolo.mHeatingP412.ds.gOff Then
                    mCalcolo.dsinv.mOff = mCalcolo.mHeatingP412.ds.mOff
                    mCalcolo.dsinv.gOff = mCalcolo.mHeatingP412.ds.gOff
                Else
                    mCalcolo.dsinv.mOff = mCalcolo.mHeatingP.ds.mOff
                    mCalcolo.dsinv.gOff = mCalcolo.mHeatingP.ds.gOff
                End If
            Else
                If mCalcolo.mHeatingP.ds.mOff < mCalcolo.mHeatingP412.ds.mOff Then
                    mCalcolo.dsinv.mOff = mCalcolo.mHeatingP.ds.mOff
                    mCalcolo.dsinv.gOff = mCalcolo.mHeatingP.ds.gOff
                End If
            End If
        End If

        ' The final heating start takes the later of the two starts by the same month-then-day
        ' comparison; 15 October against 1 November gives 1 November. A full tie keeps
        ' mHeatingP412's start.
        If mCalcolo.mHeatingP.ds.mOn < mCalcolo.mHeatingP412.ds.mOn Then
            mCalcolo.dsinv.mOn = mCalcolo.mHeatingP412.ds.mOn
            mCalcolo.dsinv.gOn = mCalcolo.mHeatingP412.ds.gOn
        Else
            If mCalcolo.mHeatingP.ds.mOn = mCalcolo.mHeatingP412.ds.mOn Then
                If mCalcolo.mHeatingP.ds.gOn <= mCalcolo.mHeatingP412.ds.gOn Then
                    mCalcolo.dsinv.mOn = mCalcolo.mHeatingP412.ds.mOn
                    mCalcolo.dsinv.gOn = mCalcolo.mHeatingP412.ds.gOn
                Else
                    mCalcolo.dsinv.mOn = mCalcolo.mHeatingP.ds.mOn
                    mCalcolo.dsinv.gOn = mCalcolo.mHeatingP.ds.gOn
                End If
            Else
                If mCalcolo.mHeatingP.ds.mOn > mCalcolo.mHeatingP412.ds.mOn Then
                    mCalcolo.dsinv.mOn = mCalcolo.mHeatingP.ds.mOn
                    mCalcolo.dsinv.gOn = mCalcolo.mHeatingP.ds.gOn
                End If
            End If
        End If


        ' A cooling start on or before the heating end is moved to the day after that end.
        ' DateSerial rolls a day overflow into the next month, so an end of 30 April gives a start
        ' of 1 May.
        If DateSerial(0, mCalcolo.mCoolingP.ds.mOn, mCalcolo.mCoolingP.ds.gOn) <= DateSerial(0, mCalcolo.dsinv.mOff, mCalcolo.dsinv.gOff) Then
            dsest = DateSerial(0, mCalcolo.dsinv.mOff, mCalcolo.dsinv.gOff + 1)
            mCalcolo.mCoolingP.ds.mOn = Month(dsest)
            mCalcolo.mCoolingP.ds.gOn = Day(dsest)
        End If

        ' A cooling end on or after the heating start is pulled back to the day before it. A start
        ' of 1 November gives day 0, which DateSerial turns into 31 October.
        If DateSerial(0, mCalcolo.mCoolingP.ds.mOff, mCalcolo.mCoolingP.ds.gOff) >= DateSerial(0, mCalcolo.dsinv.mOn, mCalcolo.dsinv.gOn) Then
            dsest = DateSerial(0, mCalcolo.dsinv.mOn, mCalcolo.dsinv.gOn - 1)
            mCalcolo.mCoolingP.ds.mOff = Month(dsest)
            mCalcolo.mCoolingP.ds.gOff = Day(dsest)
        End If

        ' ng is the absolute count of days between the cooling start and end in 2010; 1 June to 31
        ' August gives 91, without adding the end day.
        mCalcolo.mCoolingP.ds.ng = Math.Abs(DateDiff("d", DateSerial(2010, mCalcolo.mCoolingP.ds.mOn, mCalcolo.mCoolingP.ds.gOn), DateSerial(2010, mCalcolo.mCoolingP.ds.mOff, mCalcolo.mCoolingP.ds.gOff)))

        ' totalizzatore
        mCalcolo.DatiC.IDim.Sdh = Math.Round(someAp, 4)
        mCalcolo.DatiC.IDim.Awh = Math.Round(someApC, 4)

        ' conteggio mq apportanti
        mCalcolo.DatiC.IDim.ApeconvSdh = Math.Round(someApH, 4)

        ' Reached only when no Err.Raise fired, after all zones and the season reconciliation are
        ' done.
        cScambio_Termico = True

    End Function

End Module
