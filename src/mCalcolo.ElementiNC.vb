' Computes per-element inputs for a monthly thermal balance from a Chilkat XML building model. It
' derives twelve monthly shading factors from an element's exposure and its obstruction, overhang
' and fin angles, read from the DClimatici tables. It sums U×area for heating and cooling over
' elements whose neighbour acronym is "D". It builds a separate summary XML that gathers the Hiu
' and Area of unheated-zone and sunspace elements per zone and room. It also counts the heating or
' cooling days in a month. Option Compare Text makes every string comparison here
' case-insensitive, including the "True" tests.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Chilkat

Partial Module mCalcolo

    ''' <summary>
    ''' The callee fills the three month arrays (indices 0–11) in place, because array elements are
    ''' shared even when the array is passed ByVal. The caller must size each array for at least
    ''' twelve entries.
    ''' </summary>
    Private Sub fattoriDiOmbreggiaturaElemento(ByVal pElemento As Chilkat.Xml, ByVal Fhor() As Single, ByVal Fov() As Single, ByVal Ffin() As Single)
        Dim i As Integer
        Dim ptrEsposizione As Integer
        Dim Angolo As Single
        Dim Lunghezza As Single
        Dim Altezza As Single

        'let's initialize variables
        For i = 0 To 11
            ' 1.0 means no shading. These defaults remain when the exposure is not recognised or
            ' maps to -1.
            Fhor(i) = 1.0
            Fov(i) = 1.0
            Ffin(i) = 1.0
        Next
        Dim esp As String = pElemento.FindChild("Esposizione|Descrizione").Content
        ptrEsposizione = -1
        ' Several exposure names share a table column: entries 3 and 9 give column 3, 4 and 8 give
        ' 1, 5 and 7 give 4, entry 6 gives 0 and entry 2 gives 2. Entries 0 and 1, and any
        ' unmatched text, leave -1.
        Select Case LCase(esp)
            Case LCase(garrayEsposizioneElemento(0)), LCase(garrayEsposizioneElemento(1))
                ptrEsposizione = -1
            Case LCase(garrayEsposizioneElemento(2))
                ptrEsposizione = 2
            Case LCase(garrayEsposizioneElemento(3)), LCase(garrayEsposizioneElemento(9))
                ptrEsposizione = 3
            Case LCase(garrayEsposizioneElemento(4)), LCase(garrayEsposizioneElemento(8))
                ptrEsposizione = 1
            Case LCase(garrayEsposizioneElemento(5)), LCase(garrayEsposizioneElemento(7))
                ptrEsposizione = 4
            Case LCase(garrayEsposizioneElemento(6))
                ptrEsposizione = 0
        End Select
        ' With no usable column, the procedure returns early and all three arrays stay at 1.0.
        If ptrEsposizione < 0 Then Exit Sub
        Angolo = 0.0F
        ' The angle is computed from distance and height only when both are nonzero. Otherwise the
        ' stored angle is used, so Distanza 5 with Altezza 0 falls back to Ostruzioni|Angolo.
        Lunghezza = CSng(LoadNum(pElemento.FindChild("Ostruzioni|Distanza").Content))
        Altezza = CSng(LoadNum(pElemento.FindChild("Ostruzioni|Altezza").Content))
        If Lunghezza <> 0.0F And Altezza <> 0.0F Then
            Angolo = CalcolaAngolo(Lunghezza, Altezza)
        Else
            Angolo = CSng(LoadNum(pElemento.FindChild("Ostruzioni|Angolo").Content))
        End If
        ' The obstruction angle drives Fhor.
        fattoriDiOmbreggiaturaFhor(Angolo, ptrEsposizione, Fhor)
        ' Angolo is reset so a value from the previous block cannot carry over when the next reads
        ' fail.
        Angolo = 0.0F
        Lunghezza = CSng(LoadNum(pElemento.FindChild("Aggetti|Orizzontale_Distanza").Content))
        Altezza = CSng(LoadNum(pElemento.FindChild("Aggetti|Orizzontale_Profondita").Content))
        If Lunghezza <> 0.0F And Altezza <> 0.0F Then
            Angolo = CalcolaAngolo(Lunghezza, Altezza)
        Else
            Angolo = CSng(LoadNum(pElemento.FindChild("Aggetti|Orizzontale_Angolo").Content))
        End If
        ' The horizontal overhang angle drives Fov, with the same distance/depth-or-angle choice
        ' as above.
        fattoriDiOmbreggiaturaFov(Angolo, ptrEsposizione, Fov)
        Angolo = 0.0F
        Lunghezza = CSng(LoadNum(pElemento.FindChild("Aggetti|Verticale_Distanza").Content))
        Altezza = CSng(LoadNum(pElemento.FindChild("Aggetti|Verticale_Profondita").Content))
        If Lunghezza <> 0.0F And Altezza <> 0.0F Then
            Angolo = CalcolaAngolo(Lunghezza, Altezza)
        Else
            Angolo = CSng(LoadNum(pElemento.FindChild("Aggetti|Verticale_Angolo").Content))
        End If
        ' The vertical fin angle drives Ffin.
        fattoriDiOmbreggiaturaFfin(Angolo, ptrEsposizione, Ffin)
    End Sub

    ''' <summary>
    ''' Looks up the fin factor for each month in DClimatici.mFfin(month, breakpoint, exposure) at
    ''' breakpoints 0, 30, 45 and 60 degrees. An angle of 0 or less gives 1.0, 75 takes column 3 as
    ''' is, and 37.5 is passed to InterpLineare with the month's four column values.
    ''' </summary>
    Private Sub fattoriDiOmbreggiaturaFfin(ByVal pAngolo As Single, ByVal ptrEsposizione As Integer, ByVal pFfin() As Single)
        Dim i As Integer
        Dim j As Integer
        Dim angoliF(3) As Single
        Dim fattoriF(3) As Single

        angoliF(0) = 0.0F
        angoliF(1) = 30.0F
        angoliF(2) = 45.0F
        angoliF(3) = 60.0F


        If pAngolo <= angoliF(0) Then
            For i = 0 To 11
                pFfin(i) = 1.0F
            Next
            Exit Sub
        End If

        ' At or beyond the last breakpoint the table value is used without interpolation.
        If pAngolo >= angoliF(3) Then
            For i = 0 To 11
                pFfin(i) = DClimatici.mFfin(i, 3, ptrEsposizione)
            Next
            Exit Sub
        End If
        For i = 0 To 11
            For j = 0 To 3
                fattoriF(j) = DClimatici.mFfin(i, j, ptrEsposizione)
            Next
            ' InterpLineare receives the breakpoints, the four values and the last index 3. The
            ' result is rounded to three decimals and narrowed to Single.
            pFfin(i) = CSng(Math.Round(InterpLineare(angoliF, fattoriF, 3, pAngolo), 3))
        Next


    End Sub

    ''' <summary>
    ''' Same scheme as the fin factors, applied to the overhang table DClimatici.mFov with
    ''' breakpoints 0, 30, 45 and 60.
    ''' </summary>
    Private Sub fattoriDiOmbreggiaturaFov(ByVal pAngolo As Single, ByVal ptrEsposizione As Integer, ByVal pFov() As Single)
        Dim i As Integer
        Dim j As Integer
        Dim angoliF(3) As Single
        Dim fattoriF(3) As Single

        angoliF(0) = 0.0F
        angoliF(1) = 30.0F
        angoliF(2) = 45.0F
        angoliF(3) = 60.0F


        If pAngolo <= angoliF(0) Then
            For i = 0 To 11
                pFov(i) = 1.0F
            Next
            Exit Sub
        End If

        If pAngolo >= angoliF(3) Then
            For i = 0 To 11
                pFov(i) = DClimatici.mFov(i, 3, ptrEsposizione)
            Next
            Exit Sub
        End If
        For i = 0 To 11
            For j = 0 To 3
                fattoriF(j) = DClimatici.mFov(i, j, ptrEsposizione)
            Next
            pFov(i) = CSng(Math.Round(InterpLineare(angoliF, fattoriF, 3, pAngolo), 3))
        Next


    End Sub

    ''' <summary>
    ''' Horizon-obstruction factors use five breakpoints at 0, 10, 20, 30 and 40 degrees from
    ''' DClimatici.mFhor. At 40 degrees or more the column-4 value is used, and at 0 or less the
    ''' factor is 1.0.
    ''' </summary>
    Private Sub fattoriDiOmbreggiaturaFhor(ByVal pAngolo As Single, ByVal ptrEsposizione As Integer, ByVal pFhor() As Single)
        Dim i As Integer
        Dim j As Integer
        Dim angoliF(4) As Single
        Dim fattoriF(4) As Single

        'Fhor
        angoliF(0) = 0.0F
        angoliF(1) = 10.0F
        angoliF(2) = 20.0F
        angoliF(3) = 30.0F
        angoliF(4) = 40.0F


        If pAngolo <= angoliF(0) Then
            For i = 0 To 11
                pFhor(i) = 1.0F
            Next
            Exit Sub
        End If

        If pAngolo >= angoliF(4) Then
            For i = 0 To 11
                pFhor(i) = DClimatici.mFhor(i, 4, ptrEsposizione)
            Next
            Exit Sub
        End If
        For i = 0 To 11
            For j = 1 To 4
                fattoriF(j) = DClimatici.mFhor(i, j, ptrEsposizione)
            Next
            ' The last index passed here is 4, matching the five breakpoints.
            pFhor(i) = CSng(Math.Round(InterpLineare(angoliF, fattoriF, 4, pAngolo), 3))
        Next


    End Sub




    ''' <summary>
    ''' Walks the sibling Elemento nodes under Elementi|Esterno. Their U×area products are added to
    ''' pHdH for heating and pHdC for cooling, and window areas to pAwH and pAwC. All four are added
    ''' to whatever the caller passes in, so the caller must zero them first. The function returns
    ''' True once the loop ends.
    ''' </summary>
    Private Function wTrasmissione(ByVal xmlIn As Chilkat.Xml, ByRef pHdH As Double, ByRef pHdC As Double, ByRef pAwH As Single, ByRef pAwC As Single, ByVal sd As Single, ByVal Ag As Single, ByVal Ht As Double, ByVal s As Double, ByVal mheatingZ As mDatiCalcolo) As Boolean
        Wtrasmissione = False
        Dim xArea As Double
        Dim Dt As Double
        Dim xHd As Double
        Dim mxHd As Double
        Dim xnNode As Chilkat.Xml
        Dim xnNext As Chilkat.Xml
        Dim wTr As Double
        Dim xThetaHe As Double
        Dim xThetaHeRif As Double
        Dim xSuperfVetro As Double
        Dim rah As Double
        Dim xnChild As Chilkat.Xml

        xnNext = xmlIn.FindChild("Elementi|Esterno|Elemento")
        Do While Not xnNext Is Nothing
            'prendo il primo figlio oppure skippo
            If xnNext.NumChildren < 1 Then
                GoTo nextChild
            End If
            xnNode = xnNext

            ' Only elements whose neighbour acronym is "D" contribute. Each component type (OP,
            ' TR, PT) has its own rules below.
            If xnNode.FindChild("Ambiente_confinante|Acronimo").Content = "D" Then
                Select Case xnNode.FindChild("Tipo_Di_Componente|Acronimo").Content
                    Case "OP" 'opaco verticale
                        wTr = LoadNum(xnNode.FindChild("Trasmittanza_Termica").Content)
                        xnChild = xnNode.FindChild("Esposizione")
                        If Not xnChild Is Nothing Then
                            LoadNum(xnChild.GetChildContent("Codice"))
                        End If

                        ' Option Strict Off converts the child's text to Boolean implicitly.
                        ' "True"/"False" work, but other text raises an InvalidCastException.
                        If xnNode.GetChildContent("Riscaldamento") Then
                            xArea = LoadNum(xnNode.FindChild("Valore|Riscaldamento").Content)
                            If Not xnNode.FindChild("Ht") Is Nothing Then
                                If xnNode.FindChild("Ht").Content = "True" Then
                                    s = s + xArea
                                    Ht = Ht + xHd
                                End If
                            End If

                            ' Example: U 0.3 and a heating area of 20 add 6.0 to pHdH.
                            xHd = wTr * xArea
                            pHdH = pHdH + xHd
                            sd = sd + xArea
                        End If
                        If xnNode.GetChildContent("Raffrescamento") Then
                            ' Cooling reads its own area from Valore|Raffrescamento, so heating
                            ' and cooling can use different surfaces.
                            xArea = LoadNum(xnNode.FindChild("Valore|Raffrescamento").Content)
                            xHd = wTr * xArea
                            pHdC = pHdC + xHd
                        End If
                        '================ TRASPARENTE ================
                    Case "TR"


                        ' rah weights the U-value with shutters closed against the bare U-value.
                        ' Both start at zero so that elements lacking these nodes add nothing.
                        rah = 0.6
                        wTr = 0.0R
                        Dt = 0.0R
                        xnChild = xnNode.FindChild("Trasmittanza_Termica")
                        If Not xnChild Is Nothing Then
                            wTr = LoadNum(xnChild.Content)
                        End If
                        If XMLValueFromPath(xnNode, "Chiusure_Oscuranti|Stato") = "True" Then
                            Dt = LoadNum(XMLValueFromPath(xnNode, "Chiusure_Oscuranti|Resistenza_Termica_Addizionale"))
                        End If

                        ' Example: U 2.0 with Dt 0.25 gives 1/(0.5+0.25) = 1.3333. Blending gives
                        ' 1.3333×0.6 + 2.0×0.4 = 1.6, which is the U used for both services.
                        If Dt > 0.0R Then
                            xHd = 1 / (1 / wTr + Dt)
                            wTr = xHd * rah + wTr * (1.0 - rah)

                        End If
                        If xnNode.GetChildContent("Riscaldamento") Then
                            xArea = LoadNum(xnNode.FindChild("Valore|Riscaldamento").Content)


                            If Not xnNode.FindChild("Ht") Is Nothing Then
                                If xnNode.FindChild("Ht").Content = "True" Then
                                    s = s + xArea
                                    Ht = Ht + xHd
                                End If
                            End If
                            xSuperfVetro = LoadNum(xnNode.FindChild("Superficie_Vetro_Totale|Riscaldamento").Content)
                            xHd = wTr * xArea
                            pHdH = pHdH + xHd
                            ' The window's heating area goes to pAwH. The glazed area read just
                            ' before goes to Ag.
                            pAwH = pAwH + xArea
                            Ag = Ag + xSuperfVetro
                            sd = sd + xArea
                        End If
                        If xnNode.GetChildContent("Raffrescamento") Then
                            xArea = LoadNum(xnNode.FindChild("Valore|Raffrescamento").Content)
                            xSuperfVetro = LoadNum(xnNode.FindChild("Superficie_Vetro_Totale|Raffrescamento").Content)
                            xHd = wTr * xArea
                            pHdC = pHdC + xHd
                            ' Only the window's cooling area reaches pAwC.
                            pAwC = pAwC + xArea
                        End If


                    Case "PT"
                        ' PT elements add U×Valore to the heat transfer only. They contribute
                        ' nothing to the window or surface area totals.
                        wTr = LoadNum(xnNode.FindChild("Trasmittanza_Termica").Content)
                        If xnNode.GetChildContent("Riscaldamento") Then
                            xArea = LoadNum(xnNode.FindChild("Valore|Riscaldamento").Content)
                            xHd = wTr * xArea
                            If Not xnNode.FindChild("Ht") Is Nothing Then
                                If xnNode.FindChild("Ht").Content = "True" Then
                                    Ht = Ht + xHd
                                End If
                            End If
                            pHdH = pHdH + xHd
                        End If
                        If xnNode.GetChildContent("Raffrescamento") Then
                            xArea = LoadNum(xnNode.FindChild("Valore|Raffrescamento").Content)
                            xHd = wTr * xArea
                            pHdC = pHdC + xHd
                        End If
                End Select
            End If
' Skipped and processed elements both reach this label, so every sibling is visited exactly once.
nextChild:
            xnNext = xnNext.NextSibling()
        Loop

        ' Totals are rounded to three decimals after all elements have been added, not per
        ' element.
        pHdH = Math.Round(pHdH, 3)
        pHdC = Math.Round(pHdC, 3)

        wTrasmissione = True


    End Function

    ''' <summary>
    ''' Returns a new document with root child IU. It walks Edifici|Edificio, then Zone|Zona, then
    ''' Ambienti|Ambiente; the loop variable names are shifted one level relative to the nodes they
    ''' hold. Each Zona gets an IU|Zona node carrying its id. For each room, the Non_Climatizzato
    ''' and Serra_Solare element lists are scanned and qualifying elements are passed to
    ''' ElaboraElementoNC. The input tree is only read.
    ''' </summary>
    Public Function CicloEdificioZonaAmbientiElementi(ByVal xmledifici As Chilkat.Xml) As Chilkat.Xml
        Dim XMLZdT As Chilkat.Xml
        Dim XNodeHiu As Chilkat.Xml
        Dim xnToCopy As Chilkat.Xml

        Dim xNodeZona As Chilkat.Xml
        Dim xnHiu As Chilkat.Xml
        Dim xNodeAmbiente As Chilkat.Xml
        Dim xNodeElemento As Chilkat.Xml
        Dim xnList() As String

        Dim k As Integer
        Dim i As Integer

        XMLZdT = New Chilkat.Xml
        XMLZdT.Clear()

        XNodeHiu = XMLZdT.NewChild("IU", Nothing)
        xNodeZona = xmledifici.FindChild("Edifici|Edificio")
        Do While Not xNodeZona Is Nothing


            ' The Edificio with guid "1000" is skipped entirely.
            If xNodeZona.GetAttrValue("guid") = "1000" Then
                GoTo Lcontinue
            End If
            xNodeAmbiente = xNodeZona.FindChild("Zone|Zona")
            Do While Not xNodeAmbiente Is Nothing
                ' The Zona node is added before any element is checked, so zones with no
                ' qualifying elements still appear, empty.
                xnHiu = XNodeHiu.NewChild("Zona", Nothing)
                xnHiu.AddAttribute("id", xNodeAmbiente.GetAttrValue("id"))
                xNodeElemento = xNodeAmbiente.FindChild("Ambienti|Ambiente")
                Do While Not xNodeElemento Is Nothing

                    If xNodeElemento.FindChild("Elementi").NumChildren > 0 Then
                        ReDim xnList(1)
                        xnList(0) = "Non_Climatizzato"
                        xnList(1) = "Serra_Solare"
                        For k = 0 To 1
                            xnToCopy = xNodeElemento.FindChild("Elementi|" & xnList(k) & "|Elemento")
                            Do While Not xnToCopy Is Nothing
                                ' CInt raises an error if the neighbour code is not numeric. The
                                ' code is matched against the unheated-zone and sunspace
                                ' constants.
                                Select Case CInt(xnToCopy.FindChild("Ambiente_confinante|Codice").Content)
                                    Case INDEX_AC_NONCLIMATIZZATO
                                        ' Only Livello "0" elements start a group. Unheated ones
                                        ' also need the correction-factor source description to
                                        ' equal "Zona non climatizzata".
                                        If xnToCopy.FindChild("Livello").Content = "0" Then
                                            If XMLValueFromPath(xnToCopy, "Fattore_Di_Correzione_Btrx|Origine_Dei_Dati|Descrizione") = "Zona non climatizzata" Then
                                                ElaboraElementoNC(xnToCopy, xNodeElemento, XNodeHiu, xnHiu)
                                            End If
                                        End If
                                    Case INDEX_AC_SERRA_SOLARE
                                        ' A Livello "0" sunspace element is the head of its group.
                                        ' calcolo_Hiu_Area_vs_NC later adds the Livello "1"
                                        ' siblings that follow it.
                                        If xnToCopy.FindChild("Livello").Content = "0" Then
                                            ElaboraElementoNC(xnToCopy, xNodeElemento, XNodeHiu, xnHiu)
                                        End If
                                End Select
                                xnToCopy = xnToCopy.NextSibling
                            Loop
                        Next


                    End If
                    xNodeElemento = xNodeElemento.NextSibling
                Loop

                xNodeAmbiente = xNodeAmbiente.NextSibling
            Loop
