' Computes monthly lighting energy for each zone of the plant, for a separate services building
' and for the whole building, and stores the results in DatiC. mainCalcoloFabbisognoIlluminazione
' walks the zones and their rooms in the XML. For each room it derives a monthly daylight factor
' from CalcoloFDMEse, from one user value or as 1, adds parasitic emergency and automatic-control
' energy, and rounds the monthly sums. CalcoloFDMEse fills the caller's array in place and hands
' it to IteraFDn, which caps months above 1. CalcoloFDS and CalcoloFDC expose the same coefficient
' tables with zero-based codes.
Option Compare Text

Module mIlluminazione
    ''' <summary>
    ''' Zone arrays are replaced for each zone, while canone_ill_tot accumulates across all zones
    ''' and services rooms and is written once at the end.
    ''' </summary>
    Public Function mainCalcoloFabbisognoIlluminazione(ByRef pImpianto As Chilkat.Xml) As Boolean
        Dim xZona, xAmbiente, xillum As Chilkat.Xml

        Dim Pin, FCn, Tgiornalieroz, Foz, Fdu, Tnotturnoz As Double
        Dim tArea As Single
        Dim canone_ill() As Double = New Double(11) {}
        Dim canone_ill_tot() As Double = New Double(11) {}
        Dim canone_ill_zona() As Double = New Double(11) {}
        Dim canoneRen() As Double = New Double(11) {}
        Dim canoneNRen() As Double = New Double(11) {}
        Dim pt As Integer
        Dim ElRen As Boolean
        Dim canoneIllParassita As Double

        Dim zonaGuid As String
        ' Fd is shared by all rooms; each branch below rewrites all twelve months before use, so
        ' no value carries over from one room to the next.
        Dim Fd(11) As Double
        mainCalcoloFabbisognoIlluminazione = False

        'carico di illuminazione dei servizi
        ReDim canone_ill_tot(11)
        'esamina zone
        xZona = pImpianto.FindChild("Zone|Zona")
        ' Zones are walked as siblings of the first Zone|Zona node, and rooms the same way within
        ' each zone.
        While Not xZona Is Nothing
            xAmbiente = xZona.FindChild("Ambienti|Ambiente")
            ' A fresh array for each zone matters: it is handed to the zone's Fill.Qill by
            ' reference, so reusing one array would leave every zone holding the last zone's
            ' values.
            ReDim canone_ill_zona(11)
            ElRen = False
            ' With an autonomous lighting system the zone keeps its own totals and a renewable
            ' split but adds nothing to canone_ill_tot; the 'True' test ignores case under Option
            ' Compare Text.
            ElRen = IIf(XMLValueFromPath(xZona, "Dati_Generali|Servizi_Inclusi|Illuminazione|Impianto_Autonomo") = "True", True, False)
            zonaGuid = xZona.GetAttrValue("guid")

            'MODIFICA DIC01
            While Not xAmbiente Is Nothing
                xillum = xAmbiente.FindChild("Illuminazione")

                ' Rooms without an Illuminazione node, or with an empty one, add nothing, not even
                ' parasitic energy.
                If Not xillum Is Nothing AndAlso xillum.NumChildren > 0 Then

                    Pin = LoadNum(xillum.FindChild("Potenza_Installata").Content)
                    FCn = LoadNum(xillum.FindChild("Fattore_Illuminamento_Costante_FC|FC").Content)
                    Tgiornalieroz = LoadNum(xillum.FindChild("Tempi_Operativita|Tempi_Operativita_Diurna").Content)

                    Foz = LoadNum(xillum.FindChild("Fattore_Dipendenza_Occupazione_FO|FO").Content)

                    ' Code 1 builds monthly factors from tables and code 2 uses one user value.
                    ' Any other code sets Fd to 1, as unmatched codes do in CalcoloFDMEse.
                    If LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Origine_Dei_Dati|Codice").Content) = 1 Then
                        CalcoloFDMEse(LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Penetrazione_Luce_Diurna|Codice").Content), LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Controllo_Illuminazione_Artificiale|Codice").Content), LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Illuminamento_Mantenuto|Codice").Content), Fd)
                    ElseIf LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Origine_Dei_Dati|Codice").Content) = 2 Then
                        Fdu = LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|FD").Content)
                        For pt = 0 To 11
                            Fd(pt) = Fdu
                        Next pt
                    Else
                        For pt = 0 To 11
                            Fd(pt) = 1
                        Next pt
                    End If
                    Tnotturnoz = LoadNum(xillum.FindChild("Tempi_Operativita|Tempi_Operativita_Notturna").Content)

                    For pt = 0 To 11
                        ' Daytime hours are weighted by Fd and night hours are not; the annual
                        ' figure is then spread by month share. E.g. Pin 2, FCn 0.9, day 2000, FO
                        ' 1, Fd 0.8, night 500: 2 * 0.9 * (1600 + 500) = 3780, then 3780 * 31 /
                        ' 365 = 321.04, rounded to 321.
                        canone_ill(pt) = Pin * FCn * (Tgiornalieroz * Foz * Fd(pt) + Tnotturnoz * Foz)
                        canone_ill(pt) = Math.Round(canone_ill(pt) * GGMese(pt) / 365, 0)

                        canone_ill_zona(pt) = canone_ill_zona(pt) + canone_ill(pt)

                        If ElRen = False Then
                            canone_ill_tot(pt) = canone_ill_tot(pt) + canone_ill(pt)
                        End If
                    Next
                    'su tCaricoIllum cumulo di Pin*FCN*Fd (si cumulano i carichi giornaieri delle singole mansardatureù

                    'canoni parassite illuminazione autoemergenza e illuminazione automatica
                    canoneIllParassita = 0
                    ' Parasitic energy needs a positive room area. The per-area emergency and
                    ' automatic-control values are summed, multiplied by area and 1000, then
                    ' spread by GGMese / 365 and left unrounded until the zone sum is rounded.
                    tArea = LoadNum(xAmbiente.FindChild("Dati_Generali|Area").Content)
                    If tArea > 0 Then
                        canoneIllParassita = LoadNum(xillum.FindChild("Energia_Parassita|Illuminazione_Emergenza|Valore").Content)
                        canoneIllParassita = canoneIllParassita + LoadNum(xillum.FindChild("Energia_Parassita|Illuminazione_Automatica|Valore").Content)
                        canoneIllParassita = canoneIllParassita * tArea * 1000 '#

                        For pt = 0 To 11
                            canone_ill_zona(pt) = canone_ill_zona(pt) + canoneIllParassita / 365 * GGMese(pt)
                            If ElRen = False Then
                                canone_ill_tot(pt) = canone_ill_tot(pt) + canoneIllParassita / 365 * GGMese(pt)
                            End If
                        Next
                    End If
                    'fine canoni parassite
                End If  'si canoni parassite vanno trascritti anche su IIll
                'MODIFICA DIC01
                xAmbiente = xAmbiente.NextSibling()
            End While

            ' Rounding applies to the zone sum, so parasitic fractions are rounded once per month
            ' rather than once per room.
            For pt = 0 To 11
                canone_ill_zona(pt) = Math.Round(canone_ill_zona(pt), 0)
            Next

            DatiC.ZoneT(zonaGuid).Fill.Qill = canone_ill_zona

            ' New arrays are allocated for each zone so that each zone's renewable and
            ' non-renewable figures stay separate after assignment.
            If ElRen Then
                ReDim canoneNRen(11), canoneRen(11)
                For pt = 0 To 11
                    canoneNRen(pt) = Math.Round(canone_ill_zona(pt) * tEL.fpel, 0)
                    canoneRen(pt) = Math.Round(canone_ill_zona(pt) * tEL.fpelren, 0)
                Next
                DatiC.ZoneT(zonaGuid).Fill.QillRen = canoneRen
                DatiC.ZoneT(zonaGuid).Fill.QillNren = canoneNRen
            End If
            xZona = xZona.NextSibling()

        End While
        'fine analisi per zona

        'inizio analisi servizi
        ReDim canone_ill_zona(11)
        ' The services building is searched for from the plant's parent as the Edificio with guid
        ' 1000; without it nothing is assigned to DatiC.IIllZNC. A single accumulator serves every
        ' services zone.
        Dim tedificio As Chilkat.Xml = pImpianto.GetParent
        Dim xEdificioServizi As Chilkat.Xml = tedificio.SearchForAttribute(tedificio, "Edificio", "guid", "1000")
        If Not xEdificioServizi Is Nothing Then
            xZona = xEdificioServizi.FindChild("Zone|Zona")
            While Not xZona Is Nothing
                xAmbiente = xZona.FindChild("Ambienti|Ambiente")
                ' ElRen is reset to False and not read from the services XML, so each services
                ' room's lamp load also goes into canone_ill_tot.
                ElRen = False
                While Not xAmbiente Is Nothing
                    xillum = xAmbiente.FindChild("Illuminazione")

                    ' As in the zone loop, an empty Illuminazione node is skipped here.
                    If Not xillum Is Nothing AndAlso xillum.NumChildren > 0 Then
                        Pin = LoadNum(xillum.FindChild("Potenza_Installata").Content)
                        FCn = LoadNum(xillum.FindChild("Fattore_Illuminamento_Costante_FC|FC").Content)
                        Tgiornalieroz = LoadNum(xillum.FindChild("Tempi_Operativita|Tempi_Operativita_Diurna").Content)

                        Foz = LoadNum(xillum.FindChild("Fattore_Dipendenza_Occupazione_FO|FO").Content)

                        If LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Origine_Dei_Dati|Codice").Content) = 1 Then
                            CalcoloFDMEse(LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Penetrazione_Luce_Diurna|Codice").Content), LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Controllo_Illuminazione_Artificiale|Codice").Content), LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Illuminamento_Mantenuto|Codice").Content), Fd)
                        ElseIf LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|Origine_Dei_Dati|Codice").Content) = 2 Then
                            Fdu = LoadNum(xillum.FindChild("Fattore_Utilizzo_FD|FD").Content)
                            For pt = 0 To 11
                                Fd(pt) = Fdu
                            Next pt
                        Else
                            For pt = 0 To 11
                                Fd(pt) = 1
                            Next pt
                        End If
                        Tnotturnoz = LoadNum(xillum.FindChild("Tempi_Operativita|Tempi_Operativita_Notturna").Content)

                        For pt = 0 To 11
                            canone_ill(pt) = Pin * FCn * (Tgiornalieroz * Foz * Fd(pt) + Tnotturnoz * Foz)
                            canone_ill(pt) = Math.Round(canone_ill(pt) * GGMese(pt) / 365, 0)

                            canone_ill_zona(pt) = canone_ill_zona(pt) + canone_ill(pt)

                            If ElRen = False Then
                                canone_ill_tot(pt) = canone_ill_tot(pt) + canone_ill(pt)
                            End If
                        Next
                        'su tCaricoIllum cumulo di Pin*FCN*Fd (si cumulano i carichi giornaieri delle singole mansardatureù

                        'canoni parassite illuminazione autoemergenza e illuminazione automatica
                        canoneIllParassita = 0
                        tArea = LoadNum(xAmbiente.FindChild("Dati_Generali|Area").Content)
                        If tArea > 0 Then
                            canoneIllParassita = LoadNum(xillum.FindChild("Energia_Parassita|Illuminazione_Emergenza|Valore").Content)
                            canoneIllParassita = canoneIllParassita + LoadNum(xillum.FindChild("Energia_Parassita|Illuminazione_Automatica|Valore").Content)
                            canoneIllParassita = canoneIllParassita * tArea * 1000 '#

                            For pt = 0 To 11
                                canone_ill_zona(pt) = canone_ill_zona(pt) + canoneIllParassita / 365 * GGMese(pt)

                                ' Parasitic energy of services rooms is added to the building
                                ' total with no ElRen check.
                                canone_ill_tot(pt) = canone_ill_tot(pt) + canoneIllParassita / 365 * GGMese(pt)
                            Next
                        End If
                        'fine canoni parassite
                    End If  'si canoni parassite vanno trascritti anche su IIll

                    xAmbiente = xAmbiente.NextSibling()
                End While

                ' The running sum across services zones is rounded after each zone, so later zones
                ' add to a total that is already rounded.
                For pt = 0 To 11
                    canone_ill_zona(pt) = Math.Round(canone_ill_zona(pt), 0)
                Next

                If ElRen Then
                    For pt = 0 To 11
                        canoneNRen(pt) = Math.Round(canone_ill_zona(pt) * tEL.fpel, 0)
                        canoneRen(pt) = Math.Round(canone_ill_zona(pt) * tEL.fpelren, 0)
                    Next
                    DatiC.IIllZNC.QillRen = canoneRen
                    DatiC.IIllZNC.QillNren = canoneNRen
                End If
                xZona = xZona.NextSibling()

            End While
            'fine analisi per zona
            DatiC.IIllZNC.Qill = canone_ill_zona
        End If
        'fine analisi

        For pt = 0 To 11
            ' The building total is rounded only once, after all zones and services have been
            ' added.
            canone_ill_tot(pt) = Math.Round(canone_ill_tot(pt), 0)
        Next
        DatiC.IIll.Qill = canone_ill_tot

        ' True is returned only after all zones and services have been processed.
        mainCalcoloFabbisognoIlluminazione = True
    End Function

    ''' <summary>
    ''' fdn is an array reference, so writing its elements fills the caller's Fd in place. Fm comes
    ''' from the control type and the daylight penetration.
    ''' </summary>
    Private Sub CalcoloFDMEse(ByVal penetrazione As Integer, ByVal tipocontrollo As Integer, ByVal lux As Integer, ByVal fdn() As Double)
        Dim Fm As Double
        Dim p0, p1 As Single
        Dim Fdmese(), ArrayMesi(), ArrayNiu(), ArrayFcn(,) As Single
        Dim latitudine, i As Single
        Dim niu As Double
        ReDim Fdmese(11), ArrayMesi(11), ArrayNiu(1), ArrayFcn(1, 11)
        Select Case tipocontrollo
            Case 1  'presenza
                Select Case penetrazione
                    Case 1 : Fm = 0.2
                    Case 2 : Fm = 0.3
                    Case 3 : Fm = 0.4
                End Select
            Case 2  'crepuscolare
                Select Case penetrazione
                    Case 1 : Fm = 0.75
                    Case 2 : Fm = 0.77
                    Case 3 : Fm = 0.85
                End Select
        End Select
        ArrayMesi(0) = 0
        ArrayMesi(1) = 1
        ArrayMesi(2) = 2
        ArrayMesi(3) = 3
        ArrayMesi(4) = 4
        ArrayMesi(5) = 5
        ArrayMesi(6) = 6
        ArrayMesi(7) = 7
        ArrayMesi(8) = 8
        ArrayMesi(9) = 9
        ArrayMesi(10) = 10
        ArrayMesi(11) = 11
        ' Latitude breakpoints; rows 0 and 1 of ArrayFcn go with 38 and 46. ArrayMesi holds the month
        ' indices.
        ArrayNiu(0) = 38
        ArrayNiu(1) = 46

        ' Latitude comes from the global climate data and drives both the table lookup and the niu
        ' line below.
        latitudine = DClimatici.platitudine
        ' A penetration code outside 1 to 3 fills no table, which leaves every Fdmese month at 0.
        Select Case penetrazione
            Case 1
                ArrayFcn(0, 0) = 0.65 : ArrayFcn(0, 1) = 0.87 : ArrayFcn(0, 2) = 1.08 : ArrayFcn(0, 3) = 1.22 : ArrayFcn(0, 4) = 1.25 : ArrayFcn(0, 5) = 1.17 : ArrayFcn(0, 6) = 1.24 : ArrayFcn(0, 7) = 1.2 : ArrayFcn(0, 8) = 1.04 : ArrayFcn(0, 9) = 0.93 : ArrayFcn(0, 10) = 0.75 : ArrayFcn(0, 11) = 0.6
                ArrayFcn(1, 0) = 0.49 : ArrayFcn(1, 1) = 0.74 : ArrayFcn(1, 2) = 1.09 : ArrayFcn(1, 3) = 1.26 : ArrayFcn(1, 4) = 1.35 : ArrayFcn(1, 5) = 1.41 : ArrayFcn(1, 6) = 1.38 : ArrayFcn(1, 7) = 1.31 : ArrayFcn(1, 8) = 1.09 : ArrayFcn(1, 9) = 0.87 : ArrayFcn(1, 10) = 0.56 : ArrayFcn(1, 11) = 0.42
                For i = 0 To 11
                    ' IntTabellare receives the latitude and the month index against the 2 × 12
                    ' table, with ArrayNiu and ArrayMesi as row and column keys.
                    Fdmese(i) = IntTabellare(latitudine, i, 2, 12, ArrayNiu, ArrayMesi, ArrayFcn)
                Next
            Case 2
                ArrayFcn(0, 0) = 0.74 : ArrayFcn(0, 1) = 0.91 : ArrayFcn(0, 2) = 1.05 : ArrayFcn(0, 3) = 1.13 : ArrayFcn(0, 4) = 1.17 : ArrayFcn(0, 5) = 1.15 : ArrayFcn(0, 6) = 1.19 : ArrayFcn(0, 7) = 1.14 : ArrayFcn(0, 8) = 1.05 : ArrayFcn(0, 9) = 0.95 : ArrayFcn(0, 10) = 0.81 : ArrayFcn(0, 11) = 0.69
                ArrayFcn(1, 0) = 0.59 : ArrayFcn(1, 1) = 0.84 : ArrayFcn(1, 2) = 1.11 : ArrayFcn(1, 3) = 1.21 : ArrayFcn(1, 4) = 1.25 : ArrayFcn(1, 5) = 1.27 : ArrayFcn(1, 6) = 1.26 : ArrayFcn(1, 7) = 1.25 : ArrayFcn(1, 8) = 1.11 : ArrayFcn(1, 9) = 0.94 : ArrayFcn(1, 10) = 0.66 : ArrayFcn(1, 11) = 0.51
                For i = 0 To 11
                    Fdmese(i) = IntTabellare(latitudine, i, 2, 12, ArrayNiu, ArrayMesi, ArrayFcn)
                Next
            Case 3
                ArrayFcn(0, 0) = 0.83 : ArrayFcn(0, 1) = 0.97 : ArrayFcn(0, 2) = 1.05 : ArrayFcn(0, 3) = 1.09 : ArrayFcn(0, 4) = 1.1 : ArrayFcn(0, 5) = 1.1 : ArrayFcn(0, 6) = 1.1 : ArrayFcn(0, 7) = 1.08 : ArrayFcn(0, 8) = 1.05 : ArrayFcn(0, 9) = 0.97 : ArrayFcn(0, 10) = 0.87 : ArrayFcn(0, 11) = 0.78
                ArrayFcn(1, 0) = 0.7 : ArrayFcn(1, 1) = 0.92 : ArrayFcn(1, 2) = 1.1 : ArrayFcn(1, 3) = 1.14 : ArrayFcn(1, 4) = 1.17 : ArrayFcn(1, 5) = 1.16 : ArrayFcn(1, 6) = 1.17 : ArrayFcn(1, 7) = 1.17 : ArrayFcn(1, 8) = 1.1 : ArrayFcn(1, 9) = 0.98 : ArrayFcn(1, 10) = 0.76 : ArrayFcn(1, 11) = 0.63
                For i = 0 To 11
                    Fdmese(i) = IntTabellare(latitudine, i, 2, 12, ArrayNiu, ArrayMesi, ArrayFcn)
                Next
        End Select

        ' The lux class and the penetration pick an intercept and a slope; these coefficients
        ' match CalcoloFDS with codes shifted by one.
        Select Case lux
            Case 1
                Select Case penetrazione
                    Case 1 : p0 = 1.2425 : p1 = -0.0117
                    Case 2 : p0 = 1.3097 : p1 = -0.0106
                    Case 3 : p0 = 1.2904 : p1 = -0.0088
                End Select
            Case 2
                Select Case penetrazione
                    Case 1 : p0 = 0.9432 : p1 = -0.0094
                    Case 2 : p0 = 1.2425 : p1 = -0.0117
                    Case 3 : p0 = 1.322 : p1 = -0.011
                End Select
            Case 3
                Select Case penetrazione
                    Case 1 : p0 = 0.6692 : p1 = -0.0067
                    Case 2 : p0 = 1.0054 : p1 = -0.0098
                    Case 3 : p0 = 1.2812 : p1 = -0.0121
                End Select
        End Select
        ' E.g. lux 1, penetration 1, latitude 42: 1.2425 - 0.0117 * 42 = 0.7511.
        niu = p0 + p1 * latitudine
        For i = 0 To 11
            ' Continuing the example with Fm 0.2 and Fdmese 1.05: 1 - 0.7511 * 0.2 * 1.05 =
            ' 0.8423.
            fdn(i) = 1 - niu * Fm * Fdmese(i)
        Next
        ' Months computed above 1 do not stay that way, because IteraFDn caps them.
        IteraFDn(fdn)
    End Sub
    ''' <summary>
    ''' Finds the first month above 1, caps it at 1 and adds its excess to every month still below
    ''' 1, then calls itself again until no month exceeds 1. E.g. [1.1, 0.8, 1.0, ...] becomes [1.0,
    ''' 0.9, 1.0, ...]; a month pushed over 1 by the added excess is handled on the next call.
    ''' </summary>
    Private Sub IteraFDn(ByVal fdn() As Double)
        Dim ind, i As Integer
        Dim check As Boolean
        Dim delta As Single
        ind = 0
        Do While ind <= 11
            If fdn(ind) > 1 Then
                check = True
                i = ind
                Exit Do
            End If
            ind = ind + 1
        Loop
        If check Then
            If check Then
                delta = fdn(i) - 1
                fdn(i) = 1
                ind = 0
                Do While ind <= 11
                    If fdn(ind) < 1 Then fdn(ind) = fdn(ind) + delta
                    ind = ind + 1
                Loop
            End If
            IteraFDn(fdn)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when either code is -1. Otherwise it returns p0 + p1 * gamma from the lux and
    ''' penetration table, where an unmatched code leaves both coefficients and the result at 0.
    ''' E.g. Ill 1, Pen 2, gamma 40: 1.322 - 0.011 * 40 = 0.882.
    ''' </summary>
    Public Function CalcoloFDS(ByVal Ill As Integer, ByVal Pen As Integer, ByVal gamma As Single) As Single
        Dim Fs, p0, p1 As Single
        If Ill <> -1 AndAlso Pen <> -1 Then
            Select Case Ill
                Case 0
                    Select Case Pen
                        Case 0 : p0 = 1.2425 : p1 = -0.0117
                        Case 1 : p0 = 1.3097 : p1 = -0.0106
                        Case 2 : p0 = 1.2904 : p1 = -0.0088
                    End Select
                Case 1
                    Select Case Pen
                        Case 0 : p0 = 0.9432 : p1 = -0.0094
                        Case 1 : p0 = 1.2425 : p1 = -0.0117
                        Case 2 : p0 = 1.322 : p1 = -0.011
                    End Select
                Case 2
                    Select Case Pen
                        Case 0 : p0 = 0.6692 : p1 = -0.0067
                        Case 1 : p0 = 1.0054 : p1 = -0.0098
                        Case 2 : p0 = 1.2812 : p1 = -0.0121
                    End Select
            End Select
            Fs = p0 + p1 * gamma
        End If
        Return Fs
    End Function
    ''' <summary>
    ''' Zero-based counterpart of the Fm selection in CalcoloFDMEse; an unmatched control or
    ''' penetration code returns 0.
    ''' </summary>
    Public Function CalcoloFDC(ByVal controllo As Integer, ByVal Pen As Integer) As Single
        Dim Fm As Single
        Select Case controllo
            Case 0
                Select Case Pen
                    Case 0 : Fm = 0.2
                    Case 1 : Fm = 0.3
                    Case 2 : Fm = 0.4
                End Select
            Case 1
                Select Case Pen
                    Case 0 : Fm = 0.75
                    Case 1 : Fm = 0.77
                    Case 2 : Fm = 0.85
                End Select
        End Select
        Return Fm
    End Function
End Module
