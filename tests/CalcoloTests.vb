Imports System.Reflection
Imports IXDEZA

''' <summary>
''' Rules computed along the calculation job (Calcola -> frmCalc -> Calcolo11300 ->
''' reference buildings -> requirement checks), each through the program's own function on data
''' made for the test. The job itself runs in WPF windows (frmCalc) and can't run here.
''' </summary>
Public Class CalcoloTests

    Shared Sub New()
        common.separatoreDecimale = ","
        common.separatoreMigliaia = Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator
        For i = 0 To 11
            common.gMonthDesc(i) = Choose(i + 1, "gen", "feb", "mar", "apr", "mag", "giu", "lug", "ago", "set", "ott", "nov", "dic")
        Next
    End Sub

    <Fact>
    Public Sub ApportiSolari_FinestraConSchermaturaMobileEComponenteOpaco()
        Dim el = "<Ambiente_confinante><Codice>1</Codice></Ambiente_confinante>"
        Dim edificio = Nodo("<Edificio><Zone><Zona><Ambienti><Ambiente><Elementi><Esterno>" &
            "<Elemento>" & el & "<Tipo_Di_Componente><Codice>1</Codice></Tipo_Di_Componente><Fattore_assorbimento_solare>0.6</Fattore_assorbimento_solare>" &
            "<Trasmittanza_Termica>0.3</Trasmittanza_Termica><Valore><Riscaldamento>10</Riscaldamento><Raffrescamento>10</Raffrescamento></Valore></Elemento>" &
            "<Elemento>" & el & "<Tipo_Di_Componente><Codice>2</Codice></Tipo_Di_Componente><Esposizione><Descrizione>Sud</Descrizione></Esposizione>" &
            "<Trasmittanza_Energia_Solare><Ggl>0.67</Ggl></Trasmittanza_Energia_Solare><Schermatura_Permanente><Fglsh>0.5</Fglsh></Schermatura_Permanente>" &
            "<Schermatura_Mobile><Stato>True</Stato></Schermatura_Mobile><Valore><Riscaldamento>2</Riscaldamento><Raffrescamento>2</Raffrescamento></Valore>" &
            "<Superficie_Vetro_Totale><Riscaldamento>1.6</Riscaldamento><Raffrescamento>1.6</Raffrescamento></Superficie_Vetro_Totale>" &
            "<Emissivita_Superficie_Esterna>0.837</Emissivita_Superficie_Esterna></Elemento>" &
            "</Esterno></Elementi></Ambiente></Ambienti></Zona></Zone></Edificio>")

        Assert.True(CBool(Privata("mDML90", "CalcoloAsol", edificio, False)))

        ' opaque (UNI/TS 11300-1): Asol = α·Rse·U·A = 0.6·0.04·0.3·10 = 0.072 m²
        Dim opaco = edificio.FindChild("Zone|Zona|Ambienti|Ambiente|Elementi|Esterno|Elemento")
        Assert.Equal(0.072, mGlobalFunctions.LoadNum(opaco.FindChild("Invernale|Asol").Content), 5)
        ' window: Asol = Fsh,gl·ggl·(1 - FF)·Aw; ggl = Fw·ggl,n (Fw of double glazing facing south), FF = 1 - 1.6/2 = 0.2,
        ' Fsh,gl = ((1 - fsh,with)·ggl + fsh,with·ggl+sh)/ggl with ggl+sh = 0.5·ggl: (1 - fsh,with) + 0.5·fsh,with
        ' January: Fw 0.978, fsh,with 0.81 -> 0.595·0.65526·0.8·2 = 0.62381; July: Fw 0.766, fsh,with 0.62 -> 0.69·0.51322·1.6 = 0.56659
        Dim vetro = opaco.NextSibling
        Assert.Equal(0.2, mGlobalFunctions.LoadNum(vetro.FindChild("Ff").Content), 6)
        Assert.Equal(0.62381, mGlobalFunctions.LoadNum(vetro.FindChild("Invernale|Asol").GetAttrValue("gen")), 5)
        Assert.Equal(0.56659, mGlobalFunctions.LoadNum(vetro.FindChild("Estivo|Asol").GetAttrValue("lug")), 5)
    End Sub

    <Fact>
    Public Sub FattoreUtilizzazioneApporti_PerRapportoApportiDispersioni()
        Dim z As New mDatiCalcolo
        ' January γ = Qgn/Qht = 500/1000 with τ = 30 h; February γ = 1; March negative gains (γ = -0.5)
        z.Qd(0) = 800 : z.Qve(0) = 200 : z.Qint(0) = 300 : z.QsolTR(0) = 200 : z.Tau(0) = 30
        z.Qd(1) = 1000 : z.Qint(1) = 1000 : z.Tau(1) = 30
        z.Qd(2) = 1000 : z.Qint(2) = -500 : z.Tau(2) = 30
        Privata("mTrasmissione", "wetagnH", z)
        ' UNI/TS 11300-1 (UNI EN ISO 13790 12.2.1.1): a = 1 + τ/15 = 3; η = (1 - γ^a)/(1 - γ^(a+1)) = 0.875/0.9375
        Assert.Equal(0.5F, z.gamma(0))
        Assert.Equal(0.9333F, z.EtaGn(0))
        ' γ = 1: η = a/(a + 1) = 0.75; γ < 0: η = 1/γ
        Assert.Equal(0.75F, z.EtaGn(1))
        Assert.Equal(-2.0F, z.EtaGn(2))
    End Sub

    <Fact>
    Public Sub StagioneRiscaldamentoZona_GiorniConTemperaturaEsternaSottoLaLimite()
        Dim Te = New Double() {2, 4, 8, 14, 22, 24, 26, 26, 22, 14, 8, 4}
        Dim z As New mDatiCalcolo
        For m = 0 To 11
            mCalcolo.DClimaticiH.Tmae(m) = Te(m)
            Dim Ht = 100 * 0.0864 * mFunctionCalc1.GGMese(m)   ' H·t [MJ/K]
            z.Htradj(m) = 100
            z.Qd(m) = Ht * (20 - Te(m))   ' losses at θi = 20 °C
            z.Qint(m) = Ht * 2            ' internal gains worth 2 K
            z.EtaGn(m) = 1
        Next
        mCalcolo.cLimitiFunzionamentoZona(z)
        ' UNI/TS 11300-1 10.1: θlim = θi - ηgn·Qgn/(H·t) = 20 - 2 = 18 °C; heating on the days with θe < θlim,
        ' daily θe interpolated linearly between the values of the 15th of each month.
        ' spring, 15/4 (14) -> 15/5 (22), 30 days: 14 + 8·k/30 < 18 for k <= 14 -> last day 29/4
        ' autumn, 15/9 (22) -> 15/10 (14), 30 days: 22 - 8·k/30 < 18 for k >= 16 -> first day 1/10
        Assert.Equal({29, 4, 1, 10}, {z.ds.gOff, z.ds.mOff, z.ds.gOn, z.ds.mOn})
        ' 1/1 - 29/4: 119 days; 1/10 - 31/12: 92 days
        Assert.Equal(211, z.ds.ng)
    End Sub

    <Fact>
    Public Sub StagioneRaffrescamento_FuoriDalPeriodoDiRiscaldamentoEffettivo()
        mCalcolo.DatiC = New cDatiCalc
        ' zone E by law 15 October - 15 April; the project heats 1 November - 15 April, cools 1 May - 31 October
        mCalcolo.mHeatingP.ds.gOn = 1 : mCalcolo.mHeatingP.ds.mOn = 11 : mCalcolo.mHeatingP.ds.gOff = 15 : mCalcolo.mHeatingP.ds.mOff = 4
        mCalcolo.mCoolingP.ds.gOn = 1 : mCalcolo.mCoolingP.ds.mOn = 5 : mCalcolo.mCoolingP.ds.gOff = 31 : mCalcolo.mCoolingP.ds.mOff = 10
        Assert.True(mCalcolo.cLimitiFunzionamento(Nothing, "E"))
        ' heating runs where both periods allow: 1 November - 15 April, so cooling keeps 31 October
        Assert.Equal({1, 11, 15, 4}, {mCalcolo.dsinv.gOn, mCalcolo.dsinv.mOn, mCalcolo.dsinv.gOff, mCalcolo.dsinv.mOff})
        Assert.Equal({1, 5, 31, 10}, {mCalcolo.mCoolingP.ds.gOn, mCalcolo.mCoolingP.ds.mOn, mCalcolo.mCoolingP.ds.gOff, mCalcolo.mCoolingP.ds.mOff})
    End Sub

    <Fact>
    Public Sub Generazione_EnergiaInIngressoDalRendimentoEConversioneInEnergiaPrimaria()
        mCalcolo.DatiC = New cDatiCalc
        StagioneE()
        Dim gen = Nodo("<Generazione><Sottosistema guid=""g1""><Tipo><Codice>8</Codice></Tipo><Utilizzo><Codice>2</Codice></Utilizzo>" &
            "<Rendimento_Stagionale>90</Rendimento_Stagionale><Potenza_Termica_Nominale>0</Potenza_Termica_Nominale><Circuito_Generazione></Circuito_Generazione>" &
            "<Vettore_Energetico><Tipo_Combustibile><Codice>1</Codice><Descrizione>Gas naturale</Descrizione><id192>1</id192></Tipo_Combustibile>" &
            "<Fattore_Conversione_Energia_Primaria>1.05</Fattore_Conversione_Energia_Primaria><Fattore_Conversione_Energia_Primaria_Rinnovabile>0</Fattore_Conversione_Energia_Primaria_Rinnovabile>" &
            "<Fattore_Emissione_CO2_Eq>0.1969</Fattore_Emissione_CO2_Eq><Unita_Misura>Sm3</Unita_Misura><Potere_Calorifico_Inferiore>9.45</Potere_Calorifico_Inferiore>" &
            "</Vettore_Energetico></Sottosistema></Generazione>")
        Dim QH(11), QW(11), auxH(11), auxW(11) As Double
        QH(0) = 900000

        Assert.True(mGeneratori.calcoloGruppoTermico(QH, QW, gen, auxH, auxW, "Impianto", Nothing, ""))

        Dim g = mCalcolo.DatiC.IRisc.gt.Gen("g1")
        ' UNI/TS 11300-2: Qgn,l = Qgn,out·(1 - ηgn)/ηgn = 900000·0.1/0.9 = 100000 Wh; Qgn,in = 1000000 Wh
        Assert.Equal({100000.0, 1000000.0}, {g.GenGen.Qgnlt(0), g.Qgnin(0)})
        ' DM 26/06/2015: QP,nren = Qdel·fP,nren (natural gas 1.05) = 1050000 Wh, QP,ren = 0;
        ' CO2 = 0.1969 kg/kWh·1000 kWh = 196.9 kg; use 1000000/9450 Wh/Sm³ = 105.820 Sm³
        Assert.Equal({1050000.0, 0.0, 1050000.0}, {g.QPdel(0), g.QPren(0), g.QPtot(0)})
        Assert.Equal(196.9, g.CO2emdel(0), 5)
        Assert.Equal(105.82, g.Combustibile_Consumo(0), 3)
        ' the covered demand is taken off what is left to the next generators
        Assert.Equal(0.0, QH(0))
    End Sub

    <Fact>
    Public Sub Generazione_AcsConPotenzaNominale_ErogatoLimitatoDalleOreDelMese()
        mCalcolo.DatiC = New cDatiCalc
        StagioneE()
        Dim gen = Nodo("<Generazione><Sottosistema guid=""g1""><Tipo><Codice>8</Codice></Tipo><Utilizzo><Codice>1</Codice></Utilizzo>" &
            "<Rendimento_Stagionale>90</Rendimento_Stagionale><Potenza_Termica_Nominale>1</Potenza_Termica_Nominale><Circuito_Generazione></Circuito_Generazione>" &
            "</Sottosistema></Generazione>")
        Dim QH(11), QW(11), auxH(11), auxW(11) As Double
        QW(0) = 900000

        Assert.True(mGeneratori.calcoloGruppoTermico(QH, QW, gen, auxH, auxW, "Impianto", Nothing, ""))

        ' 1 kW for at most 31·24 = 744 h: 744000 Wh delivered, Qgn,in = 744000/0.9 = 826667 Wh;
        ' the other 156000 Wh are left to the next generators
        Dim g = mCalcolo.DatiC.IACS.gt.Gen("g1")
        Assert.Equal({744000.0, 826667.0}, {g.Q1gnout(0), g.Qgnin(0)})
        Assert.Equal(156000.0, QW(0))
    End Sub

    <Fact>
    Public Sub RequisitiMinimi_HtSuperficieDisperdenteEAreaSolareEstiva()
        mFunctionXml.xmlTabelle_DM_RequisitiMinimi.LoadXmlFile(TabelleDir() & "DM_Requisiti_minimi.xml")
        Dim progetto = mFunctionXml.xmlProgetto
        Try
            ' new building, residential, S/V 0.8, zone E: H'T = 180/400 = 0.45 < 0.50;
            ' Asol,est/Asup,utile = (7 + 5)/400 = 0.030 <= 0.030 (DM 26/06/2015 App. A tab. 10 and 11)
            Dim v = Verifiche(1, 0.8, 180, 0)
            Assert.Equal({"0.45", "0.5", "Positiva"}, Esito(v, "VerificaH1T"))
            Assert.Equal({"0.03", "0.03", "Positiva"}, Esito(v, "Verifica_ASolEst"))
            ' renovation (code 2): limit by climate zone only 0.65; H'T = 280/400 = 0.70 is not below;
            ' tertiary (use 3): limit 0.040
            v = Verifiche(2, 0.8, 280, 3)
            Assert.Equal({"0.7", "0.65", "Negativa"}, Esito(v, "VerificaH1T"))
            Assert.Equal({"0.03", "0.04", "Positiva"}, Esito(v, "Verifica_ASolEst"))
        Finally
            mFunctionXml.xmlProgetto = progetto
        End Try
    End Sub

    <Fact>
    Public Sub AmbienteNonClimatizzato_BtrAnaliticoDaiDivisoriVersoLEsternoEDallaVentilazione()
        Dim edificio = Nodo("<Edificio><Zone><Zona><Ambienti><Ambiente><Elementi><Non_Climatizzato><Elemento>" &
            "<Ambiente_confinante><Descrizione>Non climatizzato</Descrizione></Ambiente_confinante><Livello>0</Livello>" &
            "<Valore><Riscaldamento>10</Riscaldamento><Raffrescamento>10</Raffrescamento></Valore><Trasmittanza_Termica>0.5</Trasmittanza_Termica><Invernale/><Estivo/>" &
            "<Fattore_Di_Correzione_Btrx><Origine_Dei_Dati><Descrizione>Analitico</Descrizione></Origine_Dei_Dati><Elementi_Divisori_Tra_Ambiente_Non_Climatizzato_Ed_Esterno>" &
            "<Elemento><Superficie>20</Superficie><Trasmittanza_Termica>1</Trasmittanza_Termica></Elemento></Elementi_Divisori_Tra_Ambiente_Non_Climatizzato_Ed_Esterno>" &
            "<Tasso_Ricambio_Aria>0.5</Tasso_Ricambio_Aria><Volume>60</Volume></Fattore_Di_Correzione_Btrx></Elemento>" &
            "</Non_Climatizzato></Elementi></Ambiente></Ambienti></Zona></Zone></Edificio>")

        Assert.True(CBool(Privata("mDML90", "CalcoloNR", edificio)))

        ' UNI/TS 11300-1 (UNI EN ISO 13789): Hiu = 10·0.5 = 5 W/K; Hue = Htr,ue + Hve,ue of the unheated space
        ' = 20·1 + 1200·0.5·60/3600 = 30 W/K; btr = Hue/(Hiu + Hue) = 0.8571; Hu = btr·Hiu = 4.2855 W/K
        Dim el = edificio.FindChild("Zone|Zona|Ambienti|Ambiente|Elementi|Non_Climatizzato|Elemento")
        Assert.Equal(4.2855, mGlobalFunctions.LoadNum(el.FindChild("Invernale|Hu").Content), 3)
    End Sub

    <Fact>
    Public Sub EdificioRiferimento_RinnovabileDelRaffrescamentoDallaSolaGenerazioneDiRiferimento()
        mCalcolo.DatiC = New cDatiCalc
        Dim z As New Fzone
        mCalcolo.DatiC.ZoneT.Add("z1", z)
        ' July: the zone's cooling Qgnout is 1000 Wh, and its own limit gave Qtotren 188 Wh
        z.EPcalc.fRaffrescamento.Qgnout(6) = 1000 : z.EPcalc.fRaffrescamento.Qtotren(6) = 188
        Dim servizi = "<Riscaldamento><Presente>False</Presente><Superficie_Utile>100</Superficie_Utile></Riscaldamento><Raffrescamento><Presente>True</Presente></Raffrescamento>"
        For Each s In {"Acqua_Calda_Sanitaria", "Ventilazione", "Illuminazione", "Trasporto"}
            servizi &= "<" & s & "><Presente>False</Presente></" & s & ">"
        Next

        Privata("mDML90", "CalcoloEpglLimDM90Impianto", Nodo("<Edificio/>"), Nodo("<Edificio><Dati_Generali><Servizi_Inclusi>" & servizi & "</Servizi_Inclusi></Dati_Generali></Edificio>"))

        ' reference generation with EER 2.5: Qgnin = 1000 + round(1000·(1 - 2.5)/2.5) = 400 Wh; renewable share 0.47:
        ' Qren = 188 Wh, once; EPren = 188/1000/100 m² = 0.0019 kWh/m²
        Dim raff = mCalcolo.DatiC.IEPcalc.fRaffrescamento
        Assert.Equal({188.0, 0.0019}, {raff.Qren, raff.Epren})
    End Sub

    <Fact>
    Public Sub Illuminazione_LocaleDeiServiziSenzaDatiSaltatoGliAltriSommati()
        mCalcolo.DatiC = New cDatiCalc
        Dim illum = "<Illuminazione><Potenza_Installata>200</Potenza_Installata><Fattore_Illuminamento_Costante_FC><FC>1</FC></Fattore_Illuminamento_Costante_FC>" &
            "<Tempi_Operativita><Tempi_Operativita_Diurna>2000</Tempi_Operativita_Diurna><Tempi_Operativita_Notturna>0</Tempi_Operativita_Notturna></Tempi_Operativita>" &
            "<Fattore_Dipendenza_Occupazione_FO><FO>1</FO></Fattore_Dipendenza_Occupazione_FO>" &
            "<Fattore_Utilizzo_FD><Origine_Dei_Dati><Codice>2</Codice></Origine_Dei_Dati><FD>1</FD></Fattore_Utilizzo_FD></Illuminazione>"
        ' building 1000 holds the service rooms; the first has no lighting data, the second no area (so no parasitic energy)
        Dim edifici = Nodo("<Edifici><Edificio guid=""1""><Zone/></Edificio><Edificio guid=""1000""><Zone><Zona><Ambienti>" &
            "<Ambiente><Illuminazione/></Ambiente><Ambiente><Dati_Generali><Area>0</Area></Dati_Generali>" & illum & "</Ambiente>" &
            "</Ambienti></Zona></Zone></Edificio></Edifici>")

        Assert.True(mIlluminazione.mainCalcoloFabbisognoIlluminazione(edifici.GetChild(0)))

        ' UNI EN 15193: W = Pn·Fc·(tD·Fo·FD + tN·Fo) = 200·2000 = 400000 Wh a year; January 31/365 of it
        Assert.Equal(33973.0, mCalcolo.DatiC.IIll.Qill(0))
    End Sub

    <Fact>
    Public Sub Ventilazione_NotturnaMeccanicaInRaffrescamento()
        Dim zona = Nodo("<Zona><Ventilazione><Tipo_Ventilazione><Codice>2</Codice></Tipo_Ventilazione>" &
            "<Origine_Tasso_Ricambio><Codice>2</Codice></Origine_Tasso_Ricambio><Tasso_Ricambio_Aria>0.5</Tasso_Ricambio_Aria>" &
            "<Ventilazione_Meccanica><Ventilazione_Notturna><Stato>True</Stato><Tasso_Ricambio_Aria>2</Tasso_Ricambio_Aria></Ventilazione_Notturna>" &
            "</Ventilazione_Meccanica></Ventilazione></Zona>")
        Dim ambiente = Nodo("<Ambiente><Dati_Generali><Volume>300</Volume></Dati_Generali></Ambiente>")
        Dim HveH, HveC, vmcH, vmcC, natH, natC, supH, supC As Double
        Assert.True(mVentilazione.wVentilazione(zona, ambiente, HveH, HveC, vmcH, vmcC, natH, natC, supH, supC, 24))
        ' UNI/TS 11300-1: Hve = ρa·ca·qve = 1200 J/(m³K)·(0.5·300 m³/h)/3600 = 50 W/K; in summer 2/3 of the hours at
        ' that flow and 1/3 with the night flow 2·300 m³/h raised by 1.5: 1200·(150·0.67 + 1.5·600·0.33)/3600 = 132.5 W/K
        Assert.Equal({50.0, 132.5}, {HveH, HveC})
    End Sub

    <Fact>
    Public Sub Trasporto_ScalaMobileDiTerzaCategoria_PotenzaAVuotoPerAltezza()
        ' escalator at 0.5 m/s, third category: no-load power 3.3 / 4.4 / 5.4 at heights 30 / 45 / 60, linear in between
        Assert.Equal(4.9, mTrasporto.CalcoloWcsc(52.5F, 3), 4)
    End Sub

    <Fact>
    Public Sub EnergiaPrimaria_TotaliPerCombustibileConVettoreAltro()
        ' the "*99*" carrier (one not found in the table) stays an entry of its own, in every service
        Dim c = Function(id As String, q As Double) New consumo With {.combustibileId192 = id, .CombustibileUM = "kWh", .CombustibileConsumo = q, .ApeConvenzionale = q}
        Dim ep As New EnergiaPrimaria
        ep.ConsumoH.Add("h", c("1", 100)) : ep.ConsumoW.Add("w", c("1", 40)) : ep.ConsumoC.Add("c", c("*99*", 30))
        Dim tot = mEnergiaPrimaria.TotaliCombustibile(0, 0, ep).Values
        Assert.Equal({"*99*:30", "1:140"}, tot.Select(Function(x) x.combustibileId192 & ":" & x.CombustibileConsumo).OrderBy(Function(x) x))
        Dim h As New EPGlobale, w As New EPGlobale, cc As New EPGlobale
        h.Consumo.Add("h", c("1", 100)) : cc.Consumo.Add("c", c("*99*", 30))
        Assert.Equal(2, mEnergiaPrimaria.TotaliCombustibileEpgl(0, 0, h, cc, w).Count)
    End Sub

    <Fact>
    Public Sub EnergiaElettrica_CogenerazioneDiZonaDaFebbraio()
        mCalcolo.DatiC = New cDatiCalc
        Dim z As New Fzone With {.Guid = "z1"}
        mCalcolo.DatiC.ZoneT.Add("z1", z)
        For m = 0 To 11
            z.Fill.Qill(m) = 1000
            If m > 0 Then z.Enel.Qelcg(m) = 400
        Next
        Assert.True(mEnergiaPrimaria.cFabbisognoEnergiaElettrica(Nothing, False, False))
        ' no output in January, 400 Wh a month from February: the lighting need takes it, 600 Wh are left to the grid
        Assert.Equal({0.0, 400.0}, {z.Enel.CG.acQLElAux(0), z.Enel.CG.acQLElAux(1)})
        Assert.Equal(600.0, z.Enel.QLElAux(1))
    End Sub

    <Fact>
    Public Sub ZonaNonClimatizzata_ChiusuraOscuranteSoloSullaPrimaFinestra()
        Dim finestra = Function(chiusura As String) "<Elemento><Ambiente_confinante><Acronimo>D</Acronimo></Ambiente_confinante>" &
            "<Tipo_Di_Componente><Acronimo>TR</Acronimo></Tipo_Di_Componente><Trasmittanza_Termica>2</Trasmittanza_Termica>" & chiusura &
            "<Riscaldamento>True</Riscaldamento><Raffrescamento>False</Raffrescamento><Valore><Riscaldamento>1</Riscaldamento></Valore>" &
            "<Superficie_Vetro_Totale><Riscaldamento>0.8</Riscaldamento></Superficie_Vetro_Totale></Elemento>"
        Dim ambiente = Nodo("<Ambiente><Elementi><Esterno>" & finestra("<Chiusure_Oscuranti><Stato>True</Stato>" &
            "<Resistenza_Termica_Addizionale>0.25</Resistenza_Termica_Addizionale></Chiusure_Oscuranti>") & finestra("") & "</Esterno></Elementi></Ambiente>")
        Dim a As Object() = {ambiente, 0.0, 0.0, 0.0F, 0.0F, 0.0F, 0.0F, 0.0, 0.0, Nothing}
        Assert.True(CBool(Privata("mCalcolo", "wTrasmissione", a)))
        ' UNI/TS 11300-1: closed shutters U = 0.6·1/(1/2 + 0.25) + 0.4·2 = 1.6 W/(m²K); the second window has none: U 2
        Assert.Equal(3.6, CDbl(a(1)), 6)
    End Sub

    <Fact>
    Public Sub TrasmittanzaMedia_ParetiConPonteTermicoInDueZone()
        mFunctionXml.xmlTabelle_DM_RequisitiMinimi.LoadXmlFile(TabelleDir() & "DM_Requisiti_minimi.xml")
        Dim el = Function(guid As String, livello As Integer, tipo As String, u As String, a As Integer) "<Elemento guid=""" & guid & """><Livello>" & livello & "</Livello>" &
            "<Tipo_Di_Componente><Descrizione>" & tipo & "</Descrizione></Tipo_Di_Componente><Riscaldamento>True</Riscaldamento>" &
            "<Trasmittanza_Termica>" & u & "</Trasmittanza_Termica><Valore><Riscaldamento>" & a & "</Riscaldamento></Valore></Elemento>"
        Dim zona = Function(id As String, elementi As String) "<Zona guid=""" & id & """><Ambienti><Ambiente guid=""a" & id & """><Elementi><Esterno>" & elementi & "</Esterno></Elementi></Ambiente></Ambienti></Zona>"
        mCalcolo.pXmlProgetto = Nodo("<Progetto><Edifici><Edificio><Zone>" & zona("z1", el("w1", 0, "Parete", "0.3", 10) & el("p1", 1, "Ponte termico", "0.1", 5)) &
            zona("z2", el("w2", 0, "Parete", "0.2", 5)) & "</Zone></Edificio></Edifici></Progetto>")
        mCreaXMLRes.xmlOUT = Nodo("<Output><Calcolo_11300><Edifici><Edificio/></Edifici></Calcolo_11300></Output>")

        mCalcolo.cTramittanzeMedie(Nothing, New Chilkat.Xml)

        ' each wall with what follows it, in its own zone: (0.3·10 + 0.1·5)/10 = 0.35 and 0.2
        Dim zone = mCreaXMLRes.xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|Trasmittanza_Media")
        Dim gruppi = Function(i As Integer) Enumerable.Range(0, zone.GetChild(i).NumChildren).Select(Function(j) zone.GetChild(i).GetChild(j)).
            Select(Function(x) x.GetAttrValue("guid") & ":" & x.GetAttrValue("Ambiente") & ":" & x.GetChildContent("Trasmittanza_Media"))
        Assert.Equal({"w1:az1:0.35"}, gruppi(0))
        Assert.Equal({"w2:az2:0.2"}, gruppi(1))
    End Sub

    Private Shared Function Verifiche(intervento As Integer, sv As Double, ht As Double, destinazione As Integer) As Chilkat.Xml
        mFunctionXml.xmlProgetto = Nodo("<Progetto><Dati_Generali><Ambito_Intervento><Codice>" & intervento & "</Codice></Ambito_Intervento></Dati_Generali></Progetto>")
        Dim ris = Nodo("<Output><Scambi_Termici><Zone><Zona guid=""z1"" ApeConvenzionale=""False""><Apporti_Solari>" &
            "<Elemento><Asol>7</Asol></Elemento><Elemento><Asol>5</Asol></Elemento></Apporti_Solari>" &
            "<Riscaldamento><Ht>" & ht & "</Ht><Superficie>400</Superficie></Riscaldamento></Zona></Zone></Scambi_Termici>" &
            "<EP><Zona_Climatica>E</Zona_Climatica><Edificio><Riscaldamento><Rapporto_SV>" & sv.ToString(Globalization.CultureInfo.InvariantCulture) & "</Rapporto_SV></Riscaldamento>" &
            "<Destinazione_Uso><Codice>" & destinazione & "</Codice></Destinazione_Uso><Raffrescamento><Suc>400</Suc></Raffrescamento></Edificio></EP>" &
            "<Dati_Dimensionali><Superficie_Disperdente><Impianto/></Superficie_Disperdente><Superficie_Utile><Impianto><Suh>400</Suh></Impianto></Superficie_Utile></Dati_Dimensionali></Output>")
        Dim out As New Chilkat.Xml
        out.Tag = "Edificio"
        mDML90.CalcoloAltriParametriPerVerifiche(ris, out, False, "Edificio", "", Nodo("<Progetto><Edifici><Edificio><Zone/></Edificio></Edifici></Progetto>"))
        Return out.FindChild("Altre_Verifiche")
    End Function

    Private Shared Function Esito(v As Chilkat.Xml, verifica As String) As String()
        Dim x = v.FindChild(verifica)
        Dim n = Function(t As String) mGlobalFunctions.LoadNum(x.GetChildContent(t)).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
        Return {n("Valore"), n("Limite"), x.GetChildContent("Verifica")}
    End Function

    <Fact>
    Public Sub Generazione_BiomassaServiziCombinatiConRendimentoDato()
        mCalcolo.DatiC = New cDatiCalc
        Dim gen = Nodo("<Sottosistema guid=""b1""><Utilizzo><Codice>3</Codice></Utilizzo><Dati_Generali><Fluido_Termovettore>Acqua</Fluido_Termovettore></Dati_Generali>" &
            "<Generatore><Potenza_Termica_Utile>100</Potenza_Termica_Utile><Potenza_utile_Intermedia>50</Potenza_utile_Intermedia><Quota_Energia_Utile>0</Quota_Energia_Utile></Generatore>" &
            "<Rendimento><Riscaldamento>0.8</Riscaldamento><Acqua_Calda_Sanitaria>0.7</Acqua_Calda_Sanitaria></Rendimento><Circuito_Generazione></Circuito_Generazione></Sottosistema>")
        Dim QH(11), QW(11), auxH(11), auxW(11) As Double
        QH(0) = 600000 : QW(0) = 200000

        mGeneratori.gPrecalcolatoBiomassa(gen, QH, QW, auxH, auxW, "Impianto", True, "")

        ' heating and hot water together with the given efficiency 0.8: Qgn,in = 800000/0.8 = 1000000 Wh, split 3:1
        Assert.Equal({750000.0, 250000.0}, {mCalcolo.DatiC.IRisc.gt.Gen("b1").Qgnin(0), mCalcolo.DatiC.IACS.gt.Gen("b1").Qgnin(0)})
    End Sub

    <Fact>
    Public Sub Cogenerazione_SenzaMinimoTecnicoDichiarato_MinimoDalCaricoDellUltimoPuntoDellaCurva()
        mCalcolo.DatiC = New cDatiCalc
        ' normalised curves of engine type 1 (10 kW electric, ηel 0.3, ηth 0.6): the last point is at 10 % load,
        ' 1 kW electric with 8329.31 W thermal; a storage of 200 l from 20 to 60 °C holds more than the daily need (α >= 1)
        Dim gen = Cogeneratore(200)
        Dim QH(11), QW(11), auxH(11), auxW(11), qel(11) As Double
        QW(0) = 744000   ' January: 1 kW on average, 5 % of the nominal 20 kW, below the minimum

        Privata("mGeneratori", "gCogenerazione", gen, QH, QW, auxH, auxW, qel, "Impianto", "")

        ' below the minimum the demand is met with the ratios of the minimum point: 744000·1000/8329.31 = 89323 Wh electric
        Dim g = mCalcolo.DatiC.IACS.gt.Gen("c1")
        Assert.Equal({744000.0, 89323.0}, {g.Q1gnout(0), g.GenCogn.QCGelout(0)})
    End Sub

    ''' <summary>A 20 kW thermal, 10 kW electric cogeneration unit for hot water, on engine type 1's normalised curves.</summary>
    Private Shared Function Cogeneratore(volumeAccumulo As Integer) As Chilkat.Xml
        Return Nodo("<Sottosistema guid=""c1""><Utilizzo><Codice>1</Codice></Utilizzo><Potenza_Termica_Nominale>20</Potenza_Termica_Nominale>" &
            "<Potenza_Elettrica_Nominale>10</Potenza_Elettrica_Nominale><Rendimento_Termico_Nominale>0.6</Rendimento_Termico_Nominale><Rendimento_Elettrico_Nominale>0.3</Rendimento_Elettrico_Nominale>" &
            "<Accumulo>Presente</Accumulo><Volume_Accumulo>" & volumeAccumulo & "</Volume_Accumulo><Temperatura_Acqua_Uscita>60</Temperatura_Acqua_Uscita><Temperatura_Acqua_Ingresso>20</Temperatura_Acqua_Ingresso>" &
            "<Metodo_Di_Calcolo><Codice>2</Codice></Metodo_Di_Calcolo><Profilo_Di_Carico_Mensile><Curve_Prestazionali_Normalizzate>True</Curve_Prestazionali_Normalizzate></Profilo_Di_Carico_Mensile>" &
            "<Tipologia_Motore_Primo><Codice>1</Codice></Tipologia_Motore_Primo><Circuito_Generazione/></Sottosistema>")
    End Function

    <Fact>
    Public Sub Cogenerazione_ConAccumuloTraMinimoENominale_ErogaIlFabbisogno()
        mCalcolo.DatiC = New cDatiCalc
        ' the same unit as above with 2000 l of storage (α >= 1)
        Dim gen = Cogeneratore(2000)
        Dim QH(11), QW(11), auxH(11), auxW(11), qel(11) As Double
        QW(0) = 7440000   ' January: 10 kW on average, half the nominal 20 kW

        Privata("mGeneratori", "gCogenerazione", gen, QH, QW, auxH, auxW, qel, "Impianto", "")

        ' the unit modulates at 10 kW thermal, between the 10 % (8329.31 W) and 20 % (12332.14 W) points:
        ' load 0.14174, 1417 W electric, so the demand is met with 7440000·1417/10000 = 1054248 Wh electric
        Dim g = mCalcolo.DatiC.IACS.gt.Gen("c1")
        Assert.Equal({7440000.0, 1054248.0}, {g.Q1gnout(0), g.GenCogn.QCGelout(0)})
    End Sub

    <Fact>
    Public Sub PompaDiCalore_SorgenteATemperaturaMensile_BinAllaTemperaturaDelMese()
        StagioneE()
        ' ground (code 4) at 10 °C in January
        Dim gen = Nodo("<Sottosistema><Riscaldamento><Temperatura_Disattivazione_Riscaldamento>16</Temperatura_Disattivazione_Riscaldamento>" &
            "<Temperatura_Disattivazione_ACS>16</Temperatura_Disattivazione_ACS><Temperatura_Media_Mensile gen=""10""/></Riscaldamento></Sottosistema>")
        Dim ris = Function()
                      Dim r As ValueType = New mDatiCalcolo.RisultatiGeneratori
                      For Each f In r.GetType().GetFields()
                          If f.FieldType.IsArray Then f.SetValue(r, Array.CreateInstance(f.FieldType.GetElementType(), 12))
                      Next
                      Return r
                  End Function
        Dim acs As New GenPdc, risc As New GenPdc, Q(11) As Double, P(11) As Single
        Dim temp As New mDatiCalcolo.TpTemperatureAcqua With {.TempMandataPint = New Single(11) {}}

        ' bivalence code 0 leaves every bin out, so only the monthly bins are built
        Privata("mGeneratori", "CalcoloAcs", gen, Q, 4, temp, -20.0, -20.0, 0, 60.0, 0.0, P, P, ris(), True, acs)
        Privata("mGeneratori", "CalcoloRiscaldamento", gen, Q, 4, temp, -20.0, -20.0, 0, 60.0, 0.0, P, P, ris(), True, risc, acs)

        ' the one January bin of hot water and heating is at the source temperature
        Assert.Equal({"10", "10"}, {acs.BinPdc(0).t, risc.BinPdc(0).t})
    End Sub

End Class
