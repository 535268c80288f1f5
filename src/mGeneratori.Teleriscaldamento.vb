' Models a district-heating substation as a generator. It reads the generator's XML node and
' derives a monthly substation loss, either from a given Kss or from the nominal power. It adds
' that loss to the heating and hot-water demand the substation serves, then turns the result into
' primary energy, CO2 and fuel consumption. One Sottosistema for heating and one for hot water are
' filled from the same node. Both are stored under the generator's guid in the zone or building
' collections of DatiC. The demand arrays passed in are then cleared for each service handled, and
' text comparison makes the "Zona" test ignore case.
Option Compare Text

Partial Module mGeneratori


    ''' <summary>
    ''' Each array holds one value per month, index 0 to 11. QgnOutH and QgnOutW are the heating and
    ''' hot-water demand to cover. poggetto chooses zone or building storage, and sguid picks the
    ''' zone.
    ''' </summary>
    Private Sub gTeleriscaldamento(xmlG As Chilkat.Xml,
                                   QgnOutH() As Double,
                                   QgnOutW() As Double,
                                   QAUxH() As Double,
                                   QAUxW() As Double,
                                   poggetto As String,
                                   sguid As String)
        Dim xmlSsTele As Chilkat.Xml
        Dim iIMp As Double
        Dim OrigineDato As Integer
        Dim CategoriaSs As Integer
        Dim Ppc As Double
        Dim Tfluido As Double
        Dim Kss0 As Double
        Dim Kss As Double

        Dim fbH(11) As Single
        Dim fbW(11) As Single
        Dim Tamb(11) As Double
        Dim Qlsr(11) As Double
        Dim Ql(11) As Double
        ' QlssRLH is a loss rate that is later multiplied by days × 24 to give a monthly loss.
        ' QlssenvH is the part of that rate counted as recoverable.
        Dim QlssenvH(11) As Double
        Dim QlssRLH(11) As Double
        Dim QlssH(11) As Double
        Dim QlsW(11) As Double
        Dim QssrhlH(11) As Double
        Dim QlssRLW(11) As Double
        Dim co2emH(11) As Double
        Dim co2emW(11) As Double
        Dim QPpom(11) As Double
        Dim QPn(11) As Double
        Dim QPrn(11) As Double
        Dim QPtW(11) As Double
        Dim QPm(11) As Double
        Dim QPr(11) As Double
        Dim QPt(11) As Double
        Dim QPT_EL(11) As Double
        Dim QP_EL(11) As Double
        Dim QPtH_power(11) As Double
        Dim QPtH_termo(11) As Double
        Dim QPtW_power(11) As Double
        Dim QPtW_termo(11) As Double
        Dim ComBus(11) As Double
        Dim codUtilizzo As Integer
        Dim fpnren As Single
        Dim fpren As Single
        Dim fpT As Single
        Dim CO2 As Single
        Dim PCI As Single
        Dim id192 As String
        Dim i As Integer
        Dim sGuidGen As String
        Dim xmlVett As Chilkat.Xml

        ' A missing guid is written back into the node, so the node keeps the key it is registered
        ' under at the end.
        If xmlG.GetAttrValue("guid") Is Nothing Then
            sGuidGen = getGUID()
            xmlG.AddAttribute("guid", sGuidGen)
        Else
            sGuidGen = xmlG.GetAttrValue("guid")
        End If

        Dim SsRis As New Sottosistema
        Dim SsAcs As New Sottosistema
        Dim Descrizione As String


        If xmlG.FindChild("Descrizione") IsNot Nothing Then
            Descrizione = xmlG.FindChild("Descrizione").Content
        Else
            Descrizione = "Generatore di calore"
        End If
        SsRis.Descrizione = Descrizione
        SsAcs.Descrizione = Descrizione
        SsRis.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        SsRis.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        SsRis.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        SsRis.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        SsRis.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")
        SsAcs.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        SsAcs.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        SsAcs.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        SsAcs.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        SsAcs.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")


        ' Both subsystems get identical carrier data. Without a Vettore_Energetico node, the Vett
        ' fields keep the defaults Sottosistema gives them, and the factors below come from those
        ' defaults.
        xmlVett = xmlG.FindChild("Vettore_Energetico")

        If xmlVett IsNot Nothing Then
            SsRis.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            SsRis.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            SsRis.Vett.TipoCombId192 = LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            SsRis.Vett.fpnren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            SsRis.Vett.fpren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            SsRis.Vett.fCo2 = LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            SsRis.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            ' The lower heating value is scaled by 1000 here, and fuel consumption later divides
            ' by this scaled value.
            SsRis.Vett.PCI = LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

            SsAcs.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            SsAcs.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            SsAcs.Vett.TipoCombId192 = LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            SsAcs.Vett.fpnren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            SsAcs.Vett.fpren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            SsAcs.Vett.fCo2 = LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            SsAcs.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            SsAcs.Vett.PCI = LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000
        End If


        ' The factors are read from SsRis only, because SsAcs holds the same values.
        fpnren = SsRis.Vett.fpnren
        fpren = SsRis.Vett.fpren
        CO2 = SsRis.Vett.fCo2
        PCI = SsRis.Vett.PCI
        id192 = SsRis.Vett.TipoCombId192

        fpT = fpnren + fpren


        codUtilizzo = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))

        ' fbH and fbW are passed in here and are used later only in usage case 3, to split the
        ' loss between heating and hot water.
        wRapportoFabbisogno(QgnOutH, QgnOutW, fbH, fbW, codUtilizzo)

        xmlSsTele = xmlG.FindChild("Dati_Sottostazione")
        ' The codes in the XML start at 1. Subtracting 1 makes them match the 0-based cases below,
        ' so Ubicazione code 1 becomes category 0.
        OrigineDato = LoadNum(XMLValueFromPath(xmlSsTele, "Origine_Dei_Dati|Codice")) - 1
        CategoriaSs = LoadNum(XMLValueFromPath(xmlSsTele, "Ubicazione|Codice")) - 1
        Ppc = LoadNum(XMLValueFromPath(xmlSsTele, "Potenza_Nominale"))
        Tfluido = LoadNum(XMLValueFromPath(xmlSsTele, "Temperatura_Media_Fluido"))

        ' Tamb is the temperature around the substation, which is subtracted from the mean fluid
        ' temperature Tfluido. iIMp is the share of loss that is not kept as recoverable. Any other
        ' category leaves both at zero.
        Select Case CategoriaSs
            Case 0
                iIMp = 0.3
                For i = 0 To 11
                    Tamb(i) = 15
                Next
            Case 1
                iIMp = 0
                For i = 0 To 11
                    Tamb(i) = 20
                Next
            Case 2
                iIMp = 1
                For i = 0 To 11
                    Tamb(i) = DClimatici.Tmae(i)
                Next
        End Select

        ' OrigineDato 0 takes the loss coefficient straight from the Kss node. Any other origin
        ' derives Kss0 from the nominal power Ppc.
        If OrigineDato = 0 Then
            Kss = LoadNum(xmlSsTele.FindChild("Kss").Content)

            For i = 0 To 11
                QlssRLH(i) = Kss * (Tfluido - Tamb(i))
                QlssenvH(i) = (1 - iIMp) * QlssRLH(i)
            Next
        Else
            ' The power used in the formula is capped at 3000. Any Ppc above it gives Kss0 = 2.24
            ' − 0.57 × 3.477 ≈ 0.258, while Ppc = 100 gives 2.24 − 1.14 = 1.10.
            If Ppc > 3000 Then
                Kss0 = 2.24 - 0.57 * Math.Log10(3000)
            Else
                Kss0 = 2.24 - 0.57 * Math.Log10(Ppc)
            End If

            For i = 0 To 11
                ' Qlsr is a loss percentage scaled to a 65 degree difference. For example, Kss0 =
                ' 1.10, Tfluido = 70 and Tamb = 20 give Qlsr = 0.846. With Ppc = 100 that gives QlssRLH
                ' = 0.00846 * 100000 = 846.
                Qlsr(i) = (Kss0 * (Tfluido - Tamb(i))) / 65
                QlssRLH(i) = (Qlsr(i) / 100) * (Ppc * 1000)
                QlssenvH(i) = (1 - iIMp) * QlssRLH(i)
            Next

        End If
        ' Only category 1 keeps a nonzero QlssenvH, and because its iIMp is 0, the whole QlssRLH
        ' counts as recoverable there. QlssRLH itself is kept for every category.
        For i = 0 To 11
            If CategoriaSs <> 1 Then
                QlssenvH(i) = 0
            End If
        Next
        QlssH = Nothing
        QlsW = Nothing
        QssrhlH = Nothing
        QlssRLW = Nothing
        ' These fresh zeroed arrays make sure months left untouched by the usage case below stay
        ' at zero.
        QlssH = New Double(11) {}
        QlsW = New Double(11) {}
        QssrhlH = New Double(11) {}
        QlssRLW = New Double(11) {}
        ' codUtilizzo 1 is hot water only, 2 is heating only and 3 is both; any other value leaves
        ' QPm and QPn at zero. The monthly loss is QlssRLH × days × 24, rounded to a whole number,
        ' so 846 over 31 days gives 846 × 31 × 24 = 629424.
        For i = 0 To 11
            Select Case codUtilizzo
                Case 1
                    If QgnOutW(i) > 0 Then
                        QlsW(i) = Math.Round(QlssRLH(i) * GGMese(i) * 24, 0)
                        QlssRLW(i) = 0
                        QPn(i) = QgnOutW(i) + QlsW(i)
                    End If
                Case 2
                    If QgnOutH(i) > 0 Then
                        ' Heating counts only the heating operating days and subtracts the
                        ' recoverable part, so QPm = demand + loss − recovered.
                        QlssH(i) = Math.Round(QlssRLH(i) * fGiorniFunzionamentoMeseRiscaldamento(i) * 24, 0)
                        QssrhlH(i) = Math.Round(QlssenvH(i) * fGiorniFunzionamentoMeseRiscaldamento(i) * 24, 0)
                        QPm(i) = QgnOutH(i) + QlssH(i) - QssrhlH(i)
                    End If
                Case 3
                    ' With both services, the loss is spread over the calendar days by the ratios
                    ' fbW and fbH. The recovered part uses the heating days whenever either demand
                    ' is positive, and QPm and QPn are set even in months with no demand.
                    If QgnOutW(i) > 0 Then
                        QlsW(i) = Math.Round(QlssRLH(i) * GGMese(i) * 24 * fbW(i), 0)
                    End If

                    If QgnOutH(i) > 0 Then
                        QlssH(i) = Math.Round(QlssRLH(i) * GGMese(i) * 24 * fbH(i), 0)
                    End If
                    If QgnOutH(i) + QgnOutW(i) > 0 Then
                        QssrhlH(i) = Math.Round(QlssenvH(i) * fGiorniFunzionamentoMeseRiscaldamento(i) * 24, 0)
                    End If
                    QPm(i) = QgnOutH(i) + QlssH(i) - QssrhlH(i)
                    QPn(i) = QgnOutW(i) + QlsW(i)
            End Select
        Next

        QPpom = Nothing
        QPr = Nothing
        QPt = Nothing
        QPpom = New Double(11) {}
        QPr = New Double(11) {}
        QPt = New Double(11) {}
        QPtW = Nothing
        QPrn = Nothing
        QPT_EL = Nothing
        QPtW = New Double(11) {}
        QPrn = New Double(11) {}
        QPT_EL = New Double(11) {}

        ' QPpom and QPtW always hold the non-renewable share. When id192 is "0", the renewable
        ' share goes into the _EL arrays and QPr/QPrn stay 0; otherwise QPr/QPrn receive it and
        ' the _EL arrays stay 0. Each total therefore has at most one nonzero renewable term: QPm
        ' = 1000, fpnren = 0.5 and fpren = 0.2 give QPt = 500 + 200 = 700.
        For i = 0 To 11
            QPpom(i) = Math.Round(QPm(i) * fpnren, 0)
            QPtW(i) = Math.Round(QPn(i) * fpnren, 0)
            If id192 = "0" Then
                QP_EL(i) = QPn(i)
                Ql(i) = QPm(i)
                QPtH_power(i) = Math.Round(QPm(i) * fpnren, 0)
                QPtH_termo(i) = Math.Round(QPm(i) * fpren, 0)
                QPtW_power(i) = Math.Round(QPn(i) * fpnren, 0)
                QPtW_termo(i) = Math.Round(QPn(i) * fpren, 0)
            Else
                QPr(i) = Math.Round(QPm(i) * fpren, 0)
                QPrn(i) = Math.Round(QPn(i) * fpren, 0)
            End If
            QPt(i) = QPpom(i) + QPr(i) + QPtH_termo(i)
            QPT_EL(i) = QPtW(i) + QPrn(i) + QPtW_termo(i)
        Next


        ' Bit 2 of codUtilizzo marks heating, so codes 2 and 3 fill SsRis here.
        If (codUtilizzo And 2) > 0 Then 'calcolo su R H
            For i = 0 To 11
                If QPm(i) > 0 Then
                    ' Emitted CO2 is the factor × QPm / 1000, kept to 5 decimals, and months
                    ' without input keep 0.
                    co2emH(i) = Math.Round(CO2 * (QPm(i) / 1000), 5)
                End If
                SsRis.Q1gnout(i) = QgnOutH(i)
                SsRis.Qgnout(i) = QgnOutH(i)
                SsRis.GenTele.Qlssenv(i) = QlssH(i)
                SsRis.GenTele.Qssrhl(i) = QssrhlH(i)
                SsRis.Qgnin(i) = QPm(i)
                SsRis.Qdel(i) = QPm(i)
                SsRis.QPdel(i) = QPpom(i)
                SsRis.QPren(i) = QPr(i)
                SsRis.QPtot(i) = QPt(i)
                SsRis.Qel(i) = Ql(i)
                SsRis.QPdel_EL(i) = QPtH_power(i)
                SsRis.QPren_EL(i) = QPtH_termo(i)
                SsRis.CO2emdel(i) = co2emH(i)
                ' No auxiliary energy is charged to this generator.
                SsRis.Qaux(i) = 0
                SsRis.CO2emaux(i) = 0
            Next

            SsRis.kemdel = CO2
            SsRis.fpaux = 0
            ' kemaux is not declared in this method and is read from the enclosing scope.
            SsRis.kemaux = kemaux
            SsRis.fpnren = fpnren
            SsRis.fpren = fpren
            SsRis.fptot = fpT
            ' ComBus gets a new array before each service, so SsRis and SsAcs each keep their own
            ' consumption array.
            ComBus = Nothing
            ComBus = New Double(11) {}
            ' The PCI > 0 test avoids dividing by zero when no heating value was read. Consumption
            ' is QPm / PCI to 3 decimals, for example 629424 / 10000 = 62.942.
            If PCI > 0 Then
                For i = 0 To 11
                    If QPm(i) > 0 Then
                        ComBus(i) = Math.Round(QPm(i) / PCI, 3)
                    End If
                Next
            End If
            SsRis.Combustibile_id192 = id192
            SsRis.Combustibile_Descrizione = SsRis.Vett.TipoCombDescr
            SsRis.Combustibile_Unita_Misura = SsRis.Vett.Umisura
            SsRis.Combustibile_Consumo = ComBus
            For i = 0 To 11
                SsRis.Energia_da_rete(i) = 0
            Next
        End If

        ' Bit 1 marks hot water, so codes 1 and 3 fill SsAcs here, mirroring the heating block but
        ' using QPn.
        If (codUtilizzo And 1) > 0 Then 'calcolo su R W
            For i = 0 To 11
                If QPn(i) > 0 Then
                    co2emW(i) = Math.Round(CO2 * (QPn(i) / 1000), 5)
                End If
                SsAcs.Q1gnout(i) = QgnOutW(i)
                SsAcs.Qgnout(i) = QgnOutW(i)
                SsAcs.GenTele.Qlssenv(i) = QlsW(i)
                ' The hot-water recovered loss comes from QlssRLW, which this method only ever
                ' sets to zero.
                SsAcs.GenTele.Qssrhl(i) = QlssRLW(i)
                SsAcs.Qgnin(i) = QPn(i)
                SsAcs.Qdel(i) = QPn(i)
                SsAcs.QPdel(i) = QPtW(i)
                SsAcs.QPren(i) = QPrn(i)
                SsAcs.QPtot(i) = QPT_EL(i)
                SsAcs.Qel(i) = QP_EL(i)
                SsAcs.QPdel_EL(i) = QPtW_power(i)
                SsAcs.QPren_EL(i) = QPtW_termo(i)
                SsAcs.CO2emdel(i) = co2emW(i)
                SsAcs.Qaux(i) = 0
                SsAcs.CO2emaux(i) = 0
            Next

            SsAcs.kemaux = kemaux
            SsAcs.fpaux = 0
            SsAcs.kemdel = CO2
            SsAcs.fpnren = fpnren
            SsAcs.fpren = fpren
            SsAcs.fptot = fpT

            ' A second new array here leaves the one already stored in SsRis.Combustibile_Consumo
            ' unchanged.
            ComBus = Nothing
            ComBus = New Double(11) {}
            If PCI > 0 Then
                For i = 0 To 11
                    If QPn(i) > 0 Then
                        ComBus(i) = Math.Round(QPn(i) / PCI, 3)
                    End If
                Next
            End If
            SsAcs.Combustibile_id192 = id192
            SsAcs.Combustibile_Descrizione = SsAcs.Vett.TipoCombDescr
            SsAcs.Combustibile_Unita_Misura = SsAcs.Vett.Umisura
            SsAcs.Combustibile_Consumo = ComBus
            For i = 0 To 11
                SsAcs.Energia_da_rete(i) = 0
            Next
        End If

        ' Both services are registered under the same guid. Case Else covers code 3 and also any
        ' other value, adding both subsystems. "Zona" stores under the zone picked by sguid, and
        ' any other poggetto goes to the building-wide IRisc/IACS collections.
        Select Case codUtilizzo
            Case 1
                If poggetto = "Zona" Then
                    DatiC.ZoneT.Item(sguid).FabbACS.gt.Gen.Add(sGuidGen, SsAcs)
                Else
                    DatiC.IACS.gt.Gen.Add(sGuidGen, SsAcs)
                End If
            Case 2
                If poggetto = "Zona" Then
                    DatiC.ZoneT.Item(sguid).FabbRisc.gt.Gen.Add(sGuidGen, SsRis)
                Else
                    DatiC.IRisc.gt.Gen.Add(sGuidGen, SsRis)
                End If
            Case Else
                If poggetto = "Zona" Then
                    DatiC.ZoneT.Item(sguid).FabbRisc.gt.Gen.Add(sGuidGen, SsRis)
                    DatiC.ZoneT.Item(sguid).FabbACS.gt.Gen.Add(sGuidGen, SsAcs)
                Else
                    DatiC.IRisc.gt.Gen.Add(sGuidGen, SsRis)
                    DatiC.IACS.gt.Gen.Add(sGuidGen, SsAcs)
                End If
        End Select

        ' Arrays are reference types, so clearing these elements also clears the caller's arrays,
        ' and the demand served here reads as zero after the call.
        If (codUtilizzo And 2) > 0 Then 'calcolo su R H

            For i = 0 To 11
                QgnOutH(i) = 0
            Next
        End If

        If (codUtilizzo And 1) > 0 Then 'calcolo su R W

            For i = 0 To 11
                QgnOutW(i) = 0
            Next

        End If

    End Sub

End Module
