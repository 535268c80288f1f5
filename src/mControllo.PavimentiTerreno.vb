' Computes ground heat-loss results for a floor on ground and for basement floors under heated and
' unheated space, and checks a building XML tree for missing general data. Each floor routine
' fills fields of the RisultatiPAV passed by reference. It derives the characteristic dimension B1
' and the equivalent thickness DT first, because the later wall and floor transmittances are built
' on them. It returns the coefficient Hg, which is also stored in the result. The tree check stops
' at the first zone or room that has no general data.
Imports Chilkat

Partial Module mControllo


#Region "Funzioni di carattere generale"

    ''' <summary>
    ''' Worked example: lambda=2, z=1, DT=3, dW=0.5 gives dW1=0.5, then 2*2/(π*1)=1.273, times
    ''' (1+0.5/2/1.5)=1.167, times ln(1/0.5+1)=1.099, about 1.632.
    ''' </summary>
    Function CalcoloUbW(ByRef lambda As Single, ByRef z As Single, ByRef DT As Single, ByRef dW As Single)

        Dim Ubw As Single
        Dim dW1 As Single

        ' dW1 is the smaller of dW and DT. Only the middle factor uses it, while the logarithm
        ' uses the uncapped dW.
        If dW < DT Then
            dW1 = dW
        Else
            dW1 = DT
        End If

        ' Stays 0 unless both the depth z and dW are positive, which also keeps the divisions and
        ' the logarithm defined.
        Ubw = 0
        'Trasmittanza coefficiente di trasmissione ideale del piano verticale 
        If (z > 0 And dW > 0) Then
            Ubw = 2 * lambda / (Math.PI * z) * (1 + dW1 / 2 / (dW1 + z)) * Math.Log(z / dW + 1)
        End If

        Return Ubw

    End Function


#End Region
#Region "Pavimenti su terreno"

    Function CalcoloPavimentiSuTerreno(ByRef lambda As Single, ByRef strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV) As Single

        Dim psi As Single


        rispv.CT = strpv.ctOr * strpv.Area
        ' With Area 100 and perimeter 40, B1 = 100/(0.5*40) = 5.
        rispv.B1 = strpv.Area / (0.5 * strpv.perimetro)
        rispv.DT = strpv.W + lambda * (strpv.rsi + strpv.ResP + strpv.rse)


        ' A thin floor (DT < B1) takes the logarithmic form, which is skipped when DT is not
        ' positive, leaving psi at 0. A thick floor takes the linear form.
        If rispv.DT < rispv.B1 Then
            'Trasmittanza coefficiente di trasmissione del pavimento su terreno 
            If rispv.DT > 0 Then
                psi = 2 * lambda / (Math.PI * rispv.B1 + rispv.DT) * Math.Log(Math.PI * rispv.B1 / rispv.DT + 1.0)
            End If
        Else
            'Trasmittanza coefficiente di trasmissione del pavimento su terreno
            psi = lambda / (0.457 * rispv.B1 + rispv.DT)
        End If


        'CALCOLO DEI PONTI TERMICI 
        Dim psit, psitv, Lid As Single

        ' Lid is the extra resistance of the edge insulation strip compared with soil of the same
        ' thickness, so better insulation makes psit more negative.
        psit = 0
        If strpv.IsoOR Then
            Lid = 0
            If strpv.lisOR > 0 And lambda > 0 Then
                Lid = strpv.disOR / strpv.lisOR - strpv.disOR / lambda
            End If

            If rispv.DT > 0 Then
                psit = -(lambda / Math.PI) * (Math.Log(strpv.dOR / rispv.DT + 1) - Math.Log(strpv.dOR / (rispv.DT + Lid * lambda) + 1))
            End If
            ' DeltaPSI is written only when there is edge insulation, so without IsoOR or IsoVE it
            ' keeps whatever value the result had on entry.
            rispv.DeltaPSI = psit
        End If

        psitv = 0
        If strpv.IsoVE Then
            Lid = 0
            If strpv.lisVE > 0 And lambda > 0 Then
                Lid = strpv.disVE / strpv.lisVE - strpv.disVE / lambda
            End If
            If rispv.DT > 0 Then
                psitv = -(lambda / Math.PI) * (Math.Log(2 * strpv.dVE / rispv.DT + 1) - Math.Log(2 * strpv.dVE / (rispv.DT + Lid * lambda) + 1))
            End If
            ' When both horizontal and vertical edge insulation exist, the smaller (more negative)
            ' correction is kept.
            If strpv.IsoOR Then
                If psit < psitv Then
                    rispv.DeltaPSI = psit
                Else
                    rispv.DeltaPSI = psitv
                End If
            Else
                rispv.DeltaPSI = psitv
            End If
        End If


        rispv.sd = strpv.Area
        rispv.U = psi + 2 * rispv.DeltaPSI / rispv.B1
        ' The rounded U to three decimals is used here, plus the linear bridge term perimeter
        ' times PsiPt.
        rispv.Hg = strpv.Area * Math.Round(rispv.U, 3) + strpv.perimetro * strpv.PsiPt

        Return rispv.Hg

    End Function

