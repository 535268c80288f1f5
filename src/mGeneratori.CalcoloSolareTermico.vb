' Works out, month by month, the heat a solar thermal system gives to two service streams (the H
' and W arrays) and the auxiliary energy of its forced-circulation pump. It also works out the
' biomass generation demand and finds the primary circuit that a generator feeds. pSolareTermico
' reads a Chilkat XML node for the system. It either spreads monthly values that the user entered
' or runs a correlation built from tilted irradiance, collector losses and storage volume. It
' writes its results into ByRef arrays owned by the caller. Climate data comes from DClimatici and
' month lengths from GGMese. Option Compare Text makes every string equality here
' case-insensitive, including the "True" flags, "Zona" and circuit descriptions.
Option Compare Text

Partial Module mGeneratori


    ''' <summary>
    ''' Returns True only when the node has children, the use code is 1 to 3, every required child
    ''' node exists, the collector area is not zero and no storage factor had to be clamped. Ph and
    ''' Pw are the shares of each month that go to the H and W streams. Code 1 forces everything to
    ''' W, code 2 everything to H, and code 3 keeps the split the caller passed in. Output months or
    ''' streams that the chosen path never reaches keep whatever values the caller put in the
    ''' arrays.
    ''' </summary>
    Private Function pSolareTermico(xNodeIn As Chilkat.Xml, QgnOutH As Double(), QgnOutW As Double(), ByRef QsolOutH As Double(), ByRef QsolOutW As Double(), ByRef QsolAuxH As Double(), ByRef QsolAuxW As Double(), ByRef Ph() As Single, ByRef Pw() As Single) As Boolean

        Dim i As Integer
        Dim mValue As Double

        Dim n1 As Chilkat.Xml, n2 As Chilkat.Xml
        Dim accumulo As Boolean
        Dim Vnom As Double
        Dim ausiliario As Boolean
        Dim Vbu As Double
        Dim TipoInt As Integer
        Dim Fg As Double

        Dim circForzata As Boolean
        Dim EtaZero As Double
        Dim Usthx As Double
        Dim A1 As Double
        Dim A2 As Double
        Dim IAM As Double
        Dim riflettanza(11) As Double
        Dim Fstx(5) As Double

        Dim TINT As Double
        Dim TEX As Double
        Dim hxs As Double
        Dim ks5 As Double

        Dim periodoInizio As Integer
        Dim periodoFine As Integer

        ' Dati climatici
        Dim TEXED(11) As Double

        Dim Ass As Double

        Dim IrrMese(11) As Double
        Dim hx As Double


        Dim Etath As Double
        Dim Incl As Double
        Dim Az As Double
        Dim platitudine As Double

        pSolareTermico = False

        Dim QGAnn(11) As Double

        Dim etap(11) As Double
        Dim EtaB(11) As Double

        Dim Rapvh(11) As Double
        Dim Rapvw(11) As Double

        Dim inizio As String
        Dim fine As String

        Dim Dgiorno1 As Integer
        Dim giorno As Integer

        n1 = xNodeIn

        If Not n1 Is Nothing Then
            If n1.NumChildren Then
                ' This use code decides which stream the system serves. It is read again further
                ' down to pick the calculation periods, so the two readings must agree.
                TipoInt = CInt(LoadNum(n1.FindChild("Utilizzo|Codice").Content))

                For i = 0 To 11
                    QGAnn(i) = QgnOutH(i) + QgnOutW(i)
                    Select Case TipoInt
                        Case 1
                            Ph(i) = 0 : Pw(i) = 1
                        Case 2
                            Ph(i) = 1 : Pw(i) = 0
                        Case 3
                            'Nulla 
                        Case Else
                            ' The Select gives the same answer in every month, so an unknown code
                            ' leaves on the first pass. No output array has been written at that
                            ' point, and the function returns False.
                            GoTo myExit
                    End Select
                Next i

                n1 = xNodeIn

                ' Any content other than "True", matched without regard to case, means the system
                ' has no storage tank.
                If n1.FindChild("Accumulo_SiNo").Content = "True" Then accumulo = True Else accumulo = False

                If accumulo Then

                    n1 = xNodeIn.FindChild("Accumulo_Solare")
                    If n1 Is Nothing Then GoTo myExit

                    Vnom = LoadNum(n1.FindChild("Vnom").Content)

                    If n1.FindChild("Riscaldatore_Ausiliario_SiNo").Content = "True" Then
                        ausiliario = True
                        ' TipoInt is reused from here on. It now holds the auxiliary heater's
                        ' integration type, which the storage-volume correction reads later.
                        TipoInt = CInt(LoadNum(n1.FindChild("Riscaldatore_Ausiliario|Tipo_Integrazione|Codice").Content))
                        Vbu = LoadNum(n1.FindChild("Riscaldatore_Ausiliario|Vbu").Content)
                    Else
                        ausiliario = False
                    End If

                End If

                n1 = xNodeIn

                ' Fg is the auxiliary power in the node divided by 1000, so 50 becomes 0.05. It is
                ' set only for forced circulation, and the auxiliary arrays are written only in
                ' that case.
                If n1.FindChild("Circolazione_Forzata_Acqua").Content = "True" Then circForzata = True : Fg = LoadNum(n1.FindChild("Fabbisogno_Ausiliari|Valore").Content) / 1000 Else circForzata = False


                i = 0

                Dim verificaFact As Boolean = False

                ' Data origin code 1 takes monthly values straight from the node. Any other code
                ' runs the full calculation.
                i = LoadNum(n1.FindChild("Origine_Dei_Dati|Codice").Content)
                If i = 1 Then

                    ' Se hanno scelto la modalita' "Dati UNI Ts.." allora NON calcolano niente:
                    ' si tratta dei dati da spalmare uniformemente come apporto solare del sistema Solare.
                    ' Non si considerano reinvii da altre zone.
                    Dim vsome As Double
                    Dim vsomw As Double
                    vsome = 0 : vsomw = 0


                        ' Che gliene frega a quelli del destra di servire 12 zone, il risultato e' uno solo!

                        n2 = n1.FindChild("Qsolout")
                        ' When Qsolout is missing, nothing is written, yet the function still
                        ' returns True.
                        If Not n2 Is Nothing Then

                            For i = 0 To 11
                            ' Attributes are read by position, so Qsolout must hold twelve monthly
                            ' attributes in month order.
                            mValue = LoadNum(n2.GetAttributeValue(i))

                            ' Each monthly value is split by the stream shares. The running sums
                            ' become the denominators that spread the auxiliary energy below.
                            QsolOutH(i) = mValue * Ph(i)
                            vsome = vsome + QsolOutH(i)

                            QsolOutW(i) = mValue * Pw(i)
                            vsomw = vsomw + QsolOutW(i)

                        Next i


                        For i = 0 To 11

                            If circForzata Then
                                If vsome <> 0 Then
                                    ' Each month gets 2000 times its share of the stream's yearly
                                    ' total, so the twelve Rapvh values add up to 2000. For
                                    ' example, 100 out of a total of 1000 gives Rapvh = 200 and an
                                    ' auxiliary energy of Fg * 200.
                                    Rapvh(i) = 2000 * (QsolOutH(i) / vsome)
                                    QsolAuxH(i) = Fg * Rapvh(i)
                                Else
                                    ' When a stream has no output all year, its auxiliary energy
                                    ' is set to zero instead of dividing by zero.
                                    QsolAuxH(i) = 0
                                End If

                                If vsomw <> 0 Then
                                    Rapvw(i) = 2000 * (QsolOutW(i) / vsomw)
                                    QsolAuxW(i) = Fg * Rapvw(i)
                                Else
                                    QsolAuxW(i) = 0
                                End If

                            End If

                        Next i
                    End If

                Else


                    ' Se hanno scelto la modalita' "Calcolo UNI/Ts..." allora si effetttuano i calcoli

                    ' Al solito, pre-carico i dati climatici

                    Dim TmeMese(11) As Single

                    For i = 0 To 11
                        TmeMese(i) = DClimatici.Tmae(i)
                    Next i

                    platitudine = DClimatici.platitudine

                    Dim HdH(11) As Double
                    For i = 0 To 11
                        HdH(i) = DClimatici.HdH(i)
                    Next i

                    Dim hbh(11) As Double
                    For i = 0 To 11
                        hbh(i) = DClimatici.Hbh(i)
                    Next i

                    Dim Nd(11) As Single
                    For i = 0 To 11
                        ' Nd is the number of hours in the month, for example 24 * 31 = 744. It
                        ' scales the loss and gain ratios below.
                        Nd(i) = 24 * GGMese(i)
                    Next i


                    Dim QsolAnnPrestazione As Double

                    Dim periodo As Integer


                    ' Pre-carico le date di accensione e spegnimento
                    inizio = DClimatici.accensione
                    ' Both dates are "dd/mm" strings. The forced-circulation step splits them
                    ' later to find the active days in each month.
                    fine = DClimatici.spegnimento


                    n1 = xNodeIn.FindChild("Dati_Collettore")

                    ' When this block or any of the later ones (EtaLoop, X|ULoop, Y,
                    ' Y|Riflettanza|Valore) is missing, the function returns False before any
                    ' output is written.
                    If n1 Is Nothing Then GoTo myExit

                    Ass = LoadNum(n1.FindChild("Superficie").Content)
                    Incl = LoadNum(n1.FindChild("Inclinazione").Content)
                    Az = LoadNum(n1.FindChild("Azimut").Content)

                    Dim EtaLoop As Double

                    EtaLoop = 0

                    n1 = xNodeIn.FindChild("EtaLoop")

                    If n1 Is Nothing Then GoTo myExit

                    Dim TipoRend As Integer

                    TipoRend = LoadNum(n1.FindChild("Origine_Dei_Dati|Codice").Content)
                    ' Codes below 3 read the zero-loss efficiency EtaZero and Usthx from the node.
                    ' Codes of 3 or above read a loop efficiency instead, which defaults to 0.8
                    ' when zero, and take EtaZero from the collector type.
                    If TipoRend < 3 Then

                        EtaZero = LoadNum(n1.FindChild("EtaZero").Content)
                        Usthx = LoadNum(n1.FindChild("Usthx").Content)

                    Else ' Se il tipo di collettore e' "Collettore solare generato da processi meccanici"

                        EtaLoop = LoadNum(n1.FindChild("Valore").Content)
                        If EtaLoop = 0 Then EtaLoop = 0.8

                        ' In funzione della tipologia del collettore, vado ad impostare molto a cazzo i due rendimenti
                        ' Come previsto da modello Excel "D118" e "D121".


                        n2 = xNodeIn.FindChild("Dati_Collettore")
                        Dim ss As Double
                        ss = Val(n2.FindChild("Tipologia|Codice").Content)

                        ' Collector types 1 to 4 map to fixed EtaZero values. Any other type
                        ' leaves EtaZero at 0, which makes every EtaB zero later on.
                        If ss = 1 Then
                            EtaZero = 0.9
                        ElseIf ss = 2 Then
                            EtaZero = 0.9
                        ElseIf ss = 3 Then
                            EtaZero = 0.78
                        ElseIf ss = 4 Then
                            EtaZero = 0.76
                        End If
                    End If

                    n1 = xNodeIn.FindChild("X|ULoop")

                    If n1 Is Nothing Then GoTo myExit

                    A1 = LoadNum(n1.FindChild("A1").Content)
                    A2 = LoadNum(n1.FindChild("A2").Content)

                    n1 = xNodeIn.FindChild("Y")

                    If n1 Is Nothing Then GoTo myExit


                    IAM = LoadNum(n1.FindChild("IAM|Valore").Content)

                    n1 = xNodeIn.FindChild("Y|Riflettanza|Valore")

                    If n1 Is Nothing Then GoTo myExit


                    For i = 0 To 11
                        ' Each month's reflectance comes from the attribute named by gMonthDesc(i)
                        ' and is passed to the irradiance routine.
                        riflettanza(i) = LoadNum(n1.GetAttrValue(gMonthDesc(i)))
                    Next i

                    ' Ho i fattori di "Assenza" e di "Presenza" dell'accumulo
                    If accumulo Then
                        ' These six coefficients weight EtaB, etap and their squares and cubes in
                        ' the output polynomial. One set applies with storage and the other
                        ' without.
                        Fstx(0) = 1.029
                        Fstx(1) = -0.065
                        Fstx(2) = -0.245
                        Fstx(3) = 0.0018
                        Fstx(4) = 0.0215
                        Fstx(5) = 0.0
                    Else
                        Fstx(0) = 0.863
                        Fstx(1) = -0.147
                        Fstx(2) = -0.263
                        Fstx(3) = 0.008
                        Fstx(4) = 0.029
                        Fstx(5) = 0.025
                    End If


                    ' Per semplicita', a questi parametri fisso 'un valore a caso'.
                    ' Doverebbero essere immessi dall'utente; credo, ma non sono sicuro,
                    ' poiche' non verificati, che il valore di TINT e' funzione della
                    ' zona termica servita (il concetto comunque resta che quella temperatura
                    ' in ingresso dovrebbe essere dichiarata dall'utente.

                    ' Inizializzo a caso i parametri (in realta', essendo un mero
                    ' paramentro di  temperatura, i valori scelti sono molto vicini
                    ' all'andamento medio annuale della temperatura esterna della regione.

                    TINT = 40
                    TEX = 15

                    ' TEX is overwritten by the site's annual mean outdoor temperature, so the 15
                    ' above has no effect. TINT stays fixed at 40.
                    TEX = DClimatici.temperaturaEsternaMediaAnnuale

                    n1 = xNodeIn

                    Dim TipoUtilizzoGenerazione As Double

                    TipoUtilizzoGenerazione = LoadNum(n1.FindChild("Utilizzo|Codice").Content)


                    ' Period 1 writes the H arrays using Ph and period 2 writes the W arrays using
                    ' Pw. Code 1 therefore runs only period 2, code 2 only period 1 and code 3
                    ' both, which matches the shares set at the start.
                    If TipoUtilizzoGenerazione = 1 Then ' Riscaldamento
                        periodoInizio = 2 : periodoFine = 2
                    ElseIf TipoUtilizzoGenerazione = 2 Then '  Raffrescamento
                        periodoInizio = 1 : periodoFine = 1
                    ElseIf TipoUtilizzoGenerazione = 3 Then ' Riscladamento + Raffrescamento
                        periodoInizio = 1 : periodoFine = 2
                    Else
                        ' errore
                        GoTo myExit
                    End If

                    QsolAnnPrestazione = 0

                    ' ************************************************************************
                    ' *         C A L C O L O    I R R A D I A N Z A   S O L A R E            *
                    ' ************************************************************************

                    ' sulla superficie inclinata e orientata (Qirrsi)

                    ' Correggo l'irradianza solare verso il pannello
                    ' per ogni mese
                    '  e valutazione della Qsolann (KWH) annuale della prestazione utile in termini di energia calorifica

                    For i = 0 To 11

                        ' wIrradianza returns the month's irradiation on the tilted, oriented
                        ' collector surface from the Y node, diffuse and beam values, azimuth,
                        ' latitude, reflectance and tilt.
                        IrrMese(i) = wIrradianza(xNodeIn.FindChild("Y"), i, HdH(i), hbh(i), Az, platitudine, riflettanza(i), Incl)

                        ' NB: L'irradianza e' misurata in MJ/(metroquadro*g)
                        ' Bisogna trasformarla in Watt/mq
                        ' La formula e':

                        ' 1 MJ/(mq*d) = (1*10^6)/86400 W/mq

                        IrrMese(i) = (IrrMese(i) * (10 ^ 6)) / 86400

                        ' The yearly sum of irradiance times days is the denominator that spreads
                        ' the forced-circulation auxiliary energy across the months.
                        QsolAnnPrestazione = QsolAnnPrestazione + (IrrMese(i) * GGMese(i))

                    Next i

                    ' *************************

                    For i = 0 To 11

                        For periodo = periodoInizio To periodoFine

                            ' When the month's share for this period's stream is zero, that
                            ' month's output and auxiliary energy for the stream are set to zero
                            ' and the correlation is skipped.
                            If (Ph(i) = 0 And periodo = 1) Or ((Pw(i) = 0 And periodo = 2)) Then

                                If periodo = 1 Then
                                    QsolOutH(i) = 0
                                    QsolAuxH(i) = 0
                                Else
                                    QsolOutW(i) = 0
                                    QsolAuxW(i) = 0
                                End If

                            Else

                                If periodo = 1 Then ' Riscaldamento
                                    ' TEXED is the reference temperature difference. In period 1
                                    ' it is 100 - Tme, so Tme = 10 gives 90. In period 2, with
                                    ' TINT = 40, TEX = 15 and Tme = 10, it gives 11.6 + 47.2 +
                                    ' 57.9 - 13.2 - 10 = 93.5.
                                    TEXED(i) = 100 - TmeMese(i)
                                    hxs = Ass * Ph(i)
                                Else ' Nessuno o Raffrescamento
                                    TEXED(i) = 11.6 + (1.18 * TINT) + (3.86 * TEX) - (1.32 * TmeMese(i)) - TmeMese(i)
                                    hxs = Ass * Pw(i)
                                End If


                                ' ks5 adds a loss term per unit area, so Ass = 4 gives 7 / 4 =
                                ' 1.75. It is added to A1 and 40 * A2 to form the collector loss
                                ' coefficient hx.
                                ks5 = (5 + 0.5 * Ass) / Ass


                                ' The share is already known to be non-zero, so hxs is zero only
                                ' when the collector area is zero. The function then returns
                                ' False.
                                If (hxs = 0) Then GoTo myExit


                                ' Messo cosi a capocchietta..
                                hx = A1 + (40 * A2) + ks5

                                ' Calcolo efficienze trasmissione tubo calore

                                If TipoRend = 3 Then ' Collettore generato da processi meccanici
                                    ' Only data origin code exactly 3 uses the loop efficiency
                                    ' directly. Every other code derives it from EtaZero, the area
                                    ' share, A1 and Usthx.
                                    Etath = EtaLoop
                                Else
                                    Etath = 1 - ((EtaZero * hxs * A1) / Usthx)
                                End If

                                Dim Qsolcap As Double

                                If accumulo Then

                                    Dim zz As Double
                                    Dim zz1 As Double

                                    If periodo = 1 Then
                                        ' zz is the part of the nominal storage volume given to
                                        ' this stream.
                                        zz = Vnom * Ph(i)
                                    Else
                                        zz = Vnom * Pw(i)
                                    End If

                                    If Not ausiliario Then
                                        zz1 = zz
                                    Else

                                        ' With an auxiliary heater, zz1 starts as Vbu. When the
                                        ' stream's storage is positive, it becomes zz minus the
                                        ' stream's auxiliary volume weighted 1, 0.7 or 0.3 by
                                        ' integration type 1, 2 or 3. For example, zz = 300, nm =
                                        ' 100 and type 2 give 230. Any other type keeps Vbu.
                                        zz1 = Vbu

                                        If (zz > 0) Then

                                            Dim nm As Double

                                            If periodo = 1 Then
                                                nm = Vbu * Ph(i)
                                            Else
                                                nm = Vbu * Pw(i)
                                            End If

                                            Select Case TipoInt
                                                Case 1
                                                    zz1 = zz * (1 - 1 * nm / zz)
                                                Case 2
                                                    zz1 = zz * (1 - 0.7 * nm / zz)
                                                Case 3
                                                    zz1 = zz * (1 - 0.3 * nm / zz)
                                            End Select
                                        End If

                                    End If

                                    Qsolcap = 0
                                    If (zz1 > 0) Then

                                        ' The storage factor is the fourth root of 75 times the
                                        ' area over the volume. hxs = 4 with zz1 = 300 gives 1,
                                        ' and with zz1 = 75 it gives 4^0.25 ≈ 1.414.
                                        Qsolcap = (hxs * 75) / zz1

                                        If (Qsolcap > 0) Then
                                            Qsolcap = Qsolcap ^ 0.25
                                        Else
                                            Qsolcap = 0
                                        End If
                                    End If


                                    ' The factor is clamped to the range 0.25 to 2, and any clamp
                                    ' sets verificaFact. A non-positive volume gives 0 and
                                    ' therefore always flags. The calculation goes on, but the
                                    ' function ends with an error message and returns False.
                                    If Qsolcap < 0.25 Then Qsolcap = 0.25 : verificaFact = True
                                    If Qsolcap > 2 Then Qsolcap = 2 : verificaFact = True

                                Else
                                    ' Without a storage tank the factor is neutral.
                                    Qsolcap = 1
                                End If

                                If periodo = 1 Then

                                    If QgnOutH(i) <> 0 Then
                                        ' etap, the loss term, and EtaB, the gain term, are ratios
                                        ' of the collector's monthly loss and absorbed energy to
                                        ' the stream's demand. When demand is zero, both are set
                                        ' to zero so the division is avoided.
                                        etap(i) = (hxs * hx * Etath * TEXED(i) * Qsolcap * Nd(i)) / QgnOutH(i)
                                        EtaB(i) = (hxs * IAM * EtaZero * Etath * IrrMese(i) * Nd(i)) / QgnOutH(i)
                                    Else
                                        etap(i) = 0
                                        EtaB(i) = 0
                                    End If

                                Else
                                    If QgnOutW(i) <> 0 Then
                                        etap(i) = (hxs * hx * Etath * TEXED(i) * Qsolcap * Nd(i)) / QgnOutW(i)
                                        EtaB(i) = (hxs * IAM * EtaZero * Etath * IrrMese(i) * Nd(i)) / QgnOutW(i)
                                    Else
                                        etap(i) = 0
                                        EtaB(i) = 0
                                    End If
                                End If


                                ' Both ratios are clamped before the polynomial: etap to the range
                                ' 0 to 18 and EtaB to the range 0 to 3.
                                If etap(i) < 0 Then
                                    etap(i) = 0
                                ElseIf etap(i) > 18 Then
                                    etap(i) = 18
                                End If

                                If (EtaB(i) < 0) Then
                                    EtaB(i) = 0
                                ElseIf EtaB(i) > 3 Then
                                    EtaB(i) = 3
                                End If

                                If periodo = 1 Then
                                    ' The cubic in EtaB and etap gives the covered share, which is
                                    ' then scaled by the demand divided by 1000. With storage,
                                    ' EtaB = 1 and etap = 5 give 1.029 - 0.325 - 0.245 + 0.045 +
                                    ' 0.0215 = 0.5255. Negative results become zero.
                                    QsolOutH(i) = (Fstx(0) * EtaB(i) + Fstx(1) * etap(i) + _
                                    Fstx(2) * EtaB(i) ^ 2 + Fstx(3) * etap(i) ^ 2 + _
                                    Fstx(4) * EtaB(i) ^ 3 + Fstx(5) * etap(i) ^ 3) * (QgnOutH(i) / 1000)

                                    If (QsolOutH(i) < 0) Then QsolOutH(i) = 0
                                Else
                                    QsolOutW(i) = (Fstx(0) * EtaB(i) + Fstx(1) * etap(i) + _
                                    Fstx(2) * EtaB(i) ^ 2 + Fstx(3) * etap(i) ^ 2 + _
                                    Fstx(4) * EtaB(i) ^ 3 + Fstx(5) * etap(i) ^ 3) * (QgnOutW(i) / 1000)

                                    If (QsolOutW(i) < 0) Then QsolOutW(i) = 0
                                End If


                                ' UNI/TS 11300-4
                                ' Appendice C - Quaderno allegato Aprile 2012
                                ' C.3 - Calcolo del contributo che ogni vettore energetico fornisce al servizio
                                '
                                ' Richieste 1, 2 e 3
                                ' ====================================================================================================
                                ' 
                                ' NOTA BENE: Per il sistema solare, bisogna inserire esplicitamente il rendimento del regolatore (Usthx') ???

                                Dim stmp(1) As String
                                Dim imese1 As Integer
                                Dim imese2 As Integer
                                Dim DGpmon As Integer
                                Dim pdata1 As Date
                                Dim pdata2 As Date
                                Dim gg As Integer

                                If circForzata Then

                                    ' "15/10" gives a start day of 15 and a zero-based month of 9.
                                    ' The end date is parsed the same way.
                                    stmp = Split(inizio, "/")
                                    Dgiorno1 = Val(stmp(0)) : imese1 = Val(stmp(1)) - 1

                                    stmp = Split(fine, "/")
                                    DGpmon = Val(stmp(0)) : imese2 = Val(stmp(1)) - 1

                                    ' Calcolo la differenza in giorni fra le date 
                                    pdata1 = DateSerial(2010, DClimatici.pmmOn, DClimatici.pddOn)
                                    pdata2 = DateSerial(2010, DClimatici.pmmOff, DClimatici.pddOff)

                                    ' Le date sono verificate gia in pNuovoSubentro
                                    gg = Math.Abs(DateDiff("d", pdata1, pdata2))

                                    ' Impianto senza accumulo ==> gg dipende solo da Il periodo


                                    If i <= imese2 Or i >= imese1 Then

                                        ' The enclosing test joins the two months with Or, so a
                                        ' season that crosses the new year works. Start 15/10 and
                                        ' end 15/04 make months 0 to 3 and 9 to 11 active. The
                                        ' start month counts from the start day to the month end,
                                        ' so 31 - 15 + 1 = 17 days, and the end month counts up to
                                        ' the end day.
                                        If i = imese1 Then

                                            giorno = GGMese(i) - Dgiorno1 + 1

                                        ElseIf i = imese2 Then

                                            ' DGpmon gia' calcolato in precedenza
                                            giorno = DGpmon

                                        Else
                                            ' Tuto il mese
                                            giorno = GGMese(i)

                                        End If

                                    Else
                                        ' Months outside the season get no days and so no
                                        ' auxiliary energy in period 1.
                                        giorno = 0

                                    End If

                                    If periodo = 1 Then

                                        If (giorno) Then
                                            ' Period 1 gives each month its share of the yearly
                                            ' irradiation, reduced to its active days and
                                            ' multiplied by Ph, and scales it to 2000 * Fg.
                                            Rapvh(i) = 2000 * (IrrMese(i) * giorno * Ph(i)) / (QsolAnnPrestazione * GGMese(i))
                                            QsolAuxH(i) = Fg * Rapvh(i)
                                        Else
                                            QsolAuxH(i) = 0
                                        End If

                                    Else

                                        ' Period 2 uses the whole month whatever the season dates,
                                        ' and its share is multiplied by Pw.
                                        Rapvw(i) = 2000 * (IrrMese(i) * GGMese(i)) * Pw(i) / QsolAnnPrestazione
                                        QsolAuxW(i) = Fg * Rapvw(i)
                                    End If

                                End If
                            End If


                        Next periodo
                    Next i


                End If

                ' A clamp in any month or period makes the function report the storage factor
                ' error and return False, although the output arrays are already filled.
                If verificaFact Then
                    cNuovoMessaggio(0, "Il valore del coefficiente di correzione della capacità di accumulo fst non è valido (UNI/TS 11300-4 C.2.7.3). Impossibile proseguire!")

                    pSolareTermico = False
                Else
                    pSolareTermico = True
                End If

            End If
            End If

