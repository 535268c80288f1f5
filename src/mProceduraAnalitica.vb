' Computes the monthly energy balance of one heat generator with an analytic method and files the
' result with the calling project. gAnaliticoB3 reads the generator's XML into DatiAnaliticoB3 and
' two Sottosistema objects, caps the uncovered demand at capacity, and runs CalcoloAnaliticoB3
' once or, for service code 4, twice. CalcoloAnaliticoB3 sets water temperatures and condensing
' recovery, then hands the months to a single-stage, multi-stage or modular procedure, which
' iterate a load factor or a mean burner power until successive values differ by less than 0.01.
' Results come back in a RisultatiGeneratori, become primary energy, CO2 and fuel figures, and
' reduce the caller's demand arrays.
Option Compare Text

Imports Chilkat
Imports IXDEZA.mGlobalFunctions
Imports IXDEZA.mGeneratori
Imports IXDEZA.mCalcolo
Imports IXDEZA.mFunctionCalc1
Imports IXDEZA.mDatiCalcolo


''' <summary>
''' Four procedures are Public: gAnaliticoB3, ProceduraMultistadio, ProceduraMonostadio and
''' ProceduraModulari. The rest are Private helpers that these call, directly or through one
''' another. Every monthly array in the module has indexes 0 to 11.
''' </summary>
Module mProceduraAnalitica
    ''' <summary>
    ''' Module-level recovery factors. Procedures below declare parameters with the same names,
    ''' which hide these inside their bodies. CalcoloAnaliticoB3 passes these two.
    ''' </summary>
    Private Const Kbr As Double = 0.8
    ''' <summary>
    ''' The recovered shares enter the formulas as Qbr = Wbr·Kbr·Tgn·fc and Qaf = waf·Kaf·Tgn·fc.
    ''' For example, waf 50 over 720 hours at fc 1 gives Qaf = 50 × 0.8 × 720 = 28,800. The
    ''' auxiliary total QAuxGn counts the full 36,000 from the fan.
    ''' </summary>
    Private Const Kaf As Double = 0.8
    ''' <summary>
    ''' Monthly analytic calculation for the one generator described by xmlG. The Utilizzo code
    ''' picks the service: 1 is hot water, 2 is heating, 3 is one run shared between both, and 4 is
    ''' hot water first with heating on the capacity left over. QgnOutH and QgnOutW come in as the
    ''' demand still uncovered and leave reduced by what this generator delivers, so several
    ''' generators can run in turn on the same arrays. QAUxH and QAUxW accumulate auxiliary energy
    ''' across calls. The arrays are passed ByVal, but their elements are shared with the caller, so
    ''' these writes are seen outside. Months are indexed 0 to 11.
    ''' </summary>
    Public Sub gAnaliticoB3(ByVal xmlG As Xml, ByVal QgnOutH() As Double, ByVal QgnOutW() As Double, ByVal QAUxH() As Double, ByVal QAUxW() As Double, ByVal poggetto As String, ByVal sguid As String)
        Dim i As Integer
        ' Scratch node reused for every lookup below. Each FindChild or SearchForTag result
        ' replaces it, so it never holds more than the last node looked up.
        Dim xmlTmp As New Xml

        ' Operating hours of the run in progress, one value per month. Each service branch refills
        ' it before use: calendar hours for hot water and the combined service, heating-season
        ' hours for heating. datiAna.TGn is copied from it before each calculation.
        Dim fhFLH(11) As Double
        ' Monthly temperature of the space around the generator, set by the location code further
        ' down. It becomes datiAna.TaGn, the ambient temperature in the loss formulas, and is also
        ' what the results report as tGH and tGW.
        Dim fhFLHcur(11) As Double
        ' Filled only in service 4, with the equivalent full-power hours of the hot-water run.
        Dim LambdaH(11) As Double

        ' Monthly delivery and return water temperatures for the current run. CalcoloAnaliticoB3
        ' reads them, and service 4 recreates them between its two runs so heating does not reuse
        ' hot-water values.
        Dim Tacs As TpTemperatureAcqua
        Dim datiAna As New DatiAnaliticoB3
        ' Receives the results of every CalcoloAnaliticoB3 call. The next call resets its arrays,
        ' so each run's values are copied into the H or W arrays before another run starts.
        Dim resG As New RisultatiGeneratori
        ' Set by the procedures when a load factor or mean power leaves its range. After such a
        ' run the delivered energy is set back to zero, so the caller's demand is not reduced by
        ' this generator.
        Dim ErroreGeneratore As Boolean
        ' Passed to CalcoloAnaliticoB3 as TempMediaPint. It comes back holding the mean of
        ' delivery and return temperature for each month (70 and 50 give 60), which the results
        ' store as TempMediaPintH or TempMediaPintW.
        Dim QininH(11) As Double

        ' Demand handed to the calculation: the uncovered demand limited by capacity. It starts
        ' from zero for each run, so a month the cap loop skips asks for nothing.
        Dim QcorrCalcolo(11) As Double

        ' Energy this generator actually delivers per month, per service. It is stored as Q1gnout
        ' and subtracted from the caller's demand at the end. A run that ends in error zeroes it.
        Dim LgnoutWVero(11) As Double
        Dim LgnoutHVero(11) As Double

        ' Non-renewable primary energy of the input energy (QinVero × e), rounded to whole units.
        Dim RtotLgnoutH(11) As Double
        Dim RtotLgnoutW(11) As Double

        ' Written only when RisorsaVettore is "0"; otherwise they keep the zeros they were
        ' declared with.
        Dim QdelIbH(11) As Double
        Dim QdelIbW(11) As Double
        Dim QelH(11) As Double
        Dim QelW(11) As Double
        ' Renewable primary energy (QinVero × f), written only when RisorsaVettore is not "0".
        Dim QRinnovH(11) As Double
        Dim QRinnovW(11) As Double
        Dim fpRinnovH(11) As Double
        Dim fpRinnovW(11) As Double
        ' Total primary energy per month, the sum of the non-renewable part and whichever
        ' renewable array was filled.
        Dim fPTotH(11) As Double
        Dim fPTotW(11) As Double

        ' Reported ambient temperature around the generator, copied from fhFLHcur after each run.
        Dim tGH(11) As Double
        Dim tGW(11) As Double
        Dim TempMediaPintH(11) As Double
        Dim TempMediaPintW(11) As Double
        Dim TempRitornoPintH(11) As Double
        Dim TempRitornoPintW(11) As Double

        ' lblTotDel holds the generator losses Qgnlt of each run. lblConsumo holds the fuel
        ' quantity, input energy divided by PCI, when PCI is positive.
        Dim lblTotDelH(11) As Double
        Dim lblTotDelW(11) As Double
        Dim lblConsumoH(11) As Double
        Dim lblConsumoW(11) As Double

        Dim lblElecInH(11) As Double
        Dim lblTotInH(11) As Double

        ' Burner and fan energy recovered into the water, taken from resG.Qbr and resG.Qaf; split
        ' by the shares in service 3.
        Dim QbrH(11) As Double
        Dim QbrW(11) As Double
        Dim QafH(11) As Double
        Dim QafW(11) As Double

        ' QauxEl is the auxiliary energy QgnAux, added to the caller's totals at the end. QauxRin
        ' and lblAuxTot both receive the recovered share QgnAuxRl; lblAuxel stays 0.
        Dim QauxElH(11) As Double
        Dim QauxRinH(11) As Double
        Dim lblAuxelH(11) As Double
        Dim lblAuxTotH(11) As Double

        Dim QauxElW(11) As Double
        Dim QauxRinW(11) As Double
        Dim lblAuxelW(11) As Double
        Dim lblAuxTotW(11) As Double

        ' CO2 attributed to the auxiliary energy, computed only for months with auxiliary energy
        ' above zero.
        Dim QElAuxH(11) As Double
        Dim QElAuxW(11) As Double

        ' Heating and hot-water shares of the combined demand, as Single, filled by
        ' wRapportoFabbisogno.
        Dim Ph(11) As Single
        Dim Pw(11) As Single

        ' Input energy Qgnin of each side. This is the base for primary energy, CO2 and fuel
        ' quantity.
        Dim QinVeroH(11) As Double
        Dim QinVeroW(11) As Double

        ' Monthly ratio of demand to demand plus losses. It is recreated before the hot-water side
        ' is filled, so each subsystem gets its own array.
        Dim etagnH(11) As Single

        ' e takes the carrier's non-renewable and f its renewable primary-energy factor. c is
        ' their sum and is stored as fptot on both subsystems.
        Dim c, f, e As Single
        Dim guidGen As String
        Dim codUtilizzo As Integer
        ' A PCI of zero or less means no fuel quantity is computed; the consumption arrays then
        ' stay at zero.
        Dim PCI As Single

        ' Text of the carrier's id192 code. The value "0" selects the split set of primary-energy
        ' fields in the conversion loop.
        Dim RisorsaVettore As String
        Dim sCO2 As Single

        ' One subsystem for heating and one for hot water. Both are built and filled, but only
        ' those that match codUtilizzo are added to a collection at the end.
        Dim generatore_modulare_H As Sottosistema
        Dim generatore_modulare_W As Sottosistema

        Dim mese As Integer
        ' Scratch value for the capacity caps and the efficiency denominators.
        Dim val As Double


        '-------------------------------------------------------------------------------------------------------
        ' Inizio calcolo del singolo generatore
        '-------------------------------------------------------------------------------------------------------

        If xmlG.GetAttrValue("guid") Is Nothing Then
            ' A missing guid is generated and written back into xmlG, so the node keeps the same
            ' key on later calls. The guid is the key under which the subsystems are added to the
            ' DatiC collections.
            guidGen = common.getGUID()
            xmlG.AddAttribute("guid", guidGen)
        Else
            guidGen = xmlG.GetAttrValue("guid")
        End If

        generatore_modulare_H = New Sottosistema
        generatore_modulare_W = New Sottosistema

        Dim desc_gen As String
        If Not xmlG.FindChild("Descrizione") Is Nothing Then
            ' The generator's own description when present; otherwise the fixed default below is
            ' used for both subsystems.
            desc_gen = xmlG.FindChild("Descrizione").Content
        Else
            desc_gen = "Generatore di calore"
        End If

        generatore_modulare_H.Descrizione = desc_gen
        generatore_modulare_W.Descrizione = desc_gen

        ' LoadNum turns the XML text into numbers. The H and W subsystems receive identical type,
        ' service and specification values.
        generatore_modulare_H.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        generatore_modulare_H.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        generatore_modulare_H.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        generatore_modulare_H.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        generatore_modulare_H.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        generatore_modulare_W.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        generatore_modulare_W.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        generatore_modulare_W.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        generatore_modulare_W.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        generatore_modulare_W.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        ' Carico del vettore del generatore
        xmlTmp = xmlG.FindChild("Vettore_Energetico")
        If Not xmlTmp Is Nothing Then
            generatore_modulare_H.Vett.TipoCombCod = xmlTmp.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            generatore_modulare_H.Vett.TipoCombDescr = xmlTmp.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            generatore_modulare_H.Vett.TipoCombId192 = LoadNum(xmlTmp.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            ' Primary-energy factors and the CO2 factor of the carrier; the locals copied below
            ' use the H subsystem's values.
            generatore_modulare_H.Vett.fpnren = LoadNum(xmlTmp.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            generatore_modulare_H.Vett.fpren = LoadNum(xmlTmp.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            generatore_modulare_H.Vett.fCo2 = LoadNum(xmlTmp.FindChild("Fattore_Emissione_CO2_Eq").Content)
            generatore_modulare_H.Vett.Umisura = xmlTmp.FindChild("Unita_Misura").Content
            ' Scaled by 1000 like the powers read below, so that dividing a monthly input energy
            ' by PCI gives the fuel quantity.
            generatore_modulare_H.Vett.PCI = LoadNum(xmlTmp.FindChild("Potere_Calorifico_Inferiore").Content) * 1000
            generatore_modulare_W.Vett.TipoCombCod = xmlTmp.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            generatore_modulare_W.Vett.TipoCombDescr = xmlTmp.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            generatore_modulare_W.Vett.TipoCombId192 = LoadNum(xmlTmp.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            generatore_modulare_W.Vett.fpnren = LoadNum(xmlTmp.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            generatore_modulare_W.Vett.fpren = LoadNum(xmlTmp.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            generatore_modulare_W.Vett.fCo2 = LoadNum(xmlTmp.FindChild("Fattore_Emissione_CO2_Eq").Content)
            generatore_modulare_W.Vett.Umisura = xmlTmp.FindChild("Unita_Misura").Content
            generatore_modulare_W.Vett.PCI = LoadNum(xmlTmp.FindChild("Potere_Calorifico_Inferiore").Content) * 1000
        End If

        ' These locals drive the conversions after the calculation. Without a Vettore_Energetico
        ' node, they take whatever values the new Sottosistema starts with.
        e = generatore_modulare_H.Vett.fpnren
        f = generatore_modulare_H.Vett.fpren
        sCO2 = generatore_modulare_H.Vett.fCo2
        PCI = generatore_modulare_H.Vett.PCI
        RisorsaVettore = generatore_modulare_H.Vett.TipoCombId192

        ' Total factor stored as fptot. For example, e 1.05 and f 0 give c 1.05.
        c = e + f

        ' Same code as UtilizzoCod but read as an integer. It selects the service branch, which
        ' side's results are stored, and which collections receive the subsystems.
        codUtilizzo = xmlG.FindChild("Utilizzo|Codice").ContentInt

        ' Only codUtilizzo = 3 uses Ph and Pw below. They are the heating and hot-water
        ' shares that split the single combined run.
        wRapportoFabbisogno(QgnOutH, QgnOutW, Ph, Pw, 3)

        ' Inside this With, GetChildContent and SearchForTag start from the generator node.
        ' SearchForTag is given Nothing as its starting point, so each lookup searches from the
        ' beginning of xmlG's tree.
        With xmlG
            ' Powers are multiplied by 1000, the same scale used for fiCnMin, WbrMin, Wbr and waf
            ' below, so all powers in datiAna share one unit. FiRef is the reference power for the
            ' single-stage load factor.
            datiAna.FiCn = LoadNum(.GetChildContent("Potenza_Termica_Focolare")) * 1000.0
            datiAna.FiRef = LoadNum(.GetChildContent("Potenza_Termica_Riferimento")) * 1000.0

            xmlTmp = .SearchForTag(Nothing, "Tipologia")
            ' XML codes start at 1, while the Select Case blocks below start at 0, so each code
            ' read this way is reduced by one. For example, Tipologia code 2 becomes 1 and selects
            ' N = M = P = 0.1. The text converts to a number implicitly.
            datiAna.TipologiaGeneratore = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Ubicazione")
            datiAna.UbicazioneGeneratore = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Circolazione_Acqua_In_Caldaia")
            datiAna.CircolazioneAcquaInCaldaia = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Tipo_Generatore_Per_Funzionamento")
            datiAna.tipoGeneratorePerFunzionamento = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Sistema_Modulare")
            datiAna.SistemaModulare = xmlTmp.GetChildContent("Codice") - 1

            ' Number of modules, used as Nt by the modular procedure to scale powers and to cap
            ' the active modules.
            datiAna.NumModuli = LoadNum(.GetChildContent("Numero_Moduli"))

            xmlTmp = .SearchForTag(Nothing, "Origine_Dati_Prova")
            datiAna.OrigineDatiProva = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Tipo_Caldaia")
            datiAna.TipoCaldaia = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Tipo_Isolamento")
            datiAna.TipoIsolamento = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Tipo_Bruciatore")
            datiAna.tipoBruciatore = xmlTmp.GetChildContent("Codice") - 1

            xmlTmp = .SearchForTag(Nothing, "Altezza_Camino")
            datiAna.AltezzaCamino = xmlTmp.GetChildContent("Codice") - 1

            ' A second With on the same node; every lookup still starts from xmlG.
            With xmlG
                datiAna.P1chOn = LoadNum(.GetChildContent("P1chon"))
                datiAna.P1gnEnv = LoadNum(.GetChildContent("P1gnenv"))
                datiAna.P1chOff = LoadNum(.GetChildContent("P1choff"))
                datiAna.TaTest = LoadNum(.GetChildContent("Temperatura_Ambiente_Test"))
                datiAna.TgnTest = LoadNum(.GetChildContent("Temperatura_Generatore_Test"))

                xmlTmp = .SearchForTag(Nothing, "Generatore_ProspettoB19")
                datiAna.Generatore_ProspettoB19 = xmlTmp.GetChildContent("Codice") - 1

                xmlTmp = .SearchForTag(Nothing, "TipoGeneratore_ProspettoB20")
                datiAna.TipoGeneratore_ProspettoB20 = xmlTmp.GetChildContent("Codice") - 1

                xmlTmp = .SearchForTag(Nothing, "TipoVentilatore_ProspettoB21")
                datiAna.TipoVentilatore_ProspettoB21 = xmlTmp.GetChildContent("Codice") - 1

                datiAna.fiCnMin = LoadNum(.GetChildContent("PcnMin")) * 1000.0
                datiAna.P1chOnMin = LoadNum(.GetChildContent("P1chonmin"))
                datiAna.WbrMin = LoadNum(.GetChildContent("Wbrmin")) * 1000.0
                ' Any nonzero value counts as a condensing generator. That enables the ΔT data
                ' read below and the recovery calculation in CalcoloAnaliticoB3.
                datiAna.generatoreCondensazione = LoadNum(.GetChildContent("Funzionamento_In_Condensazione")) <> 0
                datiAna.RendimentoPmin = LoadNum(.GetChildContent("Rendimento_Pmin"))
                datiAna.RendimentoPn = LoadNum(.GetChildContent("Rendimento_Pn"))
                datiAna.O2flDryMin = LoadNum(.GetChildContent("O2fldryMin"))
                datiAna.O2flDry = LoadNum(.GetChildContent("O2fldry"))
                datiAna.Humair = LoadNum(.GetChildContent("Umidita_Aria"))
                datiAna.Humfl = LoadNum(.GetChildContent("Umidita_Fumi"))
                datiAna.Hi = LoadNum(.GetChildContent("Potere_Calorifico_Inferiore"))
                datiAna.VairStDry = LoadNum(.GetChildContent("Volume_Aria_Stechiometrica"))
                datiAna.VflStDry = LoadNum(.GetChildContent("Volume_Stechiometrico_Fumi_Secchi"))
                datiAna.MH2OSt = LoadNum(.GetChildContent("Produzione_Stechiometrica_Vapor_Acqua"))

                xmlTmp = .SearchForTag(Nothing, "Tipo_Combustibile")
                datiAna.TipoCombustibile = xmlTmp.GetChildContent("Codice") - 1

                xmlTmp = .SearchForTag(Nothing, "Modulazione")
                datiAna.Modulazione = xmlTmp.GetChildContent("Codice") - 1

                xmlTmp = .SearchForTag(Nothing, "Origine_Dati_Energia_Ausiliaria")
                datiAna.OrigineDatiEnergiaAux = xmlTmp.GetChildContent("Codice") - 1

                xmlTmp = .SearchForTag(Nothing, "Tipo_Apparecchio")
                datiAna.tipoApparecchio = xmlTmp.GetChildContent("Codice") - 1

                datiAna.Wbr = LoadNum(.GetChildContent("Wbr")) * 1000.0
                datiAna.waf = LoadNum(.GetChildContent("Waf")) * 1000.0

                ' The element's text converts to Boolean. When it is True, the twelve monthly
                ' factors below are read and ProceduraMonostadio uses them instead of iterating.
                datiAna.FattoreCaricoManuale = .GetChildContent("Fattore_Carico_Impostato")

                If datiAna.FattoreCaricoManuale Then
                    ' The monthly factors are taken by position from the element's attributes:
                    ' attribute i is month i, for i from 0 to 11.
                    xmlTmp = .SearchForTag(Nothing, "Fattore_Carico_Impostato")
                    datiAna.ArrayFattoreCaricoManuale = New Double(11) {}
                    For i = 0 To 11
                        datiAna.ArrayFattoreCaricoManuale(i) = LoadNum(xmlTmp.GetAttributeValue(i))
                    Next
                End If


                ' Determino realmente dove si trova l'apparecchio
                Select Case datiAna.UbicazioneGeneratore
                    ' Each location sets KgnEnv, the factor applied to the envelope loss PgnEnv,
                    ' and the monthly ambient temperature. A code outside 0 to 3 leaves KgnEnv as
                    ' DatiAnaliticoB3 starts it, and every ambient temperature at 0. Both indoor
                    ' cases use a flat 20.
                    Case 0 ' Locale non riscaldato
                        datiAna.KgnEnv = 0.1

                        For mese = 0 To 11
                            fhFLHcur(mese) = 20
                        Next

                    Case 1 ' Locale riscaldato
                        datiAna.KgnEnv = 0.2

                        For mese = 0 To 11
                            fhFLHcur(mese) = 20
                        Next
                    Case 2 ' Esterno
                        ' Outdoors, the ambient temperature is Tmae plus 5 for each month; for
                        ' example, Tmae 8 gives 13.
                        datiAna.KgnEnv = 0.7

                        ' Vedi UNI/TS 11300-1 Prospetto B.16
                        For mese = 0 To 11
                            fhFLHcur(mese) = DClimatici.Tmae(mese) + 5.0
                        Next

                    Case 3 ' Vano scala
                        ' In a stairwell, Tmae is used unchanged.
                        datiAna.KgnEnv = 1

                        ' Vedi UNI/TS 11300-1 Prospetto B.1
                        For mese = 0 To 11
                            fhFLHcur(mese) = DClimatici.Tmae(mese)
                        Next
                End Select

                ' A new array receives the values, so datiAna.TaGn and fhFLHcur are separate
                ' arrays with the same contents.
                datiAna.TaGn = New Double(11) {}
                For mese = 0 To 11
                    datiAna.TaGn(mese) = fhFLHcur(mese)
                Next

                'Carico i dati per il condensazione
                If datiAna.generatoreCondensazione Then
                    ' Flue-to-water temperature differences at nominal and minimum power.
                    ' calcolaFattoreRecupero adds them to the return temperature to get the flue
                    ' gas temperature.
                    datiAna.DtWfl = LoadNum(xmlG.FindChild("Differenza_Temperatura_Fumi_Acqua_Pn").Content)
                    datiAna.DtWflMin = LoadNum(xmlG.FindChild("Differenza_Temperatura_Fumi_Acqua_Pmin").Content)
                End If
            End With



            '----------------------------------------------------------
            ' Inizio dei prospetti delle tabelle della procedura di calcolo
            '----------------------------------------------------------

            Select Case datiAna.TipologiaGeneratore
                ' N, M and P are the exponents of the load factor on PchOn, PgnEnv and PchOff. For
                ' example, fc 0.5 with M 0.15 scales PgnEnv by 0.5^0.15 ≈ 0.901. A Tipologia
                ' outside 0 to 2 leaves them as DatiAnaliticoB3 starts them.
                Case 0
                    datiAna.ParametroN = 0.05
                    datiAna.ParametroM = 0.15
                    datiAna.ParametroP = 0.15
                Case 1
                    datiAna.ParametroN = 0.1
                    datiAna.ParametroM = 0.1
                    datiAna.ParametroP = 0.1
                Case 2
                    datiAna.ParametroN = 0.15
                    datiAna.ParametroM = 0.05
                    datiAna.ParametroP = 0.05
            End Select
            If datiAna.CircolazioneAcquaInCaldaia = 0 Then
                'Se è ad accumulo hanno gia impostato i parametri
                datiAna.ParametroM = 0
                ' With M and P at zero, fc^0 = 1, so PgnEnv and PchOff no longer change with the
                ' load factor.
                datiAna.ParametroP = 0
            End If
            'Inizializzo vettori che mi servono

            QcorrCalcolo = Nothing
            ' Each Nothing-plus-ReDim pair yields a fresh 12-element array of zeros. Every result
            ' therefore starts from zero before a service branch fills it.
            ReDim QcorrCalcolo(11)

            LgnoutHVero = Nothing
            LgnoutWVero = Nothing

            ReDim LgnoutHVero(11)
            ReDim LgnoutWVero(11)

            QbrH = Nothing
            QafH = Nothing
            QbrW = Nothing
            QafW = Nothing

            ReDim QbrH(11)
            ReDim QafH(11)
            ReDim QbrW(11)
            ReDim QafW(11)

            QinVeroH = Nothing
            QinVeroW = Nothing

            ReDim QinVeroH(11)
            ReDim QinVeroW(11)

            QauxElH = Nothing
            QauxElW = Nothing

            ReDim QauxElH(11)
            ReDim QauxElW(11)

            lblAuxelH = Nothing
            lblAuxelW = Nothing
            lblAuxTotH = Nothing
            lblAuxTotW = Nothing

            ReDim lblAuxelH(11)
            ReDim lblAuxelW(11)
            ReDim lblAuxTotH(11)
            ReDim lblAuxTotW(11)

            tGH = Nothing
            tGW = Nothing

            ReDim tGH(11)
            ReDim tGW(11)

            ' The Tacs arrays are Single and hold twelve months. The branches below read the
            ' monthly temperatures into them as semicolon-separated text through SPLITStr.
            Tacs.TempMandataPint = Nothing
            Tacs.TempRitornoPint = Nothing

            Tacs.TempMandataPint = New Single(11) {}
            Tacs.TempRitornoPint = New Single(11) {}

            lblConsumoH = Nothing
            lblConsumoW = Nothing
            lblTotDelH = Nothing
            lblTotDelW = Nothing
            lblElecInH = Nothing
            lblTotInH = Nothing
            QauxRinH = Nothing
            QauxRinW = Nothing

            ReDim lblConsumoH(11)
            ReDim lblConsumoW(11)
            ReDim lblTotDelH(11)
            ReDim lblTotDelW(11)
            ReDim lblElecInH(11)
            ReDim lblTotInH(11)
            ReDim QauxRinH(11)
            ReDim QauxRinW(11)

            ' resG's Qbr and Qaf get twelve elements before the first run; CalcoloAnaliticoB3
            ' resets them again on each call.
            ReDim resG.Qbr(11)
            ReDim resG.Qaf(11)

            TempMediaPintH = Nothing
            TempRitornoPintH = Nothing
            TempMediaPintW = Nothing
            TempRitornoPintW = Nothing

            ReDim TempMediaPintH(11)
            ReDim TempRitornoPintH(11)
            ReDim TempMediaPintW(11)
            ReDim TempRitornoPintW(11)

            ' Operating hours per month for the calculation, kept apart from the ambient
            ' temperatures in TaGn. Each branch copies fhFLH into it just before calling
            ' CalcoloAnaliticoB3.
            datiAna.TGn = New Double(11) {}

            ' A code outside 1 to 4 runs no calculation. All results stay zero, no subsystem is
            ' added, and the demand arrays only lose their fractions.
            Select Case codUtilizzo
                ' Hot water only. Without the Acqua_Calda_Sanitaria temperature node the branch
                ' does nothing, and every result stays zero.
                Case 1 ' Produzione di acqua calda per usi igienico-sanitari
                    ' Raccolgo le temperature dell'acqua 
                    xmlTmp = xmlG.FindChild("Temperature_Acqua|Acqua_Calda_Sanitaria")
                    If Not xmlTmp Is Nothing Then

                        Call SPLITStr(xmlTmp.GetChildContent("Temperatura_Mandata"), Tacs.TempMandataPint, ";")
                        Call SPLITStr(xmlTmp.GetChildContent("Temperatura_Ritorno"), Tacs.TempRitornoPint, ";")
                        ' Hot water runs on every day of the month; for example, 31 days give 744
                        ' hours.
                        For mese = 0 To 11
                            ' Per tutti i mesi dell'anno si calcolano le ore di funzionamento del generatore
                            fhFLH(mese) = GGMese(mese) * 24
                        Next
                        For mese = 0 To 11
                            ' Capacity cap is FiCn times hours. With FiCn 24,000 and 744 hours the
                            ' cap is 17,856,000, so a demand of 5,000,000 passes unchanged and
                            ' 20,000,000 is cut to 17,856,000.
                            val = (datiAna.FiCn * fhFLH(mese))
                            If val < QgnOutW(mese) Then
                                QcorrCalcolo(mese) = val
                            Else
                                QcorrCalcolo(mese) = QgnOutW(mese)
                            End If
                            LgnoutWVero(mese) = QcorrCalcolo(mese)
                        Next
                        For mese = 0 To 11
                            datiAna.TGn(mese) = fhFLH(mese)
                        Next
                        ' QcorrCalcolo serves as the demand Qgnout. QininH receives the mean water
                        ' temperatures, and resG and ErroreGeneratore come back filled.
                        CalcoloAnaliticoB3(Tacs, datiAna, resG, QininH, QcorrCalcolo, ErroreGeneratore)

                        ' On error the delivered energy becomes zero, so the caller's demand stays
                        ' open for the next generator run on the same arrays.
                        If ErroreGeneratore Then
                            LgnoutWVero = Nothing
                            ReDim LgnoutWVero(11)
                        End If

                        ' Results are copied out of resG now, because resG is reset by any later
                        ' calculation.
                        For mese = 0 To 11
                            QinVeroW(mese) = resG.Qgnin(mese)
                            QauxElW(mese) = resG.QgnAux(mese)
                            tGW(mese) = fhFLHcur(mese)
                            TempMediaPintW(mese) = QininH(mese)
                            TempRitornoPintW(mese) = Tacs.TempRitornoPint(mese)
                            lblTotDelW(mese) = resG.Qgnlt(mese)
                            QbrW(mese) = resG.Qbr(mese)
                            QafW(mese) = resG.Qaf(mese)
                            QauxRinW(mese) = resG.QgnAuxRl(mese)
                            lblAuxelW(mese) = 0
                            lblAuxTotW(mese) = resG.QgnAuxRl(mese)
                        Next
                    End If
                Case 2 ' Produzione di acqua calda per riscaldamento
                    ' Heating only. Without the Riscaldamento temperature node the branch does
                    ' nothing, and every result stays zero.
                    xmlTmp = xmlG.FindChild("Temperature_Acqua|Riscaldamento")
                    If Not xmlTmp Is Nothing Then

                        ' Raccolgo le temperature dell'acqua 
                        wTemperatureAcquaRiscaldamento(Tacs, xmlG.FindChild("Temperature_Acqua|Riscaldamento"), QgnOutH, fhFLH)

                        For mese = 0 To 11
                            ' Heating hours come from the heating-season day count. A month with
                            ' zero days gets zero hours, and through the check below it gets no
                            ' delivered energy.
                            fhFLH(mese) = fGiorniFunzionamentoMeseRiscaldamento(mese) * 24
                        Next


                        For mese = 0 To 11
                            val = (datiAna.FiCn * fhFLH(mese))
                            ' A month with zero hours or zero capacity skips the assignment.
                            ' QcorrCalcolo keeps its zero from the reset, so LgnoutHVero is zero
                            ' there too.
                            If val > 0 And fhFLH(mese) > 0 Then
                                If val < QgnOutH(mese) Then
                                    QcorrCalcolo(mese) = val
                                Else
                                    QcorrCalcolo(mese) = QgnOutH(mese)
                                End If
                            End If
                            LgnoutHVero(mese) = QcorrCalcolo(mese)
                        Next


                        For mese = 0 To 11
                            datiAna.TGn(mese) = fhFLH(mese)
                        Next
                        CalcoloAnaliticoB3(Tacs, datiAna, resG, QininH, QcorrCalcolo, ErroreGeneratore)

                        If ErroreGeneratore Then
                            LgnoutHVero = Nothing
                            ReDim LgnoutHVero(11)
                        End If

                        For mese = 0 To 11
                            QinVeroH(mese) = resG.Qgnin(mese)
                            QauxElH(mese) = resG.QgnAux(mese)
                            tGH(mese) = fhFLHcur(mese)
                            TempMediaPintH(mese) = QininH(mese)
                            TempRitornoPintH(mese) = Tacs.TempRitornoPint(mese)
                            lblTotDelH(mese) = resG.Qgnlt(mese)
                            QbrH(mese) = resG.Qbr(mese)
                            QafH(mese) = resG.Qaf(mese)
                            QauxRinH(mese) = resG.QgnAuxRl(mese)
                            lblAuxelH(mese) = 0
                            lblAuxTotH(mese) = resG.QgnAuxRl(mese)
                        Next
                    End If
                Case 3 ' Produzione di acqua calda per usi igienico-sanitari e per il riscaldamento
                    ' Combined service. A single calculation covers both demands, using the
                    ' Combinato temperatures.
                    xmlTmp = xmlG.FindChild("Temperature_Acqua|Combinato")
                    If Not xmlTmp Is Nothing Then
                        Call SPLITStr(xmlTmp.GetChildContent("Temperatura_Mandata"), Tacs.TempMandataPint, ";")
                        Call SPLITStr(xmlTmp.GetChildContent("Temperatura_Ritorno"), Tacs.TempRitornoPint, ";")

                        For mese = 0 To 11
                            ' Per tutti i mesi dell'anno si calcolano le ore di funzionamento del generatore
                            fhFLH(mese) = GGMese(mese) * 24
                        Next

                        ' In the combined service there is one capacity cap against the sum of
                        ' both demands and one calculation, then every energy is split by
                        ' Ph and Pw. For example, 10,000,000 Wh with shares 0.7 and
                        ' 0.3 gives 7,000,000 and 3,000,000.
                        For mese = 0 To 11
                            val = (datiAna.FiCn * fhFLH(mese))
                            If val < (QgnOutH(mese) + QgnOutW(mese)) Then
                                QcorrCalcolo(mese) = val
                            Else
                                QcorrCalcolo(mese) = QgnOutH(mese) + QgnOutW(mese)
                            End If
                            LgnoutHVero(mese) = QcorrCalcolo(mese) * Ph(mese)
                            LgnoutWVero(mese) = QcorrCalcolo(mese) * Pw(mese)
                        Next

                        For mese = 0 To 11
                            datiAna.TGn(mese) = fhFLH(mese)
                        Next
                        CalcoloAnaliticoB3(Tacs, datiAna, resG, QininH, QcorrCalcolo, ErroreGeneratore)

                        If ErroreGeneratore Then
                            LgnoutHVero = Nothing
                            LgnoutWVero = Nothing
                            ReDim LgnoutHVero(11)
                            ReDim LgnoutWVero(11)
                        End If

                        For mese = 0 To 11
                            ' Energies are split by the same shares. Temperatures and hours are
                            ' copied to both sides unsplit.
                            QinVeroH(mese) = resG.Qgnin(mese) * Ph(mese)
                            QinVeroW(mese) = resG.Qgnin(mese) * Pw(mese)

                            QauxElH(mese) = resG.QgnAux(mese) * Ph(mese)
                            QauxElW(mese) = resG.QgnAux(mese) * Pw(mese)
                            tGH(mese) = fhFLHcur(mese)
                            tGW(mese) = tGH(mese)
                            TempMediaPintH(mese) = QininH(mese)
                            TempMediaPintW(mese) = QininH(mese)
                            TempRitornoPintH(mese) = Tacs.TempRitornoPint(mese)
                            TempRitornoPintW(mese) = TempRitornoPintH(mese)

                            lblTotDelH(mese) = resG.Qgnlt(mese) * Ph(mese)
                            lblTotDelW(mese) = resG.Qgnlt(mese) * Pw(mese)

                            QbrH(mese) = resG.Qbr(mese) * Ph(mese)
                            QbrW(mese) = resG.Qbr(mese) * Pw(mese)
                            QafH(mese) = resG.Qaf(mese) * Ph(mese)
                            QafW(mese) = resG.Qaf(mese) * Pw(mese)

                            QauxRinH(mese) = resG.QgnAuxRl(mese) * Ph(mese)
                            QauxRinW(mese) = resG.QgnAuxRl(mese) * Pw(mese)

                            lblAuxelH(mese) = 0 ' L'energia ausiliaria elettrica è nulla
                            lblAuxelW(mese) = 0 ' L'energia ausiliaria elettrica è nulla
                            lblAuxTotH(mese) = resG.QgnAuxRl(mese) * Ph(mese)
                            lblAuxTotW(mese) = resG.QgnAuxRl(mese) * Pw(mese)
                        Next
                    End If
                ' Hot water runs first, at calendar hours and capped by full capacity. Heating
                ' then gets the capacity left over, at heating-season hours. resG, Tacs and
                ' QcorrCalcolo are shared by the two runs, so each run's output is copied before
                ' the next run.
                Case 4 ' Produzione di acqua calda per usi igienico-sanitari e per il riscaldamento
                    xmlTmp = xmlG.FindChild("Temperature_Acqua|Acqua_Calda_Sanitaria")
                    If Not xmlTmp Is Nothing Then
                        Call SPLITStr(xmlTmp.GetChildContent("Temperatura_Mandata"), Tacs.TempMandataPint, ";")
                        Call SPLITStr(xmlTmp.GetChildContent("Temperatura_Ritorno"), Tacs.TempRitornoPint, ";")

                        For mese = 0 To 11
                            ' Per tutti i mesi dell'anno si calcolano le ore di funzionamento del generatore
                            fhFLH(mese) = GGMese(mese) * 24
                        Next

                        ' LambdaH holds the equivalent full-power hours of the hot-water run; for
                        ' example, 5,000,000 / 24,000 ≈ 208.3.
                        LambdaH = Nothing
                        ReDim LambdaH(11)
                        For mese = 0 To 11
                            val = (datiAna.FiCn * fhFLH(mese))
                            If val < QgnOutW(mese) Then
                                QcorrCalcolo(mese) = val
                            Else
                                QcorrCalcolo(mese) = QgnOutW(mese)
                            End If
                            LgnoutWVero(mese) = QcorrCalcolo(mese)
                            LambdaH(mese) = QcorrCalcolo(mese) / datiAna.FiCn
                        Next


                        For mese = 0 To 11
                            datiAna.TGn(mese) = fhFLH(mese)
                        Next

                        'inizio acs
                        CalcoloAnaliticoB3(Tacs, datiAna, resG, QininH, QcorrCalcolo, ErroreGeneratore)

                        If ErroreGeneratore Then
                            LgnoutWVero = Nothing
                            ReDim LgnoutWVero(11)
                        End If

                        ' Hot-water results are copied out of resG before the heating run resets
                        ' it.
                        For mese = 0 To 11
                            QinVeroW(mese) = resG.Qgnin(mese)
                            QauxElW(mese) = resG.QgnAux(mese)
                            tGW(mese) = fhFLHcur(mese)
                            TempMediaPintW(mese) = QininH(mese)
                            TempRitornoPintW(mese) = Tacs.TempRitornoPint(mese)
                            lblTotDelW(mese) = resG.Qgnlt(mese)
                            QbrW(mese) = resG.Qbr(mese)
                            QafW(mese) = resG.Qaf(mese)
                            QauxRinW(mese) = resG.QgnAuxRl(mese)
                            lblAuxelW(mese) = 0
                            lblAuxTotW(mese) = resG.QgnAuxRl(mese)
                        Next
                        'fine acs
                    End If
                    'svuoto i vettori
                    Tacs.TempMandataPint = Nothing
                    ' Between the two runs, the temperatures, the capped demand and every
                    ' heating-side array are recreated. The heating run starts from zeros, while
                    ' the hot-water arrays keep their results.
                    Tacs.TempRitornoPint = Nothing

                    Tacs.TempMandataPint = New Single(11) {}
                    Tacs.TempRitornoPint = New Single(11) {}

                    QcorrCalcolo = Nothing
                    ReDim QcorrCalcolo(11)

                    QbrH = Nothing
                    QafH = Nothing

                    ReDim QbrH(11)
                    ReDim QafH(11)

                    QinVeroH = Nothing
                    QauxElH = Nothing
                    tGH = Nothing

                    ReDim QinVeroH(11)
                    ReDim QauxElH(11)
                    ReDim tGH(11)

                    TempMediaPintH = Nothing
                    TempRitornoPintH = Nothing

                    ReDim TempMediaPintH(11)
                    ReDim TempRitornoPintH(11)

                    lblTotDelH = Nothing
                    lblElecInH = Nothing
                    QauxRinH = Nothing
                    lblAuxelH = Nothing
                    lblAuxTotH = Nothing

                    ReDim lblTotDelH(11)
                    ReDim lblElecInH(11)
                    ReDim QauxRinH(11)
                    ReDim lblAuxelH(11)
                    ReDim lblAuxTotH(11)

                    xmlTmp = xmlG.FindChild("Temperature_Acqua|Riscaldamento")
                    ' Without the Riscaldamento temperature node only hot water is calculated, and
                    ' the heating arrays stay at zero.
                    If Not xmlTmp Is Nothing Then

                        For mese = 0 To 11
                            fhFLH(mese) = fGiorniFunzionamentoMeseRiscaldamento(mese) * 24
                        Next

                        For mese = 0 To 11
                            'In riscaldamento faccio anche la differenza fra la produzione generatore in ACS.

                            val = ((datiAna.FiCn * fhFLH(mese)) - LgnoutWVero(mese))
                            ' Remaining capacity: with FiCn 24,000 and 720 heating hours,
                            ' 17,280,000 minus 5,000,000 delivered as hot water leaves 12,280,000,
                            ' so a heating demand of 15,000,000 is capped at 12,280,000. Only the
                            ' hot-water energy enters this subtraction, not its hours.
                            If val > 0 And fhFLH(mese) > 0 Then
                                If val < QgnOutH(mese) Then
                                    QcorrCalcolo(mese) = val
                                Else
                                    QcorrCalcolo(mese) = QgnOutH(mese)
                                End If
                            End If
                            LgnoutHVero(mese) = QcorrCalcolo(mese)
                        Next

                        ' Temperature di mandata del riscaldamento
                        wTemperatureAcquaRiscaldamento(Tacs, xmlG.FindChild("Temperature_Acqua|Riscaldamento"), QgnOutH, fhFLH)

                        For mese = 0 To 11
                            datiAna.TGn(mese) = fhFLH(mese)
                        Next
                        ' The heating run overwrites resG, which is safe only because the
                        ' hot-water values were copied above.
                        CalcoloAnaliticoB3(Tacs, datiAna, resG, QininH, QcorrCalcolo, ErroreGeneratore)

                        If ErroreGeneratore Then
                            LgnoutHVero = Nothing
                            ReDim LgnoutHVero(11)
                        End If

                        For mese = 0 To 11
                            QinVeroH(mese) = resG.Qgnin(mese)
                            QauxElH(mese) = resG.QgnAux(mese)
                            tGH(mese) = fhFLHcur(mese)
                            TempMediaPintH(mese) = QininH(mese)
                            TempRitornoPintH(mese) = Tacs.TempRitornoPint(mese)
                            lblTotDelH(mese) = resG.Qgnlt(mese)
                            QbrH(mese) = resG.Qbr(mese)
                            QafH(mese) = resG.Qaf(mese)
                            QauxRinH(mese) = resG.QgnAuxRl(mese)
                            lblAuxelH(mese) = 0
                            lblAuxTotH(mese) = resG.QgnAuxRl(mese)
                        Next
                    End If
            End Select

            ' Energies are rounded to whole units and temperatures to two decimals. Math.Round
            ' without a mode rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
            For mese = 0 To 11
                QinVeroH(mese) = Math.Round(QinVeroH(mese), 0)
                QinVeroW(mese) = Math.Round(QinVeroW(mese), 0)

                QauxElH(mese) = Math.Round(QauxElH(mese), 0)
                QauxElW(mese) = Math.Round(QauxElW(mese), 0)
                tGH(mese) = Math.Round(tGH(mese), 2)
                tGW(mese) = Math.Round(tGW(mese), 2)
                TempMediaPintH(mese) = Math.Round(TempMediaPintH(mese), 2)
                TempMediaPintW(mese) = Math.Round(TempMediaPintW(mese), 2)

                TempRitornoPintH(mese) = Math.Round(TempRitornoPintH(mese), 2)
                TempRitornoPintW(mese) = Math.Round(TempRitornoPintW(mese), 2)

                lblTotDelH(mese) = Math.Round(lblTotDelH(mese), 0)
                lblTotDelW(mese) = Math.Round(lblTotDelW(mese), 0)

                lblElecInH(mese) = Math.Round(lblElecInH(mese), 3)
                lblTotInH(mese) = Math.Round(lblTotInH(mese), 3)

                QbrH(mese) = Math.Round(QbrH(mese), 0)
                QbrW(mese) = Math.Round(QbrW(mese), 0)
                QafH(mese) = Math.Round(QafH(mese), 0)
                QafW(mese) = Math.Round(QafW(mese), 0)

                QauxRinH(mese) = Math.Round(QauxRinH(mese), 0)
                QauxRinW(mese) = Math.Round(QauxRinW(mese), 0)

                lblAuxelH(mese) = Math.Round(lblAuxelH(mese), 0)
                lblAuxelW(mese) = Math.Round(lblAuxelW(mese), 0)
                lblAuxTotH(mese) = Math.Round(lblAuxTotH(mese), 0)
                lblAuxTotW(mese) = Math.Round(lblAuxTotW(mese), 0)
            Next

            RtotLgnoutH = Nothing
            QRinnovH = Nothing
            fPTotH = Nothing

            ReDim RtotLgnoutH(11)
            ReDim QRinnovH(11)
            ReDim fPTotH(11)

            RtotLgnoutW = Nothing
            QRinnovW = Nothing
            fPTotW = Nothing

            ReDim RtotLgnoutW(11)
            ReDim QRinnovW(11)
            ReDim fPTotW(11)


            ' Primary energy is the input energy times the factors, rounded; QinVeroH 10,000,000
            ' with e 1.05 gives 10,500,000. The renewable part goes to QRinnov, or to fpRinnov
            ' when RisorsaVettore is "0", and the other array stays zero. So fPTot is round(Q·e) +
            ' round(Q·f) either way.
            For mese = 0 To 11
                RtotLgnoutH(mese) = Math.Round(QinVeroH(mese) * e, 0)
                RtotLgnoutW(mese) = Math.Round(QinVeroW(mese) * e, 0)

                ' A string comparison under Option Compare Text. "0" also copies the input energy
                ' into Qel and writes the non-renewable value into QdelIb as well as RtotLgnout.
                If RisorsaVettore = "0" Then
                    QelW(mese) = QinVeroW(mese)
                    QelH(mese) = QinVeroH(mese)
                    QdelIbH(mese) = Math.Round(QinVeroH(mese) * e, 0)
                    fpRinnovH(mese) = Math.Round(QinVeroH(mese) * f, 0)
                    QdelIbW(mese) = Math.Round(QinVeroW(mese) * e, 0)
                    fpRinnovW(mese) = Math.Round(QinVeroW(mese) * f, 0)
                Else
                    QRinnovH(mese) = Math.Round(QinVeroH(mese) * f, 0)
                    QRinnovW(mese) = Math.Round(QinVeroW(mese) * f, 0)
                End If

                fPTotH(mese) = RtotLgnoutH(mese) + QRinnovH(mese) + fpRinnovH(mese)
                fPTotW(mese) = RtotLgnoutW(mese) + QRinnovW(mese) + fpRinnovW(mese)

            Next

            QElAuxH = Nothing
            QElAuxW = Nothing

            ReDim QElAuxH(11)
            ReDim QElAuxW(11)

            ' Auxiliary CO2 uses kemaux per thousand units of auxiliary energy. QauxElH 120,000
            ' gives 120 × kemaux, rounded to five decimals.
            For mese = 0 To 11
                ' Calcolo delle emissioni di CO2 relative all'energia ausiliaria
                If QauxElH(mese) > 0 Then
                    QElAuxH(mese) = Math.Round(mGeneratori.kemaux * (QauxElH(mese) / 1000), 5)
                End If
                If QauxElW(mese) > 0 Then
                    QElAuxW(mese) = Math.Round(mGeneratori.kemaux * (QauxElW(mese) / 1000), 5)
                End If
            Next


            Dim QdelElH(11) As Double
            Dim QdelElW(11) As Double


            ' The heating subsystem is filled for the three codes with a heating side; hot water
            ' alone leaves it unused.
            If codUtilizzo = 2 Or codUtilizzo = 3 Or codUtilizzo = 4 Then
                For mese = 0 To 11
                    ' Carrier CO2 follows the same pattern with sCO2: 10,000,000 gives 10,000 ×
                    ' sCO2. Months without input energy keep 0 for both CO2 and fuel.
                    If QinVeroH(mese) > 0 Then
                        QdelElH(mese) = Math.Round(sCO2 * (QinVeroH(mese) / 1000), 5) 'convertere watt in kilowatt
                        ' Without a positive PCI the fuel consumption stays 0 instead of dividing
                        ' by zero. For example, 10,000,000 Wh with PCI 9,450 gives 1,058.201.
                        If PCI > 0 Then
                            lblConsumoH(mese) = Math.Round(QinVeroH(mese) / PCI, 3) 'quantità di combustibile utilizzato
                        End If
                    End If
                Next

                etagnH = Nothing
                ReDim etagnH(11)
                For mese = 0 To 11
                    ' Demand divided by demand plus losses; for example, 9,000,000 / (9,000,000 +
                    ' 1,000,000) = 0.9. QgnOutH is still the caller's full uncovered demand here,
                    ' because the subtraction comes after both sides are stored. A sum of zero or
                    ' less leaves the month at 0.
                    val = QgnOutH(mese) + lblTotDelH(mese)
                    If val > 0 Then
                        etagnH(mese) = Math.Round(QgnOutH(mese) / val, 4)
                    End If
                    ' Q1gnout takes what this generator delivers, and Qgnout takes the demand it
                    ' was offered.
                    generatore_modulare_H.Q1gnout(mese) = LgnoutHVero(mese)
                    generatore_modulare_H.Qgnout(mese) = QgnOutH(mese)
                Next

                generatore_modulare_H.GenAnal.TaGn = tGH
                generatore_modulare_H.GenAnal.TempMediaPint = TempMediaPintH
                generatore_modulare_H.GenAnal.TempRitornoPint = TempRitornoPintH
                generatore_modulare_H.GenAnal.Qgnlt = lblTotDelH
                generatore_modulare_H.GenAnal.aEtagn = etagnH
                generatore_modulare_H.GenAnal.QgnAux = QauxElH
                generatore_modulare_H.GenAnal.Qbr = QbrH
                generatore_modulare_H.GenAnal.Qaf = QafH

                ' Qgnin and Qdel receive the same array.
                generatore_modulare_H.Qgnin = QinVeroH
                generatore_modulare_H.Qdel = QinVeroH

                generatore_modulare_H.fpnren = e
                generatore_modulare_H.fpren = f
                generatore_modulare_H.fptot = c
                generatore_modulare_H.QPdel = RtotLgnoutH
                generatore_modulare_H.QPren = QRinnovH
                generatore_modulare_H.QPtot = fPTotH

                generatore_modulare_H.Qel = QelH

                generatore_modulare_H.QPdel_EL = QdelIbH
                generatore_modulare_H.QPren_EL = fpRinnovH

                generatore_modulare_H.CO2emdel = QdelElH
                generatore_modulare_H.kemdel = sCO2

                generatore_modulare_H.Qaux = QauxElH

                ' QAUxH sums the auxiliary energy of every generator run on these arrays; this
                ' code only ever adds to it.
                For mese = 0 To 11
                    QAUxH(mese) = QAUxH(mese) + QauxElH(mese)
                Next

                ' Auxiliary factors come from module-level values in mGeneratori and are the same
                ' for both subsystems.
                generatore_modulare_H.fpaux = mGeneratori.fpaux

                generatore_modulare_H.CO2emaux = QElAuxH


                generatore_modulare_H.kemaux = mGeneratori.kemaux
                generatore_modulare_H.Combustibile_id192 = RisorsaVettore
                generatore_modulare_H.Combustibile_Descrizione = generatore_modulare_H.Vett.TipoCombDescr
                generatore_modulare_H.Combustibile_Unita_Misura = generatore_modulare_H.Vett.Umisura
                generatore_modulare_H.Combustibile_Consumo = lblConsumoH
                ' Energy drawn from the grid is the auxiliary energy array itself.
                generatore_modulare_H.Energia_da_rete = QauxElH

            End If

            ' The hot-water side is filled for every code that has a hot-water service.
            If codUtilizzo = 1 Or codUtilizzo = 3 Or codUtilizzo = 4 Then

                For mese = 0 To 11
                    If QinVeroW(mese) > 0 Then
                        QdelElW(mese) = Math.Round(sCO2 * (QinVeroW(mese) / 1000), 5)
                        If PCI > 0 Then
                            lblConsumoW(mese) = Math.Round(QinVeroW(mese) / PCI, 3)
                        End If
                    End If
                Next

                ' A new etagnH array means the values written below do not land in the array
                ' already given to the heating subsystem.
                etagnH = Nothing
                ReDim etagnH(11)
                For mese = 0 To 11
                    val = QgnOutW(mese) + lblTotDelW(mese)
                    If val > 0 Then
                        etagnH(mese) = Math.Round(QgnOutW(mese) / val, 4)
                    End If
                    generatore_modulare_W.Q1gnout(mese) = LgnoutWVero(mese)
                    generatore_modulare_W.Qgnout(mese) = QgnOutW(mese)
                Next

                generatore_modulare_W.GenAnal.TaGn = tGW
                generatore_modulare_W.GenAnal.TempMediaPint = TempMediaPintW
                generatore_modulare_W.GenAnal.TempRitornoPint = TempRitornoPintW
                generatore_modulare_W.GenAnal.Qgnlt = lblTotDelW
                generatore_modulare_W.GenAnal.aEtagn = etagnH
                generatore_modulare_W.GenAnal.QgnAux = QauxElW
                generatore_modulare_W.GenAnal.Qbr = QbrW
                generatore_modulare_W.GenAnal.Qaf = QafW

                generatore_modulare_W.Qgnin = QinVeroW
                generatore_modulare_W.Qdel = QinVeroW

                generatore_modulare_W.fpnren = e
                generatore_modulare_W.fpren = f
                generatore_modulare_W.fptot = c
                generatore_modulare_W.QPdel = RtotLgnoutW
                generatore_modulare_W.QPren = QRinnovW
                generatore_modulare_W.QPtot = fPTotW

                generatore_modulare_W.QPdel_EL = QdelIbW
                generatore_modulare_W.QPren_EL = fpRinnovW

                generatore_modulare_W.CO2emdel = QdelElW
                generatore_modulare_W.kemdel = sCO2

                generatore_modulare_W.Qaux = QauxElW

                For mese = 0 To 11
                    QAUxW(mese) = QAUxW(mese) + QauxElW(mese)
                Next

                generatore_modulare_W.fpaux = mGeneratori.fpaux
                generatore_modulare_W.CO2emaux = QElAuxW
                generatore_modulare_W.kemaux = mGeneratori.kemaux
                generatore_modulare_W.Combustibile_id192 = RisorsaVettore
                generatore_modulare_W.Combustibile_Descrizione = generatore_modulare_W.Vett.TipoCombDescr
                generatore_modulare_W.Combustibile_Unita_Misura = generatore_modulare_W.Vett.Umisura
                generatore_modulare_W.Combustibile_Consumo = lblConsumoW
                generatore_modulare_W.Energia_da_rete = QauxElW


            End If

            ' Sottraggo quanto fornito dal generatore
            For mese = 0 To 11
                ' Fix drops the fraction toward zero, so 5,000,000.6 becomes 5,000,000. A service
                ' this codUtilizzo does not handle has zero delivered energy and only loses its fraction.
                QgnOutW(mese) = Fix((QgnOutW(mese) - LgnoutWVero(mese)))
                QgnOutH(mese) = Fix((QgnOutH(mese) - LgnoutHVero(mese)))
            Next


        End With

        ' Assegnamento del generatore modulare creato nei valori di output
        Select Case codUtilizzo
            Case 1
                ' Option Compare Text makes the "Zona" test case-insensitive. Each subsystem is
                ' keyed by the generator guid, and with codUtilizzo = 3 the same key goes into both the
                ' heating and the hot-water collection.
                If poggetto = "Zona" Then
                    ' Item(sguid) requires sguid to be a key of ZoneT. Any other poggetto sends
                    ' the subsystem to the DatiC.IACS or DatiC.IRisc collection instead.
                    DatiC.ZoneT.Item(sguid).FabbACS.gt.Gen.Add(guidGen, generatore_modulare_W)
                Else
                    DatiC.IACS.gt.Gen.Add(guidGen, generatore_modulare_W)
                End If
            Case 2
                If poggetto = "Zona" Then
                    DatiC.ZoneT.Item(sguid).FabbRisc.gt.Gen.Add(guidGen, generatore_modulare_H)
                Else
                    DatiC.IRisc.gt.Gen.Add(guidGen, generatore_modulare_H)
                End If
            Case 3, 4
                If poggetto = "Zona" Then
                    DatiC.ZoneT.Item(sguid).FabbRisc.gt.Gen.Add(guidGen, generatore_modulare_H)
                    DatiC.ZoneT.Item(sguid).FabbACS.gt.Gen.Add(guidGen, generatore_modulare_W)
                Else
                    DatiC.IRisc.gt.Gen.Add(guidGen, generatore_modulare_H)
                    DatiC.IACS.gt.Gen.Add(guidGen, generatore_modulare_W)
                End If

        End Select
    End Sub


    ' Procedura generale utilizzata per generatore a carico variabile (monostadio, multistadio e modulari)
    ' Requisiti e prestazioni
    Private Sub CalcoloAnaliticoB3(ByRef tTemperaturaAcqua As TpTemperatureAcqua, ByRef datigen As DatiAnaliticoB3, ByRef resG As RisultatiGeneratori, ByRef TempMediaPint() As Double, ByRef Qgnout() As Double, ByRef ErroreGeneratore As Boolean)

        '''''''''''''''''''''''''''''''''''
        'INIZIO PARAMETRI DA GESTIRE NELL'OGGETTO Temperature
        Dim TempMandataAcquaPn(11) As Double
        ' Runs the analytic procedure for one service run. It sets the working water temperatures,
        ' adds condensing recovery when enabled, resets resG, and dispatches on
        ' tipoGeneratorePerFunzionamento. Qgnout is the capped demand, and resG receives Qgnin,
        ' Qgnlt, QgnAux, QgnAuxRl, Qbr and Qaf.
        Dim TempRitornoAcquaPn(11) As Double

        Dim TempMandataAcquaPmin(11) As Double
        Dim TempRitornoAcquaPmin(11) As Double
        Dim TempMediaPintPmin(11) As Double

        Dim TempMandataAcquaPint(11) As Double
        Dim TempRitornoAcquaPint(11) As Double
        Dim TempMediaPintPn(11) As Double
        'FINE PARAMETRI DA GESTIRE NELL'OGGETTO Temperature
        '''''''''''''''''''''''''''''''''''

        ' Recupero cond
        Dim recuperoPn(11) As Double
        Dim recuperoPmin(11) As Double
        Dim recuperoPint(11) As Double


        ' All three operating points start from the same delivery and return temperatures. Only
        ' the mean goes back to the caller, through the ByRef TempMediaPint; for example, 70 and
        ' 50 give 60. The Single values of Tacs widen to Double here.
        For mese As Integer = 0 To 11
            TempMandataAcquaPn(mese) = tTemperaturaAcqua.TempMandataPint(mese)
            TempRitornoAcquaPn(mese) = tTemperaturaAcqua.TempRitornoPint(mese)
            TempMediaPint(mese) = (tTemperaturaAcqua.TempMandataPint(mese) + tTemperaturaAcqua.TempRitornoPint(mese)) / 2

            TempMandataAcquaPmin(mese) = TempMandataAcquaPn(mese)
            TempRitornoAcquaPmin(mese) = TempRitornoAcquaPn(mese)
            TempMediaPintPmin(mese) = TempMediaPint(mese)

            TempMandataAcquaPint(mese) = TempMandataAcquaPn(mese)
            TempRitornoAcquaPint(mese) = TempRitornoAcquaPn(mese)
            TempMediaPintPn(mese) = TempMediaPint(mese)
        Next

        ' TgnwPn and TgnwPmin are the water temperatures used by the loss formulas. Without
        ' condensing they are the mean temperatures, which have equal values at every power here.
        ReDim resG.TgnwPn(11)
        ReDim resG.TgnwPmin(11)
        If Not datigen.generatoreCondensazione Then
            For mese As Integer = 0 To 11
                resG.TgnwPn(mese) = TempMediaPintPmin(mese)
                resG.TgnwPmin(mese) = TempMediaPintPn(mese)
            Next
        Else
            'RECUPERO CONDENSAZIONE
            For mese As Integer = 0 To 11
                ' Recovery is computed one month at a time into the three recovery arrays. They
                ' are ByVal in calcolaFattoreRecupero but share their elements with these locals.
                calcolaFattoreRecupero(mese, datigen.FiCn, datigen.fiCnMin, datigen.tipoGeneratorePerFunzionamento, TempRitornoAcquaPmin, TempRitornoAcquaPn, TempRitornoAcquaPint, datigen.DtWfl, datigen.O2flDry, datigen.DtWflMin, datigen.O2flDryMin, datigen.VflStDry, datigen.MH2OSt, datigen.VairStDry, datigen.TaGn, datigen.Humair, datigen.Humfl, datigen.Hi, recuperoPn, recuperoPmin, recuperoPint)

                ' With positive recovery the return temperature replaces the mean: with return 30
                ' and delivery 40, TgnwPn is 30 instead of 35. The single-stage case sets only
                ' TgnwPn and leaves TgnwPmin at zero; only the multi-stage path reads TgnwPmin.
                Select Case datigen.tipoGeneratorePerFunzionamento
                    Case 0 'Monostadio
                        If recuperoPn(mese) > 0 Then
                            resG.TgnwPn(mese) = TempRitornoAcquaPmin(mese)
                        Else
                            resG.TgnwPn(mese) = TempMediaPintPmin(mese)
                        End If

                    Case Else ' Multistadio e Modulare
                        If recuperoPn(mese) > 0 Then
                            resG.TgnwPn(mese) = TempRitornoAcquaPmin(mese)
                        Else
                            resG.TgnwPn(mese) = TempMediaPintPmin(mese)
                        End If

                        'Con la condensazione
                        If recuperoPmin(mese) > 0 Then
                            resG.TgnwPmin(mese) = TempRitornoAcquaPint(mese)
                        Else
                            resG.TgnwPmin(mese) = TempMediaPintPn(mese)
                        End If
                End Select
            Next
        End If

        ' The flag is cleared before the run, so an error from an earlier call does not block this
        ' one. While the flag is set, the procedures stop or skip their updates.
        ErroreGeneratore = False

        ' Results start from zero on each call, so months without demand report 0. gAnaliticoB3
        ' relies on this when it reuses resG for two calls with codUtilizzo = 4.
        resG.Qbr = Nothing
        resG.Qaf = Nothing

        ReDim resG.Qbr(11)
        ReDim resG.Qaf(11)
        ReDim resG.QgnAux(11)
        ReDim resG.QgnAuxRl(11)
        ReDim resG.Qgnin(11)
        ReDim resG.Qgnlt(11)

        ' A code outside 0 to 2 runs nothing: results stay zero and no error is raised.
        Select Case datigen.tipoGeneratorePerFunzionamento
            Case 0 ' Monostadio
                ' Every ProceduraMonostadio parameter is ByRef, so the resG arrays are filled in
                ' place.
                ProceduraMonostadio(datigen.FiCn, Qgnout, datigen.P1chOn, resG.TgnwPn, datigen.TgnTest, datigen.ParametroN, recuperoPn, datigen.P1gnEnv, datigen.KgnEnv, datigen.TaGn, datigen.TaTest, datigen.ParametroM, datigen.P1chOff, datigen.ParametroP, datigen.Wbr, Kbr, datigen.TGn, datigen.waf, Kaf, datigen.FiRef, resG.Qgnin, resG.Qgnlt, resG.QgnAux, resG.QgnAuxRl, resG.Qbr, resG.Qaf, ErroreGeneratore, datigen.ArrayFattoreCaricoManuale, datigen.FattoreCaricoManuale)
            Case 1 'Multistadio
                ' The final -1 makes the multi-stage procedure process every month that has
                ' demand.
                ProceduraMultistadio(datigen.Wbr, _
                                     datigen.FiCn, _
                                     datigen.P1chOn, _
                                     datigen.fiCnMin, _
                                     datigen.P1chOnMin, _
                                     datigen.WbrMin, _
                                     Qgnout, _
                                     resG.TgnwPn, _
                                     datigen.TgnTest, _
                                     datigen.ParametroN, _
                                     recuperoPn, _
                                     recuperoPmin, _
                                     recuperoPint, _
                                     datigen.P1gnEnv, _
                                     datigen.KgnEnv, _
                                     datigen.TaGn, _
                                     datigen.TaTest, _
                                     datigen.ParametroM, _
                                     datigen.P1chOff, _
                                     datigen.ParametroP, _
                                     Kbr, _
                                     datigen.TGn, _
                                     datigen.waf, _
                                     Kaf, _
                                     datigen.FiRef, _
                                     resG.TgnwPmin, _
                                     resG.Qgnin, _
                                     resG.Qgnlt, _
                                     resG.QgnAux, _
                                     resG.QgnAuxRl, _
                                     ErroreGeneratore, _
                                     resG.Qbr, _
                                     resG.Qaf, _
                                     datigen.ArrayFattoreCaricoManuale, _
                                     datigen.FattoreCaricoManuale, _
                                     -1)
            Case 2 'Modulare
                ' The parenthesised FiCn, fiCnMin and FiRef are passed as temporary copies.
                ' ProceduraModulari can therefore rescale its ByRef FiCnMax, fiCnMin and FiRef
                ' without changing datiAna. The last argument, 0, is Nmese.
                ProceduraModulari(datigen.Wbr, _
                                  (datigen.FiCn), _
                                  datigen.P1chOn, _
                                  (datigen.fiCnMin), _
                                  datigen.P1chOnMin, _
                                  datigen.WbrMin, _
                                  Qgnout, _
                                  resG.TgnwPn, _
                                  datigen.TgnTest, _
                                  datigen.ParametroN, _
                                  recuperoPn, _
                                  recuperoPmin, _
                                  recuperoPint, _
                                  datigen.P1gnEnv, _
                                  datigen.KgnEnv, _
                                  datigen.TaGn, _
                                  datigen.TaTest, _
                                  datigen.ParametroM, _
                                  datigen.P1chOff, _
                                  datigen.ParametroP, _
                                  Kbr, _
                                  datigen.TGn, _
                                  datigen.waf, _
                                  Kaf, _
                                  (datigen.FiRef), _
                                  resG.TgnwPmin, _
                                  ErroreGeneratore, _
                                  datigen.NumModuli, _
                                  datigen.SistemaModulare, _
                                  datigen.ArrayFattoreCaricoManuale, _
                                  resG.Qgnin, _
                                  resG.Qgnlt, _
                                  resG.QgnAux, _
                                  resG.QgnAuxRl, _
                                  resG.Qbr, _
                                  resG.Qaf, _
                                  datigen.FattoreCaricoManuale, _
                                  0)
        End Select

        'fine parte comune
        If ErroreGeneratore Then
            ' On error the losses, auxiliary energies, Qbr and Qaf are cleared; Qgnin is not part
            ' of this reset.
            resG.QgnAux = Nothing
            resG.Qgnlt = Nothing
            resG.Qbr = Nothing
            resG.Qaf = Nothing
            resG.QgnAuxRl = Nothing

            ReDim resG.QgnAux(11)
            ReDim resG.Qgnlt(11)
            ReDim resG.Qbr(11)
            ReDim resG.Qaf(11)
            ReDim resG.QgnAuxRl(11)
        End If
    End Sub

    ''' <summary>
    ''' For each month with demand, first runs the load-factor iteration at the minimum power
    ''' fiCnMin. A load factor up to 1 means the lowest stage covers the month in on/off operation.
    ''' Above 1, the month goes to proceduraMultistadio2, which modulates between minimum and
    ''' maximum power. Nmese = -1 processes all twelve months; any other value processes only that
    ''' month, without the demand check. ProceduraModulari calls it that way only for months with
    ''' positive demand. Output arrays are ByVal but share their elements with the caller.
    ''' </summary>
    Public Sub ProceduraMultistadio(ByVal WbrMax As Double, _
                              ByVal FiCnMax As Double, _
                              ByVal P1chOnMax As Double, _
                              ByVal fiCnMin As Double, _
                              ByVal P1chOnMin As Double, _
                              ByVal WbrMin As Double, _
                              ByVal QgnOut() As Double, _
                              ByVal TgnwPn() As Double, _
                              ByVal TgnTest As Double, _
                              ByVal ParametroN As Double, _
                              ByVal recuperoPn() As Double, _
                              ByVal recuperoPmin() As Double, _
                              ByVal recuperoPint() As Double, _
                              ByVal P1gnEnv As Double, _
                              ByVal KgnEnv As Double, _
                              ByVal TaGn() As Double, _
                              ByVal TaTest As Double, _
                              ByVal ParametroM As Double, _
                              ByVal P1chOff As Double, _
                              ByVal ParametroP As Double, _
                              ByVal Kbr As Double, _
                              ByVal Tgn() As Double, _
                              ByVal waf As Double, _
                              ByVal Kaf As Double, _
                              ByVal FiRef As Double, _
                              ByVal TgnwPmin() As Double, _
                              ByVal QgnIn() As Double, _
                              ByVal Qgnlt() As Double, _
                              ByVal QgnAux() As Double, _
                              ByVal QgnAuxRl() As Double, _
                              ByRef ErroreGeneratore As Boolean, _
                              ByVal Qbr() As Double, _
                              ByVal Qaf() As Double, _
                              ByVal ArrayFattoreCarico() As Double, _
                              ByVal FattoreCaricoImpostato As Boolean, _
                              ByVal Nmese As Integer)
        Dim mese As Integer
        ' Fcu is local to each call. proceduraMultistadio2 sets its element to 1 for any month it
        ' handles.
        Dim Fcu(11) As Double
        Dim Fcmese As Double
        Dim PgnEnv As Double
        Dim PchOnMin As Double
        Dim PchOnMax As Double
        Dim WgnAux As Double

        ' 11300-2 6.4.3 figura 2 __ 1° parte

        ' iniziano i passaggi della procedura *****
        If Nmese = -1 Then
            ' With Nmese -1, months without demand are skipped and keep whatever their output
            ' arrays already hold.
            For mese = 0 To 11
                ' Passo 1
                If QgnOut(mese) > 0 Then ' per ognuno dei mese
                    ' Passo 2a
                    If ErroreGeneratore Then GoTo exitProcedure

                    ' The first iteration measures the load factor against the minimum power, with
                    ' P1chOnMin and WbrMin as the coefficients. FiRef is a ByVal copy, so the
                    ' change stays inside this call, and the same value is passed on to
                    ' proceduraMultistadio2.
                    FiRef = fiCnMin

                    ' Passo 2b
                    Fcmese = EseguiIterazioneFC(1.0, 0.0, mese, _
                                                P1chOnMin, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOnMin, _
                                                P1gnEnv, KgnEnv, TaGn, TaTest, _
                                                ParametroM, PgnEnv, P1chOff, ParametroP, PchOnMax, _
                                                WbrMin, _
                                                Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, QgnAux, QgnOut, _
                                                FiRef, fiCnMin, ErroreGeneratore)

                    ' A factor up to 1 means the minimum stage alone covers the month; fiCnMin
                    ' 8,000, 720 hours and fc 0.5 give QgnIn 2,880,000. Above 1, calcolaFC has
                    ' also set ErroreGeneratore. proceduraMultistadio2 clears it first, so the
                    ' month continues on the modulating path.
                    If Fcmese <= 1 Then
                        Fcu(mese) = Fcmese
                        monostadioParte2(mese, _
                                         fiCnMin, Tgn, Fcmese, QgnIn, QgnOut, Qbr, Qaf, Qgnlt)

                    Else
                        proceduraMultistadio2(mese, FiCnMax, fiCnMin, Fcu, _
                                        P1gnEnv, KgnEnv, TgnwPn, TaGn, TgnTest, _
                                        TaTest, ParametroM, P1chOnMin, TgnwPmin, _
                                        ParametroN, P1chOnMax, recuperoPn, recuperoPmin, recuperoPint, _
                                        waf, Kaf, Tgn, Qaf, Qbr, WbrMax, _
                                        WbrMin, QgnOut, FiRef, QgnIn, _
                                        Qgnlt, QgnAux, QgnAuxRl, ErroreGeneratore)
                    End If
                End If
            Next
        Else
            ' Single-month path used by ProceduraModulari. It has no demand or error check of its
            ' own.
            FiRef = fiCnMin

            Fcmese = EseguiIterazioneFC(1.0, 0.0, Nmese, _
                                        P1chOnMin, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOnMin, _
                                        P1gnEnv, KgnEnv, TaGn, TaTest, _
                                        ParametroM, PgnEnv, P1chOff, ParametroP, PchOnMax, _
                                        WbrMin, _
                                        Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, QgnAux, QgnOut, _
                                        FiRef, fiCnMin, ErroreGeneratore)

            If Fcmese <= 1 Then
                Fcu(Nmese) = Fcmese
                monostadioParte2(Nmese, _
                                 fiCnMin, Tgn, Fcmese, QgnIn, QgnOut, Qbr, Qaf, Qgnlt)
            Else
                proceduraMultistadio2(Nmese, FiCnMax, fiCnMin, Fcu, _
                                P1gnEnv, KgnEnv, TgnwPn, TaGn, TgnTest, _
                                TaTest, ParametroM, P1chOnMin, TgnwPmin, _
                                ParametroN, P1chOnMax, recuperoPn, recuperoPmin, recuperoPint, _
                                waf, Kaf, Tgn, Qaf, Qbr, WbrMax, _
                                WbrMin, QgnOut, FiRef, QgnIn, _
                                Qgnlt, QgnAux, QgnAuxRl, ErroreGeneratore)
            End If
        End If
' The GoTo lands here when a month with demand finds ErroreGeneratore already set; the remaining
' months are not processed.
exitProcedure:
    End Sub


    ''' <summary>
    ''' Handles a month that the minimum power cannot cover. It evaluates the losses once at full
    ''' load, then iterates the mean burner power: Passi6_7 interpolates PchOnAvg and WbrAvgPst at
    ''' the current mean power, and calcola_FiCnAvg recomputes the mean power from the energy
    ''' balance, until two successive values differ by less than 0.01. It then writes input energy,
    ''' auxiliaries, Qbr and losses for the month. The ByVal arrays share their elements with the
    ''' caller.
    ''' </summary>
    Private Sub proceduraMultistadio2(ByVal mese As Integer, _
                                      ByVal FiCnMax As Double, _
                                      ByVal fiCnMin As Double, _
                                      ByVal Fcu() As Double, _
                                      ByVal P1gnEnv As Double, _
                                      ByVal KgnEnv As Double, _
                                      ByVal TgnwPn() As Double, _
                                      ByVal TaGn() As Double, _
                                      ByVal TgnTest As Double, _
                                      ByVal TaTest As Double, _
                                      ByVal ParametroM As Double, _
                                      ByVal P1chOnMin As Double, _
                                      ByVal TgnwPmin() As Double, _
                                      ByVal ParametroN As Double, _
                                      ByVal P1chOnMax As Double, _
                                      ByVal recuperoPn() As Double, _
                                      ByVal recuperoPmin() As Double, _
                                      ByVal recuperoPint() As Double, _
                                      ByVal waf As Double, _
                                      ByVal Kaf As Double, _
                                      ByVal Tgn() As Double, _
                                      ByVal Qaf() As Double, _
                                      ByVal Qbr() As Double, _
                                      ByVal WbrMax As Double, _
                                      ByVal WbrMin As Double, _
                                      ByVal QgnOut() As Double, _
                                      ByVal FiRef As Double, _
                                      ByVal QgnIn() As Double, _
                                      ByVal QgnLt() As Double, _
                                      ByVal QgnAux() As Double, _
                                      ByVal QgnAuxRl() As Double, _
                                      ByRef ErroreGeneratore As Boolean)
        Dim PchOnMin As Double
        Dim PchOnMax As Double
        Dim PgnEnv As Double
        Dim fiCnAvg(11) As Double
        Dim PchOnAvg As Double
        Dim FcMese As Double

        '11300-2 6.4.4.2 figura 3

        ErroreGeneratore = False

        ' Setting the shared Fcu element to 1 marks the month as full load. Every fc exponent then
        ' equals 1, so the losses below are full-power values and are computed once, outside the
        ' loop.
        Fcu(mese) = 1
        FcMese = Fcu(mese)

        ' Example: P1gnEnv 1, KgnEnv 0.2, water 60, ambient 20 and test temperatures 70 and 20
        ' give 1 × 0.2 × 40 / 50 = 0.16.
        PgnEnv = P1gnEnv * KgnEnv * ((TgnwPn(mese) - TaGn(mese)) / (TgnTest - TaTest)) * FcMese ^ ParametroM
        ' Example: P1chOnMin 2 with water 60 and TgnTest 70 gives 2 + (60 − 70) × 0.045 = 1.55,
        ' before the recovery is subtracted.
        PchOnMin = (P1chOnMin + (TgnwPmin(mese) - TgnTest) * 0.045) * FcMese ^ ParametroN
        PchOnMax = (P1chOnMax + (TgnwPn(mese) - TgnTest) * 0.045) * FcMese ^ ParametroN
        PchOnMin = PchOnMin - recuperoPmin(mese)
        PchOnMax = PchOnMax - recuperoPn(mese)

        ' Qaf covers all operating hours with no load factor. It stays written even if the loop
        ' below ends on an error.
        Qaf(mese) = waf * Kaf * Tgn(mese)

        Dim fiCnMinPst As Double
        Dim diff As Double

        ' On the first pass fiCnMinPst equals fiCnMin, so Passi6_7 interpolates with fraction 0:
        ' PchOnAvg equals PchOnMin and WbrAvgPst equals WbrMin. If fiCnMin is below 0.01 the loop
        ' never runs, and the results use fiCnMin with WbrAvgPst at zero.
        fiCnMinPst = fiCnMin ' iniziale ad una condizione uguale alla precedente
        diff = 0

        Dim WbrAvgPst As Double

        ' The loop runs while two successive mean powers differ by 0.01 or more; diff holds the
        ' previous value. An error from calcola_FiCnAvg makes the next pass jump out, and only Qaf
        ' has been written for the month.
        While (fiCnMinPst - diff >= 0.01) Or (diff - fiCnMinPst >= 0.01)
            If (ErroreGeneratore) Then GoTo exitProcedure
            If (fiCnMinPst <> fiCnMin) Then
                ' Both branches make the same Passi6_7 call. In the other branch fiCnMinPst equals
                ' fiCnMin, so diff receives the current value either way.
                Passi6_7(fiCnMinPst, fiCnMin, FiCnMax, PchOnAvg, _
                         PchOnMin, PchOnMax, WbrAvgPst, WbrMin, WbrMax, _
                         ErroreGeneratore)
                diff = fiCnMinPst
            Else
                Passi6_7(fiCnMinPst, fiCnMin, FiCnMax, PchOnAvg, _
                         PchOnMin, PchOnMax, WbrAvgPst, WbrMin, WbrMax, _
                         ErroreGeneratore)
                diff = fiCnMin
            End If

            fiCnMinPst = calcola_FiCnAvg(mese, _
                               QgnOut, Tgn, Qaf, _
                               PgnEnv, FiRef, _
                               Kbr, WbrAvgPst, PchOnAvg, _
                               fiCnAvg, FiCnMax, _
                               ErroreGeneratore)
        End While
        ' Results at the converged mean power: fiCnAvg 15,000 over 720 hours gives QgnIn
        ' 10,800,000. QgnLt then adds Qbr and Qaf to QgnIn minus the demand.
        fiCnAvg(mese) = fiCnMinPst
        QgnIn(mese) = fiCnAvg(mese) * Tgn(mese)
        ' Auxiliary energy counts the full fan and mean burner power: 720 × (50 + 80) = 93,600.
        ' The recovered part uses the 0.8 shares: 720 × (40 + 64) = 74,880.
        QgnAux(mese) = Tgn(mese) * (waf + WbrAvgPst)
        QgnAuxRl(mese) = Tgn(mese) * (waf * Kaf + WbrAvgPst * Kbr)
        Qbr(mese) = WbrAvgPst * Kbr * Tgn(mese)
        QgnLt(mese) = QgnIn(mese) - QgnOut(mese) + Qbr(mese) + Qaf(mese)

exitProcedure:
    End Sub

    ''' <summary>
    ''' Single-stage procedure. For each month with demand, it sets a load factor, either taken from
    ''' the manual factors or found by EseguiIterazioneFC. Passi4_5 evaluates the losses and
    ''' auxiliaries at that factor, and monostadioParte2 turns it into input energy and losses.
    ''' Months without demand are left untouched. An error in one month does not end the loop.
    ''' </summary>
    Public Sub ProceduraMonostadio(ByRef FiCn As Double, _
                          ByRef QgnOut() As Double, _
                          ByRef P1chOn As Double, _
                          ByRef TgnwPn() As Double, _
                          ByRef TgnTest As Double, _
                          ByRef ParametroN As Double, _
                          ByRef recuperoPn() As Double, _
                          ByRef P1gnEnv As Double, _
                          ByRef KgnEnv As Double, _
                          ByRef TaGn() As Double, _
                          ByRef TaTest As Double, _
                          ByRef ParametroM As Double, _
                          ByRef P1chOff As Double, _
                          ByRef ParametroP As Double, _
                          ByRef Wbr As Double, _
                          ByRef Kbr As Double, _
                          ByRef Tgn() As Double, _
                          ByRef waf As Double, _
                          ByRef Kaf As Double, _
                          ByRef FiRef As Double, _
                          ByRef QgnIn() As Double, _
                          ByRef Qgnlt() As Double, _
                          ByRef QgnAux() As Double, _
                          ByRef QgnAuxRl() As Double, _
                          ByRef Qbr() As Double, _
                          ByRef Qaf() As Double, _
                          ByRef ErroreGeneratore As Boolean, _
                          ByRef ArrayFattoreCarico() As Double, _
                          ByRef FattoreCaricoImpostato As Boolean)

        Dim mese As Integer

        Dim PchOn As Double
        Dim PgnEnv As Double
        Dim PchOff As Double
        Dim WgnAux As Double
        Dim Fcmese(11) As Double

        ' iniziano i passaggi della procedura *****
        If FattoreCaricoImpostato Then
            ' Manual factors skip the iteration. With factor 0.4, FiCn 24,000 and 720 hours, QgnIn
            ' is 6,912,000, and Passi4_5 evaluates the losses and auxiliaries at 0.4. calcolaFC is
            ' not called, so the factor raises no range error.
            For mese = 0 To 11
                If QgnOut(mese) > 0 Then
                    Passi4_5(ArrayFattoreCarico(mese), mese, P1chOn, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOn, P1gnEnv, _
                            KgnEnv, TaGn, TaTest, ParametroM, PgnEnv, _
                            P1chOff, ParametroP, PchOff, _
                            Wbr, Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, _
                            QgnAux, ErroreGeneratore)
                    monostadioParte2(mese, _
                            FiCn, Tgn, ArrayFattoreCarico(mese), QgnIn, QgnOut, Qbr, Qaf, Qgnlt)
                End If
            Next
        Else
            ' Passo 3

            'Per tutti e 12 i mesi
            For mese = 0 To 11
                If QgnOut(mese) > 0 Then
                    ' The factor is measured against FiRef, the reference power read from the XML,
                    ' while ProceduraMultistadio uses the minimum power instead. On return,
                    ' Passi4_5 has already filled Qbr, Qaf and QgnAux for the returned factor.
                    Fcmese(mese) = EseguiIterazioneFC(1.0, 0.0, mese, _
                                                      P1chOn, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOn, _
                                                    P1gnEnv, KgnEnv, TaGn, TaTest, _
                                                    ParametroM, PgnEnv, P1chOff, _
                                                    ParametroP, PchOff, Wbr, _
                                                    Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, _
                                                    QgnAux, QgnOut, FiRef, FiCn, ErroreGeneratore)

                    monostadioParte2(mese, _
                                    FiCn, Tgn, Fcmese(mese), QgnIn, QgnOut, Qbr, Qaf, Qgnlt)
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Fixed-point iteration on the load factor. It starts at fc = 1, evaluates the losses at the
    ''' current fc, recomputes fc from them, and stops once two successive values differ by less
    ''' than 0.01. Unless ErroreGeneratore is set, the final Passi4_5 call leaves Qbr, Qaf and QAuxGn
    ''' matching the returned fc.
    ''' PchOn, PgnEnv and PchOff are ByVal, so their updated values stay inside this call.
    ''' </summary>
    Private Function EseguiIterazioneFC(ByVal fc As Double, ByVal FC2 As Double, _
                                    ByVal mese As Integer, _
                                    ByVal P1chOn As Double, ByVal TgnwPn() As Double, ByVal TgnTest As Double, _
                                    ByVal ParametroN As Double, ByVal recuperoPn() As Double, ByVal PchOn As Double, _
                                    ByVal P1gnEnv As Double, ByVal KgnEnv As Double, ByVal TaGn() As Double, ByVal TaTest As Double, _
                                    ByVal ParametroM As Double, ByVal PgnEnv As Double, ByVal P1chOff As Double, _
                                    ByVal ParametroP As Double, ByVal PchOff As Double, ByVal Wbr As Double, ByVal Kbr As Double, _
                                    ByVal Tgn() As Double, ByVal waf As Double, ByVal Kaf As Double, ByVal Qbr() As Double, _
                                    ByVal Qaf() As Double, ByVal WgnAux As Double, ByVal QAuxGn() As Double, ByVal QgnOut() As Double, ByVal FiRef As Double, _
                                    ByVal FiCn As Double, ByRef ErroreGeneratore As Boolean)
        ' Linee guida: 11300-2 6.4.2 19
        While (fc - FC2 >= 0.01) Or (FC2 - fc >= 0.01)
            ' Trace: on the first pass fc is 1 and FC2 is 0, so FC2 becomes 1, the losses are
            ' taken at 1, and calcolaFC gives, say, 0.42. The second pass takes the losses at
            ' 0.42, sets FC2 to 0.42 and gets 0.415; the difference 0.005 ends the loop.
            If (fc <> 1) Then ' Questo blocco seleziona l'ultima iterazione che ha un fc <= 1
                Passi4_5(fc, mese, P1chOn, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOn, P1gnEnv, KgnEnv, TaGn, TaTest, _
                        ParametroM, PgnEnv, P1chOff, ParametroP, _
                        PchOff, Wbr, Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, _
                        QAuxGn, ErroreGeneratore)
                FC2 = fc
            Else
                ' FC2 is 0 only on the first pass, so that pass evaluates the losses at full load.
                If FC2 = 0 Then FC2 = 1
                Passi4_5(FC2, mese, P1chOn, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOn, P1gnEnv, KgnEnv, TaGn, TaTest, _
                        ParametroM, PgnEnv, P1chOff, ParametroP, _
                        PchOff, Wbr, Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, _
                        QAuxGn, ErroreGeneratore)
            End If

            ' calcolaFC sees the PchOn, PgnEnv and PchOff just updated by Passi4_5 through its
            ' ByRef parameters.
            fc = calcolaFC(mese, QgnOut, Qaf, Tgn, FiRef, PchOff, PgnEnv, FiCn, Kbr, Wbr, PchOn, ErroreGeneratore)
        End While
        Passi4_5(fc, mese, P1chOn, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOn, P1gnEnv, KgnEnv, TaGn, TaTest, _
                  ParametroM, PgnEnv, P1chOff, ParametroP, _
                  PchOff, Wbr, Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, _
                  QAuxGn, ErroreGeneratore)
        Return fc
    End Function

    ''' <summary>
    ''' Solves the monthly energy balance for the load factor, with losses in percent of FiRef:
    ''' (100·(QgnOut − Qaf)/(Tgn·FiRef) + PchOff + PgnEnv) / (100·(FiCn + Kbr·Wbr)/FiRef −
    ''' FiCn/FiRef·PchOn + PchOff). Example: 5,000,000 over 720 hours with FiCn = FiRef = 24,000
    ''' gives 28.935. Adding PchOff 0.5 and PgnEnv 1 gives 30.435, and Wbr 100 with PchOn 1.5 gives
    ''' a denominator of 99.333, so fc ≈ 0.306.
    ''' </summary>
    Private Function calcolaFC(ByVal mese As Integer, _
                               ByVal QgnOut() As Double, _
                               ByVal Qaf() As Double, _
                               ByVal Tgn() As Double, _
                               ByVal FiRef As Double, _
                               ByVal PchOff As Double, _
                               ByVal PgnEnv As Double, _
                               ByVal FiCn As Double, _
                               ByVal Kbr As Double, _
                               ByVal Wbr As Double, _
                               ByVal PchOn As Double, _
                               ByRef ErroreGeneratore As Boolean)
        Dim pQgainH2 As Double

        pQgainH2 = QgnOut(mese) - Qaf(mese)
        ' Demand no greater than Qaf returns 0 without an error.
        If pQgainH2 < 0 Then
            calcolaFC = 0
        Else
            ' Zero hours or a zero reference power also return 0 without an error.
            If Tgn(mese) > 0 And FiRef <> 0 Then
                calcolaFC = (100 * pQgainH2 / (Tgn(mese) * FiRef) + PchOff + PgnEnv) / _
                        (100 * ((FiCn + Kbr * Wbr) / FiRef) - FiCn / FiRef * PchOn + PchOff)
            Else
                calcolaFC = 0
            End If
            ' Values outside 0 to 1 set the flag but are still returned to the caller.
            If calcolaFC < 0 Then
                ErroreGeneratore = True
            End If
            If calcolaFC > 1 Then
                ErroreGeneratore = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes the month's QgnIn from the load factor, then the losses; Qbr and Qaf must already
    ''' hold this month's values. Example: 24,000 × 720 × 0.3064 = 5,294,592, so with a demand of
    ''' 5,000,000 the losses are 294,592 plus Qbr and Qaf. The ByVal arrays share their elements, so
    ''' the writes reach the caller.
    ''' </summary>
    Private Sub monostadioParte2(ByVal mese As Integer, _
                                ByVal FiCn As Double, _
                                ByVal Tgn() As Double, _
                                ByVal Fcu As Double, _
                                ByVal QgnIn() As Double, _
                                ByVal QgnOut() As Double, _
                                ByVal Qbr() As Double, _
                                ByVal Qaf() As Double, _
                                ByVal Qgnlt() As Double)

        'procede al calcolo dei flussi termici entranti, Formula (19)
        QgnIn(mese) = FiCn * Tgn(mese) * Fcu

        'procede al calcolo del fabbisogno termico lordo a carico del generatore, Formula (21)
        Qgnlt(mese) = QgnIn(mese) - QgnOut(mese) + Qbr(mese) + Qaf(mese)

    End Sub
    ''' <summary>
    ''' Evaluates the losses and auxiliaries for one month at load factor fc and writes them into
    ''' the ByRef outputs. Nothing changes while ErroreGeneratore is set, so the outputs keep their
    ''' earlier values. Example: P1chOn 1.5, water 60, TgnTest 70, N 0.05 and fc 0.5 give (1.5 −
    ''' 0.45) × 0.5^0.05 ≈ 1.014 before recovery.
    ''' </summary>
    Private Sub Passi4_5(ByRef fc As Double, _
                         ByVal mese As Integer, _
                         ByRef P1chOn As Double, _
                         ByRef TgnwPn() As Double, ByRef TgnTest As Double, _
                         ByRef ParametroN As Double, ByRef recuperoPn() As Double, _
                         ByRef PchOn As Double, _
                         ByRef P1gnEnv As Double, ByRef KgnEnv As Double, ByRef TaGn() As Double, ByRef taTest As Double, _
                         ByRef ParametroM As Double, ByRef PgnEnv As Double, _
                         ByRef P1chOff As Double, _
                         ByRef ParametroP As Double, ByRef PchOff As Double, _
                         ByRef Wbr As Double, ByRef Kbr As Double, _
                         ByRef Tgn() As Double, _
                         ByRef waf As Double, ByRef Kaf As Double, _
                         ByRef Qbr() As Double, ByRef Qaf() As Double, ByRef WgnAux As Double, _
                         ByRef QAuxGn() As Double, _
                         ByRef ErroreGeneratore As Boolean)
        ' Passo 4 per ogni mese di utilizzo. Formula (15)
        If Not (ErroreGeneratore) Then
            ' 11300-2 6.4.2 prospetto I
            PchOn = (P1chOn + (TgnwPn(mese) - TgnTest) * 0.045) * fc ^ ParametroN

            PchOn = PchOn - recuperoPn(mese) ' sottraggo il recupero

            'Passo5
            PgnEnv = P1gnEnv * KgnEnv * ((TgnwPn(mese) - TaGn(mese)) / (TgnTest - taTest)) * fc ^ ParametroM
            ' PchOff uses the same temperature ratio as PgnEnv; a ratio of 0.8 with P1chOff 0.5 at
            ' fc 1 gives 0.4.
            PchOff = P1chOff * ((TgnwPn(mese) - TaGn(mese)) / (TgnTest - taTest)) * fc ^ ParametroP

            Qbr(mese) = Wbr * Kbr * Tgn(mese) * fc  '11300-2 6.4.2
            Qaf(mese) = waf * Kaf * Tgn(mese) * fc
            ' QAuxGn counts the full burner and fan power, while Qbr and Qaf keep only the Kbr and
            ' Kaf shares.
            WgnAux = Wbr + waf  '11300-2 6.4.2 Formula (7)
            QAuxGn(mese) = WgnAux * Tgn(mese) * fc
        End If
    End Sub

    ''' <summary>
    ''' Linear interpolation between minimum and maximum power. fiCnAvg 16,000 between 8,000 and
    ''' 24,000 gives fraction 0.5, so PchOnMin 1.55 and PchOnMax 1.0 give 1.275, and WbrMin 60 and
    ''' WbrMax 100 give 80. Only PchOnAvg and WbrAvg are written, and nothing happens while the
    ''' error flag is set.
    ''' </summary>
    Private Sub Passi6_7(ByRef fiCnAvg As Double, ByRef fiCnMin As Double, ByRef FiCnMax As Double, _
                          ByRef PchOnAvg As Double, ByRef PchOnMin As Double, ByRef PchOnMax As Double, _
                          ByRef WbrAvg As Double, ByRef WbrMin As Double, ByRef WbrMax As Double, _
                          ByRef ErroreGeneratore As Boolean)

        If Not (ErroreGeneratore) Then
            ' 11300-2 6.4.3
            ' Passo 6a
            Dim fraz As Double
            fraz = (fiCnAvg - fiCnMin) / (FiCnMax - fiCnMin)
            ' Passo 6b
            PchOnAvg = PchOnMin + (PchOnMax - PchOnMin) * fraz ' quota potenza elettrica media assorbita dalla caldaia. Formula (23),(24),(25)
            WbrAvg = WbrMin + (WbrMax - WbrMin) * fraz ' quota consumo elettrico medio al bruciatore
        End If
    End Sub

    ''' <summary>
    ''' Spreads the demand over Nt identical modules according to SistemaModulare. Code 0 multiplies
    ''' minimum and maximum power by Nt and runs the multi-stage procedure on all months. Codes 1
    ''' and 2 first find a group load factor for each month, turn it into a number of active
    ''' modules, and run that month through the multi-stage procedure with the active modules'
    ''' power. Other codes do nothing. The power parameters are ByRef and are rewritten here.
    ''' </summary>
    Public Sub ProceduraModulari(ByRef WbrMax As Double, ByRef FiCnMax As Double, _
                          ByRef P1chOnMax As Double, ByRef fiCnMin As Double, ByRef P1chOnMin As Double, _
                          ByRef WbrMin As Double, ByRef QgnOut() As Double, ByRef TgnwPn() As Double, _
                          ByRef TgnTest As Double, ByRef ParametroN As Double, ByRef recuperoPn() As Double, ByRef recuperoPmin() As Double, ByRef recuperoPint() As Double, _
                          ByRef P1gnEnv As Double, ByRef KgnEnv As Double, ByRef TaGn() As Double, ByRef TaTest As Double, _
                          ByRef ParametroM As Double, ByRef P1chOff As Double, ByRef ParametroP As Double, ByRef Kbr As Double, _
                          ByRef Tgn() As Double, ByRef waf As Double, ByRef Kaf As Double, ByRef FiRef As Double, _
                          ByRef TgnwPmin() As Double, ByRef ErroreGeneratore As Boolean, ByRef Nt As Integer, _
                          ByRef SistemaModulare As Integer, ByRef ArrayFattoreCaricoManuale() As Double, _
                          ByRef QgnIn() As Double, ByRef Qgnlt() As Double, ByRef QgnAux() As Double, ByRef QgnAuxRl() As Double, ByRef Qbr() As Double, ByRef Qaf() As Double, ByRef FattoreCaricoManuale As Boolean, ByVal Nmese As Integer)

        Dim mese As Integer
        ' Single-module power kept aside, because FiCnMax is reassigned every month.
        Dim FiCnMaxKWSavedforCycle As Double
        Dim PchOnMax As Double
        Dim PchOn As Double
        Dim PgnEnv As Double
        Dim PchOff As Double
        Dim WgnAux As Double
        Dim Fcmodulante(11) As Double
        Dim nModuliAccesi(11) As Integer

        ' 11300-2 6.4.4 Figura 4
        Select Case SistemaModulare
            Case 0 'Monostadio Sovrapposti
                ' Example: Nt 3 with 24,000 and 8,000 gives 72,000 and 24,000.
                FiCnMax = FiCnMax * Nt
                fiCnMin = fiCnMin * Nt
                ProceduraMultistadio(WbrMax, FiCnMax, P1chOnMax, fiCnMin, P1chOnMin, WbrMin, QgnOut, TgnwPn, TgnTest, ParametroN, recuperoPn, recuperoPmin, recuperoPint, P1gnEnv, KgnEnv, TaGn, TaTest, ParametroM, P1chOff, ParametroP, Kbr, Tgn, waf, Kaf, FiRef, TgnwPmin, QgnIn, Qgnlt, QgnAux, QgnAuxRl, ErroreGeneratore, Qbr, Qaf, ArrayFattoreCaricoManuale, FattoreCaricoManuale, -1)

            Case 1 ' parallelo
                FiCnMaxKWSavedforCycle = FiCnMax
                For mese = 0 To 11
                    If QgnOut(mese) > 0 Then
                        If ErroreGeneratore Then
                            GoTo exitProcedure
                        End If
                        FiCnMax = FiCnMaxKWSavedforCycle
                        FiCnMax = FiCnMax * Nt ' Presumo che essendo monostadio lavoro con i KW Massimi del gruppo di generatori
                        PchOnMax = P1chOnMax
                        ' The group's full power serves as both capacity and reference, so fc is
                        ' the share of the group's full-power energy.
                        FiRef = FiCnMax
                        Fcmodulante(mese) = EseguiIterazioneFC(1.0, 0.0, mese, _
                                        PchOnMax, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOn, _
                                            P1gnEnv, KgnEnv, TaGn, TaTest, _
                                        ParametroM, PgnEnv, P1chOff, ParametroP, PchOff, _
                                            WbrMax, _
                                        Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, QgnAux, QgnOut, _
                                            FiRef, FiCnMax, ErroreGeneratore)

                        ' Int truncates. With Nt 4, fc 0.6 gives Int(3.4) = 3 modules, fc 0.75
                        ' gives 4, and fc 1 gives 5, capped at 4. Any month processed here keeps
                        ' at least one module on.
                        nModuliAccesi(mese) = Int(Nt * Fcmodulante(mese) + 1)
                        If nModuliAccesi(mese) > Nt Then
                            nModuliAccesi(mese) = Nt
                        End If
                        FiCnMax = FiCnMaxKWSavedforCycle * nModuliAccesi(mese)
                        ' Only this month runs (Nmese = mese). The active modules' power is the
                        ' maximum, and the unscaled fiCnMin is the minimum.
                        ProceduraMultistadio(WbrMax, FiCnMax, PchOnMax, fiCnMin, P1chOnMin, WbrMin, QgnOut, TgnwPn, TgnTest, ParametroN, recuperoPn, recuperoPmin, recuperoPint, P1gnEnv, KgnEnv, TaGn, TaTest, ParametroM, P1chOff, ParametroP, Kbr, Tgn, waf, Kaf, FiRef, TgnwPmin, _
                                              QgnIn, _
                                            Qgnlt, QgnAux, QgnAuxRl, ErroreGeneratore, _
                                            Qbr, Qaf, _
                                            ArrayFattoreCaricoManuale, FattoreCaricoManuale, mese)
                    End If
                Next
            Case 2 'Sovrapposti monostadio
                FiCnMaxKWSavedforCycle = FiCnMax
                PchOnMax = P1chOnMax
                For mese = 0 To 11
                    If QgnOut(mese) > 0 Then
                        ' Here the group factor is measured against the sum of minimum powers,
                        ' with the minimum-power coefficient, which is then also passed on as the
                        ' maximum-power coefficient. Unlike code 1, this loop does not stop on
                        ' ErroreGeneratore.
                        FiCnMax = fiCnMin * Nt ' Presumo che essendo monostadio lavoro con i KW Massimi del gruppo di generatori
                        PchOnMax = P1chOnMin
                        FiRef = FiCnMax
                        Fcmodulante(mese) = EseguiIterazioneFC(1.0, 0.0, mese, _
                                        PchOnMax, TgnwPn, TgnTest, ParametroN, recuperoPn, PchOn, _
                                            P1gnEnv, KgnEnv, TaGn, TaTest, _
                                        ParametroM, PgnEnv, P1chOff, ParametroP, PchOff, _
                                            WbrMax, _
                                        Kbr, Tgn, waf, Kaf, Qbr, Qaf, WgnAux, QgnAux, QgnOut, _
                                            FiRef, FiCnMax, ErroreGeneratore)


                        nModuliAccesi(mese) = Int(Nt * Fcmodulante(mese) + 1)
                        If nModuliAccesi(mese) > Nt Then
                            nModuliAccesi(mese) = Nt
                        End If
                        FiCnMax = FiCnMaxKWSavedforCycle * nModuliAccesi(mese)
                        ProceduraMultistadio(WbrMax, FiCnMax, P1chOnMax, fiCnMin, P1chOnMin, WbrMin, QgnOut, TgnwPn, TgnTest, ParametroN, recuperoPn, recuperoPmin, recuperoPint, P1gnEnv, KgnEnv, TaGn, TaTest, ParametroM, P1chOff, ParametroP, Kbr, Tgn, waf, Kaf, FiRef, TgnwPmin, _
                                    QgnIn, _
                                    Qgnlt, QgnAux, QgnAuxRl, ErroreGeneratore, _
                                    Qbr, Qaf, _
                                    ArrayFattoreCaricoManuale, FattoreCaricoManuale, mese)
                    End If
                Next
        End Select
