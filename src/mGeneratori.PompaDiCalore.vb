' Computes the monthly results of a heat pump generator described by an XML node and records them
' for heating, for domestic hot water or for both. gPompaDiCalore reads the energy carrier factors
' and operating limits from the node, works out monthly hours and delivery temperatures, and
' passes them with two result sets to CalcoloAcs and/or CalcoloRiscaldamento according to the use
' code. The filled results are copied into two Sottosistema objects, one for heating and one for
' hot water. These are added to the zone or building collections in DatiC under the generator
' guid. The caller's demand and auxiliary arrays are updated in place, so a later call on the same
' arrays starts from the demand this one left uncovered.
Option Compare Text

Imports Chilkat

Partial Module mGeneratori

    ''' <summary>
    ''' QgnOutH and QgnOutW hold monthly heating and hot water demand, indexed 0 to 11, and are
    ''' reduced in place by what this generator covers. QAUxH and QAUxW accumulate auxiliary energy.
    ''' When poggetto is "Zona" the results go to the zone identified by Sguid; any other value
    ''' sends them to the building-level collections.
    ''' </summary>
    Private Sub gPompaDiCalore(ByRef xmlG As Chilkat.Xml, QgnOutH() As Double, QgnOutW() As Double, QAUxH() As Double, QAUxW() As Double, _
                                   poggetto As String, Sguid As String)

        Dim iSorgenteFredda As Integer

        ' Energia di primo intervento Elettrica, e potenza elettrica di targa della macchina    
        Dim QprenEL(11), PotEL(11) As Double

        Dim gtXML As Chilkat.Xml = New Chilkat.Xml
        Dim tmpXML As Chilkat.Xml = New Chilkat.Xml

        Dim ene_bio As New Dictionary(Of Integer, Double)

        Dim ene_terr As New Dictionary(Of Integer, Double)

        Dim RisH As New mDatiCalcolo.RisultatiGeneratori
        Dim RisW As New mDatiCalcolo.RisultatiGeneratori
        Dim TemperaturaPozzoCaldoH As Double


        ' Estrazione da file XML
        Dim Pw(11) As Single
        Dim ore(11) As Double
        Dim tausa(11) As Double

        Dim Ph(11) As Single

        ' Tipo di utilizzo e numero periodo
        Dim useNum, sc As Integer

        Dim QrenPDC(11) As Double

        Dim QPintTot(11) As Double

        Dim iTemp As mDatiCalcolo.TpTemperatureAcqua

        Dim CdP(11) As Double

        Dim fptot As Single
        Dim fpnren As Single
        Dim CO2 As Single
        Dim Pci As Single
        Dim id192 As String ' Tipo combustibile
        Dim fp As Single

        Dim SPF As Double
        Dim TlimSorF As Double
        Dim TempBiv As Double
        Dim QauxTot As Double
        Dim bivalente As Integer
        Dim TempPozC As Double
        Dim errTemp As Boolean

        Dim Qgnin(11) As Single
        Dim Energiasa() As Double = Nothing

        Dim pdc As Boolean = False



        errTemp = False

        Dim guid As String


        ' Assegnazione valori necessari per l'equazione orginale

        If xmlG.GetAttrValue("guid") Is Nothing Then
            ' A node without a guid gets a new one written back into the XML, so later reads of
            ' the same node reuse it. The guid is also the key used for registration at the end.
            guid = common.getGUID
            xmlG.AddAttribute("guid", guid)
        Else
            guid = xmlG.GetAttrValue("guid")
        End If


        Dim SottoSys As Sottosistema

        SottoSys = New Sottosistema
        Dim SottoSys2 As Sottosistema

        SottoSys2 = New Sottosistema
        Dim desc As String


        ' Falls back to a generic description when the node has none; both subsystems share the
        ' same description.
        If mFunctionXml.XMLValueFromPath(xmlG, "Descrizione") IsNot Nothing Then
            desc = mFunctionXml.XMLValueFromPath(xmlG, "Descrizione")
        Else
            desc = "Generatore di calore"
        End If

        ' ------------------------------

        SottoSys.Descrizione = desc
        SottoSys2.Descrizione = desc

        ' Both subsystems receive identical type, use and carrier data; they differ only in which
        ' result set is copied into them later.
        SottoSys.TipoCod = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Codice"))
        SottoSys.TipoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Descrizione")

        SottoSys.UtilizzoCod = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        SottoSys.UtilizzoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Descrizione")

        SottoSys.SpecificaTecnica = mFunctionXml.XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        SottoSys2.TipoCod = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Codice"))
        SottoSys2.TipoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Tipo|Descrizione")

        SottoSys2.UtilizzoCod = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        SottoSys2.UtilizzoDesc = mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Descrizione")

        SottoSys2.SpecificaTecnica = mFunctionXml.XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        tmpXML = mFunctionXml.XMLPointerToPath(xmlG, "Vettore_Energetico")
        If tmpXML IsNot Nothing Then

            SottoSys.Vett.TipoCombCod = mFunctionXml.XMLValueFromPath(tmpXML, "Tipo_Combustibile|Codice")
            SottoSys.Vett.TipoCombDescr = mFunctionXml.XMLValueFromPath(tmpXML, "Tipo_Combustibile|Descrizione")
            SottoSys.Vett.TipoCombId192 = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Tipo_Combustibile|id192"))
            SottoSys.Vett.fpnren = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Fattore_Conversione_Energia_Primaria"))
            SottoSys.Vett.fpren = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Fattore_Conversione_Energia_Primaria_Rinnovabile"))
            SottoSys.Vett.fCo2 = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Fattore_Emissione_CO2_Eq"))
            SottoSys.Vett.Umisura = mFunctionXml.XMLValueFromPath(tmpXML, "Unita_Misura")
            ' The lower heating value is scaled by 1000 here, and monthly fuel consumption is
            ' later computed by dividing input energy by this scaled value.
            SottoSys.Vett.PCI = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Potere_Calorifico_Inferiore")) * 1000

            SottoSys2.Vett.TipoCombCod = mFunctionXml.XMLValueFromPath(tmpXML, "Tipo_Combustibile|Codice")
            SottoSys2.Vett.TipoCombDescr = mFunctionXml.XMLValueFromPath(tmpXML, "Tipo_Combustibile|Descrizione")
            SottoSys2.Vett.TipoCombId192 = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Tipo_Combustibile|id192"))
            SottoSys2.Vett.fpnren = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Fattore_Conversione_Energia_Primaria"))
            SottoSys2.Vett.fpren = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Fattore_Conversione_Energia_Primaria_Rinnovabile"))
            SottoSys2.Vett.fCo2 = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Fattore_Emissione_CO2_Eq"))
            SottoSys2.Vett.Umisura = mFunctionXml.XMLValueFromPath(tmpXML, "Unita_Misura")
            SottoSys2.Vett.PCI = LoadNum(mFunctionXml.XMLValueFromPath(tmpXML, "Potere_Calorifico_Inferiore")) * 1000

        End If


        fpnren = SottoSys.Vett.fpnren
        fp = SottoSys.Vett.fpren

        CO2 = SottoSys.Vett.fCo2
        Pci = SottoSys.Vett.PCI
        id192 = SottoSys.Vett.TipoCombId192

        fptot = fpnren + fp
        ' SPF defaults to 1.15. Only an energy carrier whose id192 is "0", marked electric in the
        ' code, takes the SPF from the project's general data instead.
        SPF = 1.15
        If id192 = "0" Then '(elettrico)
            SPF = mFunctionXml.XMLValueFromPath(mFunctionXml.xmlProgetto, "Dati_Generali|Rendimento_Trasformazione_SPF")
        End If

        TlimSorF = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Dati_Generali|Temperatura_Limite_Sorgente_Fredda"))

        TempBiv = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Dati_Generali|Temperatura_Bivalente"))

        bivalente = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Dati_Generali|Funzionamento_Bivalente|Codice"))
        ' A bivalent operation code of 0 is turned into 1 before it reaches the calculation
        ' routines.
        If bivalente = 0 Then
            bivalente = 1
        End If

        TempPozC = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Dati_Generali|Temperatura_Limite_Pozzo_Caldo"))

        ' Both result sets carry the same conversion and emission factors; fpaux is module-level
        ' state, not read from this node.
        RisH.fpaux = fpaux
        RisH.fpnren = fpnren
        RisH.fpren = fp
        RisH.SPF = SPF
        RisH.id192 = id192
        RisH.kemdel = CO2

        RisW.fpaux = fpaux
        RisW.fpnren = fpnren
        RisW.fpren = fp
        RisW.SPF = SPF
        RisW.id192 = id192
        RisW.kemdel = CO2


        ' ----------------------------

        useNum = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Utilizzo|Codice"))

        ' Fills Ph and Pw from the heating and hot water demand. It must run before
        ' CalcoloAcs and CalcoloRiscaldamento, which receive them.
        mRiscaldamentoAcs.wRapportoFabbisogno(QgnOutH, QgnOutW, Ph, Pw, useNum)

        ' ----------------------------

        iSorgenteFredda = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Dati_Generali|Sorgente_Fredda|Codice"))


        sc = 0

        ' Monthly hours are GGMese times 24, so a month value of 31 gives 744 hours; ore feeds the
        ' water temperature routine below.
        Do While sc <= 11
            ore(sc) = mFunctionCalc1.GGMese(sc) * 24
            sc = sc + 1
        Loop


        ' Assegnazione Temperature di mandata e ritorno
        iTemp.TempMandataPint = Nothing
        iTemp.TempRitornoPint = Nothing
        iTemp.TempMandataPint = New Single(11) {}
        iTemp.TempRitornoPint = New Single(11) {}

        ' Hot sink code 1 uses one fixed air temperature as the supply temperature for every month
        ' and leaves the return temperatures at zero. Any other code derives supply and return
        ' water temperatures from the XML and the monthly heating demand.
        If LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Riscaldamento|Pozzo_Caldo|Codice")) = 1 Then

            TemperaturaPozzoCaldoH = LoadNum(mFunctionXml.XMLValueFromPath(xmlG, "Riscaldamento|Temperatura_Aria"))


            sc = 0
            Do While sc <= 11
                iTemp.TempMandataPint(sc) = TemperaturaPozzoCaldoH
                sc = sc + 1
            Loop


        Else

            mRiscaldamentoAcs.wTemperatureAcquaRiscaldamento(iTemp, mFunctionXml.XMLPointerToPath(xmlG, "Riscaldamento|Temperature_Acqua"), QgnOutH, ore)
        End If


        ' ---------------------------------------

        Dim QpintH(11) As Double
        Dim QpintW(11) As Double


        ' --------------------------------------

        ' Identificazione generatore

        RisH.Qpdel = Nothing
        RisH.Qdel = Nothing
        RisH.Qpren = Nothing
        RisH.Qptot = Nothing
        RisH.COP = Nothing
        RisH.Qpren_PDC = Nothing
        RisH.Q1gnOut = Nothing
        RisH.Qgnin = Nothing
        RisH.Qgninrh = Nothing

        RisH.Qdel = Nothing
        RisH.TempoAttivazione = Nothing
        RisH.CO2Del = Nothing
        RisH.QgnAux = Nothing
        RisH.QgnAuxEl = Nothing
        RisH.QEl = Nothing
        RisH.QpdelEl = Nothing
        RisH.QprenEL = Nothing

        RisW.Qpdel = Nothing
        RisW.Qdel = Nothing
        RisW.Qpren = Nothing
        RisW.Qptot = Nothing
        RisW.COP = Nothing
        RisW.Qpren_PDC = Nothing
        RisW.Q1gnOut = Nothing
        RisW.Qgnin = Nothing
        RisW.Qgninrh = Nothing

        RisW.Qdel = Nothing
        RisW.TempoAttivazione = Nothing
        RisW.CO2Del = Nothing
        RisW.QgnAux = Nothing
        RisW.QgnAuxEl = Nothing
        RisW.QEl = Nothing
        RisW.QpdelEl = Nothing
        RisW.QprenEL = Nothing

        ' Every result array is recreated with 12 zeroed months. The calculation routines write
        ' into them by month, and the code after the Select reads both RisH and RisW whatever the
        ' use code. Both sets must therefore exist even when only one is computed.
        RisH.Q1gnOut = New Double(11) {}
        RisW.Q1gnOut = New Double(11) {}

        RisH.QEl = New Double(11) {}
        RisW.QEl = New Double(11) {}

        RisH.QpdelEl = New Double(11) {}
        RisW.QpdelEl = New Double(11) {}

        RisH.QprenEL = New Double(11) {}
        RisW.QprenEL = New Double(11) {}

        RisW.Qpren = New Double(11) {}

        RisH.TempoAttivazione = New Single(11) {}
        RisW.TempoAttivazione = New Single(11) {}

        RisH.CO2Del = New Double(11) {}
        RisW.CO2Del = New Double(11) {}

        RisH.QgnAux = New Double(11) {}
        RisW.QgnAux = New Double(11) {}

        RisH.QgnAuxEl = New Double(11) {}
        RisW.QgnAuxEl = New Double(11) {}

        RisH.Qgnin = New Double(11) {}
        RisW.Qgnin = New Double(11) {}

        RisH.Qgninrh = New Double(11) {}
        RisW.Qgninrh = New Double(11) {}

        RisH.Qdel = New Double(11) {}
        RisW.Qdel = New Double(11) {}

        RisH.Qpdel = New Double(11) {}
        RisH.Qpren = New Double(11) {}
        RisH.Qptot = New Double(11) {}
        RisH.COP = New Double(11) {}

        RisW.Qpdel = New Double(11) {}
        RisW.Qpren = New Double(11) {}
        RisW.Qptot = New Double(11) {}
        RisW.COP = New Double(11) {}
        RisW.Qpren_PDC = New Double(11) {}


        RisH.Qpren_PDC = New Double(11) {}


        ' Use code 1 computes hot water only, 2 heating only, and 3 both, with hot water first.
        ' pdc is True for codes 1 and 3 and stays False for code 2. Any other code computes
        ' nothing, so all results stay zero and nothing is registered.
        Select Case useNum

            Case 1

                pdc = True

                CalcoloAcs(xmlG, QgnOutW, iSorgenteFredda, iTemp, TlimSorF, TempBiv, bivalente, TempPozC, SPF, Ph, Pw, RisW, pdc, SottoSys2.GenPdc)

            Case 2

                CalcoloRiscaldamento(xmlG, QgnOutH, iSorgenteFredda, iTemp, TlimSorF, TempBiv, bivalente, TempPozC, SPF, Ph, Pw, RisH, pdc, _
                                     SottoSys.GenPdc, SottoSys2.GenPdc)

            Case 3

                pdc = True

                CalcoloAcs(xmlG, QgnOutW, iSorgenteFredda, iTemp, TlimSorF, TempBiv, bivalente, TempPozC, SPF, Ph, Pw, RisW, pdc, SottoSys2.GenPdc)


                CalcoloRiscaldamento(xmlG, QgnOutH, iSorgenteFredda, iTemp, TlimSorF, TempBiv, bivalente, TempPozC, SPF, Ph, Pw, RisH, pdc, _
                                     SottoSys.GenPdc, SottoSys2.GenPdc)


        End Select

        ' --------------------------------------------


        RisH.CO2Aux = Nothing
        RisW.CO2Aux = Nothing
        RisH.CO2Aux = New Double(11) {}
        RisW.CO2Aux = New Double(11) {}

        sc = 0

        Do While sc <= 11

            ' Auxiliary CO2 for a month is kemaux times auxiliary energy divided by 1000, rounded
            ' to five decimals. For example, 2500 with kemaux 0.5 gives 1.25. Months with no
            ' auxiliary energy keep 0.
            QauxTot = RisH.QgnAux(sc) + RisH.QgnAuxEl(sc)

            If QauxTot > 0 Then

                RisH.CO2Aux(sc) = System.Math.Round(mGeneratori.kemaux * (QauxTot / 1000), 5)

            End If

            QauxTot = RisW.QgnAux(sc) + RisW.QgnAuxEl(sc)

            If QauxTot > 0 Then

                RisW.CO2Aux(sc) = System.Math.Round(mGeneratori.kemaux * (QauxTot / 1000), 5)

            End If

            ' Output demand and covered demand are copied into both subsystems for every month,
            ' regardless of the use code.
            SottoSys.Qgnout(sc) = QgnOutH(sc)
            SottoSys.Q1gnout(sc) = RisH.Q1gnOut(sc)

            SottoSys2.Qgnout(sc) = QgnOutW(sc)
            SottoSys2.Q1gnout(sc) = RisW.Q1gnOut(sc)


            sc = sc + 1

        Loop

        If useNum = 2 Or useNum = 3 Then

            ' These assignments share the RisH arrays rather than copying their contents, so
            ' SottoSys refers to the same monthly arrays. Qdel is set from Qgnin, the generator
            ' input energy.
            SottoSys.Ton = RisH.TempoAttivazione

            SottoSys.Qgnin = RisH.Qgnin

            SottoSys.Qgninrh = RisH.Qgninrh

            SottoSys.Qdel = RisH.Qgnin

            SottoSys.GenPdc.COP = RisH.COP

            SottoSys.fpnren = fpnren
            SottoSys.fpren = fp
            SottoSys.fptot = fptot

            SottoSys.QPdel = RisH.Qpdel
            SottoSys.QPren = RisH.Qpren
            SottoSys.GenPdc.QpEres = RisH.Qpren_PDC
            SottoSys.QPtot = RisH.Qptot
            SottoSys.Qel = RisH.QEl
            SottoSys.QPdel_EL = RisH.QpdelEl
            SottoSys.QPren_EL = RisH.QprenEL

            SottoSys.GenPdc.SPF = RisH.SPF

            SottoSys.CO2emdel = RisH.CO2Del
            SottoSys.kemdel = CO2

            SottoSys.Qaux = RisH.QgnAux

            sc = 0
            Do While sc <= 11
                ' The caller's auxiliary totals grow by both auxiliary components. Because the
                ' array is shared with the caller, the sum persists after return.
                QAUxH(sc) = QAUxH(sc) + RisH.QgnAux(sc) + RisH.QgnAuxEl(sc)
                sc = sc + 1
            Loop

            SottoSys.QgnAuxEl = RisH.QgnAuxEl
            SottoSys.fpaux = fpaux
            SottoSys.CO2emaux = RisH.CO2Aux
            SottoSys.kemaux = kemaux

            Energiasa = Nothing
            Energiasa = New Double(11) {}

            sc = 0
            Do While sc <= 11
                ' Fuel consumption is input energy divided by the scaled PCI, rounded to three
                ' decimals. For example, 5000 with a declared PCI of 10 (10000 after scaling)
                ' gives 0.5. A PCI of 0 yields Infinity or NaN rather than an exception, since
                ' this is floating-point division.
                Energiasa(sc) = System.Math.Round(RisH.Qgnin(sc) / Pci, 3)
                sc = sc + 1
            Loop

            SottoSys.Combustibile_id192 = id192
            SottoSys.Combustibile_Descrizione = SottoSys.Vett.TipoCombDescr
            SottoSys.Combustibile_Unita_Misura = SottoSys.Vett.Umisura
            SottoSys.Combustibile_Consumo = Energiasa

            sc = 0
            Do While sc <= 11
                ' No energy from the grid is counted for this generator in any month.
                SottoSys.Energia_da_rete(sc) = 0
                sc = sc + 1
            Loop

        End If


        If useNum = 1 Or useNum = 3 Then

            sc = 0
            Do While sc <= 11
                ' Unlike the heating branch, most monthly values here are copied element by
                ' element into the arrays SottoSys2 already holds.
                SottoSys2.Ton(sc) = RisW.TempoAttivazione(sc)

                SottoSys2.Qgnin(sc) = RisW.Qgnin(sc)

                SottoSys2.Qgninrh(sc) = RisW.Qgninrh(sc)

                SottoSys2.Qdel(sc) = RisW.Qgnin(sc)

                SottoSys2.GenPdc.COP(sc) = RisW.COP(sc)

                SottoSys2.QPdel(sc) = RisW.Qpdel(sc)
                SottoSys2.QPren(sc) = RisW.Qpren(sc)
                SottoSys2.GenPdc.QpEres(sc) = RisW.Qpren_PDC(sc)
                SottoSys2.QPtot(sc) = RisW.Qptot(sc)

                SottoSys2.Qel(sc) = RisW.QEl(sc)
                SottoSys2.QPdel_EL(sc) = RisW.QpdelEl(sc)
                SottoSys2.QPren_EL(sc) = RisW.QprenEL(sc)

                SottoSys2.CO2emdel = RisW.CO2Del

                SottoSys2.Qaux(sc) = RisW.QgnAux(sc)

                SottoSys2.QgnAuxEl = RisW.QgnAuxEl

                QAUxW(sc) = QAUxW(sc) + RisW.QgnAux(sc) + RisW.QgnAuxEl(sc)

                sc = sc + 1
            Loop

            SottoSys2.fpaux = fpaux
            SottoSys2.CO2emaux = RisW.CO2Aux
            SottoSys2.kemaux = kemaux
            SottoSys2.kemdel = CO2

            SottoSys2.GenPdc.SPF = RisW.SPF

            SottoSys2.fpnren = fpnren
            SottoSys2.fpren = fp
            SottoSys2.fptot = fptot

            Energiasa = Nothing
            Energiasa = New Double(11) {}

            sc = 0
            Do While sc <= 11
                ' Same consumption formula as for heating, applied to the hot water input energy.
                Energiasa(sc) = System.Math.Round(RisW.Qgnin(sc) / Pci, 3)
                sc = sc + 1
            Loop


            SottoSys2.Combustibile_id192 = id192
            SottoSys2.Combustibile_Descrizione = SottoSys2.Vett.TipoCombDescr
            SottoSys2.Combustibile_Unita_Misura = SottoSys2.Vett.Umisura
            SottoSys2.Combustibile_Consumo = Energiasa

            sc = 0
            Do While sc <= 11
                SottoSys2.Energia_da_rete(sc) = 0
                sc = sc + 1
            Loop

        End If


        If errTemp Then
            cNuovoMessaggio(1, "Riscaldamento/ACS, pompa di calore: scostamenti maggiori di 5K fra temperature di progetto e dati dichiarati. Alcuni risultati potrebbero essere inattendibili.")
        End If


        ' Calcolo energie ambientali non utilizzate
        sc = 0
        Do While sc <= 11
            ' Subtracting what this generator covered leaves each month's remaining demand in the
            ' caller's arrays. When nothing was computed, Q1gnOut is zero and the demand is
            ' unchanged.
            QgnOutH(sc) = QgnOutH(sc) - RisH.Q1gnOut(sc)
            QgnOutW(sc) = QgnOutW(sc) - RisW.Q1gnOut(sc)
            sc = sc + 1
        Loop


        Select Case useNum

            Case 1


                ' Option Compare Text makes this comparison case-insensitive. Zone results go
                ' under the zone keyed by Sguid and other results into the building-level
                ' collections, each keyed by the generator guid.
                If poggetto = "Zona" Then

                    DatiC.ZoneT(Sguid).FabbACS.gt.Gen.Add(guid, SottoSys2)

                Else

                    DatiC.IACS.gt.Gen.Add(guid, SottoSys2)

                End If

            Case 2

                If poggetto = "Zona" Then

                    DatiC.ZoneT(Sguid).FabbRisc.gt.Gen.Add(guid, SottoSys)

                Else

                    DatiC.IRisc.gt.Gen.Add(guid, SottoSys)

                End If

            Case 3

                If poggetto = "Zona" Then

                    ' With both uses, the two subsystems are registered under the same guid, one
                    ' in the heating collection and one in the hot water collection.
                    DatiC.ZoneT(Sguid).FabbRisc.gt.Gen.Add(guid, SottoSys)
                    DatiC.ZoneT(Sguid).FabbACS.gt.Gen.Add(guid, SottoSys2)

                Else

                    DatiC.IRisc.gt.Gen.Add(guid, SottoSys)
                    DatiC.IACS.gt.Gen.Add(guid, SottoSys2)

                End If

        End Select

    End Sub

End Module
