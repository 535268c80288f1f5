' Computes monthly transport energy figures for lifts, stair lifts, goods lifts and escalators
' described in a Chilkat XML plant tree, and stores them in DatiC for each zone and for the whole
' building. mainCalcoloFabbisognoTrasporto walks each zone's devices and then the building-level
' devices. For each device it passes the node, a 12-slot month array and a zone flag to a Calcolo*
' function, which fills the array in place. Each Calcolo* function derives one power figure from
' the node's fields, then scales it by that month's day count from the Numero_Giorni attributes,
' by 1000 and by the FC factor. A Calcolo* function returns False only when FC is not 1 on a
' flagged zone, and that stops the whole calculation. Option Compare Text makes the string
' comparisons here, including the = "True" checks, case-insensitive.
Option Compare Text
Module mTrasporto

    ''' <summary>
    ''' Returns True only when every device call, in every zone and at building level, succeeds. The
    ''' first False exits with the initial False result, leaving DatiC filled only for the zones
    ''' already processed.
    ''' </summary>
    Public Function mainCalcoloFabbisognoTrasporto(ByRef pImpianto As Chilkat.Xml) As Boolean

        ' Eam collects one category's sum for the current zone. EA, Eh, Em and Emp hold running
        ' building totals for lifts, stair lifts, goods lifts and escalators and are never reset,
        ' so every zone sum also flows into the building result. ET is the scratch array that each
        ' Calcolo* call fills.
        Dim Eam() As Double = New Double(11) {}
        Dim EA() As Double = New Double(11) {}
        Dim Eh() As Double = New Double(11) {}
        Dim Em() As Double = New Double(11) {}
        Dim Emp() As Double = New Double(11) {}
        Dim ET() As Double = New Double(11) {}
        Dim xZona As Chilkat.Xml
        Dim xZona1 As Chilkat.Xml
        Dim Zona1 As Boolean
        Dim I As Integer
        Dim sGuid As String = ""
        mainCalcoloFabbisognoTrasporto = False
        '
        ' -----------------------------------------------------------------------
        ' Calcola il fabbisogno per il trasporto (acqua/elettricita') di ogni zona
        ' ----------------------------------------------------------------------
        xZona = mFunctionXml.XMLPointerToPath(pImpianto, "Zone|Zona")
        Do Until xZona Is Nothing
            ' sGuid keys this zone's entry in DatiC.ZoneT, where the guid, id and the four
            ' category arrays are written.
            sGuid = xZona.GetAttrValue("guid")
            DatiC.ZoneT(sGuid).FTrasp.Guid = sGuid
            DatiC.ZoneT(sGuid).FTrasp.Id = xZona.GetAttrValue("id")
            ' Ricava la zona?
            Zona1 = IIf(mFunctionXml.XMLValueFromPath(xZona, "Dati_Generali|Classificazione") = "True", True, False)
            ' Zona1 (Classificazione = True) goes to every device call in this zone. With it set,
            ' any device whose FC is not 1 makes the call fail.
            xZona1 = mFunctionXml.XMLPointerToPath(xZona, "Impianto|Trasporto|Ascensori|Ascensore")
            Do Until xZona1 Is Nothing
                ' ET is passed by value, but as an array reference its elements are filled by the
                ' callee and read back here. Each device's 12 months are added both to the zone
                ' sum and to the building total.
                If Not CalcoloAscensori(xZona1, ET, Zona1) Then Exit Function
                For I = 0 To 11
                    Eam(I) += ET(I)
                    EA(I) += ET(I)
                Next
                xZona1 = xZona1.NextSibling
            Loop
            ' Array assignment stores the Eam reference itself. The Erase and ReDim that follow
            ' bind Eam to a fresh array, so the array stored for this zone is not changed by the
            ' next category's additions.
            DatiC.ZoneT(sGuid).FTrasp.EA = Eam
            '
            Erase Eam, ET
            ReDim Eam(11), ET(11)
            ' Stair-lift platforms feed Eh here, goods-lift platforms feed Em and escalators feed
            ' Emp, each with the same zone-sum and reset pattern.
            xZona1 = mFunctionXml.XMLPointerToPath(xZona, "Impianto|Trasporto|Montascale|Piattaforma")
            Do Until xZona1 Is Nothing
                If Not CalcoloMontascale(xZona1, ET, Zona1) Then Exit Function
                For I = 0 To 11
                    Eam(I) += ET(I)
                    Eh(I) += ET(I)
                Next
                xZona1 = xZona1.NextSibling
            Loop
            DatiC.ZoneT(sGuid).FTrasp.EH = Eam
            '
            Erase Eam, ET
            ReDim Eam(11), ET(11)
            xZona1 = mFunctionXml.XMLPointerToPath(xZona, "Impianto|Trasporto|MontaCarichi|Piattaforma")
            Do Until xZona1 Is Nothing
                If Not CalcoloMontacarichi(xZona1, ET, Zona1) Then Exit Function
                For I = 0 To 11
                    Eam(I) += ET(I)
                    Em(I) += ET(I)
                Next
                xZona1 = xZona1.NextSibling
            Loop
            DatiC.ZoneT(sGuid).FTrasp.EM = Eam
            '
            Erase Eam, ET
            ReDim Eam(11), ET(11)
            xZona1 = mFunctionXml.XMLPointerToPath(xZona, "Impianto|Trasporto|ScaleMobili|Scala")
            Do Until xZona1 Is Nothing
                If Not CalcoloScaleMobili(xZona1, ET, Zona1) Then Exit Function
                For I = 0 To 11
                    Eam(I) += ET(I)
                    Emp(I) += ET(I)
                Next
                xZona1 = xZona1.NextSibling
            Loop
            DatiC.ZoneT(sGuid).FTrasp.ES = Eam
            '
            Erase Eam, ET
            ReDim Eam(11), ET(11)
            ' Eam and ET were renewed after the escalator category, so the next zone starts every
            ' category from zero.
            xZona = xZona.NextSibling
        Loop
        '
        ' Global -----------------------------------------------------------------------
        ' Calcola il fabbisogno per il trasporto (acqua/elettricita') di edificio
        ' ----------------------------------------------------------------------
        Zona1 = False
        ' Building-level flag: it becomes True at the first zone marked by Classificazione, and
        ' that value is then used for every building-level device.
        xZona = mFunctionXml.XMLPointerToPath(pImpianto, "Zone|Zona")
        Do Until xZona Is Nothing
            Zona1 = IIf(mFunctionXml.XMLValueFromPath(xZona, "Dati_Generali|Classificazione") = "True", True, False)
            If Zona1 Then Exit Do
            xZona = xZona.NextSibling
        Loop
        ' Repoints xZona to the building's own Impianto|Trasporto node. Devices listed there are
        ' added on top of the zone sums already held in EA, Eh, Em and Emp.
        xZona = mFunctionXml.XMLPointerToPath(pImpianto, "Impianto|Trasporto")
        Erase Eam, ET
        ReDim Eam(11), ET(11)
        xZona1 = mFunctionXml.XMLPointerToPath(xZona, "Ascensori|Ascensore")
        Do Until xZona1 Is Nothing
            ' Only the building totals grow here; no per-zone record is written for these devices.
            If Not CalcoloAscensori(xZona1, ET, Zona1) Then Exit Function
            For I = 0 To 11
                EA(I) += ET(I)
            Next
            xZona1 = xZona1.NextSibling
        Loop
        ' ITrasp.EA therefore holds every zone's lifts plus the building-level ones; EH, EM and ES
        ' below follow the same rule for their categories.
        DatiC.ITrasp.EA = EA
        '
        Erase Eam, ET
        ReDim Eam(11), ET(11)
        xZona1 = mFunctionXml.XMLPointerToPath(xZona, "Montascale|Piattaforma")
        Do Until xZona1 Is Nothing
            If Not CalcoloMontascale(xZona1, ET, Zona1) Then Exit Function
            For I = 0 To 11
                Eh(I) += ET(I)
            Next
            xZona1 = xZona1.NextSibling
        Loop
        DatiC.ITrasp.EH = Eh
        '
        Erase Eam, ET
        ReDim Eam(11), ET(11)
        xZona1 = mFunctionXml.XMLPointerToPath(xZona, "MontaCarichi|Piattaforma")
        Do Until xZona1 Is Nothing
            If Not CalcoloMontacarichi(xZona1, ET, Zona1) Then Exit Function
            For I = 0 To 11
                Em(I) += ET(I)
            Next
            xZona1 = xZona1.NextSibling
        Loop
        DatiC.ITrasp.EM = Em
        '
        Erase Eam, ET
        ReDim Eam(11), ET(11)
        xZona1 = mFunctionXml.XMLPointerToPath(xZona, "ScaleMobili|Scala")
        Do Until xZona1 Is Nothing
            If Not CalcoloScaleMobili(xZona1, ET, Zona1) Then Exit Function
            For I = 0 To 11
                Emp(I) += ET(I)
            Next
            xZona1 = xZona1.NextSibling
        Loop
        DatiC.ITrasp.ES = Emp
        '
        mainCalcoloFabbisognoTrasporto = True
        '
        Exit Function
    End Function
    '
    Public Function CalcoloScaleMobili(ByVal xn As Chilkat.Xml, ByVal Esm() As Double, ByVal apeXZona As Boolean) As Boolean
        ' Stabilisce la probabilita che una persona utilizzi il trasporto in base a numero accessi/h
        ' Determina il carico termico (potenza) grazie ai coefficienti (K.Kc.kl)
        ' -----------------------------------------------------------------------------------------
        Dim N As Single
        ' Escalator energy: sums waiting, transit, speed-dependent and lifting terms taken from
        ' the node, then spreads the total over the months into Esm for the caller. Returns False
        ' only on the FC conflict.
        Dim tA As Single
        Dim tV As Single
        Dim tB As Single
        Dim tC As Single
        Dim v As Single
        Dim alpha As Single
        Dim H As Single
        Dim L As Single
        Dim i As Integer
        Dim K As Single
        Dim Ktr As Single
        Dim wp As Single
        Dim pT As Double
        Dim pb As Double
        Dim pP As Double
        Dim pa As Double
        Dim Pscala As Double
        Dim pAs As Double
        Dim numOra As Double
        Dim numE(11) As Integer
        '
        CalcoloScaleMobili = True
        ' FC is the share factor applied to every monthly result. A value of 1 leaves results
        ' unchanged; 0.5 halves them.
        Ktr = LoadNum(XMLValueFromPath(xn, "FC"))
        '
        ' Considero per il trasporto un solo Ktr. Quindi:
        ' Se non viene inserita nessuna % allora applico in automatico il 100% su 'TRASPORTO '
        ' Se invece tale valore è diverso da 1, allora lo considero come percentuale da applicare
        ' su tutti gli impianti (T1,T2.....enne). Tali
        If apeXZona And Ktr <> 1 Then
            ' A flagged zone combined with an FC other than 1 is rejected: a warning is queued and
            ' False makes the caller stop.
            cNuovoMessaggio(0, "Attenzione: la quota millesimale per il trasporto è stata definita sia in Fabbricato sia nella scheda Impianto::Scale mobili!")
            CalcoloScaleMobili = False
            Exit Function
        End If
        '
        Dim Cat As Integer
        Dim TImp As Integer
        Cat = LoadNum(XMLValueFromPath(xn, "Categoria|Codice"))
        TImp = LoadNum(XMLValueFromPath(xn, "Tipo_Impianto|Codice"))
        N = LoadNum(XMLValueFromPath(xn, "Numero_Passeggeri"))
        tA = LoadNum(XMLValueFromPath(xn, "Tempo_Attesa"))
        tV = LoadNum(XMLValueFromPath(xn, "Tempo_Auto"))
        tB = LoadNum(XMLValueFromPath(xn, "Tempo_BV"))
        tC = LoadNum(XMLValueFromPath(xn, "Tempo_AV"))
        v = LoadNum(XMLValueFromPath(xn, "Velocita"))
        alpha = LoadNum(XMLValueFromPath(xn, "Alfa"))
        H = LoadNum(XMLValueFromPath(xn, "Altezza"))
        L = LoadNum(XMLValueFromPath(xn, "Lunghezza"))
        '
        pT = (0.2 * tA) ' 0.2  percentuale per gli accessi
        pb = (0.3 * tV) ' 0.3  percentuale ambienti interni
        ' v is Single, and 0.5 is exactly representable, so this test holds when Velocita reads
        ' 0.5. wp then comes from the height table for the category; any other speed uses the WCSC
        ' field as entered.
        If v = 0.5 Then
            ' CalcoloWcsc effettua un'interpolazione lineare
            wp = CalcoloWcsc(H, Cat)
        Else
            ' Valori possibili:  0.5 mt/sec, 0.6 mt/sec, 0.65 mt/sec;
            wp = LoadNum(XMLValueFromPath(xn, "WCSC"))
        End If
        ' pP uses half of wp over Tempo_BV; pa uses the full wp over Tempo_AV.
        pP = (wp / 2) * tB
        pa = (wp * tC)
        ' Alfa is in degrees and is converted to radians before Tan. A TImp outside 1–3 leaves
        ' Pscala at 0.
        Select Case TImp
            Case 1 ' Montascale obliquo
                ' Pscala = (n . 75 . 9,81 h 1/2700000 . (1+ 0,05/tanαmax) )
                Pscala = (N * 75 * 9.81 * H * 1 / 2700000.0 * (1 + (0.05 / Math.Tan(alpha * 3.14159265358979 / 180))))
            Case 2 ' Montascale elicoidale
                ' For helical units, K is 0 up to 10000 passengers, which makes Pscala 0. Above
                ' that, for example N = 20000, K is 0.5.
                If N <= 10000 Then
                    K = 0
                Else
                    K = 0.5
                End If
                Pscala = (N * 75 * 9.81 * H * 0.75 * K / 3600000.0 * (-1 + (0.05 / Math.Tan(alpha * 3.14159265358979 / 180))))
            Case 3 ' Tappeto mobile
                ' The moving walkway uses the length L instead of the height H.
                Pscala = N * 75 * 9.81 * L * 0.05 / 2700000.0
        End Select
        pAs = LoadNum(XMLValueFromPath(xn, "Altri_Sistemi"))
        ' numOra is the single figure that the monthly loop scales.
        numOra = pT + pb + pP + pa + Pscala + pAs
        '
        For i = 0 To 11
            ' Numero_Giorni carries one attribute per month, read by index 0–11. numE is Integer,
            ' so the day counts are kept as whole numbers.
            numE(i) = LoadNum(XMLPointerToPath(xn, "Numero_Giorni").GetAttributeValue(i))
        Next
        For i = 0 To 11
            ' Example: numOra 0.5, 30 days and Ktr 1 give 0.5*30*1000 = 15000.00, rounded to two
            ' decimals.
            Esm(i) = Math.Round(numOra * numE(i) * 1000 * Ktr, 2)
        Next
        Exit Function
    End Function
    '
    Public Function CalcoloWcsc(ByVal H As Single, ByVal TipoIMmp As Integer) As Double
        '
        ' Valori possibili:  0.5 mt/sec, 0.6 mt/sec, 0.65 mt/sec;
        '
        Dim vWinterp() As Single
        ' Builds a height-to-value table chosen by category and interpolates H with InterpLineare,
        ' passing the tables' upper bound as the third argument. A category outside 1–3 returns 0.
        Dim wp As Double
        '
        Select Case TipoIMmp
            Case 1
                Dim vH1(3) As Single
                ReDim vWinterp(3)
                vH1(0) = 3.0#
                vH1(1) = 4.5#
                vH1(2) = 6.0#
                vH1(3) = 8.0#
                vWinterp(0) = 2.2
                vWinterp(1) = 2.5
                vWinterp(2) = 2.8
                vWinterp(3) = 3.1
                wp = InterpLineare(vH1, vWinterp, 3, H)
            Case 2
                Dim vH2(2) As Single
                ReDim vWinterp(2)
                vH2(0) = 3.0#
                vH2(1) = 4.5#
                vH2(2) = 6.0#
                vWinterp(0) = 2.8
                vWinterp(1) = 3.3
                vWinterp(2) = 3.9
                wp = InterpLineare(vH2, vWinterp, 2, H)
            Case 3
                Dim vH3(2) As Single
                ReDim vWinterp(2)
                ' Category 3 uses heights ten times larger (30–60) than the other two tables.
                vH3(0) = 30.0#
                vH3(1) = 45.0#
                vH3(2) = 60.0#
                vWinterp(0) = 3.3
                vWinterp(1) = 4.4
                vWinterp(2) = 5.4
                wp = InterpLineare(vH3, vWinterp, 2, H)
        End Select
        CalcoloWcsc = wp
    End Function
    '
    Public Function CalcoloMontacarichi(ByVal xn As Chilkat.Xml, ByVal EA() As Double, ByVal apeXZona As Boolean) As Boolean
        ' Stabilisce la probabilita che una persona utilizzi il trasporto in base a numero accessi/h
        ' Determina il carico termico (potenza) grazie ai coefficienti (K.Kc.kl)
        ' -----------------------------------------------------------------------------------------
        Dim Cat As Integer
        ' Goods-lift energy: a lifting term built from capacity, travel and balance factors, plus
        ' control-panel, inverter, lighting and other fixed loads, repeated for each month.
        Dim nCorse As Integer
        Dim Cosu As Single
        Dim Corsa As Single
        Dim Portata As Double
        Dim Zpc As Double
        Dim Tk As Single
        Dim CA As Single
        Dim Rm As Single
        Dim Rs As Single
        Dim Kr As Single
        Dim TImp As Integer
        Dim VCosu As Double
        Dim Qs As Double
        Dim Pi As Double
        Dim Psm As Double
        Dim P3s As Double
        Dim Pas As Double
        Dim Pt As Double
        Dim Psc As Double
        Dim St As Double
        Dim Ktr As Single
        Dim K As Single
        Dim I As Integer
        Dim numE() As Double = New Double(11) {}
        '
        CalcoloMontacarichi = True
        Ktr = LoadNum(XMLValueFromPath(xn, "FC"))
        If apeXZona And Ktr <> 1 Then
            cNuovoMessaggio(0, "Attenzione: la quota millesimale per il trasporto è stata definita sia in Fabbricato sia nella scheda Impianto::Montacarichi!")
            CalcoloMontacarichi = False
            Exit Function
        End If
        '
        Cat = LoadNum(XMLValueFromPath(xn, "Categoria|Codice"))
        nCorse = LoadNum(XMLValueFromPath(xn, "Numero_Corse"))
        Cosu = CType(LoadNum(XMLValueFromPath(xn, "Corsa")), Single)
        CA = LoadNum(XMLValueFromPath(xn, "Corsa_Media"))
        ' Corsa is the effective travel. Corsa 20 with Corsa_Media 50 gives 10.
        Corsa = Cosu * (CA / 100)
        Portata = LoadNum(XMLValueFromPath(xn, "Portata"))
        ' Kr is fixed at 0.25 here, whereas lifts choose it from their capacity.
        Kr = CType(0.25, Single)
        TImp = LoadNum(XMLValueFromPath(xn, "Tipo_Impianto|Codice"))
        ' For a TImp above 1, Z_Per_Cento code 1 gives Zpc 0.3 and code 2 gives 0; other codes
        ' leave Zpc at 0. Type 1 sets Zpc to 1 below.
        If TImp > 1 Then
            Select Case CInt(LoadNum(XMLValueFromPath(xn, "Z_Per_Cento|Codice")))
                Case 1  ' Se l'impianto è antropomorfo
                    Zpc = 0.3
                Case 2
                    Zpc = 0.0
            End Select
        End If
        ' Type 1 gets Rm 0 and Rs 1, so St is negative, with Tk taken from the Chi code. Types 2
        ' and 3 get Rm 1, Rs 0 and Tk 0.45. An unmatched type or Chi code leaves Tk at 0.
        Select Case TImp
            Case 1  ' Montacarichi a fune                  (Impianto)
                Zpc = 1.0#
                Rm = CType(0, Single)
                Rs = CType(1, Single)
                Select Case LoadNum(XMLValueFromPath(xn, "Chi|Codice"))
                    Case 1  ' Se è semplice o a tre vie
                        Tk = CType(0.5, Single)
                    Case 2  ' Se è a quattro vie
                        Tk = CType(0.65, Single)
                    Case 3  ' Se è scorrevole con sgancio automatico e parziale con merli
                        Tk = CType(0.7, Single)
                    Case 4  ' Se è scorrevole con sgancio automatico e totale con merli
                        Tk = CType(0.8, Single)
                End Select
            Case 2  ' Montacarichi a cremagliera           (Impianto)
                Rm = CType(1, Single)
                Rs = CType(0, Single)
                Tk = CType(0.45, Single)
            Case 3  ' Montacarichi a stiva (idraulico)     (Impianto)
                Rm = CType(1, Single)
                Rs = CType(0, Single)
                Tk = CType(0.45, Single)
        End Select
        K = LoadNum(XMLValueFromPath(xn, "K"))
        '
        VCosu = (Portata * Corsa * 1000)
        ' Example for type 2 with Portata 1000, Corsa 10, Zpc 0.3 and K 0: VCosu is 10000000, Qs
        ' is 1-0.3+0.25 = 0.95, St is 9.81, the divisor is about 1620, and Pi is about 57528.
        Qs = 1 - Zpc + (Kr - K)
        St = (Rm - Rs) * 9.81
        ' Pt first holds only the divisor Tk*3600. The Pt > 0 guard leaves Pi at 0 when Tk is 0,
        ' which avoids dividing by zero. Pt is later reassigned to the total.
        Pt = (Tk * 3600)
        ' Questa variabile (Pi) dovrebbe essere  l'INVERSO della potenza
        If Pt > 0 Then Pi = (VCosu * Qs * St / Pt)
        Psc = LoadNum(XMLValueFromPath(xn, "Quadro_Comando|Codice"))
        ' Panel code 1 or 2 sets a base of 0.8 or 1.2; other codes start from 0. With Inverter
        ' True, a speed-coded amount from 1 to 2 is added.
        If Psc = 1 Then
            Psm = 0.8
        ElseIf Psc = 2 Then
            Psm = 1.2
        End If
        If XMLValueFromPath(xn, "Inverter") = "True" Then
            Select Case LoadNum(XMLValueFromPath(xn, "Velocita|Codice"))
                Case 1
                    Psm += 1
                Case 2
                    Psm += 1.5
                Case 3
                    Psm += 1.5
                Case 4
                    Psm += 2
            End Select
        End If
        Select Case LoadNum(XMLValueFromPath(xn, "Illuminazione|Codice"))
            Case 1
                P3s = 4
            Case 2
                P3s = 2
            Case 3
                P3s = 1.5
            Case 4
                P3s = 2
            Case 5
                P3s = 0.7
        End Select
        ' Switching lights off keeps 10% of the lighting term.
        If XMLValueFromPath(xn, "spegnimento") = "True" Then P3s = P3s * 0.1
        For I = 0 To 11
            numE(I) = LoadNum(XMLPointerToPath(xn, "Numero_Giorni").GetAttributeValue(I))
        Next
        Pas = LoadNum(XMLValueFromPath(xn, "Altri_Sistemi"))
        ' Total = 1e-6 * Pi/2 * Numero_Corse plus the fixed loads. Continuing the example with 100
        ' trips, the first term is about 2.876.
        Pt = (Math.Pow(10.0, -6.0) * (Pi / 2) * nCorse) + Psm + P3s + Pas
        For I = 0 To 11
            ' Monthly value = total times days times 1000 times FC, rounded to two decimals and
            ' written into the caller's array.
            EA(I) = Math.Round(Pt * numE(I) * 1000 * Ktr, 2)
        Next
        Exit Function
    End Function
    '
    Public Function CalcoloAscensori(ByVal xn As Chilkat.Xml, ByVal EA() As Double, ByVal apeXZona As Boolean) As Boolean
        ' Stabilisce la probabilita che una persona utilizzi il trasporto in base a numero accessi/h
        ' Determina il carico termico (potenza) grazie ai coefficienti (K.Kc.kl)
        ' -----------------------------------------------------------------------------------------
        Dim Cat As Integer
        ' Lift energy follows the goods-lift structure, with three differences: the trip count F
        ' comes from the category, Kr comes from the capacity, and the result is scaled for groups
        ' of lifts.
        Dim F As Integer
        Dim Cosu As Single
        Dim Corsa As Single
        Dim Portata As Double
        Dim Zpc As Double
        Dim Tk As Single
        Dim CA As Single
        Dim Rm As Single
        Dim Rs As Single
        Dim Kr As Single
        Dim TImp As Integer
        Dim VCosu As Double
        Dim Qs As Double
        Dim Pi As Double
        Dim Psm As Double
        Dim P3s As Double
        Dim Pas As Double
        Dim Pt As Double
        Dim Psc As Double
        Dim St As Double
        Dim Ktr As Single
        Dim K As Single
        Dim I As Integer
        Dim numE() As Double = New Double(11) {}
        Dim nAsc As Integer
        '
        CalcoloAscensori = True
        Ktr = LoadNum(XMLValueFromPath(xn, "FC"))
        If apeXZona And Ktr <> 1 Then
            cNuovoMessaggio(0, "Attenzione: la quota millesimale per il trasporto è stata definita sia in Fabbricato sia nella scheda Impianto::Ascensori!")
            CalcoloAscensori = False
            Exit Function
        End If
        '
        Cat = LoadNum(XMLValueFromPath(xn, "Categoria|Codice"))
        ' Categories 1–7 map to 15 up to 1500 trips. Other codes leave F at 0, so the lifting term
        ' drops out.
        Select Case Cat
            Case 1
                F = 15
            Case 2
                F = 35
            Case 3
                F = 75
            Case 4
                F = 130
            Case 5
                F = 300
            Case 6
                F = 750
            Case 7
                F = 1500
        End Select
        Cosu = LoadNum(XMLValueFromPath(xn, "Corsa"))
        CA = LoadNum(XMLValueFromPath(xn, "Corsa_Media"))
        Corsa = Cosu * (CA / 100)
        Portata = LoadNum(XMLValueFromPath(xn, "Portata"))
        ' Select Case takes the first match: up to 400 gives 0.12, up to 800 gives 0.08, and above
        ' 800 gives 0.06.
        Select Case Portata
            Case Is <= 400
                Kr = CType(0.12, Single)
            Case Is <= 800
                Kr = CType(0.08, Single)
            Case Is > 800
                Kr = CType(0.06, Single)
        End Select
        TImp = LoadNum(XMLValueFromPath(xn, "Tipo_Impianto|Codice"))
        If TImp > 1 Then
            Select Case CInt(LoadNum(XMLValueFromPath(xn, "Z_Per_Cento|Codice")))
                Case 1  ' Se l'impianto è antropomorfo
                    Zpc = 0.3
                Case 2
                    Zpc = 0.0
            End Select
        End If
        ' Type, Chi and Zpc settings match the goods-lift ones, so type 1 again gives a negative
        ' St.
        Select Case TImp
            Case 1  ' Ascensore a fune 1                                (Impianto)
                Zpc = 1.0#
                Rm = CType(0, Single)
                Rs = CType(1, Single)
                Select Case LoadNum(XMLValueFromPath(xn, "Chi|Codice"))
                    Case 1  ' Se è semplice o a tre vie
                        Tk = CType(0.5, Single)
                    Case 2  ' Se è a quattro vie
                        Tk = CType(0.65, Single)
                    Case 3  ' Se è scorrevole con sgancio automatico e parziale con merli
                        Tk = CType(0.7, Single)
                    Case 4  ' Se è scorrevole con sgancio automatico e totale con merli
                        Tk = CType(0.8, Single)
                End Select
            Case 2  ' Ascensore a cremagliera                           (Impianto)
                Rm = CType(1, Single)
                Rs = CType(0, Single)
                Tk = CType(0.45, Single)
            Case 3  ' Ascensore oleodinamico(idraulico o a stantuffo)  (Impianto)
                Rm = CType(1, Single)
                Rs = CType(0, Single)
                Tk = CType(0.45, Single)
        End Select
        K = LoadNum(XMLValueFromPath(xn, "K"))
        '
        VCosu = (Portata * Corsa * 1000)
        Qs = 1 - Zpc + (Kr - K)
        St = (Rm - Rs) * 9.81
        Pt = (Tk * 3600)
        ' Questa variabile (Pi) dovrebbe essere  l'INVERSO della potenza
        If Pt > 0 Then Pi = (VCosu * Qs * St / Pt)
        Psc = LoadNum(XMLValueFromPath(xn, "Quadro_Comando|Codice"))
        If Psc = 1 Then
            Psm = 0.8
        ElseIf Psc = 2 Then
            Psm = 1.2
        End If
        If XMLValueFromPath(xn, "Inverter") = "True" Then
            Select Case LoadNum(XMLValueFromPath(xn, "Velocita|Codice"))
                Case 1
                    Psm += 1
                Case 2
                    Psm += 1.5
                Case 3
                    Psm += 1.5
                Case 4
                    Psm += 2
            End Select
        End If
        Select Case LoadNum(XMLValueFromPath(xn, "Illuminazione|Codice"))
            Case 1
                P3s = 4
            Case 2
                P3s = 2
            Case 3
                P3s = 1.5
            Case 4
                P3s = 2
            Case 5
                P3s = 0.7
        End Select
        If XMLValueFromPath(xn, "spegnimento") = "True" Then P3s = P3s * 0.1
        For I = 0 To 11
            numE(I) = LoadNum(XMLPointerToPath(xn, "Numero_Giorni").GetAttributeValue(I))
        Next
        Pas = LoadNum(XMLValueFromPath(xn, "Altri_Sistemi"))
        ' F here takes the place of the trip count read from the node for goods lifts.
        Pt = (Math.Pow(10.0, -6.0) * (Pi / 2) * F) + Psm + P3s + Pas
        nAsc = LoadNum(XMLValueFromPath(xn, "Numero_Ascensori"))
        ' More than one lift multiplies the per-unit total, by 0.85 per lift when linked and 1.15
        ' per lift when not. Pt 3 with two lifts gives 5.1 linked or 6.9 unlinked. Zero or one
        ' lift leaves Pt unchanged.
        If nAsc > 1 Then
            If IIf(XMLValueFromPath(xn, "Collegati") = "True", True, False) Then
                Pt = Pt * 0.85 * nAsc
            Else
                Pt = Pt * 1.15 * nAsc
            End If
        End If
        For I = 0 To 11
            EA(I) = Math.Round(Pt * numE(I) * 1000 * Ktr, 2)
        Next
        Exit Function
    End Function
    '
    Public Function CalcoloMontascale(ByVal xn As Chilkat.Xml, ByVal EA() As Double, ByVal apeXZona As Boolean) As Boolean
        ' Stabilisce la probabilita che una persona utilizzi il trasporto in base a numero accessi/h
        ' Determina il carico termico (potenza) grazie ai coefficienti (K.Kc.kl)
        ' -----------------------------------------------------------------------------------------
        Dim Cat As Integer
        ' Stair-lift energy: the trip count comes from the category and the balance terms from the
        ' type. Inverter and lighting loads use their own values, and there is no group scaling.
        Dim F As Integer
        Dim Cosu As Single
        Dim Fermate As Single
        Dim Portata As Double
        Dim Zpc As Double
        Dim Tk As Single
        Dim Rm As Double
        Dim Rs As Single
        Dim Kr As Single
        Dim TImp As Integer
        Dim Qs As Double
        Dim Pi As Double
        Dim Psm As Double
        Dim P3s As Double
        Dim Pas As Double
        Dim Pt As Double
        Dim Psc As Double
        Dim St As Double
        Dim Ktr As Single
        Dim K As Single
        Dim I As Integer
        Dim numE() As Double = New Double(11) {}
        '
        CalcoloMontascale = True
        Ktr = LoadNum(XMLValueFromPath(xn, "FC"))
        If apeXZona And Ktr <> 1 Then
            cNuovoMessaggio(0, "Attenzione: la quota millesimale per il trasporto è stata definita sia in Fabbricato sia nella scheda Impianto::Montascale!")
            CalcoloMontascale = False
            Exit Function
        End If
        '
        Cat = LoadNum(XMLValueFromPath(xn, "Categoria|Codice"))
        ' Categories 1–4 give 5, 8, 15 or 20 trips; other codes give 0.
        Select Case Cat
            Case 1
                F = 5
            Case 2
                F = 8
            Case 3
                F = 15
            Case 4
                F = 20
        End Select
        Cosu = LoadNum(XMLValueFromPath(xn, "Corsa"))
        Fermate = LoadNum(XMLValueFromPath(xn, "Numero_Fermate"))
        If Fermate <> 2 Then
            ' Se corsa<=8 allora le fermate possono essere 1 o più!
        End If
        Portata = LoadNum(XMLValueFromPath(xn, "Portata"))
        TImp = LoadNum(XMLValueFromPath(xn, "Tipo_Impianto|Codice"))
        ' Type 1 sets Zpc 0 and Rm 1, so Qs keeps only Portata*(0.15-K), St is -9810 and Pi is
        ' negative. Types 2–4 set Zpc to Portata, giving Qs = Portata*(1.15-K) and St 9810; they
        ' differ only in Tk.
        Select Case TImp
            Case 1
                Zpc = 0.0
                Rm = 1.0
                Rs = CType(0, Single)
                Kr = CType(1, Single)
                Tk = CType(0.5, Single)
            Case 2
                Zpc = Portata
                Rm = 0.0
                Rs = CType(1, Single)
                Kr = CType(0, Single)
                Tk = CType(0.45, Single)
            Case 3
                Zpc = Portata
                Rm = 0.0
                Rs = CType(1, Single)
                Kr = CType(0, Single)
                Tk = CType(0.3, Single)
            Case 4
                Zpc = Portata
                Rm = 0.0
                Rs = CType(1, Single)
                Kr = CType(0, Single)
                Tk = CType(0.45, Single)
        End Select
        K = LoadNum(XMLValueFromPath(xn, "K"))
        ' Example for type 2 with Portata 200 and K 0: Qs is 230, St is 9810, the divisor is 1620
        ' and Pi is about 1393. Category 2 (F 8) then adds about 0.0056 to Pt.
        Qs = Zpc * (1.0 - Rm) + (Portata * (0.15 - K))
        St = (Rs - Kr) * 9.81 * 1000
        Pt = (Tk * 3600)
        ' Questa variabile (Pi) dovrebbe essere  l'INVERSO della potenza
        If Pt > 0 Then Pi = (Qs * St / Pt)
        Psc = LoadNum(XMLValueFromPath(xn, "Quadro_Comando|Codice"))
        If Psc = 1 Then
            Psm = 0.8
        ElseIf Psc = 2 Then
            Psm = 1.2
        End If
        ' The inverter adds a flat 1.2 here rather than a speed-coded amount.
        If XMLValueFromPath(xn, "Inverter") = "True" Then Psm += 1.2
        Select Case LoadNum(XMLValueFromPath(xn, "Illuminazione|Codice"))
            Case 1
                P3s = 1
            Case 2
                P3s = 0.8
            Case 3
                P3s = 1
            Case 4
                P3s = 0.5
        End Select
        ' Switching lights off removes the lighting term entirely here, unlike the 10% kept for
        ' lifts and goods lifts.
        If XMLValueFromPath(xn, "spegnimento") = "True" Then P3s = 0
        For I = 0 To 11
            numE(I) = LoadNum(XMLPointerToPath(xn, "Numero_Giorni").GetAttributeValue(I))
        Next
        Pas = LoadNum(XMLValueFromPath(xn, "Altri_Sistemi"))
        Pt = (Math.Pow(10.0, -6.0) * (Pi / 2) * F) + Psm + P3s + Pas
        For I = 0 To 11
            EA(I) = Math.Round(Pt * numE(I) * 1000 * Ktr, 2)
        Next
        Exit Function
    End Function

End Module
