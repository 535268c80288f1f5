Option Compare Text
Imports IXDEZA.mVariabili
Imports IXDEZA.mFunctionCalc1

Module mDistribuzione
#Region "Struttura Appendice A e funzioni relative a Appendice A"
    Public appA As AppendiceA

    ''' <summary>
    ''' Returns False only when the depth or spacing check fails, after showing a message. Otherwise
    ''' Ri goes into every kappa entry and into trasm, and it returns True.
    ''' </summary>
    Public Function CalcolaTrasmittanzaTubazioni(ByVal AppenA As AppendiceA, ByVal tipo As Integer, ByVal interrate As Boolean, ByRef trasm As Single) As Boolean
        With AppenA.calcTrasm
            Dim diamIso As Single
            Dim diamTot As Single
            Dim trasmIso As Single
            Dim trasmStrati As Single
            Dim dstr As Single
            Dim Ri As Single
            Dim ris As Boolean
            Dim i As Integer
            diamIso = .diametroEstTubo
            trasmStrati = 0#
            ' A single pipe in air skips the layer sum and both checks, so diamTot and trasmStrati
            ' stay 0 for that case.
            If tipo = 0 And interrate = False Then
            Else
                ' The first layer's inner diameter is the bare pipe. For example, a 0.05 pipe with
                ' a 0.02 layer gives diamTot 0.09.
                With .strato(0)
                    diamTot = diamIso + 2 * .spessoreIso
                    ' strato(0) is read on every path that gets here, so the list needs at least
                    ' one entry even when numStratiIso is 0 or 1.
                    trasmStrati = CalcolaStrati(.lambda, diamTot, diamIso)
                End With
                ' Each further layer starts at the previous outer diameter, so the list order must
                ' match the order of the layers from the pipe outwards.
                For i = 1 To (.numStratiIso - 1)
                    With .strato(i)
                        dstr = diamTot
                        diamTot = diamTot + 2 * .spessoreIso
                        trasmStrati = trasmStrati + CalcolaStrati(.lambda, diamTot, dstr)
                    End With
                Next i
                If tipo = 1 And interrate = False Then
                Else
                    ' A Z of zero or below skips the depth check.
                    If .Z > 0 Then
                        If diamTot / 2 > .Z Then
                            ris = False
                            ucMsg.NuovoMessaggio(16, "Dato non corretto! Il valore di profondità di incasso è inferiore del raggio della tubazione.")
                            Return ris


                        End If
                    End If
                    If .interasseTubo > 0 Then
                        If diamTot > .interasseTubo Then
                            ucMsg.NuovoMessaggio(16, "Dato non corretto! Il valore di interasse delle tubazioni è inferiore del diametro della tubazione.")
                            ris = False
                            Return ris


                        End If
                    End If
                End If

            End If
            ' A tipo outside 0 to 3 leaves Ri at 0.
            Select Case tipo
                Case Is = 0 'Tubazione singola
                    If interrate = True Then
                        Ri = pi / (CalcolaTuboSingMuro(trasmStrati, .lambdaG, .Z, diamTot))
                    Else
                        ' Only aAir values 10 and 4 set Ri here, and both use the bare pipe
                        ' diameter. Any other aAir leaves Ri at 0.
                        If .aAir = 10 Then 'Ventilazione forzata 30 volte il diamtro esterno
                            Ri = 51.83627878423154 * diamIso
                        ElseIf .aAir = 4 Then
                            If (AppenA.posizioneTubazioni = 0 Or AppenA.posizioneTubazioni = 1 Or AppenA.posizioneTubazioni = 4 Or AppenA.posizioneTubazioni = 9) Then
                                ' trasmStrati is reused to hold the temperature difference. Taking
                                ' its absolute value gives the same result for pipes colder than
                                ' the surroundings.
                                trasmStrati = AppenA.tempMedia.tAvg - AppenA.tAmb
                                If trasmStrati < 0 Then trasmStrati = Math.Abs(trasmStrati)
                                ' For example, diamIso 0.05 and a difference of 20 give 10.1788 *
                                ' 0.05 * 20^0.3 ≈ 1.25.
                                Ri = 10.17876019763092 * diamIso * trasmStrati ^ 0.3
                            Else
                                'per il solo pavimento .aAir = 4 gia' assegnato
                            End If
                        End If
                    End If
                Case Is = 1 'Coppia di tubazioni
                    If interrate = True Then
                        ' A Z of 0 leaves Ri at 0.
                        If .Z <> 0 Then Ri = pi / (CalcolaTuboSingMuro(trasmStrati, .lambdaG, .Z, diamTot) + CalcolaTuboDoppioMuro(.Z, .interasseTubo, .lambdaG))
                    Else
                        If diamTot <> 0 Then
                            Ri = pi / CalcolaTuboIsoAria(trasmStrati, .aAir, diamTot)
                        End If
                    End If
                Case Is = 2
                    If diamTot <> 0 Then
                        ' A zero resistance here would divide by zero, so Ri stays 0 instead.
                        If CalcolaTuboSingMuro(trasmStrati, .lambdaG, .Z, diamTot) <> 0 Then
                            Ri = pi / (CalcolaTuboSingMuro(trasmStrati, .lambdaG, .Z, diamTot))
                        End If
                    End If
                Case Is = 3
                    ' Any error on the next line is ignored, and Ri keeps its value of 0.
                    On Error Resume Next
                    Ri = pi / (CalcolaTuboSingMuro(trasmStrati, .lambdaG, .Z, diamTot) + CalcolaTuboDoppioMuro(.Z, .interasseTubo, .lambdaG))
                    On Error GoTo 0

            End Select
            ' The log terms go negative when 4·Z is smaller than the insulated diameter, and that
            ' can make Ri negative.
            If Ri < 0 Then Ri = 0
            Call AssegnaCostanteAdArray(Ri, .kappa)
            ' This rounds to four decimals, for example 1.25037 becomes 1.2504. The kappa entries
            ' keep the unrounded value.
            trasm = Format(Ri, "0.0000")
            Return True
        End With
    End Function

    ''' <summary>
    ''' This returns 0, not strati, when aair or disoEst is zero. For example, strati 0.75, aair 10
    ''' and diameter 0.1 give 1.75.
    ''' </summary>
    Public Function CalcolaTuboIsoAria(ByVal strati As Single, ByVal aair As Integer, ByVal disoEst As Single) As Single
        'S_ = S + 1 / (forzata * disoEst)
        '1/(α_aria*D_iso)
        Dim resistenzaIsoAria As Single
        If aair * disoEst = 0 Then
        Else
            resistenzaIsoAria = strati + 1 / (aair * disoEst)
        End If
        Return resistenzaIsoAria
    End Function

    ''' <summary>
    ''' This is 1/(2λG)·ln(√(1+(2z/e)²)). A zero lambdaG or e gives 0. For example, z 1, e 0.5 and
    ''' λG 1 give ln(√17)/2 ≈ 0.708.
    ''' </summary>
    Public Function CalcolaTuboDoppioMuro(ByVal z As Single, ByVal e As Single, ByVal lambdaG As Single) As Single

        Dim term1 As Single
        If lambdaG = 0 Then
        Else
            term1 = (1 / (2 * lambdaG))
        End If
        Dim term2 As Single
        If e = 0 Then

        Else
            term2 = Math.Log(Math.Sqrt(1 + (4 * z * z) / (e * e)))
        End If
        Return term1 * term2


    End Function
    ''' <summary>
    ''' A zero lambdaG or disoEst drops the ground term and returns strati alone. For example, z 1,
    ''' D 0.1 and λG 1 add ln(40)/2 ≈ 1.844.
    ''' </summary>
    Public Function CalcolaTuboSingMuro(ByVal strati As Single, ByVal lambdaG As Single, ByVal z As Single, ByVal disoEst As Single)
        'cilindrico 
        'CalcolaTuboIsoAria(0, 10, 79.8132) = 0.0159
        'measured in meters per Watt (m*K/W)
        'S_ = S + 1/(2κ_G) * ln⁡((4*z)/D_iso )
        '    κ_G	di	W/(m*K)	Conduttività termica del^(‘‘) mezzo di interramento
        'λ0 == k_G conduttività terrreno sabbia asciutta = 0,3
        Dim term1 As Single
        If lambdaG = 0 Then
        Else
            term1 = (1 / (2 * lambdaG))
        End If
        Dim term2 As Single
        If disoEst = 0 Then

        Else
            term2 = Math.Log(4 * z / disoEst)
        End If
        Dim UnsingoloMuro = strati + term1 * term2
        Return (UnsingoloMuro)
        'tubazioni interrate
        'uguale al caso annterire soo che Rsi=0   'non ho la resistenza superficale flusso nel terreno
    End Function


    ''' <summary>
    ''' A zero lambda or DTubo gives 0.
    ''' </summary>
    Public Function CalcolaStrati(ByVal lambda As Single, ByVal DIso As Single, ByVal DTubo As Single) As Single
        'CalcolaStrati(0.038, 0.1085, 0.0511)=0.7539
        '1/(2*lambda) * ln(DIso/D_tubo)
        'measured in meters per Watt (m*K/W)

        Dim term1 As Single
        If lambda = 0 Then
        Else
            term1 = (1 / (2 * lambda))
        End If
        Dim term2 As Single
        If DTubo = 0 Then

        Else
            term2 = Math.Log(DIso / DTubo)
        End If

        Dim total As Single = term1 * term2

        Return total

    End Function
    Public Structure AppendiceA
        Dim posizioneTubazioni As Integer

        Dim btrx As Single 'coefficiente riduzione temperatura locale non riscaldato btrx 0÷1
        Dim percentualeRec As Integer 'percentuale di recirucolazione
        '375
        Dim regolazioneZona As Boolean

        '378
        Public calcTrasm As mDistribuzione.CalcoloTrasmittanza

        'per determinare se è stato effettuato una call ricaloartore o read or file
        'parametro inserito non fa parte dell'appenidice A
        'imposta la procedura nell'oppurtina dipendenza
        Dim trasmittanza As Single
        Dim txtTrasmCalc As Boolean '385

        '404
        Dim lunghezza As Single
        Dim staffePresenti As Boolean

        Dim lunghezzaEqSf As Single 'lunghezza equivalente per singolo tubo singola fila
        '406 
        Dim numPompe As Integer
        Dim numValvole As Integer
        Dim numFlange As Integer
        Dim lunghezzaEqCT As Single ' lunghezza equicalente cambi traiettoria
        Dim trasmEq As Single

        Dim tAmb As Single
        Dim tAmbiente As List(Of Single)

        Dim tempMedia As mDistribuzione.Tmedia


    End Structure
    Public Structure CalcoloTrasmittanza 'Appendice A
        Dim origineDati As Integer 'origine dei dati: 0 lambda da normativa file, 1 valori manuali inseriti dall'utente (per le sperimentazioni)

        'CALCOLO DELLA TRASMITTANZA TERMICA DI TUBAZIONI
        Dim tipoTubazioni As Integer 'deve essere impostato prima. 0 tubazione singola, 1 tubazione adiacente in vista, 2 interrate, 3 interrate coppia

        'se la tubazione è isolata in aria oppure no, il calcolo è già previsto nel programma
        'se cè l'isolamento
        Dim diametroEstTubo As Single 'può essere ammesso anche il valore zero che corrisponde ad un tubo senza isolante
        ''' <summary>
        ''' This is used as the upper bound of the layer loop.
        ''' </summary>
        Dim numStratiIso As Single
        Dim aAir As Integer  '1 convezione naturale, 2 vent forz 10 vol/h, 3 vent forz 30 vol/h, 10 vent. forzata
        Dim interasseTubo As Single 'distanza pari 5 per avere il doppio muro
        Dim strato As List(Of Strati)

        'VALORI bELOW IPOTIZZANDO TUBAZIONI INTERRATE caso 2
        Dim originedatiLambdaG As Single
        Dim lambdaG As Single
        Dim origineDatiZ As Single
        Dim Z As Single

        'sulla base di appllicato isolante ho Kappa per ogni tipo di temperatura
        Dim kappa() As Single 'applico la resistenza data riduzione sulla base delle temperature

    End Structure
    Public Structure Strati
        '385 va in Temperatura accessibili perche...trm è lambda 
        Dim numStrato As Integer
        Dim spessoreIso As Single 'assume valore zero se non è isolato
        Dim origineDatiLambda As String 'usato solo per l'inventario dei dati di inserimento
        Dim lambda As Single 'trasmittanza dell'isolante
    End Structure

    'sovratemperature e salti temperatura
    Public Structure Tmedia

        'TemperaturaMedia ' Ambiente.tAmb, 'deve essere inserita quella della zona, gestita nella parte della distribuzione
        Dim tAvg As Single
        Dim origineDati As Integer 'viene compilato successivamente alla definizione delle singolo circuito

        Dim origineDatiDescr As String 'usata solo per l'inventario
        Dim tipoCircuito As Integer 'campo valido solo se origineDati=1 oppure solo nel calcolo della potenzialità del sistema
        '''dati forniti dall'utente se lorigine dei dati=0   OppureSalvati su file se origine dati =1
        Dim portata As Single

        Dim bRegolazione As Boolean
        Dim bValvola As Boolean
        '1.5°C salto temperatura di progetto
        Dim potenzaTerminali As Single ' Metodo di calcolo dell'effetto termico unitario, fissata la Q'int del terminale
        Dim esponenteCurva As Single

        Dim tempSetPoint As Single
        Dim tempSaltoRiferimento As Single
        Dim tempMandata As Single
        Dim tempRitorno As Single
        Dim tempSaltoPrj As Single
        Dim tempMediaTeorica As Single
        Dim sovraTempMandata As Single
        Dim tempValvola As Single

        '342
        Dim tipoTerminali As Integer


    End Structure

#End Region
End Module