myExit:

    End Function

    ''' <summary>
    ''' Fills QgnOutH with the monthly biomass heat divided by the subsystem efficiencies. With erif
    ''' set, it uses one overall efficiency. Otherwise it chains emission, control and distribution
    ''' efficiencies. Any efficiency read as zero is replaced by 1, so the demand passes through
    ''' unchanged instead of being divided by zero.
    ''' </summary>
    Public Sub CalcoloSottosistemiBiomassaAria(xmlG As Chilkat.Xml, ByRef QgnOutH() As Double, erif As Boolean, poggetto As String, sguid As String)

        'Nel calcolo del Qh,gn bisogna dividere il fabbisogno per i rendimenti del vettore (o dei vettori se di Sistema Ibrido)
        'NON sono presi in considerazione gli ausiliari.


        Dim QBIO(11) As Double
        Dim Efe As Single
        Dim Efr As Single
        Dim Efd As Single


        Dim i As Integer


        ' "Zona" takes the biomass exchange of the zone keyed by sguid, matched without regard to
        ' case. Any other value takes the totals of the thermal systems.
        If poggetto = "Zona" Then
            For i = 0 To 11
                QBIO(i) = DatiC.ZoneT.Item(sguid).ScambiH.QBiomassa(i)
            Next i
        Else
            For i = 0 To 11
                QBIO(i) = DatiC.ISTermiciH.QBiomassa(i)

            Next i
        End If

        If erif Then
            ' The overall efficiency is used as the node stores it, with no percent conversion.
            Efe = LoadNum(XMLValueFromPath(xmlG, "Impianto|Riscaldamento|Rendimento_Complessivo|Valore"))

            If Efe = 0 Then Efe = 1

            For i = 0 To 11
                QgnOutH(i) = QBIO(i) / Efe

            Next i

        Else
            ' These three are stored as percentages. For example, 90, 95 and 98 give 0.9 * 0.95 *
            ' 0.98 = 0.8379, so a biomass heat of 1000 becomes about 1193.5.
            Efe = LoadNum(XMLValueFromPath(xmlG, "Sottosistemi|Rendimento_Emissione")) / 100
            Efr = LoadNum(XMLValueFromPath(xmlG, "Sottosistemi|Rendimento_Regolazione")) / 100
            Efd = LoadNum(XMLValueFromPath(xmlG, "Sottosistemi|Rendimento_Distribuzione")) / 100

            If Efe = 0 Then Efe = 1
            If Efr = 0 Then Efr = 1
            If Efd = 0 Then Efd = 1

            For i = 0 To 11
                QgnOutH(i) = QBIO(i) / Efe / Efr / Efd

            Next i


        End If

    End Sub

    ''' <summary>
    ''' Finds the primary circuit named in the generator's Circuito_Generazione node. It reports
    ''' whether that circuit has a positive thermal power and which service code it carries. Both
    ''' outputs are reset to False and 0 first, so an empty name or no match leaves them that way.
    ''' </summary>
    Private Sub wAttivazioneCircuitoGenerazione(xGeneratore As Chilkat.Xml, ByRef daGeneratore As Boolean, ByRef iServizio As Integer)

        Dim stemp As String
        Dim xCircPrim As Chilkat.Xml
        Dim xs As Chilkat.Xml
        Dim i As Integer

        stemp = Trim(xGeneratore.FindChild("Circuito_Generazione").Content)

        daGeneratore = False
        iServizio = 0

        If Len(stemp) Then

            ' The primary circuits are looked up two levels above the generator node, so the
            ' generator must sit at that depth.
            xCircPrim = xGeneratore.GetParent.GetParent.FindChild("Circuito_Primario")
            If xCircPrim IsNot Nothing Then

                For i = 0 To xCircPrim.NumChildren - 1

                    xs = xCircPrim.GetChild(i)

                    ' Descriptions are matched without regard to case because of Option Compare
                    ' Text.
                    If stemp = xs.FindChild("Descrizione").Content Then

                        If LoadNum(xs.FindChild("Potenza_Termica").Content) > 0 Then

                            daGeneratore = True

                        End If

                        ' Carichero a numero civico che CODICE e' il SERVIZIO che soddisfa il circuito generazione????
                        iServizio = CInt((LoadNum(xs.FindChild("Utilizzo|Codice").Content)))

                        ' The first circuit with a matching description decides both outputs, and
                        ' any later duplicates are ignored.
                        Exit Sub

                    End If

                Next i

            End If

        End If

    End Sub



End Module
