Option Compare Text

Partial Module mTrasmissione

    ''' <summary>
    ''' There is no As clause, so the rounded Double is returned as Object.
    ''' </summary>
    Public Function CalcoloAsolEst(ByVal xmlElem As Chilkat.Xml, ByVal Fsob As Single)
        'suppongo struttura opaco o trasparente

        Dim asolest As Double
        Dim RadSolare(11) As Single
        Dim IradEstrif As Single
        Dim Area As Single
        Dim ggl_sh As Single
        Dim Ff As Single
        Dim ind_rad As String
        Dim xmlGglsh As Chilkat.Xml

        ind_rad = XMLValueFromPath(xmlElem, "Esposizione|Acronimo")

        IradEstrif = 0

        ' Under Option Compare Text, acronyms match regardless of case, so "se" selects the SE
        ' row.
        Select Case ind_rad

            Case "E", "O"

                fCopyArray(DClimatici.Heo, RadSolare)

            Case "N"

                fCopyArray(DClimatici.Hn, RadSolare)

            Case "NE", "NO"

                fCopyArray(DClimatici.Hnone, RadSolare)

            Case "OR(C)"

                fCopyArray(DClimatici.Hor, RadSolare)

            Case "S"

                fCopyArray(DClimatici.Hs, RadSolare)

            Case "SE", "SO"

                fCopyArray(DClimatici.Hsose, RadSolare)

            Case Else
                IradEstrif = 1

        End Select

        ' Only the month at index 6 is used. An unknown exposure keeps 1, so the result is 1 /
        ' 15.5833, about 0.064.
        If IradEstrif = 0 Then IradEstrif = RadSolare(6)

        'irradiazione media giornaliera

        IradEstrif = IradEstrif / 15.5833


        'Ff

        Area = LoadNum(XMLValueFromPath(xmlElem, "Valore|Raffrescamento"))

        ' The comparison with "True" is case-insensitive under Option Compare Text.
        If XMLValueFromPath(xmlElem, "Schermatura_Mobile|Stato") = "True" Then

            xmlGglsh = XMLPointerToPath(xmlElem, "Schermatura_Mobile|Gglsh")

            If xmlGglsh Is Nothing Then

                ggl_sh = LoadNum(XMLValueFromPath(xmlElem, "Trasmittanza_Energia_Solare|Ggl"))

            Else

                ' The shaded value is taken for the same month index 6 as the irradiance.
                ggl_sh = LoadNum(xmlGglsh.GetAttrValue(gMonthDesc(6)))

            End If

        Else

            ggl_sh = LoadNum(XMLValueFromPath(xmlElem, "Trasmittanza_Energia_Solare|Ggl"))

        End If

        Ff = LoadNum(XMLValueFromPath(xmlElem, "Ff"))

        ' With Fsob 1, ggl_sh 0.6, Ff 0.2, Area 0.5 and IradEstrif 10, the result is 2.4.
        asolest = Math.Round((Fsob * ggl_sh * (1 - Ff) * Area * IradEstrif), 4)


        CalcoloAsolEst = asolest

    End Function

    Public Function wApportiSolariOpachiSerra(ByVal xmlIn As Chilkat.Xml, _
                                         ByVal FIsolH() As Double, _
                                         ByVal FIsolC() As Double, _
                                         ByVal xmlT As Chilkat.Xml, _
                                         ByVal xmldc As Chilkat.Xml, _
                                         ByVal guidz As String, _
                                         ByVal infodebug As Boolean) As Boolean

        '-------------------------------------------------------------------------------------------------
        'funzione che calcola gli apporti solari dovuti ai componenti opachi 
        'in edifici con serra solare
        'IN : xmlin struttura complessiva
        '       xmlt struttura antevano del componente
        '       xmldc ponte direttamente componenti confinanti
        '       guidz id della zona 
        '       infodebug informazioni di debug (true si-false no)
        'OUT : FIsolH, FIsolC apporti solari mensili
        'RESTITUISCE : 
        '       True se il calcolo è andato a buon fine
        '       False se nn ha potuto calcolare gli apporti
        '-------------------------------------------------------------------------------------------------
        Dim Ok As Boolean, tipocomp As String

        Dim iSezione As Integer, i As Integer


        Dim xmlElemento As Chilkat.Xml
        Dim w(11) As Double
        Dim phisol_OP_H(11) As Double
        Dim phisol_OP_C(11) As Double
        Dim phisol_TR_H(11) As Double
        Dim phisol_TR_C(11) As Double
        Dim sezioniElementi() As String

        Ok = False
        ReDim sezioniElementi(4)
        sezioniElementi(0) = "Esterno"
        sezioniElementi(1) = "Terreno"

        'Cicla sugli ambienti 

        'ELEMENTI
        For iSezione = 0 To 1

            ' Imposta il puntatore al primo Elemento del tipo assegnato
            xmlElemento = XMLPointerToPath(xmlIn, "Elementi|" & sezioniElementi(iSezione) & "|Elemento")

            Do While Not xmlElemento Is Nothing

                If (xmlElemento.NumChildren > 0) Then

                    If XMLValueFromPath(xmlElemento, "Riscaldamento") = "True" Or _
                        XMLValueFromPath(xmlElemento, "Raffrescamento") = "True" Then
                        ' Only elements whose bordering-space code is 1 or 2 contribute.
                        If (LoadNum(XMLValueFromPath(xmlElemento, "Ambiente_confinante|Codice")) = INDEX_AC_ESTERNO Or _
                            LoadNum(XMLValueFromPath(xmlElemento, "Ambiente_confinante|Codice")) = INDEX_AC_TERRENO) Then

                            tipocomp = XMLValueFromPath(xmlElemento, "Tipo_Di_Componente|Acronimo")

                            ' Only OP and PV components are summed here. Other types are skipped
                            ' without error.
                            If tipocomp = "OP" Or tipocomp = "PV" Then

                                '*************************
                                'calcolo dell'apporto dei componenti opachi
                                '*************************
                                If Not wApportiSolariElemento(xmlElemento, _
                                                             phisol_OP_H, _
                                                             phisol_OP_C, _
                                                             phisol_TR_H, _
                                                             phisol_TR_C, _
                                                             infodebug, _
                                                             False, _
                                                             False, _
                                                             guidz, _
                                                             w, _
                                                             w) Then

                                    ' This returns False, but FIsolH and FIsolC keep what earlier
                                    ' elements already added.
                                    Exit Function

                                End If

                                'apporti gratuiti dell'ambiente serra

                                i = 0
                                ' Values are added to what FIsolH and FIsolC already hold, so the
                                ' caller must zero them and size them for at least 12 months. The
                                ' phi arrays are not cleared here between elements.
                                Do While i <= 11
                                    FIsolH(i) = FIsolH(i) + phisol_OP_H(i) + phisol_TR_H(i)

                                    FIsolC(i) = FIsolC(i) + phisol_OP_C(i) + phisol_TR_C(i)

                                    i = i + 1

                                Loop

                            End If

                        End If


                    End If

                End If

                xmlElemento = xmlElemento.NextSibling()

            Loop

        Next


        Ok = True

        wApportiSolariOpachiSerra = Ok


    End Function

    Private Sub extraFlussoRadiazioneVoltaCelesteElemento(ByVal xmlElemento As Chilkat.Xml, _
                                                         ByRef phiXtraH() As Double, _
                                                         ByRef phiXtraC() As Double)


        'calcolo del flusso addizionale per extraflusso radiazione con volta celeste

        'input 
        '-------
        '           xmlElemento 
        'returns
        '-------
        '           apporto associato al componente x mese j

        Dim npt As Integer
        Dim Accort As Double
        Dim x(4) As Single
        Dim y(4) As Single
        Dim ObstrAngle As Single
        Dim Ostr As Chilkat.Xml
        Dim dx, dy As Single
        Dim AreaH As Double
        Dim AreaC As Double
        Dim KObs As Double
        Dim KAgg As Double

        Dim emissivita As Double
        Dim U As Double
        Dim Rse As Double
        Dim KOmbre As Double

        Dim AggAngle As Single
        Dim Agg As Chilkat.Xml

        Dim a As Double
        Dim ca As Double
        Dim cr As Double


        ' A factor of 1 means no reduction when there is no obstruction or overhang.
        KObs = 1.0
        Accort = 1.0
        KAgg = 1.0
        AreaH = 0
        AreaC = 0


        If xmlElemento.GetChildContent("Riscaldamento") = "True" Then
            AreaH = LoadNum(XMLValueFromPath(xmlElemento, "Valore|Riscaldamento"))
        End If

        If xmlElemento.GetChildContent("Raffrescamento") = "True" Then
            AreaC = LoadNum(XMLValueFromPath(xmlElemento, "Valore|Raffrescamento"))
        End If


        Rse = LoadNum(xmlElemento.GetChildContent("Rse"))
        U = LoadNum(XMLValueFromPath(xmlElemento, "Trasmittanza_Termica"))

        'ostruzione
        Ostr = XMLPointerToPath(xmlElemento, "Ostruzioni")

        dx = LoadNum(XMLValueFromPath(Ostr, "Distanza"))
        dy = LoadNum(XMLValueFromPath(Ostr, "Altezza"))

        ' The angle is computed from the geometry only when both distance and height are nonzero.
        ' Otherwise the stored angle is used, and 0 leaves the factor at 1.
        If dx <> 0 And dy <> 0 Then

            ObstrAngle = CalcolaAngolo(dx, dy)

        Else

            ObstrAngle = LoadNum(XMLValueFromPath(Ostr, "Angolo"))

        End If

        If ObstrAngle > 0 Then

            'angolo di incidenza
            For npt = 1 To 5
                x(npt - 1) = CSng(Choose(npt, 0, 10, 20, 30, 40))
                y(npt - 1) = CSng(Choose(npt, 1, 0.83, 0.67, 0.52, 0.38))
            Next

            KObs = Math.Round(InterpLineare(x, y, 4, ObstrAngle), 3)

        End If


        'aggetti

        AggAngle = 0

        Agg = XMLPointerToPath(xmlElemento, "Aggetti")

        dx = LoadNum(XMLValueFromPath(Agg, "Orizzontale_Distanza"))
        dy = LoadNum(XMLValueFromPath(Agg, "Orizzontale_Profondita"))

        If dx <> 0 And dy <> 0 Then

            AggAngle = CalcolaAngolo(dx, dy)

        Else

            AggAngle = LoadNum(XMLValueFromPath(Agg, "Orizzontale_Angolo"))

        End If


        If AggAngle > 0 Then

            'angolo parasole orizzontale
            For npt = 1 To 4
                x(npt - 1) = CSng(Choose(npt, 0, 30, 45, 60))
                y(npt - 1) = CSng(Choose(npt, 1, 0.8, 0.72, 0.65))
            Next

            ' The third argument is the last index used, 3 here against 4 in the obstruction
            ' table. So x(4) and y(4), left over from the obstruction table, are not read.
            Accort = Math.Round(InterpLineare(x, y, 3, AggAngle), 3)

        End If

        AggAngle = 0

        dx = LoadNum(XMLValueFromPath(Agg, "Verticale_Distanza"))
        dy = LoadNum(XMLValueFromPath(Agg, "Verticale_Profondita"))

        If dx <> 0 And dy <> 0 Then

            AggAngle = CalcolaAngolo(dx, dy)

        Else

            AggAngle = LoadNum(XMLValueFromPath(Agg, "Verticale_Angolo"))

        End If

        If AggAngle > 0 Then

            'angolo parasole verticale
            For npt = 1 To 4
                x(npt - 1) = CSng(Choose(npt, 0, 30, 45, 60))
                y(npt - 1) = CSng(Choose(npt, 1, 0.89, 0.85, 0.8))
            Next
            KAgg = Math.Round(InterpLineare(x, y, 3, AggAngle), 3)

        End If

        ' The smaller of the two overhang factors is used, not their product. With KObs 0.83,
        ' Accort 0.8 and KAgg 0.89, KOmbre becomes 0.664 before the Fr factor.
        KOmbre = KObs * fMin(Accort, KAgg)
        'fattore efficacia frangisole
        KOmbre = KOmbre * LoadNum(xmlElemento.GetChildContent("Fr"))

        ' TR elements use their own external emissivity. All other elements use 0.9.
        If XMLValueFromPath(xmlElemento, "Tipo_Di_Componente|Acronimo") = "TR" Then
            'vetro
            emissivita = LoadNum(XMLValueFromPath(xmlElemento, "Emissivita_Superficie_Esterna"))

        Else
            'nn vetro
            emissivita = 0.9
        End If

        For npt = 0 To 11

            ' Math.Exp(1) ^ (-x) is e^-x. With Pve 1000, a = 18 - 51.6 * 0.368, which is about
            ' -0.98.
            a = 18 - 51.6 * Math.Exp(1) ^ (-1 * DClimatici.Pve(npt) / 1000)
            ca = DClimaticiH.Tmae(npt) - a
            ' Since ca is Tmae - a, the product cr * ca cancels the divisor and equals emissivita *
            ' 5.67e-8 * ((Tmae+273)^4 - (a+273)^4). With Tmae 10, a -1 and emissivita 0.9 that is about
            ' 48. When Tmae equals a, the division is 0/0 and gives NaN.
            cr = (emissivita * 0.0000000567) * ((((DClimaticiH.Tmae(npt) + 273) ^ 4) - _
                                                          ((a + 273) ^ 4)) / (DClimaticiH.Tmae(npt) - a))

            ' A month's entry is written only when its area is positive. Otherwise the
            ' caller's value in phiXtraH or phiXtraC is left as it was.
            If AreaH > 0 Then
                phiXtraH(npt) = Math.Round(KOmbre * Rse * U * AreaH * cr * ca, 5)
            End If

            If AreaC > 0 Then
                phiXtraC(npt) = Math.Round(KOmbre * Rse * U * AreaC * cr * ca, 5)
            End If


        Next

    End Sub

End Module