#End Region
#Region "PAVIMENTI INTERRATI"
    'VECCHIA COSTRUZIONE: riscaldato
    Function CalcoloPavimentiInterrati(ByRef lambda As Single, ByRef strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV) As Single

        ' With a zero perimeter B1 keeps its incoming value.
        If strpv.perimetro <> 0 Then
            rispv.B1 = strpv.Area / (0.5 * strpv.perimetro)
        End If

        rispv.DT = strpv.W + lambda * (strpv.rsi + strpv.ResP + strpv.rse)

        If (strpv.rsiVE + strpv.ResW + strpv.rseVE) <> 0 Then
            rispv.Uw = 1 / (strpv.rsiVE + strpv.ResW + strpv.rseVE)
        End If


        rispv.dW = lambda * (strpv.rsiVE + strpv.ResW + strpv.rseVE)
        'Trasmittanza parete verticale interrata 
        rispv.Ubw = CalcoloUbW(lambda, strpv.z, rispv.DT, rispv.dW)

        'Trasmittanza del pavimento interrato con parete riscaldata a monte
        rispv.Uf = CalcoloUbF(rispv.DT, strpv.z, rispv.B1, lambda)

        If (strpv.Area + strpv.z * strpv.perimetroVE) <> 0 Then
            ' U is the area-weighted mean of floor Uf and buried wall Ubw over floor area plus
            ' wall area z*perimetroVE.
            rispv.U = ((strpv.Area * rispv.Uf) + (strpv.z * strpv.perimetroVE * rispv.Ubw)) / (strpv.Area + (strpv.z * strpv.perimetroVE))
        End If


        ' Hg sums floor and wall terms using separately rounded Uf and Ubw, not the averaged U.
        rispv.Hg = strpv.Area * Math.Round(rispv.Uf, 3) + strpv.z * strpv.perimetroVE * Math.Round(rispv.Ubw, 3) + strpv.perimetro * strpv.PsiPt
        rispv.CT = strpv.ctOr * strpv.Area + strpv.ctVe * (strpv.z * strpv.perimetroVE)
        rispv.sd = strpv.Area + strpv.z * strpv.perimetroVE

        Return rispv.Hg

    End Function

    'NUOVA COSTRUZIONE: non riscaldato
    Function CalcoloPavimentiInterratiNonRisc(ByRef lambda As Single, ByRef strpv As StrutturaPavInput, ByRef rispv As RisultatiPAV) As Single


        If strpv.perimetro <> 0 Then
            rispv.B1 = strpv.Area / (0.5 * strpv.perimetro)
        End If

        ' Here Uf is the floor between the heated space and the unheated basement, built only from
        ' its surface and layer resistances.
        If (strpv.rsi + strpv.ResP + strpv.rse) <> 0 Then
            rispv.Uf = 1 / (strpv.rsi + strpv.ResP + strpv.rse)
        End If
        If (strpv.rsiVE + strpv.ResW + 0.04) <> 0 Then
            rispv.Uw = (1 / (strpv.rsiVE + strpv.ResW + 0.04))
        End If


        ' DT uses the resistances of the basement floor resting on soil, the Terr fields.
        rispv.DT = (strpv.W + lambda * (strpv.rsiTerr + strpv.ResPTerr + strpv.rseTerr))

        rispv.dW = lambda * (strpv.rsiVE + strpv.ResW + strpv.rseVE)
        'Trasmittanza parete verticale interrata 
        rispv.Ubw = CalcoloUbW(lambda, strpv.z, rispv.DT, rispv.dW)
        'Trasmittanza pavimento interrato con parete non riscaldata a monte
        rispv.Ubf = CalcoloUbF(rispv.DT, strpv.z, rispv.B1, lambda)

        Dim Es As Single
        ' Es is the basement volume, area times height above plus depth below ground. It feeds the
        ' ventilation term 0.33*n*Es.
        Es = (strpv.Area * (strpv.h + strpv.z))

        If (strpv.Area * rispv.Uf) <> 0 Then
            ' Resistances in series: 1/Uf plus Area over the basement's total conductance to
            ' outside. For Uf=2, Area=50 and total conductance 100, this gives 0.5+0.5=1.
            rispv.U = (1 / rispv.Uf + (strpv.Area) / ((strpv.Area * rispv.Ubf) + (strpv.z * strpv.perimetroVE * rispv.Ubw) + (strpv.h * strpv.perimetroVE * rispv.Uw) + (0.33 * strpv.n * Es)))

        End If

        ' Inverting turns the summed resistance back into a transmittance, giving 1 in the example
        ' above.
        If (rispv.U) <> 0 Then
            rispv.U = 1 / rispv.U
        End If

        rispv.Hg = strpv.Area * Math.Round(rispv.U, 3) + strpv.perimetro * strpv.PsiPt
        rispv.CT = strpv.ctOr * strpv.Area
        rispv.sd = strpv.Area

        Return rispv.Hg

    End Function
