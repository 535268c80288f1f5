' Computes a zone's heat-transfer coefficients and heat gains from Chilkat XML trees. The results
' go into ByRef accumulators, month arrays and a totaliser, and cover four things: transmission
' toward unconditioned and adjacent spaces, internal gains, gains passed on by unconditioned zones
' and sunspaces, and the day-by-day span of the cooling season. Several routines read module-level
' state: the unconditioned-zone trees xmlZoneNonClimatizzate and xmlZoneNonClimatizzate_IU, the
' daily outdoor temperatures in aTaeday, and the flag initDatiAnnualiTemperatura. Those trees must
' be loaded before the transmission and transferred-gain routines run. wHu and wHa add to the
' values the caller passes in and never reset them, whereas wApportiInterni and wApportiU start
' from zero. Option Compare Text makes every string test here case-insensitive, including the
' Select Case on acronyms and the "True" checks.
Option Compare Text

Partial Module mTrasmissione

    ''' <summary>
    ''' Walks the elements under Elementi|Non_Climatizzato and adds to five caller-owned totals:
    ''' pHuH and pHuC (heating and cooling transmission toward unconditioned spaces), Ht (the
    ''' heating part of elements whose Ht child is "True"), and sd and s (sums of
    ''' Valore|Riscaldamento for non-PT elements, with s limited to Ht elements). Only elements
    ''' bordering "U" or "SS" contribute. Nothing is reset, so the caller must zero the totals
    ''' first. The shown code has no early exit, so the function always returns True.
    ''' </summary>
    Private Function wHu(ByVal xmlIn As Chilkat.Xml, _
                         ByRef pHuH As Double, _
                         ByRef pHuC As Double, _
                         ByRef sd As Single, _
                         ByRef Ht As Double, _
                         ByRef s As Double) As Boolean

        Dim xml As Chilkat.Xml

        Dim sngHu As Double
        Dim sngHui As Double
        Dim sngHiu_NC As Double
        Dim b_uNoFisso As Single
        Dim a_area As Double
        Dim btrx As String
        Dim hu_Analitico As Double
        Dim xmlElementi As Chilkat.Xml
        Dim xmlzu As Chilkat.Xml
        Dim Riscaldamento As Boolean
        Dim Raffrescamento As Boolean
        Dim tipo_acr As String
        Dim Livello As Integer
        Dim btrxValue As Single
        Dim Trasmittanza As Double
        Dim Hiu As Double
        Dim dMaggiorazione As Double
        Dim sngHiu_u As Double

        ' The loop visits this node and each following sibling in document order until NextSibling
        ' returns Nothing. Nodes without children are skipped.
        xmlElementi = mFunctionXml.XMLPointerToPath(xmlIn, "Elementi|Non_Climatizzato|Elemento")

        Do Until xmlElementi Is Nothing
            If xmlElementi.NumChildren > 0 Then

                Select Case mFunctionXml.XMLValueFromPath(xmlElementi, "Ambiente_confinante|Acronimo")
                    Case "U"
                        ' Riscaldamento and Raffrescamento are Booleans filled from child text, so
                        ' these children must hold text that VB can convert to Boolean.
                        Riscaldamento = xmlElementi.GetChildContent("Riscaldamento")
                        Raffrescamento = xmlElementi.GetChildContent("Raffrescamento")
                        tipo_acr = mFunctionXml.XMLValueFromPath(xmlElementi, "Tipo_Di_Componente|Acronimo")
                        Livello = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Livello"))
                        ' A level-0 element heads a group. Level-1 elements that follow a head
                        ' have their transmittance folded into the head's analytic calculation,
                        ' and when the outer loop reaches them they only feed sd and s (the
                        ' Livello = 1 branch below).
                        If Livello = "0" Then
                            'N.B. 'b_uNoFisso' viene utilizzata indiscriminatamente per 
                            'elementi finestrati e non finestrati per i quali lo schema di
                            'compilazione minimale non richiede la compilazione dei dati
                            'de riempimento dei vuoti
                            b_uNoFisso = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Valore|Riscaldamento"))
                            ' PT components are kept out of s and sd, but they still contribute
                            ' transmittance in the branches below.
                            If tipo_acr <> "PT" Then
                                If Riscaldamento Then
                                    If mFunctionXml.XMLValueFromPath(xmlElementi, "Ht") = "True" Then
                                        s = s + b_uNoFisso
                                    End If
                                    sd = sd + b_uNoFisso
                                End If

                            End If

                            'calcolo Hiu dei finestrati
                            btrx = mFunctionXml.XMLValueFromPath(xmlElementi, "Fattore_Di_Correzione_Btrx|Origine_Dei_Dati|Descrizione")
                            ' The correction factor comes from one of three sources. "Analitico"
                            ' computes btrx here from the element's own data. "Zona non
                            ' climatizzata" takes the btrx stored on the referenced unconditioned
                            ' zone. Any other description, including an empty one, adds the
                            ' precomputed Invernale|Hu and Estivo|Hu without a factor.
                            If btrx = "Analitico" Then
                                'il fattore btrx deve essere calcolato elemento per elemento sommando i contributi 
                                'dei finestrati e del non fisso
                                sngHui = 0
                                sngHiu_NC = 0
                                ' The head's contribution is Valore × Trasmittanza_Termica for
                                ' each service. For example, a value of 10 and a transmittance of
                                ' 2 give 20 in sngHui.
                                hu_Analitico = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Trasmittanza_Termica"))
                                If xmlElementi.GetChildContent("Riscaldamento") Then
                                    Hiu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Valore|Riscaldamento"))
                                    Hiu = Hiu * hu_Analitico
                                    sngHui = sngHui + Hiu
                                End If
                                If xmlElementi.GetChildContent("Raffrescamento") Then
                                    Hiu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Valore|Raffrescamento"))
                                    Hiu = Hiu * hu_Analitico
                                    sngHiu_NC = sngHiu_NC + Hiu
                                End If
                                'cumula l'apporto degli eventuali elementi con maggiorazione al fattore f
                                xml = xmlElementi
                                ' Scans the siblings right after the head and stops at the first
                                ' one that is not a level-1 "U" element. Each accepted sibling's
                                ' transmittance is raised by its Maggiorazione percentage: 1.5
                                ' with 10 becomes 1.65. Its value × transmittance is then added
                                ' per service.
                                xml = xml.NextSibling()
                                Do Until xml Is Nothing
                                    If Not (mFunctionXml.XMLValueFromPath(xml, "Ambiente_confinante|Acronimo") = "U" _
                                        AndAlso mFunctionXml.XMLValueFromPath(xml, "Livello") = "1") Then
                                        Exit Do
                                    End If
                                    hu_Analitico = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Trasmittanza_Termica"))
                                    dMaggiorazione = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Maggiorazione|Valore"))
                                    ' A sibling with transmittance of zero or less adds nothing,
                                    ' whatever its surcharge.
                                    If hu_Analitico > 0 Then
                                        If dMaggiorazione > 0 Then
                                            hu_Analitico = hu_Analitico + hu_Analitico * dMaggiorazione / 100
                                        End If
                                        If xml.GetChildContent("Riscaldamento") Then
                                            Hiu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Valore|Riscaldamento"))
                                            Hiu = Hiu * hu_Analitico
                                            sngHui = sngHui + Hiu
                                        End If
                                        If xml.GetChildContent("Raffrescamento") Then
                                            Hiu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Valore|Raffrescamento"))
                                            Hiu = Hiu * hu_Analitico
                                            sngHiu_NC = sngHiu_NC + Hiu
                                        End If
                                    End If
                                    xml = xml.NextSibling()
                                Loop
                                '
                                'calcolo la trasmittanza globale sommando il contributo dei divisori confinanti 
                                '
                                sngHiu_u = 0
                                ' Sums transmittance × Superficie over the divider entries,
                                ' starting at the first one found by the path and continuing
                                ' through its following siblings. Together with the ventilation
                                ' term below, this gives the unconditioned space's loss toward
                                ' outside.
                                xml = mFunctionXml.XMLPointerToPath(xmlElementi, "Fattore_Di_Correzione_Btrx|Elementi_Divisori_Tra_Ambiente_Non_Climatizzato_Ed_Esterno")
                                Do Until xml Is Nothing
                                    Trasmittanza = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Trasmittanza_Termica"))
                                    sngHiu_u = sngHiu_u + (Trasmittanza * mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Superficie")))
                                    xml = xml.NextSibling
                                Loop
                                '
                                'Calcola il termine 1200*Volume/3600
                                '
                                Hiu = PaCa * mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Fattore_Di_Correzione_Btrx|Tasso_Ricambio_Aria"))
                                Hiu = Hiu * mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Fattore_Di_Correzione_Btrx|Volume"))
                                sngHiu_u = sngHiu_u + (Hiu / 3600)

                                'calcola il fattore btrx cumulandolo a Hu
                                If Riscaldamento Then
                                    ' btrx = Hue / (Hiu + Hue). For example, sngHui 20 and
                                    ' sngHiu_u 60 give btrx 0.75, which adds 15 to pHuH (and to Ht
                                    ' when flagged). If both sums are zero, the Double division
                                    ' yields NaN, which then carries into the totals.
                                    btrxValue = CSng(sngHiu_u / (sngHui + sngHiu_u))
                                    If mFunctionXml.XMLValueFromPath(xmlElementi, "Ht") = "True" Then
                                        Ht = Ht + (sngHui * btrxValue)
                                    End If
                                    pHuH = pHuH + (sngHui * btrxValue)
                                End If
                                If Raffrescamento Then
                                    ' Cooling uses its own Hiu sum with the same Hue, so its btrx
                                    ' can differ from the heating one.
                                    btrxValue = CSng(sngHiu_u / (sngHiu_NC + sngHiu_u))
                                    pHuC = pHuC + (sngHiu_NC * btrxValue)
                                End If


                            ElseIf btrx = "Zona non climatizzata" Then
                                'btrx della zona non climatizzata : deve essere assunto dal btrx 
                                'della zona climatizzata e temperatura interna della climatizzata
                                'l'Hui del non fisso puo' essere recuperato dal database
                                'l'Hui del vetro puo' essere cumulato in questa procedura
                                Dim idu As String
                                ' idu is matched against the id attribute of a Zona in the
                                ' module-level xmlZoneNonClimatizzate. If that tree is Nothing,
                                ' the element adds nothing at all. If the zone is not found, btrx
                                ' stays 0 and the products added are zero.
                                idu = mFunctionXml.XMLValueFromPath(xmlElementi, "Fattore_Di_Correzione_Btrx|Zona_Non_Climatizzata")
                                If Not xmlZoneNonClimatizzate Is Nothing Then
                                    xmlzu = xmlZoneNonClimatizzate.SearchForAttribute(xmlZoneNonClimatizzate, "Zona", "id", idu)
                                    btrxValue = 0
                                    If Not xmlzu Is Nothing Then
                                        btrxValue = CSng(mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlzu, "Riscaldamento|btrx")))
                                    End If
                                    ' Here Hiu is read precomputed from Invernale|Hiu rather than
                                    ' calculated, and is scaled by the zone's heating btrx.
                                    Hiu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Invernale|Hiu"))
                                    If Riscaldamento Then
                                        If mFunctionXml.XMLValueFromPath(xmlElementi, "Ht") = "True" Then
                                            Ht = Ht + (Hiu * btrxValue)
                                        End If
                                        pHuH = pHuH + (Hiu * btrxValue)
                                    End If
                                    btrxValue = 0
                                    If Not xmlzu Is Nothing Then
                                        btrxValue = CSng(mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlzu, "Raffrescamento|btrx")))
                                    End If
                                    Hiu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Estivo|Hiu"))
                                    If Raffrescamento Then
                                        pHuC = pHuC + (Hiu * btrxValue)
                                    End If
                                End If
                            Else
                                'determina la somma delle trasmittanze
                                If Riscaldamento Then
                                    ' The precomputed Hu already includes any correction, so it is
                                    ' added as it is.
                                    sngHu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Invernale|Hu"))
                                    If mFunctionXml.XMLValueFromPath(xmlElementi, "Ht") = "True" Then
                                        Ht = Ht + sngHu
                                    End If
                                    pHuH = pHuH + sngHu
                                End If
                                If Raffrescamento Then
                                    sngHu = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Estivo|Hu"))
                                    pHuC = pHuC + sngHu
                                End If
                            End If
                        ElseIf Livello = "1" Then
                            'N.B. 'b_uNoFisso' viene utilizzata indiscriminatamente per 
                            'elementi finestrati e non finestrati per i quali lo schema di
                            'compilazione minimale non richiede la compilazione dei dati
                            'de riempimento dei vuoti
                            b_uNoFisso = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Valore|Riscaldamento"))
                            ' Level-1 "U" elements reach only this step. Their transmission was
                            ' already counted when their level-0 head was processed.
                            If tipo_acr <> "PT" Then
                                If Riscaldamento Then
                                    If mFunctionXml.XMLValueFromPath(xmlElementi, "Ht") = "True" Then
                                        s = s + b_uNoFisso
                                    End If
                                    sd = sd + b_uNoFisso
                                End If
                            End If

                        End If
                    ' "SS" elements border a sunspace. Only level-0 elements are handled, and
                    ' level-1 "SS" siblings enter only through calcolo_Hiu_Area_vs_NC.
                    Case "SS"
                        'trasferimento
                        Riscaldamento = xmlElementi.GetChildContent("Riscaldamento")
                        Raffrescamento = xmlElementi.GetChildContent("Raffrescamento")
                        tipo_acr = mFunctionXml.XMLValueFromPath(xmlElementi, "Tipo_Di_Componente|Acronimo")
                        Livello = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Livello"))
                        If Livello = "0" Then
                            ' For sunspaces, the unconditioned zone id comes from
                            ' Serra_Solare|Descrizione and is matched against Zona id in
                            ' xmlZoneNonClimatizzate.
                            btrx = mFunctionXml.XMLValueFromPath(xmlElementi, "Serra_Solare|Descrizione")
                            If Not xmlZoneNonClimatizzate Is Nothing Then
                                xmlzu = xmlZoneNonClimatizzate.SearchForAttribute(xmlZoneNonClimatizzate, "Zona", "id", btrx)
                                btrxValue = 0
                                If Not xmlzu Is Nothing Then
                                    btrxValue = CSng(mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlzu, "Riscaldamento|btrx")))
                                End If
                                ' Recomputes Hiu for this head and its following level-1 "SS"
                                ' siblings for the heating service. The value is computed even
                                ' when Riscaldamento is False, but it is added only when it is
                                ' True.
                                Call calcolo_Hiu_Area_vs_NC(xmlElementi, "Riscaldamento", "SS", Hiu, a_area)
                                If Riscaldamento Then
                                    If mFunctionXml.XMLValueFromPath(xmlElementi, "Ht") = "True" Then
                                        Ht = Ht + (Hiu * btrxValue)
                                    End If
                                    pHuH = pHuH + (Hiu * btrxValue)
                                End If
                                btrxValue = 0
                                If Not xmlzu Is Nothing Then
                                    btrxValue = CSng(mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlzu, "Raffrescamento|btrx")))
                                End If
                                ' Hiu is overwritten with the cooling-service sum before it is
                                ' multiplied by the zone's cooling btrx.
                                Call calcolo_Hiu_Area_vs_NC(xmlElementi, "Raffrescamento", "SS", Hiu, a_area)
                                If Raffrescamento Then
                                    pHuC = pHuC + (Hiu * btrxValue)
                                End If
                            End If

                            ' The sd and s updates for sunspace elements run even when
                            ' xmlZoneNonClimatizzate is Nothing.
                            b_uNoFisso = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlElementi, "Valore|Riscaldamento"))
                            If tipo_acr <> "PT" Then
                                If Riscaldamento Then
                                    If mFunctionXml.XMLValueFromPath(xmlElementi, "Ht") = "True" Then
                                        s = s + b_uNoFisso
                                    End If
                                    sd = sd + b_uNoFisso
                                End If
                            End If
                        End If
                End Select
            End If
            xmlElementi = xmlElementi.NextSibling
        Loop

        '6.3 Perdite totali per trasmissione
        pHuH = Math.Round(pHuH, 3)
        pHuC = Math.Round(pHuC, 3)

        wHu = True

    End Function

    ''' <summary>
    ''' Walks siblings from xmlStart while the bordering acronym equals pAmbienteConfinante. The
    ''' first node is accepted at any level, and each later node must be level 1. For every node
    ''' whose pServizio child is true, it adds Valore × (transmittance raised by the surcharge
    ''' percentage) to pHiu, and adds Valore to pArea when the node is not PT. For example, a head
    ''' with value 8 and U 2, plus a sibling with value 4, U 1.5 and a 20% surcharge (U 1.8), gives
    ''' pHiu 23.2 and pArea 12. Both outputs are overwritten, not added to.
    ''' </summary>
    Private Sub calcolo_Hiu_Area_vs_NC(ByVal xmlStart As Chilkat.Xml, ByVal pServizio As String, ByVal pAmbienteConfinante As String, ByRef pHiu As Double, ByRef pArea As Double)
        Dim xml As Chilkat.Xml
        Dim sngHiu_is_NC As Double = 0
        Dim sngArea As Double = 0
        Dim hu_Analitico As Double
        Dim dMaggiorazione As Double
        Dim hiu_ue As Double
        Dim primo As Boolean = True
        xml = xmlStart
        Do Until xml Is Nothing
            If mFunctionXml.XMLValueFromPath(xml, "Ambiente_confinante|Acronimo") <> pAmbienteConfinante Then
                Exit Do
            ElseIf Not primo Then
                ' The primo flag exempts only the starting node from the level-1 check, so the
                ' group ends at the next head or at another kind of element.
                If mFunctionXml.XMLValueFromPath(xml, "Livello") <> "1" Then
                    Exit Do
                End If
            End If

            If xml.GetChildContent(pServizio) Then
                hiu_ue = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Valore|" & pServizio))
                hu_Analitico = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Trasmittanza_Termica"))
                dMaggiorazione = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xml, "Maggiorazione|Valore"))
                ' The surcharge is applied only when both the transmittance and the surcharge are
                ' positive.
                If hu_Analitico > 0 AndAlso dMaggiorazione > 0 Then
                    hu_Analitico = hu_Analitico + hu_Analitico * dMaggiorazione / 100
                End If
                If mFunctionXml.XMLValueFromPath(xml, "Tipo_Di_Componente|Acronimo") <> "PT" Then
                    sngArea = sngArea + hiu_ue
                End If
                sngHiu_is_NC = sngHiu_is_NC + hiu_ue * hu_Analitico

            End If
            xml = xml.NextSibling
            primo = False
        Loop
        ' pHiu is rounded to 4 decimals and pArea to 2. If the starting node itself has a
        ' different acronym, both come back as 0.
        pHiu = Math.Round(sngHiu_is_NC, 4)
        pArea = Math.Round(sngArea, 2)

    End Sub

    ''' <summary>
    ''' Adds, month by month, the transfer toward adjacent buildings: for each level-0 element under
    ''' Elementi|Climatizzato bordering "N", pHaH(i) and pHaC(i) gain Hia × fB(i). Here fB = (set
    ''' temperature − neighbour monthly temperature) / (set temperature − DClimatici.Tmae(i)). The
    ''' arrays must have at least 12 slots, and they are added to, not reset. The shown code sets
    ''' the result to True on its only path.
    ''' </summary>
    Private Function wHa(ByVal xmlIn As Chilkat.Xml, _
                         ByVal sngTris As Single, _
                         ByVal sngTraf As Single, _
                         ByRef pHaH() As Double, _
                         ByRef pHaC() As Double, _
                         ByVal elaboraViciniAssenti As Boolean) As Boolean
        Dim bOk As Boolean
        Dim sngHa As Double
        Dim i As Integer
        Dim tam As Double
        Dim xmlTemp As Chilkat.Xml
        Dim sngtmpMese As Single
        Dim fB(11) As Double
        Dim xmlELementi As Chilkat.Xml
        Dim xmlTemperature As New Chilkat.Xml

        bOk = False
        elaboraViciniAssenti = False

        xmlELementi = mFunctionXml.XMLPointerToPath(xmlIn, "Elementi|Climatizzato|Elemento")
        Do Until xmlELementi Is Nothing

            If xmlELementi.NumChildren > 0 Then
                If mFunctionXml.XMLValueFromPath(xmlELementi, "Ambiente_confinante|Acronimo") = "N" Then
                    'determina 'Ta' a seconda del vicino Nodo
                    Dim CalcoloAutomatico As Boolean
                    Dim Livello As String = mFunctionXml.XMLValueFromPath(xmlELementi, "Livello")
                    Dim Esposizione As String = mFunctionXml.XMLValueFromPath(xmlELementi, "Esposizione|Acronimo")
                    Dim Riscaldamento As Boolean = xmlELementi.GetChildContent("Riscaldamento")
                    Dim Raffrescamento As Boolean = xmlELementi.GetChildContent("Raffrescamento")
                    ' Only level-0 elements are processed. Exposure "DI" is always excluded, and
                    ' "VA" follows elaboraViciniAssenti as it stands when the loop runs.
                    If Livello = "0" Then
                        CalcoloAutomatico = True
                        If Esposizione = "VA" Then
                            CalcoloAutomatico = elaboraViciniAssenti
                        End If
                        If Esposizione = "DI" Then
                            CalcoloAutomatico = False
                        End If
                        If CalcoloAutomatico Then
                            If Livello = "0" Then
                                ' The temperature node is copied into a scratch tree that is
                                ' cleared each time, so a later element never reads the previous
                                ' element's months.
                                xmlTemperature.Clear()
                                mFunctionXml.XMLCopyTree(xmlELementi.FindChild("Temperatura_Media_Mensile"), xmlTemperature)
                            End If
                            If Riscaldamento Then
                                sngHa = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlELementi, "Invernale|Hia"))
                                xmlTemp = xmlTemperature.FindChild("Temperatura_Media_Mensile")
                                For i = 0 To 11
                                    ' Month values are read as attributes named by
                                    ' common.gMonthDesc(i), so the node found must exist and carry
                                    ' those attribute names.
                                    sngtmpMese = CSng(mGlobalFunctions.LoadNum(xmlTemp.GetAttrValue(common.gMonthDesc(i))))
                                    fB(i) = 0
                                    tam = sngTris - DClimatici.Tmae(i)
                                    ' Example: sngTris 20, Tmae -2 and a neighbour at 15 give fB =
                                    ' 5/22 ≈ 0.227. With Hia 10 that adds about 2.27. When the
                                    ' denominator is 0, fB stays 0 instead of dividing.
                                    If tam <> 0 Then fB(i) = (sngTris - sngtmpMese) / tam
                                    ' Each month is rounded to 2 decimals after every addition, so
                                    ' each element's share is rounded as it is added.
                                    pHaH(i) = Math.Round(pHaH(i) + fB(i) * sngHa, 2)
                                Next
                            End If
                            If Raffrescamento Then
                                sngHa = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlELementi, "Estivo|Hia"))
                                xmlTemp = xmlTemperature.FindChild("Temperatura_Media_Mensile")
                                For i = 0 To 11
                                    sngtmpMese = CSng(mGlobalFunctions.LoadNum(xmlTemp.GetAttrValue(common.gMonthDesc(i))))
                                    fB(i) = 0
                                    ' Cooling uses sngTraf as the set temperature with the same
                                    ' monthly outdoor values and neighbour temperatures.
                                    tam = sngTraf - DClimatici.Tmae(i)
                                    If tam <> 0 Then fB(i) = (sngTraf - sngtmpMese) / tam
                                    pHaC(i) = Math.Round(pHaC(i) + (fB(i) * sngHa), 2)
                                Next
                            End If
                        End If
                    End If
                End If
            End If

            xmlELementi = xmlELementi.NextSibling
        Loop

        bOk = True
        wHa = bOk

    End Function


    ''' <summary>
    ''' Sums internal gains and useful floor areas across the Apporto entries, separately for
    ''' heating and cooling. All four outputs are zeroed first, so the result reflects only xmlIn.
    ''' The shown code has no failure path and returns True.
    ''' </summary>
    Public Function wApportiInterni(ByVal xmlIn As Chilkat.Xml, _
                                     ByRef FIintH As Double, _
                                     ByRef FIintC As Double, _
                                     ByRef AfH As Single, _
                                     ByRef AfC As Single) As Boolean

        Dim bOk As Boolean
        Dim intNum As Integer
        Dim SupUtile As Double
        Dim dblAI As Double
        Dim xmlApporti As Chilkat.Xml

        FIintH = 0
        FIintC = 0
        AfH = 0
        AfC = 0

        bOk = False

        'ulteriori sicurezze per gestire l'import dei dati
        xmlApporti = mFunctionXml.XMLPointerToPath(xmlIn, "Apporti_Termici_Interni|Apporto")
        Do Until xmlApporti Is Nothing
            If xmlApporti.NumChildren > 0 Then
                ' A unit count below 1, including a missing or zero one, is treated as 1, so each
                ' entry counts at least once.
                intNum = CInt(mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlApporti, "Numero_Unita")))
                If intNum < 1 Then intNum = 1
                ' Floor area is scaled by the unit count: 3 units of 50 gives 150. Apporti_Interni
                ' below is added as read, without that multiplier.
                SupUtile = intNum * mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlApporti, "Superficie_Utile_Di_Pavimento"))
                dblAI = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlApporti, "Apporti_Interni"))

                ' An entry counts for a service only when its flag text is "True", matched
                ' case-insensitively. Any other text excludes it.
                If mFunctionXml.XMLValueFromPath(xmlApporti, "Riscaldamento") = "True" Then
                    FIintH = FIintH + dblAI
                    AfH = AfH + SupUtile
                End If
                If mFunctionXml.XMLValueFromPath(xmlApporti, "Raffrescamento") = "True" Then
                    FIintC = FIintC + dblAI
                    AfC = AfC + SupUtile
                End If
            End If
            xmlApporti = xmlApporti.NextSibling
        Loop
        xmlApporti = Nothing

        bOk = True
        wApportiInterni = bOk

    End Function

    ''' <summary>
    ''' Builds the monthly gains that the unconditioned zones linked to this zone pass on: internal,
    ''' solar and extra terms for heating and cooling. All six arrays are replaced with fresh zeroed
    ''' 12-month arrays before anything else, so the caller's previous contents are dropped. If
    ''' xmlZoneNonClimatizzate_IU is Nothing, the arrays stay zero and the result is False.
    ''' </summary>
    Private Function wApportiU(ByVal xmlIn As Chilkat.Xml, _
                               ByRef QintUH() As Double, _
                               ByRef QsolUH() As Double, _
                               ByRef QintUC() As Double, _
                               ByRef QsolUC() As Double, ByRef pQxtraUH() As Double, ByRef pQxtraUC() As Double) As Boolean

        Dim bOk As Boolean
        Dim hiu_ue As Double
        Dim Afrazione As Double
        Dim xmlZoneBackEnd As Chilkat.Xml
        Dim xmlZone As Chilkat.Xml
        Dim zone As String
        Dim xmlUtilizzazione As Chilkat.Xml
        Dim xmlZone1 As Chilkat.Xml
        Dim sngQ As Double

        QintUH = Nothing
        QsolUH = Nothing
        QintUC = Nothing
        QsolUC = Nothing
        pQxtraUH = Nothing
        pQxtraUC = Nothing

        ReDim QintUH(11)
        ReDim QsolUH(11)
        ReDim QintUC(11)
        ReDim QsolUC(11)
        ReDim pQxtraUH(11)
        ReDim pQxtraUC(11)

        bOk = False

        If Not xmlZoneNonClimatizzate_IU Is Nothing Then

            zone = xmlIn.GetAttrValue("id")

            xmlZoneBackEnd = xmlZoneNonClimatizzate_IU
            xmlZone = xmlZoneNonClimatizzate
            xmlUtilizzazione = Nothing
            ' Searching from Nothing starts at the beginning of the tree. Passing the previous
            ' match at the end of the loop continues after it, so every Zona whose id_iu equals
            ' this zone's id is visited once.
            xmlZone1 = xmlZoneBackEnd.SearchForAttribute(xmlUtilizzazione, "Zona", "id_iu", zone)
            Do Until xmlZone1 Is Nothing
                'carica le zone climatizzate a cui è associata la specifica zona non climatizzata 
                Dim xmlU As Chilkat.Xml
                Dim id_ue As String
                id_ue = xmlZone1.GetAttrValue("id_ue")
                ' The link's id_ue is resolved in xmlZoneNonClimatizzate, which must be loaded
                ' whenever the link tree is. Links whose zone is not found are skipped.
                xmlU = xmlZone.SearchForAttribute(Nothing, "Zona", "id", id_ue)
                If Not xmlU Is Nothing Then

                    Dim xmlH As Chilkat.Xml
                    Dim xmlH_C As Chilkat.Xml
                    Dim Afrazione_H As Double
                    Dim Btrx_U As Double
                    Dim x_mese As Integer
                    Dim HiuUC As Double
                    Dim xmlQint_sd As Chilkat.Xml
                    Dim xmlQsol_sd As Chilkat.Xml
                    Dim xmlQsolOP_sd As Chilkat.Xml
                    Dim xmlQxs As Chilkat.Xml

                    xmlH = mFunctionXml.XMLPointerToPath(xmlZone1, "Riscaldamento")
                    xmlH_C = mFunctionXml.XMLPointerToPath(xmlU, "Riscaldamento")
                    Afrazione_H = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH, "Hiu"))
                    hiu_ue = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH_C, "Hue"))
                    HiuUC = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH_C, "Hiu"))
                    Btrx_U = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH_C, "btrx"))

                    ' A zone with zero total Hiu or zero btrx adds nothing for this service, which
                    ' also avoids dividing by zero below.
                    If HiuUC <> 0 And Btrx_U <> 0 Then

                        xmlQint_sd = mFunctionXml.XMLPointerToPath(xmlH_C, "Qint")
                        xmlQsol_sd = mFunctionXml.XMLPointerToPath(xmlH_C, "Qsol")
                        xmlQsolOP_sd = mFunctionXml.XMLPointerToPath(xmlH_C, "Qsol_OP")
                        xmlQxs = mFunctionXml.XMLPointerToPath(xmlH_C, "Qxs")

                        ' Afrazione is this link's share of the unconditioned zone's Hiu. For
                        ' example, 5 of 20 gives 0.25, and with btrx 0.6 each monthly value is
                        ' scaled by 0.25 × 0.4 = 0.1, so a Qint of 1000 adds 100.
                        Afrazione = Afrazione_H / HiuUC

                        For x_mese = 0 To 11
                            'qint viene moltiplicata per Hiu/Hiu,zc * (Btrx,u - 1)
                            sngQ = (1 - Btrx_U) * mGlobalFunctions.LoadNum(xmlQint_sd.GetAttrValue(common.gMonthDesc(x_mese)))
                            sngQ = Afrazione * sngQ
                            QintUH(x_mese) = QintUH(x_mese) + sngQ

                            ' For sunspaces only the solar term is skipped. Their Qint and Qxs
                            ' shares are still added.
                            If mFunctionXml.XMLValueFromPath(xmlU, "Serra_Solare") <> "True" Then
                                'qsolTR viene moltiplicata per hiu/hiu,zc * (btrx,u - 1)
                                sngQ = mGlobalFunctions.LoadNum(xmlQsolOP_sd.GetAttrValue(common.gMonthDesc(x_mese))) +
                                mGlobalFunctions.LoadNum(xmlQsol_sd.GetAttrValue(common.gMonthDesc(x_mese)))
                                sngQ = Afrazione * ((1 - Btrx_U) * sngQ)
                                QsolUH(x_mese) = QsolUH(x_mese) + sngQ
                            End If

                            'Qxtra,u viene moltiplicata per hiu/hiu,zc * (btrx,u - 1)
                            sngQ = Afrazione * ((1 - Btrx_U) * mGlobalFunctions.LoadNum(xmlQxs.GetAttrValue(common.gMonthDesc(x_mese))))
                            ' Only the Qxs share gets this extra factor of 3.6. The Qint and Qsol
                            ' shares do not.
                            sngQ = sngQ * 3.6
                            pQxtraUH(x_mese) = pQxtraUH(x_mese) + sngQ

                        Next

                    End If

                    ' The cooling pass repeats the heating steps with the Raffrescamento children
                    ' of both the link and the zone.
                    xmlH = mFunctionXml.XMLPointerToPath(xmlZone1, "Raffrescamento")
                    xmlH_C = mFunctionXml.XMLPointerToPath(xmlU, "Raffrescamento")
                    Afrazione_H = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH, "Hiu"))
                    hiu_ue = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH_C, "Hue"))
                    HiuUC = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH_C, "Hiu"))
                    Btrx_U = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlH_C, "btrx"))

                    If HiuUC <> 0 And Btrx_U <> 0 Then

                        xmlQint_sd = mFunctionXml.XMLPointerToPath(xmlH_C, "Qint")
                        xmlQsol_sd = mFunctionXml.XMLPointerToPath(xmlH_C, "Qsol")
                        xmlQsolOP_sd = mFunctionXml.XMLPointerToPath(xmlH_C, "Qsol_OP")
                        xmlQxs = mFunctionXml.XMLPointerToPath(xmlH_C, "Qxs")

                        Afrazione = Afrazione_H / HiuUC

                        For x_mese = 0 To 11
                            'qint viene moltiplicata per Hiu/Hiu,zc * (Btrx,u - 1)
                            sngQ = (1 - Btrx_U) * mGlobalFunctions.LoadNum(xmlQint_sd.GetAttrValue(common.gMonthDesc(x_mese)))
                            sngQ = Afrazione * sngQ
                            QintUC(x_mese) = QintUC(x_mese) + sngQ

                            If mFunctionXml.XMLValueFromPath(xmlU, "Serra_Solare") <> "True" Then
                                'qsolTR viene moltiplicata per hiu/hiu,zc * (btrx,u - 1)
                                sngQ = mGlobalFunctions.LoadNum(xmlQsolOP_sd.GetAttrValue(common.gMonthDesc(x_mese))) +
                                mGlobalFunctions.LoadNum(xmlQsol_sd.GetAttrValue(common.gMonthDesc(x_mese)))
                                sngQ = Afrazione * ((1 - Btrx_U) * sngQ)
                                QsolUC(x_mese) = QsolUC(x_mese) + sngQ
                            End If

                            'Qxtra,u viene moltiplicata per hiu/hiu,zc * (btrx,u - 1)
                            sngQ = Afrazione * ((1 - Btrx_U) * mGlobalFunctions.LoadNum(xmlQxs.GetAttrValue(common.gMonthDesc(x_mese))))
                            sngQ = sngQ * 3.6
                            pQxtraUC(x_mese) = pQxtraUC(x_mese) + sngQ

                        Next

                    End If


                End If
                xmlZone1 = xmlZoneBackEnd.SearchForAttribute(xmlZone1, "Zona", "id_iu", zone)
            Loop

            bOk = True
        End If


        wApportiU = bOk

    End Function

    ''' <summary>
    ''' For each link in pxmlZoneNRIU that belongs to this zone and leads to an unconditioned zone
    ''' marked as a sunspace, adds that sunspace's indirect solar gain to udtZona's monthly Phi_si
    ''' for heating and for cooling. The totaliser is changed in place through ByRef. The link node
    ''' and its following siblings are all scanned, so pxmlZoneNRIU must point at the first link.
    ''' The shown code returns True on its only path.
    ''' </summary>
    Private Function wApportiSerraSolareIndiretti(ByRef pxmlZona As Chilkat.Xml, ByRef pxmlRisultatiZona As Chilkat.Xml, ByRef pxmlZoneNRIU As Chilkat.Xml, _
                                                  ByRef pxmlZoneNR As Chilkat.Xml, ByRef udtZona As mCalcoloUDT.udtTotalizzatore) As Boolean


        'la procedura cerca gli ambienti non riscaldati (immediatamente esterni all'ambiente riscaldato) 
        'che siano serre solari e legati con una relazione ambiente riscaldato-ambiente non riscaldato   
        'per ogni potenziale serra (ambiente non riscaldato) calcola un fattore di apporto solare 
        'considerando che tale fattore viene moltiplicato per il fattore g quale complemento dell'orientamento 
        'e delle ombreggiature 




        Dim bOk As Boolean
        Dim idSerra As String
        Dim idIu As String
        Dim xmlUtilizzo As Chilkat.Xml
        Dim xmlSerra As Chilkat.Xml
        Dim xmlRiscaldamentoSerra As Chilkat.Xml
        Dim xmlFsh As Chilkat.Xml
        Dim hiu_u As Double
        Dim hiu_ue As Double
        Dim btrx As Double
        Dim fu As Double
        Dim Qsols(11) As Double
        Dim xmlQsol_os As Chilkat.Xml
        Dim i As Integer
        Dim q As Double

        bOk = False
        'la zona ha IU.
        idIu = pxmlZona.GetAttrValue("id")
        xmlUtilizzo = pxmlZoneNRIU
        Do Until xmlUtilizzo Is Nothing
            If xmlUtilizzo.GetAttrValue("id_iu") = idIu Then
                'carica la zona non riscaldata che si trova fra l'IU e l'UE 
                idSerra = xmlUtilizzo.GetAttrValue("id_ue")
                xmlSerra = pxmlZoneNR.SearchForAttribute(Nothing, "Zona", "id", idSerra)
                If Not xmlSerra Is Nothing Then
                    'entra solo se la zona non riscaldata è una serra solare 
                    If mFunctionXml.XMLValueFromPath(xmlSerra, "Serra_Solare") = "True" Then
                        'in pratica qui incorporo l'apporto al 
                        'trasferimento termico e ai singoli vettori 


                        'hiu0(servizio) = Somma Delle aree + Trasmittanza(globale) del non fisso serra solare e lati confinanti non riscaldati risp. con ambienti riscaldati
                        'qsol_es
                        xmlRiscaldamentoSerra = mFunctionXml.XMLPointerToPath(xmlSerra, "Riscaldamento")
                        xmlFsh = mFunctionXml.XMLPointerToPath(xmlRiscaldamentoSerra, "Fsh")
                        hiu_u = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlUtilizzo, "Riscaldamento|Hiu"))
                        hiu_ue = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "Hiu"))
                        'fu = Hiu / somma dei Hiu
                        btrx = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "btrx"))
                        ' fu is this link's share of the sunspace's total Hiu. For example, 3 of
                        ' 12 gives 0.25.
                        If hiu_ue > 0 Then fu = hiu_u / hiu_ue

                        ReDim Qsols(11)
                        For i = 0 To 11
                            ' Fsh, and Qsol_os below, are read by attribute position 0 to 11, so
                            ' their attributes must be in month order.
                            q = mGlobalFunctions.LoadNum(xmlFsh.GetAttributeValue(i))
                            ' Monthly sunspace factor = Fsh × (1 − Ff) × g. For example, 0.8, 0.2
                            ' and 0.5 give 0.32.
                            q = q * (1 - mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "Ff")))
                            q = q * mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "g"))
                            Qsols(i) = q
                        Next

                        If fu > 0 Then
                            xmlQsol_os = mFunctionXml.XMLPointerToPath(xmlRiscaldamentoSerra, "Qsol_os")
                            For i = 0 To 11
                                ' Qsol_os is divided by the month's day count. For example, 310
                                ' over 31 days gives 10, and with btrx 0.6 and fu 0.25 the solar
                                ' part becomes 0.4 × 0.25 × 0.32 × 10 = 0.32.
                                q = mGlobalFunctions.LoadNum(xmlQsol_os.GetAttributeValue(i)) / mFunctionCalc1.GGMese(i)
                                q = (1 - btrx) * fu * Qsols(i) * q
                                'qsol serra solare deve essere non utilizzato se è riferito al trasferimento 
                                q = q + (1 - btrx) * fu * udtZona.Heating.Phi_si_part(i) 'se sono circondato da una serra solare anche lost_part va in carico ai guadagni interni
                                ' The same (1 − btrx) × fu share of Phi_si_part is added, and
                                ' Phi_sd_op is subtracted before the result is added to Phi_si.
                                udtZona.Heating.Phi_si(i) = udtZona.Heating.Phi_si(i) + (q - udtZona.Heating.Phi_sd_op(i))
                            Next
                        End If

                        '==================================
                        'idem per il raffrescamento
                        xmlRiscaldamentoSerra = mFunctionXml.XMLPointerToPath(xmlSerra, "Raffrescamento")
                        xmlFsh = xmlRiscaldamentoSerra.FindChild("Fsh")
                        hiu_u = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlUtilizzo, "Raffrescamento|Hiu"))
                        hiu_ue = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "Hiu"))
                        'fu = Hiu / somma dei Hiu
                        btrx = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "btrx"))
                        ' In the cooling pass fu starts at 1, so a sunspace with Hiu of zero or
                        ' less applies the full share.
                        fu = 1
                        If hiu_ue > 0 Then fu = hiu_u / hiu_ue

                        ReDim Qsols(11)
                        For i = 0 To 11
                            q = mGlobalFunctions.LoadNum(xmlFsh.GetAttributeValue(i))
                            q = q * (1 - mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "Ff")))
                            q = q * mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xmlRiscaldamentoSerra, "g"))
                            Qsols(i) = q
                        Next

                        If fu > 0 Then
                            xmlQsol_os = mFunctionXml.XMLPointerToPath(xmlRiscaldamentoSerra, "Qsol_os")
                            For i = 0 To 11
                                q = mGlobalFunctions.LoadNum(xmlQsol_os.GetAttributeValue(i)) / mFunctionCalc1.GGMese(i)
                                q = (1 - btrx) * fu * Qsols(i) * q
                                'qsol serra solare deve essere non utilizzato se è riferito al trasferimento 
                                q = q + (1 - btrx) * fu * udtZona.Cooling.Phi_si_part(i)
                                udtZona.Cooling.Phi_si(i) = udtZona.Cooling.Phi_si(i) + (q - udtZona.Cooling.Phi_sd_op(i))
                            Next
                        End If
                    End If

                End If
            End If
            xmlUtilizzo = xmlUtilizzo.NextSibling
        Loop

        bOk = True
        wApportiSerraSolareIndiretti = bOk

    End Function


    ''' <summary>
    ''' Finds the first continuous cooling period in a 365-day year and turns it into active days
    ''' per month in gg_attivazione. Each month's gains and losses are interpolated to days and
    ''' compared with the outdoor daily temperature in aTaeday. The start and end day and month are
    ''' also written to uCooling.ds. gg_attivazione is an array, so the caller sees its changes even
    ''' though it is passed ByVal. Months outside the season are not written.
    ''' </summary>
    Public Function cDurataStagioneRaffrescamento(ByVal uCooling As mDatiCalcolo, ByVal gg_attivazione() As Integer, ByVal qv() As Double, ByVal TmR() As Double) As Boolean

        Dim myDate As Date

        Dim Tm(11) As Double
        Dim dTaCi(11) As Double
        Dim dTaCu(11) As Double
        Dim dTaCiGiorni(364) As Double
        Dim dTaCuGiorni(364) As Double

        Dim dsStagione As mCalcoloUDT.DurataStagione
        Dim iMese As Integer

        Dim fStagione As Boolean
        Dim TaOn As Single


        Dim j As Integer
        Dim Tae As Double, Psi As Double

        'TEMPERATURA MEDIA MENSILE VERSO ESTERNO
        If Not initDatiAnnualiTemperatura Then
            For j = 0 To 11
                Tm(j) = TmR(j)
            Next
            Call cInterpolazione_GiorniAnno(aTaeday, Tm)
            initDatiAnnualiTemperatura = True
        End If

        'ESTATE
        TaOn = 26

        ' dTaCi holds monthly gains (internal, transferred internal and transmitted solar) and
        ' dTaCu holds monthly losses (transmission, adjacent and extra terms, less opaque and
        ' transferred solar, plus qv). Both are divided by 3.6 before being interpolated to days.
        For j = 0 To 11
            'potenza termica interna utile estiva qiu,j
            dTaCi(j) = uCooling.Qint(j) + uCooling.Qint_U(j) + uCooling.QsolTR(j)
            dTaCi(j) = (dTaCi(j)) / 3.6
            'potenza termica estiva utile dispersa verso l'esterno
            Psi = uCooling.Qd(j) + uCooling.Qg(j) + uCooling.Qu(j) + uCooling.Qa(j)
            Psi = Psi + uCooling.QxsOP(j) + uCooling.QxsTR(j) + uCooling.Qxs_U(j)
            Psi = Psi - (uCooling.QsolOP(j) + uCooling.Qsol_U(j))
            dTaCu(j) = Psi + qv(j)
            dTaCu(j) = (dTaCu(j)) / 3.6
        Next

        Call cInterpolazione_GiorniAnno(dTaCiGiorni, dTaCi)
        Call cInterpolazione_GiorniAnno(dTaCuGiorni, dTaCu)

        ' The reference date is used only to map a day index to its day and month in a non-leap
        ' year of 365 days.
        myDate = DateSerial(2010, 1, 1)

        fStagione = False
        With dsStagione
            .gOn = 0
            .mOn = 0
            .gOff = 0
            .mOff = 0
            .ng = 0
        End With
        For j = 0 To 364

            iMese = Month(myDate.AddDays(j))

            'TEMPERATURA MEDIA AMBIENTE INTERNO
            If dTaCuGiorni(j) > 0 Then
                Tae = TaOn - (dTaCiGiorni(j) / (dTaCuGiorni(j) * 0.0864))
            Else
                Tae = TaOn - (dTaCiGiorni(j) + (dTaCuGiorni(j) * 0.0864))
            End If
            ' The season starts on the first day whose outdoor temperature reaches Tae and ends on
            ' the first later day that falls below it. The loop stops there, so any second warm
            ' period is ignored.
            If Not fStagione Then
                If aTaeday(j) >= Tae Then
                    dsStagione.gOn = Day(myDate.AddDays(j))
                    dsStagione.mOn = iMese
                    fStagione = True
                End If
            Else
                If aTaeday(j) < Tae Then
                    dsStagione.gOff = Day(myDate.AddDays(j))
                    dsStagione.mOff = iMese
                    fStagione = False
                    Exit For
                End If
            End If
        Next
        ' A season that never ends is closed on 31 December. A season that never starts leaves
        ' every field 0.
        If fStagione And dsStagione.gOff = 0 Then
            dsStagione.gOff = 31
            dsStagione.mOff = 12
        End If
        uCooling.ds.gOn = dsStagione.gOn
        uCooling.ds.mOn = dsStagione.mOn
        uCooling.ds.gOff = dsStagione.gOff
        uCooling.ds.mOff = dsStagione.mOff

        'ora deve ripartire le dispersioni al mese
        For iMese = 0 To 11

            ' Months are 1-based in the season and 0-based in the loop, hence the "- 1". With no
            ' season, mOn and mOff are 0, so no month qualifies and gg_attivazione is untouched.
            If iMese <= dsStagione.mOff - 1 And iMese >= dsStagione.mOn - 1 Then

                'mese di inizio
                If iMese = dsStagione.mOn - 1 Then
                    gg_attivazione(iMese) = mFunctionCalc1.GGMese(iMese) - dsStagione.gOn
                ElseIf iMese = dsStagione.mOff - 1 Then
                    'giorno di stacco o fine
                    gg_attivazione(iMese) = dsStagione.gOff
                Else
                    gg_attivazione(iMese) = mFunctionCalc1.GGMese(iMese)
                End If
            End If

        Next

    End Function

End Module
