' Computes the monthly solar gains of one building envelope element for the heating and cooling
' seasons and adds them into twelve-month totals supplied by the caller. The element's exposure
' text is mapped to a column index, which selects shading tables. Reduction factors for
' obstructions, horizontal overhangs and vertical fins are linearly interpolated from those tables
' and combined into one factor per month. That factor is multiplied by an absorption coefficient
' and the monthly irradiance for the exposure, and each product goes into an opaque or a
' transparent accumulator. Extra sky-radiation flows are returned in freshly allocated arrays, and
' in debug mode every intermediate value is stored per zone. Option Compare Text makes every
' string `=` and Select Case comparison in the module case-insensitive.
Option Compare Text

Partial Module mTrasmissione

#Region "Apporti solari"

    ''' <summary>
    ''' Arrays are indexed 0 to 11, so each array argument needs at least twelve elements. The four
    ''' phisol arrays are passed ByVal, but as reference types their element changes reach the
    ''' caller. Values are added to them, not assigned, so the caller must zero them once and then
    ''' call this function once per element. Every path that does not throw returns True.
    ''' </summary>
    Public Function wApportiSolariElemento(ByVal pElemento As Chilkat.Xml, ByVal phisol_OP_H() As Double,
                                            ByVal phisol_OP_C() As Double,
                                            ByVal phisol_TR_H() As Double, ByVal phisol_TR_C() As Double,
                                            ByVal infoDEBUG As Boolean, ByVal consideraTelaioInTrasparenti As Boolean,
                                            ByVal elementoSerraSolare As Boolean,
                                            ByVal guidZ As String, _
                                            ByRef tQSolXS_H() As Double, ByRef tQsolXS_C() As Double) As Boolean
        ' ----------------------------------------------------------------
        ' Dato un elemento dell'involucro calcola il contributo all'equilibrio
        ' del fabbricato in termini di apporti solari
        '
        ' INPUT
        '   pElemento   = elemento xml di cui calcolare gli apporti solari
        '
        ' RETURN
        '   wApportiSolariElemento = True a calcolo eseguito
        ' ----------------------------------------------------------------
        Dim ok As Boolean
        ' Holds the Asol node read for glazing: first the winter node, later reused for the summer
        ' node.
        Dim pElementoInvernale As Chilkat.Xml
        ' Combined monthly shading factor, one entry per month. It stays 1 when no shading
        ' applies.
        Dim asol(11) As Single
        Dim Fh(11), Fs(11), Fe(11) As Single
        Dim csol As Single
        ' Monthly solar factors of the glazing, read from the Asol node's month attributes. Each
        ' entry stays zero until a node has been read.
        Dim asolTR(11) As Single
        ' Monthly irradiance for the element's exposure, copied from the heating or cooling
        ' climate tables.
        Dim mDCli(11) As Single
        Dim phi(11) As Single
        Dim sEsposizione As String
        Dim esp As Integer
        ' angoli gives the five obstruction-angle breakpoints, and angoliMD gives the four
        ' overhang and fin breakpoints. These are the x values that InterpLineare pairs with
        ' fattori and fattoriMD.
        Dim angoli(4) As Single
        Dim angoliMD(3) As Single
        ' Each pass fills these with one month's column of a climate shading table, to be
        ' interpolated against the matching angle array.
        Dim fattori(4) As Single
        Dim fattoriMD(3) As Single

        ok = False
        ' -------------------------------------------
        ' INIZIALIZZAZIONE Tabelle
        ' -------------------------------------------
        ' ------------------------
        ' tabella Falfa Verticali
        ' ------------------------
        angoli(0) = 0  'coeff.esp.vert
        angoli(1) = 10  'coeff.esp.vert
        angoli(2) = 20
        angoli(3) = 30
        angoli(4) = 40
        ' ------------------------
        ' tabella Falfa Orizzontali
        ' ------------------------
        angoliMD(0) = 0  'coeff.esp.horiz
        angoliMD(1) = 30  'coeff.esp.horiz
        angoliMD(2) = 45
        angoliMD(3) = 60
        ' ------------------------

        Dim k As Integer
        Dim dist, alt, ang As Single
        Dim m As Integer
        Dim sAcronimo As String

        ' Debug record. It is filled only when infoDEBUG is set and is stored in the zone at the
        ' end.
        Dim E As New ApportiSolariE
        Dim guid As String = pElemento.GetAttrValue("guid")
        If infoDEBUG Then
            E.guid = guid
            E.id = pElemento.GetChildContent("Descrizione")
        End If

        ' An empty result leaves sEsposizione as Nothing, which no Case below matches unless a
        ' table entry is itself empty.
        sEsposizione = XMLValueFromPath(pElemento, "Esposizione|Descrizione")
        ' A solar greenhouse element with no exposure that borders ground is given entry 1. Entry
        ' 1 skips shading and, in the greenhouse branches below, selects the Hor irradiance table.
        If elementoSerraSolare Then
            If sEsposizione = Nothing Then
                If XMLValueFromPath(pElemento, "Ambiente_confinante|Descrizione") = "Terreno" Then sEsposizione = garrayEsposizioneElemento(1)
            End If
        End If

        ' esp is the third index of mFhor, mFov and mFfin. Entries 0 and 1, and any unmatched
        ' text, leave it at -1, which skips all shading. The pairs 3/9, 4/8 and 5/7 share one
        ' column each.
        esp = -1
        Dim pOmbre As Chilkat.Xml
        Dim asolEst As Single
        Select Case LCase(sEsposizione)
            Case LCase(garrayEsposizioneElemento(0)), LCase(garrayEsposizioneElemento(1))
                esp = -1
            Case LCase(garrayEsposizioneElemento(2))
                esp = 2
            Case LCase(garrayEsposizioneElemento(3)), LCase(garrayEsposizioneElemento(9))
                esp = 3
            Case LCase(garrayEsposizioneElemento(4)), LCase(garrayEsposizioneElemento(8))
                esp = 1
            Case LCase(garrayEsposizioneElemento(5)), LCase(garrayEsposizioneElemento(7))
                esp = 4
            Case LCase(garrayEsposizioneElemento(6))
                esp = 0
        End Select

        '---------------------------------------------
        ' INIZIALIZZAZIONE array interni alla funzione
        ' --------------------------------------------
        For k = 0 To 11
            Fh(k) = 1 'fattore di riduzione della radiazione diretta per ostruzioni
            Fs(k) = 1 'fattore di riduzione della radiazione diretta per aggetti orizzontali 
            Fe(k) = 1 'fattore di riduzione della radiazione diretta per aggetti verticali
            asol(k) = 1 'array dei fattori di riduzione complessivi della radiazione solare
        Next
        ' --------------------------------------------------------
        ' calcolo DEI FATTORI di riduzione della radiazione solare
        '---------------------------------------------------------
        If esp >= 0 Then
            ' ostruzioni esterne
            ang = 0
            ' If both distance and height are non-zero, the angle is derived from them by
            ' CalcolaAngolo. If either is zero, the stored angle is used instead. Because Not
            ' binds looser than `=`, the test reads as dist <> 0 And alt <> 0.
            pOmbre = XMLPointerToPath(pElemento, "Ostruzioni")
            dist = LoadNum(XMLValueFromPath(pOmbre, "Distanza"))
            alt = LoadNum(XMLValueFromPath(pOmbre, "Altezza"))
            If Not dist = 0 And Not alt = 0 Then
                ang = CalcolaAngolo(dist, alt)
            Else
                ang = LoadNum(XMLValueFromPath(pOmbre, "Angolo"))
            End If
            ' A zero or negative angle leaves Fh at 1, which means no reduction.
            If ang > 0 Then
                For k = 0 To 11
                    For m = 0 To 4
                        ' mFhor is indexed (month, angle breakpoint, exposure column).
                        fattori(m) = DClimatici.mFhor(k, m, esp)
                    Next
                    ' The 4 passed to InterpLineare is the last index of the five-point arrays.
                    ' For example, ang = 25 falls between the 20 and 30 breakpoints, so the result
                    ' lies between fattori(2) and fattori(3). It is rounded to three decimals.
                    Fh(k) = Math.Round(InterpLineare(angoli, fattori, 4, ang), 3)
                Next
                If infoDEBUG Then
                    For k = 0 To 11
                        E.Fhor(k) = Fh(k)
                    Next
                End If
            End If

            ' aggetti orizzontali
            ang = 0
            ' The Aggetti node holds both horizontal overhang and vertical fin data. pOmbre is not
            ' reassigned before the fin values are read at the next step.
            pOmbre = XMLPointerToPath(pElemento, "Aggetti")
            dist = LoadNum(XMLValueFromPath(pOmbre, "Orizzontale_Distanza"))
            alt = LoadNum(XMLValueFromPath(pOmbre, "Orizzontale_Profondita"))
            If Not dist = 0 And Not alt = 0 Then
                ang = CalcolaAngolo(dist, alt)
            Else
                ang = LoadNum(XMLValueFromPath(pOmbre, "Orizzontale_Angolo"))
            End If
            If ang > 0 Then
                For k = 0 To 11
                    For m = 0 To 3
                        fattoriMD(m) = DClimatici.mFov(k, m, esp)
                    Next
                    ' Here 3 is the last index of the four-point arrays angoliMD and fattoriMD.
                    Fs(k) = Math.Round(InterpLineare(angoliMD, fattoriMD, 3, ang), 3)
                Next
                If infoDEBUG Then
                    For k = 0 To 11
                        E.Fov(k) = Fs(k)
                    Next
                End If
            End If

            ' aggetti verticali
            ang = 0
            ' Fin distance, depth and angle come from the same Aggetti node as the overhang.
            dist = LoadNum(XMLValueFromPath(pOmbre, "Verticale_Distanza"))
            alt = LoadNum(XMLValueFromPath(pOmbre, "Verticale_Profondita"))
            If Not dist = 0 And Not alt = 0 Then
                ang = CalcolaAngolo(dist, alt)
            Else
                ang = LoadNum(XMLValueFromPath(pOmbre, "Verticale_Angolo"))
            End If
            If ang > 0 Then
                For k = 0 To 11
                    For m = 0 To 3
                        fattoriMD(m) = DClimatici.mFfin(k, m, esp)
                    Next
                    Fe(k) = Math.Round(InterpLineare(angoliMD, fattoriMD, 3, ang), 3)
                Next
                If infoDEBUG Then
                    For k = 0 To 11
                        E.Ffin(k) = Fe(k)
                    Next
                End If
            End If

            For k = 0 To 11
                ' The overhang and fin factors are multiplied and passed through fMin. The result
                ' is then scaled by the obstruction factor and rounded to three decimals, giving
                ' one combined factor per month.
                asol(k) = Math.Round(Fh(k) * fMin(Fs(k) * Fe(k)), 3)
            Next
        End If

        '---------------------------------------------
        ' Calcolo del coefficiente di assorbimento solare
        '--------------------------------------------
        If XMLValueFromPath(pElemento, "Tipo_Di_Componente|Acronimo") = "TR" Then
            asolEst = Math.Round(CalcoloAsolEst(pElemento, asol(6)), 4)
        End If

        If infoDEBUG Then
            For k = 0 To 11
                E.FSob(k) = asol(k)
            Next
        End If
        If infoDEBUG Then E.Asol = asolEst

        ' --------------------------------------------
        ' Valutazione degli apporti solari stagionali
        ' --------------------------------------------
        ' riscaldamento
        ' ----------------------------------------
        sAcronimo = XMLValueFromPath(pElemento, "Tipo_Di_Componente|Acronimo")
        ' Heating gains are computed only when the Riscaldamento child's text equals True.
        If pElemento.GetChildContent("Riscaldamento") = "True" Then
            ' Each exposure takes its irradiance from the heating climate set DClimaticiH. For
            ' greenhouse elements, entries 0 and 1 swap the Hor and HdH tables. An unmatched
            ' exposure leaves mDCli unchanged.
            Select Case LCase(sEsposizione)
                Case LCase(garrayEsposizioneElemento(0))
                    If Not elementoSerraSolare Then
                        fCopyArray(DClimaticiH.Hor, mDCli)
                    Else
                        fCopyArray(DClimaticiH.HdH, mDCli)
                    End If
                Case LCase(garrayEsposizioneElemento(1))
                    If Not elementoSerraSolare Then
                        fCopyArray(DClimaticiH.HdH, mDCli)
                    Else
                        fCopyArray(DClimaticiH.Hor, mDCli)
                    End If
                Case LCase(garrayEsposizioneElemento(2))
                    fCopyArray(DClimaticiH.Hn, mDCli)
                Case LCase(garrayEsposizioneElemento(3)), LCase(garrayEsposizioneElemento(9))
                    fCopyArray(DClimaticiH.Hnone, mDCli)
                Case LCase(garrayEsposizioneElemento(4)), LCase(garrayEsposizioneElemento(8))
                    fCopyArray(DClimaticiH.Heo, mDCli)
                Case LCase(garrayEsposizioneElemento(5)), LCase(garrayEsposizioneElemento(7))
                    fCopyArray(DClimaticiH.Hsose, mDCli)
                Case LCase(garrayEsposizioneElemento(6))
                    fCopyArray(DClimaticiH.Hs, mDCli)
            End Select

            If infoDEBUG Then
                For k = 0 To 11
                    E.Risc.ISOL(k) = Math.Round(mDCli(k), 4)
                Next
            End If

            Select Case sAcronimo
                Case "OP"
                    If Not elementoSerraSolare Then
                        ' ------------------------------------
                        ' caso di elemento opaco qualsiasi, 
                        ' quindi non serresolari
                        ' ------------------------------------
                        csol = LoadNum(XMLValueFromPath(pElemento, "Invernale|Asol"))
                    Else
                        ' ------------------------------------
                        ' caso elemento serresolare opaco
                        ' ------------------------------------
                        csol = LoadNum(XMLValueFromPath(pElemento, "Valore|Riscaldamento"))
                        csol = csol * LoadNum(XMLValueFromPath(pElemento, "Fattore_assorbimento_solare"))
                    End If

                    For k = 0 To 11
                        ' The gain is the shading factor times the coefficient times the
                        ' irradiance. For example, asol 0.9, csol 0.6 and mDCli 50 give phi 27,
                        ' which is added to the opaque heating total.
                        phi(k) = asol(k) * csol * mDCli(k)
                        phisol_OP_H(k) = phisol_OP_H(k) + phi(k)
                    Next

                    If infoDEBUG Then
                        E.Risc.AsolOP = Math.Round(csol, 4)
                        For k = 0 To 11
                            E.Risc.PHI(k) = Math.Round(phi(k), 3)
                        Next
                    End If

                Case "TR"
                    ' ----------------------------------------------------------------------------------------------------------
                    ' caso di elemento trasparente con telaio qualsiasi, 
                    ' NON SERRA SOLARE
                    ' ----------------------------------------------------------------------------------------------------------
                    If consideraTelaioInTrasparenti AndAlso Not elementoSerraSolare Then ' contributo del telaio
                        csol = 0.6
                        csol = csol * LoadNum(XMLValueFromPath(pElemento, "Rse"))
                        csol = csol * LoadNum(XMLValueFromPath(pElemento, "Trasmittanza_Termica"))
                        csol = csol * (LoadNum(XMLValueFromPath(pElemento, "Valore|Riscaldamento")) - LoadNum(XMLValueFromPath(pElemento, "Superficie_Vetro_Totale|Riscaldamento")))
                        For k = 0 To 11
                            phi(k) = asol(k) * csol * mDCli(k)
                            phisol_OP_H(k) = phisol_OP_H(k) + phi(k)
                        Next

                        ' E.Risc.PHI set here is overwritten below by the glass gains whenever
                        ' debug output is on.
                        If infoDEBUG Then
                            E.Risc.AsolOP = Math.Round(csol, 4)
                            For k = 0 To 11
                                E.Risc.PHI(k) = Math.Round(phi(k), 3)
                            Next
                        End If
                        ' Fine calcolo Telaio
                    End If

                    ' The month attribute names come from gMonthDesc. If the node is missing,
                    ' asolTR keeps its previous contents.
                    pElementoInvernale = XMLPointerToPath(pElemento, "Invernale|Asol")
                    If pElementoInvernale IsNot Nothing Then
                        For k = 0 To 11
                            asolTR(k) = LoadNum(pElementoInvernale.GetAttrValue(gMonthDesc(k)))
                        Next
                    End If

                    For k = 0 To 11
                        ' Glass gains go to the transparent heating accumulator, separate from the
                        ' frame gains above.
                        phi(k) = asol(k) * asolTR(k) * mDCli(k)
                        phisol_TR_H(k) = phisol_TR_H(k) + phi(k)
                    Next
                    If infoDEBUG Then
                        For k = 0 To 11
                            E.Risc.AsolTR(k) = Math.Round(asolTR(k), 4)
                        Next
                        For k = 0 To 11
                            E.Risc.PHI(k) = Math.Round(phi(k), 3)
                        Next
                    End If
                    ' fine CASO TR

                Case "PV"
                    ' A PV element contributes only inside a solar greenhouse, as area × 0.6 ×
                    ' shading × irradiance, added to the opaque total. Elsewhere it adds nothing.
                    If elementoSerraSolare = True Then
                        csol = LoadNum(XMLValueFromPath(pElemento, "Valore|Riscaldamento"))
                        For k = 0 To 11
                            phi(k) = asol(k) * mDCli(k) * 0.6 * csol
                            phisol_OP_H(k) = phisol_OP_H(k) + phi(k)
                        Next
                        If infoDEBUG Then
                            E.Risc.AsolOP = Math.Round(csol, 4)
                            For k = 0 To 11
                                E.Risc.PHI(k) = Math.Round(phi(k), 3)
                            Next
                        End If
                    End If
                    ' fine CASO PV
            End Select
            ' fine according to Case sAcronimo
        End If
        ' raffrescamento
        ' ----------------------------------------

        If pElemento.GetChildContent("Raffrescamento") = "True" Then

            ' The cooling season mirrors the heating logic but reads irradiance from DClimatici
            ' instead of DClimaticiH.
            Select Case LCase(sEsposizione)
                Case LCase(garrayEsposizioneElemento(0))
                    If Not elementoSerraSolare Then
                        fCopyArray(DClimatici.Hor, mDCli)
                    Else
                        fCopyArray(DClimatici.HdH, mDCli)
                    End If
                Case LCase(garrayEsposizioneElemento(1))
                    If Not elementoSerraSolare Then
                        fCopyArray(DClimatici.HdH, mDCli)
                    Else
                        fCopyArray(DClimatici.Hor, mDCli)
                    End If
                Case LCase(garrayEsposizioneElemento(2))
                    fCopyArray(DClimatici.Hn, mDCli)
                Case LCase(garrayEsposizioneElemento(3)), LCase(garrayEsposizioneElemento(9))
                    fCopyArray(DClimatici.Hnone, mDCli)
                Case LCase(garrayEsposizioneElemento(4)), LCase(garrayEsposizioneElemento(8))
                    fCopyArray(DClimatici.Heo, mDCli)
                Case LCase(garrayEsposizioneElemento(5)), LCase(garrayEsposizioneElemento(7))
                    fCopyArray(DClimatici.Hsose, mDCli)
                Case LCase(garrayEsposizioneElemento(6))
                    fCopyArray(DClimatici.Hs, mDCli)
            End Select

            If infoDEBUG Then
                For k = 0 To 11
                    ' Cooling irradiance is rounded to three decimals in the debug record, while
                    ' heating uses four.
                    E.Raff.ISOL(k) = Math.Round(mDCli(k), 3)
                Next
            End If

            Select Case sAcronimo
                Case "OP"
                    ' -------------------------------------------
                    ' caso di elemento opaco qulsiasi
                    ' -------------------------------------------
                    If Not elementoSerraSolare Then
                        ' A plain opaque element uses its summer Asol value here.
                        csol = LoadNum(XMLValueFromPath(pElemento, "Estivo|Asol"))
                    Else
                        csol = LoadNum(XMLValueFromPath(pElemento, "Valore|Raffrescamento"))
                        csol = csol * LoadNum(XMLValueFromPath(pElemento, "Fattore_assorbimento_solare"))
                    End If
                    For k = 0 To 11
                        phi(k) = asol(k) * csol * mDCli(k)
                        phisol_OP_C(k) = phisol_OP_C(k) + phi(k)
                    Next
                    If infoDEBUG Then
                        E.Raff.AsolOP = Math.Round(csol, 4)
                        For k = 0 To 11
                            E.Raff.PHI(k) = Math.Round(phi(k), 3)
                        Next
                    End If
                Case "TR"
                    If consideraTelaioInTrasparenti AndAlso Not elementoSerraSolare Then
                        ' -------------------------------------------
                        ' caso di elemento trasparente con telaio
                        ' -------------------------------------------

                        csol = 0.6
                        csol = csol * LoadNum(XMLValueFromPath(pElemento, "Rse"))
                        csol = csol * LoadNum(XMLValueFromPath(pElemento, "Trasmittanza_Termica"))
                        ' The frame area for cooling is the cooling area minus the cooling glass
                        ' area.
                        csol = csol * (LoadNum(XMLValueFromPath(pElemento, "Valore|Raffrescamento")) - LoadNum(XMLValueFromPath(pElemento, "Superficie_Vetro_Totale|Raffrescamento")))

                        For k = 0 To 11
                            phi(k) = asol(k) * csol * mDCli(k)
                            phisol_OP_C(k) = phisol_OP_C(k) + phi(k)
                        Next
                        If infoDEBUG Then
                            E.Raff.AsolOP = Math.Round(csol, 4)
                            For k = 0 To 11
                                E.Raff.PHI(k) = Math.Round(phi(k), 3)
                            Next
                        End If
                    End If

                    ' The same variable now holds the summer Asol node. If that node is missing,
                    ' the heating-season factors already in asolTR are reused.
                    pElementoInvernale = XMLPointerToPath(pElemento, "Estivo|Asol")
                    If pElementoInvernale IsNot Nothing Then
                        For k = 0 To 11
                            asolTR(k) = LoadNum(pElementoInvernale.GetAttrValue(gMonthDesc(k)))
                        Next
                    End If

                    For k = 0 To 11
                        phi(k) = asol(k) * asolTR(k) * mDCli(k)
                        ' Glass cooling gains accumulate in the transparent cooling array.
                        phisol_TR_C(k) = phisol_TR_C(k) + phi(k)
                    Next

                    If infoDEBUG Then
                        For k = 0 To 11
                            E.Raff.AsolTR(k) = Math.Round(asolTR(k), 4)
                        Next
                        For k = 0 To 11
                            E.Raff.PHI(k) = Math.Round(phi(k), 3)
                        Next
                    End If

                    ' fine caso TR

                Case "PV"
                    ' -------------------------------------------
                    ' caso di elemento di un piano verticale
                    ' -------------------------------------------
                    If elementoSerraSolare = True Then
                        ' A greenhouse PV element uses its cooling area with the same fixed 0.6
                        ' factor.
                        csol = LoadNum(XMLValueFromPath(pElemento, "Valore|Raffrescamento"))
                        For k = 0 To 11
                            phi(k) = asol(k) * mDCli(k) * 0.6 * csol
                            phisol_OP_C(k) = phisol_OP_C(k) + phi(k)
                        Next

                        If infoDEBUG Then
                            E.Raff.AsolOP = Math.Round(csol, 4)
                            For k = 0 To 11
                                E.Raff.PHI(k) = Math.Round(phi(k), 3)
                            Next
                        End If
                    End If
                    ' FINE CASO PV
            End Select


            ' fine according to Case sAcronimo
        End If

        ' --------------------------------------------
        ' Valutazione degli EXTRAFLUSSI DOVUTI ALLA VOLTA CELESTE SU SUP TRASPARENTI
        ' --------------------------------------------
        ReDim tQSolXS_H(11)
        ' ReDim gives both ByRef outputs new zero-filled twelve-element arrays on each call, so
        ' nothing from a previous element carries over.
        ReDim tQsolXS_C(11)
        ' Greenhouse elements skip the sky-radiation calculation and return all zeros.
        If Not elementoSerraSolare Then
            extraFlussoRadiazioneVoltaCelesteElemento(pElemento, tQSolXS_H, tQsolXS_C)
        End If
        If infoDEBUG Then
            For k = 0 To 11
                E.Risc.QXS(k) = tQSolXS_H(k)
                E.Raff.QXS(k) = tQsolXS_C(k)
            Next
            ' The debug record is stored in the zone named by guidZ, keyed by the element's guid
            ' attribute.
            DatiC.ZoneT(guidZ).ASol_EL.Add(guid, E)
        End If

        ' The result is True whenever execution gets this far.
        ok = True

        Return ok

    End Function


#End Region


End Module