#End Region

    ''' <summary>
    ''' Returns True only when the building, every Zona and every Ambiente have a Dati_Generali node
    ''' with children. A zone needs more than one child. On the first gap it posts a message and
    ''' exits, so the Boolean result is False.
    ''' </summary>
    Private Function ControlloTreeviewEdificio(ByVal XmlI As Xml) As Boolean
        Dim xml_ambiente, xml_zona As New Xml
        Dim XmlL As Xml

        XmlL = XmlI.FindChild("Dati_Generali")
        If XmlL Is Nothing Then
            cNuovoMessaggio(0, "Attenzione! Mancano i dati generali per l'elemento del treeview '" & XmlI.GetAttrValue("id") & "' nella scheda Fabbricato")
            Exit Function
        End If
        If XmlL.NumChildren = 0 Then
            cNuovoMessaggio(0, "Attenzione! Mancano i dati generali per l'elemento del treeview '" & XmlI.GetAttrValue("id") & "' nella scheda Fabbricato")
            Exit Function
        End If
        ' Starts at the first Zona under Zone and walks its siblings with NextSibling.
        xml_zona = XmlI.FindChild("Zone|Zona")
        Do Until xml_zona Is Nothing
            XmlL = xml_zona.FindChild("Dati_Generali")
            If XmlL Is Nothing Then
                cNuovoMessaggio(0, "Attenzione! Mancano i dati generali per la zona '" & xml_zona.GetAttrValue("id") & "' nella scheda Fabbricato")
                Exit Function
            Else
                If XmlL.NumChildren <= 1 Then
                    cNuovoMessaggio(0, "Attenzione! Mancano i dati generali per la zona '" & xml_zona.GetAttrValue("id") & "' nella scheda Fabbricato")
                    Exit Function
                Else
                    xml_ambiente = xml_zona.FindChild("Ambienti|Ambiente")
                    Do Until xml_ambiente Is Nothing
                        XmlL = xml_ambiente.FindChild("Dati_Generali")
                        If XmlL Is Nothing Then
                            cNuovoMessaggio(0, "Attenzione! Mancano i dati generali per l'ambiente '" & xml_ambiente.GetAttrValue("id") & "' nella scheda Fabbricato")
                            Exit Function
                        Else
                            If XmlL.NumChildren = 0 Then
                                cNuovoMessaggio(0, "Attenzione! Mancano i dati generali per l'ambiente '" & xml_ambiente.GetAttrValue("id") & "' nella scheda Fabbricato")
                                Exit Function
                            End If
                        End If
                        xml_ambiente = xml_ambiente.NextSibling
                    Loop
                End If
            End If
            xml_zona = xml_zona.NextSibling()
        Loop

        Return True
    End Function

End Module
