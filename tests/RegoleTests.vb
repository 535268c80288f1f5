Imports System.IO
Imports System.Reflection
Imports IXDEZA

''' <summary>
''' Rules of the heating/hot-water chain, the shared calculation helpers, the shipped tables and the
''' climate data, through the program's own functions.
''' </summary>
Public Class RegoleTests

    Shared Sub New()
        common.separatoreDecimale = ","
        common.separatoreMigliaia = Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator
    End Sub

    ''' <summary>The program's table load (common.initXMLTabelle) on the shipped files.</summary>
    Private Shared Sub CaricaTabelle()
        Dim utente = CartellaTemp()
        For Each f In Directory.GetFiles(Path.Combine(SrcDir(), "DatiUtente"))
            File.Copy(f, utente & Path.GetFileName(f))
        Next
        common.tablesPath = TabelleDir()
        common.datiUtentiPath = utente
        common.initXMLTabelle()
    End Sub

#Region "Heating and hot water"

    <Fact>
    Public Sub ImpiantoACS_FabbisognoPerditeErogazioneERichiestaAllImpiantoComune()
        mCalcolo.DatiC = New cDatiCalc
        mCalcolo.DatiC.ZoneT.Add("z1", New Fzone)
        StagioneE()
        Dim edificio = Nodo("<Edificio guid=""e1""><Zone><Zona guid=""z1""><Descrizione>Z1</Descrizione>" &
            "<Acqua_Calda_Sanitaria><Fabbisogno_ACS><Zona><Vw>200</Vw></Zona></Fabbisogno_ACS></Acqua_Calda_Sanitaria>" &
            "<Impianto><Acqua_Calda_Sanitaria><Erogazione><Rendimento_Erogazione>0.95</Rendimento_Erogazione></Erogazione></Acqua_Calda_Sanitaria></Impianto>" &
            "</Zona></Zone></Edificio>")

        Assert.True(mRiscaldamentoAcs.mainCalcoloImpiantoACS(edificio))

        ' UNI/TS 11300-2: QW = ρ·c·Vw·(θer - θ0)·G = 1000 kg/m³ · 1.162 Wh/(kg K) · 0.2 m³ · (40 - 15) K · 31 d
        '   = 180110 Wh (February, 28 d: 162680); delivery losses QW·(1 - η)/η with η 0.95 = 9479
        Dim acs = mCalcolo.DatiC.ZoneT("z1").FabbACS
        Assert.Equal(180110, acs.QhW(0))
        Assert.Equal(162680, acs.QhW(1))
        Assert.Equal(9479, acs.QlWer(0))
        Assert.Equal(189589, acs.Qgnout(0))
        ' no heating need: the zone's share is all hot water
        Assert.Equal(1, mCalcolo.DatiC.ZoneT("z1").RappFabb.Pw(0))
        ' the zone is not autonomous: its demand becomes the shared system's need
        Assert.Equal(189589, mCalcolo.DatiC.IACS.QhW(0))
        Assert.Equal(189589, mCalcolo.DatiC.IACS.Qgnout(0))
    End Sub

    <Fact>
    Public Sub RecuperoDocce_EfficienzaPerQuotaDiErogatoriRiduceIlFabbisogno()
        Dim fabb = Nodo("<Zona><Vw>100</Vw><Recupero_Da_Docce><Presente>True</Presente><Efficienza>0.4</Efficienza>" &
            "<Numero_Docce_ConRecupero>2</Numero_Docce_ConRecupero><Numero_Docce_Totali>3</Numero_Docce_Totali>" &
            "<Numero_Vasche>1</Numero_Vasche></Recupero_Da_Docce></Zona>")
        ' efficiency 0.4 on 2 of the 4 outlets (3 showers + 1 bath): 0.4 · 2/4 = 0.2
        Dim rec = mRiscaldamentoAcs.calcoloRecuperodocce(fabb)
        Assert.Equal(0.2F, rec)
        Dim Q() As Double = Nothing
        mRiscaldamentoAcs.calcoloFabbisognoACS(100, Q, rec)
        ' 1000 · 1.162 · 0.1 · 25 · 31 = 90055 Wh, less the 20 % recovered = 72044
        Assert.Equal(72044, Q(0))

        fabb.FindChild("Recupero_Da_Docce|Presente").Content = "False"
        Assert.Equal(0.0F, mRiscaldamentoAcs.calcoloRecuperodocce(fabb))
    End Sub

    <Fact>
    Public Sub EnergiaUtile_FabbisognoSuiGiorniDellaStagioneMenoPerditeACSRecuperate()
        mCalcolo.DatiC = New cDatiCalc
        Dim z As New Fzone
        mCalcolo.DatiC.ZoneT.Add("z1", z)
        StagioneE()
        For Each m In {0, 3, 6}
            z.ScambiH.QndWh(m) = 300000 : z.ScambiH.Qnd_effWh(m) = 300000
        Next
        z.FabbACS.tQwrhZ(3) = 10000
        Dim edificio = Nodo("<Edificio><Zone><Zona guid=""z1"" /></Zone></Edificio>")

        Assert.True(mRiscaldamentoAcs.cFabbisognoEnergiaUtile(edificio))

        ' January all in season; April 15 days of 30: 300000 · 15/30 = 150000; July out of season
        Assert.Equal(300000, z.ScambiH.Q(0))
        Assert.Equal(150000, z.ScambiH.Q(3))
        Assert.Equal(0, z.ScambiH.Q(6))
        ' recovered hot-water losses lower the heating need: 150000 - 10000
        Assert.Equal(140000, z.ScambiH.Q1(3))
        Assert.Equal(140000, z.ScambiH.QIdronico(3))
    End Sub

    <Fact>
    Public Sub FabbisognoRiscaldamento_PerditeEmissioneRegolazioneDistribuzioneInSerie()
        mCalcolo.DatiC = New cDatiCalc
        Dim z As New Fzone
        mCalcolo.DatiC.ZoneT.Add("z1", z)
        StagioneE()
        z.ScambiH.QIdronico(0) = 100000
        Dim edificio = Nodo("<Edificio><Zone><Zona guid=""z1""><Impianto><Riscaldamento>" &
            "<Emissione_Regolazione><Sottosistema><Volume>100</Volume>" &
            "<Emissione><Rendimento_Emissione>0.9</Rendimento_Emissione></Emissione>" &
            "<Regolazione><Rendimento_Regolazione>0.95</Rendimento_Regolazione></Regolazione></Sottosistema></Emissione_Regolazione>" &
            "<Distribuzione><Zona><Rendimento_Distribuzione><Metodo_Di_Calcolo><Codice>3</Codice></Metodo_Di_Calcolo>" &
            "<Inserimento_Manuale><Riscaldamento>0.95</Riscaldamento></Inserimento_Manuale></Rendimento_Distribuzione></Zona></Distribuzione>" &
            "</Riscaldamento></Impianto></Zona></Zone></Edificio>")

        Assert.True(mRiscaldamentoAcs.mainCalcoloFabbisognoRiscaldamento(edificio, "Zona"))

        ' UNI/TS 11300-2, subsystems in series: Ql,e = Qh(1-ηe)/ηe = 11111; Ql,rg = (Qh+Ql,e)(1-ηrg)/ηrg = 5848;
        ' Ql,d = 116959·(1-ηd)/ηd = 6156; Qgn,out = 123115 ≈ Qh/(ηe·ηrg·ηd) = 100000/0.81225
        Dim r = z.FabbRisc
        Assert.Equal(11111, r.Qle(0))
        Assert.Equal(5848, r.Qlrg(0))
        Assert.Equal(6156, r.Qld(0))
        Assert.Equal(123115, r.Qgnout(0))
        ' zone served by the shared system
        Assert.Equal(123115, mCalcolo.DatiC.IRisc.Qh(0))
    End Sub

    <Fact>
    Public Sub FabbisognoRiscaldamento_EmissioneDaProspettoERegolazioneCalcolataMesePerMese()
        mCalcolo.DatiC = New cDatiCalc
        Dim z As New Fzone
        mCalcolo.DatiC.ZoneT.Add("z1", z)
        StagioneE()
        z.ScambiH.QIdronico(0) = 100000 : z.ScambiH.gamma(0) = 0.1 : z.ScambiH.EtaGn(0) = 1
        z.ScambiH.QIdronico(1) = 100000 : z.ScambiH.gamma(1) = 0.5 : z.ScambiH.EtaGn(1) = 0.8
        ' as ucRiscEmissione saves table mode: no typed ηe, radiators on an insulated outside wall
        ' in a 2.7 m room; climatic regulation only, "CALC"
        Dim edificio = Nodo("<Edificio><Zone><Zona guid=""z1""><Impianto><Riscaldamento>" &
            "<Emissione_Regolazione><Sottosistema><Volume>100</Volume><Altezza_Locale>2.70</Altezza_Locale>" &
            "<Emissione><Terminali><Codice>1</Codice></Terminali><Rendimento_Emissione>0.000</Rendimento_Emissione></Emissione>" &
            "<Regolazione><Tipo_Regolazione><Codice>2</Codice></Tipo_Regolazione><Rendimento_Regolazione>CALC</Rendimento_Regolazione></Regolazione>" &
            "</Sottosistema></Emissione_Regolazione></Riscaldamento></Impianto></Zona></Zone></Edificio>")

        Assert.True(mRiscaldamentoAcs.mainCalcoloFabbisognoRiscaldamento(edificio, "Zona"))

        ' load 200000 Wh / (season hours · 100 m³) < 4 W/m³: ηe 0.98, Ql,e = 100000·0.02/0.98 = 2041;
        ' ηrg = 1 - 0.6·ηu·γ: January 0.94, Ql,rg = 102041·0.06/0.94 = 6513; February 0.76, 32223
        Dim r = z.FabbRisc
        Assert.Equal(2041, r.Qle(0))
        Assert.Equal(6513, r.Qlrg(0))
        Assert.Equal(32223, r.Qlrg(1))
    End Sub

    <Fact>
    Public Sub RapportoFabbisogno_QuoteRiscaldamentoEACSSecondoIlServizio()
        Dim H(11), W(11) As Double
        Dim pH(11), pW(11) As Single
        H(0) = 300 : W(0) = 100 : W(1) = 50
        ' combined service: pH = QH/(QH+QW) = 300/400, pW = 1 - pH; month without demand 0/0
        mRiscaldamentoAcs.wRapportoFabbisogno(H, W, pH, pW, 3)
        Assert.Equal({0.75F, 0.25F, 0.0F, 1.0F, 0.0F, 0.0F}, {pH(0), pW(0), pH(1), pW(1), pH(2), pW(2)})
        ' hot water only (1) and heating only (2)
        mRiscaldamentoAcs.wRapportoFabbisogno(H, W, pH, pW, 1)
        Assert.Equal({0.0F, 1.0F}, {pH(0), pW(0)})
        mRiscaldamentoAcs.wRapportoFabbisogno(H, W, pH, pW, 2)
        Assert.Equal({1.0F, 0.0F, 0.0F}, {pH(0), pW(0), pW(1)})
    End Sub

    <Fact>
    Public Sub TemperatureAcqua_RegolazioneClimaticaSegueIlFattoreDiCarico()
        Dim t As New mDatiCalcolo.TpTemperatureAcqua
        Dim x = Nodo("<Riscaldamento><Origine_Dei_Dati><Codice>1</Codice></Origine_Dei_Dati><Tipo_Regolazione><Codice>1</Codice></Tipo_Regolazione>" &
            "<Esponente_Curva_Caratteristica>1.3</Esponente_Curva_Caratteristica><Temperatura_Mandata_Progetto>70</Temperatura_Mandata_Progetto>" &
            "<Temperatura_Ritorno_Progetto>50</Temperatura_Ritorno_Progetto><Potenza_Termica_Unita_Terminali>10</Potenza_Termica_Unita_Terminali>" &
            "<Temperatura_Ambiente_Progetto>20</Temperatura_Ambiente_Progetto></Riscaldamento>")
        Dim ore(11), Q(11) As Double
        For m = 0 To 11 : ore(m) = 744 : Next
        Q(0) = 0.5 * 10000 * 744   ' FC = 0.5
        Q(1) = 10000 * 744         ' FC = 1

        mRiscaldamentoAcs.wTemperatureAcquaRiscaldamento(t, x, Q, ore)

        ' θm = θi + (θm,des - θi)·FC^(1/n) = 20 + 40·0.5^(1/1.3) = 43.4697; Δθ = 20·FC: 48.47 / 38.47
        Assert.Equal({48.47F, 38.47F}, {t.TempMandataPint(0), t.TempRitornoPint(0)})
        ' full load: design values; no load: room temperature
        Assert.Equal({70.0F, 50.0F, 20.0F, 20.0F}, {t.TempMandataPint(1), t.TempRitornoPint(1), t.TempMandataPint(2), t.TempRitornoPint(2)})
    End Sub

    <Fact>
    Public Sub LimitiDPR412_PeriodoDiAccensioneDellaZonaClimatica()
        ' DPR 412/93 art. 9, zone E: 15 October to 15 April, 17+30+31+31+28+31+15 = 183 days
        Assert.True(mEnergiaPrimaria.cLimitiFunzionamentoDPR412(Nothing, "E"))
        Dim ds = mCalcolo.mHeatingP412.ds
        Assert.Equal({15, 10, 15, 4, 183}, {ds.gOn, ds.mOn, ds.gOff, ds.mOff, ds.ng})
        Assert.False(mEnergiaPrimaria.cLimitiFunzionamentoDPR412(Nothing, "X"))
    End Sub

    <Fact>
    Public Sub RecuperoCondensazione_CaloreLatenteDelVaporeCondensato()
        Dim pn(11), pmin(11), pint(11) As Double
        Dim ritorno(11) As Double
        ritorno(0) = 30
        ' single-stage generator (type 0), saturated flue gas at 30 + 10 = 40 °C, O2 3 %, dry combustion air;
        ' methane: stoichiometric 8.52 Nm³ dry flue gas and 9.52 air, 1.6 kg water, Hi 9.45 kWh per Nm³
        Privata("mProceduraAnalitica", "calcolaFattoreRecupero", 0, 24.0, 8.0, 0, ritorno, ritorno, ritorno,
                10.0, 3.0, 10.0, 3.0, 8.52, 1.6, 9.52, Nothing, 0.0, 100.0, 9.45, pn, pmin, pint)
        ' Vfl = 8.52·20.94/(20.94-3) = 9.9447; x(40 °C sat.) = pv/(p-pv)·18.015/22.414 = 0.06309 kg/Nm³
        ' condensate 1.6 - 9.9447·0.06309 = 0.97258 kg; r = (2501 - 2.361·40)/3600 = 0.66849 kWh/kg
        ' recovery = 0.97258·0.66849/9.45 = 6.88 % of Hi; single-stage: same value at Pmin and Pint
        Assert.Equal(6.88, pn(0), 2)
        Assert.Equal(pn(0), pmin(0))
        Assert.Equal(pn(0), pint(0))
    End Sub

    <Fact>
    Public Sub Cogenerazione_XcgTraSenzaAccumuloEConAccumulo()
        ' App. H table, βHW 1.1, one module: xCG 0.285 without storage (α = 0), 1.0 with full storage (α = 1);
        ' a storage share in between weighs the two: (1 - 0.5)·0.285 + 0.5·1.0 = 0.6425
        Dim alfa(11) As Double
        alfa(0) = 0.5 : alfa(2) = 1
        Dim args() As Object = {Enumerable.Repeat(1.1, 12).ToArray(), alfa, 1, Nothing}
        Privata("mGeneratori", "wCalcoloXCGAppendiceH", args)
        Dim x = CType(args(3), Double())
        Assert.Equal({0.6425, 0.285, 1.0}, {Math.Round(x(0), 6), x(1), x(2)})
    End Sub

    <Fact>
    Public Sub Irradianza_OstruzioneSulPercorsoDelSoleEFacciataNordInEstate()
        ' Hay, vertical wall at 45° N, diffuse 1, beam 1, ground reflectance 0.2 (the ground term 0.2 and the
        ' sky term 0.5 give 0.7051 with the constant 0.0051): I = 0.7051 + Rb, Rb the beam integral over the
        ' sunlit hour angles. Checked against a numeric integration of the incidence over the day.
        ' South wall in January (Rb 2.9023 unshaded): an obstruction 80° high from azimuth 150° to 210° (N = 0°)
        ' hides the sun from ω = -0.5326 to 0.5326 rad, so Rb falls to 1.4004.
        Dim sud = Nodo("<Y><Ostruzioni><Numero_Ostruzioni>1</Numero_Ostruzioni><Ostruzione><Azimut_Scomparire>150</Azimut_Scomparire>" &
            "<Azimut_Apparire>210</Azimut_Apparire><Altezza>80</Altezza></Ostruzione></Ostruzioni></Y>")
        Assert.Equal(2.10554, mGeneratori.wIrradianza(sud, 0, 1, 1, 0, 45, 0.2, 90), 4)
        ' North wall in July: the sun is on it early in the morning and late in the evening (a sunlit range
        ' that wraps past midnight, in two pieces): Rb 0.1831.
        Dim nord = Nodo("<Y><Ostruzioni><Numero_Ostruzioni>0</Numero_Ostruzioni></Ostruzioni></Y>")
        Assert.Equal(0.88818, mGeneratori.wIrradianza(nord, 6, 1, 1, 180, 45, 0.2, 90), 4)
    End Sub

#End Region

#Region "Shared calculation helpers"

    <Fact>
    Public Sub GiorniDelMese_GiorniDiRiscaldamentoPerMeseESommaDellaStagione()
        StagioneE()
        Dim gg(11) As Double
        For m = 0 To 11 : gg(m) = mCalcolo.fGiorniFunzionamentoMeseRiscaldamento(m) : Next
        ' full months with their calendar days (February 28), October from the 15th (17 days), April up to the 15th
        Assert.Equal(New Double() {31, 28, 31, 15, 0, 0, 0, 0, 0, 17, 30, 31}, gg)
        ' sum over 0..11: the 183 days of DPR 412 for zone E
        Assert.Equal(183, mFunctionCalc1.SumRange(gg, 0, 12))
        Assert.Equal(31, mFunctionCalc1.SumRange(gg, 11, 1))
    End Sub

    <Fact>
    Public Sub MesiParziali_ValoreMedioSoloSuiGiorniInStagione()
        StagioneE()
        ' mid-month values; March = April and October = November: the in-season days of April (1-15) and of
        ' October (15-31) lie between two equal values, those out of season rise towards May / fall from September
        Dim T = New Double() {2, 3, 8, 8, 16, 20, 24, 24, 19, 11, 11, 4}
        For m = 0 To 11 : mCalcolo.DClimatici.Tmae(m) = T(m) : Next

        Assert.True(mDatiClimatici.CaricaDatiClimatici1())

        Assert.Equal(8, mCalcolo.DClimaticiH.Tmae(3), 6)
        Assert.Equal(11, mCalcolo.DClimaticiH.Tmae(9), 6)
        ' whole months copied
        Assert.Equal(2, mCalcolo.DClimaticiH.Tmae(0))
        Assert.Equal(16, mCalcolo.DClimaticiH.Tmae(4))
    End Sub

    <Fact>
    Public Sub MeseDiAccensione_InterpolatoFinoAlPrimoDelMeseSuccessivo()
        ' switch-on 15 October, anchor 15 November (6) towards 15 October (10): TAB 31 days,
        ' TAC 14 (to 1 November), TAD 31 (to 15 October): ((6 + 4·14/31) + (6 + 4·31/31))/2 = 8.903
        Dim T = New Double() {2, 3, 8, 8, 16, 20, 24, 24, 19, 10, 6, 4}
        For m = 0 To 11 : mCalcolo.DClimatici.Tmae(m) = T(m) : Next
        Assert.True(mDatiClimatici.CaricaDatiClimatici(Nothing, 4, 10, 15, 15, 0, 0, 0, 0))
        Assert.Equal(8.903, mCalcolo.DClimaticiH.Tmae(9), 3)
    End Sub

    <Fact>
    Public Sub InterpolazioneTabellare_FattoreLuceDiurnaPerLatitudineEMese()
        mCalcolo.DClimatici.platitudine = 42
        Dim fd(11) As Double
        ' daylight penetration 1, presence control (Fm 0.2), illuminance 1: niu = 1.2425 - 0.0117·42 = 0.7511
        Privata("mIlluminazione", "CalcoloFDMEse", 1, 1, 1, fd)
        ' table between rows 38° and 46°: January (0.65 + 0.49)/2 = 0.57, June (1.17 + 1.41)/2 = 1.29
        ' FD = 1 - niu·Fm·f: 1 - 0.7511·0.2·0.57 = 0.9143746; 1 - 0.7511·0.2·1.29 = 0.8062162
        Assert.Equal(0.9143746, fd(0), 5)
        Assert.Equal(0.8062162, fd(5), 5)
    End Sub

    <Fact>
    Public Sub Angolo_OstruzioneDaDistanzaEAltezza()
        mCalcolo.DClimaticiH.Tmae(0) = 5
        mCalcolo.DClimatici.Pve(0) = 800
        Dim el = Nodo("<Elemento><Riscaldamento>True</Riscaldamento><Valore><Riscaldamento>1</Riscaldamento></Valore><Rse>1</Rse>" &
            "<Trasmittanza_Termica>1</Trasmittanza_Termica><Fr>1</Fr><Ostruzioni><Distanza>0</Distanza><Altezza>1</Altezza></Ostruzioni></Elemento>")
        Dim libero(11), ostruito(11) As Double
        Privata("mTrasmissione", "extraFlussoRadiazioneVoltaCelesteElemento", el, libero, New Double(11) {})
        el.FindChild("Ostruzioni|Distanza").Content = "1.7320508"
        Privata("mTrasmissione", "extraFlussoRadiazioneVoltaCelesteElemento", el, ostruito, New Double(11) {})
        ' atan(1/√3) = 30°: the obstruction factor of row 30° is 0.52
        Assert.Equal(0.52, ostruito(0) / libero(0), 4)
    End Sub

#End Region

#Region "Shipped tables"

    <Fact>
    Public Sub FattoriOmbreggiatura_PerMeseAngoloEsposizioneInterpolatiSullaLatitudine()
        CaricaTabelle()
        Assert.True(mDatiClimatici.SetUpFattoriOmbreggiatura(41))
        ' October fhor (UNI/TS 11300-1 prospetto D.10), obstruction 40°: S 0.35 at 40° N and 0.22 at 42° N -> 0.285;
        ' E/W 0.33 and 0.34 -> 0.335; SE/SW = mean of S and E/W = 0.31
        Dim f = mCalcolo.DClimatici.mFhor
        Assert.Equal(0.285F, f(9, 4, 0))
        Assert.Equal(0.335F, f(9, 4, 1))
        Assert.Equal(0.31F, f(9, 4, 4))
        ' row 0°: no obstruction
        Assert.Equal(1.0F, f(9, 0, 0))
    End Sub

    <Fact>
    Public Sub TrasmittanzeEdificioDiRiferimento_ZonaE()
        CaricaTabelle()
        Dim progetto = mFunctionXml.xmlProgetto
        Try
            mFunctionXml.xmlProgetto = Nodo("<Progetto><Dati_Generali><Verifica_Trasmittanza_Termica><Descrizione>Nuova costruzione</Descrizione>" &
                "</Verifica_Trasmittanza_Termica></Dati_Generali></Progetto>")
            mCalcolo.DClimatici.pZonaClimatica = "E"
            mDML90.CaricaTrasmittanze("2015")
            mDML90.CaricaTrasmittanze2019()
        Finally
            mFunctionXml.xmlProgetto = progetto
        End Try
        ' DM 26/06/2015, App. A tab. 1-4 (reference building), zone E: 2015 / 2019-2021
        Assert.Equal({0.3, 0.25, 0.3, 1.8}, {mDML90.TLimite2015.T_VE, mDML90.TLimite2015.T_SE, mDML90.TLimite2015.T_PAV, mDML90.TLimite2015.T_FIN})
        Assert.Equal({0.26, 0.22, 0.26, 1.4}, {mDML90.TLimite2019.T_VE, mDML90.TLimite2019.T_SE, mDML90.TLimite2019.T_PAV, mDML90.TLimite2019.T_FIN})
    End Sub

    <Fact>
    Public Sub ConduttivitaVetro_SoloMaterialiDellaCategoriaVetri()
        CaricaTabelle()
        Dim c As Single
        ' soda-lime glass, UNI EN ISO 10456: λ = 1.00 W/(m K)
        Assert.True(mControllo.ConduttivitaDaCodiceVetro("VET001", c))
        Assert.Equal(1.0F, c)
        Assert.Equal("Vetri", mFunctionXml.recuperaCategoriaMat("VET"))
        ' a material of another category gives no conductivity
        Assert.False(mControllo.ConduttivitaDaCodiceVetro("ARI001", c))
    End Sub

    <Fact>
    Public Sub VettoreEnergetico_FattoriDiConversioneDellEnergiaElettrica()
        CaricaTabelle()
        Dim progetto = mFunctionXml.xmlVettoriEnergeticiProgetto
        Dim dest As New Chilkat.Xml
        Try
            mFunctionXml.xmlVettoriEnergeticiProgetto = mFunctionXml.xmlVettoriEnergeticiArchivio
            mFunctionXml.xml_write_xVettoreEnergetico("Energia elettrica da rete", dest)
        Finally
            mFunctionXml.xmlVettoriEnergeticiProgetto = progetto
        End Try
        Dim fpnren, fpren, co2, pci As Single
        Dim descr As String = Nothing
        mRiscaldamentoAcs.wLeggiDatiVettoreEnergetico(dest.FindChild("Vettore_Energetico"), fpnren, fpren, co2, pci, descr)
        ' DM 26/06/2015 All. 1 tab. 1: grid electricity fP,nren 1.95, fP,ren 0.47
        Assert.Equal({1.95F, 0.47F, 0.4332F}, {fpnren, fpren, co2})
        Assert.Equal("Energia elettrica da rete", descr)
    End Sub

    <Fact>
    Public Sub GruppoTermicoDM90_PotenzaNominaleDelleZoneEDellImpianto()
        mCalcolo.DatiC = New cDatiCalc
        mCalcolo.DatiC.ZoneT.Add("z1", New Fzone)
        Dim gen = Function(pn As String) "<Impianto><Riscaldamento_ACS><Generazione><Generatore><Tipo><Codice>8</Codice></Tipo>" &
            "<Potenza_Termica_Nominale>" & pn & "</Potenza_Termica_Nominale></Generatore></Generazione></Riscaldamento_ACS></Impianto>"
        Dim edificio = Nodo("<Edificio>" & gen("6") & "<Zone><Zona guid=""z1"">" & gen("24") & "</Zona></Zone></Edificio>")

        Assert.True(mDML90.mainCalcoloGruppoTermicoDM90(Nothing, edificio, "Zona"))
        Assert.True(mDML90.mainCalcoloGruppoTermicoDM90(Nothing, edificio, "Impianto"))

        ' the plant's nominal power totals the generators of the zones (24 kW) and of the plant (6 kW)
        Assert.Equal(30.0, mCalcolo.DatiC.IRisc.gt.PotenzaNominale)
    End Sub

#End Region

#Region "Climate data"

    <Fact>
    Public Sub PressioneDiSaturazione_SuAcquaESuGhiaccio()
        ' 610.5·e^(17.269·20/(237.3+20)) = 2337 Pa; below 0 °C over ice: 610.5·e^(21.875·(-5)/(265.5-5)) = 401.2 Pa
        Assert.Equal(2337, mParametriClimatici.Psat(20), 0)
        Assert.Equal(401.2, mParametriClimatici.Psat(-5), 1)
        ' Mollier (Goff-Gratch over ice, -3.56654·log10(T0/T)): -10 °C at 101325 Pa gives 259.9 Pa
        Assert.Equal(259.9, Mollier.Pvsf(101325, -10), 1)
    End Sub

#End Region

#Region "Pipe losses and gross volume"

    <Fact>
    Public Sub TubazioniInterrate_AmbienteAllaTemperaturaMediaAnnuaEsterna()
        Dim T = New Double() {2, 3, 8, 8, 16, 20, 24, 24, 19, 11, 11, 4}
        For m = 0 To 11 : mCalcolo.DClimatici.Tmae(m) = T(m) : Next
        Dim rete = Nodo("<Rete><Appendice_A><Posizione_Tubazioni><Codice>9</Codice></Posizione_Tubazioni>" &
            "<Dati_Temperatura_Media><Riscaldamento><Temp_Media>50</Temp_Media></Riscaldamento></Dati_Temperatura_Media>" &
            "<Lunghezza_Elementi>10</Lunghezza_Elementi><Trasmittanza_Tubazioni_Dati_Calcolo><Trasmittanza_Elementi>0.5" &
            "</Trasmittanza_Elementi></Trasmittanza_Tubazioni_Dati_Calcolo></Appendice_A></Rete>")
        Dim ore(11), carico(11) As Double
        ore(0) = 744 : carico(0) = 1000
        Dim args() As Object = {rete, 50.0, 20.0, 0.0, carico, ore, ore, Nothing, Nothing}
        Privata("mRiscaldamentoAcs", "wPerditeTubazioni", args)
        ' buried pipes (code 9): surroundings at the yearly mean outdoor temperature 150/12 = 12.5 °C,
        ' not at the indoor 20 °C; Ql = L·U·(θm - θa)·t = 10 · 0.5 · (50 - 12.5) · 744 = 139500 Wh
        Assert.Equal(139500.0, CType(args(7), Double())(0))
    End Sub

    <Fact>
    Public Sub CalcoloEp_VolumeLordoInseritoERapportoSV()
        mCalcolo.DatiC = New cDatiCalc
        Dim z As New Fzone
        mCalcolo.DatiC.ZoneT.Add("z1", z)
        z.DDim.Sdh = 400 : mCalcolo.DatiC.IDim.Sdh = 400
        Dim edificio = Nodo("<Edificio><Dati_Generali><Volume_Lordo>800</Volume_Lordo></Dati_Generali><Zone><Zona guid=""z1"">" &
            "<Dati_Generali><Servizi_Inclusi><Riscaldamento><Volume_Lordo>500</Volume_Lordo></Riscaldamento></Servizi_Inclusi></Dati_Generali>" &
            "<Ambienti><Ambiente><Dati_Generali><Volume>300</Volume></Dati_Generali></Ambiente></Ambienti></Zona></Zone></Edificio>")

        Assert.True(mEnergiaPrimaria.CalcoloEp(Nothing, edificio.FindChild("Zone|Zona"), False, "Zona"))
        Assert.True(mEnergiaPrimaria.CalcoloEp(Nothing, edificio, False, "Edificio"))

        ' the gross volumes entered for the zone and the building, not the rooms' net 300 m³: S/V 400/500, 400/800
        Dim zona = z.EPcalc.fRiscaldamento, edif = mCalcolo.DatiC.IEPcalc.fRiscaldamento
        Assert.Equal({500.0, 0.8, 800.0, 0.5}, {zona.VolumeL, zona.SVRAtio, edif.VolumeL, edif.SVRAtio})
    End Sub

#End Region

#Region "Other checks"

    <Fact>
    Public Sub AltreVerifiche_ApeConvenzionaleSenzaZoneIncluse()
        mFunctionXml.xmlTabelle_DM_RequisitiMinimi.LoadXmlFile(TabelleDir() & "DM_Requisiti_minimi.xml")
        Dim progetto = mFunctionXml.xmlProgetto
        Dim out As New Chilkat.Xml
        Try
            mFunctionXml.xmlProgetto = Nodo("<Progetto><Dati_Generali><Ambito_Intervento><Codice>1</Codice></Ambito_Intervento></Dati_Generali></Progetto>")
            Dim ris = Nodo("<Output><Scambi_Termici><Zone><Zona guid=""z1"" ApeConvenzionale=""False""><Apporti_Solari><Elemento><Asol>8</Asol></Elemento></Apporti_Solari>" &
                "<Riscaldamento><Ht>100</Ht><Superficie>400</Superficie></Riscaldamento></Zona></Zone></Scambi_Termici><EP><Zona_Climatica>E</Zona_Climatica><Edificio>" &
                "<Riscaldamento><Rapporto_SV>0,5</Rapporto_SV></Riscaldamento><Destinazione_Uso><Codice>0</Codice></Destinazione_Uso><Raffrescamento><Suc>400</Suc></Raffrescamento></Edificio></EP>" &
                "<Dati_Dimensionali><Superficie_Utile><Impianto><Suh>400</Suh></Impianto></Superficie_Utile></Dati_Dimensionali></Output>")
            mDML90.CalcoloAltriParametriPerVerifiche(ris, out, False, "Edificio", "", Nodo("<Progetto><Dati_Generali><ApeConvenzionale><Incluso>True</Incluso>" &
                "</ApeConvenzionale></Dati_Generali><Edifici><Edificio><Zone/></Edificio></Edifici></Progetto>"))
        Finally
            mFunctionXml.xmlProgetto = progetto
        End Try
        ' no zone in the conventional rating: no solar area, so Asol/Suc 0 and YIE 0 rate the summer envelope Alta
        Assert.Equal("Alta", out.FindChild("Altre_Verifiche|Verifica_Prestazione_Est_Involucro").GetChildContent("ApeConvenzionale"))
    End Sub

#End Region

End Class
