' Refreshes a component's thermal data from the project archives and computes its transmittance
' and heat-transfer coefficient. AggiornaPavimenti works through the sections of the component's
' Dati_Componente XML node. For each section whose Origine_Dei_Dati code is 1, it checks the
' referenced structure's orientation code with CongruenzaEspoGiacitura. It then loads values
' through the Carica*XPavimento loaders, or through ControllaCodiceIsolante for insulation, and
' writes them back into the XML rounded. Only after every section passes does it zero rispv, read
' the values back from the XML into strpv and run the calculation routine chosen by TipoPav.
' Option Compare Text makes every string comparison here case-insensitive, including "True",
' "Opaco" and the Select Case on espo.
Option Compare Text

Imports Chilkat

Imports IXDEZA.mDefinizioni
Imports System.Windows.Threading

Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs

Partial Module mControllo


    ''' <summary>
    ''' Returns True when something failed, False on success. TipoPav decides which sections are
    ''' refreshed and which calculation runs. When TipoPav is 0, the result is flagged as an error
    ''' at once, yet the sections are still loaded and no calculation runs. s is the component's own
    ''' code; it is used in messages and passed to the loaders.
    ''' </summary>
    Private Function AggiornaPavimenti(ByVal xnP As Chilkat.Xml, ByRef TipoPav As Integer, ByRef strpv As StrutturaPavInput, ByRef rispv As mfunctionCalc.RisultatiPAV, ByVal s As String) As Boolean
        Dim codice As String
        Dim errore As Boolean
        If TipoPav = 0 Then
            errore = True
        End If
        Dim cc As Boolean
        Dim xn1 As Chilkat.Xml
        Dim conduttivita As Single
        Dim ok As Boolean
        Dim Giacitura As Integer
        Dim risultato As Boolean
        Dim lambda As Single
        Dim vv As Single

        ' From here on every path is relative to Dati_Componente. xnP is ByVal, so reassigning it
        ' leaves the caller's reference untouched.
        xnP = xnP.FindChild("Dati_Componente")

        ' A section is refreshed from the archive only when this code equals 1. Otherwise its XML
        ' values stay as stored, and the calculation below uses them as they are.
        ok = CInt(LoadNum(XMLValueFromPath(xnP, "Struttura_OR|Origine_Dei_Dati|Codice"))) = 1
        If ok Then
            codice = xnP.FindChild("Struttura_OR|Codice").Content
            ' CongruenzaEspoGiacitura is called with espo "0" and scheda 6, which accepts only
            ' orientation codes 2, 3, 5, 6 and 8. A rejection jumps to label 1 and skips every
            ' later section and the calculation.
            Giacitura = getCodiceGiacitura(codice, "Opachi")
            risultato = CongruenzaEspoGiacitura(CStr(0), Giacitura, 6)
            If risultato = False Then
                errore = True
                GoTo 1
            End If
            ' The OR, VE and Terr loaders all write into the same strpv fields (rsi, rse, ResP,
            ' ctOr), so each load overwrites the previous one. The calculation reads everything
            ' back from the XML, so these overwrites do not reach the results.
            ok = CaricaOpacoORXPavimento(codice, strpv.rsi, strpv.rse, strpv.ResP, strpv.ctOr)
            If ok Then
                xn1 = xnP.FindChild("Struttura_OR")
                ' Values are stored rounded to 3 decimals and passed through ReplaceComma. Because
                ' the calculation reloads them from here, the results are based on the rounded
                ' figures.
                xn1.UpdateChildContent("Rsi", ReplaceComma(CStr(Math.Round(strpv.rsi, 3))))
                xn1.UpdateChildContent("Rse", ReplaceComma(CStr(Math.Round(strpv.rse, 3))))
                xn1.UpdateChildContent("Capacita_Termica", ReplaceComma(CStr(Math.Round(strpv.ctOr, 3))))
                xn1.UpdateChildContent("Resistenza", ReplaceComma(CStr(Math.Round(strpv.ResP, 3))))
            Else
                errore = True
                GoTo 1
            End If
        End If

        ok = CInt(LoadNum(XMLValueFromPath(xnP, "Struttura_VE|Origine_Dei_Dati|Codice"))) = 1
        If ok Then
            codice = xnP.FindChild("Struttura_VE|Codice").Content
            Giacitura = getCodiceGiacitura(codice, "Opachi")
            ' Scheda 7 accepts only orientation codes 1, 4 and 7, so a wall-type structure code
            ' that passes the OR check fails here.
            risultato = CongruenzaEspoGiacitura(CStr(0), Giacitura, 7)
            If risultato = False Then
                errore = True
                GoTo 1
            End If
            ok = CaricaOpacoVEXPavimento(codice, strpv.rsi, strpv.rse, strpv.ResP, strpv.ctOr, strpv.W)
            If ok Then
                xn1 = xnP.FindChild("Struttura_VE")
                ' Thickness keeps 5 decimals, unlike the 3 used for every other value.
                xn1.UpdateChildContent("Spessore", ReplaceComma(CStr(Math.Round(strpv.W, 5))))
                xn1.UpdateChildContent("Rsi", ReplaceComma(CStr(Math.Round(strpv.rsi, 3))))
                xn1.UpdateChildContent("Rse", ReplaceComma(CStr(Math.Round(strpv.rse, 3))))

                ' For TipoPav 1 the VE resistance is not written, because case 1 of the
                ' calculation reads only Struttura_OR|Resistenza.
                If TipoPav > 1 Then
                    xn1.UpdateChildContent("Resistenza", ReplaceComma(CStr(Math.Round(strpv.ResP, 3))))
                End If

                xn1.UpdateChildContent("Capacita_Termica", ReplaceComma(CStr(Math.Round(strpv.ctOr, 3))))
            Else
                errore = True
                GoTo 1
            End If
        End If
        ' Only TipoPav 2 refreshes Struttura_Terr. Case 4 also reads Struttura_Terr values, but
        ' takes them as already stored in the XML.
        If TipoPav = 2 Then
            ok = CInt(LoadNum(XMLValueFromPath(xnP, "Struttura_Terr|Origine_Dei_Dati|Codice"))) = 1
            If ok Then
                codice = ""
                codice = xnP.FindChild("Struttura_Terr|Codice").Content
                Giacitura = getCodiceGiacitura(codice, "Opachi")
                risultato = CongruenzaEspoGiacitura(CStr(0), Giacitura, 6)
                If risultato = False Then
                    errore = True
                    GoTo 1
                End If
                ok = CaricaOpacoInterrXPavimento(codice, strpv.rsi, strpv.rse, strpv.ResP)
                If ok Then
                    xn1 = xnP.FindChild("Struttura_Terr")
                    xn1.UpdateChildContent("Rsi", ReplaceComma(CStr(Math.Round(strpv.rsi, 3))))
                    xn1.UpdateChildContent("Rse", ReplaceComma(CStr(Math.Round(strpv.rse, 3))))
                    xn1.UpdateChildContent("Resistenza", ReplaceComma(CStr(Math.Round(strpv.ResP, 3))))
                Else
                    errore = True
                    GoTo 1
                End If
            End If
        End If
        ' The thermal-bridge section is optional and is processed only when the node exists and
        ' its flag reads "True". Its origin code is converted with CInt directly rather than
        ' through LoadNum.
        If XMLPointerToPath(xnP, "Ponte_Termico") IsNot Nothing Then
            If xnP.FindChild("Ponte_Termico|Ponte_Termico_Presente").Content = "True" Then
                ok = CInt(xnP.FindChild("Ponte_Termico|Origine_Dei_Dati|Codice").Content) = 1
                If ok Then
                    codice = xnP.FindChild("Ponte_Termico|Codice").Content
                    ' CaricaPTXPavimento returns False without a message of its own when the
                    ' structure is not a "Ponte termico". In that case the label-1 message is the
                    ' only report.
                    ok = CaricaPTXPavimento(codice, strpv.PsiPt, s)
                    If ok Then
                        xn1 = xnP.FindChild("Ponte_Termico")
                        xn1.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(CStr(Math.Round(strpv.PsiPt, 3))))
                    Else
                        errore = True
                        GoTo 1
                    End If
                End If
            End If
        End If
        ' Insulation materials are looked up only for TipoPav 1. That is the only case whose
        ' calculation reads the Isolamento_OR and Isolamento_VE blocks.
        If TipoPav = 1 Then
            cc = CBool(XMLValueFromPath(xnP, "Isolamento_OR|Isolante_Presente") = "True")
            If cc Then
                ' Without a Codice node, the stored ConduttivitaCalcolo is left as it is.
                If xnP.FindChild("Isolamento_OR|Codice") IsNot Nothing Then
                    ok = ControllaCodiceIsolante(conduttivita, s, XMLValueFromPath(xnP, "Isolamento_OR|Codice"), True)
                    If ok Then
                        xn1 = xnP.FindChild("Isolamento_OR")
                        xn1.UpdateChildContent("ConduttivitaCalcolo", ReplaceComma(CStr(Math.Round(conduttivita, 3))))
                    Else
                        ' ControllaCodiceIsolante already reports unknown or non-insulating
                        ' materials. This path therefore returns True directly and bypasses the
                        ' label-1 message.
                        AggiornaPavimenti = True
                        Exit Function
                    End If
                End If
            End If
            cc = CBool(XMLValueFromPath(xnP, "Isolamento_VE|Isolante_Presente") = "True")
            If cc Then
                If xnP.FindChild("Isolamento_VE|Codice") IsNot Nothing Then
                    ' The same conduttivita variable serves both lookups. A successful call
                    ' overwrites it before it is written, so OR and VE values do not mix.
                    ok = ControllaCodiceIsolante(conduttivita, s, XMLValueFromPath(xnP, "Isolamento_VE|Codice"), True)
                    If ok Then
                        xn1 = xnP.FindChild("Isolamento_VE")
                        xn1.UpdateChildContent("ConduttivitaCalcolo", ReplaceComma(CStr(Math.Round(conduttivita, 3))))
                    Else
                        AggiornaPavimenti = True
                        Exit Function
                    End If
                End If
            End If
        End If

        '----------------------------------CALCOLO
        AzzeraRispv(rispv)
        ' A LambdaG of 0 falls back to 2.0, so the formulas never multiply or divide by a zero
        ' ground conductivity.
        lambda = LambdaG
        If lambda = 0 Then
            lambda = 2.0
        End If
        ' Only case 2 uses the wind value.
        vv = VVento
        ' TipoPav values other than 1 to 4 run no calculation and leave rispv all zeros.
        Select Case TipoPav
            Case 1
                strpv.Area = CSng(LoadNum(xnP.FindChild("Area").Content))
                strpv.perimetro = CSng(LoadNum(xnP.FindChild("Perimetro").Content))
                strpv.ctOr = CSng(LoadNum(xnP.FindChild("Struttura_OR|Capacita_Termica").Content))
                strpv.rsi = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rsi").Content))
                strpv.rse = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rse").Content))
                strpv.ResP = CSng(LoadNum(xnP.FindChild("Struttura_OR|Resistenza").Content))
                ' CBool parses the stored "True"/"False" text. The insulation width, thickness and
                ' conductivity are read whether or not the flag is set.
                strpv.IsoOR = CBool(xnP.FindChild("Isolamento_OR|Isolante_Presente").Content)
                strpv.lisOR = CSng(LoadNum(xnP.FindChild("Isolamento_OR|ConduttivitaCalcolo").Content))
                strpv.dOR = CSng(LoadNum(xnP.FindChild("Isolamento_OR|Larghezza").Content))
                strpv.disOR = CSng(LoadNum(xnP.FindChild("Isolamento_OR|Spessore").Content))
                strpv.IsoVE = CBool(xnP.FindChild("Isolamento_VE|Isolante_Presente").Content)
                strpv.lisVE = CSng(LoadNum(xnP.FindChild("Isolamento_VE|ConduttivitaCalcolo").Content))
                strpv.dVE = CSng(LoadNum(xnP.FindChild("Isolamento_VE|Larghezza").Content))
                strpv.disVE = CSng(LoadNum(xnP.FindChild("Isolamento_VE|Spessore").Content))
                strpv.W = LoadNum(xnP.FindChild("Struttura_VE|Spessore").Content)

                ' PsiPt is read only when a bridge is present. Otherwise strpv.PsiPt keeps the
                ' value it arrived with, and that value still feeds terms such as perimetro *
                ' PsiPt in CalcoloPavimentiAerati.
                If XMLValueFromPath(xnP, "Ponte_Termico|Ponte_Termico_Presente") = "True" Then
                    strpv.PsiPt = CSng(LoadNum(xnP.FindChild("Ponte_Termico|Trasmittanza_Termica").Content))
                End If
                CalcoloPavimentiSuTerreno(lambda, strpv, rispv)
                '----------------------------------CALCOLO
            Case 2

                strpv.Area = CSng(LoadNum(xnP.FindChild("Area").Content))
                strpv.perimetro = CSng(LoadNum(xnP.FindChild("Perimetro").Content))
                strpv.ctOr = CSng(LoadNum(xnP.FindChild("Struttura_OR|Capacita_Termica").Content))
                strpv.rsi = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rsi").Content))
                strpv.rse = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rse").Content))
                ' Case 2 places the OR resistance in ResPAer rather than ResP, because
                ' CalcoloPavimentiAerati builds Uf from ResPAer.
                strpv.ResPAer = CSng(LoadNum(xnP.FindChild("Struttura_OR|Resistenza").Content))
                strpv.W = LoadNum(xnP.FindChild("Struttura_VE|Spessore").Content)
                strpv.ResW = CSng(LoadNum(xnP.FindChild("Struttura_VE|Resistenza").Content))
                strpv.h = CSng(LoadNum(xnP.FindChild("Struttura_VE|Altezza_Pareti").Content))
                strpv.e = CSng(LoadNum(xnP.FindChild("Struttura_VE|Area_Aperture").Content))
                strpv.rseVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Rse").Content))
                strpv.rsiVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Rsi").Content))
                strpv.fattV = CSng(LoadNum(xnP.FindChild("Struttura_VE|Coefficiente_Vento").Content))

                ' The Struttura_Terr resistances feed DT/DG in CalcoloPavimentiAerati, together
                ' with the VE thickness W.
                strpv.rsiTerr = CSng(LoadNum(xnP.FindChild("Struttura_Terr|Rsi").Content))
                strpv.rseTerr = CSng(LoadNum(xnP.FindChild("Struttura_Terr|Rse").Content))
                strpv.ResPTerr = CSng(LoadNum(xnP.FindChild("Struttura_Terr|Resistenza").Content))
                ' Profondita goes into zAer, and its comparison with 0.5 selects the Ug branch in
                ' CalcoloPavimentiAerati.
                strpv.zAer = CSng(LoadNum(xnP.FindChild("Struttura_Terr|Profondita").Content))

                If XMLValueFromPath(xnP, "Ponte_Termico|Ponte_Termico_Presente") = "True" Then
                    strpv.PsiPt = CSng(LoadNum(xnP.FindChild("Ponte_Termico|Trasmittanza_Termica").Content))
                End If
                CalcoloPavimentiAerati(lambda, vv, strpv, rispv)
                '----------------------------------CALCOLO
            Case 3
                strpv.Area = CSng(LoadNum(xnP.FindChild("Area").Content))
                strpv.perimetro = CSng(LoadNum(xnP.FindChild("Perimetro").Content))
                strpv.W = LoadNum(xnP.FindChild("Struttura_VE|Spessore").Content)
                strpv.rsi = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rsi").Content))
                strpv.rse = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rse").Content))
                strpv.ResP = CSng(LoadNum(xnP.FindChild("Struttura_OR|Resistenza").Content))
                strpv.ResW = CSng(LoadNum(xnP.FindChild("Struttura_VE|Resistenza").Content))
                strpv.rsiVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Rsi").Content))
                strpv.rseVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Rse").Content))
                ' Cases 3 and 4 read the depth into z, not zAer, and also take the VE perimeter.
                strpv.z = CSng(LoadNum(xnP.FindChild("Struttura_VE|Profondita").Content))
                strpv.perimetroVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Perimetro_VE").Content))
                If XMLValueFromPath(xnP, "Ponte_Termico|Ponte_Termico_Presente") = "True" Then
                    strpv.PsiPt = CSng(LoadNum(xnP.FindChild("Ponte_Termico|Trasmittanza_Termica").Content))
                End If
                strpv.ctOr = CSng(LoadNum(xnP.FindChild("Struttura_OR|Capacita_Termica").Content))
                strpv.ctVe = CSng(LoadNum(xnP.FindChild("Struttura_VE|Capacita_Termica").Content))
                CalcoloPavimentiInterrati(lambda, strpv, rispv)
                '-----------------------------------CALCOLO
            Case 4
                strpv.Area = CSng(LoadNum(xnP.FindChild("Area").Content))
                strpv.perimetro = CSng(LoadNum(xnP.FindChild("Perimetro").Content))
                strpv.W = LoadNum(xnP.FindChild("Struttura_VE|Spessore").Content)
                strpv.rsi = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rsi").Content))
                strpv.rse = CSng(LoadNum(xnP.FindChild("Struttura_OR|Rse").Content))
                strpv.ResP = CSng(LoadNum(xnP.FindChild("Struttura_OR|Resistenza").Content))
                strpv.rsiTerr = CSng(LoadNum(xnP.FindChild("Struttura_Terr|Rsi").Content))
                strpv.rseTerr = CSng(LoadNum(xnP.FindChild("Struttura_Terr|Rse").Content))
                strpv.ResPTerr = CSng(LoadNum(xnP.FindChild("Struttura_Terr|Resistenza").Content))
                strpv.ResW = CSng(LoadNum(xnP.FindChild("Struttura_VE|Resistenza").Content))
                strpv.rsiVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Rsi").Content))
                strpv.rseVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Rse").Content))
                strpv.z = CSng(LoadNum(xnP.FindChild("Struttura_VE|Profondita").Content))
                strpv.perimetroVE = CSng(LoadNum(xnP.FindChild("Struttura_VE|Perimetro_VE").Content))
                If XMLValueFromPath(xnP, "Ponte_Termico|Ponte_Termico_Presente") = "True" Then
                    strpv.PsiPt = CSng(LoadNum(xnP.FindChild("Ponte_Termico|Trasmittanza_Termica").Content))
                End If
                strpv.ctOr = CSng(LoadNum(xnP.FindChild("Struttura_OR|Capacita_Termica").Content))
                ' Case 4 reads Struttura_VE|Altezza, whereas case 2 reads Altezza_Pareti. It also
                ' takes Ricambi into n.
                strpv.h = CSng(LoadNum(xnP.FindChild("Struttura_VE|Altezza").Content))
                strpv.n = CSng(LoadNum(xnP.FindChild("Ricambi").Content))
                CalcoloPavimentiInterratiNonRisc(lambda, strpv, rispv)
        End Select

