' Shared calculation helpers used across the program. They cover rounding and lookup tables, one-
' and two-way linear interpolation, a transmittance limit read from an XML requirements table, and
' moist-air relations: Wbff calls Xsat repeatedly, and Pvsf and Dpf stand alone. Another group
' checks a level-0 element and pushes its exposure onto the level-1 siblings that directly follow
' it; ControllaCongruenzaEsposizione calls RitornaNumeroFigli before ModificaEsposizionePerFigli,
' which stores the parent in the module field xElementi. CaricoCircuitiP rebuilds the global lists
' xmlRiscAcs_CircuitoPrimario and xmlRiscAcs_Accumulo from xmlProgetto. Option Compare Text makes
' every string comparison here case-insensitive, and Option Strict Off allows the implicit
' string/number conversions the code relies on.
Option Compare Text
Option Strict Off
Imports IXDEZA.mVariabili
Imports IXDEZA.mTag
#Disable Warning BC42105 ' Function non restituisce un valore in tutti i percorsi del codice
#Disable Warning BC42105 ' Function non restituisce un valore in tutti i percorsi del codice

Module mFunction

    ' Parent of the element being edited, set by ModificaEsposizionePerFigli.
    Private xElementi As Chilkat.Xml

    Private Sub InitGlobalStrings()


    End Sub

    ''' <summary>
    ''' Builds the path as the common application-data folder, then a fixed subfolder, then
    ''' sThisSection. For section "X" it gives "&lt;CommonAppData&gt;\&lt;subfolder&gt;\X".
    ''' </summary>
    Public Function GetDataFolder(sThisSection As String) As String
        Dim CommonApplicationDataPath As String

        CommonApplicationDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        ' If the system path comes back empty, the Len check below fails and the result stays as a
        ' lone backslash.
        GetDataFolder = CommonApplicationDataPath & "\"

        If Len(CommonApplicationDataPath) > 0 Then
            GetDataFolder = CommonApplicationDataPath & "\Aldenex\" & sThisSection
        End If
    End Function

    Sub ScompattaDatiClimatici()

    End Sub
    ''  ARROTONDA()
    Public Function Arrotonda(NumIn As Object, Optional AlDecimale As Integer = 2, Optional Eccesso As Boolean = True)
        Dim B As Object, EP As Single
        ' Non-numeric input is replaced by 0, so the result is 0 rather than an error.
        If IsNumeric(NumIn) Then NumIn = CDec(NumIn) Else NumIn = (0)
        If Eccesso = True Then EP = 0.99999 Else EP = 0
        B = Math.Abs(NumIn)
        B = Fix(B * (10 ^ AlDecimale) + EP) / (10 ^ AlDecimale)
        Arrotonda = Math.Sign(NumIn) * B
    End Function
    Public Function GGMeseP(mese As Integer) As Integer
        ' Choose is 1-based and gives Nothing for an index outside 1..12, which becomes 0 as
        ' Integer. February is always 28.
        GGMeseP = Choose(mese, 31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31)
    End Function

    Public Function CalcoloSD(spessore As Double, Mu As Double) As Double
        CalcoloSD = spessore * Mu
    End Function

    ''' <summary>
    ''' conZa takes priority: if it is non-zero the result is 1/conZa, for example 4 gives 0.25.
    ''' Otherwise the result is spessore/conTa, for example 0.2/0.5 = 0.4. If both are zero the
    ''' result is 0. The value is computed in Single and widened on return.
    ''' </summary>
    Public Function CalcoloResistenza(conTa As Double, conZa As Double, spessore As Double) As Double
        Dim Resistenza As Single
        If conZa <> 0 Then
            Resistenza = 1 / conZa
        ElseIf conTa <> 0 Then
            Resistenza = spessore / conTa
        End If

        CalcoloResistenza = Resistenza
    End Function

    ''' <summary>
    ''' n is used as the index of the last entry, not as a count (IntTabellare passes nx-1), and V
    ''' must be ascending. Example: V = {0,10,20}, Z = {1,3,7}, n = 2, x = 15. The loop stops at i =
    ''' 2, and the result is 3 + 4·5/10 = 5.
    ''' </summary>
    Public Function InterpLineare(V As Single(), Z As Single(), n As Integer, x As Single) As Single
        ' Interpolazione lineare
        'V - Vettore delle ordinate
        'Z - Vettore degli spessori
        'n - Numero di elementi
        'x - Valore da interpolare
        Dim i As Integer
        ' Values at or below the first key, or above the last key, return the end value unchanged
        ' instead of extrapolating.
        If (x <= V(0)) Then
            InterpLineare = Z(0)
        ElseIf (x > V(n)) Then
            InterpLineare = Z(n)
        Else
            ' Finds the first key not below x. Because x > V(0) here, i is at least 1, so i-1 is a
            ' valid index.
            For i = 0 To n
                If (x <= V(i)) Then Exit For
            Next i
            InterpLineare = Z(i - 1) + ((Z(i) - Z(i - 1)) * (x - V(i - 1)) / (V(i) - V(i - 1)))
        End If
    End Function

    ''' <summary>
    ''' Interpolation in a table: Tabella(r, c) is the value at row key ArrX(r) and column key
    ''' ArrY(c), with nx rows and ny columns, both key arrays ascending. Each column is interpolated
    ''' on x, then the results on y, with InterpLineare, so outside the keys the end values hold.
    ''' </summary>
    Public Function IntTabellare(x As Single, y As Single, nx As Integer, ny As Integer, ArrX As Single(), ArrY As Single(), Tabella As Single(,)) As Single
        ' A single scratch column is reused for every column of the table.
        Dim colonna(nx - 1), valoriY(ny - 1) As Single
        For c As Integer = 0 To ny - 1
            For r As Integer = 0 To nx - 1
                colonna(r) = Tabella(r, c)
            Next
            ' Reduces column c to its value at x, so valoriY holds one value per column key before
            ' the final pass on y.
            valoriY(c) = InterpLineare(ArrX, colonna, nx - 1, x)
        Next
        Return InterpLineare(ArrY, valoriY, ny - 1, y)
    End Function


    ''' <summary>
    ''' Returns the limit for the component whose Tipo and Giacitura both match, read from the table
    ''' at Tag_ED. The path goes through the Fabbricato matching common.id_Procedura, then the Anno
    ''' matching Id_Procedura_Trasm, then the Componente siblings. An empty zona posts a message and
    ''' returns 0. When no component matches, the result is also 0.
    ''' </summary>
    Public Function VerificaLimTrasmittanza(tipocomponente As String, TipoStruttura As String, zona As String) As Single

        Dim Trx As Single
        Dim xrisp, xanno, xtrasm As Chilkat.Xml
        Dim Im As Integer = 0
        Dim bAgg As Boolean = False

        If zona = "" Then
            ucMsg.NuovoMessaggio(0, "Attenzione mancano i dati climatici!")

        Else

            xrisp = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, Tag_ED)
            If xrisp Is Nothing Then Exit Function

            xanno = xrisp.SearchForAttribute(xrisp, "Fabbricato", "id_proc", common.id_Procedura)

            If xanno Is Nothing Then Exit Function
            xanno = xanno.SearchForAttribute(xanno, "Anno", "id", Id_Procedura_Trasm)

            xtrasm = XMLPointerToPath(xanno, "Trasmittanza_Termica|Componente")
            Do Until xtrasm Is Nothing
                If xtrasm.GetAttrValue("Tipo") = tipocomponente AndAlso xtrasm.GetAttrValue("Giacitura") = TipoStruttura Then

                    ' The zone value itself is used as the attribute name on Zona_Climatica, so
                    ' each climatic zone is a separate attribute of the same node.
                    Trx = LoadNum(xtrasm.FindChild("Zona_Climatica").GetAttrValue(zona))
                    If Im >= 0 Then
                        If Im = 5 Then
                            If bAgg Then
                                Trx = Trx * 1.3
                            End If
                        End If
                    End If

                    ' The first matching component wins; any later duplicates are ignored.
                    Exit Do

                End If
                xtrasm = xtrasm.NextSibling
            Loop
            Return Trx

        End If
    End Function

    ''' <summary>
    ''' Passes when the value does not exceed the limit; equality passes, so limit 0.3 with value
    ''' 0.3 gives True.
    ''' </summary>
    Public Function VerificaLimiti(limite As Single, valore As Single) As Boolean
        If limite >= valore Then
            VerificaLimiti = True
        Else
            VerificaLimiti = False
        End If
    End Function

    ''' <summary>
    ''' Returns the Italian month name for 1..12. Any other number leaves mese unassigned and
    ''' returns Nothing.
    ''' </summary>
    Public Function MeseDesc(Nmese As Integer)
        Dim mese As String

        If Nmese > 0 And Nmese < 13 Then
            mese = Choose(Nmese, "Gennaio", "Febbraio", "Marzo", "Aprile", "Maggio", "Giugno", "Luglio", "Agosto", "Settembre", "Ottobre", "Novembre", "Dicembre")
        End If
        MeseDesc = mese

    End Function

    ''' <summary>
    ''' Picks a value from a 4-row table: UgListIndex chooses the row (0..3) and UfListIndex chooses
    ''' one of five columns. An unselected UfListIndex of -1 makes ind 0, which exits and returns 0.
    ''' Example: Ug 1 and Uf 2 give ind 3, "3.1", and so 3.1.
    ''' </summary>
    Public Function SelezionaTrasmittanzaTermicaProspettoC3(UgListIndex As Integer, UfListIndex As Integer) As Single
        Dim ind As Integer
        Dim Uf As String
        ind = UfListIndex + 1
        If ind = 0 Then Exit Function
        Select Case UgListIndex
            Case 0
                Uf = Choose(ind, "4.9", "6", "5.2", "5", "5.1")
            Case 1
                Uf = Choose(ind, "2.8", "3.7", "3.1", "2.9", "3")
            Case 2
                Uf = Choose(ind, "2.2", "3.1", "2.5", "2.3", "2.4")
            Case 3
                Uf = Choose(ind, "2.4", "3.3", "2.7", "2.5", "2.6")
        End Select

        ' The text produced by Format is converted back to Single implicitly, so the value keeps
        ' at most three decimals.
        SelezionaTrasmittanzaTermicaProspettoC3 = Format(LoadNum(Uf), "0.000")
    End Function

    ''' <summary>
    ''' TipoChiusura selects the row (0..3) and PermeabilitaAria selects the column (0..2). For
    ''' example, 2 and 1 give "0.19".
    ''' </summary>
    Public Function SelezionaResistenzaTermica_ProspettoC4(TipoChiusura As Integer, PermeabilitaAria As Integer) As Single
        Dim Rk As String
        ' Returns 0 early only when a closure type is chosen but the permeability is not. When
        ' both are -1, execution continues to the Select, which matches no case.
        If PermeabilitaAria = -1 And Not TipoChiusura = -1 Then Exit Function

        Select Case TipoChiusura

            Case Is = 0
                Rk = Choose(PermeabilitaAria + 1, "0.09", "0.12", "0.15")
            Case Is = 1
                Rk = Choose(PermeabilitaAria + 1, "0.12", "0.16", "0.22")
            Case Is = 2
                Rk = Choose(PermeabilitaAria + 1, "0.13", "0.19", "0.26")
            Case 3
                Rk = Choose(PermeabilitaAria + 1, "0.14", "0.22", "0.30")
        End Select

        SelezionaResistenzaTermica_ProspettoC4 = LoadNum(Rk)
    End Function

    ''' <summary>
    ''' Maps the index 0..12 to a fixed factor. Any other index falls through with Btrx still 0, the
    ''' same value index 9 gives.
    ''' </summary>
    Public Function SelezionaBtrx_Prospetto5(AmbienteConfinante As Integer) As Single
        Dim Btrx As Single

        Select Case AmbienteConfinante
            Case Is = 0
                Btrx = 0.4
            Case Is = 1
                Btrx = 0.5
            Case Is = 2
                Btrx = 0.6
            Case Is = 3
                Btrx = 0.8 '0.5 a 0.9
            Case Is = 4
                Btrx = 0.5
            Case Is = 5
                Btrx = 0.8 '0.5 a 0.9
            Case Is = 6
                Btrx = 1
            Case Is = 7
                Btrx = 0.9
            Case Is = 8
                Btrx = 0.7 '0.7 a 0.9
            Case Is = 9
                Btrx = 0
            Case Is = 10
                Btrx = 1
            Case Is = 11
                Btrx = 0.8
            Case Is = 12
                Btrx = 0.45
        End Select
        SelezionaBtrx_Prospetto5 = Btrx
    End Function

    ''' <summary>
    ''' Looks up the Zona whose id equals NomeZNC and writes its Dati_Generali|btrx into the ByRef
    ''' argument. A missing btrx node sets btrx to 0 and returns False. A missing zone leaves btrx
    ''' untouched and returns the default False.
    ''' </summary>
    Public Function RecuperaBtrxDaZonaNC1(xmlZNC As Chilkat.Xml, NomeZNC As String, ByRef btrx As Single) As Boolean
        Dim xZNC As Chilkat.Xml
        xZNC = xmlZNC.SearchForAttribute(xmlZNC, "Zona", "id", NomeZNC)
        If xZNC IsNot Nothing Then
            If XMLPointerToPath(xZNC, "Dati_Generali|btrx") Is Nothing Then
                btrx = 0
                RecuperaBtrxDaZonaNC1 = False
            Else
                btrx = LoadNum(XMLValueFromPath(xZNC, "Dati_Generali|btrx"))
                RecuperaBtrxDaZonaNC1 = True
            End If
        End If
        xZNC = Nothing

    End Function

    ''' <summary>
    ''' True only when all of these hold: the node exists, it has a tagRichiesto child, that child
    ''' has an Accumulo child, and Accumulo has at least one child. Any missing link gives False.
    ''' </summary>
    Public Function getAccumuloPresente(xNodeSel As Chilkat.Xml, tagRichiesto As String) As Boolean
        Dim xNSel As Chilkat.Xml
        Dim xAcc As Chilkat.Xml
        Dim bPresente As Boolean = False

        If xNodeSel IsNot Nothing Then
            xNSel = xNodeSel.GetChildWithTag(tagRichiesto)
            If xNSel IsNot Nothing Then
                xAcc = xNSel.GetChildWithTag("Accumulo")
                If xAcc IsNot Nothing Then
                    If xAcc.NumChildren > 0 Then
                        bPresente = True
                    End If
                End If
            End If

        End If
        xAcc = Nothing
        xNSel = Nothing
        Return bPresente

    End Function

    ''' <summary>
    ''' Offsets Temp by 273.16 and uses theta = 273.16/tk. There is one formula for Temp ≥ 0 and
    ''' another below 0, and the result is pb·10^logpvs. At Temp = 0, theta = 1, a = b = 0, and the
    ''' Log10 of 1 is 0. Both branches then reduce to logpvs = -2.2195983, so the two pieces meet at
    ''' 0.
    ''' </summary>
    Public Function Pvsf(pb As Double, Temp As Double) As Double
        Dim tk As Double, theta As Double, logpvs As Double
        Dim A As Double, b As Double, c As Double, d As Double, e As Double, f As Double
        tk = Temp + 273.16
        ' tk is zero only at Temp = -273.16; that case returns pb instead of dividing by zero.
        If (tk = 0) Then
            Pvsf = pb
            Exit Function
        End If
        theta = 273.16 / tk
        a = 1 - theta
        If (theta = 0) Then
            Pvsf = pb
            Exit Function
        End If
        b = 1 - (1 / theta)
        If (tk >= 273.16) Then
            c = 10.79586 * a - 2.2195983
            d = 5.02808 * m_UNI13788.Log10(theta)
            e = 0.00015047 * (1 - 10 ^ (8.29692 * b))
            f = 0.00042873 * (10 ^ (4.76955 * a) - 1)
        Else
            c = 9.096936 * a
            d = -3.56654 * m_UNI13788.Log10(theta)
            e = 0.876817 * (b)
            f = -2.2195983
        End If
        logpvs = c + d + e + f
        Pvsf = (pb * 10 ^ logpvs)
    End Function

    ''' <summary>
    ''' pv is scaled by 3386.389 and the result is a quadratic in the natural log of that ratio,
    ''' with separate coefficients on either side of 0.18036. pv must be positive: Math.Log gives
    ''' -Infinity at 0 and NaN below 0.
    ''' </summary>
    Public Function Dpf(pv As Double) As Double
        Dim pvkPa As Double, LNpvkPa As Double, Df As Double
        pvkPa = pv / 3386.389
        LNpvkPa = Math.Log(pvkPa)
        If (pvkPa > 0.18036) Then
            Df = 26.13722 + LNpvkPa * (16.98833 + LNpvkPa * (1.04961))
        Else
            Df = 22.21111 + LNpvkPa * (13.81833 + LNpvkPa * (0.49594))
        End If
        Dpf = Df
    End Function

    ''' <summary>
    ''' Searches for the wb at which the value computed from Xsat matches w, starting at wb = db.
    ''' Phase one raises wb in 0.5 steps while w stays above the computed value, up to 10 times.
    ''' Phase two then lowers wb by 1 per step, up to 100 times, until the difference changes sign,
    ''' and interpolates linearly. A result of 1000 is returned when Xsat gives 0, a denominator is
    ''' 0, or an iteration limit is hit.
    ''' </summary>
    Public Function Wbff(w As Double, db As Double) As Double
        Dim wb As Double, wbg2 As Double, pvs As Double, wbg2s As Double, fwb As Double, dfwb As Double, fw1 As Double, Niter As Integer, i As Integer
        wb = db
        i = 0

        Do
            pvs = Xsat(wb)
            If (pvs = 0) Then
                Wbff = 10 ^ 3
                Exit Function
            End If
            ' At or below -12 the search is skipped and a single correction from Xsat at wb is
            ' returned.
            If (wb <= -12) Then
                Wbff = wb - 2 * (pvs - w) / pvs
                Exit Function
            Else : i = i + 1
                If i > 10 Then
                    Wbff = 10 ^ 3
                    Exit Function
                End If
                If (2501 + 1.83 * db - 4.194 * wb) = 0 Then
                    Wbff = 10 ^ 3
                    Exit Function
                End If
                wbg2s = (pvs * (2501 - 2.364 * wb) + 1.006 * (wb - db)) / (2501 + 1.83 * db - 4.194 * wb)
                dfwb = w - wbg2s
                ' A match within 0.00003 returns at once. A negative difference ends phase one
                ' without changing wb.
                If (Math.Abs(dfwb) <= 0.00003) Then
                    Wbff = wb
                    Exit Function
                Else : If (dfwb > 0) Then wb = wb + 0.5
                End If
            End If
        Loop While (dfwb > 0)
        Niter = 0

        Do
            Niter = Niter + 1
            If (Niter > 100) Then
                Wbff = 10 ^ 3
                Exit Function
            End If
            wbg2 = wb - 1
            pvs = Xsat(wbg2)
            If (2501 + 1.83 * db - 4.194 * wbg2) = 0 Then
                Wbff = 10 ^ 3
                Exit Function
            End If
            wbg2s = (pvs * (2501 - 2.364 * wbg2) + 1.006 * (wbg2 - db)) / (2501 + 1.83 * db - 4.194 * wbg2)
            fwb = w - wbg2s
            If (Math.Abs(fwb) <= 0.00003) Then
                Wbff = wbg2
                Exit Function
            Else : If ((dfwb * fwb) = 0) Then
                    If (dfwb = 0) Then
                        Wbff = wb
                    Else : Wbff = wbg2
                    End If
                    Exit Function
                ElseIf ((dfwb * fwb) < 0) Then
                    ' Weights the two bracketing points by the ratio of their residuals. Example:
                    ' wb = 20 with dfwb = -0.002 and wbg2 = 19 with fwb = 0.001 give fw1 = 2, so
                    ' the result is (19·2 + 20)/3 ≈ 19.333, where the linear residual crosses
                    ' zero.
                    fw1 = Math.Abs((dfwb / fwb))
                    Wbff = ((wbg2 * fw1 + wb) / (1 + fw1))
                    Exit Function
                End If
            End If
            ' With no sign change yet, the lower point becomes the new upper point and the search
            ' steps down again.
            wb = wbg2
            dfwb = fwb
        Loop
    End Function

    ''' <summary>
    ''' Evaluates a degree-7 polynomial in Temp+11 by Horner's rule, starting from the highest
    ''' coefficient at index 7 and folding down to index 0.
    ''' </summary>
    Public Function Xsat(Temp As Double) As Double
        Dim c1fitpvs As Double(), dt As Double, y As Double, i As Integer
        c1fitpvs = {0.0015036368, 0.000087755907, 0.000017497041, -0.0000011118891, 0.000000056661491, -0.0000000013317505, 0.000000000016671702, -0.000000000000080607734}
        dt = Temp + 11
        i = 7
        y = c1fitpvs(7)
        Do While (i > 0)
            i = i - 1
            y = y * dt + c1fitpvs(i)
        Loop
        Xsat = y
    End Function

    ''' <summary>
    ''' Sets each of the listed moist-air fields of p to zero.
    ''' </summary>
    Public Sub ResetAriaUmida(ByVal p As common.AriaUmida)

        p.db = 0
        p.wb = 0
        p.dp = 0
        p.pb = 0
        p.pv = 0
        p.w = 0
        p.H = 0
        p.V = 0
        p.rh = 0
        p.Temp = 0

    End Sub

    ''' <summary>
    ''' Upper-cases the code before matching, so "ne" and "NE" both give "Nord/Est". Any unlisted
    ''' code gives "Altro".
    ''' </summary>
    Public Function DecodificaEsposizione(ByVal sigla_esposizione As String) As String

        Dim ret As String = Nothing

        Select Case UCase(sigla_esposizione)
            Case "N"
                ret = "Nord"
            Case "S"
                ret = "Sud"
            Case "E"
                ret = "Est"
            Case "O"
                ret = "Ovest"
            Case "NE"
                ret = "Nord/Est"
            Case "NO"
                ret = "Nord/Ovest"
            Case "SE"
                ret = "Sud/Est"
            Case "SO"
                ret = "Sud/Ovest"
            Case "OR(C)"
                ret = "Orizzontale (Copertura)"
            Case "OR(P)"
                ret = "Orizontale (Pavimento)"
            Case "T"
                ret = "Terreno"
            Case "DI"
                ret = "Divisorio"
            Case "TD"
                ret = "Temperatura diversa"
            Case "VA"
                ret = "Vicini (Assenti)"
            Case Else
                ret = "Altro"
        End Select
        DecodificaEsposizione = ret

    End Function

    ''' <summary>
    ''' Returns False only when every one of these holds: the element is level 0 and borders
    ''' "Esterno" or "Serra solare"; its stored code is non-empty and differs from espoNew; a
    ''' level-1 element follows it; and the change crosses between codes 0–2 and 3 or above.
    ''' Example: stored "4" and espoNew 1 block the change.
    ''' </summary>
    Public Function ControllaEsposizionePerEsternoOSerra(xmlElemento As Chilkat.Xml, espoNew As Integer) As Boolean
        Dim xElemento As Chilkat.Xml
        Dim espoResp As Integer
        Dim ris As Boolean = True
        Dim sEspo As String
        Dim lvl As Integer
        Const Yes As Integer = 1

        xElemento = xmlElemento

        If (xElemento IsNot Nothing) Then

            ' Livello and the exposure code arrive as text and are compared as numbers through
            ' implicit conversion under Option Strict Off.
            lvl = XMLValueFromPath(xElemento, "Livello")
            If XMLValueFromPath(xElemento, "Ambiente_confinante|Descrizione") = "Esterno" Or XMLValueFromPath(xElemento, "Ambiente_confinante|Descrizione") = "Serra solare" Then
                sEspo = XMLValueFromPath(xElemento, "Esposizione|Codice")
                If (lvl = 0) Then
                    If (sEspo <> "") Then
                        If (espoNew <> sEspo) Then
                            If (RitornaNumeroFigli(xElemento) > 0) Then
                                Dim bCaso As Boolean
                                If (espoNew < 3) And (sEspo > 2) Then
                                    bCaso = True
                                ElseIf (espoNew > 2) And (sEspo < 3) Then
                                    bCaso = True
                                Else
                                    bCaso = False
                                End If

                                If bCaso = True Then
                                    ' MsgBox shows only OK, whose result is 1 and so equals Yes,
                                    ' which turns the result False.
                                    espoResp = MsgBox("Attenzione! Da questo elemento dipendono elementi secondari. Modificando l'orientamento (verticale/orizzontale) dell'esposizione si possono creare delle incongruenze! Impossibile continuare!")
                                    If espoResp = Yes Then
                                        ris = False
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Looks only at the next sibling, so the result is 1 or 0 and says whether a level-1 child
    ''' follows, not how many.
    ''' </summary>
    Public Function RitornaNumeroFigli(xmlelemento As Chilkat.Xml) As Integer
        Dim ris As Integer
        Dim xNextEl As Chilkat.Xml = xmlelemento.NextSibling
        Dim lvlNextEl As Double = XMLValueFromPath(xNextEl, "Livello")
        If (lvlNextEl = 1) Then
            ris = 1
        Else
            ris = 0
        End If
        Return ris
    End Function

    Public Sub ControllaCongruenzaEsposizione(xmlelemento As Chilkat.Xml, iespo As String, espoNew As Integer)
        Dim xElemento As Chilkat.Xml = xmlelemento
        If Not (xElemento Is Nothing) Then
            ' Only level-0 elements propagate their exposure, and only when a level-1 sibling
            ' directly follows.
            If (CInt(XMLValueFromPath(xElemento, "Livello")) = 0) Then
                If (RitornaNumeroFigli(xElemento) > 0) Then
                    ModificaEsposizionePerFigli(xmlelemento, iespo, espoNew)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites Codice, Descrizione and Acronimo under Esposizione for each sibling after the
    ''' element while its Livello is 1. The acronym comes from ConvertiEsposizioneDaIndice, and
    ''' sEspo is passed to it.
    ''' </summary>
    Public Sub ModificaEsposizionePerFigli(xmlelemento As Chilkat.Xml, iespo As Integer, espoNew As Integer)
        Dim xNext As Chilkat.Xml
        Dim xEspo As Chilkat.Xml
        xElementi = xmlelemento.GetParent
        Dim sEspo As String
        Dim sAcronimoEspo As String = ConvertiEsposizioneDaIndice(iespo, espoNew, sEspo)
        Dim lvl As Integer
        Dim lvlPos As Integer
        ' The element is looked up again by guid among the parent's Elemento nodes, and the
        ' sibling walk starts from the node found.
        xNext = xElementi.SearchForAttribute(xElementi, "Elemento", "guid", xmlelemento.GetAttrValue("guid"))
        If Not (xElementi Is Nothing) Then
            Do
                xNext = xNext.NextSibling
                lvl = LoadNum(XMLValueFromPath(xNext, "Livello"))
                ' The first sibling not at level 1 ends the walk, so only the contiguous run right
                ' after the element is changed.
                If (lvl <> 1) Then
                    Exit Do
                End If
                xEspo = XMLPointerToPath(xNext, "Esposizione")
                If (xEspo Is Nothing) Then
                    ' A missing Esposizione is inserted after the child index computed from
                    ' Tipo_Di_Componente, and its three children are then added.
                    lvlPos = XMLEnumerateChild(XMLPointerToPath(xNext, "Tipo_Di_Componente")) - 1
                    xEspo = xNext.NewChildAfter(lvlPos, "Esposizione", "")
                    xEspo.NewChild("Codice", espoNew)
                    xEspo.NewChild("Descrizione", sEspo)
                    xEspo.NewChild("Acronimo", sAcronimoEspo)
                Else
                    xEspo.UpdateChildContent("Codice", espoNew)
                    xEspo.UpdateChildContent("Descrizione", sEspo)
                    xEspo.UpdateChildContent("Acronimo", sAcronimoEspo)
                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Returns atan(prof/dist) in degrees rounded to 2 decimals, so dist 10 and prof 10 give 45. A
    ''' zero dist returns 0.
    ''' </summary>
    Public Function CalcolaAngolo(dist As Single, prof As Single) As Single
        Dim ris As Single
        If dist = 0 Then
            ris = 0
        Else
            ris = Math.Round(Math.Atan(prof / dist) * 180 / pi, 2)
        End If

        Return ris

    End Function
    Public Sub CaricoCircuitiP()

        ' Both lists are recreated on each call, so earlier contents are discarded rather than
        ' duplicated.
        xmlRiscAcs_CircuitoPrimario = New Chilkat.Xml
        xmlRiscAcs_Accumulo = New Chilkat.Xml
        Dim xZone As Chilkat.Xml = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone|Zona")
        Dim xSubS As Chilkat.Xml
        Dim xCP As Chilkat.Xml
        Dim xAC As Chilkat.Xml
        Do While Not (xZone Is Nothing)
            xSubS = XMLPointerToPath(xZone, "Impianto|Riscaldamento_ACS|Circuito_Primario|Sottosistema")
            Do While Not (xSubS Is Nothing)
                If (xSubS.Tag = "Sottosistema") Then
                    ' Only primary-circuit subsystems with Tipo_Circuito code 2 are listed. CDbl
                    ' throws if that content is not numeric.
                    If (CDbl(xSubS.FindChild("Tipo_Circuito|Codice").Content) = 2) Then
                        xCP = xmlRiscAcs_CircuitoPrimario.NewChild("Sottosistema", "")
                        xCP.AddAttribute("guid", xSubS.GetAttrValue("guid"))
                        xCP.NewChild("Descrizione", xSubS.FindChild("Descrizione").Content)
                        xCP.NewChild("Utilizzo", xSubS.FindChild("Utilizzo|Codice").Content)
                    End If
                End If
                xSubS = xSubS.NextSibling
            Loop
            'Accumulo
            xSubS = XMLPointerToPath(xZone, "Impianto|Riscaldamento_ACS|Accumulo|Sottosistema")
            Do While Not (xSubS Is Nothing)
                If (xSubS.Tag = "Sottosistema") Then
                    ' Every accumulation subsystem is copied, with no filter on type.
                    xAC = xmlRiscAcs_Accumulo.NewChild("Sottosistema", "")
                    xAC.AddAttribute("guid", xSubS.GetAttrValue("guid"))
                    xAC.NewChild("Descrizione", xSubS.FindChild("Descrizione").Content)
                    xAC.NewChild("Utilizzo", xSubS.FindChild("Utilizzo|Codice").Content)
                End If
                xSubS = xSubS.NextSibling
            Loop
            xZone = xZone.NextSibling

        Loop

        'Stesso sistema impiantistico per zone
        xZone = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Impianto")
        If Not (xZone Is Nothing) Then
            xSubS = XMLPointerToPath(xZone, "Riscaldamento_ACS|Circuito_Primario|Sottosistema")
            Do While Not (xSubS Is Nothing)
                If (xSubS.Tag = "Sottosistema") Then
                    If (CDbl(xSubS.FindChild("Tipo_Circuito|Codice").Content) = 2) Then
                        xCP = xmlRiscAcs_CircuitoPrimario.NewChild("Sottosistema", "")
                        xCP.AddAttribute("guid", xSubS.GetAttrValue("guid"))
                        xCP.NewChild("Descrizione", xSubS.FindChild("Descrizione").Content)
                        xCP.NewChild("Utilizzo", xSubS.FindChild("Utilizzo|Codice").Content)
                    End If
                End If
                xSubS = xSubS.NextSibling
            Loop
            'Accumulo
            xSubS = XMLPointerToPath(xZone, "Riscaldamento_ACS|Accumulo|Sottosistema")
            Do While Not (xSubS Is Nothing)
                If (xSubS.Tag = "Sottosistema") Then
                    xAC = xmlRiscAcs_Accumulo.NewChild("Sottosistema", "")
                    xAC.AddAttribute("guid", xSubS.GetAttrValue("guid"))
                    xAC.NewChild("Descrizione", xSubS.FindChild("Descrizione").Content)
                    xAC.NewChild("Utilizzo", xSubS.FindChild("Utilizzo|Codice").Content)
                End If
                xSubS = xSubS.NextSibling
            Loop
        End If

        ' The root tags are set last; the children added earlier stay attached under them.
        xmlRiscAcs_CircuitoPrimario.Tag = "Circuito_Primario"
        xmlRiscAcs_Accumulo.Tag = "Accumulo"

    End Sub

End Module
