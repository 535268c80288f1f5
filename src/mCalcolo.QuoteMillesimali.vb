' Computes, for every zone, thousandth shares for domestic hot water, ventilation, lighting,
' cooling, heating and transport, and holds helpers that rebuild energy-carrier consumption XML,
' check generator sizing, subtract zone generator output from building-level monthly values and
' prepare climate data. All routines read and write the shared DatiC and DClimatici state.
' CalcoloQuoteMillesimali expects DatiC.ZoneT to be filled already, and every XML Zona guid must
' be a key of it. Option Compare Text makes string tests such as = "True" case-insensitive.
Option Compare Text

Imports System.Math
Imports Chilkat
Imports IXDEZA.Elaborazione_Progetto.Sistemi.GeneratoreACS
Imports IXDEZA.Elaborazione_Progetto.Sistemi.Fabbisogno

Partial Module mCalcolo

    'XML 

#Region "mod.quote etc...."

    ''' <summary>
    ''' Runs six passes, one per service; each pass first builds one or two denominators, then walks
    ''' the Zona nodes. For each zone it stores the entered share in both QMInserita and QM, and
    ''' stores computed shares as numerator / denominator * 1000, rounded to 4 decimals, in QMCalc
    ''' and QMEl. Example: a zone numerator of 2500 over a total of 10000 gives 250.0.
    ''' </summary>
    Public Sub CalcoloQuoteMillesimali(xmlprog As Chilkat.Xml)
        Dim pZona As Chilkat.Xml
        Dim cGuid As String
        Dim valoreUtilizzo As Double
        Dim qM As Double
        Dim SumQgnoutUtilizzoACS As Double
        Dim SumQgnoutUtilizzoRaff As Double
        Dim SumQgnoutUtilizzoRisc As Double
        Dim sw As Boolean
        Dim qMillesimaleInserita As Double
        Dim i As Int32
        Dim zona As KeyValuePair(Of String, Fzone)
        Dim QmC As Double
        Dim QmEl As Double

        'Calcolo del Fabbisogno Energetico Annuale Acs della Zona (fabbisogno + Trasmissione + Regolazione)
        '1) AMBITO ACS
        'Somma di Qgnout riferito alla destinazione d'uso
        SumQgnoutUtilizzoRisc = 0
        ' The QMCalc denominator for hot water is the building-level monthly QhW1 total over 12
        ' months, not a sum over zones.
        For i = 0 To 11
            SumQgnoutUtilizzoRisc += DatiC.IACS.QhW1(i)
        Next
        'Somma del Fabbisogno delle zone servite per l'impianto installato sull'edificio per l'ACS
        SumQgnoutUtilizzoACS = 0
        ' The QMEl denominator adds the hot water Qgnout of every zone, autonomous ones included.
        For Each zona In DatiC.ZoneT
            For i = 0 To 11
                SumQgnoutUtilizzoACS += zona.Value.FabbACS.Qgnout(i)
            Next
        Next

        ' Only the Zona siblings under the first Edificio are visited; NextSibling returns Nothing
        ' after the last one, which ends the loop.
        pZona = xmlprog.FindChild("Edifici|Edificio|Zone|Zona")
        Do While Not pZona Is Nothing
            ' Every later access indexes DatiC.ZoneT by this guid, so an XML zone without a
            ' matching entry stops the calculation.
            cGuid = pZona.GetAttrValue("guid")
            valoreUtilizzo = LoadNum(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Acqua_Calda_Sanitaria|Quota_Millesimale"))
            ' A zone with its own plant bears the whole cost, so its entered share is overridden
            ' to 1000 whatever the XML says.
            If DatiC.ZoneT(cGuid).FabbACS.Impianto_Autonomo Then
                valoreUtilizzo = 1000
            End If
            qM = 0
            For i = 0 To 11
                qM += DatiC.ZoneT(cGuid).FabbACS.Qgnout(i)
            Next
            QmC = 0
            QmEl = 0

            ' A zero denominator leaves the share at 0 instead of dividing by zero.
            If SumQgnoutUtilizzoRisc <> 0 Then QmC = Round(qM / SumQgnoutUtilizzoRisc * 1000, 4)
            If SumQgnoutUtilizzoACS <> 0 Then QmEl = Round(qM / SumQgnoutUtilizzoACS * 1000, 4)
            DatiC.ZoneT(cGuid).FabbACS.QMill.QMInserita = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbACS.QMill.QM = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbACS.QMill.QMCalc = QmC
            DatiC.ZoneT(cGuid).FabbACS.QMill.QMEl = QmEl
            pZona = pZona.NextSibling

        Loop
        'Calcolo del Fabbisogno Energetico Annuale della Zona (fabbisogno + Trasmissione + Regolazione)
        '2) AMBITO VENTILAZIONE
        'Somma di Qgnout riferito alla destinazione d'uso
        SumQgnoutUtilizzoRaff = 0
        ' Both sums take the same QveSup values from non-autonomous zones only, so QMCalc and QMEl
        ' come out equal. Example: non-autonomous zones of 300 and 700 give the first zone 300.
        SumQgnoutUtilizzoRisc = 0
        For Each zona In DatiC.ZoneT
            If Not zona.Value.FabbVent.ImpiantoAutonomo Then
                SumQgnoutUtilizzoRaff += zona.Value.ScambiH.QveSup
                SumQgnoutUtilizzoRisc += zona.Value.ScambiH.QveSup
            End If
        Next

        pZona = xmlprog.FindChild("Edifici|Edificio|Zone|Zona")
        Do While Not pZona Is Nothing
            cGuid = pZona.GetAttrValue("guid")

            ' Here the autonomous flag is read from the XML text, not from FabbVent. An autonomous
            ' zone still gets a computed share of its QveSup over the non-autonomous total.
            If IIf(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Ventilazione|Impianto_Autonomo") = "True", True, False) Then
                valoreUtilizzo = 1000
            Else
                valoreUtilizzo = LoadNum(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Ventilazione|Quota_Millesimale"))
            End If

            qM = 0
            QmC = 0
            QmEl = 0
            qM = DatiC.ZoneT(cGuid).ScambiH.QveSup
            If SumQgnoutUtilizzoRaff <> 0 Then QmC = Round(qM / SumQgnoutUtilizzoRaff * 1000, 4)
            If SumQgnoutUtilizzoRisc <> 0 Then QmEl = Round(qM / SumQgnoutUtilizzoRisc * 1000, 4)
            DatiC.ZoneT(cGuid).FabbVent.QMill.QMInserita = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbVent.QMill.QM = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbVent.QMill.QMCalc = QmC
            DatiC.ZoneT(cGuid).FabbVent.QMill.QMEl = QmEl

            pZona = pZona.NextSibling
        Loop

        QmC = 0
        QmEl = 0
        qM = 0
        qMillesimaleInserita = 0
        SumQgnoutUtilizzoACS = 0
        ' Lighting splits by floor area: zone SUL over building SUL, and the same value is stored
        ' in QMCalc and QMEl. The entered share is never overridden here.
        SumQgnoutUtilizzoRisc = DatiC.IDim.SUL
        pZona = xmlprog.FindChild("Edifici|Edificio|Zone|Zona")
        Do While Not pZona Is Nothing
            cGuid = pZona.GetAttrValue("guid")
            QmC = 0
            qM = 0
            qMillesimaleInserita = LoadNum(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Illuminazione|Quota_Millesimale"))
            qM = DatiC.ZoneT(cGuid).DDim.SUL
            If SumQgnoutUtilizzoRisc <> 0 Then QmC = Round(qM / SumQgnoutUtilizzoRisc * 1000, 4)
            DatiC.ZoneT(cGuid).Fill.QMill.QMInserita = qMillesimaleInserita
            DatiC.ZoneT(cGuid).Fill.QMill.QM = qMillesimaleInserita
            DatiC.ZoneT(cGuid).Fill.QMill.QMCalc = QmC
            DatiC.ZoneT(cGuid).Fill.QMill.QMEl = QmC
            pZona = pZona.NextSibling
        Loop


        QmC = 0
        QmEl = 0
        qM = 0
        qMillesimaleInserita = 0
        valoreUtilizzo = 0
        SumQgnoutUtilizzoACS = 0
        SumQgnoutUtilizzoRisc = 0

        'Calcolo del Fabbisogno Energetico Annuale della Zona (fabbisogno + Trasmissione + Regolazione)
        '2) AMBITO RAFFRESCAMENTO
        'Somma di Qgnout riferito alla destinazione d'uso
        SumQgnoutUtilizzoRaff = 0
        ' Cooling uses the building Qc1 monthly total for QMCalc and the sum of every zone's
        ' cooling Qgnout for QMEl.
        For i = 0 To 11
            SumQgnoutUtilizzoRaff += DatiC.IRaff.Qc1(i)
        Next

        For Each zona In DatiC.ZoneT
            For i = 0 To 11
                SumQgnoutUtilizzoRisc += zona.Value.FabbRaff.Qgnout(i)
            Next
        Next
        pZona = xmlprog.FindChild("Edifici|Edificio|Zone|Zona")
        Do While Not pZona Is Nothing
            cGuid = pZona.GetAttrValue("guid")
            ' IIf returns an Object, which is converted to Boolean; a missing or different
            ' Presente value gives False.
            sw = IIf(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Presente") = "True", True, False)
            QmC = 0
            QmEl = 0
            qM = 0
            'ricerco valore inserito nella maschera per assegnarlo al record esistente
            If DatiC.ZoneT(cGuid).FabbRaff.Impianto_Autonomo Then
                valoreUtilizzo = 1000
            Else
                valoreUtilizzo = LoadNum(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Raffrescamento|Quota_Millesimale"))
            End If

            For i = 0 To 11
                qM += DatiC.ZoneT(cGuid).FabbRaff.Qgnout(i)
            Next
            ' An autonomous cooling plant forces QMCalc to 1000 instead of using a ratio.
            If DatiC.ZoneT(cGuid).FabbRaff.Impianto_Autonomo Then
                QmC = 1000
            Else
                If SumQgnoutUtilizzoRaff <> 0 Then QmC = Round(qM / SumQgnoutUtilizzoRaff * 1000, 4)
            End If

            If SumQgnoutUtilizzoRisc <> 0 Then QmEl = Round(qM / SumQgnoutUtilizzoRisc * 1000, 4)

            ' This runs after the autonomous override, so a zone without cooling gets 0 even when
            ' it is marked autonomous.
            If Not sw Then QmC = 0
            DatiC.ZoneT(cGuid).FabbRaff.QMill.QMInserita = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbRaff.QMill.QM = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbRaff.QMill.QMCalc = QmC
            DatiC.ZoneT(cGuid).FabbRaff.QMill.QMEl = QmEl
            pZona = pZona.NextSibling
        Loop

        qM = 0
        qMillesimaleInserita = 0
        valoreUtilizzo = 0
        QmC = 0
        QmEl = 0
        SumQgnoutUtilizzoRisc = 0
        SumQgnoutUtilizzoRaff = 0

        'Calcolo del Fabbisogno Energetico Annuale della Zona (fabbisogno + Trasmissione + Regolazione)
        '3) AMBITO RISCALDAMENTO
        'Somma di Qgnout riferito alla destinazione d'uso
        SumQgnoutUtilizzoRisc = 0
        For Each zona In DatiC.ZoneT
            For i = 0 To 11
                If Not zona.Value.FabbRisc.Impianto_Autonomo Then
                    ' Heating demand is Qgnout plus Qve_vmc for each month. Only non-autonomous
                    ' zones count, and both sums receive the same amounts, so QMCalc equals QMEl.
                    SumQgnoutUtilizzoRisc = SumQgnoutUtilizzoRisc + zona.Value.FabbRisc.Qgnout(i) + zona.Value.FabbRisc.Qve_vmc(i)
                    SumQgnoutUtilizzoRaff = SumQgnoutUtilizzoRaff + zona.Value.FabbRisc.Qgnout(i) + zona.Value.FabbRisc.Qve_vmc(i)
                End If
            Next
        Next

        pZona = xmlprog.FindChild("Edifici|Edificio|Zone|Zona")
        Do While Not pZona Is Nothing
            cGuid = pZona.GetAttrValue("guid")

            If DatiC.ZoneT(cGuid).FabbRisc.Impianto_Autonomo Then
                valoreUtilizzo = 1000
            Else
                valoreUtilizzo = LoadNum(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Riscaldamento|Quota_Millesimale"))
            End If

            qM = 0
            For i = 0 To 11
                ' The numerator includes autonomous zones too, so their computed share is measured
                ' against the non-autonomous total.
                qM = qM + DatiC.ZoneT(cGuid).FabbRisc.Qgnout(i) + DatiC.ZoneT(cGuid).FabbRisc.Qve_vmc(i)
            Next
            QmC = 0
            QmEl = 0
            If SumQgnoutUtilizzoRisc <> 0 Then QmC = Round(qM / SumQgnoutUtilizzoRisc * 1000, 4)
            If SumQgnoutUtilizzoRaff <> 0 Then QmEl = Round(qM / SumQgnoutUtilizzoRaff * 1000, 4)
            DatiC.ZoneT(cGuid).FabbRisc.QMill.QMInserita = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbRisc.QMill.QM = valoreUtilizzo
            DatiC.ZoneT(cGuid).FabbRisc.QMill.QMCalc = QmC
            DatiC.ZoneT(cGuid).FabbRisc.QMill.QMEl = QmEl
            pZona = pZona.NextSibling
        Loop

        QmEl = 0
        QmC = 0
        valoreUtilizzo = 0
        qM = 0
        qMillesimaleInserita = 0
        SumQgnoutUtilizzoRisc = 0
        SumQgnoutUtilizzoRaff = 0

        ' Transport follows the lighting pattern, using zone SUT over building SUT.
        SumQgnoutUtilizzoRisc = DatiC.IDim.SUT
        pZona = xmlprog.FindChild("Edifici|Edificio|Zone|Zona")
        Do While Not pZona Is Nothing
            cGuid = pZona.GetAttrValue("guid")

            QmC = 0
            qM = 0
            qMillesimaleInserita = LoadNum(XMLValueFromPath(pZona, "Dati_Generali|Servizi_Inclusi|Trasporto|Quota_Millesimale"))
            qM = DatiC.ZoneT(cGuid).DDim.SUT
            If SumQgnoutUtilizzoRisc <> 0 Then QmC = Round(qM / SumQgnoutUtilizzoRisc * 1000, 4)
            DatiC.ZoneT(cGuid).FTrasp.QMill.QMInserita = qMillesimaleInserita
            DatiC.ZoneT(cGuid).FTrasp.QMill.QM = qMillesimaleInserita
            DatiC.ZoneT(cGuid).FTrasp.QMill.QMCalc = QmC
            DatiC.ZoneT(cGuid).FTrasp.QMill.QMEl = QmC
            pZona = pZona.NextSibling
        Loop
    End Sub
#End Region

    ''' <summary>
    ''' Builds a Vettore_Energetico node carrying codiceV and descrizioneV, with Riscaldamento and
    ''' Acqua_Calda_Sanitaria children and a Raffrescamento child when present. Each child lists the
    ''' input carriers whose Combustibile_id192 equals codiceV, or Presente False when none matches.
    ''' Every match appends its own Presente/Combustibile_Consumo pair, so duplicate codes produce
    ''' repeated pairs.
    ''' </summary>
    Private Sub SistemaVettoriX10200(xnIn As Xml, XnOut As Xml, codiceV As Integer, descrizioneV As String)
        Dim xNodeIn As Chilkat.Xml = xnIn.FindChild("Consumo_Combustibile_Riscaldamento|Vettore_Energetico")
        Dim xNodeOut As Chilkat.Xml = XnOut.NewChild("Vettore_Energetico", "")
        xNodeOut.AddAttribute("id", codiceV)
        xNodeOut.AddAttribute("Descrizione", descrizioneV)

        Dim xnNodeOut As Xml = xNodeOut.NewChild("Riscaldamento", "")

        Dim trovato As Boolean = False
        While Not xNodeIn Is Nothing
            ' Combustibile_id192 is parsed with LoadNum and converted to Integer before comparing
            ' it with codiceV.
            If CType(LoadNum(xNodeIn.FindChild("Combustibile_id192").Content), Integer) = codiceV Then
                trovato = True
                xnNodeOut.NewChild("Presente", "True")
                Dim quantita As Single = LoadNum(xNodeIn.FindChild("Combustibile_Consumo").Content)
                ' For code 0 the electricity consumption of the service is added to the fuel
                ' quantity. Example: fuel 120 plus electricity 30 writes 150.
                If codiceV = 0 Then quantita += LoadNum(xnIn.FindChild("Consumo_Energia_Elettrica_Riscaldamento").Content)

                xnNodeOut.NewChild("Combustibile_Consumo", ReplaceComma(quantita))
            End If


            xNodeIn = xNodeIn.NextSibling
        End While
        ' trovato stays False only if no sibling matched, so each section always carries at least
        ' one Presente element.
        If trovato = False Then xnNodeOut.NewChild("Presente", "False")

#Region "ACS"
        xNodeIn = xnIn.FindChild("Consumo_Combustibile_ACS|Vettore_Energetico")
        xnNodeOut = xNodeOut.NewChild("Acqua_Calda_Sanitaria", "")
        Dim flag As Boolean = False

        While Not xNodeIn Is Nothing
            If CType(LoadNum(xNodeIn.FindChild("Combustibile_id192").Content), Integer) = codiceV Then
                flag = True
                xnNodeOut.NewChild("Presente", "True")
                Dim quantita As Single = LoadNum(xNodeIn.FindChild("Combustibile_Consumo").Content)
                If codiceV = 0 Then quantita += LoadNum(xnIn.FindChild("Consumo_Energia_Elettrica_ACS").Content)

                xnNodeOut.NewChild("Combustibile_Consumo", ReplaceComma(quantita))
            End If

            xNodeIn = xNodeIn.NextSibling
        End While

        If flag = False Then xnNodeOut.NewChild("Presente", "False")

#End Region
#Region "raffrescamento"
        ' Unlike heating and hot water, the cooling child is created only when the input has a
        ' Consumo_Combustibile_Raffrescamento element; otherwise the output has no Raffrescamento
        ' node at all.
        If Not xnIn.FindChild("Consumo_Combustibile_Raffrescamento") Is Nothing Then
            xNodeIn = xnIn.FindChild("Consumo_Combustibile_Raffrescamento|Vettore_Energetico")
            xnNodeOut = xNodeOut.NewChild("Raffrescamento", "")
            flag = False

            While Not xNodeIn Is Nothing
                If CType(LoadNum(xNodeIn.FindChild("Combustibile_id192").Content), Integer) = codiceV Then
                    flag = True
                    xnNodeOut.NewChild("Presente", "True")
                    Dim quantita As Single = LoadNum(xNodeIn.FindChild("Combustibile_Consumo").Content)
                    If codiceV = 0 Then quantita += LoadNum(xnIn.FindChild("Consumo_Energia_Elettrica_Raffrescamento").Content)
                    xnNodeOut.NewChild("Combustibile_Consumo", ReplaceComma(quantita))
                End If

                xNodeIn = xNodeIn.NextSibling
            End While

            If flag = False Then xnNodeOut.NewChild("Presente", "False")
        End If

#End Region
    End Sub
    ''' <summary>
    ''' Adds up the annual building demand for the tagged service, then subtracts each generator's
    ''' annual Q1gnout, and returns True when the remainder is zero or negative, meaning the
    ''' generators cover the demand. Example: demand 1000 with generators of 600 and 450 leaves -50,
    ''' which gives True. Any other tag leaves Qgn at 0 and returns True.
    ''' </summary>
    Public Function verificaDimensionamentoGruppoGenerazione(sTag As String)
        Dim Qgn As Double = 0
        Dim V1 As Double

        If sTag = "Acqua_Calda_Sanitaria" Then
            For i As Integer = 0 To 11
                Qgn += DatiC.IACS.Qgnout(i)
            Next
        End If

        If sTag = "Riscaldamento" Then
            For i As Integer = 0 To 11
                Qgn += DatiC.IRisc.Qgnout(i)
                Qgn += DatiC.IRisc.Qve_vmc(i)
            Next
        End If

        If sTag = "Riscaldamento" Then
            For Each Generatore In DatiC.IRisc.gt.Gen
                For i As Integer = 0 To 11
                    ' For heating, each monthly generator value is rounded to an integer before
                    ' summing; hot water values are summed unrounded.
                    V1 += Round(Generatore.Value.Q1gnout(i), 0)
                Next
                Qgn -= V1
                V1 = 0
            Next
        End If
        If sTag = "Acqua_Calda_Sanitaria" Then
            For Each Generatore In DatiC.IACS.gt.Gen
                For i As Integer = 0 To 11
                    V1 += Generatore.Value.Q1gnout(i)
                Next
                Qgn -= V1
                V1 = 0
            Next
        End If

        Return IIf(Qgn > 0, False, True)

    End Function
    ''' <summary>
    ''' Adds up Q1gnout from the generators of every non-autonomous zone that has a generator group.
    ''' It subtracts that total month by month from the building QhW, then rebuilds Qgnout by adding
    ''' the QlWer, QlWd, Qlws and Qldpp losses. QhW is overwritten, so a second call subtracts again
    ''' from the already reduced values.
    ''' </summary>
    Public Sub ricalcoloQgnOutAcs()
        Dim QGnOutSottrazione(11) As Double
        Dim QGnOutArray(11) As Double
        Dim QGnOutNew(11) As Double

        ' Setting the array to Nothing and then using ReDim gives a fresh zero-filled array of 12
        ' months.
        QGnOutSottrazione = Nothing
        ReDim QGnOutSottrazione(11)

        Dim i As Integer

        Dim trovatoAutonomo As Boolean = False
        'Calcolo QGnoutEff sotrazione

        For Each zona In DatiC.ZoneT
            If Not zona.Value.FabbACS.Impianto_Autonomo Then
                If Not zona.Value.FabbACS.gt Is Nothing Then
                    For Each generatore In zona.Value.FabbACS.gt.Gen
                        'per ogni generatore recupero l ambito ACS
                        trovatoAutonomo = True
                        For i = 0 To 11
                            QGnOutSottrazione(i) += generatore.Value.Q1gnout(i)
                        Next
                    Next
                End If

            End If
        Next

        If trovatoAutonomo Then
            QGnOutNew = Nothing
            ReDim QGnOutNew(11)
            For i = 0 To 11
                QGnOutNew(i) = Round(DatiC.IACS.QhW(i) - QGnOutSottrazione(i), 0)
                ' Negative results are clamped to zero. Example: QhW 500 minus 620 gives -120,
                ' stored as 0.
                If QGnOutNew(i) < 0 Then QGnOutNew(i) = 0
                DatiC.IACS.QhW(i) = QGnOutNew(i)
            Next
            For i = 0 To 11
                QGnOutNew(i) = QGnOutNew(i) + DatiC.IACS.QlWer(i)
                QGnOutNew(i) = QGnOutNew(i) + DatiC.IACS.QlWd(i)
                QGnOutNew(i) = QGnOutNew(i) + DatiC.IACS.Qlws(i)
                QGnOutNew(i) = QGnOutNew(i) + DatiC.IACS.Qldpp(i)
            Next

            'Calcolo Qgn,out linearizzazione

            For i = 0 To 11
                DatiC.IACS.Qgnout(i) = QGnOutNew(i)
            Next
        End If


    End Sub
    ''' <summary>
    ''' Applies the same subtraction to heating Qh, without clamping, so a month can become
    ''' negative. Qgnout is not rebuilt here, and gt is read for every non-autonomous zone without a
    ''' Nothing check.
    ''' </summary>
    Public Sub ricalcoloQgnOutRiscaldamento()
        Dim QGnOutSottrazione(11) As Double
        Dim QGnOutArray(11) As Double
        Dim QGnOutNew(11) As Double

        QGnOutSottrazione = Nothing
        ReDim QGnOutSottrazione(11)

        Dim i As Integer

        'Calcolo QGnoutEff sotrazione
        'il 22/02/2019 viene richiesto di escludere i corpi scaldanti dal ricalcolo
        Dim trovatoAutonomo As Boolean = False

        For Each zona In DatiC.ZoneT
            If Not zona.Value.FabbRisc.Impianto_Autonomo Then
                For Each generatore In zona.Value.FabbRisc.gt.Gen
                    If generatore.Value.TipoCod = 3 Then
                        ' Generators with TipoCod 3 that have UtilizzoCod 2 and an air
                        ' heat-transfer fluid are left out of the subtraction; all other
                        ' generators count. And evaluates both operands, so GenPrecalc is read
                        ' even when UtilizzoCod is not 2.
                        If Not (generatore.Value.UtilizzoCod = 2 And generatore.Value.GenPrecalc.fluidoTermovettore = "Aria") Then

                            trovatoAutonomo = True
                            For i = 0 To 11
                                QGnOutSottrazione(i) += generatore.Value.Q1gnout(i)
                            Next
                        End If
                    Else
                        trovatoAutonomo = True
                        For i = 0 To 11
                            QGnOutSottrazione(i) += generatore.Value.Q1gnout(i)
                        Next
                    End If
                Next
            End If
        Next

        If trovatoAutonomo Then

            For i = 0 To 11
                QGnOutNew(i) = Round(DatiC.IRisc.Qh(i) - QGnOutSottrazione(i), 0)
            Next

            For i = 0 To 11
                DatiC.IRisc.Qh(i) = QGnOutNew(i)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Prepares the shared climate data before any calculation and returns False at the first
    ''' failing step: missing climate zone, climate data load, monthly bins, daily temperature
    ''' profile or shading factors. It returns True only after all of them succeed and the
    ''' air-handling operating hours are read.
    ''' </summary>
    Public Function CalcoloComune(pXmlProgetto1 As Chilkat.Xml) As Boolean

        ' The dates are split by position: day from the first two characters, month from the
        ' fourth character onward, so "15/04" gives day 15 and month 4. Val returns 0 for
        ' non-numeric text.
        DClimatici.pmmOff = Val(Mid(DClimatici.spegnimento, 4))
        DClimatici.pddOff = Val(Microsoft.VisualBasic.Left(DClimatici.spegnimento, 2))
        DClimatici.pmmOn = Val(Mid(DClimatici.accensione, 4))
        DClimatici.pddOn = Val(Microsoft.VisualBasic.Left(DClimatici.accensione, 2))


        ' An empty climate zone posts a warning and stops before any data is loaded.
        If DClimatici.pZonaClimatica = "" Then
            cNuovoMessaggio(0, "Attenzione! Confermare i dati climatici!")

            Return False
        End If
        ' When either month is 0, loading is skipped but the setup steps below still run.
        If DClimatici.pmmOn > 0 And DClimatici.pmmOff > 0 Then
            If Not mDatiClimatici.CaricaDatiClimatici(xmlDC, DClimatici.pmmOff, DClimatici.pmmOn, DClimatici.pddOff, DClimatici.pddOn, 0, 0, 0, 0) Then
                Return False
            End If
        End If
        initDatiAnnualiTemperatura = False

        If Not mDatiClimatici.SetUpBinMensiliRiscaldamento() Then
            Return False
        End If
        If Not mParametriClimatici.SetUpProfiloGiornalieroTemperatura() Then
            Return False
        End If
        If mDatiClimatici.SetUpFattoriOmbreggiatura(DClimatici.platitudinePrj) = False Then
            Return False
        End If
        'compilazione costanti

        Dim pTemp As Chilkat.Xml = pXmlProgetto1.FindChild("Edifici").FirstChild
        mOreFunzionamentoImpiantoAeraulico = LoadNum(XMLValueFromPath(pTemp, "Impianto|Ventilazione|Trattamento_Aria|Numero_Ore_Funzionamento"))
        Return True
    End Function



End Module