1:
        ' Every GoTo lands here, and so does normal completion. codice holds the last code read,
        ' which is empty if none was read, so the message names the section where processing
        ' stopped.
        If errore Then
            cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & s & " non è correttamente definito! Controllare il codice " & codice & ".")
        End If
        ' True signals an error to the caller.
        Return errore
    End Function

#Region "Ulteriori procedure locali di controllo sugli opachi"


    ''' <summary>
    ''' Reports whether orientation code giacitura is allowed for the given Scheda. espo matters
    ''' only for Scheda 1 and 2. Scheda values outside 1 to 7 keep esito True, so only the first
    ''' guard can reject them.
    ''' </summary>
    Public Function CongruenzaEspoGiacitura(espo As String, giacitura As Integer, Scheda As Integer) As Boolean
        '1=PARIMETRO VERTICALE, 2= PERMETRO ORIZZONTALE
        '3=PERIMETRO INTERNO, 4=SOFFITTO INTERNO, 5= PAVIMENTO INTERNO
        ''6=PARETI ESTERNE  7=COPERTURA   8=CONTROTERRA   9=PERIMETRO INTERRATO
        'PERIMETRALI 6
        'COPERTURA 7
        'CONTROTERRA 8
        'INTERRATI 9
        Dim esito As Boolean = True
        ' Codes 7 and 8 are rejected before the Select unless Scheda is 6 or 7. For example,
        ' Scheda 4 with giacitura 8 returns False here.
        If (Scheda <> 6 And Scheda <> 7) And (giacitura = 7 Or giacitura = 8) Then
            Return False
        End If
        Select Case Scheda

            ' First espo must agree with the code; then the code must also be at most 3. For
            ' example, "Orizzontale (copertura)" with 2 gives True, while any other espo with 2 or
            ' 3 gives False, and with 1 gives True.
            Case 1, 2    'Dati relativi all'involucro architettonico  SV  scheda VE
                Select Case espo
                    Case "Orizzontale (copertura)"
                        If giacitura = 2 Then
                            esito = True
                        Else
                            esito = False
                        End If
                    Case "Orizzontale (pavimento)"
                        If giacitura = 3 Then
                            esito = True
                        Else
                            esito = False
                        End If
                    Case Else
                        If giacitura = 2 Or giacitura = 3 Then
                            esito = False
                        Else
                            esito = True
                        End If
                End Select
                If esito Then
                    If giacitura <= 3 Then
                        esito = True
                    Else
                        esito = False
                    End If

                End If
            Case 3, 5    'Dati relativi ai divisori con ambienti non climatizzati  scheda pavimentazione
                ' Accepts only codes 4, 5 and 6.
                If giacitura < 4 Or giacitura > 6 Then '7 soffitto
                    esito = False
                Else
                    esito = True
                End If
            Case 4  'Dati relativi ai divisori con il terreno
                If giacitura <= 3 Then 'inseriti pareti terreno
                    esito = True
                Else
                    esito = False
                End If
            Case 6
                ' Code 7 passes the first guard when Scheda is 6 but is rejected here. Likewise
                ' code 8 with Scheda 7 is rejected in case 7.
                If giacitura = 2 Or giacitura = 3 Or giacitura = 8 Or giacitura = 5 Or giacitura = 6 Then
                    esito = True
                Else
                    esito = False
                End If
            Case 7
                If giacitura = 1 Or giacitura = 4 Or giacitura = 7 Then

                    esito = True
                Else
                    esito = False
                End If
        End Select
        Return esito
    End Function

    ''' <summary>
    ''' Looks up the structure only under the Opachi child, whereas the other loaders search the
    ''' whole project document. Returns True on success. On failure it reports a message and returns
    ''' False, leaving the ByRef outputs unchanged.
    ''' </summary>
    Public Function CaricaOpacoORXPavimento(codStru As String, ByRef rsi As Single, ByRef rse As Single, ByRef ResPav As Single, ByRef cta As Single) As Boolean
        Dim xnStru As Chilkat.Xml
        Dim Stru As Chilkat.Xml
        Dim str As String
        CaricaOpacoORXPavimento = True
        xnStru = xmlStrutturePRJ.FindChild("Opachi")
        Dim tra As Single
        Stru = xmlStrutturePRJ.SearchForAttribute(xnStru, "Struttura", "id", codStru)
        If Stru IsNot Nothing Then
            Dim out As Chilkat.Xml
            out = Stru.FindChild("Dati_Componente|Output")
            str = Stru.FindChild("Tipo_Di_Componente|Descrizione").Content
            ' Because of Option Compare Text, the type check ignores case.
            If str = "Opaco" Then
                rsi = CSng(LoadNum(out.FindChild("Rsi").Content))
                rse = CSng(LoadNum(out.FindChild("Rse").Content))
                ResPav = CSng(LoadNum(out.FindChild("Resistenza_Materiali").Content))
                ' A zero material resistance is derived from the transmittance as R = 1/U - rsi -
                ' rse, rounded to 3 decimals. For example, U = 0.5, rsi = 0.17 and rse = 0.04 give
                ' 2 - 0.21 = 1.79.
                If ResPav = 0 Then
                    tra = CSng(LoadNum(out.FindChild("Trasmittanza_Termica").Content))
                    ' A Single used as a condition is True when nonzero. A zero transmittance
                    ' therefore leaves the resistance at 0 instead of dividing by zero.
                    If tra Then
                        ResPav = CSng(Math.Round(1 / tra - rsi - rse, 3))
                    End If
                End If
                ' The heat capacity is taken from the Internal value of
                ' Capacita_Termica_Specifica.
                cta = CSng(LoadNum(out.FindChild("Capacita_Termica_Specifica|Internal").Content))
            Else
                cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & codStru & " non è un opaco!")
                CaricaOpacoORXPavimento = False
            End If

        Else
            cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & codStru & " non esiste!")
            CaricaOpacoORXPavimento = False
        End If

    End Function

    ''' <summary>
    ''' Same lookup and resistance derivation as the OR loader, but it searches the whole project
    ''' document and returns no heat capacity.
    ''' </summary>
    Public Function CaricaOpacoInterrXPavimento(codStru As String, ByRef rsi As Single, ByRef rse As Single, ByRef ResPav As Single) As Boolean
        Dim Stru As Chilkat.Xml
        Dim str As String
        Dim tra As Single
        CaricaOpacoInterrXPavimento = True
        Stru = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", codStru)
        If Stru IsNot Nothing Then
            Dim out As Chilkat.Xml
            out = Stru.FindChild("Dati_Componente|Output")
            str = Stru.FindChild("Tipo_Di_Componente|Descrizione").Content
            If str = "Opaco" Then
                rsi = CSng(LoadNum(out.FindChild("Rsi").Content))
                rse = CSng(LoadNum(out.FindChild("Rse").Content))
                ResPav = CSng(LoadNum(out.FindChild("Resistenza_Materiali").Content))
                If ResPav = 0 Then
                    tra = CSng(LoadNum(out.FindChild("Trasmittanza_Termica").Content))
                    If tra Then
                        ResPav = CSng(Math.Round(1 / tra - rsi - rse, 3))
                    End If
                End If
            Else
                cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & codStru & " non è un opaco!")
                CaricaOpacoInterrXPavimento = False
            End If

        Else
            cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & codStru & " non esiste!")
            CaricaOpacoInterrXPavimento = False
        End If
    End Function


    ''' <summary>
    ''' Also returns the thickness as a Double. If nothing matches and the code is empty, it returns
    ''' True silently and leaves every output unchanged.
    ''' </summary>
    Public Function CaricaOpacoVEXPavimento(codStru As String, ByRef rsi As Single, ByRef rse As Single, ByRef ResParete As Single, ByRef cta As Single, ByRef spessore As Double) As Boolean
        Dim Stru As Chilkat.Xml
        Dim str As String
        Dim tra As Single
        CaricaOpacoVEXPavimento = True
        Stru = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", codStru)
        If Stru IsNot Nothing Then
            Dim out As Chilkat.Xml
            out = Stru.FindChild("Dati_Componente|Output")
            str = Stru.FindChild("Tipo_Di_Componente|Descrizione").Content
            If str = "Opaco" Then
                rsi = CSng(LoadNum(out.FindChild("Rsi").Content))
                rse = CSng(LoadNum(out.FindChild("Rse").Content))
                ResParete = CSng(LoadNum(out.FindChild("Resistenza_Materiali").Content))
                If ResParete = 0 Then
                    tra = CSng(LoadNum(out.FindChild("Trasmittanza_Termica").Content))
                    If tra Then
                        ResParete = CSng(Math.Round(1 / tra - rsi - rse, 3))
                    End If
                End If
                ' Thickness is not rounded here; the caller rounds it to 5 decimals when storing
                ' it.
                spessore = LoadNum(out.FindChild("Spessore").Content)
                cta = CSng(LoadNum(out.FindChild("Capacita_Termica_Specifica|Internal").Content))

            Else
                cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & codStru & " non è un opaco!")
                CaricaOpacoVEXPavimento = False
            End If
        ElseIf codStru <> "" Then
            cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & codStru & " non esiste!")
            CaricaOpacoVEXPavimento = False

        End If
    End Function


    ''' <summary>
    ''' The transmittance is read from Dati_Componente directly, not from the Output node used by
    ''' the opaque loaders. A structure of the wrong type returns False without a message.
    ''' </summary>
    Public Function CaricaPTXPavimento(codStru As String, ByRef U As Single, codicePav As String) As Boolean
        Dim Stru As Chilkat.Xml
        Dim str As String
        CaricaPTXPavimento = True
        Stru = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", codStru)
        If Stru IsNot Nothing Then
            str = Stru.FindChild("Tipo_Di_Componente|Descrizione").Content
            If str = "Ponte termico" Then
                U = CSng(LoadNum(Stru.FindChild("Dati_Componente|Trasmittanza_Termica").Content))
            Else
                CaricaPTXPavimento = False
            End If
        Else
            cNuovoMessaggio(MsgSeverity.Errors, "Il componente " & codStru & " non esiste!")
            CaricaPTXPavimento = False
        End If
    End Function


    ''' <summary>
    ''' s is the material code and codiceComp is used only in messages. The main library is searched
    ''' first and the user library second, so a main entry shadows a user entry with the same id.
    ''' Outcomes: True with the conductivity rounded to 3 decimals for an insulating material; False
    ''' with 0 for a non-insulating one; False with conduttivita unchanged when the code is empty or
    ''' not found.
    ''' </summary>
    Public Function ControllaCodiceIsolante(ByRef conduttivita As Single, codiceComp As String, ByRef s As String, Optional ByVal MSG As Boolean = True) As Boolean
        Dim xnMateriale As Chilkat.Xml
        ' An empty code returns the default False with no message.
        If s = "" Then
            Exit Function
        End If
        xnMateriale = xmlMateriali.SearchForAttribute(xmlMateriali, "Materiali", "id", s)
        If xnMateriale IsNot Nothing Then
            If CBool(xnMateriale.GetChildContent("Isolante")) Then
                conduttivita = CSng(Math.Round(LoadNum(xnMateriale.GetChildContent("ConduttivitaCalcolo")), 3))
                Return True
            Else
                If MSG Then
                    cNuovoMessaggio(MsgSeverity.Errors, "Il materiale " & s & " usato nel componente " & codiceComp & " non è un isolante!")
                End If
                conduttivita = 0
                Return False
            End If
        End If

        ' This lookup is reached only when the main library has no entry with this id.
        xnMateriale = xmlMaterialiUtente.SearchForAttribute(xmlMaterialiUtente, "Materiali", "id", s)
        ' A code found in neither library falls through to End Function, returning False.
        If xnMateriale Is Nothing Then
            If MSG Then
                cNuovoMessaggio(MsgSeverity.Errors, "Il materiale " & s & " usato nel componente " & codiceComp & " non esiste! Inserire un codice materiale valido!")
            End If
        Else
            If CBool(xnMateriale.GetChildContent("Isolante")) Then
                conduttivita = CSng(Math.Round(LoadNum(xnMateriale.GetChildContent("ConduttivitaCalcolo")), 3))
                Return True
            Else
                If MSG Then
                    cNuovoMessaggio(MsgSeverity.Errors, "Il materiale " & s & " usato nel componente " & codiceComp & " non è un isolante!")
                End If
                conduttivita = 0
                Return False
            End If

        End If

    End Function

#End Region

    ''' <summary>
    ''' Clears every result field, so values from a previous component cannot survive in fields a
    ''' calculation does not set. For example, CalcoloPavimentiAerati never writes DeltaPSI or Uw.
    ''' </summary>
    Public Sub AzzeraRispv(ByRef rispv As mfunctionCalc.RisultatiPAV)
        rispv.B1 = 0
        rispv.CT = 0
        rispv.DeltaPSI = 0
        rispv.DG = 0
        rispv.DT = 0
        rispv.dW = 0
        rispv.Hg = 0
        rispv.sd = 0
        rispv.U = 0
        rispv.Ubf = 0
        rispv.Ubw = 0
        rispv.Uf = 0
        rispv.Ug = 0
        rispv.Uw = 0
        rispv.Ux = 0
    End Sub

    ''' <summary>
    ''' Fills rispv and also returns Hg. lambda, vv and strpv are ByRef, but this routine never
    ''' writes to them.
    ''' </summary>
    Public Function CalcoloPavimentiAerati(ByRef lambda As Single, ByRef vv As Single, ByRef strpv As StrutturaPavInput, ByRef rispv As mfunctionCalc.RisultatiPAV) As Single
        ' B1 = Area / (half the perimeter). For example, Area 100 and perimetro 40 give 100 / 20 =
        ' 5.
        rispv.B1 = CSng(strpv.Area / (0.5 * strpv.perimetro))
        rispv.CT = strpv.ctOr * strpv.Area
        ' Uf is left at 0 when the resistances sum to zero, and a zero Uf later prevents U from
        ' being computed.
        If strpv.rsi + strpv.ResPAer + strpv.rse <> 0 Then
            rispv.Uf = 1 / (strpv.rsi + strpv.ResPAer + strpv.rse)
        End If
        rispv.Ug = 0
        ' Depth above 0.5 uses the floor-plus-wall form from CalcoloUbF and CalcoloUbW. Shallower
        ' depth uses the single logarithmic formula.
        If strpv.zAer > 0.5 Then
            ' Example: W = 0.3, lambda = 2 and resistances summing to 0.35 give DT = 0.3 + 0.7 =
            ' 1.0.
            rispv.DT = CSng(strpv.W + lambda * (strpv.rsiTerr + strpv.ResPTerr + strpv.rseTerr))
            rispv.DG = rispv.DT
            rispv.Ubf = CalcoloUbF(rispv.DT, strpv.zAer, rispv.B1, lambda)
            ' Only rsiVE and ResW are summed here; the outer-surface term is written as 0.
            rispv.dW = lambda * (strpv.rsiVE + strpv.ResW + 0)
            rispv.Ubw = CSng(CalcoloUbW(lambda, strpv.zAer, rispv.DT, rispv.dW))
            If strpv.Area <> 0 Then
                ' The wall part is weighted by zAer * perimetro / Area. For example, zAer = 1,
                ' perimetro = 40 and Area = 100 add 0.4 * Ubw.
                rispv.Ug = rispv.Ubf + strpv.zAer * strpv.perimetro * rispv.Ubw / strpv.Area
            End If
        Else
            rispv.DG = CSng(strpv.W + lambda * (strpv.rsiTerr + strpv.ResPTerr + strpv.rseTerr))
            If rispv.DG > 0 Then
                ' Example: lambda = 2, B1 = 5 and DG = 1 give 4 / 16.708 * ln(16.708), which is
                ' about 0.239 * 2.816 ≈ 0.674.
                rispv.Ug = CSng(2 * lambda / (pi * rispv.B1 + rispv.DG) * Math.Log(pi * rispv.B1 / rispv.DG + 1))
            End If
        End If
        rispv.Ux = 0
        Dim Uparete As Single
        If rispv.B1 > 0 Then
            ' Uparete stays 0 when the wall resistances sum to zero, which removes the first term
            ' of Ux.
            If Not (strpv.rsiVE + strpv.ResW + strpv.rseVE = 0) Then
                Uparete = 1 / (strpv.rsiVE + strpv.ResW + strpv.rseVE)
            End If
            ' Example: h = 0.5, Uparete = 2, B1 = 5, e = 0.01, vv = 4 and fattV = 0.05 give 0.4 +
            ' 1450 * 0.002 / 5 = 0.4 + 0.58 = 0.98.
            rispv.Ux = 2 * strpv.h * Uparete / rispv.B1 + 1450 * (strpv.e * vv * strpv.fattV) / rispv.B1
        End If
        ' U combines Uf in series with Ug + Ux. For example, Uf = 0.5 and Ug + Ux = 1.654 give 1 /
        ' (2 + 0.605) ≈ 0.384. If either part is zero, U stays 0.
        If Not (rispv.Ug + rispv.Ux = 0) And Not (rispv.Uf = 0) Then
            rispv.U = 1 / rispv.Uf + 1 / (rispv.Ug + rispv.Ux)
            If rispv.U <> 0 Then
                rispv.U = 1 / rispv.U
            End If
        End If
        rispv.sd = strpv.Area
        ' U is rounded to 3 decimals before use. For example, 0.384 * 100 + 40 * 0.1 = 42.4.
        rispv.Hg = CSng(Math.Round(rispv.U, 3) * strpv.Area + strpv.perimetro * strpv.PsiPt)
        CalcoloPavimentiAerati = rispv.Hg
    End Function

    ''' <summary>
    ''' Chooses between two formulas by comparing DT + z/2 with B1; the ByRef arguments are only
    ''' read. Narrow case: DT = 1, z = 1 and B1 = 5 give 1.5 &lt; 5, so 4 / 17.208 * ln(11.472) ≈
    ''' 0.567 with lambda = 2.
    ''' </summary>
    Public Function CalcoloUbF(ByRef DT As Single, ByRef z As Single, ByRef B1 As Single, ByRef lambda As Single) As Single
        Dim Ubf As Single = 0
        If DT + z / 2 < B1 Then
            If B1 > 0 AndAlso DT + z > 0 Then
                Ubf = CSng(2 * lambda / (pi * B1 + DT + z / 2) * Math.Log(pi * B1 / (DT + z / 2) + 1))
            End If
        Else
            ' Wide case: DT = 4, z = 2 and B1 = 4 give 5 ≥ 4, so 2 / (1.828 + 5) ≈ 0.293 with
            ' lambda = 2. A non-positive denominator leaves Ubf at 0.
            Dim denominatore As Single = CSng(0.457 * B1 + DT + z / 2)
            If denominatore > 0 Then
                Ubf = lambda / denominatore
            End If
        End If
        Return Ubf
    End Function


End Module
