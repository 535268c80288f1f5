' Computes the monthly performance of a cogeneration unit described by an XML node and records it
' as one or two generator subsystems, one for space heating and one for hot water. Monthly heat
' demands come in through QgnOutH and QgnOutW. The unit's thermal output, fuel input and
' electrical output are worked out either from a load-factor curve or from performance curves
' interpolated month by month. They are then split between the two services by the TrgnOutH and
' TrgnOutW shares. Afterwards the residual demand is written back into QgnOutH and QgnOutW,
' auxiliary energy is added to QAUxH and QAUxW, and the electrical output is returned in Qel.
' Option Compare Text makes every string comparison here case-insensitive, including "True",
' "(assente)" and "Zona".
Option Compare Text

Partial Module mGeneratori

    ''' <summary>
    ''' UtilizzoEdificio acts as a bit set. Bit value 2 enables heating, which uses QgnOutH and
    ''' builds gn. Bit value 1 enables hot water, which uses QgnOutW and builds gnauxel. The demand
    ''' arrays are ByRef and are reduced in place, so a later generator sees only the demand this
    ''' unit left uncovered.
    ''' </summary>
    Private Sub gCogenerazione(ByVal xmlG As Chilkat.Xml, ByRef QgnOutH() As Double, ByRef QgnOutW() As Double, ByRef QAUxH() As Double, ByRef QAUxW() As Double, ByRef Qel() As Double, ByVal poggetto As String, ByVal sguid As String)
        Dim TrgnOutH(11) As Single, TrgnOutW(11) As Single, gn As Sottosistema
        Dim RendTermnom As Double
        Dim RendElnom As Double, PotAusliari As Double
        Dim QgnRendH(11) As Double, QgnRendW(11) As Double
        Dim QH_EL(11) As Double, QW_EL(11) As Double, Alfa(11) As Double
        Dim TQH_Td(11) As Double, TQW_Td(11) As Double, TQH_El(11) As Double, TQW_El(11) As Double
        Dim TQH_Tot(11) As Double, TQW_Tot(11) As Double
        Dim TQcgel_H(11) As Double, TQcgel_W(11) As Double
        Dim TQpin_H(11) As Double, TQpin_W(11) As Double
        Dim TQPdel_H(11) As Double, TQPdel_W(11) As Double, TQPtot_H(11) As Double, TQPtot_W(11) As Double
        Dim TQel_H(11) As Double, TQel_W(11) As Double
        Dim TQPdelEl_H(11) As Double, TQPdelEl_W(11) As Double, TQPrenEl_H(11) As Double, TQPrenEl_W(11) As Double
        Dim TCO2emH(11) As Double, TCO2emW(11) As Double
        Dim ToaH(11) As Double, ToaW(11) As Double
        Dim TQ_lt(11) As Double
        Dim FabbH_AEl(11) As Double, FabbW_AEl(11) As Double
        Dim TconsFonte(11) As Single, TconsFonteH(11) As Single, TconsFonteW(11) As Single
        Dim TconsFonteAux_El(11) As Double, TconsFonteAuxH(11) As Double, TconsFonteAuxW(11) As Double
        Dim TEta_W(11) As Single
        Dim QpIn(11) As Double, Qpot As Double, QpotP(11) As Double
        Dim profilopp(23) As Double, TprofiloW(23) As Double, kk As Integer, indh As Integer
        Dim BetaHW(11) As Double, XCG(11) As Double

        'Variabili interpolazione lineare
        Dim inv_interplin As New cInterpolazioneLineare
        Dim pt_interplin As New cInterpolazioneLineare
        Dim pp_interplin As New cInterpolazioneLineare

        Dim Volume_acqua, Tacq_usc, Tacq_ing As Double
        Dim Presenza_Accumulo As Boolean

        Dim fpnren, fpren, fpr, fpCO2, PCIfb As Single
        Dim tipocomb_fb As String

        Dim datiCog As mDatiCalcolo.DatiCogen = Nothing

        Dim UtilizzoEdificio As Integer
        Dim ngg As Integer

        Dim pmot As Integer
        Dim nmoduli As Integer
        Dim wXmlAux As New Chilkat.Xml
        Dim guid_gen As String

        ' The guid is written back onto the node when it is missing, so that later runs over the
        ' same XML register the generator under the same key.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            guid_gen = getGUID()
            xmlG.AddAttribute("guid", guid_gen)
        Else
            guid_gen = xmlG.GetAttrValue("guid")
        End If

        gn = New Sottosistema
        Dim gnauxel As New Sottosistema
        Dim Descrizione As String
        ' Without a Descrizione child both subsystems get the default label.
        If Not xmlG.FindChild("Descrizione") Is Nothing Then Descrizione = xmlG.FindChild("Descrizione").Content Else Descrizione = "Generatore di calore"
        gn.Descrizione = Descrizione
        gnauxel.Descrizione = Descrizione
        ' gn and gnauxel are loaded with identical identification and fuel data. They differ only
        ' in which service's results they receive further down.
        gn.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        gn.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        gn.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        gn.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        gn.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        gnauxel.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        gnauxel.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        gnauxel.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        gnauxel.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        gnauxel.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        Dim xmlVE As Chilkat.Xml
        xmlVE = xmlG.FindChild("Vettore_Energetico")
        If Not xmlVE Is Nothing Then
            gn.Vett.TipoCombCod = xmlVE.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            gn.Vett.TipoCombDescr = xmlVE.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            gn.Vett.TipoCombId192 = LoadNum(xmlVE.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            gn.Vett.fpnren = LoadNum(xmlVE.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            gn.Vett.fpren = LoadNum(xmlVE.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            gn.Vett.fCo2 = LoadNum(xmlVE.FindChild("Fattore_Emissione_CO2_Eq").Content)
            gn.Vett.Umisura = xmlVE.FindChild("Unita_Misura").Content
            gn.Vett.PCI = LoadNum(xmlVE.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

            gnauxel.Vett.TipoCombCod = xmlVE.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            gnauxel.Vett.TipoCombDescr = xmlVE.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            gnauxel.Vett.TipoCombId192 = LoadNum(xmlVE.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            gnauxel.Vett.fpnren = LoadNum(xmlVE.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            gnauxel.Vett.fpren = LoadNum(xmlVE.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            gnauxel.Vett.fCo2 = LoadNum(xmlVE.FindChild("Fattore_Emissione_CO2_Eq").Content)
            gnauxel.Vett.Umisura = xmlVE.FindChild("Unita_Misura").Content
            gnauxel.Vett.PCI = LoadNum(xmlVE.FindChild("Potere_Calorifico_Inferiore").Content) * 1000
        End If
        ' When the node has no Vettore_Energetico, these factors keep whatever gn.Vett held when
        ' it was created.
        fpnren = gn.Vett.fpnren
        fpren = gn.Vett.fpren
        fpCO2 = gn.Vett.fCo2
        PCIfb = gn.Vett.PCI
        tipocomb_fb = gn.Vett.TipoCombId192
        ' fpr is the total primary energy factor: the non-renewable part plus the renewable part.
        fpr = fpnren + fpren

        UtilizzoEdificio = XMLValueFromPath(xmlG, "Utilizzo|Codice")
        wRapportoFabbisogno(QgnOutH, QgnOutW, TrgnOutH, TrgnOutW, UtilizzoEdificio)

        Tacq_usc = LoadNum(XMLValueFromPath(xmlG, "Temperatura_Acqua_Uscita"))

        Tacq_ing = LoadNum(XMLValueFromPath(xmlG, "Temperatura_Acqua_Ingresso"))
        Volume_acqua = LoadNum(XMLValueFromPath(xmlG, "Volume_Accumulo"))
        ' Storage counts only when the volume is positive and the Accumulo field is present and
        ' not "(assente)". Without storage, Alfa stays zero for every month.
        If Volume_acqua > 0 And XMLValueFromPath(xmlG, "Accumulo") <> "(assente)" And XMLValueFromPath(xmlG, "Accumulo") <> Nothing Then
            Presenza_Accumulo = True
        Else
            Presenza_Accumulo = False
        End If

        datiCog.FiCGteroutnom = LoadNum(XMLValueFromPath(xmlG, "Potenza_Termica_Nominale")) * 1000
        Qpot = LoadNum(XMLValueFromPath(xmlG, "Potenza_Elettrica_Nominale")) * 1000

        datiCog.FCtermin = LoadNum(XMLValueFromPath(xmlG, "Minimo_Tecnico")) / 100
        RendTermnom = LoadNum(XMLValueFromPath(xmlG, "Rendimento_Termico_Nominale"))
        RendElnom = LoadNum(XMLValueFromPath(xmlG, "Rendimento_Elettrico_Nominale"))
        Dim Aw As Single, Aq As Single
        calcoloAwAq(RendTermnom, RendElnom, Aw, Aq)

        PotAusliari = LoadNum(XMLValueFromPath(xmlG, "Potenza_Ausiliari_Indipendenti")) * 1000

        ' Each array is replaced by a fresh zeroed one. This guarantees that QW_EL, Alfa and XCG
        ' are 0 in every month the storage block below does not touch.
        QW_EL = Nothing
        QH_EL = Nothing
        Alfa = Nothing
        datiCog.QCGin = Nothing
        datiCog.QCGterout = Nothing
        datiCog.QCGelout = Nothing
        XCG = Nothing
        QpotP = Nothing

        QW_EL = New Double(11) {}
        QH_EL = New Double(11) {}
        Alfa = New Double(11) {}
        datiCog.QCGin = New Double(11) {}
        datiCog.QCGterout = New Double(11) {}
        XCG = New Double(11) {}
        QpotP = New Double(11) {}
        datiCog.QCGelout = New Double(11) {}
        If Presenza_Accumulo Then
            For indh = 0 To 11
                ' With heating enabled, the daily heating demand uses the heating days of the
                ' month; otherwise the month's calendar days are used.
                If (UtilizzoEdificio And 2) > 0 Then
                    ngg = fGiorniFunzionamentoMeseRiscaldamento(indh)
                Else
                    ngg = GGMese(indh)
                End If
                ' Example: QgnOutH 3000 over 30 days and QgnOutW 3100 over 31 days give 0.25*100 +
                ' 0.29*100 = 54. This is then capped at 3 times nominal thermal power. With no
                ' heating days, only the hot-water term is used and the cap is 4 times nominal
                ' power.
                If ngg > 0 Then _
                        QW_EL(indh) = Math.Min((0.25 * (QgnOutH(indh) / ngg) + 0.29 * (QgnOutW(indh) / GGMese(indh))), 3 * datiCog.FiCGteroutnom) _
                Else QW_EL(indh) = Math.Min((0.29 * (QgnOutW(indh) / GGMese(indh))), 4 * datiCog.FiCGteroutnom)

            Next

            ' Storage energy is water mass times specific heat times the outlet-inlet temperature
            ' difference, divided by 1000. The same value is used for all twelve months.
            Dim Qp_stoe As Double = (MASSA_VOLUMICA_ACQUA * Volume_acqua * CALORE_SPECIFICO_ACQUA * (Tacq_usc - Tacq_ing)) / 1000
            For indh = 0 To 11
                QH_EL(indh) = Qp_stoe
                ' Alfa is the index of storage energy over daily demand. It stays 0 without
                ' storage or when QW_EL is 0, which selects the no-storage calculation.
                If QW_EL(indh) > 0 Then
                    Alfa(indh) = Qp_stoe / QW_EL(indh)
                End If
            Next
        End If
        ' A missing or zero module count is treated as a single module.
        nmoduli = LoadNum(XMLValueFromPath(xmlG, "Numero_Moduli"))
        If nmoduli = 0 Then nmoduli = 1

        ' Method code 1 uses a load factor from wCalcoloXCGAppendiceH. Any other code interpolates
        ' performance curves using daily load profiles.
        If LoadNum(XMLValueFromPath(xmlG, "Metodo_Di_Calcolo|Codice")) = 1 Then

            ' curve
            Select Case UtilizzoEdificio
                ' The reference load TQ_lt follows the Utilizzo code: 1 uses hot water only, 2
                ' uses heating only, and any other value uses the sum of both.
                Case 1
                    For indh = 0 To 11
                        TQ_lt(indh) = QgnOutW(indh)
                    Next
                Case 2
                    For indh = 0 To 11
                        TQ_lt(indh) = QgnOutH(indh)
                    Next
                Case Else
                    For indh = 0 To 11
                        TQ_lt(indh) = QgnOutH(indh) + QgnOutW(indh)
                    Next
            End Select

            For indh = 0 To 11
                If TQ_lt(indh) > 0 Then
                    ' BetaHW is nominal power over the average hourly load of the month. Example:
                    ' 7,440,000 over 31 days is 10,000 per hour, so with nominal power 10,000 the
                    ' ratio is 1. Months with no load keep 0.
                    BetaHW(indh) = datiCog.FiCGteroutnom / (TQ_lt(indh) / (24 * GGMese(indh)))
                End If
            Next

            Call wCalcoloXCGAppendiceH(BetaHW, Alfa, nmoduli, XCG)
            For indh = 0 To 11
                ' Thermal output is the monthly load times the factor XCG, rounded to whole units.
                datiCog.QCGterout(indh) = Math.Round((TQ_lt(indh) * XCG(indh)), 0)
                ' QpIn is output over nominal power, rounded to 2 decimals. Example: 3,720,000 /
                ' 10,000 = 372. It feeds both the auxiliary consumption and TconsFonte.
                QpIn(indh) = Math.Round(datiCog.QCGterout(indh) / datiCog.FiCGteroutnom, 2)
                TconsFonte(indh) = QpIn(indh)
            Next
            QpotP = Nothing
            QpotP = New Double(11) {}
            ' Auxiliary energy is proportional to QpIn, so with 400 W auxiliaries and QpIn 2 it is
            ' 800.
            If PotAusliari > 0 Then
                For indh = 0 To 11
                    QpotP(indh) = Math.Round((PotAusliari * QpIn(indh)), 0)
                Next
            End If
            ' With a zero thermal efficiency, fuel input and electrical output stay 0 and QpotP
            ' keeps the full auxiliary value.
            If RendTermnom > 0 Then
                For indh = 0 To 11
                    datiCog.QCGin(indh) = datiCog.QCGterout(indh) / RendTermnom
                    ' Net electricity is gross output minus auxiliaries. Example: input 1000 at
                    ' efficiency 0.3 gives 300; with auxiliaries of 400 the result is -100. That
                    ' sets QpotP to 100 and output to 0. When production covers the auxiliaries,
                    ' QpotP becomes 0 because nothing is drawn from outside.
                    datiCog.QCGelout(indh) = Math.Round((datiCog.QCGin(indh) * RendElnom - QpotP(indh)), 0)
                    If datiCog.QCGelout(indh) < 0 Then
                        QpotP(indh) = Math.Abs(datiCog.QCGelout(indh))
                        datiCog.QCGelout(indh) = 0
                    Else
                        QpotP(indh) = 0
                    End If
                    datiCog.QCGin(indh) = Math.Round(datiCog.QCGin(indh), 0)
                    datiCog.QCGelout(indh) = Math.Round(datiCog.QCGelout(indh), 0)
                Next
            End If
            ' Auxiliary consumption of the generation circuit is derived from TconsFonte into
            ' TconsFonteAux_El. This feeds TconsFonte_AElH and TconsFonte_AElW later.
            wAuxElCircuitoGeneratore(xmlG, TconsFonte, TconsFonteAux_El, XMLValueFromPath(xmlG, "Circuito_Generazione"), 1)
        Else

            ' The interpolators are cleared so that points from a previous generator are not mixed
            ' into this one's curves.
            pt_interplin.Clear()
            inv_interplin.Clear()
            pp_interplin.Clear()

            datiCog.cPelCGout = Nothing
            datiCog.cPterCGout = Nothing
            datiCog.cPpCGin = Nothing

            '*******************************************************************************************
            ' definizione delle matrici curva potenza termica resa/immessa/potenza elettrica resa
            datiCog.cPelCGout = New Double(10, 1) {}
            ' Each curve matrix has 11 rows of two columns. The curve routines return in kpc the
            ' index of the last row they filled.
            datiCog.cPterCGout = New Double(10, 1) {}
            datiCog.cPpCGin = New Double(10, 1) {}
            Dim kpc As Integer
            ' Normalised curves are built from the prime mover type and the nominal values.
            ' Otherwise the curves come from the monthly variable-load profile at the given inlet
            ' water temperature.
            If XMLValueFromPath(xmlG, "Profilo_Di_Carico_Mensile|Curve_Prestazionali_Normalizzate") = "True" Then
                pmot = xmlG.FindChild("Tipologia_Motore_Primo|Codice").Content

                wCurvePrestazionaliNormalizzate(pmot, Qpot, RendElnom, RendTermnom, datiCog.cPelCGout, datiCog.cPterCGout, datiCog.cPpCGin, kpc)
            Else
                Tacq_ing = LoadNum(XMLValueFromPath(xmlG, "Temperatura_Acqua_Ingresso"))
                wCurvePrestazionaliCaricoVariabile(xmlG.FindChild("Profilo_Di_Carico_Mensile"), Tacq_ing, datiCog.cPelCGout, datiCog.cPterCGout, datiCog.cPpCGin, kpc)
            End If
            Dim kpcbis As Integer

            ' Rows are added from kpc down to 0. inv_interplin maps column 1 of the thermal curve
            ' back to column 0, while pt_interplin and pp_interplin map column 0 to column 1 of
            ' the electrical and input curves.
            For kpcbis = 0 To kpc
                inv_interplin.AddItem(datiCog.cPterCGout(kpc - kpcbis, 1), datiCog.cPterCGout(kpc - kpcbis, 0))
                pt_interplin.AddItem(datiCog.cPelCGout(kpc - kpcbis, 0), datiCog.cPelCGout(kpc - kpcbis, 1))
                pp_interplin.AddItem(datiCog.cPpCGin(kpc - kpcbis, 0), datiCog.cPpCGin(kpc - kpcbis, 1))
            Next kpcbis
            ' When no minimum load was entered, the first column of row kpc of the thermal curve
            ' is used.
            If datiCog.FCtermin = 0 Then datiCog.FCtermin = datiCog.cPterCGout(kpc, 0)
            Call DetProfiloCaricoW(TprofiloW)

            datiCog.QCGterout = Nothing
            datiCog.QCGelout = Nothing
            datiCog.QCGin = Nothing
            datiCog.QCGterout = New Double(11) {}
            datiCog.QCGelout = New Double(11) {}
            datiCog.QCGin = New Double(11) {}
            ' TQ_lt is rebuilt here as the sum of the positive demands of the enabled services
            ' only. PrestazioniAlfa1 reads it.
            TQ_lt = Nothing
            QpotP = Nothing
            TQ_lt = New Double(11) {}
            QpotP = New Double(11) {}
            Dim ii1 As Double
            For indh = 0 To 11
                ' The hourly arrays are recreated each month, so a month without demand for a
                ' service hands zeros to the performance routines.
                datiCog.FiHdin = Nothing
                datiCog.FiHdin = New Double(23) {}
                If (UtilizzoEdificio And 2) > 0 Then
                    If QgnOutH(indh) > 0 Then
                        TQ_lt(indh) = TQ_lt(indh) + QgnOutH(indh)
                        Call DetProfiloDiCaricoH(profilopp, xmlG, indh)
                        If fGiorniFunzionamentoMeseRiscaldamento(indh) > 0 Then ii1 = QgnOutH(indh) / fGiorniFunzionamentoMeseRiscaldamento(indh)

                        For kk = 0 To 23
                            ' The daily demand is spread over 24 hours by percentage profile.
                            ' Example: a daily 100 with 5 in a given hour gives 5 for that hour.
                            datiCog.FiHdin(kk) = ii1 * profilopp(kk) / 100
                        Next kk
                    End If
                End If
                datiCog.FiWdin = Nothing
                datiCog.FiWdin = New Double(23) {}
                If (UtilizzoEdificio And 1) > 0 Then
                    If QgnOutW(indh) > 0 Then
                        TQ_lt(indh) = TQ_lt(indh) + QgnOutW(indh)
                        ' Hot-water daily demand always divides by the calendar days of the month.
                        ii1 = QgnOutW(indh) / GGMese(indh)
                        For kk = 0 To 23
                            datiCog.FiWdin(kk) = ii1 * TprofiloW(kk) / 100
                        Next kk
                    End If
                End If
                Dim alfaba As Double = Alfa(indh)
                ' Alfa 0 means no storage effect and an hourly calculation. Alfa of 1 or more
                ' means storage covers the daily demand, and only the storage-based calculation is
                ' used.
                If alfaba = 0 Then 'CALCOLO ORARIO GENERATORI
                    PrestazioniAlfa0(indh, datiCog, inv_interplin, pt_interplin, pp_interplin, kpc)
                ElseIf alfaba >= 1 Then
                    PrestazioniAlfa1(datiCog, indh, inv_interplin, pt_interplin, pp_interplin, kpc, TQ_lt, UtilizzoEdificio)
                Else '0 < alfaba < 1

                    PrestazioniAlfa1(datiCog, indh, inv_interplin, pt_interplin, pp_interplin, kpc, TQ_lt, UtilizzoEdificio)
                    ' The Alfa-1 results are saved before PrestazioniAlfa0 overwrites the same
                    ' month in datiCog.
                    Dim QCGterout_a1 As Double = datiCog.QCGterout(indh), QCGelout_a1 As Double = datiCog.QCGelout(indh), QCGin_1 As Double = datiCog.QCGin(indh)
                    PrestazioniAlfa0(indh, datiCog, inv_interplin, pt_interplin, pp_interplin, kpc)
                    ' The two results are weighted linearly by Alfa. Example: Alfa 0.5, a
                    ' no-storage output of 800 and a storage output of 1000 give 900.
                    datiCog.QCGterout(indh) = (1 - Alfa(indh)) * datiCog.QCGterout(indh) + Alfa(indh) * QCGterout_a1
                    datiCog.QCGelout(indh) = (1 - Alfa(indh)) * datiCog.QCGelout(indh) + Alfa(indh) * QCGelout_a1
                    datiCog.QCGin(indh) = (1 - Alfa(indh)) * datiCog.QCGin(indh) + Alfa(indh) * QCGin_1
                End If

                QpIn(indh) = Math.Round(datiCog.QCGterout(indh) / datiCog.FiCGteroutnom, 2)
                TconsFonte(indh) = QpIn(indh)

                If PotAusliari > 0 Then
                    QpotP(indh) = Math.Round((PotAusliari * QpIn(indh)), 0)
                End If
                If QpotP(indh) > 0 Then ' costringimenti elettrici diversi, tutta l'energia elettrica deve essere "bruciata"
                    datiCog.QCGelout(indh) = datiCog.QCGelout(indh) - QpotP(indh) 'ELOut
                    If datiCog.QCGelout(indh) < 0 Then
                        QpotP(indh) = Math.Abs(datiCog.QCGelout(indh))
                        datiCog.QCGelout(indh) = 0
                    Else
                        QpotP(indh) = 0
                    End If
                End If

                ' Rounding happens only after the auxiliary deduction, so that deduction works on
                ' unrounded values.
                datiCog.QCGterout(indh) = Math.Round(datiCog.QCGterout(indh), 0)
                datiCog.QCGelout(indh) = Math.Round(datiCog.QCGelout(indh), 0)
                datiCog.QCGin(indh) = Math.Round(datiCog.QCGin(indh), 0)

            Next indh
            wAuxElCircuitoGeneratore(xmlG, TconsFonte, TconsFonteAux_El, XMLValueFromPath(xmlG, "Circuito_Generazione"), 1)

        End If
        ' Arrays are reference types, so gn.EnEl.EELOut and the ByRef Qel both point to the same
        ' array as datiCog.QCGelout.
        gn.EnEl.EELOut = datiCog.QCGelout

        Qel = datiCog.QCGelout
        gn.fpren = fpren

        For indh = 0 To 11
            ' Alfa is rounded to 3 decimals only after all calculations, so the rounding affects
            ' stored values only. The same array is attached to both subsystems.
            Alfa(indh) = Math.Round(Alfa(indh), 3)
        Next indh
        Dim TotEpAcuH(11) As Double, TotEpAcuW(11) As Double
        Dim Tacs_del(11) As Double, TacsW_del(11) As Double, TEta_H(11) As Single
        Dim TconsFonte_AElH(11) As Double, TconsFonte_AElW(11) As Double

        TQH_Tot = Nothing
        TQH_Td = Nothing
        TQH_El = Nothing
        QgnRendH = Nothing
        TotEpAcuH = Nothing
        TQpin_H = Nothing
        Tacs_del = Nothing
        TEta_H = Nothing
        TQcgel_H = Nothing
        TQH_Tot = New Double(11) {}
        TQH_Td = New Double(11) {}
        TQH_El = New Double(11) {}
        QgnRendH = New Double(11) {}
        TotEpAcuH = New Double(11) {}
        TQpin_H = New Double(11) {}
        Tacs_del = New Double(11) {}
        TEta_H = New Single(11) {}
        TQcgel_H = New Double(11) {}

        If (UtilizzoEdificio And 2) > 0 Then
            For indh = 0 To 11
                ' TrgnOutH is the heating share of the unit's totals. Output, input, electricity
                ' and QpIn are all multiplied by it.
                TQH_Tot(indh) = Math.Round(datiCog.QCGterout(indh) * TrgnOutH(indh), 0)
                TQH_Td(indh) = TQH_Tot(indh)
                TQH_El(indh) = Math.Round(datiCog.QCGin(indh) * TrgnOutH(indh), 0)
                TQcgel_H(indh) = Math.Round(datiCog.QCGelout(indh) * TrgnOutH(indh), 0)
                ToaH(indh) = TQH_El(indh)
                TQpin_H(indh) = Math.Round(QpIn(indh) * TrgnOutH(indh), 2)
                ' Losses are input minus delivered heat, and efficiency is their ratio to 4
                ' decimals. Efficiency stays 0 when input is 0.
                Tacs_del(indh) = TQH_El(indh) - TQH_Td(indh)
                If TQH_El(indh) > 0 Then
                    TEta_H(indh) = Math.Round(TQH_Td(indh) / TQH_El(indh), 4)
                End If
                TQPdel_H(indh) = Math.Round(ToaH(indh) * (fpnren) * Aq, 0)
                If tipocomb_fb = "0" Then
                    TQel_H(indh) = TQH_El(indh)
                    TQPdelEl_H(indh) = Math.Round(ToaH(indh) * (fpnren), 0)
                    TQPrenEl_H(indh) = Math.Round(TQH_El(indh) * (fpren), 0)
                Else
                    FabbH_AEl(indh) = Math.Round(TQH_El(indh) * (fpren), 0)
                End If
                TQPtot_H(indh) = TQPdel_H(indh) + FabbH_AEl(indh) + TQPrenEl_H(indh)

                ' CO2 is the factor times the input divided by 1000, kept to 5 decimals.
                TCO2emH(indh) = Math.Round(fpCO2 * (ToaH(indh) / 1000), 5)
                TconsFonteH(indh) = Math.Round((TconsFonte(indh) * TrgnOutH(indh)), 2)
                ' The heating share of QpotP, the electricity not covered by own production, is
                ' reported as auxiliary energy and as energy taken from the grid.
                QgnRendH(indh) = Math.Round(QpotP(indh) * TrgnOutH(indh), 0)
                TconsFonte_AElH(indh) = Math.Round((TconsFonteAux_El(indh) * TrgnOutH(indh)), 2)

                If QgnRendH(indh) > 0 Then
                    ' Emissions from auxiliaries combine the grid shortfall and the circuit
                    ' auxiliaries, each scaled by kemaux per 1000 units.
                    TotEpAcuH(indh) = Math.Round(kemaux * (QgnRendH(indh) / 1000), 5)
                End If
                If TconsFonte_AElH(indh) > 0 Then
                    TotEpAcuH(indh) = TotEpAcuH(indh) + Math.Round(kemaux * (TconsFonte_AElH(indh) / 1000), 5)
                End If
                If PCIfb > 0 Then
                    ' Fuel consumption is the input over PCIfb. It stays 0 when no positive
                    ' heating value was loaded.
                    TconsFonteAuxH(indh) = Math.Round(TQH_El(indh) / PCIfb, 3)
                End If
                gn.Qgnout(indh) = QgnOutH(indh)
            Next indh


            gn.Q1gnout = TQH_Td
            gn.Ton = TconsFonteH
            ' Alfa and QpIn are shared by reference with gnauxel below.
            gn.GenCogn.IndiceAlfa = Alfa
            gn.GenCogn.Tgn = QpIn
            gn.GenCogn.Qgnlt = Tacs_del
            gn.GenCogn.Etagn = TEta_H
            gn.Qgnin = TQH_El
            gn.Qdel = TQH_El
            gn.GenCogn.QCGelout = TQcgel_H

            gn.fpnren = fpnren
            gn.fpren = fpren
            gn.fptot = fpr
            gn.QPdel = TQPdel_H
            gn.QPren = FabbH_AEl
            gn.QPtot = TQPtot_H
            gn.Qel = TQel_H
            gn.QPdel_EL = TQPdelEl_H
            gn.QPren_EL = TQPrenEl_H
            gn.CO2emdel = TCO2emH
            gn.kemdel = fpCO2
            gn.Qaux = QgnRendH
            gn.QgnAuxEl = TconsFonte_AElH

            For indh = 0 To 11
                ' Auxiliary energy is added to the caller's running totals rather than replacing
                ' them, so several generators can accumulate into the same arrays.
                QAUxH(indh) = QAUxH(indh) + QgnRendH(indh) + TconsFonte_AElH(indh)
            Next

            gn.fpaux = fpaux
            gn.CO2emaux = TotEpAcuH
            gn.kemaux = kemaux
            gn.Combustibile_id192 = tipocomb_fb
            gn.Combustibile_Descrizione = gn.Vett.TipoCombDescr
            gn.Combustibile_Unita_Misura = gn.Vett.Umisura
            gn.Combustibile_Consumo = TconsFonteAuxH
            gn.Energia_da_rete = QgnRendH
        End If

        TQW_Tot = Nothing
        TQW_Td = Nothing
        TQW_El = Nothing
        QgnRendW = Nothing
        TotEpAcuW = Nothing
        TQpin_W = Nothing
        TacsW_del = Nothing
        TEta_W = Nothing
        TQcgel_W = Nothing
        TQW_Tot = New Double(11) {}
        TQW_Td = New Double(11) {}
        TQW_El = New Double(11) {}
        QgnRendW = New Double(11) {}
        TotEpAcuW = New Double(11) {}
        TQpin_W = New Double(11) {}
        TacsW_del = New Double(11) {}
        TEta_W = New Single(11) {}
        TQcgel_W = New Double(11) {}

        If (UtilizzoEdificio And 1) > 0 Then
            For indh = 0 To 11
                ' The hot-water branch mirrors the heating branch, using TrgnOutW as the share and
                ' filling gnauxel instead of gn.
                TQW_Tot(indh) = Math.Round(datiCog.QCGterout(indh) * TrgnOutW(indh), 0)
                TQW_Td(indh) = TQW_Tot(indh)
                TQW_El(indh) = Math.Round(datiCog.QCGin(indh) * TrgnOutW(indh), 0)
                TQcgel_W(indh) = Math.Round(datiCog.QCGelout(indh) * TrgnOutW(indh), 0)
                ToaW(indh) = TQW_El(indh)
                TQpin_W(indh) = Math.Round(QpIn(indh) * TrgnOutW(indh), 2)
                TacsW_del(indh) = TQW_El(indh) - TQW_Td(indh)
                If TQW_El(indh) > 0 Then
                    TEta_W(indh) = Math.Round(TQW_Td(indh) / TQW_El(indh), 4)
                End If
                TQPdel_W(indh) = Math.Round(ToaW(indh) * (fpnren) * Aq, 0)
                If tipocomb_fb = "0" Then
                    TQel_W(indh) = TQW_El(indh)
                    TQPdelEl_W(indh) = Math.Round(ToaW(indh) * (fpnren), 0)
                    TQPrenEl_W(indh) = Math.Round(TQW_El(indh) * (fpren), 0)
                Else
                    FabbW_AEl(indh) = Math.Round(TQW_El(indh) * (fpren), 0)
                End If
                TQPtot_W(indh) = TQPdel_W(indh) + FabbW_AEl(indh) + TQPrenEl_W(indh)

                TCO2emW(indh) = Math.Round(fpCO2 * (ToaW(indh) / 1000), 5)
                TconsFonteW(indh) = Math.Round((TconsFonte(indh) * TrgnOutW(indh)), 2)
                QgnRendW(indh) = Math.Round(QpotP(indh) * TrgnOutW(indh), 0)
                TconsFonte_AElW(indh) = Math.Round((TconsFonteAux_El(indh) * TrgnOutW(indh)), 2)

                If QgnRendW(indh) > 0 Then
                    TotEpAcuW(indh) = Math.Round(kemaux * (QgnRendW(indh) / 1000), 5)
                End If
                If TconsFonte_AElW(indh) > 0 Then
                    TotEpAcuW(indh) = TotEpAcuW(indh) + Math.Round(kemaux * (TconsFonte_AElW(indh) / 1000), 5)
                End If
                If PCIfb > 0 Then
                    TconsFonteAuxW(indh) = Math.Round(TQW_El(indh) / PCIfb, 3)
                End If
                gnauxel.Qgnout(indh) = QgnOutW(indh)
            Next indh

            gnauxel.Q1gnout = TQW_Td
            gnauxel.Ton = TconsFonteW
            gnauxel.GenCogn.IndiceAlfa = Alfa
            gnauxel.GenCogn.Tgn = QpIn
            gnauxel.GenCogn.Qgnlt = TacsW_del
            gnauxel.GenCogn.Etagn = TEta_W
            gnauxel.Qgnin = TQW_El
            gnauxel.Qdel = TQW_El
            gnauxel.GenCogn.QCGelout = TQcgel_W

            gnauxel.fpnren = fpnren
            gnauxel.fpren = fpren
            gnauxel.fptot = fpr
            gnauxel.QPdel = TQPdel_W
            gnauxel.QPren = FabbW_AEl
            gnauxel.QPtot = TQPtot_W
            gnauxel.Qel = TQel_W
            gnauxel.QPdel_EL = TQPdelEl_W
            gnauxel.QPren_EL = TQPrenEl_W
            gnauxel.CO2emdel = TCO2emW
            gnauxel.kemdel = fpCO2
            gnauxel.Qaux = QgnRendW
            gnauxel.QgnAuxEl = TconsFonte_AElW

            For indh = 0 To 11
                QAUxW(indh) = QAUxW(indh) + QgnRendW(indh) + TconsFonte_AElW(indh)
            Next

            gnauxel.fpaux = fpaux
            gnauxel.CO2emaux = TotEpAcuW
            gnauxel.kemaux = kemaux
            gnauxel.Combustibile_id192 = tipocomb_fb
            gnauxel.Combustibile_Descrizione = gnauxel.Vett.TipoCombDescr
            gnauxel.Combustibile_Unita_Misura = gnauxel.Vett.Umisura
            gnauxel.Combustibile_Consumo = TconsFonteAuxW
            gnauxel.Energia_da_rete = QgnRendW
        End If

        For indh = 0 To 11
            ' The residual demand is handed back to the caller and never goes below zero. Example:
            ' a demand of 5000 with 6000 supplied leaves 0.
            QgnOutW(indh) = QgnOutW(indh) - TQW_Tot(indh)
            If QgnOutW(indh) < 0 Then QgnOutW(indh) = 0
            QgnOutH(indh) = QgnOutH(indh) - TQH_Tot(indh)
            If QgnOutH(indh) < 0 Then QgnOutH(indh) = 0
        Next indh

        ' Code 1 registers only the hot-water subsystem and code 2 only the heating one. Any other
        ' code registers both under the same guid. "Zona" selects the zone collections keyed by
        ' sguid; any other poggetto uses the collections of the overall system.
        If UtilizzoEdificio = 1 Then
            If poggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid_gen, gnauxel)
            Else
                DatiC.IACS.gt.Gen.Add(guid_gen, gnauxel)
            End If
        ElseIf UtilizzoEdificio = 2 Then
            If poggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid_gen, gn)
            Else
                DatiC.IRisc.gt.Gen.Add(guid_gen, gn)
            End If
        Else
            If poggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(guid_gen, gn)
                DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(guid_gen, gnauxel)
            Else
                DatiC.IRisc.gt.Gen.Add(guid_gen, gn)
                DatiC.IACS.gt.Gen.Add(guid_gen, gnauxel)
            End If
        End If

    End Sub

End Module
