Option Compare Text

''' <summary>
''' All monthly arrays in this module have 12 entries. Index 0 holds month 1, as CalcoloTInt maps
''' month i to index i - 1.
''' </summary>
Module m_UNI13788

    Public iVTI As VTIin
    Public iVTISup As VTISuperficialeOut
    Public oVTI As VTIInterstizialeOut

    Public Structure VTIin

        Public AmbienteConfinante As Integer
        Public TempAmbiente As Single

        'INGRESSI PER IL CALCOLO IGROMETRICO
        Public blnStrutturaLeggera As Boolean
        Public tipoCalcoloUmiditaInterna As Integer
        Public ClasseUmidita As Integer
        Public UmiditaRelativa As Single
        Public RicambioCostante As Single
        Public RicambioVariabileP1 As Single
        Public RicambioVariabileP2 As Single
        Public ProduzioneVapore As Single
        Public VolumeAmbiente As Single

        Public MediaTEstMin As Single
        Public UmiditaMax As Single

        Public Te() As Single   'temperature esterne medie mensili
        Public pe() As Single    'pressione Pa al frontiera esterna
        Public pi() As Single    'pressione Pa al frontiera interna
        Public TI() As Single   'Temperature interne

        Public MeseAccensione As Integer   'Si inizializzano al mese di Gennaio
        Public MeseSpegnimento As Integer  'Si inizializzano al mese di Gennaio

    End Structure

    Public Structure VTISuperficialeOut

        Public Te() As Single   'temperature esterne medie mensili
        Public pe() As Single   'pressione Pa al frontiera esterna

        Public n() As Single     'ricambio d'aria espresso in 1/h
        Public dp() As Single    'Pressione di vapore prodotta in Pascal
        Public pi() As Single    'pressione Pa al frontiera interna
        Public Psattsi() As Single   'pressione di saturazione in Pa  alla temperatura di saturazione
        Public tsimin() As Single    'Temperatura minima superficiale
        Public TI() As Single   'Temperature interne
        Public Frsi() As Single      'Fattore di Temperatura Superficiale Interna
        Public Tsi() As Single  'Temperature superficiali

        Public fRsiMax As Single        'fattore di Temperatura Superficiale minimo
        Public fRsiL As Single        'fattore di Temperatura Superficiale minimo limite
        Public MeseCritico As Integer               'Mese critico per fRsi

    End Structure

    Public Structure VTIInterstizialeOut

        Public Te() As Single   'temperature esterne medie mensili
        Public pe() As Single   'pressione Pa al frontiera esterna
        Public TI() As Single   'Temperature interne
        Public pi() As Single   'Pressione interna Pa

        Public nStrati As Integer                'Numero di strati delle intercapedini
        Public mesePartenza As Integer           'Mese di partenza della verifica
        Public ps() As String        'Pressione di saturazione
        Public pv() As String        'Pressione di vapore dello straton x
        Public GC() As String
        Public condensa() As String  'Indicazione se c'è condensa o no
        Public Temp() As String     'Temperatura dello strato x nel mese
        Public Ma() As String       'Quantità di vapore condensata
        Public d As String        'Spessore in m dello strato x
        Public sd As String       'Spessore d'aria equivalente alla diffusività del vapore
        Public DT As Single      'Differenza di temperatura tra E e I
        Public sdt As Single     'Somma dei sd
        Public RisultatoVerifica As Integer  'Individua se la verifica ha avuto esito positivo, negativo, 
        Public SituazioneCondensa As String       'Testo riportante la quantità di vapore condensata in kg/m2

        Public MeseCondensaMax As Integer        'Mese in cui è massima la condensa all'interno della struttura

    End Structure

    Public si() As InfoStrato

    Public Structure InfoStrato

        Public codice As String             'codice dello strato
        Public codiceInterfaccia As String  'codice dello strato
        Public Temp() As Single
        Public Psat() As Single
        Public pv() As Single
        Public bCondensazione() As Boolean
        Public GC() As Double
        Public Ma() As Double
        Public MaxMa As Single      ' Contiene la Ma Max prodotta
        Public MeseMaxMa As Integer
        Public bEvaporazioneCompleta As Boolean 'è true quando è stata raggiunta una condizioni di evaporazione totale della condensa accumulata nell'intercapedine
        Public sde As Double        'Sd dello strato

    End Structure

    Public Const ESTERNO As Integer = 0
    Public Const INTERNO As Integer = 1
    Public Const TERRENO As Integer = 2

    Public mPest() As Single   'Contiene la pressione parziale esterna
    Public mTint() As Single   'Contiene le Temperature INTERNE
    Public mTemperaturaTerreno As Single 'Temperatura del terreno corrispondente al mese di partenza procedura diffusione
    Public mPressioneTerreno As Single 'Pressione del terreno corrispondente al mese di partenza procedura diffusione

    ''' <summary>
    ''' Must run before any calculation, because the monthly arrays are Nothing until they are sized
    ''' here. It also shrinks si to a single layer.
    ''' </summary>
    Public Sub InizializzaVariabiliIgro()

        With iVTI
            ReDim .Te(11)
            ReDim .pe(11)
            ReDim .pi(11)
            ReDim .TI(11)

            .AmbienteConfinante = ESTERNO
            .TempAmbiente = 0
            .blnStrutturaLeggera = False
            .tipoCalcoloUmiditaInterna = 0
            .ClasseUmidita = 0
            .UmiditaRelativa = 0
            .RicambioCostante = 0
            .RicambioVariabileP1 = 0
            .RicambioVariabileP2 = 0
            .ProduzioneVapore = 0
            .VolumeAmbiente = 0
            .MediaTEstMin = 0
            .UmiditaMax = 0
            .MeseAccensione = 0
            .MeseSpegnimento = 0

        End With

        With iVTISup
            ReDim .Te(11)
            ReDim .pe(11)
            ReDim .n(11)
            ReDim .dp(11)
            ReDim .pi(11)
            ReDim .Psattsi(11)
            ReDim .tsimin(11)
            ReDim .TI(11)
            ReDim .Frsi(11)
            ReDim .Tsi(11)
            .fRsiMax = 0
            .MeseCritico = 0
        End With

        With oVTI
            ReDim .Te(11)
            ReDim .pe(11)
            ReDim .TI(11)
            ReDim .pi(11)
            .nStrati = 0
            .mesePartenza = 0
            ReDim .ps(11)
            ReDim .pv(11)
            ReDim .GC(11)
            ReDim .condensa(11)
            ReDim .Temp(11)
            ReDim .Ma(11)
            .d = Nothing
            .sd = Nothing
            .DT = 0
            .sdt = 0
            .RisultatoVerifica = 0
            .SituazioneCondensa = Nothing
            .MeseCondensaMax = 0
        End With

        ReDim si(0)
        With si(0)
            .codice = ""
            ReDim .Temp(11)
            ReDim .Psat(11)
            ReDim .pv(11)
            ReDim .bCondensazione(11)
            ReDim .GC(11)
            ReDim .Ma(11)
            .MaxMa = 0
            .MeseMaxMa = 0
            .bEvaporazioneCompleta = False
            .sde = 0
        End With

    End Sub

    ''' <summary>
    ''' The formula switches at T = 273.16, which is exactly 0 °C. At 0 °C both branches give logPs
    ''' = -2.2195983, so PrSat is about 611 Pa and the curve is continuous.
    ''' </summary>
    Public Function PrSat(ByVal Temp As Single) As Single

        '############################################################
        'Funzione che calcola la pressione di saturazione a una qualsiasi 
        'temperatura espressa in °C
        'Input:  Temp: temperatura al nodo in gradi centigradi
        'Output: Psat: pressione di saturazione del vapore in Pa
        '############################################################

        'Pressione atmosferica
        Const pmb As Double = 101325
        Dim T = Temp + 273.16
        Dim theta, TrS, DT, logPs As Double
        Dim a, b, c, d As Double
        Dim TS As Double = 273.16

        ' Guards the division TS / T at -273.16 °C.
        If T = 0 Then PrSat = pmb : Exit Function

        theta = TS / T
        TrS = 1 - theta

        If theta = 0 Then PrSat = pmb : Exit Function

        DT = 1 - 1 / theta

        If T >= TS Then
            a = 10.79586 * TrS - 2.2195983
            b = 5.02808 * Log10(theta)
            c = 0.00015047 * (1 - 10 ^ (8.29692 * DT))
            d = 0.00042873 * (10 ^ (4.76955 * TrS) - 1)
        Else
            a = 9.096936 * TrS
            b = -3.36654 * Log10(theta)
            c = 0.876817 * DT
            d = -2.2195983
        End If

        logPs = a + b + c + d

        PrSat = pmb * 10 ^ logPs

    End Function

    ''' <summary>
    ''' Returns 0 for x = 0 instead of negative infinity.
    ''' </summary>
    Public Function Log10(ByVal x As Double) As Double
        ' Errore   = NaN se x < 0
        Log10 = 0
        If x <> 0 Then Log10 = Math.Log(x) / Math.Log(10)
    End Function


    ''' <summary>
    ''' Sets b(0) to 270 per humidity class, so class 2 gives 540. A class outside 1..5 leaves b(0)
    ''' as the caller passed it. b(1) is always 0.
    ''' </summary>
    Public Sub DeterminaB(ByVal clss As Integer, ByVal b() As Single)
        ' partammo da una classe di umidità = 1
        Select Case clss
            Case 1
                b(0) = 270
            Case 2
                b(0) = 540
            Case 3
                b(0) = 810
            Case 4
                b(0) = 1080
            Case 5
                b(0) = 1350
        End Select

        b(1) = 0

    End Sub

    ''' <summary>
    ''' Pint is ByRef and re-dimensioned here, so the caller's array is replaced. An unknown mode
    ''' leaves all 12 values at 0.
    ''' </summary>
    Public Sub CalcPressioneInterna(ByRef iVTI As VTIin, ByRef test() As Single, ByRef pest() As Single, ByRef Tint() As Single, ByRef Pint() As Single)

        ' si esegue il calcolo solo se il calcolo della pressione interaza è diverso da pressione PUNTUALE
        Dim pestInt() As Single = New Single(11) {}
        Dim t(1) As Single
        Dim b(1) As Single

        ReDim Pint(11)

        Select Case iVTI.tipoCalcoloUmiditaInterna
            Case 1
                ' Per determinare la pressione parziale interna si esegue il calcolo come da normativa pag. 64 punto 3.3.2
                ' IN TABELLA A.4 reperisce i valori di  e b (pressione interna con clima B)
                ' pi(cli M) = pest + alfi x  x (b + all te - (TI)  b solo per edmici isolati a struttura leggera

                t(0) = 0
                t(1) = 20

                DeterminaB(iVTI.ClasseUmidita, b)

                For iMese As Integer = 0 To 11
                    pestInt(iMese) = Math.Round(InterpLineare(t, b, 1, test(iMese)), 0)
                    ' The excess is scaled by 1.1 before it is added: pe 600 and excess 540 give
                    ' 1194 Pa.
                    Pint(iMese) = Math.Round(pest(iMese) + pestInt(iMese) * 1.1, 0)
                Next

            Case 2
                ' Immissione Diretta della pressione interna dall'Utente
                For iMese As Integer = 0 To 11
                    ' Division binds first, so the factor is UmiditaRelativa + 0.05; 0.5 gives
                    ' 0.55. Fix truncates before rounding, and pest is ignored.
                    Dim DpSup As Single = Math.Round(Fix(PrSat(Tint(iMese)) * (iVTI.UmiditaRelativa + 5 / 100)), 0)
                    pestInt(iMese) = 0
                    Pint(iMese) = DpSup
                Next
            Case 3
                ' Modalità Calcolo pi=pe+pa
                '  La pressione parziale interna pi è determinata come la somma di pe e dp
                Dim RC As Single = iVTI.RicambioCostante * iVTI.VolumeAmbiente

                Dim QV As Single
                ' QV stays 0 when RC <= 0, which avoids a division by zero and adds no excess.
                If RC > 0 Then QV = iVTI.ProduzioneVapore / RC

                For iMese As Integer = 0 To 11
                    ' The /2 applies to the whole product, so this is QV * 462 times the mean of
                    ' the indoor and outdoor absolute temperatures.
                    pestInt(iMese) = Math.Round(QV * 462 * (273.15 + Tint(iMese) + (273.15 + test(iMese))) / 2, 0)
                    Pint(iMese) = pest(iMese) + pestInt(iMese)
                Next

            Case 4
                ' Mdalita di calcolo diversa (per locali dove si superino le 24h e il tasso di ricambio è variabile)
                Dim RC As Single

                For iMese As Integer = 0 To 11
                    ' At or below 0 °C only P1 applies. Above it, P1 + P2 * test is rounded to 2
                    ' decimals before it is multiplied by the volume.
                    If test(iMese) <= 0 Then
                        RC = iVTI.VolumeAmbiente * iVTI.RicambioVariabileP1
                    Else
                        RC = iVTI.VolumeAmbiente * Math.Round(iVTI.RicambioVariabileP1 + iVTI.RicambioVariabileP2 * test(iMese), 2)
                    End If
                    ' QV has no initializer, so in a month where RC <= 0 it keeps the value from
                    ' the previous month.
                    Dim QV As Single
                    If RC > 0 Then QV = iVTI.ProduzioneVapore / RC
                    pestInt(iMese) = Math.Round(QV * 462 * (273.15 + Tint(iMese) + (273.15 + test(iMese))) / 2, 0)
                    Pint(iMese) = pest(iMese) + pestInt(iMese)
                Next

            Case Else
                ' Mdalita SCONOSCIUTA
        End Select
    End Sub
    ''' <summary>
    ''' The arrays are passed ByVal but their elements are written. The caller must supply all five
    ''' arrays already sized to 12, because none is re-dimensioned here.
    ''' </summary>
    Public Sub CalcUmiditaInterna(ByVal iVTI As VTIin, ByVal test() As Single, ByVal pest() As Single, ByVal Tint() As Single, ByVal Pint() As Single, ByVal dp() As Single, ByVal n() As Single)
        ' si esegue il calcolo solo se il calcolo della pressione interaza è diverso da pressione PUNTUALE
        Dim t(1) As Single
        Dim b(1) As Single

        With iVTI
            Select Case .tipoCalcoloUmiditaInterna
                Case 1
                    ' Per determinare la modadita di calcolo dell'umidita si esegue il calcolo come da normativa pag. 65 punto 3.3.2
                    '   A. Method using constant values b depending on climate class
                    '
                    '   Differenza di pressione di vapore tra interno ed esterno del pezzo = B + alfa X (Tint - teti)
                    '   B: parametro legato al clima
                    'N.B. alfa è la pendenza della retta
                    t(0) = 0
                    t(1) = 20

                    DeterminaB(.ClasseUmidita, b)
                    For iMese = 0 To 11
                        dp(iMese) = Math.Round(InterpLineare(t, b, 1, test(iMese)), 0)
                        Pint(iMese) = Math.Round(pest(iMese) + dp(iMese) * 1.1, 0)
                        ' Mode 1 uses no air change, so n is 0.
                        n(iMese) = 0
                    Next
                Case 2
                    ' Immissione della pressione direttamente dall'Utente
                    For iMese As Integer = 0 To 11
                        Dim DpSup As Single = Math.Round(Fix(PrSat(Tint(iMese)) * (.UmiditaRelativa + 5 / 100)), 0)

                        ' Here n holds the humidity factor, not an air change rate.
                        n(iMese) = .UmiditaRelativa + 5 / 100
                        dp(iMese) = 0
                        Pint(iMese) = DpSup
                    Next

                Case 3
                    'B. Method based on air change (per edifici non residenziali)


                    '   Questo modo di calcolo è quello valido per la VERIFICA

                    'Determinazione del ricambio d'aria


                    'Calcolo del salto di vapore affrontato dall'aria


                    Dim RC As Single = .RicambioCostante * .VolumeAmbiente

                    Dim QV As Single
                    If RC > 0 Then QV = .ProduzioneVapore / RC


                    For iMese As Integer = 0 To 11
                        dp(iMese) = Math.Round(QV * 462 * (273.15 + Tint(iMese) + (273.15 + test(iMese))) / 2, 0)
                        Pint(iMese) = pest(iMese) + dp(iMese)
                        n(iMese) = .RicambioCostante
                    Next

                Case 4
                    ' Metodo di Calcolo Ricambio variabile
                    ' N. B. viene effettuato dopo aver verificato se nel mese CONSIDERATO l'ambiente viene utilizzato o meno e se i tazi di ricambio dipendono o meno dalla temperatura
                    Dim RC As Single

                    For iMese As Integer = 0 To 11
                        'A1= ricambio variabile fisso.
                        RC = test(iMese)
                        If RC <= 0 Then RC = 0.2
                        'A2= ricambio variabile dipendente dalla temperatura

                        n(iMese) = Math.Round(.RicambioVariabileP1 + .RicambioVariabileP2 * RC, 2)
                        RC = n(iMese) * .VolumeAmbiente

                        Dim QV As Single
                        If RC > 0 Then QV = .ProduzioneVapore / RC

                        dp(iMese) = Math.Round(QV * 462 * (273.15 + Tint(iMese) + (273.15 + test(iMese))) / 2, 0)
                        Pint(iMese) = pest(iMese) + dp(iMese)
                    Next

                Case Else
                    ' Modalita di calcolo sconosciuta

            End Select

        End With
    End Sub

    ''' <summary>
    ''' M runs from 1 to 12. Any other value leaves ndM at 0 and returns 0. For 31 days: 4.8E-09 *
    ''' 31 * 3600 = 5.3568E-04; for 30 days: 5.184E-04.
    ''' </summary>
    Public Function calcolaD0(ByVal M As Integer) As Single

        '#############################################################################
        'Scopo: Calcolare in secondi Delta 0 dell'Equazione n.5 ISO EN 13788:2005
        'N.B. Delta0 è implementato esclusivamente per uso mensile, sarà calcolata
        'con formula non continua
        'INGRESSI:  M --> numero relativo al mese da considerare
        'USCITE:    Risultato espresso in secondi 
        '#############################################################################

        Dim ndM As Integer
        Select Case M
            Case 1, 3, 5, 7, 8, 10, 12
                ndM = 31
            Case 4, 6, 9, 11
                ndM = 30
            Case 2
                ndM = 28
        End Select

        calcolaD0 = 4.8E-09 * ndM * 60 * 60

    End Function

    ''' <summary>
    ''' opt is late-bound. Returns the index of the first item whose Value is true, or -1 if none
    ''' is.
    ''' </summary>
    Public Function GetSelectedOption(ByVal opt As Object) As Integer

        Dim i, retval As Integer

        retval = -1

        For i = opt.LBound To opt.UBound
            If opt(i).Value Then
                retval = i
                Exit For
            End If
        Next 'i

        GetSelectedOption = retval

    End Function

    ''' <summary>
    ''' Tint must already hold 12 elements. With a light structure or ground contact every month is
    ''' 20 °C before the final clamp.
    ''' </summary>
    Public Sub CalcoloTInt(ByVal struleggera As Boolean, ByVal test() As Single, ByVal AmbConf As Integer, ByVal Tint() As Single)

        ' Questa procedura calcola le temperature interne in funzione dei contributi climatici


        Dim i As Integer
        Dim M As String
        Dim s As String
        Dim m1 As Integer
        Dim s1 As Integer

        If struleggera Then
            For i = 0 To 11
                Tint(i) = 20
            Next
        Else
            M = mCalcolo.DClimatici.accensione
            s = mCalcolo.DClimatici.spegnimento

            If M <> "" Then
                ' Takes the two characters after the first "/", so "15/10" gives month 10. Without
                ' a "/", InStr returns 0 and the first two characters are used. An empty string
                ' leaves the month at 0.
                m1 = CInt(Mid(M, InStr(1, M, "/") + 1, 2))
            End If

            If s <> "" Then
                s1 = CInt(Mid(s, InStr(1, s, "/") + 1, 2))
            End If

            Select Case AmbConf
                Case 2
                    For i = 0 To 11
                        Tint(i) = 20
                    Next
                Case Else
                    For i = 1 To 12
                        ' Only months strictly after spegnimento and before accensione use max(18,
                        ' outdoor). With spegnimento 04 and accensione 10, that is months 5 to 9.
                        ' If both are 0, every month is 20 °C.
                        If (i < m1) And i > s1 Then
                            ' la Tint = 18 vale solo se il mese considerato non è E nè M
                            If test(i - 1) < 18 Then
                                Tint(i - 1) = 18
                            Else
                                Tint(i - 1) = test(i - 1)
                            End If
                        Else
                            Tint(i - 1) = 20
                        End If
                    Next
            End Select

        End If

        ' The indoor temperature is never allowed below the outdoor one.
        For i = 0 To 11
            If test(i) > Tint(i) Then
                Tint(i) = test(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For INTERNO both arrays are left untouched. For TERRENO, pressure is not taken from Pve. The
    ''' mPest parameter hides the module field of the same name.
    ''' </summary>
    Public Sub CalcoloContornoEsterno(ByVal AConf As Integer, ByVal mTest() As Single, ByVal mPest() As Single)

        Dim i As Integer

        If AConf <> INTERNO Then
            For i = 0 To 11
                mTest(i) = mCalcolo.DClimatici.Tmae(i)
            Next
        End If

        If AConf = ESTERNO Then
            For i = 0 To 11
                mPest(i) = mCalcolo.DClimatici.Pve(i)
            Next
        End If

        If AConf = TERRENO Then
            ' Nel caso di Terreno La temperatura della parete deve essere quella Riferita
            ' alla temperatura Media Annua dell'intradosso al suolo

            'Calcolo della temperatura media del terreno
            Dim tMedia As Single = 0
            For i = 0 To 11
                tMedia = tMedia + mTest(i)
            Next

            ' Element 1 serves as scratch space for the annual mean, rounded to 2 decimals (12.345
            ' becomes 12.35). It is then copied to all 12 months.
            mTest(1) = Math.Round(tMedia / 12, 2)

            'Calcolo della pressione di saturazione del terreno
            mPest(1) = Math.Round(PrSat(mTest(1)), 0)

            'Determinazione temperatura e pressione del terreno
            For i = 0 To 11
                mTest(i) = mTest(1)
                mPest(i) = mPest(1)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Mode 5 skips the calculation. Because Pint is ByRef, ivtiPint.pi is replaced with a new
    ''' array inside the caller's structure.
    ''' </summary>
    Public Sub CalcoloPInt(ByRef ivtiPint As VTIin)
        If ivtiPint.tipoCalcoloUmiditaInterna <> 5 Then

            CalcPressioneInterna(ivtiPint, ivtiPint.Te, ivtiPint.pe, ivtiPint.TI, ivtiPint.pi)

        End If
    End Sub
End Module
