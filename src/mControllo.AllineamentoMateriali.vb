' Recalculates every opaque and transparent component stored in the project XML (xmlStrutturePRJ)
' and writes the refreshed material data, thermal results and regulatory check outcomes back into
' the same nodes. Opaque components with computed data rebuild their layer arrays from the
' material archive or from the grid, run CalcoloOpachi, then run the transmittance, mass,
' phase-shift and hygrometric checks. Transparent components get the glass Ug from CalcRs.CalcUg
' and the window Uw from CalcUw; two-part frames combine an inner and an outer window. Both loops
' share locals declared once at the top, so struct fields not set for the current component carry
' over from the previous one. The first missing climate data, undefined component or inconsistent
' node shows a message, returns False and keeps the updates already written; True comes only after
' both lists are finished, and Option Compare Text makes comparisons such as the "True" checks
' case-insensitive.
Option Compare Text
Imports Chilkat
Imports System.Math
Imports C1.WPF.Excel
Imports C1.C1Excel
Imports C1.WPF.FlexGrid
Imports IXDEZA.mAltro
Imports System.Collections.ObjectModel
Imports IXDEZA.mConfrontoStrutture
Partial Module mControllo


    ''' <summary>
    ''' Walks the opaque structures first and the transparent ones second, both found under
    ''' xmlStrutturePRJ. Each node is changed in place with UpdateChildContent, so the caller sees
    ''' the recalculated project through the same XML tree. Every failure path calls cNuovoMessaggio
    ''' before returning False.
    ''' </summary>
    Private Function AllineamentoMaterialiInStrutture() As Boolean
        ' iChild is the current Struttura, iChild1 its Dati_Componente, and iChild2 to iChild4 are
        ' reused as scratch pointers to layers, output sections and verification nodes; their
        ' meaning changes from block to block.
        Dim iChild, iChild1, iChild2, iChild3, iChild4 As Chilkat.Xml
        Dim sCod, sCodLayer As String
        Dim iTipoDati, iIndex As Integer
        Dim iTipoSerramento As Integer
        Dim dSpessCV As Double
        Dim fConduttività As Single
        ' Created once for all opaque structures, so rsi and rse keep the previous structure's
        ' values when a component has no Rsi node.
        Dim uStrutOpacaIN As New mAllineamentoStrutture.StrutturaOpacoInput
        Dim uRisStrutturaOp As New mAllineamentoStrutture.RisultatiOpaco
        Dim sZona, sGiacitura, sVerificaLimMassaS, sVerificaLimMassaF As String
        Dim dMin, dMinIrradianza, dMinMassaS, dMinMassaF, dVerificaResistenza As Single
        Dim sNote As String
        Dim sNodoSerramento As String
        Dim sVerificaIrraMChieste As String

        Dim iPos As Integer


        ' Holds one text note per layer of the current opaque structure, in file order from first
        ' layer to last.
        Dim cArrayMateriali As New Collection
        ' Same notes as cArrayMateriali in reverse order, handed to AggiornaVerificaIgrometrica.
        ' Only the opaque loop refills it, so the transparent loop passes whatever the last
        ' computed opaque structure left in it.
        Dim cArrayMaterialiInvertiti As New Collection

        Dim xmlNode_Us, xmlNode_Uw As Chilkat.Xml
        Dim fRsi, fRse As Single
        Dim dEmissivita, dDistanza As Single
        ' fVetri and uStrutturaIN are built once before the transparent loop; values such as
        ' resistenza, Kws and fshut persist into the next structure whenever a branch does not
        ' assign them.
        Dim fVetri As New RisultatiCF
        Dim uStrutturaIN As New mAltro.StrutturaCFInput


        '-----------------------------------------------
        'INIZIO METODO
        '------------------------------------------------

        '-----------
        'OPACHI
        '-----------
        iChild = xmlStrutturePRJ.FindChild("Opachi|Struttura")

        ' One pass per opaque Struttura node, moving on with NextSibling until none is left.
        Do While Not iChild Is Nothing
            'Codice identificativo
            sCod = iChild.GetAttributeValue(0)

            '-----------------------------------
            iChild1 = iChild.FindChild("Dati_Componente")

            'Tipo di dati utilizzato per la generazione della struttura (Dato tabellare o calcolato)
            iTipoDati = iChild1.FindChild("Origine_Dei_Dati|Codice").Content

            ' Rse is read only together with Rsi, so a component must carry both nodes or neither.
            If Not iChild1.FindChild("Rsi") Is Nothing Then
                uStrutOpacaIN.rsi = LoadNum(iChild1.FindChild("Rsi").Content)
                uStrutOpacaIN.rse = LoadNum(iChild1.FindChild("Rse").Content)
            End If

            'Layers
            If iTipoDati = 1 Then

                ' Walks the layers in document order; an absent Layers|Layer node means the
                ' component has no materials and is rejected further down.
                iChild2 = iChild1.FindChild("Layers|Layer")
                If Not iChild2 Is Nothing Then
                    'Se il nodo layer esiste contiene sempre almeno 1 strato

                    iIndex = 0
                    'svuoto la collection
                    For iPos = 1 To cArrayMateriali.Count
                        ' Collection indices are 1-based, and removing item 1 Count times empties
                        ' it whatever its size.
                        cArrayMateriali.Remove(1)
                    Next

                    ' Starts at -1 because every layer increments the index before use, so the
                    ' first layer lands at index 0.
                    iIndex = -1
                    Do While Not iChild2 Is Nothing


                        ' A code starting with "#" marks a layer typed by hand and skips the
                        ' archive lookup; any other code is looked up in the material archive.
                        sCodLayer = iChild2.FindChild("Codice").Content

                        'Salvataggio del materiale per codice
                        If Not Left(sCodLayer, 1) = "#" Then

                            'Codice del Materiale
                            If Not LeggiMaterialeXComposizione(iChild3, sCodLayer) Then
                                ' Severity 1 only warns: processing continues, and the Else branch
                                ' below falls back to the values stored in the layer node.
                                cNuovoMessaggio(1, "Il materiale " & sCodLayer & ", nel componente " & sCod & ", non esiste in archivio! Verranno usati i dati presenti nella griglia.")
                            End If

                            ' Growing all ten arrays together with ReDim Preserve keeps them
                            ' parallel, so index i describes the same layer in codice, spess,
                            ' massa and the others.
                            iIndex += 1

                            'Ridimensiono gli array..
                            ReDim Preserve uStrutOpacaIN.codice(iIndex)
                            ReDim Preserve uStrutOpacaIN.spess(iIndex)
                            ReDim Preserve uStrutOpacaIN.massa(iIndex)
                            ReDim Preserve uStrutOpacaIN.condutti(iIndex)
                            ReDim Preserve uStrutOpacaIN.condutza(iIndex)
                            ReDim Preserve uStrutOpacaIN.capter(iIndex)
                            ReDim Preserve uStrutOpacaIN.Categ(iIndex)
                            ReDim Preserve uStrutOpacaIN.Intonaco(iIndex)
                            ReDim Preserve uStrutOpacaIN.resistenza(iIndex)
                            ReDim Preserve uStrutOpacaIN.Mu(iIndex)

                            uStrutOpacaIN.codice(iIndex) = iChild2.GetChildContent("Codice")
                            ' iChild3 holds the archive record when the lookup found one; when it
                            ' is Nothing, the grid values are used instead.
                            If Not iChild3 Is Nothing Then
                                uStrutOpacaIN.Categ(iIndex) = iChild3.GetChildContent("Categoria")

                                uStrutOpacaIN.massa(iIndex) = LoadNum(iChild3.GetChildContent("Massa_Volumica"))
                                'Spessore

                                If LoadNum(iChild3.GetChildContent("Spessore")) > 0 Then
                                    uStrutOpacaIN.spess(iIndex) = LoadNum(iChild3.GetChildContent("Spessore"))
                                Else
                                    uStrutOpacaIN.spess(iIndex) = LoadNum(iChild2.GetChildContent("Spessore"))
                                End If

                                uStrutOpacaIN.condutti(iIndex) = LoadNum(iChild3.GetChildContent("ConduttivitaCalcolo"))
                                uStrutOpacaIN.condutza(iIndex) = LoadNum(iChild3.GetChildContent("Conduttanza"))

                                ' When no conductivity is given it is rebuilt from conductance
                                ' times thickness; for example condutza 5 and spess 0.2 give
                                ' condutti 1.0.
                                If uStrutOpacaIN.condutti(iIndex) = 0 Then uStrutOpacaIN.condutti(iIndex) = uStrutOpacaIN.condutza(iIndex) * uStrutOpacaIN.spess(iIndex)

                                uStrutOpacaIN.capter(iIndex) = LoadNum(iChild3.GetChildContent("Capacita_Termica_Specifica"))

                                uStrutOpacaIN.Intonaco(iIndex) = IIf(iChild3.GetChildContent("Intonaco"), "True", "False")
                                'Se si verifica una variazione..
                                iChild2.UpdateChildContent("Categoria", iChild3.GetChildContent("Categoria"))
                                iChild2.UpdateChildContent("Descrizione", iChild3.GetChildContent("Descrizione"))
                                iChild2.UpdateChildContent("Intonaco", IIf(uStrutOpacaIN.Intonaco(iIndex) = True, "True", "False"))

                                ' Conductivity and conductance keep three decimals, thickness
                                ' five, and heat capacity is rounded to a whole number;
                                ' ReplaceComma formats each rounded number before it goes into the
                                ' XML.
                                iChild2.UpdateChildContent("ConduttivitaCalcolo", ReplaceComma(Round(LoadNum(iChild3.GetChildContent("ConduttivitaCalcolo")), 3)))
                                iChild2.UpdateChildContent("Spessore", ReplaceComma(Round(uStrutOpacaIN.spess(iIndex), 5)))
                                iChild2.UpdateChildContent("Conduttanza", ReplaceComma(Round(uStrutOpacaIN.condutza(iIndex), 3)))
                                iChild2.UpdateChildContent("Massa_Volumica", ReplaceComma(Round(LoadNum(iChild3.GetChildContent("Massa_Volumica")), 3)))
                                iChild2.UpdateChildContent("Capacita_Termica", ReplaceComma(Round(LoadNum(iChild3.GetChildContent("Capacita_Termica_Specifica")), 0)))

                                'Res Vapore
                                uStrutOpacaIN.Mu(iIndex) = LoadNum(iChild3.GetChildContent("ResVapDry"))

                                ' The layer node later receives Mu as it stands after
                                ' CaricaResVapDry has run with the archive record.
                                CaricaResVapDry(iChild3, uStrutOpacaIN.Mu(iIndex))

                                iChild2.UpdateChildContent("ResVapDry", uStrutOpacaIN.Mu(iIndex))

                                'Calcolo dello Sd
                                dSpessCV = CalcoloSD(uStrutOpacaIN.spess(iIndex), uStrutOpacaIN.Mu(iIndex))
                                iChild2.UpdateChildContent("Sd", ReplaceComma(Round(dSpessCV, 5)))

                                ' The resistance takes the conductivity straight from the archive
                                ' record, together with the conductance and thickness already
                                ' chosen, and is stored with seven decimals.
                                uStrutOpacaIN.resistenza(iIndex) = CalcoloResistenza(LoadNum(iChild3.GetChildContent("ConduttivitaCalcolo")), uStrutOpacaIN.condutza(iIndex), uStrutOpacaIN.spess(iIndex))
                                iChild2.UpdateChildContent("Resistenza", ReplaceComma(Round(uStrutOpacaIN.resistenza(iIndex), 7)))
                            Else
                                'caso in cui venga inserito manualmente il codice o cambia tipo di dato
                                uStrutOpacaIN.codice(iIndex) = sCodLayer
                                uStrutOpacaIN.Categ(iIndex) = ""

                                uStrutOpacaIN.massa(iIndex) = LoadNum(iChild2.GetChildContent("Massa_Volumica"))
                                'Spessore
                                uStrutOpacaIN.spess(iIndex) = LoadNum(iChild2.GetChildContent("Spessore"))
                                uStrutOpacaIN.condutti(iIndex) = LoadNum(iChild2.GetChildContent("ConduttivitaCalcolo"))
                                uStrutOpacaIN.condutza(iIndex) = LoadNum(iChild2.GetChildContent("Conduttanza"))


                                If uStrutOpacaIN.condutti(iIndex) = 0 Then uStrutOpacaIN.condutti(iIndex) = uStrutOpacaIN.condutza(iIndex) * uStrutOpacaIN.spess(iIndex)


                                uStrutOpacaIN.capter(iIndex) = LoadNum(iChild2.GetChildContent("Capacita_Termica"))

                                ' Defaults to False, and takes the node's value only when an
                                ' Intonaco child exists.
                                uStrutOpacaIN.Intonaco(iIndex) = False

                                If Not iChild2.FindChild("Intonaco") Is Nothing Then
                                    uStrutOpacaIN.Intonaco(iIndex) = IIf(iChild2.GetChildContent("Intonaco"), "True", "False")
                                End If

                                'Res Vapore
                                uStrutOpacaIN.Mu(iIndex) = LoadNum(iChild2.GetChildContent("ResVapDry"))

                                'Calcolo dello Sd
                                dSpessCV = CalcoloSD(uStrutOpacaIN.spess(iIndex), uStrutOpacaIN.Mu(iIndex))
                                'Ricalcolo della resistenza
                                uStrutOpacaIN.resistenza(iIndex) = CalcoloResistenza(uStrutOpacaIN.condutti(iIndex), uStrutOpacaIN.condutza(iIndex), uStrutOpacaIN.spess(iIndex))


                            End If

                        Else
                            'Caso in cui gli elementi siano inseriti MANUALMENTE dall'utente

                            iIndex += 1

                            ReDim Preserve uStrutOpacaIN.codice(iIndex)
                            ReDim Preserve uStrutOpacaIN.spess(iIndex)
                            ReDim Preserve uStrutOpacaIN.massa(iIndex)
                            ReDim Preserve uStrutOpacaIN.condutti(iIndex)
                            ReDim Preserve uStrutOpacaIN.condutza(iIndex)
                            ReDim Preserve uStrutOpacaIN.capter(iIndex)
                            ReDim Preserve uStrutOpacaIN.Categ(iIndex)
                            ReDim Preserve uStrutOpacaIN.Intonaco(iIndex)
                            ReDim Preserve uStrutOpacaIN.resistenza(iIndex)
                            ReDim Preserve uStrutOpacaIN.Mu(iIndex)

                            uStrutOpacaIN.codice(iIndex) = sCodLayer
                            uStrutOpacaIN.Categ(iIndex) = ""

                            uStrutOpacaIN.massa(iIndex) = LoadNum(iChild2.GetChildContent("Massa_Volumica"))
                            'Spessore
                            uStrutOpacaIN.spess(iIndex) = LoadNum(iChild2.GetChildContent("Spessore"))
                            uStrutOpacaIN.condutti(iIndex) = LoadNum(iChild2.GetChildContent("ConduttivitaCalcolo"))
                            uStrutOpacaIN.condutza(iIndex) = LoadNum(iChild2.GetChildContent("Conduttanza"))
                            If uStrutOpacaIN.condutti(iIndex) = 0 Then uStrutOpacaIN.condutti(iIndex) = uStrutOpacaIN.condutza(iIndex) * uStrutOpacaIN.spess(iIndex)

                            uStrutOpacaIN.capter(iIndex) = LoadNum(iChild2.GetChildContent("Capacita_Termica"))

                            uStrutOpacaIN.Intonaco(iIndex) = False

                            If Not iChild2.FindChild("Intonaco") Is Nothing Then
                                uStrutOpacaIN.Intonaco(iIndex) = IIf(iChild2.GetChildContent("Intonaco"), "True", "False")
                            End If

                            'Res Vapore
                            uStrutOpacaIN.Mu(iIndex) = LoadNum(iChild2.GetChildContent("ResVapDry"))

                            'Calcolo dello Sd
                            dSpessCV = CalcoloSD(uStrutOpacaIN.spess(iIndex), uStrutOpacaIN.Mu(iIndex))
                            'Ricalcolo della resistenza
                            uStrutOpacaIN.resistenza(iIndex) = CalcoloResistenza(uStrutOpacaIN.condutti(iIndex), uStrutOpacaIN.condutza(iIndex), uStrutOpacaIN.spess(iIndex))

                        End If


                        ' The note joins code, a blank separator line, thickness, Mu, conductance
                        ' and conductivity with CrLf, one field per line, so the hygrometric check
                        ' receives these per-layer values.
                        sNote = uStrutOpacaIN.codice(iIndex) & ControlChars.CrLf & " " & ControlChars.CrLf & uStrutOpacaIN.spess(iIndex) & ControlChars.CrLf & uStrutOpacaIN.Mu(iIndex) & ControlChars.CrLf & uStrutOpacaIN.condutza(iIndex) & ControlChars.CrLf & uStrutOpacaIN.condutti(iIndex)

                        cArrayMateriali.Add(sNote)

                        iChild2 = iChild2.NextSibling

                        If iChild2 Is Nothing Then Exit Do
                    Loop

                    ' Empties the reversed collection before refilling it for this structure.
                    For iIndex = 1 To cArrayMaterialiInvertiti.Count
                        cArrayMaterialiInvertiti.Remove(1)
                    Next

                    ' Reverses the layer order; with three notes, iIndex 0, 1 and 2 read items 3,
                    ' 2 and 1, because Collection indices are 1-based.
                    For iIndex = 0 To cArrayMateriali.Count - 1
                        cArrayMaterialiInvertiti.Add(cArrayMateriali.Item(cArrayMateriali.Count - iIndex))
                    Next

                Else
                    ' Severity 0 is treated as blocking: the whole recalculation stops here.
                    cNuovoMessaggio(0, "Il componente " & sCod & " non è correttamente definito! Inserire almeno un materiale.")
                    Return False
                End If

                ' CalcoloOpachi turns the layer arrays into totals (thickness, masses,
                ' resistances, transmittance, capacities and periodic values) in uRisStrutturaOp,
                ' which the writes below copy into the Output node.
                CalcoloOpachi(uStrutOpacaIN, uRisStrutturaOp)

                'Aggiorno i vari valori
                iChild2 = iChild1.FindChild("Output")

                ' Rsi and Rse are echoed from the input struct, so with no Rsi node they show the
                ' previous structure's values.
                iChild2.UpdateChildContent("Spessore", ReplaceComma(Round(uRisStrutturaOp.SpessoreTot, 5)))
                iChild2.UpdateChildContent("Massa_Superficiale", ReplaceComma(Round(uRisStrutturaOp.MassaSup, 3)))
                iChild2.UpdateChildContent("Massa_Frontale", ReplaceComma(Round(uRisStrutturaOp.MassaFront, 3)))
                iChild2.UpdateChildContent("Massa_Totale", ReplaceComma(Round(uRisStrutturaOp.MassaTOT, 3)))
                iChild2.UpdateChildContent("Rsi", ReplaceComma(Round(uStrutOpacaIN.rsi, 3)))
                iChild2.UpdateChildContent("Resistenza_Materiali", ReplaceComma(Round(uRisStrutturaOp.ResistenzaMat, 3)))
                iChild2.UpdateChildContent("Rse", ReplaceComma(Round(uStrutOpacaIN.rse, 3)))
                iChild2.UpdateChildContent("Resistenza", ReplaceComma(Round(uRisStrutturaOp.ResistenzaTot, 3)))
                iChild2.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Round(uRisStrutturaOp.trasmittanza, 3)))

                ' Internal and external areal heat capacity live in a nested node under Output.
                iChild3 = iChild2.FindChild("Capacita_Termica_Specifica")
                iChild3.UpdateChildContent("Internal", ReplaceComma(Round(uRisStrutturaOp.CtaINT, 3)))
                iChild3.UpdateChildContent("External", ReplaceComma(Round(uRisStrutturaOp.CtaEst, 3)))

                iChild3 = iChild2.FindChild("Periodic_Thermal_Transmittance")
                ' A missing Periodic_Thermal_Transmittance node is taken as a corrupt component;
                ' the user is asked to re-save it and processing stops.
                If iChild3 Is Nothing Then
                    cNuovoMessaggio(0, "E' stata rilevata un'incongruenza nell'elaborazione del componente con codice: " & sCod & "! Verificare i dati inseriti ed eseguire il salvataggio del componente.")
                    Return False
                End If

                iChild3.UpdateChildContent("Value", ReplaceComma(Round(uRisStrutturaOp.Y12Value, 3)))
                iChild3.UpdateChildContent("DecrementFactor", ReplaceComma(Round(uRisStrutturaOp.Y12FA, 3)))
                iChild3.UpdateChildContent("TimeShift", ReplaceComma(Round(uRisStrutturaOp.Y12TS, 3)))

                ' Any previous Risultati_13786 subtree is removed first, so repeated runs leave a
                ' single copy.
                iChild4 = iChild2.FindChild("Risultati_13786")
                'Inserisco i risultati del foglio 13786
                If Not iChild4 Is Nothing Then
                    iChild4.RemoveFromTree()
                End If

                ' The Output section of xml13786 is renamed to Risultati_13786 and inserted right
                ' after Periodic_Thermal_Transmittance, found by its tag index; when xml13786 has
                ' no Output, nothing is inserted.
                iChild4 = xml13786.FindChild("Output")
                If Not iChild4 Is Nothing Then
                    iChild4.Tag = "Risultati_13786"
                    iChild2.InsertChildTreeAfter(iChild2.TagIndex("Periodic_Thermal_Transmittance"), iChild4)
                End If

                '------------------------------------------------------
                'Verifica Igrometrica
                '------------------------------------------------------
                If XMLValueFromPath(iChild1, "Verifiche|Verifica_Igrometrica") = "True" Then
                    dVerificaResistenza = uRisStrutturaOp.ResistenzaMat
                    AggiornaVerificaIgrometrica(iChild, dVerificaResistenza, cArrayMaterialiInvertiti)
                End If


            End If

            '
            'Struttura da Scheda di calcolo
            '

            If iTipoDati = 2 Then

                'Output
                uRisStrutturaOp.trasmittanza = LoadNum(iChild1.FindChild("Output|Trasmittanza_Termica").Content)
                ' With sheet-supplied data (type 2) only the stored transmittance is taken,
                ' rounded to three decimals so the limit check below compares the same figure that
                ' is displayed.
                uRisStrutturaOp.trasmittanza = Round(uRisStrutturaOp.trasmittanza, 3)

            End If

            '-------------
            sGiacitura = ""

            ' The verifications run for both data types, as long as the component has a Verifiche
            ' node.
            If Not iChild1.FindChild("Verifiche") Is Nothing Then

                If Not iChild1.FindChild("Verifiche|Giacitura") Is Nothing Then
                    sGiacitura = iChild1.FindChild("Verifiche|Giacitura").Content
                End If

                ' An empty orientation skips the congruence check; a non-empty one must suit the
                ' limits used for opaque components.
                If Not sGiacitura = "" Then
                    If VerificaCongruenzaGiacituraXlimiti("Opaco", sGiacitura) = False Then
                        cNuovoMessaggio(0, "Verificare la giacitura per le verifiche di legge per il componente " & sCod & "!")
                        Return False
                    End If
                End If

                ' Limit check on transmittance: VerificaLimiti decides pass or fail against the
                ' limit for the climatic zone and orientation, and the limit is written in both
                ' cases.
                If iChild1.FindChild("Verifiche|Trasmittanza_Termica").Content = "True" Then

                    ' Climatic zone comes from the global climate data; an empty zone means no
                    ' climate data was loaded and stops the run.
                    sZona = DClimatici.pZonaClimatica

                    If sZona = "" Then
                        cNuovoMessaggio(0, "Attenzione! Mancano i dati climatici!")
                        Return False
                    End If

                    dMin = VerificaLimTrasmittanza("Opaco", sGiacitura, sZona)

                    If VerificaLimiti(dMin, uRisStrutturaOp.trasmittanza) = True Then
                        iChild2 = iChild1.FindChild("Output|Verifica_Trasmittanza")
                        iChild2.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Round(dMin, 3)))
                        iChild2.UpdateChildContent("Verifica", "Positiva")
                    Else
                        iChild2 = iChild1.FindChild("Output|Verifica_Trasmittanza")
                        iChild2.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Round(dMin, 3)))
                        iChild2.UpdateChildContent("Verifica", "Negativa")
                    End If

                End If
                '-------------
                If iChild1.FindChild("Verifiche|Massa").Content = "True" Then

                    sZona = DClimatici.pZonaClimatica

                    If sZona = "" Then
                        cNuovoMessaggio(0, "Attenzione! Mancano i dati climatici!")
                        Return False
                    End If

                    ' Sheet-supplied components have no CalcoloOpachi results, so periodic
                    ' transmittance and surface mass are read back from their stored Output
                    ' values.
                    If iTipoDati = 2 Then
                        'Caso in cui detenga i dati dal programma di calcolo dell'utente
                        uRisStrutturaOp.Y12Value = LoadNum(iChild1.FindChild("Output|Periodic_Thermal_Transmittance|Value").Content)
                        uRisStrutturaOp.MassaSup = LoadNum(iChild1.FindChild("Output|Massa_Superficiale").Content)
                    End If

                    ' Re-read here without a presence check, so a component asking for the mass
                    ' check must have a Giacitura node.
                    sGiacitura = iChild1.FindChild("Verifiche|Giacitura").Content

                    ' On True, the irradiance result and the surface-mass limit carried by
                    ' dMinIrradianza, sVerificaIrraMChieste, dMinMassaS and sVerificaLimMassaS are
                    ' written; on False nothing is updated.
                    If VerificaMassa(dMinIrradianza, sVerificaIrraMChieste, sGiacitura, dMinMassaS, sVerificaLimMassaS, uRisStrutturaOp.MassaSup, sZona) = True Then

                        iChild2 = iChild1.FindChild("Output|Verifica_Irradianza")
                        iChild2.UpdateChildContent("Irradianza", ReplaceComma(dMinIrradianza))
                        iChild2.UpdateChildContent("Verifica_Richiesta", sVerificaIrraMChieste)

                        ' Verifica_Massa is optional in the output, so it is written only when
                        ' present.
                        iChild2 = iChild1.FindChild("Output|Verifica_Massa")

                        If Not iChild2 Is Nothing Then
                            iChild2.UpdateChildContent("Limite_Di_Legge", ReplaceComma(dMinMassaS))
                            iChild2.UpdateChildContent("Verifica", sVerificaLimMassaS)
                        End If

                    End If
                End If
                '-------------
                If iChild1.FindChild("Verifiche|Sfasamento").Content = "True" Then

                    sZona = DClimatici.pZonaClimatica

                    If sZona = "" Then
                        cNuovoMessaggio(0, "Attenzione! Mancano i dati climatici!")
                        Return False
                    End If

                    If iTipoDati = 2 Then
                        uRisStrutturaOp.Y12Value = LoadNum(iChild1.FindChild("Output|Periodic_Thermal_Transmittance|Value").Content)
                    End If

                    ' Uses the periodic transmittance (Y12Value), with the orientation left by the
                    ' earlier steps; on True the irradiance node is written again, followed by the
                    ' periodic-transmittance limit.
                    If VerificaSfasamento(dMinIrradianza, sVerificaIrraMChieste, sGiacitura, dMinMassaF, uRisStrutturaOp.Y12Value, sVerificaLimMassaF, sZona) = True Then

                        iChild2 = iChild1.FindChild("Output|Verifica_Irradianza")
                        iChild2.UpdateChildContent("Irradianza", ReplaceComma(dMinIrradianza))
                        iChild2.UpdateChildContent("Verifica_Richiesta", sVerificaIrraMChieste)

                        iChild2 = iChild1.FindChild("Output|Verifica_Trasmittanza_Periodica")

                        If Not iChild2 Is Nothing Then
                            iChild2.UpdateChildContent("Limite_Di_Legge", ReplaceComma(dMinMassaF))
                            iChild2.UpdateChildContent("Verifica", sVerificaLimMassaF)
                        End If

                    End If

                End If

            End If

            '-----------------------------------
            iChild = iChild.NextSibling

        Loop
        '#############################################################################################################################################################

        '----------------------------
        'SERRAMENTI TRASPARENTI
        '----------------------------
        iChild = xmlStrutturePRJ.FindChild("Trasparenti|Struttura")

        ' One pass per transparent Struttura node, moving on with NextSibling.
        Do While Not iChild Is Nothing
            'Codice identificativo
            sCod = iChild.GetAttributeValue(0)

            '-----------------------------------
            iChild1 = iChild.FindChild("Dati_Componente")

            'Tipo di dati utilizzato per la generazione della struttura (Dato tabellare o calcolato)
            iTipoDati = iChild1.FindChild("Origine_Dei_Dati|Codice").Content

            ' Window type: 1 single window, 2 two separate windows combined by their Uw, 3 inner
            ' window with an added outer pane combined at the glass level.
            iTipoSerramento = iChild1.FindChild("Tipo_Serramento|Codice").Content

            'Struttura Calcolata
            If iTipoDati = 1 Then

                Select Case iTipoSerramento

                    Case 1  'Serramento Monocomponente
                        '----------------------------------------
                        uStrutturaIN.numlastre = LoadNum(XMLValueFromPath(iChild1, "Serramento|Numero_Lastre")) - 1
                        ' A single pane has no gap, so the linear coefficient Kl in the output is
                        ' reset to 0.
                        If uStrutturaIN.numlastre < 1 Then
                            'Se il numero delle lastre è inferiore da 1 svuoto gli spessori d'intercapedine
                            iChild2 = iChild1.FindChild("Output|Serramento")
                            iChild2.UpdateChildContent("Kl", 0)
                        End If

                        ReDim uStrutturaIN.arrConduttV(uStrutturaIN.numlastre)
                        ' From here on iTipoDati holds the glass data origin, not the component
                        ' origin, and the later check for sheet-supplied structures reads this
                        ' value.
                        iTipoDati = iChild1.FindChild("Serramento|Vetro|Origine_Dei_Dati|Codice").Content

                        If iTipoDati = 1 Then 'Da database

                            For iIndex = 0 To uStrutturaIN.numlastre

                                sCodLayer = iChild1.FindChild("Serramento|Vetro|Vetro_" & iIndex + 1 & "|Codice").Content

                                ' Reset for each pane so a failed lookup cannot leave an earlier
                                ' pane's value behind.
                                fConduttività = 0

                                ' An empty glass code means the conductivity was typed in;
                                ' otherwise it is read from the glass archive and also written
                                ' back to the pane node.
                                If sCodLayer = "" Then
                                    'caso in cui si sia scelto di inserire la conduttività manualmente
                                    fConduttività = LoadNum(iChild1.FindChild("Serramento|Vetro|Vetro_" & iIndex + 1 & "|ConduttivitaCalcolo").Content)
                                    uStrutturaIN.arrConduttV(iIndex) = fConduttività
                                Else
                                    'caso in cui si sia scelto il vetro dall'archivio
                                    If ConduttivitaDaCodiceVetro(sCodLayer, fConduttività) Then
                                        'Inserimento della conduttività letta nell'array
                                        uStrutturaIN.arrConduttV(iIndex) = fConduttività
                                        'Aggiornamento del risultato della conduttività calcolata
                                        iChild2 = iChild1.FindChild("Serramento|Vetro|Vetro_" & iIndex + 1)
                                        iChild2.UpdateChildContent("ConduttivitaCalcolo", ReplaceComma(Round(fConduttività, 3)))
                                    Else
                                        ' A glass code missing from the archive makes the
                                        ' component undefined and stops the run.
                                        cNuovoMessaggio(0, "Il componente " & sCod & " non è correttamente definito!")
                                        Return False
                                    End If
                                End If

                            Next

                            'Spessore
                            ReDim uStrutturaIN.arrSpessV(uStrutturaIN.numlastre)

                            'Emissività
                            ReDim uStrutturaIN.arrEmiss(uStrutturaIN.numlastre)

                            'Gas
                            If uStrutturaIN.numlastre > 0 Then
                                ReDim uStrutturaIN.arrSpessI(uStrutturaIN.numlastre - 1)
                                ReDim uStrutturaIN.arrGas(uStrutturaIN.numlastre - 1)
                            End If

                            For iIndex = 0 To uStrutturaIN.numlastre

                                'Spessori
                                uStrutturaIN.arrSpessV(iIndex) = LoadNum(iChild1.FindChild("Serramento|Vetro|Vetro_" & iIndex + 1 & "|Spessore").Content)
                                'Emissività
                                uStrutturaIN.arrEmiss(iIndex) = LoadNum(iChild1.FindChild("Serramento|Vetro|Vetro_" & iIndex + 1 & "|Emissivita_Superficie_Esterna").Content)

                            Next

                            For iIndex = 0 To uStrutturaIN.numlastre - 1

                                uStrutturaIN.arrSpessI(iIndex) = LoadNum(iChild1.FindChild("Serramento|Vetro|Intercapedine_" & iIndex + 1 & "|Spessore").Content)
                                ' IndiceGas converts the gas name stored in the XML into the index
                                ' CalcUg expects.
                                uStrutturaIN.arrGas(iIndex) = IndiceGas(iChild1.FindChild("Serramento|Vetro|Intercapedine_" & iIndex + 1 & "|Tipo_Gas").Content)

                            Next

                            fRsi = LoadNum(iChild1.FindChild("Rsi").Content)
                            fRse = LoadNum(iChild1.FindChild("Rse").Content)

                            ' Glass transmittance from surface resistances, pane conductivities
                            ' and thicknesses, gap thicknesses and gases, and emissivities,
                            ' rounded to three decimals.
                            fVetri.KVetro1 = Round(CalcRs.CalcUg(fRsi, fRse, uStrutturaIN.numlastre, uStrutturaIN.arrConduttV, uStrutturaIN.arrSpessV, uStrutturaIN.arrSpessI, uStrutturaIN.arrEmiss, uStrutturaIN.arrGas), 3)

                            iChild2 = iChild1.FindChild("Serramento|Vetro")
                            iChild2.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Round(fVetri.KVetro1, 3)))


                            ' Frame geometry and coefficients come from the output node: glass
                            ' area Ag, frame area Af, panel area Ap, glass perimeter Lg and their
                            ' U values Kp, Kf and Kl.
                            xmlNode_Us = iChild1.FindChild("Output|Serramento")

                            uStrutturaIN.Ag = LoadNum(xmlNode_Us.FindChild("Ag").Content)
                            uStrutturaIN.Af = LoadNum(xmlNode_Us.FindChild("Af").Content)
                            uStrutturaIN.Ap = LoadNum(xmlNode_Us.FindChild("Ap").Content)
                            uStrutturaIN.Lg = LoadNum(xmlNode_Us.FindChild("Lg").Content)
                            uStrutturaIN.Ug = fVetri.KVetro1
                            uStrutturaIN.Up = LoadNum(xmlNode_Us.FindChild("Kp").Content)
                            uStrutturaIN.Uf = LoadNum(xmlNode_Us.FindChild("Kf").Content)

                            uStrutturaIN.Ul = LoadNum(xmlNode_Us.FindChild("Kl").Content)

                            iChild2 = iChild1.FindChild("Output|Serramento")
                            iChild2.UpdateChildContent("Kg", ReplaceComma(Round(uStrutturaIN.Ug, 3)))

                            ' CalcUw combines the glass Ug with the frame data in uStrutturaIN
                            ' into the window transmittance.
                            fVetri.Kw1 = CalcUw(fVetri.KVetro1, uStrutturaIN)

                            iChild2 = iChild1.FindChild("Output|Serramento")
                            iChild2.UpdateChildContent("Kw", ReplaceComma(Round(fVetri.Kw1, 3)))


                            iChild2 = iChild1.FindChild("Output")
                            iChild2.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Round(fVetri.Kw1, 3)))

                            ' Resistance is the inverse of Uw; a zero Uw leaves resistenza
                            ' unchanged instead of dividing by zero.
                            If fVetri.Kw1 <> 0 Then
                                fVetri.resistenza = 1 / fVetri.Kw1
                            End If

                            iChild2.UpdateChildContent("Resistenza", ReplaceComma(Round(fVetri.resistenza, 3)))

                            uStrutturaIN.DR = LoadNum(iChild1.FindChild("Output|Resistenza_Termica_Aggiuntiva").Content)

                            ' F_Shut is read only when present; otherwise fshut keeps the value
                            ' from an earlier structure.
                            If Not iChild1.FindChild("Resistenza_Termica_Aggiuntiva|F_Shut") Is Nothing Then
                                uStrutturaIN.fshut = LoadNum(iChild1.FindChild("Resistenza_Termica_Aggiuntiva|F_Shut").Content)
                            End If

                            ' The additional resistance DR is added in series, then the result is
                            ' weighted by the shutter fraction. Example: Kw 2, DR 0.25 gives
                            ' 1/(0.5 + 0.25) = 1.333; with fshut 0.6 that gives 1.333 × 0.6 + 2 ×
                            ' 0.4 = 1.6.
                            If fVetri.Kw1 > 0 Then
                                fVetri.Kws = 1 / (1 / fVetri.Kw1 + uStrutturaIN.DR)
                                fVetri.Kws = Round(fVetri.Kws * uStrutturaIN.fshut + fVetri.Kw1 * (1 - uStrutturaIN.fshut), 3)
                            End If
                            iChild2.UpdateChildContent("Trasmittanza_Totale", ReplaceComma(Round(fVetri.Kws, 3)))
                        End If

                    ' For two-part frames, inner and outer glass are processed in turn through the
                    ' same uStrutturaIN arrays, so the outer pass overwrites the inner arrays
                    ' after KVetro1 has been taken from them.
                    Case 2, 3 'Serramento Bicomponente ''idem 3 per protezione senza coassiale

                        'LA TRASMITTANZA DEL VETRO -> dipende da Serramento "INTERNO"
                        ' LA TRASMITTANZA FINALE DEL SISTEMA SERRAMENTI DOPPI DIPENDE DA Serramento "INTERNO" / "ESTERNO"
                        If (LoadNum(XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Origine_Dei_Dati|Codice")) = 2 And LoadNum(XMLValueFromPath(iChild, "Dati_Componente|Serramento_Esterno|Vetro|Origine_Dei_Dati|Codice")) = 2) Then
                            Exit Select
                        End If

                        ' Same pane indexing as the single window: the stored pane count minus
                        ' one.
                        uStrutturaIN.numlastre = LoadNum(XMLValueFromPath(iChild1, "Serramento_Interno|Numero_Lastre")) - 1
                        If uStrutturaIN.numlastre < 1 Then
                            'Se il numero delle lastre è inferiore da 1 svuoto gli spessori d'intercapedine
                            iChild2 = iChild1.FindChild("Output|Serramento_Interno")
                            iChild2.UpdateChildContent("Kl", 0)
                        End If

                        ReDim uStrutturaIN.arrConduttV(uStrutturaIN.numlastre)

                        iTipoDati = XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Origine_Dei_Dati|Codice")

                        If iTipoDati = 1 Then 'Da database

                            For iIndex = 0 To uStrutturaIN.numlastre

                                sCodLayer = XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Vetro_" & iIndex + 1 & "|Codice")

                                If sCodLayer = "" Then
                                    'caso in cui si sia scelto di inserire la conduttività manualmente
                                    uStrutturaIN.arrConduttV(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Vetro_" & iIndex + 1 & "|ConduttivitaCalcolo"))
                                Else
                                    'caso in cui si sia scelto il vetro dall'archivio
                                    If ConduttivitaDaCodiceVetro(sCodLayer, fConduttività) Then
                                        'Inserimento della conduttività letta nell'array
                                        uStrutturaIN.arrConduttV(iIndex) = fConduttività
                                        'Aggiornamento del risultato della conduttività calcolata
                                        iChild2 = XMLPointerToPath(iChild1, "Serramento_Interno|Vetro|Vetro_" & iIndex + 1)
                                        iChild2.UpdateChildContent("ConduttivitaCalcolo", ReplaceComma(Round(fConduttività, 3)))
                                    Else
                                        cNuovoMessaggio(0, "Il componente " & sCod & " non è correttamente definito!")
                                        Return False
                                    End If
                                End If

                            Next

                            'Spessore
                            ReDim uStrutturaIN.arrSpessV(uStrutturaIN.numlastre)

                            'Emissività
                            ReDim uStrutturaIN.arrEmiss(uStrutturaIN.numlastre)

                            'Gas
                            If uStrutturaIN.numlastre > 0 Then
                                ReDim uStrutturaIN.arrSpessI(uStrutturaIN.numlastre - 1)
                                ReDim uStrutturaIN.arrGas(uStrutturaIN.numlastre - 1)
                            End If

                            For iIndex = 0 To uStrutturaIN.numlastre

                                'Spessori
                                uStrutturaIN.arrSpessV(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Vetro_" & iIndex + 1 & "|Spessore"))
                                uStrutturaIN.arrEmiss(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Vetro_" & iIndex + 1 & "|Emissivita_Superficie_Esterna"))

                            Next

                            For iIndex = 0 To uStrutturaIN.numlastre - 1
                                uStrutturaIN.arrSpessI(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Intercapedine_" & iIndex + 1 & "|Spessore"))
                                uStrutturaIN.arrGas(iIndex) = IndiceGas(XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Intercapedine_" & iIndex + 1 & "|Tipo_Gas"))
                            Next

                            fRsi = LoadNum(iChild1.FindChild("Rsi").Content)
                            fRse = LoadNum(iChild1.FindChild("Rse").Content)

                            fVetri.KVetro1 = Round(CalcRs.CalcUg(fRsi, fRse, uStrutturaIN.numlastre, uStrutturaIN.arrConduttV, uStrutturaIN.arrSpessV, uStrutturaIN.arrSpessI, uStrutturaIN.arrEmiss, uStrutturaIN.arrGas), 3)
                            iChild2 = XMLPointerToPath(iChild1, "Serramento_Interno|Vetro")
                            iChild2.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Round(fVetri.KVetro1, 3)))

                        Else
                            'Da dati della scheda di calcolo
                            fVetri.KVetro1 = LoadNum(XMLValueFromPath(iChild1, "Serramento_Interno|Vetro|Trasmittanza_Termica"))
                        End If
                        ''fine serramento interno

                        'Serramento ESTERNO
                        dEmissivita = 0
                        ' The Kl reset for a single outer pane applies only to type 2, which has
                        ' its own outer-window output node, and only when that node exists.
                        uStrutturaIN.numlastre = LoadNum(XMLValueFromPath(iChild1, "Serramento_Esterno|Numero_Lastre")) - 1
                        If iTipoSerramento = 2 AndAlso uStrutturaIN.numlastre < 1 Then
                            'Se il numero delle lastre è inferiore da 1 svuoto gli spessori d'intercapedine
                            iChild2 = XMLPointerToPath(iChild1, "Output|Serramento_Esterno")
                            If Not iChild2 Is Nothing Then iChild2.UpdateChildContent("Kl", 0)
                        End If


                        ReDim uStrutturaIN.arrConduttV(uStrutturaIN.numlastre)
                        iTipoDati = LoadNum(XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Origine_Dei_Dati|Codice"))

                        If iTipoDati = 1 Then 'Da database

                            For iIndex = 0 To uStrutturaIN.numlastre

                                sCodLayer = XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Vetro_" & iIndex + 1 & "|Codice")

                                If sCodLayer = "" Then
                                    'caso in cui si sia scelto di inserire la conduttività manualmente
                                    uStrutturaIN.arrConduttV(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Vetro_" & iIndex + 1 & "|ConduttivitaCalcolo"))
                                Else
                                    'caso in cui si sia scelto il vetro dall'archivio
                                    If ConduttivitaDaCodiceVetro(sCodLayer, fConduttività) Then
                                        'Inserimento della conduttività letta nell'array
                                        uStrutturaIN.arrConduttV(iIndex) = fConduttività
                                        'Aggiornamento del risultato della conduttività calcolata
                                        iChild2 = XMLPointerToPath(iChild1, "Serramento_Esterno|Vetro|Vetro_" & iIndex + 1)
                                        iChild2.UpdateChildContent("ConduttivitaCalcolo", ReplaceComma(Round(fConduttività, 3)))
                                    Else
                                        cNuovoMessaggio(0, "Il componente " & sCod & " non è correttamente definito!")
                                        Return False
                                    End If
                                End If

                            Next

                            'Spessore
                            ReDim uStrutturaIN.arrSpessV(uStrutturaIN.numlastre)

                            'Emissività
                            ReDim uStrutturaIN.arrEmiss(uStrutturaIN.numlastre)

                            'Gas
                            If uStrutturaIN.numlastre > 0 Then
                                ReDim uStrutturaIN.arrSpessI(uStrutturaIN.numlastre - 1)
                                ReDim uStrutturaIN.arrGas(uStrutturaIN.numlastre - 1)
                            End If

                            For iIndex = 0 To uStrutturaIN.numlastre

                                'Spessori
                                uStrutturaIN.arrSpessV(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Vetro_" & iIndex + 1 & "|Spessore"))
                                uStrutturaIN.arrEmiss(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Vetro_" & iIndex + 1 & "|Emissivita_Superficie_Esterna"))

                            Next

                            For iIndex = 0 To uStrutturaIN.numlastre - 1
                                uStrutturaIN.arrSpessI(iIndex) = LoadNum(XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Intercapedine_" & iIndex + 1 & "|Spessore"))
                                uStrutturaIN.arrGas(iIndex) = IndiceGas(XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Intercapedine_" & iIndex + 1 & "|Tipo_Gas"))
                            Next


                            ' Rsi and Rse are set on the database branches, so fRsi and fRse feed
                            ' the combination formulas below only after one of those branches has
                            ' run.
                            fRsi = LoadNum(XMLValueFromPath(iChild1, "Rsi"))
                            fRse = LoadNum(XMLValueFromPath(iChild1, "Rse"))

                            fVetri.KVetro2 = Round(CalcRs.CalcUg(fRsi, fRse, uStrutturaIN.numlastre, uStrutturaIN.arrConduttV, uStrutturaIN.arrSpessV, uStrutturaIN.arrSpessI, uStrutturaIN.arrEmiss, uStrutturaIN.arrGas), 3)
                            iChild2 = XMLPointerToPath(iChild1, "Serramento_Esterno|Vetro")
                            iChild2.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Round(fVetri.KVetro2, 3)))
                        Else
                            'Da dati della scheda di calcolo
                            fVetri.KVetro2 = LoadNum(XMLValueFromPath(iChild1, "Serramento_Esterno|Vetro|Trasmittanza_Termica"))
                            ' A sheet-sourced outer glass sets dEmissivita to a fixed value, so the
                            ' branch below that fills it from emissivity is skipped.
                            dEmissivita = 0.837
                        End If

                        ' Distance between the two windows, used by both combination formulas.
                        dDistanza = LoadNum(XMLValueFromPath(iChild1, "Distanza"))


                        ' Type 2 computes a full Uw for each window with its own frame and then
                        ' joins them; type 3 first couples the two glasses into one Ug and then
                        ' applies the inner frame once.
                        If iTipoSerramento = 2 Then

                            'CALCOLO DELL'UG & UW PER IL SERRAMENTO INTERNO
                            xmlNode_Uw = XMLPointerToPath(iChild1, "Output|Serramento_Interno")

                            uStrutturaIN.Ag = LoadNum(XMLValueFromPath(xmlNode_Uw, "Ag"))
                            uStrutturaIN.Af = LoadNum(XMLValueFromPath(xmlNode_Uw, "Af"))
                            uStrutturaIN.Ap = LoadNum(XMLValueFromPath(xmlNode_Uw, "Ap"))
                            uStrutturaIN.Lg = LoadNum(XMLValueFromPath(xmlNode_Uw, "Lg"))
                            uStrutturaIN.Ug = fVetri.KVetro1
                            uStrutturaIN.Up = LoadNum(XMLValueFromPath(xmlNode_Uw, "Kp"))
                            uStrutturaIN.Uf = LoadNum(XMLValueFromPath(xmlNode_Uw, "Kf"))
                            uStrutturaIN.Ul = LoadNum(XMLValueFromPath(xmlNode_Uw, "Kl"))

                            ' Inner window Uw from the inner glass and the inner frame data.
                            fVetri.Kw1 = CalcUw(fVetri.KVetro1, uStrutturaIN)

                            iChild2 = iChild1.FindChild("Output|Serramento_Interno")
                            iChild2.UpdateChildContent("Kg", ReplaceComma(Round(uStrutturaIN.Ug, 3)))

                            iChild2 = iChild1.FindChild("Output|Serramento_Interno")
                            iChild2.UpdateChildContent("Kw", ReplaceComma(Round(fVetri.Kw1, 3)))

                            'CALCOLO DELL'UG & UW PER IL SERRAMENTO ESTERNO
                            xmlNode_Uw = iChild1.FindChild("Output|Serramento_Esterno")

                            uStrutturaIN.Ag = LoadNum(xmlNode_Uw.FindChild("Ag").Content)
                            uStrutturaIN.Af = LoadNum(xmlNode_Uw.FindChild("Af").Content)
                            uStrutturaIN.Ap = LoadNum(xmlNode_Uw.FindChild("Ap").Content)
                            uStrutturaIN.Lg = LoadNum(xmlNode_Uw.FindChild("Lg").Content)
                            uStrutturaIN.Ug = fVetri.KVetro2
                            uStrutturaIN.Up = LoadNum(xmlNode_Uw.FindChild("Kp").Content)
                            uStrutturaIN.Uf = LoadNum(xmlNode_Uw.FindChild("Kf").Content)
                            uStrutturaIN.Ul = LoadNum(xmlNode_Uw.FindChild("Kl").Content)

                            ' Outer window Uw uses the outer frame data, read from
                            ' Output|Serramento_Esterno.
                            fVetri.Kw2 = CalcUw(fVetri.KVetro2, uStrutturaIN)

                            iChild2 = iChild1.FindChild("Output|Serramento_Esterno")
                            iChild2.UpdateChildContent("Kg", ReplaceComma(Round(uStrutturaIN.Ug, 3)))

                            iChild2 = iChild1.FindChild("Output|Serramento_Esterno")
                            iChild2.UpdateChildContent("Kw", ReplaceComma(Round(fVetri.Kw2, 3)))

                            ' Kw1 is replaced by the combined transmittance of the double window,
                            ' so everything from here on uses the combined value.
                            fVetri.Kw1 = CalcoloUwDoppiaFinestra(fRsi, fRse, fVetri.Kw1, fVetri.Kw2, dDistanza)

                            iChild2 = iChild1.FindChild("Output")
                            iChild2.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Round(fVetri.Kw1, 3)))

                            ' A zero transmittance gives zero resistance and zero Kws here, so no
                            ' earlier values carry into the output.
                            If fVetri.Kw1 <> 0 Then
                                fVetri.resistenza = 1 / fVetri.Kw1
                            Else
                                fVetri.resistenza = 0
                            End If
                            iChild2.UpdateChildContent("Resistenza", ReplaceComma(Round(fVetri.resistenza, 3)))

                            uStrutturaIN.DR = LoadNum(XMLValueFromPath(iChild1, "Output|Resistenza_Termica_Aggiuntiva"))
                            uStrutturaIN.fshut = LoadNum(XMLValueFromPath(iChild1, "Resistenza_Termica_Aggiuntiva|F_Shut"))

                            If fVetri.Kw1 > 0 Then
                                'Questo calcolo vale solo in presenza di tende oscuranti (chiuse)
                                fVetri.Kws = 1 / (1 / fVetri.Kw1 + uStrutturaIN.DR)
                                fVetri.Kws = Round(fVetri.Kws * uStrutturaIN.fshut + fVetri.Kw1 * (1 - uStrutturaIN.fshut), 3)
                            Else
                                fVetri.Kws = 0
                            End If

                            iChild2.UpdateChildContent("Trasmittanza_Totale", ReplaceComma(Round(fVetri.Kws, 3)))
                        Else

                            ' When dEmissivita is still 0, it takes the emissivity of the last outer
                            ' pane, at index numlastre.
                            If dEmissivita = 0 Then 'Serramento DA AGGIUNGERE esternamente
                                dEmissivita = uStrutturaIN.arrEmiss(uStrutturaIN.numlastre)
                            End If

                            ' Kg keeps the inner glass Ug, as the screen stores it; the glass
                            ' limit check below reads it.
                            iChild2 = iChild1.FindChild("Output|Serramento_Interno")
                            iChild2.UpdateChildContent("Kg", ReplaceComma(Round(fVetri.KVetro1, 3)))

                            'Trasm. del vetro DOPPIA FINESTRA
                            fVetri.KVetro1 = CalcoloVetroAccoppiata(fVetri.KVetro1, fVetri.KVetro2, fRsi, fRse, dDistanza, dEmissivita)


                            ' Only the inner frame data is used for the coupled window.
                            Dim element As Chilkat.Xml = iChild1.FindChild("Output|Serramento_Interno")

                            uStrutturaIN.Ag = LoadNum(element.FindChild("Ag").Content)
                            uStrutturaIN.Af = LoadNum(element.FindChild("Af").Content)
                            uStrutturaIN.Ap = LoadNum(element.FindChild("Ap").Content)
                            uStrutturaIN.Lg = LoadNum(element.FindChild("Lg").Content)
                            uStrutturaIN.Ug = fVetri.KVetro1
                            uStrutturaIN.Up = LoadNum(element.FindChild("Kp").Content)
                            uStrutturaIN.Uf = LoadNum(element.FindChild("Kf").Content)
                            uStrutturaIN.Ul = LoadNum(element.FindChild("Kl").Content)

                            fVetri.Kw1 = CalcUw(fVetri.KVetro1, uStrutturaIN)

                            iChild2 = iChild1.FindChild("Output|Serramento_Interno")
                            iChild2.UpdateChildContent("Kw", ReplaceComma(Round(fVetri.Kw1, 3)))

                            iChild2 = iChild1.FindChild("Output")
                            iChild2.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(fVetri.Kw1))

                            If fVetri.Kw1 <> 0 Then
                                fVetri.resistenza = 1 / fVetri.Kw1
                            End If

                            iChild2.UpdateChildContent("Resistenza", ReplaceComma(Round(fVetri.resistenza, 3)))

                            uStrutturaIN.DR = LoadNum(iChild1.FindChild("Output|Resistenza_Termica_Aggiuntiva").Content)
                            uStrutturaIN.fshut = LoadNum(iChild1.FindChild("Resistenza_Termica_Aggiuntiva|F_Shut").Content)

                            If fVetri.Kw1 > 0 Then
                                'Questo calcolo vale solo in presenza di tende oscuranti (chiuse)
                                fVetri.Kws = 1 / (1 / fVetri.Kw1 + uStrutturaIN.DR)
                                fVetri.Kws = Round(fVetri.Kws * uStrutturaIN.fshut + fVetri.Kw1 * (1 - uStrutturaIN.fshut), 3)
                            End If

                            iChild2.UpdateChildContent("Trasmittanza_Totale", ReplaceComma(Round(fVetri.Kws, 3)))
                        End If

                End Select

                '------------------------------------------------------
                'Verifica Igrometrica
                '------------------------------------------------------
                iChild2 = iChild1.FindChild("Verifiche")
                ' Transparent components run the hygrometric check on the total resistance just
                ' written to the output.
                If Not iChild2 Is Nothing Then
                    If iChild2.FindChild("Verifica_Igrometrica").Content = "True" Then
                        dVerificaResistenza = LoadNum(iChild1.FindChild("Output|Resistenza").Content)
                        AggiornaVerificaIgrometrica(iChild, dVerificaResistenza, cArrayMaterialiInvertiti)
                    End If
                End If
            End If


            'Struttura Inserita
            If iTipoDati = 2 Then

                ' Sheet-supplied windows take the total transmittance, with shutters, from the
                ' stored output, so the limit check below works on the same quantity in both
                ' cases.
                fVetri.Kws = LoadNum(iChild1.FindChild("Output|Trasmittanza_Totale").Content)

            End If

            ' Verifications run for both origins whenever a Verifiche node exists.
            iChild2 = iChild1.FindChild("Verifiche")

            If Not iChild2 Is Nothing Then

                '-------------
                sGiacitura = ""

                If Not iChild1.FindChild("Verifiche|Giacitura") Is Nothing Then
                    sGiacitura = iChild1.FindChild("Verifiche|Giacitura").Content
                End If

                ' An ambitoDiIntervento of 99 skips the orientation congruence check for
                ' transparent components.
                If Not ambitoDiIntervento = 99 Then
                    'Non effettuo la verifica di congruenza della giacitura nel caso in cui sto applicando un ammbito di intervento di RIQUALIFICAZIONE GLOBALE
                    If Not sGiacitura = "" Then
                        If VerificaCongruenzaGiacituraXlimiti("Trasparente", sGiacitura) = False Then
                            cNuovoMessaggio(0, "Verificare la giacitura per le verifiche di legge per il componente " & sCod & "!")
                            Return False
                        End If
                    End If
                End If

                ' The window limit is checked against Kws, the transmittance including the
                ' additional resistance and shutter weighting.
                If iChild2.FindChild("Trasmittanza_Termica").Content = "True" Then

                    sZona = DClimatici.pZonaClimatica

                    If sZona = "" Then
                        cNuovoMessaggio(0, "Attenzione! Mancano i dati climatici!")
                        Return False
                    End If

                    ' Read without a presence check, so a component asking for this check must
                    ' have a Giacitura node.
                    sGiacitura = iChild1.FindChild("Verifiche|Giacitura").Content
                    '1) SERRAMENTI
                    dMin = VerificaLimTrasmittanza("Trasparente", sGiacitura, sZona)

                    If VerificaLimiti(dMin, fVetri.Kws) = True Then
                        iChild4 = iChild1.FindChild("Output|Verifica_Trasmittanza")
                        iChild4.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Round(dMin, 3)))
                        iChild4.UpdateChildContent("Verifica", "Positiva")
                    Else
                        iChild4 = iChild1.FindChild("Output|Verifica_Trasmittanza")
                        iChild4.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Round(dMin, 3)))
                        iChild4.UpdateChildContent("Verifica", "Negativa")
                    End If

                    ' Types 1 and 3 also check the glass alone against the glass limit, which does
                    ' not depend on orientation.
                    If iTipoSerramento <> 2 Then
                        'Caso in cui non sia bicomponente, effettuo le verifiche sulla singola componente VETRO
                        'dovuto a modifica effettuata in Vetro_Accoppiata
                        '2) VETRI
                        dMin = VerificaLimTrasmittanza("Vetro", "", sZona)

                        ' The glass Ug is read from the output node of the window that holds it:
                        ' Serramento for type 1, Serramento_Interno for type 3.
                        Select Case iTipoSerramento
                            Case 1
                                sNodoSerramento = "Serramento"
                            Case 3
                                sNodoSerramento = "Serramento_Interno"
                        End Select

                        ' For type 3 this Kg is the inner glass value written before coupling, not
                        ' the coupled glass.
                        fVetri.KVetro1 = LoadNum(iChild1.FindChild("Output|" & sNodoSerramento & "|Kg").Content)

                        If VerificaLimiti(dMin, fVetri.KVetro1) = True Then
                            ' Verifica_Vetri is optional, so the result is written only when the
                            ' node exists.
                            iChild4 = iChild1.FindChild("Output|Verifica_Vetri")
                            If Not iChild4 Is Nothing Then
                                iChild4.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Round(dMin, 3)))
                                iChild4.UpdateChildContent("Verifica", "Positiva")
                            End If
                        Else
                            iChild4 = iChild1.FindChild("Output|Verifica_Vetri")
                            If Not iChild4 Is Nothing Then
                                iChild4.UpdateChildContent("Limite_Di_Legge", ReplaceComma(Round(dMin, 3)))
                                iChild4.UpdateChildContent("Verifica", "Negativa")
                            End If
                        End If
                    End If
                End If

            End If

            '-----------------------------------
            iChild = iChild.NextSibling
        Loop


        ' Reached only when every opaque and transparent structure was processed without a
        ' blocking message.
        Return True
    End Function


End Module