Lcontinue:
            xNodeZona = xNodeZona.NextSibling
        Loop
        CicloEdificioZonaAmbientiElementi = XMLZdT

    End Function
    ''' <summary>
    ''' Builds a key from the room guid, "#" and either the sunspace description or the unheated
    ''' zone name. The search for an Ambiente with that key starts at the IU root, so a match under
    ''' an earlier Zona is updated there. If none is found, a new Ambiente with Riscaldamento and
    ''' Raffrescamento children is created under the current Zona.
    ''' </summary>
    Private Sub ElaboraElementoNC(ByVal xmlel As Chilkat.Xml, ByVal xmla As Chilkat.Xml, ByVal xNodeHiu As Chilkat.Xml, ByVal xnHiu As Chilkat.Xml)
        Dim k As Integer
        Dim mserv As String
        Dim ms As String
        Dim hiu As Double
        Dim area As Double
        Dim XNodeSer As Chilkat.Xml
        Dim xnChild As Chilkat.Xml

        Dim zoneNonCli As String
        Dim [cType] As String
        Dim ambienteConf As String
        Dim xNodeScr As Chilkat.Xml
        zoneNonCli = CStr(xmla.GetAttrValue("guid")) + "#"
        ambienteConf = xmlel.FindChild("Ambiente_confinante|Codice").Content
        If ambienteConf = INDEX_AC_SERRA_SOLARE Then
            zoneNonCli = zoneNonCli + XMLValueFromPath(xmlel, "Serra_Solare|Descrizione")
        Else
            zoneNonCli = zoneNonCli + XMLValueFromPath(xmlel, "Fattore_Di_Correzione_Btrx|Zona_Non_Climatizzata")
        End If

        XNodeSer = xNodeHiu.SearchForAttribute(xNodeHiu, "Ambiente", "key", zoneNonCli)
        If XNodeSer Is Nothing Then ' crea il nodo
            ' Rebinding xnHiu affects only this procedure's copy of the reference; the caller
            ' keeps its Zona node.
            xnHiu = xnHiu.NewChild("Ambiente", Nothing)
            xnHiu.AddAttribute("id", xmla.GetAttrValue("id"))
            xnHiu.AddAttribute("key", zoneNonCli)
            If ambienteConf = INDEX_AC_SERRA_SOLARE Then
                xnHiu.AddAttribute("idu", XMLValueFromPath(xmlel, "Serra_Solare|Descrizione"))
            Else
                xnHiu.AddAttribute("idu", xmlel.FindChild("Fattore_Di_Correzione_Btrx|Zona_Non_Climatizzata").Content)
            End If
            ' k = 1 pairs Invernale with Riscaldamento, and k = 2 pairs Estivo with
            ' Raffrescamento.
            For k = 1 To 2
                mserv = IIf(k = 1, "Invernale", "Estivo")
                ms = IIf(k = 1, "Riscaldamento", "Raffrescamento")
                hiu = 0.0R
                area = 0.0R
                If xmlel.FindChild(ms).Content = "True" Then
                    If ambienteConf = INDEX_AC_SERRA_SOLARE Then
                        calcolo_Hiu_Area_vs_NC(xmlel, ms, "SS", hiu, area)
                    Else
                        ' For unheated zones, Hiu is read directly. The area comes from Risultato
                        ' only when Hiu is positive and the element is not PT.
                        hiu = LoadNum(XMLValueFromPath(xmlel, mserv & "|Hiu"))

                        If hiu > 0 Then
                            If xmlel.FindChild("Tipo_Di_Componente|Acronimo").Content <> "PT" Then
                                area = LoadNum(xmlel.FindChild("Risultato").Content)
                            End If
                        End If
                    End If
                End If

                xnChild = xnHiu.NewChild(ms, Nothing)
                If xmlel.FindChild(ms).Content = "True" Then
                    ' Values are rounded to three decimals and passed through ReplaceComma before
                    ' storage.
                    xnChild.NewChild("Hiu", ReplaceComma(Math.Round(hiu, 3)))
                    xnChild.NewChild("Area", ReplaceComma(Math.Round(area, 3)))

                Else
                    ' Inactive services still get "0" nodes, so a later update always finds both
                    ' Hiu and Area.
                    xnChild.NewChild("Hiu", "0")
                    xnChild.NewChild("Area", "0")
                End If
            Next k
        Else 'UPDATE
            For k = 1 To 2
                mserv = IIf(k = 1, "Invernale", "Estivo")
                ms = IIf(k = 1, "Riscaldamento", "Raffrescamento")
                hiu = 0.0R
                area = 0.0R
                If xmlel.FindChild(ms).Content = "True" Then
                    If ambienteConf = INDEX_AC_SERRA_SOLARE Then
                        calcolo_Hiu_Area_vs_NC(xmlel, ms, "SS", hiu, area)
                    Else
                        ' The update branch reads Hiu through FindChild, whereas creation uses
                        ' XMLValueFromPath.
                        hiu = LoadNum(xmlel.FindChild(mserv & "|Hiu").Content)

                        If hiu > 0 Then
                            If xmlel.FindChild("Tipo_Di_Componente|Acronimo").Content <> "PT" Then
                                area = LoadNum(xmlel.FindChild("Risultato").Content)
                            End If
                        End If
                    End If

                    xnChild = XNodeSer.FindChild(ms & "|Hiu")
                    ' Adds to the stored value. Example: an existing 4.5 plus a new 1.25 is stored
                    ' as 5.75.
                    xnChild.Content = ReplaceComma(Math.Round(LoadNum(xnChild.Content) + hiu, 3))
                    xnChild = XNodeSer.FindChild(ms & "|Area")
                    xnChild.Content = ReplaceComma(Math.Round(LoadNum(xnChild.Content) + area, 3))
                End If

            Next k
        End If
    End Sub
    ''' <summary>
    ''' Sums a group starting at xmlStart: the head element plus the consecutive following siblings
    ''' at Livello "1" that share the neighbour acronym. Each contributes surface×U, with U raised
    ''' by the Maggiorazione percentage. Example: surface 10, U 0.5 and 20% give U 0.6 and Hiu 6.
    ''' Hiu is rounded to four decimals and area to two.
    ''' </summary>
    Private Sub calcolo_Hiu_Area_vs_NC(ByVal xmlStart As Chilkat.Xml, ByVal pServizio As String, ByVal pAmbienteConfinante As String, ByRef pHiu As Double, ByRef pArea As Double)
        Dim xmlElem As Chilkat.Xml
        Dim hiu As Double = 0.0R
        Dim area As Double = 0.0R
        Dim trasm As Double
        Dim supe As Double
        Dim maggTrasm As Double
        Dim first As Boolean = True

        xmlElem = xmlStart
        Do While Not xmlElem Is Nothing

            'only in first time extract adiacente non climatizzato
            If XMLValueFromPath(xmlElem, "Ambiente_confinante|Acronimo") <> pAmbienteConfinante Then Exit Do
            ' The head is at Livello "0", so the level test applies only from the second element
            ' onward.
            If first = False Then
                If xmlElem.FindChild("Livello").Content <> "1" Then Exit Do
            End If

            If xmlElem.GetChildContent(pServizio) = True Then

                'the surface must be weighted
                supe = LoadNum(xmlElem.FindChild("Valore|" & pServizio).Content)
                trasm = LoadNum(xmlElem.FindChild("Trasmittanza_Termica").Content)

                maggTrasm = LoadNum(xmlElem.FindChild("Maggiorazione|Valore").Content)

                ' The percentage is applied only when both the transmittance and the increase are
                ' positive.
                If trasm > 0.0 AndAlso maggTrasm > 0.0 Then
                    trasm = trasm + (trasm * maggTrasm) / 100
                End If

                ' PT elements add to Hiu but never to the area.
                If xmlElem.FindChild("Tipo_Di_Componente|Acronimo").Content <> "PT" Then area = area + supe
                hiu = hiu + supe * trasm
            End If

            xmlElem = xmlElem.NextSibling
            first = False
        Loop
        pHiu = Math.Round(hiu, 4)
        pArea = Math.Round(area, 2)
    End Sub

    ''' <summary>
    ''' mese is zero-based, and the season comes from dsinv, with months compared one-based. The
    ''' test wraps across the year end: with mOn 10, gOn 15, mOff 4 and gOff 15, index 9 gives
    ''' GGMese(9)−15+1 (17 for a 31-day month), index 3 gives 15, and index 5 gives 0.
    ''' </summary>
    Public Function fGiorniFunzionamentoMeseRiscaldamento(ByVal mese As Integer) As Integer

        fGiorniFunzionamentoMeseRiscaldamento = 0

        With dsinv
            If mese + 1 <= .mOff Or mese + 1 >= .mOn Then
                If mese + 1 = .mOn Then
                    fGiorniFunzionamentoMeseRiscaldamento = GGMese(mese) - .gOn + 1
                ElseIf mese + 1 = .mOff Then
                    fGiorniFunzionamentoMeseRiscaldamento = .gOff
                Else
                    fGiorniFunzionamentoMeseRiscaldamento = GGMese(mese)
                End If
            End If
        End With
        Exit Function
    End Function
    ''' <summary>
    ''' Same wrap-around rule as above, but mese is one-based, the season comes from mHeatingP.ds,
    ''' and GGMese is indexed with mese−1.
    ''' </summary>
    Public Function fGiorniFunzionamentoMeseRiscaldamentoDPR412(ByVal mese As Integer) As Integer

        fGiorniFunzionamentoMeseRiscaldamentoDPR412 = 0

        With mHeatingP
            If mese <= .ds.mOff Or mese >= .ds.mOn Then
                If mese = .ds.mOn Then
                    fGiorniFunzionamentoMeseRiscaldamentoDPR412 = GGMese(mese - 1) - .ds.gOn + 1
                ElseIf mese = .ds.mOff Then
                    fGiorniFunzionamentoMeseRiscaldamentoDPR412 = .ds.gOff
                Else
                    fGiorniFunzionamentoMeseRiscaldamentoDPR412 = GGMese(mese - 1)
                End If
            End If
        End With
        Exit Function
    End Function

    ''' <summary>
    ''' Cooling days of month mese (one-based) in the building cooling season mCoolingP.ds, counted
    ''' as the cooling code counts gg_attivazione and ds.ng: the start month gives the days after
    ''' gOn, the end month gOff days, so the months add up to ds.ng. Outside the season, or with no
    ''' season (mOn and mOff 0), 0.
    ''' </summary>
    Public Function fGiorniFunzionamentoMeseRaffrescamento(ByVal mese As Integer) As Integer

        fGiorniFunzionamentoMeseRaffrescamento = 0

        With mCoolingP.ds
            ' Unlike the heating functions, this test does not wrap, so the season must have mOn ≤
            ' mOff.
            If mese >= .mOn And mese <= .mOff Then
                ' A season that starts and ends in one month gives gOff−gOn; for example, gOn 10
                ' and gOff 25 give 15.
                If mese = .mOn And mese = .mOff Then
                    fGiorniFunzionamentoMeseRaffrescamento = .gOff - .gOn
                ElseIf mese = .mOn Then
                    ' The start day itself is not counted here, unlike the heating functions' +1.
                    ' Example: gOn 15 in a 30-day month gives 15.
                    fGiorniFunzionamentoMeseRaffrescamento = GGMese(mese - 1) - .gOn
                ElseIf mese = .mOff Then
                    fGiorniFunzionamentoMeseRaffrescamento = .gOff
                Else
                    fGiorniFunzionamentoMeseRaffrescamento = GGMese(mese - 1)
                End If
            End If
        End With
    End Function

End Module
