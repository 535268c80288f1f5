' Checks thermal-bridge inputs against ranges stored in XML, and writes computed floor results
' back into the project XML. Option Compare Text makes the string comparisons here
' case-insensitive, so "Pavimento" and "True" also match other casings.
' AllineamentoStruttureDiPavimento walks the floor structure nodes in order. For each one it calls
' AggiornaPavimenti to fill sp and RIS, then writes rounded values under Dati_Componente|Output
' according to the floor type code. It can then compare the transmittance with a limit from
' VerificaLimTrasmittanza. CampoDiValidita reports its findings only as messages posted through
' cNuovoMessaggio.
Option Compare Text

Partial Module mControllo

    ''' <summary>
    ''' Reads the Campo_Validita child of xmlptcorr, so that child must exist. Each range node (U,
    ''' SPil, Lambda, UPar, LPar, UTel, Alfa) is optional and skipped when absent. A range node that
    ''' is present must contain Min and Max children. Each out-of-range value posts a target.calcolo
    ''' message naming codPT and the node's id attribute.
    ''' </summary>
    Public Function CampoDiValidita(xmlptcorr As Chilkat.Xml, ByVal Uad As Single, ByVal SPIl As Single, ByVal LambdaEq As Single, ByVal trasmParete As Single, ByVal spessore As Single, ByVal trasmPilastro As Single, ByVal angolo As Single, ByVal codPT As String) As Boolean
        Dim xmlCampo As Chilkat.Xml
        Dim xmlTemp As Chilkat.Xml, min As Single, max As Single, numero As Single
        xmlCampo = xmlptcorr.FindChild("Campo_Validita")
        xmlTemp = xmlCampo.FindChild("U")
        If Not xmlTemp Is Nothing Then
            ' min and max are shared by all blocks, but each block reloads both before comparing,
            ' so one block's range cannot leak into the next.
            min = LoadNum(xmlTemp.FindChild("Min").Content)
            max = LoadNum(xmlTemp.FindChild("Max").Content)
            numero = Uad
            ' Both bounds are inclusive. With Min 0.2 and Max 1.5, a Uad of 1.5 passes and 1.51
            ' posts a message. A block keeps checking after a failure, so several messages can be
            ' posted for one bridge.
            If numero > max Or numero < min Then
                cNuovoMessaggio(target.calcolo, "La trasmittanza adimensionale non rispetta il campo di validità (" & min & " - " & max & ") per il ponte termico " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "")
            End If
        End If
        ' Same pattern as the U block, applied to the SPil argument.
        xmlTemp = xmlCampo.FindChild("SPil")
        If Not xmlTemp Is Nothing Then
            min = LoadNum(xmlTemp.FindChild("Min").Content)
            max = LoadNum(xmlTemp.FindChild("Max").Content)
            numero = SPIl
            If numero > max Or numero < min Then
                'sbagliato
                cNuovoMessaggio(target.calcolo, "La larghezza del pilastro non rispetta il campo di validità (" & min & " - " & max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If
        ' Same pattern, applied to LambdaEq.
        xmlTemp = xmlCampo.FindChild("Lambda")
        If Not xmlTemp Is Nothing Then
            min = LoadNum(xmlTemp.FindChild("Min").Content)
            max = LoadNum(xmlTemp.FindChild("Max").Content)
            numero = LambdaEq
            If numero > max Or numero < min Then
                cNuovoMessaggio(target.calcolo, "La conduttività equivalente non rispetta il campo di validità (" & min & " - " & max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If
        ' Same pattern, applied to trasmParete.
        xmlTemp = xmlCampo.FindChild("UPar")
        If Not xmlTemp Is Nothing Then
            min = LoadNum(xmlTemp.FindChild("Min").Content)
            max = LoadNum(xmlTemp.FindChild("Max").Content)
            numero = trasmParete
            If numero > max Or numero < min Then
                cNuovoMessaggio(target.calcolo, "La trasmittanza della parete non rispetta il campo di validità (" & min & " - " & max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If
        ' Same pattern, applied to spessore.
        xmlTemp = xmlCampo.FindChild("LPar")
        If Not xmlTemp Is Nothing Then
            min = LoadNum(xmlTemp.FindChild("Min").Content)
            max = LoadNum(xmlTemp.FindChild("Max").Content)
            numero = spessore
            If numero > max Or numero < min Then
                cNuovoMessaggio(target.calcolo, "Lo spessore della parete non rispetta il campo di validità (" & min & " - " & max & ") per il ponte termico  " & codPT & " di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If
        xmlTemp = xmlCampo.FindChild("UTel")
        If Not xmlTemp Is Nothing Then
            min = LoadNum(xmlTemp.FindChild("Min").Content)
            max = LoadNum(xmlTemp.FindChild("Max").Content)
            numero = trasmPilastro
            ' A trasmPilastro of exactly 0 gets its own message saying the window component is not
            ' valid for this calculation, and the range test is skipped. Only nonzero values reach
            ' the Min/Max comparison.
            If numero = 0 Then
                cNuovoMessaggio(target.calcolo, "Il componente serramento utilizzato nel ponte termico  " & codPT & " non è valido per questo tipo di calcolo!")
            Else
                If numero > max Or numero < min Then
                    cNuovoMessaggio(target.calcolo, "La trasmittanza del telaio non rispetta il campo di validità (" & min & " - " & max & ") per il ponte termico " & codPT & "  di tipo " & xmlptcorr.GetAttrValue("id") & "!")
                End If
            End If
        End If
        ' Same pattern, applied to angolo.
        xmlTemp = xmlCampo.FindChild("Alfa")
        If Not xmlTemp Is Nothing Then
            min = LoadNum(xmlTemp.FindChild("Min").Content)
            max = LoadNum(xmlTemp.FindChild("Max").Content)
            numero = angolo
            If numero > max Or numero < min Then
                cNuovoMessaggio(target.calcolo, "L'angolo di inclinazione non rispetta il campo di validità (" & min & " - " & max & ") per il ponte termico " & codPT & "  di tipo " & xmlptcorr.GetAttrValue("id") & "!")
            End If
        End If
        ' The result is False on every path, so callers learn about violations only through the
        ' posted messages.
        Return False
    End Function


    ''' <summary>
    ''' Returns True unless a structure fails its update or the climatic zone is missing. In either
    ''' case the loop stops at once with False, and the structures after that point are left
    ''' untouched.
    ''' </summary>
    Private Function AllineamentoStruttureDiPavimento() As Boolean
        Dim cv As Boolean = True

        Dim xStructure As Chilkat.Xml

        Dim nome As String
        Dim tipologia As String

        Dim sp As StrutturaPavInput
        Dim RIS As RisultatiPAV

        'Inizio ciclo
        'recupero la prima struttura di pavimento
        xStructure = xmlStrutturePRJ.FindChild("Pavimenti|Struttura")
        ' Starts from the first Pavimenti|Struttura node and moves through its following siblings
        ' via NextSibling.
        Do While Not xStructure Is Nothing


            ' The id attribute is passed to AggiornaPavimenti together with the node.
            nome = xStructure.GetAttrValue("id")
            tipologia = xStructure.GetAttrValue("Tipo_Di_Componente")

            ' Nodes with any other Tipo_Di_Componente are skipped, but the walk still continues to
            ' the next sibling.
            If tipologia = "Pavimento" Then
                ' The floor type code picks which output fields get written below. Codes 1 to 4
                ' are handled; any other code writes no Output fields, yet the transmittance check
                ' can still run.
                Dim IdTipoPav As Integer = LoadNum(XMLValueFromPath(xStructure, "Dati_Componente|Tipo_Pavimento|Codice"))

                Dim NodoPavimento As Chilkat.Xml


                ' The values written afterwards are read from sp and RIS after this call. A True
                ' return is treated as failure: cv becomes False and the whole loop ends.
                If AggiornaPavimenti(xStructure, IdTipoPav, sp, RIS, nome) = True Then
                    cv = False : Exit Do
                Else
                    ' Each case writes its own field set. Only case 1 writes the edge-insulation
                    ' term from RIS.DeltaPSI. Case 2 fills Dt from RIS.DG rather than RIS.DT and
                    ' adds Ug and Ux. Case 3 adds Dw. Case 4 adds Dw, Uw, Ubf and Ubw.
                    Select Case IdTipoPav
                        Case 1
                            NodoPavimento = xStructure.FindChild("Dati_Componente|Output")
                            ' Rounding follows a fixed scheme: areas and perimeters to 2 decimals,
                            ' dimensions and transmittances to 3, heat capacity to 0.
                            NodoPavimento.UpdateChildContent("Area", ReplaceComma(Math.Round(sp.Area, 2)))
                            NodoPavimento.UpdateChildContent("Perimetro", ReplaceComma(Math.Round(sp.perimetro, 2)))
                            NodoPavimento.UpdateChildContent("Dimensione_Caratteristica", ReplaceComma(Math.Round(RIS.B1, 3)))
                            NodoPavimento.UpdateChildContent("Superficie_Disperdente", ReplaceComma(Math.Round(sp.Area, 2)))
                            NodoPavimento.UpdateChildContent("Capacita_Termica_Specifica", ReplaceComma(Math.Round(RIS.CT, 0)))
                            NodoPavimento.UpdateChildContent("Dt", ReplaceComma(Math.Round(RIS.DT, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(RIS.U, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica_Per_Isolamento_Di_Bordo", ReplaceComma(Math.Round(RIS.DeltaPSI, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(Math.Round(sp.PsiPt, 3)))
                            NodoPavimento.UpdateChildContent("Hg", ReplaceComma(Math.Round(RIS.Hg, 3)))
                        Case 2
                            NodoPavimento = xStructure.FindChild("Dati_Componente|Output")
                            NodoPavimento.UpdateChildContent("Area", ReplaceComma(Math.Round(sp.Area, 2)))
                            NodoPavimento.UpdateChildContent("Perimetro", ReplaceComma(Math.Round(sp.perimetro, 2)))
                            NodoPavimento.UpdateChildContent("Dimensione_Caratteristica", ReplaceComma(Math.Round(RIS.B1, 3)))
                            ' Unlike case 1, the dispersing surface here is rounded to 3 decimals
                            ' while Area stays at 2.
                            NodoPavimento.UpdateChildContent("Superficie_Disperdente", ReplaceComma(Math.Round(sp.Area, 3)))
                            NodoPavimento.UpdateChildContent("Capacita_Termica_Specifica", ReplaceComma(Format(RIS.CT, 0)))
                            NodoPavimento.UpdateChildContent("Dt", ReplaceComma(Math.Round(RIS.DG, 3)))
                            NodoPavimento.UpdateChildContent("Uf", ReplaceComma(Math.Round(RIS.Uf, 3)))
                            NodoPavimento.UpdateChildContent("Ug", ReplaceComma(Math.Round(RIS.Ug, 3)))
                            NodoPavimento.UpdateChildContent("Ux", ReplaceComma(Math.Round(RIS.Ux, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(RIS.U, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(Math.Round(sp.PsiPt, 3)))
                            NodoPavimento.UpdateChildContent("Hg", ReplaceComma(Math.Round(RIS.Hg, 3)))
                        Case 3
                            NodoPavimento = xStructure.FindChild("Dati_Componente|Output")
                            NodoPavimento.UpdateChildContent("Area", ReplaceComma(Math.Round(sp.Area, 2)))
                            NodoPavimento.UpdateChildContent("Perimetro", ReplaceComma(Math.Round(sp.perimetro, 2)))
                            NodoPavimento.UpdateChildContent("Dimensione_Caratteristica", ReplaceComma(Math.Round(RIS.B1, 3)))
                            ' The dispersing surface adds the wall strip z·perimetroVE to the
                            ' floor area. For example, Area 100 with z 1.5 and perimetroVE 40
                            ' gives 160.
                            NodoPavimento.UpdateChildContent("Superficie_Disperdente", ReplaceComma(Math.Round(sp.Area + sp.z * sp.perimetroVE, 3)))
                            NodoPavimento.UpdateChildContent("Capacita_Termica_Specifica", ReplaceComma(Math.Round(RIS.CT, 0)))
                            NodoPavimento.UpdateChildContent("Dt", ReplaceComma(Math.Round(RIS.DT, 3)))
                            NodoPavimento.UpdateChildContent("Dw", ReplaceComma(Math.Round(RIS.dW, 3)))
                            NodoPavimento.UpdateChildContent("Uf", ReplaceComma(Math.Round(RIS.Uf, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(RIS.U, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(Math.Round(sp.PsiPt, 3)))
                            NodoPavimento.UpdateChildContent("Hg", ReplaceComma(Math.Round(RIS.Hg, 3)))
                        Case 4
                            NodoPavimento = xStructure.FindChild("Dati_Componente|Output")
                            NodoPavimento.UpdateChildContent("Area", ReplaceComma(Math.Round(sp.Area, 2)))
                            NodoPavimento.UpdateChildContent("Perimetro", ReplaceComma(Math.Round(sp.perimetro, 2)))
                            NodoPavimento.UpdateChildContent("Dimensione_Caratteristica", ReplaceComma(Math.Round(RIS.B1, 3)))
                            NodoPavimento.UpdateChildContent("Superficie_Disperdente", ReplaceComma(Math.Round(sp.Area, 3)))
                            NodoPavimento.UpdateChildContent("Capacita_Termica_Specifica", ReplaceComma(Math.Round(RIS.CT, 0)))
                            NodoPavimento.UpdateChildContent("Dt", ReplaceComma(Math.Round(RIS.DT, 3)))
                            NodoPavimento.UpdateChildContent("Dw", ReplaceComma(Math.Round(RIS.dW, 3)))
                            NodoPavimento.UpdateChildContent("Uf", ReplaceComma(Math.Round(RIS.Uf, 3)))
                            NodoPavimento.UpdateChildContent("Uw", ReplaceComma(Math.Round(RIS.Uw, 3)))
                            NodoPavimento.UpdateChildContent("Ubf", ReplaceComma(Math.Round(RIS.Ubf, 3)))
                            NodoPavimento.UpdateChildContent("Ubw", ReplaceComma(Math.Round(RIS.Ubw, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(RIS.U, 3)))
                            NodoPavimento.UpdateChildContent("Trasmittanza_Termica_Per_Giunto_Muro_Pavimento", ReplaceComma(Math.Round(sp.PsiPt, 3)))
                            ' Hg is the last field written in every case.
                            NodoPavimento.UpdateChildContent("Hg", ReplaceComma(Math.Round(RIS.Hg, 3)))
                    End Select

                    'Verifiche
                    If xStructure.FindChild("Dati_Componente|Verifiche|Trasmittanza_Termica").Content = "True" Then
                        Dim pZonaClimatica As String
                        Dim pGiacitura As String
                        Dim vld As Single

                        NodoPavimento = xStructure.FindChild("Dati_Componente|Verifica_Trasmittanza")

                        ' The climatic zone comes from the shared DClimatici data rather than the
                        ' node. An empty zone posts a validazione message and aborts the whole
                        ' loop with False.
                        pZonaClimatica = DClimatici.pZonaClimatica
                        If pZonaClimatica = "" Then
                            cNuovoMessaggio(target.validazione, "Attenzione! Mancano i dati climatici!")
                            cv = False
                            Exit Do
                        Else
                            ' The limit depends on the component type, the node's Giacitura and
                            ' the climatic zone.
                            pGiacitura = xStructure.FindChild("Dati_Componente|Verifiche|Giacitura").Content
                            vld = VerificaLimTrasmittanza(tipologia, pGiacitura, pZonaClimatica)

                            ' VerificaLimiti compares the limit with RIS.U. Either way the limit
                            ' is stored rounded to 3 decimals, and Verifica is set to Positiva or
                            ' Negativa.
                            If VerificaLimiti(vld, RIS.U) Then
                                NodoPavimento = xStructure.FindChild("Dati_Componente|Output|Verifica_Trasmittanza")
                                NodoPavimento.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Math.Round(vld, 3)))
                                NodoPavimento.UpdateChildContent("Verifica", "Positiva")
                            Else
                                NodoPavimento = xStructure.FindChild("Dati_Componente|Output|Verifica_Trasmittanza")
                                NodoPavimento.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Math.Round(vld, 3)))
                                NodoPavimento.UpdateChildContent("Verifica", "Negativa")
                            End If

                        End If

                    End If
                End If
            End If

            ' NextSibling is checked first and then called again to advance, so the loop ends
            ' cleanly after the last sibling.
            If xStructure.NextSibling Is Nothing Then Exit Do
            xStructure = xStructure.NextSibling
        Loop

        ' Stays True only if every processed floor updated without failure and the climatic data,
        ' when needed, was present.
        Return cv
    End Function
End Module
