' Computes one heat generator's monthly results from its XML node using the B2 procedure, and
' splits them into a space-heating subsystem and a domestic-hot-water subsystem. Fixed parameters
' go into d0 and monthly water temperatures into Tacs. CalcoloDirettivaB2 then fills one
' RisultatiGeneratori (RH or RW) per run. The usage code picks the runs: one for heating, one for
' hot water, one shared run split by the shares Ph and Pw, or a hot-water run followed by a
' heating run on the leftover capacity. Circuit auxiliary electricity, primary energy, CO2 and
' fuel are added next, both Sottosistema objects are filled and registered in DatiC under the
' generator guid, and the covered output is subtracted from the caller's load arrays. Option
' Compare Text makes the string tests on poggetto and on the fuel id case-insensitive.
Option Compare Text

Imports IXDEZA.mDatiCalcolo
Imports IXDEZA.mDatiOutput

Partial Module mGeneratori

#Region "Direttiva B2 Decreto 102/2014"

    ''' <summary>
    ''' Works on arrays indexed 0 to 11, one slot per month. QgnOutH and QgnOutW are the monthly
    ''' heating and hot-water outputs still to be covered; their elements are reduced on return,
    ''' which the caller sees even though the array references are passed ByVal. QAUxH and QAUxW are
    ''' running totals that this generator's auxiliary energy is added to. When poggetto is "Zona",
    ''' the subsystems go into the zone keyed by sguid; otherwise they go into the plant-level
    ''' collections.
    ''' </summary>
    Private Sub gDirettivaB2(ByRef xmlG As Chilkat.Xml, _
                             ByVal QgnOutH() As Double, _
                             ByVal QgnOutW() As Double, _
                             ByRef QAUxH() As Double, _
                             ByRef QAUxW() As Double, _
                             ByVal poggetto As String, _
                             ByVal sguid As String)

        '----carichi generatori---
        Dim Uso As Integer
        Dim xmlGT As Chilkat.Xml
        Dim xmlDatiGen As Chilkat.Xml
        Dim xmlNodoAggregato As Chilkat.Xml
        Dim xmlNodoSingolo As Chilkat.Xml
        Dim QgnOut As Double
        ' Plain names (QgnInJ, TaGnJ, QAUxRl, TonH, AuxElH) hold the heating side, and the
        ' variants ending in 1, W, Wtot or Temp hold the hot-water side; each set ends up in the
        ' matching Sottosistema.
        Dim aEtagn(11) As Double
        Dim QAUxRl(11) As Double
        Dim QgnEnvRl(11) As Double
        Dim Qgnrl(11) As Double
        Dim QgnEnvRlW(11) As Double
        Dim QgnrlW(11) As Double
        Dim Pw(11) As Single
        Dim Ph(11) As Single
        Dim TonW(11) As Single
        Dim TonH(11) As Single
        Dim QgnInJ(11) As Double
        Dim QgnInJ1(11) As Double
        Dim QgnAuxJ(11) As Double
        Dim QgnAuxJ1(11) As Double
        Dim QgnOutLTW(11) As Double
        Dim QgnOutLTH(11) As Double
        Dim QAUxRlWtot(11) As Double
        Dim TaGnJ(11) As Double
        Dim TaGnTemp(11) As Double
        Dim OreFunzionamento(11) As Double
        ' RH receives the heating run and RW the hot-water run; in the combined usage only RH is
        ' calculated, and its results are split between the two sides afterwards.
        Dim RW As New RisultatiGeneratori
        Dim RH As New RisultatiGeneratori
        ' d0 carries the generator's nominal data, test temperatures, monthly hours and output
        ' into every CalcoloDirettivaB2 call; the usage 4 heating run reuses it after Tgn and
        ' Qgnout are changed.
        Dim d0 As DatiGeneratore = Nothing

        'variabili calcolo emissioni CO2 equivalente
        Dim fattoreCO2 As Single
        Dim fattorePEN As Single
        Dim fattorePREN As Single
        Dim fattorePTOT As Single
        Dim PCI As Single
        Dim TipoCombustibileId192 As String
        Dim xmlVett As Chilkat.Xml
        Dim CodiceGenerazione As Integer
        Dim flagPresenzaCircuitoGenerazione As Boolean
        Dim AuxElH(11) As Double
        Dim AuxElW(11) As Double
        Dim OreFunz(11) As Double

        Dim sguidgen As String
        Dim Tacs As TpTemperatureAcqua

        'defne vettori per fabbisogno annuale
        ReDim RH.TgnwPint(11)
        ReDim RH.Tgnavg(11)
        ReDim RH.Q1gnOut(11)
        ReDim RW.TgnwPint(11)
        ReDim RW.Tgnavg(11)
        ReDim RW.Q1gnOut(11)
        ReDim d0.Qgnout(11)

        '--creazione guid
        If xmlG.GetAttrValue("guid") Is Nothing Then
            sguidgen = common.getGUID
            xmlG.AddAttribute("guid", sguidgen)
        Else
            sguidgen = xmlG.GetAttrValue("guid")
        End If

        'dichiarazione sottosistema riscaldamento e acs
        Dim Sottosistemah As New Sottosistema
        Dim Sottosistemaw As New Sottosistema

        'Descrizione
        Dim descrizione As String
        ' Falls back to a fixed description when the node has no Descrizione child.
        If xmlG.FindChild("Descrizione") Is Nothing Then
            descrizione = "Generatore di calore"
        Else
            descrizione = xmlG.FindChild("Descrizione").Content
        End If
        Sottosistemah.Descrizione = descrizione
        Sottosistemaw.Descrizione = descrizione

        'tipo e utilizzo
        Sottosistemah.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        ' Both subsystems read the same type, usage and technical-specification codes, so they
        ' differ only in the monthly results filled in later.
        Sottosistemah.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        Sottosistemah.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        Sottosistemah.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        Sottosistemah.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")
        Sottosistemaw.TipoCod = LoadNum(XMLValueFromPath(xmlG, "Tipo|Codice"))
        Sottosistemaw.TipoDesc = XMLValueFromPath(xmlG, "Tipo|Descrizione")
        Sottosistemaw.UtilizzoCod = LoadNum(XMLValueFromPath(xmlG, "Utilizzo|Codice"))
        Sottosistemaw.UtilizzoDesc = XMLValueFromPath(xmlG, "Utilizzo|Descrizione")
        Sottosistemaw.SpecificaTecnica = XMLValueFromPath(xmlG, "Specifica_Tecnica_Calcolo|Codice")

        'dati vettore energetico
        xmlVett = xmlG.FindChild("Vettore_Energetico")
        ' When Vettore_Energetico is absent, the Vett fields keep whatever a new Sottosistema
        ' holds, and the conversion factors, PCI and fuel id copied below come from those values.
        If Not xmlVett Is Nothing Then
            Sottosistemah.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            Sottosistemah.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            Sottosistemah.Vett.TipoCombId192 = LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            Sottosistemah.Vett.fpnren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            Sottosistemah.Vett.fpren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            Sottosistemah.Vett.fCo2 = LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            Sottosistemah.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            ' The lower heating value is scaled by 1000 on reading, e.g. 9.5 in the XML becomes
            ' 9500, and it is the divisor used later for fuel consumption.
            Sottosistemah.Vett.PCI = LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000

            Sottosistemaw.Vett.TipoCombCod = xmlVett.FindChild("Tipo_Combustibile").FindChild("Codice").Content
            Sottosistemaw.Vett.TipoCombDescr = xmlVett.FindChild("Tipo_Combustibile").FindChild("Descrizione").Content
            Sottosistemaw.Vett.TipoCombId192 = LoadNum(xmlVett.FindChild("Tipo_Combustibile").FindChild("id192").Content)
            Sottosistemaw.Vett.fpnren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria").Content)
            Sottosistemaw.Vett.fpren = LoadNum(xmlVett.FindChild("Fattore_Conversione_Energia_Primaria_Rinnovabile").Content)
            Sottosistemaw.Vett.fCo2 = LoadNum(xmlVett.FindChild("Fattore_Emissione_CO2_Eq").Content)
            Sottosistemaw.Vett.Umisura = xmlVett.FindChild("Unita_Misura").Content
            Sottosistemaw.Vett.PCI = LoadNum(xmlVett.FindChild("Potere_Calorifico_Inferiore").Content) * 1000
        End If

        ' The factors are taken from the heating subsystem only, which holds the same carrier
        ' values as the hot-water one; the total factor is the sum of the non-renewable and
        ' renewable parts.
        fattorePEN = Sottosistemah.Vett.fpnren
        fattorePREN = Sottosistemah.Vett.fpren
        fattoreCO2 = Sottosistemah.Vett.fCo2
        PCI = Sottosistemah.Vett.PCI
        TipoCombustibileId192 = Sottosistemah.Vett.TipoCombId192
        fattorePTOT = fattorePEN + fattorePREN

        'carichi generatori
        Uso = xmlG.FindChild("Utilizzo|Codice").ContentInt
        'definsce rapporto fabbisogno annuale per riscaldamento ed acs
        Call wRapportoFabbisogno(QgnOutH, QgnOutW, Ph, Pw, Uso)

        '-----lettura dati annuali------------------------
        xmlGT = xmlG
        ' Dati_Generali and its Tipo_Generatore_Per_Funzionamento and Tipo_Bruciatore children
        ' must exist, because their content is read below without checking for Nothing.
        xmlDatiGen = xmlGT.FindChild("Dati_Generali")
        '--------tipo generatore per funzionamento----
        xmlNodoSingolo = xmlDatiGen.FindChild("Tipo_Generatore_Per_Funzionamento")
        ' XML codes are 1-based and are shifted to 0-based for the Select Case blocks below, e.g.
        ' Codice "3" becomes 2; the string content is converted implicitly by the subtraction.
        d0.tipoGeneratorePerFunzionamento = xmlNodoSingolo.GetChildContent("Codice") - 1
        '-----------tipo generatore-----
        xmlNodoSingolo = xmlDatiGen.FindChild("Tipo_Bruciatore")
        d0.tipoBruciatore = xmlNodoSingolo.GetChildContent("Codice") - 1
        '-----ubicazione generatore---
        xmlNodoSingolo = xmlDatiGen.SearchForTag(Nothing, "Ubicazione")
        d0.UbicazioneGeneratore = xmlNodoSingolo.GetChildContent("Codice") - 1
        '-----potenza e rendimenti---
        d0.FignPn = LoadNum(xmlGT.GetChildContent("Potenza_Termica_Utile")) * 1000
        d0.EtaGnPn = LoadNum(xmlGT.GetChildContent("Rendimento_Pn"))
        d0.FipInt = LoadNum(xmlGT.GetChildContent("Potenza_utile_Intermedia")) * 1000
        d0.EtaGnPint = LoadNum(xmlGT.GetChildContent("Rendimento_Potenza_Intermedia"))
        d0.PgnEnv = LoadNum(xmlGT.GetChildContent("Frazione_Perdite_Carico_Nullo"))
        d0.fiGnLPo = LoadNum(xmlGT.GetChildContent("Perdite_Carico_Nullo"))
        d0.WgnAuxPn = LoadNum(xmlGT.GetChildContent("Potenza_Ausiliari_Potenza_Nominale"))
        d0.WgnAuxPint = LoadNum(xmlGT.GetChildContent("Potenza_Ausiliari_Potenza_Intermedia"))
        d0.WgnAuxPo = LoadNum(xmlGT.GetChildContent("Potenza_Ausiliari_Carico_Nullo"))
        '----------dati vettore------------
        xmlNodoSingolo = xmlGT.FindChild("Vettore_Energetico|Tipo_Combustibile|Codice")
        ' The fuel code is also made 0-based; the value 2 (XML code 3) changes the correction
        ' factors for generator type 2.
        d0.TipoCombustibile = xmlNodoSingolo.ContentInt - 1

        ReDim d0.TaGn(11)
        ReDim d0.Tgn(11)

        ' The test temperatures at nominal load, on average and for the room are fixed rather than
        ' read from the XML.
        d0.TgnTestPn = 70
        d0.TtestAvg = 70
        d0.TaTest = 20

        Dim TgnJpint() As Double
        Dim TgnJavgpint() As Double
        Dim TgnJpintTemp() As Double
        Dim TgnJavgpintTemp() As Double

        ' Chooses the load-correction factors and intermediate test temperature by generator type.
        ' A code outside 0 to 2 leaves them at their default values.
        Select Case d0.tipoGeneratorePerFunzionamento
        Case 0
            d0.fCorPn = 0.04
            d0.TgnTestPint = 50
            d0.fCorPint = 0.05
        Case 1
            d0.fCorPn = 0.04
            d0.TgnTestPint = 40
            d0.fCorPint = 0.05
        Case 2
            ' For type 2, fuel code 2 gets 0.1 corrections at 70, and every other fuel gets 0.2 at
            ' 30.
            If d0.TipoCombustibile <> 2 Then
                d0.fCorPn = 0.2
                d0.TgnTestPint = 30
                d0.fCorPint = 0.2
            Else
                d0.fCorPn = 0.1
                d0.TgnTestPint = 70
                d0.fCorPint = 0.1
            End If
        End Select

        ' Location sets Bgn and the monthly ambient temperature around the generator: the climate
        ' monthly mean, that mean plus 5, or a fixed 20. Any other code leaves both at their
        ' defaults.
        Select Case d0.UbicazioneGeneratore
        Case 0
            d0.Bgn = 1
            For ggm As Integer = 0 To 11
                d0.TaGn(ggm) = DClimatici.Tmae(ggm)
            Next
        Case 1
            d0.Bgn = 0.3
            For ggm As Integer = 0 To 11
                d0.TaGn(ggm) = DClimatici.Tmae(ggm) + 5
            Next
        Case 2
            d0.Bgn = 0
            For ggm As Integer = 0 To 11
                d0.TaGn(ggm) = 20
            Next
        End Select

        ' ReDim without Preserve gives fresh zero-filled 12-month arrays, so every result starts
        ' from zero before the branch that fills it.
        d0.Qgnout = Nothing
        ReDim d0.Qgnout(11)

        RH.Q1gnOut = Nothing
        RW.Q1gnOut = Nothing
        ReDim RH.Q1gnOut(11)
        ReDim RW.Q1gnOut(11)

        RH.Qgnin = Nothing
        RW.Qgnin = Nothing
        ReDim RH.Qgnin(11)
        ReDim RW.Qgnin(11)

        RH.QgnAux = Nothing
        RW.QgnAux = Nothing
        ReDim RH.QgnAux(11)
        ReDim RW.QgnAux(11)

        RH.QgnEnvRl = Nothing
        RW.QgnEnvRl = Nothing
        RH.Qgnrl = Nothing
        RW.Qgnrl = Nothing
        ReDim RH.QgnEnvRl(11)
        ReDim RW.QgnEnvRl(11)
        ReDim RH.Qgnrl(11)
        ReDim RW.Qgnrl(11)

        ReDim RW.FcuPx(11)
        ReDim RH.FcuPx(11)

        ReDim RW.QgnAuxEl(11)
        ReDim RH.QgnAuxEl(11)

        ReDim RW.TempoAttivazione(11)
        ReDim RH.TempoAttivazione(11)

        ReDim RW.QprenEL(11)
        ReDim RH.QprenEL(11)

        ReDim RW.CO2Del(11)
        ReDim RH.CO2Del(11)

        ' If the temperature node of the chosen usage is missing, these temperatures stay at zero.
        Tacs.TempMandataPint = Nothing
        Tacs.TempRitornoPint = Nothing
        ReDim Tacs.TempMandataPint(11)
        ReDim Tacs.TempRitornoPint(11)

        RH.Fuel = Nothing
        RW.Fuel = Nothing
        RH.Qgnlt = Nothing
        RW.Qgnlt = Nothing
        RH.QgnAuxRl = Nothing
        RW.QgnAuxRl = Nothing
        ReDim RH.Fuel(11)
        ReDim RW.Fuel(11)
        ReDim RH.Qgnlt(11)
        ReDim RW.Qgnlt(11)
        ReDim RH.QgnAuxRl(11)
        ReDim RW.QgnAuxRl(11)

        ReDim TgnJpint(11)
        ReDim TgnJavgpint(11)
        ReDim TgnJpintTemp(11)
        ReDim TgnJavgpintTemp(11)
        ' Uso selects the calculation: 1 hot water only, 2 heating only, 3 one combined run, 4 hot
        ' water first and then heating on the remaining capacity. Any other value computes
        ' nothing, and the results stay zero.
        Select Case Uso
        Case 1 'ACS
            'richiamo setpoint temperatura acqua
            xmlNodoAggregato = xmlGT.FindChild("Temperature_Acqua|Acqua_Calda_Sanitaria")
            ' Without the Acqua_Calda_Sanitaria node, the whole hot-water calculation is skipped
            ' and every RW result stays zero.
            If Not xmlNodoAggregato Is Nothing Then
                ' Supply and return temperatures are read as ';'-separated text and handed to
                ' SPLITStr with the Tacs arrays as targets.
                SPLITStr(xmlNodoAggregato.GetChildContent("Temperatura_Mandata"), Tacs.TempMandataPint, ";")
                SPLITStr(xmlNodoAggregato.GetChildContent("Temperatura_Ritorno"), Tacs.TempRitornoPint, ";")

                'ore di funzionameno mensili
                For ggm As Integer = 0 To 11
                    ' Hot-water hours cover the whole calendar month, e.g. 31 days give 744 h.
                    d0.Tgn(ggm) = GGMese(ggm) * 24
                Next

                'calolo Qgnout per calcolo solo sul totale annuo
                For JM As Integer = 0 To 11
                    ' Output is capped at what the generator can give at nominal power over those
                    ' hours. For example, 24000 × 744 = 17,856,000 exceeds a need of 5,000,000, so
                    ' 5,000,000 is taken.
                    QgnOut = d0.FignPn * d0.Tgn(JM)
                    If QgnOut < QgnOutW(JM) Then
                        d0.Qgnout(JM) = QgnOut
                    Else
                        d0.Qgnout(JM) = QgnOutW(JM)
                    End If
                    RW.Q1gnOut(JM) = d0.Qgnout(JM)
                Next

                'temperture medie caldaie
                If d0.tipoGeneratorePerFunzionamento <> 2 Then
                    ' The intermediate-load temperature is the supply/return mean, except for
                    ' generator type 2, which uses the return temperature alone; Tgnavg below is
                    ' always the mean.
                    For JM As Integer = 0 To 11
                        RW.TgnwPint(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                    Next
                Else
                    For JM As Integer = 0 To 11
                        RW.TgnwPint(JM) = Tacs.TempRitornoPint(JM)
                    Next
                End If

                For JM As Integer = 0 To 11
                    RW.Tgnavg(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                Next

                'calcolo sola generazione ACS
                CalcoloDirettivaB2(d0, Tacs, RW)

                'risultati mensili procedura di base
                For JM As Integer = 0 To 11
                    ' Copies the hot-water run into the local monthly arrays that feed
                    ' Sottosistemaw and the primary-energy step.
                    QgnInJ1(JM) = RW.Qgnin(JM)
                    QgnAuxJ1(JM) = RW.QgnAux(JM)
                    TaGnTemp(JM) = d0.TaGn(JM)
                    TgnJpintTemp(JM) = RW.TgnwPint(JM)
                    TgnJavgpintTemp(JM) = Tacs.TempRitornoPint(JM)
                    QgnOutLTW(JM) = RW.Qgnlt(JM)
                    QAUxRlWtot(JM) = RW.QgnAuxRl(JM)
                    QgnEnvRlW(JM) = RW.QgnEnvRl(JM)
                    QgnrlW(JM) = RW.Qgnrl(JM)
                    TonW(JM) = RW.TempoAttivazione(JM)
                    AuxElW(JM) = RW.QgnAuxEl(JM)
                Next

            End If
        ' Heating uses only the heating-season days of each month, so a month with no heating days
        ' gets 0 hours and therefore 0 output.
        Case 2 'RISCALDAMENTO
            For ggm As Integer = 0 To 11
                d0.Tgn(ggm) = fGiorniFunzionamentoMeseRiscaldamento(ggm) * 24
            Next

            'calcolo delle temperture
            wTemperatureAcquaRiscaldamento(Tacs, xmlGT.FindChild("Temperature_Acqua|Riscaldamento"), QgnOutH, d0.Tgn)

            'calolo Qgnout per calcolo solo sul totale annuo
            For JM As Integer = 0 To 11

                ' Same capacity cap as for hot water, against the heating need; both Q1gnOut
                ' assignments in this loop end with the same value.
                QgnOut = d0.FignPn * d0.Tgn(JM)
                If QgnOut < QgnOutH(JM) Then
                    d0.Qgnout(JM) = QgnOut
                    RH.Q1gnOut(JM) = QgnOut
                Else
                    d0.Qgnout(JM) = QgnOutH(JM)
                    RH.Q1gnOut(JM) = QgnOutH(JM)
                End If
                RH.Q1gnOut(JM) = d0.Qgnout(JM)

            Next

            'temperture medie caldaie
            If d0.tipoGeneratorePerFunzionamento <> 2 Then
                For JM As Integer = 0 To 11
                    RH.TgnwPint(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                Next
            Else
                For JM As Integer = 0 To 11
                    RH.TgnwPint(JM) = Tacs.TempRitornoPint(JM)
                Next
            End If

            For JM As Integer = 0 To 11
                RH.Tgnavg(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
            Next

            'calcolo sola generazione riscaldamento
            CalcoloDirettivaB2(d0, Tacs, RH)

            'risultati mensili procedura di base
            For JM As Integer = 0 To 11
                ' Copies the heating run into the local arrays used for Sottosistemah.
                QgnInJ(JM) = RH.Qgnin(JM)
                QgnAuxJ(JM) = RH.QgnAux(JM)
                TaGnJ(JM) = d0.TaGn(JM)
                TgnJpint(JM) = RH.TgnwPint(JM)
                TgnJavgpint(JM) = Tacs.TempRitornoPint(JM)
                QgnOutLTH(JM) = RH.Qgnlt(JM)
                QAUxRl(JM) = RH.QgnAuxRl(JM)
                QgnEnvRl(JM) = RH.QgnEnvRl(JM)
                Qgnrl(JM) = RH.Qgnrl(JM)
                TonH(JM) = RH.TempoAttivazione(JM)
                AuxElH(JM) = RH.QgnAuxEl(JM)
            Next

        ' The combined usage runs one calculation for the total load over full calendar-month
        ' hours and divides the results afterwards.
        Case 3 'combinato

            ' Without the Combinato node, nothing is computed for either side.
            xmlNodoAggregato = xmlGT.FindChild("Temperature_Acqua|Combinato") 'acqua sanitaria e riscaldamento
            If Not xmlNodoAggregato Is Nothing Then
                SPLITStr(xmlNodoAggregato.GetChildContent("Temperatura_Mandata"), Tacs.TempMandataPint, ";")
                SPLITStr(xmlNodoAggregato.GetChildContent("Temperatura_Ritorno"), Tacs.TempRitornoPint, ";")

                'ore di funzionameno mensili riscaldamento
                For ggm As Integer = 0 To 11
                    d0.Tgn(ggm) = GGMese(ggm) * 24
                Next

                'calolo Qgnout per calcolo solo sul totale annuo
                For JM As Integer = 0 To 11

                    QgnOut = d0.FignPn * d0.Tgn(JM)
                    ' The capacity is compared with the sum of both needs, so one cap covers
                    ' heating and hot water together.
                    If QgnOut < QgnOutH(JM) + QgnOutW(JM) Then
                        d0.Qgnout(JM) = QgnOut
                    Else
                        d0.Qgnout(JM) = QgnOutH(JM) + QgnOutW(JM)
                    End If

                    ' Splits the capped output by the shares Ph and Pw. For example, with Qgnout
                    ' 4,000,000 and shares 0.75 and 0.25, RH gets 3,000,000 and RW gets 1,000,000.
                    RH.Q1gnOut(JM) = d0.Qgnout(JM) * Ph(JM)
                    RW.Q1gnOut(JM) = d0.Qgnout(JM) * Pw(JM)

                Next

                'temperture medie caldaie
                If d0.tipoGeneratorePerFunzionamento <> 2 Then
                    For JM As Integer = 0 To 11
                        RH.TgnwPint(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                    Next
                Else
                    For JM As Integer = 0 To 11
                        RH.TgnwPint(JM) = Tacs.TempRitornoPint(JM)
                    Next
                End If

                For JM As Integer = 0 To 11
                    RH.Tgnavg(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                Next

                ' Uso is 3 here, so the blend always applies. The average temperature weights the
                ' heating temperature by the heating output and a fixed 48 by the hot-water
                ' output. For example, 60 with 3,000,000 and 48 with 1,000,000 gives 57. Months
                ' with no output keep the plain mean.
                If Uso > 2 Then
                    For JM As Integer = 0 To 11
                        If RH.Q1gnOut(JM) + RW.Q1gnOut(JM) > 0 Then
                            RH.Tgnavg(JM) = (RH.TgnwPint(JM) * RH.Q1gnOut(JM) + 48 * RW.Q1gnOut(JM)) / (RH.Q1gnOut(JM) + RW.Q1gnOut(JM))
                        End If
                    Next
                End If

                ' Only RH is calculated, using the blended Tgnavg; RW receives its part through
                ' the split below.
                CalcoloDirettivaB2(d0, Tacs, RH)

                For JM As Integer = 0 To 11

                    ' Energies, auxiliaries and activation times are divided by Ph and Pw, while
                    ' ambient and water temperatures are copied unchanged to both sides.
                    QgnInJ(JM) = RH.Qgnin(JM) * Ph(JM)
                    QgnInJ1(JM) = RH.Qgnin(JM) * Pw(JM)
                    QgnAuxJ(JM) = RH.QgnAux(JM) * Ph(JM)
                    QgnAuxJ1(JM) = RH.QgnAux(JM) * Pw(JM)
                    TaGnJ(JM) = d0.TaGn(JM)
                    TaGnTemp(JM) = d0.TaGn(JM)
                    TgnJpint(JM) = RH.TgnwPint(JM)
                    TgnJpintTemp(JM) = TgnJpint(JM)
                    TgnJavgpint(JM) = Tacs.TempRitornoPint(JM)
                    TgnJavgpintTemp(JM) = TgnJavgpint(JM)
                    QgnOutLTH(JM) = RH.Qgnlt(JM) * Ph(JM)
                    QgnOutLTW(JM) = RH.Qgnlt(JM) * Pw(JM)
                    QAUxRl(JM) = RH.QgnAuxRl(JM) * Ph(JM)
                    QAUxRlWtot(JM) = RH.QgnAuxRl(JM) * Pw(JM)
                    QgnEnvRl(JM) = RH.QgnEnvRl(JM) * Ph(JM)
                    QgnEnvRlW(JM) = RH.QgnEnvRl(JM) * Pw(JM)
                    Qgnrl(JM) = RH.Qgnrl(JM) * Ph(JM)
                    QgnrlW(JM) = RH.Qgnrl(JM) * Pw(JM)
                    TonH(JM) = RH.TempoAttivazione(JM) * Ph(JM)
                    TonW(JM) = RH.TempoAttivazione(JM) * Pw(JM)
                    AuxElH(JM) = RH.QgnAuxEl(JM) * Ph(JM)
                    AuxElW(JM) = RH.QgnAuxEl(JM) * Pw(JM)

                Next
            End If
        ' Hot water is calculated first, and heating then gets the hours and capacity it leaves;
        ' the heating part below runs even when the hot-water node is missing.
        Case 4 'ACS con integrazione riscaldamento
            xmlNodoAggregato = xmlGT.FindChild("Temperature_Acqua|Acqua_Calda_Sanitaria")
            If Not xmlNodoAggregato Is Nothing Then
                SPLITStr(xmlNodoAggregato.GetChildContent("Temperatura_Mandata"), Tacs.TempMandataPint, ";")
                SPLITStr(xmlNodoAggregato.GetChildContent("Temperatura_Ritorno"), Tacs.TempRitornoPint, ";")
                'ore di funzionameno mensili
                For ggm As Integer = 0 To 11
                    d0.Tgn(ggm) = GGMese(ggm) * 24
                Next

                'calolo Qgnout per calcolo solo sul totale annuo
                d0.Tgn = Nothing
                ' Tgn is replaced by a zeroed array and rebuilt in the loop as hot-water full-load
                ' hours, so the calendar hours set just above are not used.
                ReDim d0.Tgn(11)

                For JM As Integer = 0 To 11

                    ' Capacity is taken over the full calendar month regardless of the heating
                    ' season.
                    QgnOut = d0.FignPn * GGMese(JM) * 24
                    If QgnOut < QgnOutW(JM) Then
                        d0.Qgnout(JM) = QgnOut
                    Else
                        d0.Qgnout(JM) = QgnOutW(JM)
                    End If
                    RW.Q1gnOut(JM) = d0.Qgnout(JM)

                    ' Converts the hot-water output into hours at nominal power, e.g. 5,000,000 /
                    ' 24000 = 208.33 h; these hours are later subtracted from the heating hours. A
                    ' nominal power of 0 makes this 0/0, which is NaN in Double arithmetic.
                    OreFunzionamento(JM) = d0.Qgnout(JM) / d0.FignPn
                    d0.Tgn(JM) = OreFunzionamento(JM)

                    ' In months without heating days, the generator serves only hot water, so the
                    ' run uses the whole month's hours instead of the full-load hours.
                    If fGiorniFunzionamentoMeseRiscaldamento(JM) = 0 Then
                        d0.Tgn(JM) = GGMese(JM) * 24
                    End If

                Next

                'temperture medie caldaie
                If d0.tipoGeneratorePerFunzionamento <> 2 Then
                    For JM As Integer = 0 To 11
                        RW.TgnwPint(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                    Next
                Else
                    For JM As Integer = 0 To 11
                        RW.TgnwPint(JM) = Tacs.TempRitornoPint(JM)
                    Next
                End If


                For JM As Integer = 0 To 11
                    RW.Tgnavg(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                Next

                ' RH.Q1gnOut is still all zeros at this point, so wherever RW.Q1gnOut is positive
                ' the blend reduces to (48 × W) / W = 48.
                If Uso > 2 Then
                    For JM As Integer = 0 To 11
                        If RH.Q1gnOut(JM) + RW.Q1gnOut(JM) > 0 Then
                            RW.Tgnavg(JM) = (RW.TgnwPint(JM) * RH.Q1gnOut(JM) + 48 * RW.Q1gnOut(JM)) / (RH.Q1gnOut(JM) + RW.Q1gnOut(JM))
                        End If
                    Next
                End If

                'calcolo sola generazione ACS
                CalcoloDirettivaB2(d0, Tacs, RW)

                'risultati mensili procedura di base
                For JM As Integer = 0 To 11
                    ' Copies the hot-water run into the local arrays for Sottosistemaw before RH,
                    ' d0 and Tacs are reused for heating.
                    QgnInJ1(JM) = RW.Qgnin(JM)
                    QgnAuxJ1(JM) = RW.QgnAux(JM)
                    TaGnTemp(JM) = d0.TaGn(JM)
                    TgnJpintTemp(JM) = RW.TgnwPint(JM)
                    TgnJavgpintTemp(JM) = Tacs.TempRitornoPint(JM)
                    QgnOutLTW(JM) = RW.Qgnlt(JM)
                    QAUxRlWtot(JM) = RW.QgnAuxRl(JM)
                    QgnEnvRlW(JM) = RW.QgnEnvRl(JM)
                    QgnrlW(JM) = RW.Qgnrl(JM)
                    TonW(JM) = RW.TempoAttivazione(JM)
                    AuxElW(JM) = RW.QgnAuxEl(JM)
                Next
            End If


            '----calcolo riscaldamento con fabbisogno annuale differente---

            Tacs.TempMandataPint = Nothing
            ' Clears the water temperatures, d0 output and heating results so the heating run does
            ' not inherit values from the hot-water run.
            Tacs.TempRitornoPint = Nothing
            ReDim Tacs.TempMandataPint(11)
            ReDim Tacs.TempRitornoPint(11)
            d0.Qgnout = Nothing
            ReDim d0.Qgnout(11)
            RH.Qgnin = Nothing
            RH.QgnAux = Nothing
            RH.Qgnlt = Nothing
            RH.QgnAuxRl = Nothing
            ReDim RH.Qgnin(11)
            ReDim RH.QgnAux(11)
            ReDim RH.Qgnlt(11)
            ReDim RH.QgnAuxRl(11)

            'carichi solo generazione riscaldamento
            RH.Qgnin = Nothing
            ' The heating-side local arrays are recreated here so they hold only the second run's
            ' values.
            RH.QgnAux = Nothing
            ReDim RH.Qgnin(11)
            ReDim RH.QgnAux(11)
            TgnJpint = Nothing
            TgnJavgpint = Nothing
            ReDim TgnJpint(11)
            ReDim TgnJavgpint(11)

            RH.Qgnlt = Nothing
            QAUxRl = Nothing
            QgnEnvRl = Nothing
            Qgnrl = Nothing
            ReDim QgnOutLTH(11)
            ReDim QAUxRl(11)
            ReDim QgnEnvRl(11)
            ReDim Qgnrl(11)


            ' Heating hours start from the heating-season days and are reduced inside the next
            ' loop.
            For ggm As Integer = 0 To 11
                d0.Tgn(ggm) = fGiorniFunzionamentoMeseRiscaldamento(ggm) * 24
            Next

            xmlNodoAggregato = xmlGT.FindChild("Temperature_Acqua|Riscaldamento")
            ' Without the Riscaldamento node, all heating results of this usage stay zero.
            If Not xmlNodoAggregato Is Nothing Then

                'calolo Qgnout per calcolo solo sul totale annuo
                For JM As Integer = 0 To 11

                    ' Remaining capacity is the nominal power over the heating hours minus the
                    ' output already used for hot water. For example, 24000 × 720 − 5,000,000 =
                    ' 12,280,000, which is then capped by the heating need.
                    QgnOut = d0.FignPn * d0.Tgn(JM) - RW.Q1gnOut(JM)
                    ' When the remainder is not positive, or the month has no days, Qgnout keeps
                    ' the zero from the reset above and heating gets nothing.
                    If QgnOut > 0 And GGMese(JM) > 0 Then
                        If QgnOut < QgnOutH(JM) Then
                            d0.Qgnout(JM) = QgnOut
                        Else
                            d0.Qgnout(JM) = QgnOutH(JM)
                        End If
                    End If

                    RH.Q1gnOut(JM) = d0.Qgnout(JM)
                    ' Heating hours lose the hot-water full-load hours and are floored at zero,
                    ' e.g. 720 − 208.33 = 511.67 h.
                    d0.Tgn(JM) = fGiorniFunzionamentoMeseRiscaldamento(JM) * 24 - OreFunzionamento(JM)

                    If d0.Tgn(JM) < 0 Then
                        d0.Tgn(JM) = 0
                    End If

                Next

                ' Water temperatures are computed after the hours are reduced, so they reflect the
                ' shortened heating time.
                wTemperatureAcquaRiscaldamento(Tacs, xmlGT.FindChild("Temperature_Acqua|Riscaldamento"), QgnOutH, d0.Tgn)

                'temperture medie caldaie
                If d0.tipoGeneratorePerFunzionamento <> 2 Then
                    For JM As Integer = 0 To 11
                        RH.TgnwPint(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                    Next
                Else
                    For JM As Integer = 0 To 11
                        RH.TgnwPint(JM) = Tacs.TempRitornoPint(JM)
                    Next
                End If

                For JM As Integer = 0 To 11
                    RH.Tgnavg(JM) = (Tacs.TempMandataPint(JM) + Tacs.TempRitornoPint(JM)) / 2
                Next

                ' Uso is 4 here, so the blend applies, now with the hot-water output known from
                ' the first run.
                If Uso > 2 Then
                    For JM As Integer = 0 To 11
                        If RH.Q1gnOut(JM) + RW.Q1gnOut(JM) > 0 Then
                            RH.Tgnavg(JM) = (RH.TgnwPint(JM) * RH.Q1gnOut(JM) + 48 * RW.Q1gnOut(JM)) / (RH.Q1gnOut(JM) + RW.Q1gnOut(JM))
                        End If
                    Next
                End If

                'calcolo sola generazione riscaldamento
                CalcoloDirettivaB2(d0, Tacs, RH)

                'risultati mensili procedura di base
                For JM As Integer = 0 To 11
                    ' Copies the heating run into the heating-side local arrays.
                    QgnInJ(JM) = RH.Qgnin(JM)
                    QgnAuxJ(JM) = RH.QgnAux(JM)
                    TaGnJ(JM) = d0.TaGn(JM)
                    TgnJpint(JM) = RH.TgnwPint(JM)
                    TgnJavgpint(JM) = Tacs.TempRitornoPint(JM)
                    QgnOutLTH(JM) = RH.Qgnlt(JM)
                    QAUxRl(JM) = RH.QgnAuxRl(JM)
                    QgnEnvRl(JM) = RH.QgnEnvRl(JM)
                    Qgnrl(JM) = RH.Qgnrl(JM)
                    TonH(JM) = RH.TempoAttivazione(JM)
                    AuxElH(JM) = RH.QgnAuxEl(JM)
                Next

            End If
        End Select

        '----calcolo energia elettrica circuito generazione------------
        wAttivazioneCircuitoGenerazione(xmlG, flagPresenzaCircuitoGenerazione, CodiceGenerazione)

        ' The flag and the generation code come from wAttivazioneCircuitoGenerazione. With a
        ' separate generation circuit, code 1 adds only the hot-water circuit, code 2 only the
        ' heating circuit, and any other code adds both.
        If flagPresenzaCircuitoGenerazione Then
            'aggiunta quota elettrica circuito generazione riscaldamento e acs
            If CodiceGenerazione <> 2 Then
                ' The hot-water circuit is timed over full calendar-month hours.
                For JM As Integer = 0 To 11
                    OreFunz(JM) = GGMese(JM) * 24
                Next
                ' Receives the hot-water output this generator covers together with AuxElW, the
                ' array that ends up as the hot-water circuit electricity.
                Call wAuxElCircuitoGeneratoreScambiatore(xmlG, RW.Q1gnOut, OreFunz, AuxElW)
            End If

            If CodiceGenerazione <> 1 Then
                ' The heating circuit is timed over heating-season hours only.
                For JM As Integer = 0 To 11
                    OreFunz(JM) = fGiorniFunzionamentoMeseRiscaldamento(JM) * 24
                Next
                Call wAuxElCircuitoGeneratoreScambiatore(xmlG, RH.Q1gnOut, OreFunz, AuxElH)
            End If

        Else
            ' Without a separate circuit, activation time is FcuPx times the calendar hours,
            ' rounded to 2 decimals. For example, 0.25 × 744 = 186 h. wAuxElCircuitoGeneratore
            ' then turns it into QgnAuxEl.
            Select Case CodiceGenerazione
            Case 1
                For ggm As Integer = 0 To 11
                    RW.TempoAttivazione(ggm) = Math.Round(RW.FcuPx(ggm) * (GGMese(ggm) * 24), 2)
                Next
                'aggiornamento consumo di energia elettrica circuito generazione

                wAuxElCircuitoGeneratore(xmlG, RW.TempoAttivazione, RW.QgnAuxEl, xmlG.FindChild("Circuito_Generazione").Content, 2)
                'disgregazione risultati per impianti di sola acs e per gli impianti di acs combinata
                For JM As Integer = 0 To 11
                    ' The circuit electricity replaces the AuxElH and AuxElW values from the
                    ' calculation and is split by Ph and Pw.
                    AuxElH(JM) = RW.QgnAuxEl(JM) * Ph(JM)
                    AuxElW(JM) = RW.QgnAuxEl(JM) * Pw(JM)
                Next
            ' Code 2 takes the activation time from the heating results instead of the hot-water
            ' ones.
            Case 2
                For ggm As Integer = 0 To 11
                    RH.TempoAttivazione(ggm) = Math.Round(RH.FcuPx(ggm) * (GGMese(ggm) * 24), 2)
                Next
                'aggiornamento consumo di energia elettrica circuito generazione

                wAuxElCircuitoGeneratore(xmlG, RH.TempoAttivazione, RH.QgnAuxEl, xmlG.FindChild("Circuito_Generazione").Content, 2)
                'disgregazione risultati per impianti di sola acs e per gli impianti di acs combinata
                For JM As Integer = 0 To 11
                    AuxElH(JM) = RH.QgnAuxEl(JM) * Ph(JM)
                    AuxElW(JM) = RH.QgnAuxEl(JM) * Pw(JM)
                Next
            ' Any other code is handled exactly like code 2.
            Case Else
                For ggm As Integer = 0 To 11
                    RH.TempoAttivazione(ggm) = Math.Round(RH.FcuPx(ggm) * (GGMese(ggm) * 24), 2)
                Next
                'aggiornamento consumo di energia elettrica circuito generazione

                wAuxElCircuitoGeneratore(xmlG, RH.TempoAttivazione, RH.QgnAuxEl, xmlG.FindChild("Circuito_Generazione").Content, 2)
                'disgregazione risultati per impianti di sola acs e per gli impianti di acs combinata
                For JM As Integer = 0 To 11
                    AuxElH(JM) = RH.QgnAuxEl(JM) * Ph(JM)
                    AuxElW(JM) = RH.QgnAuxEl(JM) * Pw(JM)
                Next
            End Select
        End If

        '-----------------calcolo emissioni di Co2 equivalente per energia elettrica ausiliari-------
        RH.CO2Aux = Nothing
        ' CO2 for auxiliaries is kemaux times energy/1000, rounded to 5 decimals. For example,
        ' 150,000 gives kemaux × 150. Only positive amounts count.
        RW.CO2Aux = Nothing
        ReDim RH.CO2Aux(11)
        ReDim RW.CO2Aux(11)
        For ggm As Integer = 0 To 11
            If QgnAuxJ(ggm) > 0 Then
                RH.CO2Aux(ggm) = Math.Round(kemaux * (QgnAuxJ(ggm) / 1000), 5)
            End If
            If QgnAuxJ1(ggm) > 0 Then
                RW.CO2Aux(ggm) = Math.Round(kemaux * (QgnAuxJ1(ggm) / 1000), 5)
            End If
            If AuxElH(ggm) > 0 Then
                ' Circuit electricity adds its own CO2 on top of the generator auxiliaries of the
                ' same month.
                RH.CO2Aux(ggm) = RH.CO2Aux(ggm) + Math.Round(kemaux * (AuxElH(ggm) / 1000), 5)
            End If
            If AuxElW(ggm) > 0 Then
                RW.CO2Aux(ggm) = RW.CO2Aux(ggm) + Math.Round(kemaux * (AuxElW(ggm) / 1000), 5)
            End If
        Next

        'calcolo effettivo fabbisogno annuale
        'calcolo fuel ed emissione co2 equivalente
        'attribuzione dati a variabili generatore
        RH.Qpdel = Nothing
        ' Primary-energy arrays are recreated so fields not set for this carrier type remain zero.
        RH.Qpren = Nothing
        RH.Qptot = Nothing
        RH.QEl = Nothing
        RH.QpdelEl = Nothing
        RH.QprenEL = Nothing
        ReDim RH.QpdelEl(11)
        ReDim RH.QprenEL(11)
        ReDim RH.QEl(11)
        ReDim RH.Qpdel(11)
        ReDim RH.Qpren(11)
        ReDim RH.Qptot(11)
        RW.Qpdel = Nothing
        RW.Qpren = Nothing
        RW.Qptot = Nothing
        RW.QEl = Nothing
        RW.QpdelEl = Nothing
        RW.QprenEL = Nothing
        ReDim RW.QpdelEl(11)
        ReDim RW.QprenEL(11)
        ReDim RW.QEl(11)
        ReDim RW.Qpdel(11)
        ReDim RW.Qpren(11)
        ReDim RW.Qptot(11)

        For ggm As Integer = 0 To 11
            ' Primary energy is computed from the unrounded input and rounded to whole units. For
            ' example, 1,234,567.8 × 1.05 = 1,296,296.19 becomes 1,296,296.
            RH.Qpdel(ggm) = Math.Round(QgnInJ(ggm) * fattorePEN, 0)
            RW.Qpdel(ggm) = Math.Round(QgnInJ1(ggm) * fattorePEN, 0)
            '----correzione dovuta a inserimento pompa di calore/elettrica
            If TipoCombustibileId192 = "0" Then
                ' A fuel id of "0" marks an electric carrier. Its energy and renewable share go to
                ' the electric fields, and Qpren stays zero.
                RW.QEl(ggm) = QgnInJ1(ggm)
                RH.QEl(ggm) = QgnInJ(ggm)
                RH.QpdelEl(ggm) = Math.Round(QgnInJ(ggm) * fattorePEN, 0)
                RH.QprenEL(ggm) = Math.Round(QgnInJ(ggm) * fattorePREN, 0)
                RW.QpdelEl(ggm) = Math.Round(QgnInJ1(ggm) * fattorePEN, 0)
                RW.QprenEL(ggm) = Math.Round(QgnInJ1(ggm) * fattorePREN, 0)
            Else
                ' For other carriers, the renewable share goes to Qpren, and the electric fields
                ' stay zero.
                RW.Qpren(ggm) = Math.Round(QgnInJ1(ggm) * fattorePREN, 0)
                RH.Qpren(ggm) = Math.Round(QgnInJ(ggm) * fattorePREN, 0)
            End If
            'calcolo fabbisogno totale
            RH.Qptot(ggm) = RH.Qpdel(ggm) + RH.Qpren(ggm) + RH.QprenEL(ggm)
            ' The total adds both renewable fields, but only one of them is non-zero for a given
            ' carrier.
            RW.Qptot(ggm) = RW.Qpdel(ggm) + RW.Qpren(ggm) + RW.QprenEL(ggm)
        Next
        For ggm As Integer = 0 To 11
            ' Rounding happens after the primary-energy step, so stored inputs are rounded while
            ' Qpdel comes from the exact values.
            QgnInJ(ggm) = Math.Round(QgnInJ(ggm), 0)
            QgnInJ1(ggm) = Math.Round(QgnInJ1(ggm), 0)
            QgnAuxJ(ggm) = Math.Round(QgnAuxJ(ggm), 0)
            QgnAuxJ1(ggm) = Math.Round(QgnAuxJ1(ggm), 0)
            TaGnJ(ggm) = Math.Round(TaGnJ(ggm), 2)
            TaGnTemp(ggm) = Math.Round(TaGnTemp(ggm), 2)
            TgnJpint(ggm) = Math.Round(TgnJpint(ggm), 2)
            TgnJpintTemp(ggm) = Math.Round(TgnJpintTemp(ggm), 2)
            TgnJavgpint(ggm) = Math.Round(TgnJavgpint(ggm), 2)
            TgnJavgpintTemp(ggm) = Math.Round(TgnJavgpintTemp(ggm), 2)
            QgnOutLTH(ggm) = Math.Round(QgnOutLTH(ggm), 0)
            QgnOutLTW(ggm) = Math.Round(QgnOutLTW(ggm), 0)
            QAUxRl(ggm) = Math.Round(QAUxRl(ggm), 0)
            QAUxRlWtot(ggm) = Math.Round(QAUxRlWtot(ggm), 0)
            QgnEnvRl(ggm) = Math.Round(QgnEnvRl(ggm), 0)
            QgnEnvRlW(ggm) = Math.Round(QgnEnvRlW(ggm), 0)
            Qgnrl(ggm) = Math.Round(Qgnrl(ggm), 0)
            QgnrlW(ggm) = Math.Round(QgnrlW(ggm), 0)
            TonH(ggm) = Math.Round(TonH(ggm), 2)
            TonW(ggm) = Math.Round(TonW(ggm), 2)
            AuxElH(ggm) = Math.Round(AuxElH(ggm), 0)
            AuxElW(ggm) = Math.Round(AuxElW(ggm), 0)
        Next

        'analisi graduatoria riscaldamento---
        'creazione sottosistema da caricare
        If Uso = 2 Or Uso = 3 Or Uso = 4 Then
            ' Only usages 2, 3 and 4 fill the heating subsystem.
            For ggm As Integer = 0 To 11
                If QgnInJ(ggm) > 0 Then
                    ' Delivered CO2 uses the carrier factor on energy/1000. Fuel is input/PCI to 3
                    ' decimals, e.g. 9,500,000 / 9500 = 1000.000, and it stays zero when PCI is
                    ' not positive.
                    RH.CO2Del(ggm) = Math.Round(fattoreCO2 * (QgnInJ(ggm) / 1000), 5)
                    If PCI > 0 Then RH.Fuel(ggm) = Math.Round(QgnInJ(ggm) / PCI, 3)
                End If
            Next

            'bilacio energetico utiliizzato per metodo statico
            aEtagn = Nothing
            ' A new array is needed because Sottosistemah keeps a reference to it; the hot-water
            ' side gets a separate one later.
            ReDim aEtagn(11)
            RH.QgnOut = Nothing
            ReDim RH.QgnOut(11)
            For JM As Integer = 0 To 11
                ' The ratio is requested output over output plus losses, to 4 decimals, e.g.
                ' 5,000,000 / 5,500,000 = 0.9091, and stays 0 when the sum is not positive.
                QgnOut = QgnOutH(JM) + QgnOutLTH(JM)
                If QgnOut > 0 Then
                    aEtagn(JM) = Math.Round((QgnOutH(JM) / QgnOut), 4)
                End If
                ' QgnOut holds the full requested heating output, while Q1gnout holds the part
                ' this generator covers.
                RH.QgnOut(JM) = QgnOutH(JM)
                Sottosistemah.Q1gnout(JM) = RH.Q1gnOut(JM)
                Sottosistemah.Qgnout(JM) = RH.QgnOut(JM)
            Next

            ' Arrays are assigned by reference, so the subsystem shares these local arrays rather
            ' than holding copies.
            Sottosistemah.Ton = TonH
            Sottosistemah.GenDir.TaGn = TaGnJ
            Sottosistemah.GenDir.TempMediaPint = TgnJpint
            Sottosistemah.GenDir.TempRitornoPint = TgnJavgpint
            Sottosistemah.GenDir.Qgnlt = QgnOutLTH
            Sottosistemah.GenDir.aEtagn = aEtagn
            Sottosistemah.GenDir.QgnAux = QgnAuxJ
            Sottosistemah.GenDir.QgnAuxRl = QAUxRl
            Sottosistemah.GenDir.QgnEnvRl = QgnEnvRl
            Sottosistemah.GenDir.Qgnrl = Qgnrl
            For JM As Integer = 0 To 11
                Sottosistemah.Qgnin = QgnInJ
            Next
            ' Qgnin and Qdel refer to the same array, as do Qaux and Energia_da_rete below.
            Sottosistemah.Qdel = QgnInJ
            Sottosistemah.fpnren = fattorePEN
            Sottosistemah.fpren = fattorePREN
            Sottosistemah.fptot = fattorePTOT
            Sottosistemah.QPdel = RH.Qpdel
            Sottosistemah.QPren = RH.Qpren
            Sottosistemah.QPtot = RH.Qptot
            Sottosistemah.Qel = RH.QEl
            Sottosistemah.QPdel_EL = RH.QpdelEl
            Sottosistemah.QPren_EL = RH.QprenEL
            Sottosistemah.CO2emdel = RH.CO2Del
            Sottosistemah.kemdel = fattoreCO2
            Sottosistemah.Qaux = QgnAuxJ
            Sottosistemah.QgnAuxEl = AuxElH
            For JM As Integer = 0 To 11
                ' The caller's heating auxiliary total gains both the generator auxiliaries and
                ' the circuit electricity.
                QAUxH(JM) = QAUxH(JM) + QgnAuxJ(JM) + AuxElH(JM)
            Next
            ' The auxiliary primary-energy and CO2 factors are module-level values, not values
            ' read from this node.
            Sottosistemah.fpaux = fpaux
            Sottosistemah.CO2emaux = RH.CO2Aux
            Sottosistemah.kemaux = kemaux
            Sottosistemah.Combustibile_id192 = TipoCombustibileId192
            Sottosistemah.Combustibile_Descrizione = Sottosistemah.Vett.TipoCombDescr
            Sottosistemah.Combustibile_Unita_Misura = Sottosistemah.Vett.Umisura
            Sottosistemah.Combustibile_Consumo = RH.Fuel
            Sottosistemah.Energia_da_rete = QgnAuxJ
        End If

        If Uso = 1 Or Uso = 3 Or Uso = 4 Then
            ' Only usages 1, 3 and 4 fill the hot-water subsystem, with the same CO2 and fuel
            ' rules as heating.
            For ggm As Integer = 0 To 11
                If QgnInJ1(ggm) > 0 Then
                    RW.CO2Del(ggm) = Math.Round(fattoreCO2 * (QgnInJ1(ggm) / 1000), 5)
                    If PCI > 0 Then RW.Fuel(ggm) = Math.Round(QgnInJ1(ggm) / PCI, 3)
                End If
            Next

            'bilacio energetico utiliizzato per metodo statico
            aEtagn = Nothing
            ' A new array here leaves the one already handed to Sottosistemah unchanged.
            ReDim aEtagn(11)
            RW.QgnOut = Nothing
            ReDim RW.QgnOut(11)
            For JM As Integer = 0 To 11
                ' Same efficiency ratio as for heating, using the hot-water need and losses.
                QgnOut = QgnOutW(JM) + QgnOutLTW(JM)
                If QgnOut > 0 Then
                    aEtagn(JM) = Math.Round((QgnOutW(JM) / QgnOut), 4)
                End If
                RW.QgnOut(JM) = QgnOutW(JM)
                Sottosistemaw.Q1gnout(JM) = RW.Q1gnOut(JM)
                Sottosistemaw.Qgnout(JM) = RW.QgnOut(JM)
            Next

            ' These are again shared references to the hot-water local arrays.
            Sottosistemaw.Ton = TonW
            Sottosistemaw.GenDir.TaGn = TaGnTemp
            Sottosistemaw.GenDir.TempMediaPint = TgnJpintTemp
            Sottosistemaw.GenDir.TempRitornoPint = TgnJavgpintTemp
            Sottosistemaw.GenDir.Qgnlt = QgnOutLTW
            Sottosistemaw.GenDir.aEtagn = aEtagn
            Sottosistemaw.GenDir.QgnAux = QgnAuxJ1
            Sottosistemaw.GenDir.QgnAuxRl = QAUxRlWtot
            Sottosistemaw.GenDir.QgnEnvRl = QgnEnvRlW
            Sottosistemaw.GenDir.Qgnrl = QgnrlW
            Sottosistemaw.Qgnin = QgnInJ1
            Sottosistemaw.Qdel = QgnInJ1
            Sottosistemaw.fpnren = fattorePEN
            Sottosistemaw.fpren = fattorePREN
            Sottosistemaw.fptot = fattorePTOT
            Sottosistemaw.QPdel = RW.Qpdel
            Sottosistemaw.QPren = RW.Qpren
            Sottosistemaw.QPtot = RW.Qptot
            Sottosistemaw.Qel = RW.QEl
            Sottosistemaw.QPdel_EL = RW.QpdelEl
            Sottosistemaw.QPren_EL = RW.QprenEL
            Sottosistemaw.CO2emdel = RW.CO2Del
            Sottosistemaw.kemdel = fattoreCO2
            Sottosistemaw.Qaux = QgnAuxJ1
            Sottosistemaw.QgnAuxEl = AuxElW
            ' The caller's hot-water auxiliary total gains both the generator auxiliaries and the
            ' circuit electricity.
            For JM As Integer = 0 To 11
                QAUxW(JM) = QAUxW(JM) + QgnAuxJ1(JM) + AuxElW(JM)
            Next
            Sottosistemaw.fpaux = fpaux
            Sottosistemaw.CO2emaux = RW.CO2Aux
            Sottosistemaw.kemaux = kemaux
            Sottosistemaw.Combustibile_id192 = TipoCombustibileId192
            Sottosistemaw.Combustibile_Descrizione = Sottosistemaw.Vett.TipoCombDescr
            Sottosistemaw.Combustibile_Unita_Misura = Sottosistemaw.Vett.Umisura
            Sottosistemaw.Combustibile_Consumo = RW.Fuel
            Sottosistemaw.Energia_da_rete = QgnAuxJ1
        End If

        'aggiunta generatori per sezione dati
        Select Case Uso
        ' Registration goes under the generator guid in the zone chosen by sguid when poggetto is
        ' "Zona", and otherwise in the plant-level collections.
        Case 1
            If poggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(sguidgen, Sottosistemaw)
            Else
                DatiC.IACS.gt.Gen.Add(sguidgen, Sottosistemaw)
            End If
        Case 2
            If poggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(sguidgen, Sottosistemah)
            Else
                DatiC.IRisc.gt.Gen.Add(sguidgen, Sottosistemah)
            End If
        ' Every usage other than 1 and 2 registers both subsystems, even where one side was not
        ' filled.
        Case Else
            If poggetto = "Zona" Then
                DatiC.ZoneT(sguid).FabbRisc.gt.Gen.Add(sguidgen, Sottosistemah)
                DatiC.ZoneT(sguid).FabbACS.gt.Gen.Add(sguidgen, Sottosistemaw)
            Else
                DatiC.IRisc.gt.Gen.Add(sguidgen, Sottosistemah)
                DatiC.IACS.gt.Gen.Add(sguidgen, Sottosistemaw)
            End If
        End Select

        ' Leaves the caller only the uncovered load, truncated toward zero by Fix, so a later
        ' generator covers the rest. For example, 5,000,000.7 − 3,000,000 becomes 2,000,000.
        For ggm As Integer = 0 To 11
            QgnOutW(ggm) = Fix(QgnOutW(ggm) - RW.Q1gnOut(ggm))
            QgnOutH(ggm) = Fix(QgnOutH(ggm) - RH.Q1gnOut(ggm))
        Next

    End Sub

#End Region


End Module
