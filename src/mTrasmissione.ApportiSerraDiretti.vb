' Sums the direct solar gains that reach a room through elements bordering a sunspace, kept
' separately for the heating and cooling seasons. The function walks the sibling Elemento nodes
' under Elementi|Serra_Solare. For each one it takes the zone name from the most recent level-0
' element and looks that zone up in the zone document to get Hptot, Hpe and the monthly shading
' data. It pairs these with the monthly irradiance for the element's exposure. Opaque (OP) and
' transparent (TR) elements feed separate twelve-slot accumulators, which are copied into the
' totalizer only after the whole list has been read. Option Compare Text makes every string
' comparison here ignore case, including the "True" flags and the exposure matching.
Option Compare Text

Imports Chilkat
Imports System.Math

Partial Module mTrasmissione

#Region "Sintesi Apporti interni"

    ''' <summary>
    ''' When infoDEBUG is True, xmlDebug must be a usable node, because an Elemento child is added
    ''' to it for every accepted element. When infoDEBUG is False, xmlDebug is never touched. The
    ''' six gain arrays of udtAmbiente are replaced at the end, not added to, so calling this twice
    ''' does not double the gains.
    ''' </summary>
    Private Function wApportiSerraSolareDiretti(ByRef pxmlAmbiente As Chilkat.Xml, ByRef pxmlZoneNR As Chilkat.Xml, ByRef udtAmbiente As mCalcoloUDT.udtTotalizzatore, ByVal xmlDebug As Chilkat.Xml, Optional ByVal infoDEBUG As Boolean = False) As Boolean
        'Verifica metodologica (DocumentoValoreAppendici_Aggregato.pdf) punto  C6

        Dim fReturn As Boolean = False
        ' Reset to False for every element and set only when the element passes all the filters
        ' below, so a rejected element never reaches the gain calculation.
        Dim bOK As Boolean
        Dim lPointX As Chilkat.Xml
        Dim lPointZ As Chilkat.Xml
        Dim lPointStagione As Chilkat.Xml
        Dim lPointerPer As Chilkat.Xml
        Dim lPointX0 As Chilkat.Xml
        Dim lPointX1 As Chilkat.Xml
        Dim lPointCopy As Chilkat.Xml
        Dim lAlfa As Double
        Dim lArea As Double
        Dim lGgl As Double
        Dim lAreaVetro As Double
        Dim lStagione As String
        ' Keeps its value across loop iterations. It is set only by level-0 elements and then
        ' serves every later element until the next level-0 one, so the order of elements in the
        ' XML decides which zone each element is matched to.
        Dim lNomeZona As String
        Dim lHptot As Double
        Dim lHpe As Double
        Dim lEsposizione As String
        Dim lTipoComponente As String

        ' Holds the twelve monthly irradiance values for the element's exposure. It is re-created
        ' as zeros for each season, so an exposure name that matches no case adds zero gain
        ' instead of reusing the previous element's series.
        Dim lEsposizioneElemento() As Single = New Single(11) {}
        Dim lDouble As Double
        ' Monthly product Fsh * (1 - Ff) * g for the current zone and season, rebuilt before each
        ' use.
        Dim lFattoreSerraSolare() As Double = New Double(11) {}
        Dim lPHISDopMese() As Double = New Double(11) {}
        ' These accumulators sum over every accepted element. The sd arrays take opaque gains
        ' scaled by Hptot/Hpe, the W arrays take transparent gains, and the iop arrays take the
        ' unscaled opaque gains, each split by season.
        Dim lPHISsdHeating() As Double = New Double(11) {}
        Dim lPHISsdCooling() As Double = New Double(11) {}
        Dim lPHISTRMese() As Double = New Double(11) {}
        Dim lPHISsdW_Heating() As Double = New Double(11) {}
        Dim lPHISsdW_Cooling() As Double = New Double(11) {}
        Dim lPHISiopMese() As Double = New Double(11) {}
        Dim lPHISiopHeating() As Double = New Double(11) {}
        Dim lPHISiopCooling() As Double = New Double(11) {}

        ReDim lPHISsdHeating(11)
        ReDim lPHISsdCooling(11)
        ReDim lPHISsdW_Heating(11)
        ReDim lPHISsdW_Cooling(11)
        ReDim lPHISiopHeating(11)
        ReDim lPHISiopCooling(11)

        ' Only siblings of this first node are visited, because the loop advances with
        ' NextSibling.
        lPointX = XMLPointerToPath(pxmlAmbiente, "Elementi|Serra_Solare|Elemento")

        Do While Not lPointX Is Nothing
            'calcolo pointer su tutto, leggere solo nodi con caratteristiche 
            'particolari...

            bOK = False
            ' An element qualifies only if it has children, its bordering-space code equals
            ' INDEX_AC_SERRA_SOLARE, at least one season flag is "True", and its component acronym
            ' is OP or TR.
            If lPointX.NumChildren > 0 Then
                If CInt(XMLValueFromPath(lPointX, "Ambiente_confinante|Codice")) = INDEX_AC_SERRA_SOLARE AndAlso (XMLValueFromPath(lPointX, "Riscaldamento") = "True" Or XMLValueFromPath(lPointX, "Raffrescamento") = "True") Then
                    lTipoComponente = XMLValueFromPath(lPointX, "Tipo_Di_Componente|Acronimo")

                    If lTipoComponente = "OP" Or lTipoComponente = "TR" Then
                        bOK = True
                    End If
                End If
            End If

            ' Runs for every element, qualifying or not, and before the gain calculation. A
            ' level-0 element therefore uses its own description as the zone name.
            If XMLValueFromPath(lPointX, "Livello") = "0" Then
                lNomeZona = XMLValueFromPath(lPointX, "Serra_Solare|Descrizione")
            End If

            If bOK Then
                'uso variabile con PartOf e lo considero solo l'elemento principale
                If infoDEBUG Then
                    lPointX0 = xmlDebug.NewChild("Elemento", vbNullString)
                    lPointX0.AddAttribute("id", lPointX.GetChildContent("Descrizione"))
                End If

                lEsposizione = XMLValueFromPath(lPointX, "Esposizione|Descrizione")
                'clcolo a Riscaldamento == true / raffrescamento == true
                'o entrambi
                For j As Integer = 1 To 2
                    ' j = 1 is heating and j = 2 is cooling. The string serves as the flag name on
                    ' the element, as the sub-path for season areas, and as the branch name in the
                    ' zone.
                    lStagione = IIf(j = 1, "Riscaldamento", "Raffrescamento")

                    If XMLValueFromPath(lPointX, lStagione) = "True" Then
                        ' Cleared so that values from the previous season or element are not used
                        ' if the zone lookup fails.
                        lHptot = 0
                        lHpe = 0
                        ' If no Zona node has this id, the element contributes nothing for this
                        ' season and gets no debug season node.
                        lPointZ = pxmlZoneNR.SearchForAttribute(Nothing, "Zona", "id", lNomeZona)
                        If Not lPointZ Is Nothing Then
                            lHptot = LoadNum(XMLValueFromPath(lPointZ, lStagione & "|Hptot"))
                            lHpe = LoadNum(XMLValueFromPath(lPointZ, lStagione & "|Hpe"))

                            ' A fresh zero array per season keeps heating factors from leaking
                            ' into the cooling pass.
                            lFattoreSerraSolare = Nothing
                            ReDim lFattoreSerraSolare(11)
                            lPointStagione = XMLPointerToPath(lPointZ, lStagione)
                            lPointerPer = lPointStagione.FindChild("Fsh")
                            'Verifica cump_Transmission[IXDEZA].pdf punto 4.2 e calcolo4.9
                            For i As Integer = 0 To 11
                                ' Month i is read from the i-th attribute of Fsh, so attribute
                                ' order must follow the months. For example, Fsh 0.8, Ff 0.25 and
                                ' g 0.5 give 0.8 * 0.75 * 0.5 = 0.3.
                                lDouble = LoadNum(lPointerPer.GetAttributeValue(i))
                                lDouble = lDouble * (1 - LoadNum(XMLValueFromPath(lPointStagione, "Ff")))
                                lDouble = lDouble * LoadNum(XMLValueFromPath(lPointStagione, "g"))
                                lFattoreSerraSolare(i) = lDouble
                            Next

                            lEsposizioneElemento = Nothing
                            ReDim lEsposizioneElemento(11)

                            'trovo il tipo di esposizione so che xml=8 tipi e eso Class=9 tipi
                            If j = 1 Then
                                ' Heating draws irradiance from DClimaticiH and cooling from
                                ' DClimatici. Exposure names at positions 3 and 9, 4 and 8, and 5
                                ' and 7 share one series each.
                                Select Case LCase(lEsposizione)
                                    Case LCase(garrayEsposizioneElemento(0))
                                        fCopyArray(DClimaticiH.Hor, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(1))
                                        fCopyArray(DClimaticiH.HdH, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(2))
                                        fCopyArray(DClimaticiH.Hn, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(3)), LCase(garrayEsposizioneElemento(9))
                                        fCopyArray(DClimaticiH.Hnone, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(4)), LCase(garrayEsposizioneElemento(8))
                                        fCopyArray(DClimaticiH.Heo, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(5)), LCase(garrayEsposizioneElemento(7))
                                        fCopyArray(DClimaticiH.Hsose, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(6))
                                        fCopyArray(DClimaticiH.Hs, lEsposizioneElemento)
                                End Select
                            Else
                                Select Case LCase(lEsposizione)
                                    Case LCase(garrayEsposizioneElemento(0))
                                        fCopyArray(DClimatici.Hor, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(1))
                                        fCopyArray(DClimatici.HdH, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(2))
                                        fCopyArray(DClimatici.Hn, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(3)), LCase(garrayEsposizioneElemento(9))
                                        fCopyArray(DClimatici.Hnone, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(4)), LCase(garrayEsposizioneElemento(8))
                                        fCopyArray(DClimatici.Heo, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(5)), LCase(garrayEsposizioneElemento(7))
                                        fCopyArray(DClimatici.Hsose, lEsposizioneElemento)
                                    Case LCase(garrayEsposizioneElemento(6))
                                        fCopyArray(DClimatici.Hs, lEsposizioneElemento)
                                End Select
                            End If

                            'verifico il tipo componente da up to down!!!
                            Select Case XMLValueFromPath(lPointX, "Tipo_Di_Componente|Acronimo")
                                ' The Hpe > 0 test guards the division by Hpe. With Hpe zero or
                                ' negative, an opaque element adds nothing for that season.
                                Case "OP"
                                    If lHpe > 0 Then

                                        lPHISDopMese = Nothing
                                        lPHISiopMese = Nothing

                                        ReDim lPHISDopMese(11)
                                        ReDim lPHISiopMese(11)

                                        lAlfa = LoadNum(XMLValueFromPath(lPointX, "Fattore_assorbimento_solare"))
                                        ' The opaque area is season-specific, read from Valore
                                        ' under the season name.
                                        lArea = LoadNum(XMLValueFromPath(lPointX, "Valore|" & lStagione))

                                        If j = 1 Then
                                            For i As Integer = 0 To 11
                                                ' For example, factor 0.5, alfa 0.6, area 10, Hptot
                                                ' 20 and Hpe 40 give 0.5 * (6 * 0.5) = 1.5. With
                                                ' irradiance 100, the rounded monthly gain is 150.
                                                lDouble = lFattoreSerraSolare(i) * (lAlfa * lArea * lHptot / lHpe)
                                                lPHISDopMese(i) = Math.Round(lDouble * lEsposizioneElemento(i), 5)
                                                lPHISsdHeating(i) = lPHISsdHeating(i) + lPHISDopMese(i)

                                                'calcolo il phisiop
                                                lPHISiopMese(i) = Math.Round(lFattoreSerraSolare(i) * (lEsposizioneElemento(i) * lAlfa * lArea), 5)
                                                lPHISiopHeating(i) = lPHISiopHeating(i) + lPHISiopMese(i)
                                            Next
                                            ' The season debug node is created here because the
                                            ' shared block below writes into lPointX1 for either
                                            ' season.
                                            If infoDEBUG Then
                                                lPointX1 = lPointX0.NewChild("Riscaldamento", vbNullString)
                                            End If
                                        Else
                                            For i As Integer = 0 To 11
                                                lDouble = lFattoreSerraSolare(i) * (lAlfa * lArea * lHptot / lHpe)
                                                lPHISDopMese(i) = Math.Round(lDouble * lEsposizioneElemento(i), 5)
                                                lPHISsdCooling(i) = lPHISsdCooling(i) + lPHISDopMese(i)
                                                lPHISiopMese(i) = Math.Round(lFattoreSerraSolare(i) * (lEsposizioneElemento(i) * lAlfa * lArea), 5)
                                                lPHISiopCooling(i) = lPHISiopCooling(i) + lPHISiopMese(i)
                                            Next
                                            If infoDEBUG Then
                                                lPointX1 = lPointX0.NewChild("Raffrescamento", vbNullString)
                                            End If
                                        End If
                                        ' The debug branch records this element's inputs and its
                                        ' own monthly results, not the running totals.
                                        If infoDEBUG Then
                                            lPointCopy = XMLPointerToPath(lPointStagione, "Fsh")
                                            XMLCopyTree(lPointCopy, lPointX1)
                                            lPointCopy = XMLPointerToPath(lPointStagione, "Ff")
                                            XMLCopyTree(lPointCopy, lPointX1)
                                            lPointCopy = XMLPointerToPath(lPointStagione, "g")
                                            XMLCopyTree(lPointCopy, lPointX1)

                                            lPointX1.NewChild("Alfa", ReplaceComma(lAlfa))
                                            lPointX1.NewChild("Area", ReplaceComma(lArea))
                                            lPointX1.NewChild("Hptot", ReplaceComma(lHptot))
                                            lPointX1.NewChild("Hpe", ReplaceComma(lHpe))

                                            XMLSaveArray12NSng(lPointX1, "Isol", lEsposizioneElemento)
                                            XMLSaveArray12N(lPointX1, "Phisdop", lPHISDopMese)
                                            ' The Partition node carries the zone name as its id,
                                            ' tying the unscaled opaque gains to that zone.
                                            lPointX1.NewChild("Partition", "True").AddAttribute("id", lNomeZona)
                                            XMLSaveArray12N(lPointX1, "Phisiop_part", lPHISiopMese)
                                        End If
                                    End If
                                ' Transparent elements have no Hpe guard and no Hptot/Hpe scaling.
                                ' For example, factor 0.3, Ggl 0.6, glass area 2 and irradiance
                                ' 100 give 0.3 * 1.2 * 100 = 36.
                                Case "TR"
                                    lPHISDopMese = Nothing
                                    ReDim lPHISDopMese(11)

                                    lGgl = LoadNum(XMLValueFromPath(lPointX, "Trasmittanza_Energia_Solare|Ggl"))
                                    ' The glass area is read per season, just as the opaque area
                                    ' is.
                                    lAreaVetro = LoadNum(XMLValueFromPath(lPointX, "Superficie_Vetro_Totale|" & lStagione))
                                    lDouble = lGgl * lAreaVetro
                                    If j = 1 Then
                                        For i As Integer = 0 To 11
                                            lPHISTRMese(i) = Math.Round(lFattoreSerraSolare(i) * lDouble * lEsposizioneElemento(i), 5)
                                            lPHISsdW_Heating(i) = lPHISsdW_Heating(i) + lPHISTRMese(i)
                                        Next
                                    Else
                                        For i As Integer = 0 To 11
                                            lPHISTRMese(i) = Math.Round(lFattoreSerraSolare(i) * lDouble * lEsposizioneElemento(i), 5)
                                            lPHISsdW_Cooling(i) = lPHISsdW_Cooling(i) + lPHISTRMese(i)
                                        Next
                                    End If
                                    If infoDEBUG Then
                                        ' The season string itself names the debug node, so it
                                        ' reads Riscaldamento or Raffrescamento.
                                        lPointX1 = lPointX0.NewChild(lStagione, vbNullString)
                                        lPointCopy = XMLPointerToPath(lPointStagione, "Fsh")
                                        XMLCopyTree(lPointCopy, lPointX1)
                                        lPointCopy = XMLPointerToPath(lPointStagione, "Ff")
                                        XMLCopyTree(lPointCopy, lPointX1)
                                        lPointCopy = XMLPointerToPath(lPointStagione, "g")
                                        XMLCopyTree(lPointCopy, lPointX1)
                                        lPointX1.NewChild("Gw", ReplaceComma(lGgl))
                                        lPointX1.NewChild("Area", ReplaceComma(lAreaVetro))

                                        XMLSaveArray12NSng(lPointX1, "Isol", lEsposizioneElemento)
                                        XMLSaveArray12N(lPointX1, "Phisdtr", lPHISTRMese)
                                    End If
                            End Select

                        End If
                    End If
                Next
            End If

            ' Becomes Nothing after the last sibling, which ends the loop.
            lPointX = lPointX.NextSibling
        Loop

        'netto arrotondo e accorpo i componenti trasparenti e opachi 

        udtAmbiente.Heating.Phi_sd_op = New Double(11) {}
        ' These arrays, together with the heating one above, replace whatever the totalizer held,
        ' so only this call's sums remain.
        udtAmbiente.Cooling.Phi_sd_op = New Double(11) {}
        udtAmbiente.Heating.Phi_sd_w = New Double(11) {}
        udtAmbiente.Cooling.Phi_sd_w = New Double(11) {}
        udtAmbiente.Heating.Phi_si_part = New Double(11) {}
        udtAmbiente.Cooling.Phi_si_part = New Double(11) {}

        ' Each monthly term was already rounded to five decimals. The sums are copied as they are,
        ' without rounding again.
        For i As Integer = 0 To 11
            udtAmbiente.Heating.Phi_sd_op(i) = lPHISsdHeating(i)
            udtAmbiente.Cooling.Phi_sd_op(i) = lPHISsdCooling(i)
            udtAmbiente.Heating.Phi_sd_w(i) = lPHISsdW_Heating(i)
            udtAmbiente.Cooling.Phi_sd_w(i) = lPHISsdW_Cooling(i)
            udtAmbiente.Heating.Phi_si_part(i) = lPHISiopHeating(i)
            udtAmbiente.Cooling.Phi_si_part(i) = lPHISiopCooling(i)
        Next

        ' No path sets False, so callers always receive True once the loop completes.
        fReturn = True

        Return fReturn

    End Function

#End Region 'Sintesi Apporti interni

End Module