exitProcedure:
    End Sub

    ''' <summary>
    ''' Mean burner power from the energy balance: ((QgnOut − Qaf)/Tgn + PgnEnv/100·FiRef −
    ''' Kbr·WbrAvg) / (1 − PchOnAvg/100). Example: 10,000,000 − 28,800 over 720 hours is 13,848.9.
    ''' PgnEnv 0.16 with FiRef 8,000 adds 12.8, and Kbr·WbrAvg 64 is subtracted. Dividing by 0.98725
    ''' gives about 13,975.9.
    ''' </summary>
    Private Function calcola_FiCnAvg(ByVal mese As Integer, _
                                      ByVal QgnOut() As Double, _
                                      ByVal Tgn() As Double, _
                                      ByVal Qaf() As Double, _
                                      ByVal PgnEnv As Double, _
                                      ByVal FiRef As Double, _
                                      ByVal Kbr As Double, _
                                      ByVal WbrAvg As Double, _
                                      ByVal PchOnAvg As Double, _
                                      ByVal fiCnAvg() As Double, _
                                      ByVal FiCnMax As Double, _
                                      ByRef ErroreGeneratore As Boolean)
        ' 11300-2 6.4.3 Figura 2
        ' Passo 7 per ogni mese
        If (QgnOut(mese) - Qaf(mese)) < 0 Then
            ' Demand below Qaf sets the flag and returns the function's default, 0.
            ErroreGeneratore = True
        Else
            calcola_FiCnAvg = (((QgnOut(mese) - Qaf(mese)) / Tgn(mese) + PgnEnv / 100 * FiRef - Kbr * WbrAvg) / (1 - PchOnAvg / 100))
            ' Results below 0 or above FiCnMax set the flag and are stored in fiCnAvg(mese), whose
            ' elements are shared with proceduraMultistadio2. The value is still returned.
            If calcola_FiCnAvg < 0 Or calcola_FiCnAvg > FiCnMax Then
                ErroreGeneratore = True
                fiCnAvg(mese) = calcola_FiCnAvg
            End If
        End If
    End Function


    ''' <summary>
    ''' Condensing recovery of condensing generators (analytical method) for the month, in percentage
    ''' points of the burner power taken off the flue losses, at nominal, minimum and intermediate
    ''' power. The intermediate point uses return TempRitornoAcquaPint, with ΔT and O2 interpolated at
    ''' the mean power between fiCnMin and FiCn. Hi is in kWh per fuel unit, as the stoichiometric
    ''' volumes.
    ''' </summary>
    Private Sub calcolaFattoreRecupero(ByVal mese As Integer, ByVal FiCn As Double, ByVal fiCnMin As Double, ByVal tipoGeneratore As Integer,
                                       ByVal TempRitornoAcquaPmin() As Double, ByVal TempRitornoAcquaPn() As Double, ByVal TempRitornoAcquaPint() As Double,
                                       ByVal DtWfl As Double, ByVal O2flDry As Double, ByVal DtWflMin As Double, ByVal O2flDryMin As Double,
                                       ByVal VflStDry As Double, ByVal MH2OSt As Double, ByVal VairStDry As Double, ByVal TaGn() As Double,
                                       ByVal Humair As Double, ByVal Humfl As Double, ByVal Hi As Double,
                                       ByVal recuperoPn() As Double, ByVal recuperoPmin() As Double, ByVal recuperoPint() As Double)
        Dim Ta As Double = 0
        ' Ta stays 0 when no ambient temperatures were given.
        If TaGn IsNot Nothing Then Ta = TaGn(mese)

        ' The flue gas temperature is the return temperature plus the flue-to-water difference;
        ' for example, 30 + 5 = 35.
        recuperoPn(mese) = recuperoCondensazione(TempRitornoAcquaPn(mese) + DtWfl, O2flDry, VflStDry, MH2OSt, VairStDry, Ta, Humair, Humfl, Hi)

        If tipoGeneratore = 0 Then
            ' Single-stage generator: one operating point.
            recuperoPmin(mese) = recuperoPn(mese)
            recuperoPint(mese) = recuperoPn(mese)
        Else
            recuperoPmin(mese) = recuperoCondensazione(TempRitornoAcquaPmin(mese) + DtWflMin, O2flDryMin, VflStDry, MH2OSt, VairStDry, Ta, Humair, Humfl, Hi)
            Dim frazione As Double = 1
            ' The midpoint power gives a fraction of exactly 0.5 whenever FiCn exceeds fiCnMin;
            ' for example, (16,000 − 8,000) / 16,000. ΔT values of 5 and 3 then give 4. Otherwise
            ' the fraction stays 1 and the nominal ΔT and O2 are used.
            If FiCn > fiCnMin Then frazione = ((FiCn + fiCnMin) / 2 - fiCnMin) / (FiCn - fiCnMin)
            Dim DtInt As Double = DtWflMin + (DtWfl - DtWflMin) * frazione
            Dim O2Int As Double = O2flDryMin + (O2flDry - O2flDryMin) * frazione
            recuperoPint(mese) = recuperoCondensazione(TempRitornoAcquaPint(mese) + DtInt, O2Int, VflStDry, MH2OSt, VairStDry, Ta, Humair, Humfl, Hi)
        End If
    End Sub

    ''' <summary>
    ''' Latent heat recovered [% of Hi] with flue gas at Tfl and O2 on dry flue gas, combustion air at
    ''' Ta with relative humidity Humair and flue gas leaving at Humfl (% or fraction). Condensate =
    ''' combustion vapour + air moisture - vapour left in the flue gas.
    ''' </summary>
    Private Function recuperoCondensazione(ByVal Tfl As Double, ByVal O2 As Double, ByVal VflStDry As Double, ByVal MH2OSt As Double,
                                           ByVal VairStDry As Double, ByVal Ta As Double, ByVal Humair As Double, ByVal Humfl As Double, ByVal Hi As Double) As Double
        Const O2Aria As Double = 20.94
        ' No recovery is returned without a positive Hi and flue volume, or when O2 is negative or
        ' not below O2Aria.
        If Hi <= 0 OrElse VflStDry <= 0 OrElse O2 < 0 OrElse O2 >= O2Aria Then Return 0
        ' The actual dry flue volume grows with excess air: O2 at 3 turns a stoichiometric 10 into
        ' 10 × 20.94 / 17.94 ≈ 11.672.
        Dim Vfl As Double = VflStDry * O2Aria / (O2Aria - O2)
        ' The excess air equals the extra flue volume, so in that example the air is VairStDry
        ' plus 1.672.
        Dim Vair As Double = VairStDry + (Vfl - VflStDry)
        Dim mCondensa As Double = MH2OSt + Vair * umiditaAssoluta(Ta, Humair) - Vfl * umiditaAssoluta(Tfl, Humfl)
        ' Flue gas that can still hold all the water gives no condensate and no recovery.
        If mCondensa <= 0 Then Return 0
        ' Condensation heat at flue gas temperature [kWh/kg].
        Dim r As Double = (2501 - 2.361 * Tfl) / 3600
        ' Percentage of Hi to four decimals. 0.8 of condensate with r ≈ 0.672 at 35 and Hi 9.45
        ' gives about 5.687.
        Return Math.Round(mCondensa * r / Hi * 100, 4)
    End Function

    ''' <summary>
    ''' Water vapour per normal m³ of dry gas [kg/m³] at T [°C] and relative humidity UR, with the
    ''' Magnus saturation pressure at atmospheric pressure.
    ''' </summary>
    Private Function umiditaAssoluta(ByVal T As Double, ByVal UR As Double) As Double
        Const pAtm As Double = 101325
        ' Values above 1 are read as percentages, so 50 becomes 0.5, while 1 itself means
        ' saturation.
        Dim phi As Double = If(UR > 1, UR / 100, UR)
        ' Example at 20 with 50%: saturation is about 2,333 Pa, so the vapour pressure is about
        ' 1,167 Pa.
        Dim pv As Double = phi * 610.94 * Math.Exp(17.625 * T / (T + 243.04))
        ' The cap keeps pAtm − pv positive at temperatures where saturation would reach
        ' atmospheric pressure.
        If pv >= pAtm Then pv = pAtm * 0.999
        ' pv / (pAtm − pv) is the vapour-to-dry-gas volume ratio, and the factor 18.015 / 22.414
        ' turns it into the unit given above. The example at 20 and 50% gives about 0.00936.
        Return pv / (pAtm - pv) * 18.015 / 22.414
    End Function

End Module
