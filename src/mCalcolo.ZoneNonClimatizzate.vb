' Computes heating and cooling coefficients and monthly gains for the zones named by the room idu
' values in the IU data, and stores them in the module-level xmlZoneNonClimatizzate and
' xmlZoneNonClimatizzate_IU trees. cZone_Non_Climatizzate runs in stages. First it groups the Hiu
' values from CicloEdificioZonaAmbientiElementi by zone/room pair. Next it walks the zones of the
' building whose guid is "1000", totalling per-room Hue and gains through wVentilazione,
' wTrasmissione, wTerreno, wApportiSolari and wApportiInterni. Last it regroups the Hiu values by
' room idu and merges both sets by id, adding btrx and, for sunspace zones, Hptot and Hpe.
' parametriSolariInvolucroSerra runs only for sunspace zones and supplies their Ff, g and monthly
' Fsh values. A failing helper ends the call with False; by then xmlZoneNonClimatizzate_IU may
' already be filled while xmlZoneNonClimatizzate holds only its cleared root.
Option Compare Text
Imports clsGlobal.common
Imports Chilkat
Partial Module mCalcolo

    ''' <summary>
    ''' Returns True only when every stage completes; each early Exit Function leaves the default
    ''' False. Besides xmlIn, the sunspace branch also reads the module-level xmlDC.
    ''' </summary>
    Public Function cZone_Non_Climatizzate(ByVal xmlIn As Xml) As Boolean

        Dim xmlZonaIU As New Xml
        Dim xmlApportiI_SE As New Xml
        Dim xmlApportiS As New Xml

        Dim xmlEdificio As Xml
        Dim xmlZona As Xml
        Dim xmlAmbiente As Xml

        Dim wHve As Double
        Dim wArea As Single

        Dim wQint_liquidoH As Double
        Dim wQint_liquidoC As Double
        Dim wFFeH As Double
        Dim wFFeC As Double
        Dim wgeH As Double
        Dim wgeC As Double

        Dim xmlAmbienteSera As Xml
        Dim xmlApporContSera As Xml
        Dim xmlCont As Xml

        Dim wSerraSolare As Boolean

        Dim wGGMese As Single
        Dim wFattoreMese As Double

        Dim wHiu As Double
        Dim wHue As Double
        Dim Hptot As Double
        Dim Hpe As Double
        Dim wAreaOrig As Double
        Dim wStringa As String

        Dim xmlSerraSolare As Xml

        Dim Zona As String
        Dim Ambiente As String
        Dim key As String

        Dim sHiu_Riscaldamento As String
        Dim sHiu_Raffrescamento As String
        Dim Hiu_Riscaldamento As Double
        Dim Hiu_Raffrescamento As Double
        Dim Hue_Riscaldamento As Double
        Dim Hue_Raffrescamento As Double
        Dim xmlAmbienteIU As Xml

        Dim BTR As Double

        Dim wQint_Rif(11) As Double

        ' Both output trees are recreated on every call, so nothing from a previous run survives
        ' into the new results.
        xmlZoneNonClimatizzate = New Xml
        xmlZoneNonClimatizzate_IU = New Xml

        Call clearXML(xmlZoneNonClimatizzate, "Zone_Non_Climatizzate")
        Call clearXML(xmlZoneNonClimatizzate_IU, "Zone_Non_Climatizzate_IU")

        ' wGGMese is applied together with GGMese(ei) when the zone's internal gain rates are
        ' turned into monthly Qint values further down.
        wGGMese = 0.0864

        xmlZonaIU.NewChild("IU", Nothing)

        ' The returned tree is walked as IU|Zona nodes, each with Ambiente children that carry an
        ' idu attribute and Riscaldamento|Hiu and Raffrescamento|Hiu values.
        xmlZonaIU = CicloEdificioZonaAmbientiElementi(xmlIn)

        Dim Dati_Calcolo As New mDatiCalcolo

        Dim twFsheMedH(11) As Double
        Dim twFsheMedC(11) As Double

        Dim xmlAmbienteZnz As Xml
        Dim xmlZnzIU As New Xml

        Dim xmlZonaIU_Ambiente As Xml = xmlZonaIU.FindChild("IU|Zona")
        Dim xmlZna As Xml

        ' First pass: rows sharing both the zone id and the room idu merge into one node keyed
        ' "zone#idu" with summed Hiu per season. For example, two Z1/A3 rows with heating Hiu 2.5
        ' and 1.5 become key Z1#A3 with Hiu 4.
        While Not xmlZonaIU_Ambiente Is Nothing

            Zona = xmlZonaIU_Ambiente.GetAttrValue("id")

            xmlAmbienteIU = xmlZonaIU_Ambiente.FindChild("Ambiente")

            While Not xmlAmbienteIU Is Nothing

                Ambiente = xmlAmbienteIU.GetAttrValue("idu")
                key = Zona & "#" & Ambiente

                xmlZna = xmlZnzIU.SearchForAttribute(Nothing, "Zona", "key", key)
                If xmlZna Is Nothing Then
                    xmlZna = xmlZnzIU.NewChild("Zona", Nothing)
                    xmlZna.AddAttribute("key", key)
                    xmlZna.AddAttribute("id_iu", Zona)
                    xmlZna.AddAttribute("id_ue", Ambiente)
                    ' The first occurrence copies all of the room's children, so every field other
                    ' than Hiu, such as each season's Area read later, comes from that first row
                    ' only.
                    XMLCopyChildTree(xmlAmbienteIU, xmlZna)
                Else

                    Hiu_Riscaldamento = LoadNum(XMLValueFromPath(xmlZna, "Riscaldamento|Hiu"))
                    Hiu_Riscaldamento = Hiu_Riscaldamento + LoadNum(XMLValueFromPath(xmlAmbienteIU, "Riscaldamento|Hiu"))
                    ' Relies on the first row having created the Riscaldamento node. The summed
                    ' value replaces the stored text rather than being appended.
                    xmlZna.FindChild("Riscaldamento").UpdateChildContent("Hiu", ReplaceComma(Hiu_Riscaldamento))

                    Hiu_Raffrescamento = LoadNum(XMLValueFromPath(xmlZna, "Raffrescamento|Hiu"))
                    Hiu_Raffrescamento = Hiu_Raffrescamento + LoadNum(XMLValueFromPath(xmlAmbienteIU, "Raffrescamento|Hiu"))
                    xmlZna.FindChild("Raffrescamento").UpdateChildContent("Hiu", ReplaceComma(Hiu_Raffrescamento))

                End If

                xmlAmbienteIU = xmlAmbienteIU.NextSibling

            End While

            xmlZonaIU_Ambiente = xmlZonaIU_Ambiente.NextSibling

        End While

        ' Only this pair-grouped tree goes to xmlZoneNonClimatizzate_IU. xmlZnzIU stays alive
        ' because the season loop searches it again for each zone's Area.
        Call XMLCopyChildTree(xmlZnzIU, xmlZoneNonClimatizzate_IU)

        Dim ApportoSolare_SE_H(11) As Double 'serve nel ciclo ambiente amb della serra
        Dim ApportoSolare_SE_C(11) As Double 'serve nel ciclo ambiente amb della serra

        Dim ApportoSolare_SE_OP_H(11) As Double 'serve nel ciclo ambiente amb della serra
        Dim ApportoSolare_SE_OP_C(11) As Double 'serve nel ciclo ambiente amb della serra

        Dim ApportoSolare_SE_OS_H(11) As Double 'serve nel ciclo ambiente amb della serra
        Dim ApportoSolare_SE_OS_C(11) As Double 'serve nel ciclo ambiente amb della serra

        Dim wQsol_OPServraH(11) As Double
        Dim wQsol_OPServraC(11) As Double

        Dim ApportoSolare_SE_IU_SH_H(11) As Double 'serve nel ciclo ambiente di calcolo della serra
        Dim ApportoSolare_SE_IU_SH_C(11) As Double 'serve nel ciclo ambiente di calcolo della serra
        Dim ApportoSolare_SE_IU_OP_H(11) As Double 'serve nel ciclo ambiente di calcolo della serra
        Dim ApportoSolare_SE_IU_OP_C(11) As Double 'serve nel ciclo ambiente di calcolo della serra

        Dim Qsol_M(11) As Double
        Dim Qsol_OSSerra(11) As Double
        Dim Qsol_M_OP(11) As Double

        Dim Qint_liquido(11) As Double
        Dim Qsol_liquido_ApportoSolareC(11) As Double
        Dim Qsol_op_liquido_ApportoSolareC(11) As Double
        Dim Qsol_os_liquido_ApportoSolareC(11) As Double
        Dim Qxs_liquido_ApportoSolareC(11) As Double

        Dim xmlVettore As Xml

        Dim Hiu As Double
        Dim Hue As Double

        Dim ei As Integer
        Dim ontz As Integer

        xmlApportiI_SE.Clear()

        ' Second pass: only buildings whose guid attribute equals "1000" are processed. Each of
        ' their zones gets a Zona node in xmlApportiI_SE, which holds per-room results and, later,
        ' per-season totals.
        xmlEdificio = xmlIn.FindChild("Edifici|Edificio")
        While Not xmlEdificio Is Nothing
            If xmlEdificio.GetAttrValue("guid") = "1000" Then

                xmlZona = xmlEdificio.FindChild("Zone|Zona")
                While Not xmlZona Is Nothing

                    If xmlZona.FindChild("Dati_Generali|Serra_Solare") Is Nothing Then
                        wSerraSolare = False
                    Else
                        ' Under Option Compare Text this test ignores case, so "true" also marks a
                        ' sunspace. A missing Serra_Solare node means the zone is not a sunspace.
                        wSerraSolare = xmlZona.FindChild("Dati_Generali|Serra_Solare").Content = "True"
                    End If

                    xmlVettore = xmlApportiI_SE.NewChild("Zona", Nothing)
                    xmlVettore.AddAttribute("id", xmlZona.GetAttrValue("id"))
                    xmlVettore.AddAttribute("guid", xmlZona.GetAttrValue("guid"))
                    xmlVettore.NewChild("Serra_Solare", IIf(wSerraSolare, "True", "False"))

                    ' These gain arrays are recreated once per zone, before the room loop, and the
                    ' same instances are handed to wApportiSolari for every room of that zone.
                    ApportoSolare_SE_OP_H = Nothing
                    ApportoSolare_SE_OP_C = Nothing

                    ApportoSolare_SE_OS_H = Nothing
                    ApportoSolare_SE_OS_C = Nothing

                    ApportoSolare_SE_IU_SH_H = Nothing
                    ApportoSolare_SE_IU_SH_C = Nothing

                    ApportoSolare_SE_IU_OP_H = Nothing
                    ApportoSolare_SE_IU_OP_C = Nothing

                    ApportoSolare_SE_OP_H = New Double(11) {}
                    ApportoSolare_SE_OP_C = New Double(11) {}

                    ApportoSolare_SE_OS_H = New Double(11) {}
                    ApportoSolare_SE_OS_C = New Double(11) {}

                    ApportoSolare_SE_IU_SH_H = New Double(11) {}
                    ApportoSolare_SE_IU_SH_C = New Double(11) {}

                    ApportoSolare_SE_IU_OP_H = New Double(11) {}
                    ApportoSolare_SE_IU_OP_C = New Double(11) {}

                    wQsol_OPServraH = New Double(11) {}
                    wQsol_OPServraC = New Double(11) {}

                    xmlAmbiente = xmlZona.FindChild("Ambienti|Ambiente")
                    While Not xmlAmbiente Is Nothing

                        ' A room's Hiu and Hue are the sums of what the ventilation, transmission
                        ' and ground helpers return ByRef. wHiu and wHue are zeroed before each
                        ' call so no helper's output is added twice.
                        Hiu = 0
                        Hue = 0
                        wHiu = 0
                        wHue = 0

                        ' A False from any helper ends the whole function at once, so the
                        ' remaining rooms, zones and buildings are never processed.
                        If Not wVentilazione(xmlZona, xmlAmbiente, wHiu, wHue, wHve, wHve, wHve, wHve, wHve, wHve, 0) Then Exit Function
                        Hiu = Hiu + wHiu
                        Hue = Hue + wHue

                        wHiu = 0
                        wHue = 0
                        If Not wTrasmissione(xmlAmbiente, wHiu, wHue, wArea, wArea, wArea, wArea, 0, 0, Dati_Calcolo) Then Exit Function
                        Hiu = Hiu + wHiu
                        Hue = Hue + wHue

                        wHiu = 0
                        wHue = 0
                        If Not wTerreno(xmlAmbiente, wHiu, wHue, wArea, 0, 0, Dati_Calcolo) Then Exit Function
                        Hiu = Hiu + wHiu
                        Hue = Hue + wHue


                        xmlApportiS.Clear()
                        xmlApportiS.NewChild("Apporti_Solari", Nothing)
                        ApportoSolare_SE_H = Nothing
                        ApportoSolare_SE_C = Nothing

                        ApportoSolare_SE_H = New Double(11) {}
                        ApportoSolare_SE_C = New Double(11) {}

                        If Not wApportiSolari(xmlAmbiente, ApportoSolare_SE_OP_H, ApportoSolare_SE_OP_C, ApportoSolare_SE_OS_H, ApportoSolare_SE_OS_C, ApportoSolare_SE_IU_SH_H, ApportoSolare_SE_IU_SH_C, ApportoSolare_SE_IU_OP_H, ApportoSolare_SE_IU_OP_C, False) Then Exit Function

                        '2013-06-12 non si raddoppiano più le Qsol fornite dall'AP Applicare Duplica serra deve essere false

                        For ei = 0 To 11
                            ' For each month, the room's solar rate per season is the OP
                            ' contribution plus the OS contribution returned by wApportiSolari.
                            ApportoSolare_SE_H(ei) = ApportoSolare_SE_OP_H(ei) + ApportoSolare_SE_OS_H(ei)
                            ApportoSolare_SE_C(ei) = ApportoSolare_SE_OP_C(ei) + ApportoSolare_SE_OS_C(ei)

                        Next

                        ' Only sunspace zones fill wQsol_OPServraH/C. For other zones those arrays
                        ' keep the zeros from the per-zone reset, so their Qsol_os vectors below
                        ' are all zero.
                        If wSerraSolare Then
                            If Not wApportiSolariOpachiSerra(xmlAmbiente, wQsol_OPServraH, wQsol_OPServraC, xmlApportiS.FirstChild(), xmlDC, "", False) Then Exit Function
                        End If


                        ' Per-room results go under the zone node as an Ambiente element with one
                        ' child per season. Each child holds Hue and four 12-month vectors whose
                        ' attribute names come from gMonthDesc.
                        xmlAmbienteSera = xmlVettore.NewChild("Ambiente", Nothing)
                        xmlAmbienteSera.AddAttribute("id", xmlAmbiente.GetAttrValue("id"))


                        xmlApporContSera = xmlAmbienteSera.NewChild("Riscaldamento", Nothing)
                        xmlApporContSera.NewChild("Hue", ReplaceComma(Hiu))


                        ' Monthly gain is the rate times GGMese(ei), rounded to 3 decimals. For
                        ' example, a rate of 10.5 with GGMese(ei) = 31 gives 325.5.
                        For ei = 0 To 11
                            Qsol_M(ei) = Math.Round(ApportoSolare_SE_H(ei) * GGMese(ei), 3)
                        Next

                        xmlCont = xmlApporContSera.NewChild("Qsol", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(Qsol_M(ei)))
                        Next

                        For ei = 0 To 11
                            Qsol_M_OP(ei) = Math.Round(ApportoSolare_SE_OP_H(ei) * GGMese(ei), 3)
                        Next

                        xmlCont = xmlApporContSera.NewChild("Qsol_OP", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(Qsol_M_OP(ei)))
                        Next

                        For ei = 0 To 11
                            Qsol_OSSerra(ei) = Math.Round(wQsol_OPServraH(ei) * GGMese(ei), 3)
                        Next

                        xmlCont = xmlApporContSera.NewChild("Qsol_os", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(Qsol_OSSerra(ei)))
                        Next


                        ' Qxs stores the IU_SH and IU_OP rates summed as returned, with no GGMese
                        ' factor and no rounding. Rounding happens only when the season totals are
                        ' built.
                        xmlCont = xmlApporContSera.NewChild("Qxs", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(ApportoSolare_SE_IU_SH_H(ei) + ApportoSolare_SE_IU_OP_H(ei)))
                        Next

                        xmlApporContSera = xmlAmbienteSera.NewChild("Raffrescamento", Nothing)
                        xmlApporContSera.NewChild("Hue", ReplaceComma(Hue))

                        For ei = 0 To 11
                            Qsol_M(ei) = Math.Round(ApportoSolare_SE_C(ei) * GGMese(ei), 3)
                        Next

                        xmlCont = xmlApporContSera.NewChild("Qsol", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(Qsol_M(ei)))
                        Next

                        For ei = 0 To 11
                            Qsol_M_OP(ei) = Math.Round(ApportoSolare_SE_OP_C(ei) * GGMese(ei), 3)
                        Next

                        xmlCont = xmlApporContSera.NewChild("Qsol_OP", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(Qsol_M_OP(ei)))
                        Next

                        For ei = 0 To 11
                            Qsol_OSSerra(ei) = Math.Round(wQsol_OPServraC(ei) * GGMese(ei), 3)
                        Next

                        xmlCont = xmlApporContSera.NewChild("Qsol_os", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(Qsol_OSSerra(ei)))
                        Next

                        xmlCont = xmlApporContSera.NewChild("Qxs", Nothing)
                        For ei = 0 To 11
                            xmlCont.AddAttribute(gMonthDesc(ei), ReplaceComma(ApportoSolare_SE_IU_SH_C(ei) + ApportoSolare_SE_IU_OP_C(ei)))
                        Next

                        xmlAmbiente = xmlAmbiente.NextSibling
                    End While


                    ' Internal gains are computed once per zone, after all rooms, giving a single
                    ' heating rate and a single cooling rate for the whole zone.
                    If Not wApportiInterni(xmlZona, wQint_liquidoH, wQint_liquidoC, wArea, wArea) Then Exit Function


                    If wSerraSolare Then
                        ' For non-sunspace zones these outputs are not refreshed, but they are
                        ' also never written for such zones.
                        Call parametriSolariInvolucroSerra(xmlZona, wFFeH, wFFeC, wgeH, wgeC, twFsheMedH, twFsheMedC)
                    End If

                    ' Each season pass sums this zone's room nodes into one season node, which is
                    ' appended to xmlVettore after the rooms.
                    For ontz = 1 To 2 'RISCALDAMENTO = 1; RAFFRESCAMENTO = 2

                        Qint_liquido = Nothing
                        Qsol_liquido_ApportoSolareC = Nothing
                        Qsol_op_liquido_ApportoSolareC = Nothing
                        Qsol_os_liquido_ApportoSolareC = Nothing
                        Qxs_liquido_ApportoSolareC = Nothing

                        ' Despite its name, Qsol_liquido_ApportoSolareC holds the summed solar
                        ' gains for whichever season ontz selects.
                        Qint_liquido = New Double(11) {}
                        Qsol_liquido_ApportoSolareC = New Double(11) {}
                        Qsol_op_liquido_ApportoSolareC = New Double(11) {}
                        Qsol_os_liquido_ApportoSolareC = New Double(11) {}
                        Qxs_liquido_ApportoSolareC = New Double(11) {}

                        ' Hiu is reused here as the running total of the rooms' stored Hue values
                        ' for the season.
                        Hiu = 0

                        wStringa = IIf(ontz = 1, "Riscaldamento", "Raffrescamento")
                        xmlAmbienteZnz = xmlVettore.FindChild("Ambiente")
                        While Not xmlAmbienteZnz Is Nothing
                            ' The Tag test skips season totals appended after the rooms. For
                            ' example, during the cooling pass it skips the Riscaldamento node
                            ' added by the heating pass.
                            If xmlAmbienteZnz.Tag = "Ambiente" Then

                                wStringa = IIf(ontz = 1, "Riscaldamento", "Raffrescamento")
                                xmlAmbienteSera = xmlAmbienteZnz.FindChild(wStringa)

                                If Not xmlAmbienteSera Is Nothing Then
                                    Hiu = Hiu + LoadNum(xmlAmbienteSera.FindChild("Hue").Content)

                                    xmlCont = xmlAmbienteSera.FindChild("Qsol")

                                    For ei = 0 To 11
                                        ' Attributes are read by position, so month ei depends on
                                        ' the 12 attributes having been written in month order, as
                                        ' the room loop does.
                                        Qsol_liquido_ApportoSolareC(ei) = Qsol_liquido_ApportoSolareC(ei) + LoadNum(xmlCont.GetAttributeValue(ei))
                                    Next
                                    xmlCont = xmlAmbienteSera.FindChild("Qsol_OP")
                                    For ei = 0 To 11
                                        Qsol_op_liquido_ApportoSolareC(ei) = Qsol_op_liquido_ApportoSolareC(ei) + LoadNum(xmlCont.GetAttributeValue(ei))
                                    Next

                                    xmlCont = xmlAmbienteSera.FindChild("Qsol_os")
                                    For ei = 0 To 11
                                        Qsol_os_liquido_ApportoSolareC(ei) = Qsol_os_liquido_ApportoSolareC(ei) + LoadNum(xmlCont.GetAttributeValue(ei))
                                    Next

                                    xmlCont = xmlAmbienteSera.FindChild("Qxs")
                                    For ei = 0 To 11
                                        ' Qxs values are rounded to 3 decimals here, as they are
                                        ' read, because the room loop stored them unrounded.
                                        Qxs_liquido_ApportoSolareC(ei) = Qxs_liquido_ApportoSolareC(ei) + Math.Round(LoadNum(xmlCont.GetAttributeValue(ei)), 3)
                                    Next

                                End If
                            End If
                            xmlAmbienteZnz = xmlAmbienteZnz.NextSibling
                        End While

                        ' Monthly internal gain is the zone rate times wGGMese times GGMese(ei),
                        ' rounded to 3 decimals. For example, a rate of 100 with GGMese 31 gives
                        ' 100 × 0.0864 × 31 = 267.84.
                        For ei = 0 To 11
                            wFattoreMese = wGGMese * GGMese(ei)
                            If ontz = 1 Then
                                Qint_liquido(ei) = Math.Round(wQint_liquidoH * wFattoreMese, 3)
                            Else
                                Qint_liquido(ei) = Math.Round(wQint_liquidoC * wFattoreMese, 3)
                            End If
                        Next

                        ' The season name comes from the wStringa set at the start of this pass.
                        xmlAmbienteSera = xmlVettore.NewChild(wStringa, Nothing)

                        xmlAmbienteSera.NewChild("Hue", ReplaceComma(Hiu))
                        XMLSaveArray12N(xmlAmbienteSera, "Qint", Qint_liquido)
                        XMLSaveArray12N(xmlAmbienteSera, "Qsol", Qsol_liquido_ApportoSolareC)
                        XMLSaveArray12N(xmlAmbienteSera, "Qsol_OP", Qsol_op_liquido_ApportoSolareC)
                        XMLSaveArray12N(xmlAmbienteSera, "Qsol_os", Qsol_os_liquido_ApportoSolareC)
                        XMLSaveArray12N(xmlAmbienteSera, "Qxs", Qxs_liquido_ApportoSolareC)

                        ' Sunspace zones also carry the Ff ratio, g value and monthly Fsh from
                        ' parametriSolariInvolucroSerra, taken for the season of this pass.
                        If wSerraSolare Then

                            If ontz = 1 Then

                                xmlAmbienteSera.NewChild("Ff", ReplaceComma(wFFeH))
                                xmlAmbienteSera.NewChild("g", ReplaceComma(wgeH))
                                XMLSaveArray12N(xmlAmbienteSera, "Fsh", twFsheMedH)

                            Else

                                xmlAmbienteSera.NewChild("Ff", ReplaceComma(wFFeC))
                                xmlAmbienteSera.NewChild("g", ReplaceComma(wgeC))
                                XMLSaveArray12N(xmlAmbienteSera, "Fsh", twFsheMedC)

                            End If
                        End If
                        ' The zone id is matched against the id_ue (room idu) of the pair-grouped
                        ' rows. When several conditioned zones share it, the Area comes from the
                        ' first matching row only.
                        xmlZna = xmlZnzIU.SearchForAttribute(Nothing, "Zona", "id_ue", xmlZona.GetAttrValue("id"))
                        wAreaOrig = LoadNum(XMLValueFromPath(xmlZna, wStringa & "|Area"))
                        xmlAmbienteSera.NewChild("Area", ReplaceComma(wAreaOrig))

                    Next

                    xmlZona = xmlZona.NextSibling
                End While

            End If
            xmlEdificio = xmlEdificio.NextSibling
        End While


        ' Third pass: the IU rows are regrouped by room idu alone, summing Hiu across conditioned
        ' zones. For example, U5 with Hiu 3 from Z1 and 2 from Z2 becomes one Zona id U5 with Hiu
        ' 5.
        Dim xmlVettoreIU As New Xml

        xmlZonaIU_Ambiente = xmlZonaIU.FindChild("IU|Zona")
        While Not xmlZonaIU_Ambiente Is Nothing

            xmlAmbienteIU = xmlZonaIU_Ambiente.FindChild("Ambiente")

            While Not xmlAmbienteIU Is Nothing

                Ambiente = xmlAmbienteIU.GetAttrValue("idu")

                ' Every IU row must contain both season Hiu nodes, because .Content is read
                ' straight from the FindChild result.
                sHiu_Riscaldamento = xmlAmbienteIU.FindChild("Riscaldamento|Hiu").Content
                sHiu_Raffrescamento = xmlAmbienteIU.FindChild("Raffrescamento|Hiu").Content

                xmlZna = xmlVettoreIU.SearchForAttribute(Nothing, "Zona", "id", Ambiente)

                If xmlZna Is Nothing Then
                    xmlAmbienteZnz = xmlVettoreIU.NewChild("Zona", Nothing)
                    xmlAmbienteZnz.AddAttribute("id", Ambiente)
                    xmlAmbienteZnz.NewChild("Riscaldamento", Nothing).NewChild("Hiu", sHiu_Riscaldamento)
                    xmlAmbienteZnz.NewChild("Raffrescamento", Nothing).NewChild("Hiu", sHiu_Raffrescamento)
                Else

                    Hiu_Riscaldamento = LoadNum(xmlZna.FindChild("Riscaldamento|Hiu").Content)
                    Hiu_Raffrescamento = LoadNum(xmlZna.FindChild("Raffrescamento|Hiu").Content)

                    Hiu_Riscaldamento = Hiu_Riscaldamento + LoadNum(sHiu_Riscaldamento)
                    Hiu_Raffrescamento = Hiu_Raffrescamento + LoadNum(sHiu_Raffrescamento)

                    xmlZna.FindChild("Riscaldamento").UpdateChildContent("Hiu", ReplaceComma(Hiu_Riscaldamento))
                    xmlZna.FindChild("Raffrescamento").UpdateChildContent("Hiu", ReplaceComma(Hiu_Raffrescamento))
                End If

                xmlAmbienteIU = xmlAmbienteIU.NextSibling

            End While

            xmlZonaIU_Ambiente = xmlZonaIU_Ambiente.NextSibling

        End While

        xmlZna = xmlVettoreIU.FindChild("Zona")

        While Not xmlZna Is Nothing

            ' Each regrouped zone is matched by id to the zone built in the second pass. A match
            ' brings in that zone's Serra_Solare flag and its season totals.
            xmlAmbienteZnz = xmlApportiI_SE.SearchForAttribute(Nothing, "Zona", "id", xmlZna.GetAttrValue("id"))

            If Not xmlAmbienteZnz Is Nothing Then
                XMLCopyTree(xmlAmbienteZnz.FindChild("Serra_Solare"), xmlZna)

                xmlAmbienteSera = xmlZna.FindChild("Riscaldamento")
                ' The copied season children follow the existing Hiu, with Hue first. Hue
                ' therefore sits at index 1, and the btrx added below goes right after it.
                XMLCopyChildTree(xmlAmbienteZnz.FindChild("Riscaldamento"), xmlAmbienteSera)

                Hiu_Riscaldamento = LoadNum(xmlAmbienteSera.FindChild("Hiu").Content)
                Hue_Riscaldamento = LoadNum(xmlAmbienteSera.FindChild("Hue").Content)
                BTR = 0

                ' btrx = Hue / (Hiu + Hue), rounded to 3 decimals, and 0 when Hue is not positive.
                ' For example, Hiu 4 and Hue 12 give 0.75.
                If Hue_Riscaldamento > 0 Then
                    BTR = Math.Round(Hue_Riscaldamento / (Hiu_Riscaldamento + Hue_Riscaldamento), 3)
                End If
                xmlAmbienteSera.NewChildAfter(1, "btrx", ReplaceComma(BTR))

                xmlAmbienteSera = xmlZna.FindChild("Raffrescamento")
                XMLCopyChildTree(xmlAmbienteZnz.FindChild("Raffrescamento"), xmlAmbienteSera)

                Hiu_Raffrescamento = LoadNum(xmlAmbienteSera.FindChild("Hiu").Content)
                Hue_Raffrescamento = LoadNum(xmlAmbienteSera.FindChild("Hue").Content)
                BTR = 0

                If Hue_Raffrescamento > 0 Then
                    BTR = Math.Round(Hue_Raffrescamento / (Hiu_Raffrescamento + Hue_Raffrescamento), 3)
                End If
                xmlAmbienteSera.NewChildAfter(1, "btrx", ReplaceComma(BTR))


            Else
                ' Zones with no second-pass counterpart get Zero placeholders for each season.
                ' wQint_Rif is only declared, so its 12 entries are all 0. No Serra_Solare node is
                ' added, so the sunspace pass skips these zones.
                For ontz = 1 To 2 'RISCALDAMENTO = 1; RAFFRESCAMENTO = 2

                    wStringa = IIf(ontz = 1, "Riscaldamento", "Raffrescamento")
                    xmlAmbienteSera = xmlZna.FindChild(wStringa)

                    xmlAmbienteSera.NewChild("Hiu", Zero)
                    xmlAmbienteSera.NewChild("btrx", Zero)
                    xmlAmbienteSera.NewChild("Hue", Zero)
                    XMLSaveArray12N(xmlAmbienteSera, "Qint", wQint_Rif)
                    XMLSaveArray12N(xmlAmbienteSera, "Qsol", wQint_Rif)

                Next
            End If

            ' When present, Serra_Solare is inserted before the first child, so it comes before
            ' the season nodes in the output.
            xmlSerraSolare = xmlZna.FindChild("Serra_Solare")
            If Not xmlSerraSolare Is Nothing Then
                xmlZna.InsertChildTreeBefore(0, xmlSerraSolare)
            End If

            xmlZna = xmlZna.NextSibling

        End While


        xmlZna = xmlVettoreIU.FindChild("Zona")
        While Not xmlZna Is Nothing

            ' Fourth pass, sunspace zones only. For each season, Hptot combines Hiu and Hue in
            ' series, 1/(1/Hiu + 1/Hue), rounded to 4 decimals; for example, Hiu 4 and Hue 12 give
            ' 3. The result stays 0 unless both are positive.
            If XMLValueFromPath(xmlZna, "Serra_Solare") = "True" Then
                For ontz = 1 To 2 'RISCALDAMENTO = 1; RAFFRESCAMENTO = 2

                    wStringa = IIf(ontz = 1, "Riscaldamento", "Raffrescamento")
                    xmlAmbienteZnz = xmlZna.FindChild(wStringa)

                    Hpe = 0
                    Hptot = 0
                    ' The Riscaldamento-named variables are reused for both seasons; their values
                    ' come from whichever season node wStringa selects. Area exists here because
                    ' only matched zones carry Serra_Solare.
                    Hiu_Riscaldamento = LoadNum(xmlAmbienteZnz.FindChild("Hiu").Content)
                    Hue_Riscaldamento = LoadNum(xmlAmbienteZnz.FindChild("Hue").Content)
                    wAreaOrig = LoadNum(xmlAmbienteZnz.FindChild("Area").Content)

                    If (Hiu_Riscaldamento > 0 And Hue_Riscaldamento > 0) Then
                        Hptot = Math.Round(1 / (1 / Hiu_Riscaldamento + 1 / Hue_Riscaldamento), 4)
                    End If

                    If (wAreaOrig > 0 And Hue_Riscaldamento > 0) Then
                        ' Hpe uses the same series formula with Area × 7.692307692307692 in place
                        ' of Hiu. For example, Area 10 and Hue 12 give 1/(1/76.923 + 1/12) ≈
                        ' 10.3806.
                        Hpe = Math.Round(1 / (1 / (wAreaOrig * 7.692307692307692) + 1 / Hue_Riscaldamento), 4)
                    End If

                    xmlAmbienteZnz.NewChild("Hptot", ReplaceComma(Hptot))
                    xmlAmbienteZnz.NewChild("Hpe", ReplaceComma(Hpe))

                Next

            End If

            xmlZna = xmlZna.NextSibling

        End While

        ' Only the merged, regrouped tree becomes xmlZoneNonClimatizzate. The working trees are
        ' released afterwards.
        Call XMLCopyChildTree(xmlVettoreIU, xmlZoneNonClimatizzate)

        xmlApportiS = Nothing
        xmlZonaIU = Nothing
        xmlApportiI_SE = Nothing

        xmlVettoreIU = Nothing
        xmlZonaIU = Nothing

        cZone_Non_Climatizzate = True

    End Function


    ''' <summary>
    ''' Scans the zone's external elements whose adjoining-space acronym is "D" and whose component
    ''' acronym is "TR". Per season it derives Ff = Σ(Valore − glass area) / ΣValore, a
    ''' glass-area-weighted mean g and a weighted mean monthly shading factor. The defaults (Ff 0, g
    ''' 1, Fsh 1) stay when nothing matches.
    ''' </summary>
    Private Sub parametriSolariInvolucroSerra(ByVal pZona As Xml, ByRef pFFeH As Double, ByRef pFFeC As Double, ByRef pgeH As Double, ByRef pgeC As Double, ByRef pFsheH() As Double, ByRef pFsheC() As Double)

        Dim xmlAmbiente As Xml
        Dim xmlElemento As Xml

        Dim totSeH As Double
        Dim totSeC As Double
        Dim FFe_totH As Double
        Dim FFe_totC As Double
        Dim superficie As Double
        Dim gValue As Double

        Dim Fhor(11) As Single
        Dim Fov(11) As Single
        Dim Ffin(11) As Single

        Dim ei As Integer


        ' MediaFatt and MediaFsh collect the heating samples, and MediaFatt1 and MediaFsh1 the
        ' cooling ones. Each month has its own shading averager, so the twelve slots must each be
        ' created before use.
        Dim MediaFatt As New clsMedia
        Dim MediaFatt1 As New clsMedia
        Dim MediaFsh(11) As clsMedia
        Dim MediaFsh1(11) As clsMedia
        MediaFsh(0) = New clsMedia
        MediaFsh(1) = New clsMedia
        MediaFsh(2) = New clsMedia
        MediaFsh(3) = New clsMedia
        MediaFsh(4) = New clsMedia
        MediaFsh(5) = New clsMedia
        MediaFsh(6) = New clsMedia
        MediaFsh(7) = New clsMedia
        MediaFsh(8) = New clsMedia
        MediaFsh(9) = New clsMedia
        MediaFsh(10) = New clsMedia
        MediaFsh(11) = New clsMedia
        MediaFsh1(0) = New clsMedia
        MediaFsh1(1) = New clsMedia
        MediaFsh1(2) = New clsMedia
        MediaFsh1(3) = New clsMedia
        MediaFsh1(4) = New clsMedia
        MediaFsh1(5) = New clsMedia
        MediaFsh1(6) = New clsMedia
        MediaFsh1(7) = New clsMedia
        MediaFsh1(8) = New clsMedia
        MediaFsh1(9) = New clsMedia
        MediaFsh1(10) = New clsMedia
        MediaFsh1(11) = New clsMedia

        pFFeH = 0
        pFFeC = 0
        pgeH = 1
        pgeC = 1
        For ei = 0 To 11
            pFsheH(ei) = 1
            pFsheC(ei) = 1
        Next

        Dim wRiscaldamento As Boolean

        xmlAmbiente = pZona.FindChild("Ambienti|Ambiente")
        While Not xmlAmbiente Is Nothing

            xmlElemento = xmlAmbiente.FindChild("Elementi|Esterno|Elemento")
            While Not xmlElemento Is Nothing
                ' Elements without children are skipped; for the rest, both acronym nodes must
                ' exist. Under Option Compare Text the "D", "TR" and "True" tests ignore case.
                If xmlElemento.NumChildren > 0 Then
                    If xmlElemento.FindChild("Ambiente_confinante|Acronimo").Content = "D" Then

                        If xmlElemento.FindChild("Tipo_Di_Componente|Acronimo").Content = "TR" Then

                            If xmlElemento.GetChildContent("Riscaldamento") = "True" Then
                                wRiscaldamento = True

                                superficie = LoadNum(xmlElemento.FindChild("Superficie_Vetro_Totale|Riscaldamento").Content)
                                ' Valore minus the glass area adds to totSeH and the glass area
                                ' adds to FFe_totH, so their combined sum equals the total Valore.
                                ' For example, Valore 10 with glass 8 adds 2 and 8.
                                totSeH = totSeH + LoadNum(xmlElemento.FindChild("Valore|Riscaldamento").Content) - superficie

                                FFe_totH = FFe_totH + superficie

                                gValue = LoadNum(xmlElemento.FindChild("Trasmittanza_Energia_Solare|Ggl").Content)
                                If gValue > 0 Then
                                    ' Only positive g values enter the mean, each weighted by the
                                    ' element's glass area for the season.
                                    MediaFatt.addWeighted(gValue, superficie)
                                End If

                                ' The monthly shading factor is Fhor × Fov × Ffin, read from the
                                ' arrays after this call. The same three arrays are reused for
                                ' every element and season.
                                Call fattoriDiOmbreggiaturaElemento(xmlElemento, Fhor, Fov, Ffin)

                                For ei = 0 To 11
                                    MediaFsh(ei).addWeighted(Fhor(ei) * Fov(ei) * Ffin(ei), superficie)

                                Next

                            End If

                            If xmlElemento.GetChildContent("Raffrescamento") = "True" Then

                                ' Both the heating and cooling branches set wRiscaldamento, so it
                                ' only records that some element matched in either season.
                                wRiscaldamento = True

                                superficie = LoadNum(xmlElemento.FindChild("Superficie_Vetro_Totale|Raffrescamento").Content)
                                totSeC = totSeC + LoadNum(xmlElemento.FindChild("Valore|Raffrescamento").Content) - superficie

                                FFe_totC = FFe_totC + superficie

                                gValue = LoadNum(xmlElemento.FindChild("Trasmittanza_Energia_Solare|Ggl").Content)
                                If gValue > 0 Then
                                    MediaFatt1.addWeighted(gValue, superficie)
                                End If
                                Call fattoriDiOmbreggiaturaElemento(xmlElemento, Fhor, Fov, Ffin)

                                For ei = 0 To 11
                                    MediaFsh1(ei).addWeighted(Fhor(ei) * Fov(ei) * Ffin(ei), superficie)
                                Next

                            End If

                        End If

                    End If
                End If
                xmlElemento = xmlElemento.NextSibling
            End While

            xmlAmbiente = xmlAmbiente.NextSibling
        End While

        pFFeH = 0
        pFFeC = 0

        ' Ff = totSe / (FFe_tot + totSe), rounded to 3 decimals, and computed only when there is
        ' glass area. In the example above, 2 / (8 + 2) = 0.2.
        superficie = FFe_totH + totSeH

        If superficie > 0 And FFe_totH > 0 Then
            pFFeH = Math.Round(totSeH / superficie, 3)
        End If

        superficie = FFe_totC + totSeC

        If superficie > 0 And FFe_totC > 0 Then
            pFFeC = Math.Round(totSeC / superficie, 3)
        End If

        ' Once any element has matched in either season, the weighted g and Fsh means replace the
        ' defaults of 1 for both seasons.
        If wRiscaldamento Then

            pgeH = Math.Round(MediaFatt.weightedMean(), 3)
            pgeC = Math.Round(MediaFatt1.weightedMean(), 3)

            For ei = 0 To 11
                pFsheH(ei) = Math.Round(MediaFsh(ei).weightedMean(), 3)
                pFsheC(ei) = Math.Round(MediaFsh1(ei).weightedMean(), 3)
            Next

        End If

    End Sub

End Module
