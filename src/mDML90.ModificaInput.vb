' Rewrites a building project tree held in Chilkat.Xml into its reference-building form, in place.
' For every zone it overwrites each room element's thermal transmittance with a limit from
' TrasmittanzeLimiteDM90, chosen by adjacent environment, component type and exposure or Giacitura
' code. It then rebuilds the heating, cooling, hot-water and ventilation efficiency nodes and
' appends generator efficiencies to each subsystem, and repeats the plant rebuild on the
' building-level nodes of the root. Steps share module-level fields (EtaDRisc, EtaDRaff, EtaDACS)
' and the trees xmlStrutturePRJ and xmlTabelle_DM_RequisitiMinimi. Option Compare Text makes every
' string comparison here case-insensitive, so "opaco" matches "Opaco".
Option Compare Text

Partial Module mDML90

    ''' <summary>
    ''' Works in two passes over XmlED: first each Zona with its rooms, elements and plant, then the
    ''' plant nodes directly under the root. Tl supplies every limit transmittance written.
    ''' EdRifScala only affects ventilation power: when True a fixed 0.25 is used instead of the
    ''' value read from the requirements table. All changes are made to the nodes of XmlED itself,
    ''' so the caller sees the modified tree.
    ''' </summary>
    Private Sub ModificaXMLINput(ByRef XmlED As Chilkat.Xml,
                                 ByVal EdRifScala As Boolean,
                                 ByRef Tl As TrasmittanzeLimiteDM90)

#Region "Input comune a tutte le zone DM 26-06-2015"

#Region "Impianti"

#Region "Trasformazione Valori Rendimento Impianti DM"

        ' Set once before any zone is visited; every Acqua_Calda_Sanitaria Rendimento_Complessivo
        ' written in this call, at zone and building level, carries this 0.7.
        EtaDACS = 0.7
        Dim xNode As Chilkat.Xml
        Dim xnel As Chilkat.Xml
        Dim xch As Chilkat.Xml
        Dim xNodeStruttura As Chilkat.Xml
        Dim xNode0 As Chilkat.Xml
        Dim pntxNode As Chilkat.Xml
        Dim PotE As Single

        Dim Descrizione As String
        Dim DescrizioneGen As String
        Dim EtaGen As Single
        Dim trasmittanza As Single
        Dim Tipo As String

        ' The five element groups searched under each room's Elementi; the For loop below indexes
        ' 0 To 4, so adding a group means changing both places.
        Dim Strutture As String() = New String() {"Esterno", "Terreno", "Non_Climatizzato", "Climatizzato", "Serra_Solare"}

        ' The outer loop starts at the first Zona and advances with NextSibling at the end of each
        ' pass, after that zone's elements, plant and generators are all done.
        xNode = XmlED.FindChild("Zone|Zona")
        Do While Not xNode Is Nothing

            '' ''ELEMENTI
            '' ''Componenti ambienti
            Dim xAmbiente As Chilkat.Xml
            xAmbiente = xNode.FindChild("Ambienti|Ambiente")
            Do While Not xAmbiente Is Nothing

                Dim a As Integer
                Dim Esp As Single

                For a = 0 To 4
                    ' Each group path leads to its first Elemento; the inner loop then walks that
                    ' element's siblings until NextSibling returns Nothing.
                    xnel = xAmbiente.FindChild("Elementi|" & Strutture(a) & "|Elemento")
                    Do While Not xnel Is Nothing
                        Dim d As String
                        Dim xEd As Chilkat.Xml
                        ' The branch is chosen by the element's Ambiente_confinante description,
                        ' not by the group it sits in; descriptions use spaces ("Serra solare",
                        ' "Non climatizzato") where group names use underscores.
                        d = XMLValueFromPath(xnel, "Ambiente_confinante|Descrizione")
                        If d = "Esterno" OrElse d = "Serra solare" Then
                            ' For exterior and sun-space elements the exposure code picks the
                            ' opaque limit below: 1 selects T_SE, 2 selects T_PAV, any other code
                            ' T_VE.
                            Esp = LoadNum(xnel.FindChild("Esposizione|Codice").Content)
                            Tipo = xnel.FindChild("Tipo_Di_Componente|Descrizione").Content
                            If Tipo = "Opaco" Then
                                ' Elements whose structure is flagged Porta or Cassonetto take
                                ' T_FIN whatever their exposure; Or evaluates both lookups every
                                ' time.
                                If VerificaSePorta(xnel) Or VerificaSeCassonetto(xnel) Then
                                    trasmittanza = Tl.T_FIN
                                Else
                                    If Esp = 1 Then
                                        trasmittanza = Tl.T_SE
                                    ElseIf Esp = 2 Then
                                        trasmittanza = Tl.T_PAV
                                    Else
                                        trasmittanza = Tl.T_VE
                                    End If
                                End If
                            ElseIf Tipo = "Trasparente" Then
                                Esp = LoadNum(xnel.FindChild("Esposizione|Codice").Content)
                                ' Only transparent elements with an exposure code strictly between
                                ' 4 and 10 (5 to 9) have a Schermatura_Mobile whose Stato is
                                ' "False" switched to "True"; other codes leave the shading as
                                ' stored, and every transparent element still gets T_FIN.
                                If Esp > 4 And Esp < 10 Then
                                    '                                                        attivazione schermatura mobile
                                    If XMLValueFromPath(xnel, "Schermatura_Mobile|Stato") = "False" Then
                                        xEd = xnel.FindChild("Schermatura_Mobile")
                                        If Not (xEd Is Nothing) Then xEd.UpdateChildContent("Stato", "True")
                                    End If
                                End If
                                trasmittanza = Tl.T_FIN
                            ElseIf Tipo = "Ponte termico" Then
                                trasmittanza = 0
                            End If
                            ' Every numeric value written into the tree in this module goes
                            ' through ReplaceComma.
                            xnel.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(trasmittanza))
                        ElseIf d = "Terreno" Then
                            Tipo = xnel.FindChild("Tipo_Di_Componente|Descrizione").Content
                            ' Ground floors get T_PAV and a derived Hg equal to Risultato times
                            ' T_PAV rounded to three decimals: Risultato 12.5 and T_PAV 0.29 give
                            ' 3.625. Any other ground component gets transmittance 0 and its Hg is
                            ' left as it was.
                            If Tipo = "Pavimento" Then
                                trasmittanza = Tl.T_PAV
                                Dim Risultato As Single
                                Risultato = LoadNum(xnel.FindChild("Risultato").Content)
                                xnel.UpdateChildContent("Hg", ReplaceComma(System.Math.Round(Risultato * trasmittanza, 3)))
                            Else
                                trasmittanza = 0
                            End If
                            xnel.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(trasmittanza))
                        ElseIf d = "Non climatizzato" Then
                            Tipo = xnel.FindChild("Tipo_Di_Componente|Descrizione").Content
                            ' Only level-0 elements read btrx. Every limit below is divided by it:
                            ' T_VE 0.26 with btrx 0.8 gives 0.325. While btrx is 0 the division is
                            ' skipped and the transmittance stays 0. btrx is not reset, so the
                            ' level-1 elements that follow keep their level-0 parent's btrx.
                            Dim DatoLivello As Integer = CInt(LoadNum(xnel.FindChild("Livello").Content))
                            Dim btrx As Single
                            ' Starting from 0 means an element whose Tipo matches none of the
                            ' branches below is also written with 0.
                            trasmittanza = 0
                            If DatoLivello = 0 Then
                                btrx = LoadNum(XMLValueFromPath(xnel, "Fattore_Di_Correzione_Btrx|btrx"))
                            End If
                            If Tipo = "Opaco" Then
                                If VerificaSePorta(xnel) Then
                                    If btrx <> 0 Then trasmittanza = Tl.T_FIN / btrx
                                ElseIf LoadNum(xnel.FindChild("Origine_Dei_Dati|Codice").Content) = 1 Then ''Disperdente verso esterno
                                    Dim Cod As Integer
                                    ' getCodiceGiacitura takes Tipo ByRef and turns "Opaco" into
                                    ' "Opachi"; this does no harm here because every test on Tipo
                                    ' for this element is already made, and Tipo is read again for
                                    ' the next element.
                                    Cod = getCodiceGiacitura(xnel.FindChild("Codice_Struttura").Content, Tipo)
                                    If Cod = 5 Then
                                        If btrx <> 0 Then trasmittanza = Tl.T_SE / btrx
                                    ElseIf Cod = 6 Then
                                        If btrx <> 0 Then trasmittanza = Tl.T_PAV / btrx
                                    Else
                                        If btrx <> 0 Then trasmittanza = Tl.T_VE / btrx
                                    End If
                                Else
                                    Dim Giacitura As Integer
                                    Giacitura = CInt(LoadNum(xnel.FindChild("Giacitura|Codice").Content))
                                    If Giacitura = 1 Then
                                        If btrx <> 0 Then trasmittanza = Tl.T_VE / btrx
                                    ElseIf Giacitura = 2 Then
                                        If btrx <> 0 Then trasmittanza = Tl.T_SE / btrx
                                    Else
                                        If btrx <> 0 Then trasmittanza = Tl.T_PAV / btrx
                                    End If
                                End If
                            ElseIf Tipo = "Trasparente" Then
                                If btrx <> 0 Then trasmittanza = Tl.T_FIN / btrx
                            ElseIf Tipo = "Ponte termico" Then
                                trasmittanza = 0
                            End If
                            xnel.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(trasmittanza))
                        ElseIf d = "Climatizzato" Then
                            Tipo = xnel.FindChild("Tipo_Di_Componente|Descrizione").Content
                            If Tipo = "Opaco" Then
                                ' Toward conditioned spaces only opaque elements flagged
                                ' Edificio_Riferimento "True" are rewritten, with T_DIV; other
                                ' opaque elements keep their stored transmittance.
                                If Not (xnel.FindChild("Edificio_Riferimento") Is Nothing) AndAlso xnel.FindChild("Edificio_Riferimento").Content = "True" Then
                                    trasmittanza = Tl.T_DIV
                                    xnel.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(trasmittanza))
                                End If
                            ElseIf Tipo = "Ponte termico" Then
                                trasmittanza = 0
                                ' Thermal bridges toward conditioned spaces are always forced to
                                ' 0, flagged or not.
                                xnel.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(trasmittanza))
                            End If
                        End If

                        xnel = xnel.NextSibling
                    Loop

                Next

                ' Lighting is updated once per room, after all five element groups of that room
                ' have been processed.
                ModificaIlluminazioneDM90(xAmbiente)

                xAmbiente = xAmbiente.NextSibling
            Loop

            ' Impianti
            Select Case CInt(LoadNum(XMLValueFromPath(xNode, "Dati_Generali|Distribuzione_ERIF|Codice")))
                ' The zone's distribution code sets EtaDRisc and EtaDRaff to the same value: 1
                ' gives 0.81, 2 gives 0.83, 3 gives 0.82. Any other code leaves both as an earlier
                ' zone or call set them, and that value is what the heating and cooling nodes
                ' below receive.
                Case 1
                    EtaDRisc = 0.81
                    EtaDRaff = 0.81
                Case 2
                    EtaDRisc = 0.83
                    EtaDRaff = 0.83
                Case 3
                    EtaDRisc = 0.82
                    EtaDRaff = 0.82
            End Select

            xch = Nothing

            If Not (xNode.FindChild("Impianto") Is Nothing) Then

                ' The zone's Riscaldamento node is emptied first, so the Rendimento_Complessivo
                ' added below is its only child.
                xch = xNode.FindChild("Impianto|Riscaldamento")
                If Not (xch Is Nothing) Then
                    xch.RemoveAllChildren()
                End If
                If Not (XMLPointerToPath(xNode, "Impianto|Riscaldamento_ACS") Is Nothing) AndAlso
                    Not (XMLPointerToPath(xNode, "Impianto|Riscaldamento_ACS|Generazione") Is Nothing) Then
                    xch = XMLPointerToPath(xNode, "Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                    ' The search stops at the first subsystem whose Utilizzo code exceeds 1, so at
                    ' most one Rendimento_Complessivo is added. With codes 1 then 3, the second
                    ' subsystem triggers it; if no subsystem qualifies, Riscaldamento stays empty.
                    Do While Not xch Is Nothing
                        'Verifica se il sottosistema non serve solo ACS
                        If LoadNum(XMLValueFromPath(xch, "Utilizzo|Codice")) > 1 Then
                            Dim Risc As Chilkat.Xml
                            Risc = XMLPointerToPath(xNode, "Impianto|Riscaldamento")
                            ' Riscaldamento is created under Impianto when absent; Impianto is
                            ' known to exist from the check above.
                            If Risc Is Nothing Then Risc = XMLPointerToPath(xNode, "Impianto").NewChild("Riscaldamento", "")
                            Dim qx As Chilkat.Xml
                            qx = Risc.NewChild("Rendimento_Complessivo", "")
                            qx.NewChild("Descrizione", Descrizione)
                            qx.NewChild("Valore", ReplaceComma(EtaDRisc))
                            Exit Do
                        Else
                            xch = xch.NextSibling
                        End If
                    Loop
                End If
            End If
            ' Cooling keeps only Generazione: Emissione, Regolazione, Distribuzione, Accumulo and
            ' Circuito_Primario are removed. Raffrescamento then gets a Rendimento_Complessivo
            ' with EtaDRaff, and Generazione a Rendimento with EtaGen.
            If Not (xNode.FindChild("Impianto") Is Nothing) AndAlso Not (xNode.FindChild("Impianto|Raffrescamento") Is Nothing) Then

                Dim xtemp As Chilkat.Xml

                xch = xNode.FindChild("Impianto|Raffrescamento|Emissione")
                If Not (xch Is Nothing) Then
                    xch.RemoveFromTree()
                End If
                xtemp = xNode.FindChild("Impianto|Raffrescamento|Regolazione")
                If Not (xtemp Is Nothing) Then xtemp.RemoveFromTree()
                xtemp = xNode.FindChild("Impianto|Raffrescamento|Distribuzione")
                If Not (xtemp Is Nothing) Then xtemp.RemoveFromTree()
                xtemp = xNode.FindChild("Impianto|Raffrescamento|Accumulo")
                If Not (xtemp Is Nothing) Then xtemp.RemoveFromTree()
                xtemp = xNode.FindChild("Impianto|Raffrescamento|Circuito_Primario")
                If Not (xtemp Is Nothing) Then xtemp.RemoveFromTree()
                If Not xNode.FindChild("Impianto|Raffrescamento|Generazione") Is Nothing Then
                    xch = xNode.FindChild("Impianto|Raffrescamento|Generazione")
                    If Not (xch Is Nothing) Then
                        ' Tipo_Circuito 1 gives EtaGen 2.5, 2 gives 1, 3 gives 0.6. EtaGen and
                        ' DescrizioneGen are declared outside the zone loop, so a code outside 1
                        ' to 3 writes the values left by an earlier zone in this call.
                        Select Case LoadNum(xch.FindChild("Tipo_Circuito|Codice").Content)
                            Case 1
                                EtaGen = 2.5
                                DescrizioneGen = "Macchina frigorifera a compressione di vapore a motore elettrico"
                            Case 2
                                EtaGen = 1
                                DescrizioneGen = "Pompa di calore a compressione di vapore a motore endotermico"
                            Case 3
                                EtaGen = 0.6
                                DescrizioneGen = "Pompa di calore ad assorbimento - Macchina frigorifera a fiamma diretta"
                        End Select
                    End If

                    xNodeStruttura = xNode.FindChild("Impianto|Raffrescamento")
                    If xNodeStruttura Is Nothing Then xNodeStruttura = xNode.FindChild("Impianto").NewChild("Raffrescamento", "")
                    Dim xDatiComponente As Chilkat.Xml = xNodeStruttura.NewChild("Rendimento_Complessivo", "")
                    xDatiComponente.NewChild("Descrizione", Descrizione)
                    xDatiComponente.NewChild("Valore", ReplaceComma(EtaDRaff))

                    Dim xDatiRendimento As Chilkat.Xml = xch.NewChild("Rendimento", "")
                    xDatiRendimento.NewChild("Descrizione", DescrizioneGen)
                    xDatiRendimento.NewChild("Valore", ReplaceComma(EtaGen))

                End If
            End If

            If Not XMLPointerToPath(xNode, "Impianto") Is Nothing Then


                ' Same pattern as heating: Acqua_Calda_Sanitaria is emptied and gets at most one
                ' Rendimento_Complessivo, for the first subsystem whose Utilizzo code is not 2.
                ' Taken together, Utilizzo code 1 counts only here, code 2 only for heating, and 3
                ' or more for both.
                xch = XMLPointerToPath(xNode, "Impianto|Acqua_Calda_Sanitaria")
                If Not xch Is Nothing Then xch.RemoveAllChildren()

                If Not (XMLPointerToPath(xNode, "Impianto|Riscaldamento_ACS") Is Nothing) AndAlso
                    Not (XMLPointerToPath(xNode, "Impianto|Riscaldamento_ACS|Generazione") Is Nothing) Then
                    xch = XMLPointerToPath(xNode, "Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                    Do While Not xch Is Nothing
                        If LoadNum(XMLValueFromPath(xch, "Utilizzo|Codice")) <> 2 Then
                            Dim Acs As Chilkat.Xml
                            Acs = XMLPointerToPath(xNode, "Impianto|Acqua_Calda_Sanitaria")
                            If Acs Is Nothing Then Acs = xNode.FindChild("Impianto").NewChild("Acqua_Calda_Sanitaria", "")
                            Dim qx As Chilkat.Xml
                            qx = Acs.NewChild("Rendimento_Complessivo", "")
                            qx.NewChild("Descrizione", Descrizione)
                            qx.NewChild("Valore", ReplaceComma(EtaDACS))
                            Exit Do
                        Else
                            xch = xch.NextSibling
                        End If
                    Loop
                End If
            End If

            ' PotE and iTrattamentoAria are reset for each zone, so a zone without a ventilation
            ' treatment writes Ev 0.
            PotE = 0
            xch = Nothing
            Dim iTrattamentoAria As Integer = -1

            ' The ventilation table of the requirements tree; its Tipologia entries are looked up
            ' by id when EdRifScala is False.
            pntxNode = xmlTabelle_DM_RequisitiMinimi.FindChild("Edificio_Riferimento|Impianti|Ventilazione")

            If Not (xNode.FindChild("Impianto") Is Nothing) Then
                If Not (xNode.FindChild("Impianto|Ventilazione") Is Nothing) Then
                    xch = xNode.FindChild("Impianto|Ventilazione|Trattamento_Aria")
                    If Not xch Is Nothing Then
                        ' The Specifiche code minus one becomes the zero-based table id: code 3
                        ' looks up id 2. A code of 0 gives -1, which leaves PotE at 0.
                        iTrattamentoAria = CInt(LoadNum(xch.FindChild("Specifiche|Codice").Content) - 1)
                    End If
                    xch = xNode.FindChild("Impianto|Ventilazione|Distribuzione_Aria")

                    ' A zone without its own treatment code falls back to the building-level
                    ' Trattamento_Aria under the root.
                    If iTrattamentoAria < 0 Then
                        xch = XmlED.FindChild("Impianto|Ventilazione|Trattamento_Aria")
                        If Not xch Is Nothing Then
                            iTrattamentoAria = CInt(LoadNum(xch.FindChild("Specifiche|Codice").Content) - 1)
                        End If
                    End If

                    If iTrattamentoAria >= 0 Then
                        If EdRifScala Then
                            PotE = 0.25
                        Else
                            ' PotE comes from the El attribute of the Tipologia whose id equals
                            ' the index.
                            PotE = LoadNum(pntxNode.SearchForAttribute(pntxNode, "Tipologia", "id", iTrattamentoAria).GetAttrValue("El"))
                        End If
                    End If

                    xch = xNode.FindChild("Impianto|Ventilazione|Distribuzione_Aria")

                    ' The same PotE is written as attribute Ev on both Distribuzione_Aria and
                    ' Trattamento_Aria when they exist.
                    If Not (xch Is Nothing) Then xch.AddAttribute("Ev", ReplaceComma(PotE))

                    xch = xNode.FindChild("Impianto|Ventilazione|Trattamento_Aria")

                    If Not (xch Is Nothing) Then xch.AddAttribute("Ev", ReplaceComma(PotE))

                End If
            End If


            ' Generator efficiencies are appended only after the zone's plant nodes are rebuilt;
            ' EdRif False selects the per-type table in GeneratoriDM90.
            GeneratoriDM90(xNode, False)
            xNode = xNode.NextSibling
        Loop


#End Region

#End Region

#End Region

#Region "Edificio di Riferimento"

        ' Impianti
        Select Case CInt(LoadNum(XmlED.FindChild("Dati_Generali|Distribuzione_ERIF|Codice").Content))
            ' Building-level pass: the same distribution mapping, now from the root's
            ' Dati_Generali, and it overwrites the values the last zone left. Everything below up
            ' to ventilation runs only when the root has an Impianto child.
            Case 1
                EtaDRisc = 0.81
                EtaDRaff = 0.81
            Case 2
                EtaDRisc = 0.83
                EtaDRaff = 0.83
            Case 3
                EtaDRisc = 0.82
                EtaDRaff = 0.82
        End Select

        If Not (XmlED.FindChild("Impianto") Is Nothing) Then

            ' Mirrors the zone heating rebuild: empty Riscaldamento, then one
            ' Rendimento_Complessivo for the first subsystem with Utilizzo code above 1.
            xch = XmlED.FindChild("Impianto|Riscaldamento")
            If Not (xch Is Nothing) Then
                xch.RemoveAllChildren()
            End If
            If Not XmlED.FindChild("Impianto|Riscaldamento_ACS|Generazione") Is Nothing Then
                xch = XmlED.FindChild("Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                Do While Not xch Is Nothing
                    If LoadNum(XMLValueFromPath(xch, "Utilizzo|Codice")) > 1 Then
                        Dim Risc As Chilkat.Xml
                        Risc = XmlED.FindChild("Impianto|Riscaldamento")
                        If Risc Is Nothing Then Risc = XmlED.FindChild("Impianto").NewChild("Riscaldamento", "")
                        Dim qx As Chilkat.Xml

                        qx = Risc.NewChild("Rendimento_Complessivo", "")
                        qx.NewChild("Descrizione", Descrizione)
                        qx.NewChild("Valore", ReplaceComma(EtaDRisc))
                        Exit Do
                    Else
                        xch = xch.NextSibling
                    End If
                Loop
            End If
            If Not (XmlED.FindChild("Impianto|Raffrescamento") Is Nothing) Then

                ' As for zones, every cooling child but Generazione is removed before the
                ' efficiency nodes are added.
                xNode0 = XmlED.FindChild("Impianto|Raffrescamento|Emissione")
                If Not (xNode0 Is Nothing) Then
                    xNode0.RemoveFromTree()
                End If
                xNode0 = XmlED.FindChild("Impianto|Raffrescamento|Regolazione")
                If Not (xNode0 Is Nothing) Then
                    xNode0.RemoveFromTree()
                End If
                xNode0 = XmlED.FindChild("Impianto|Raffrescamento|Distribuzione")
                If Not (xNode0 Is Nothing) Then
                    xNode0.RemoveFromTree()
                End If
                xNode0 = XmlED.FindChild("Impianto|Raffrescamento|Accumulo")
                If Not (xNode0 Is Nothing) Then
                    xNode0.RemoveFromTree()
                End If
                xNode0 = XmlED.FindChild("Impianto|Raffrescamento|Circuito_Primario")
                If Not (xNode0 Is Nothing) Then
                    xNode0.RemoveFromTree()
                End If
                If Not (XmlED.FindChild("Impianto|Raffrescamento|Generazione") Is Nothing) Then
                    xNode0 = XmlED.FindChild("Impianto|Raffrescamento|Generazione")
                    If Not (xNode0 Is Nothing) Then
                        Select Case LoadNum(xNode0.FindChild("Tipo_Circuito|Codice").Content)
                            Case 1
                                EtaGen = 2.5
                                DescrizioneGen = "Macchina frigorifera a compressione di vapore a motore elettrico"
                            Case 2
                                ' At building level Tipo_Circuito 2 gives EtaGen 1.1, while the
                                ' zone pass gives 1; codes 1 and 3 match the zone values.
                                EtaGen = 1.1
                                DescrizioneGen = "Pompa di calore a compressione di vapore a motore endotermico"
                            Case 3
                                EtaGen = 0.6
                                DescrizioneGen = "Pompa di calore ad assorbimento - Macchina frigorifera a fiamma diretta"
                        End Select
                    End If

                    xNodeStruttura = XmlED.FindChild("Impianto|Raffrescamento")
                    If xNodeStruttura Is Nothing Then xNodeStruttura = XmlED.FindChild("Impianto").NewChild("Raffrescamento", "")
                    Dim xDatiComponente As Chilkat.Xml = xNodeStruttura.NewChild("Rendimento_Complessivo", "")
                    xDatiComponente.NewChild("Descrizione", Descrizione)
                    xDatiComponente.NewChild("Valore", ReplaceComma(EtaDRaff))
                    Dim xDatiRendimento As Chilkat.Xml = xNode0.NewChild("Rendimento", "")
                    xDatiRendimento.NewChild("Descrizione", DescrizioneGen)
                    xDatiRendimento.NewChild("Valore", ReplaceComma(EtaGen))
                End If
            End If
            ' Hot-water rebuild for the root, with the same rule as for zones: Utilizzo code not
            ' 2, EtaDACS as value.
            xNode0 = XmlED.FindChild("Impianto|Acqua_Calda_Sanitaria")
            If Not (xNode0 Is Nothing) Then
                xNode0.RemoveAllChildren()
            End If
            If Not XmlED.FindChild("Impianto|Riscaldamento_ACS|Generazione") Is Nothing Then
                xNode0 = XmlED.FindChild("Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                Do While Not xNode0 Is Nothing
                    If LoadNum(XMLValueFromPath(xNode0, "Utilizzo|Codice")) <> 2 Then
                        Dim Acs As Chilkat.Xml
                        Acs = XmlED.FindChild("Impianto|Acqua_Calda_Sanitaria")
                        If Acs Is Nothing Then Acs = XmlED.FindChild("Impianto").NewChild("Acqua_Calda_Sanitaria", "")
                        Dim qx As Chilkat.Xml

                        qx = Acs.NewChild("Rendimento_Complessivo", "")
                        qx.NewChild("Descrizione", Descrizione)
                        qx.NewChild("Valore", ReplaceComma(EtaDACS))
                        Exit Do
                    Else
                        xNode0 = xNode0.NextSibling
                    End If
                Loop
            End If
            PotE = 0
            Dim iTrattamentoAria As Integer = -1

            xch = Nothing

            pntxNode = xmlTabelle_DM_RequisitiMinimi.FindChild("Edificio_Riferimento|Impianti|Ventilazione")

            ' Unlike the zone pass, there is no fallback: only the root's own Trattamento_Aria
            ' code sets the table index.
            If Not (XmlED.FindChild("Impianto|Ventilazione") Is Nothing) Then
                xch = XmlED.FindChild("Impianto|Ventilazione|Trattamento_Aria")

                If Not xch Is Nothing Then
                    iTrattamentoAria = CInt(LoadNum(xch.FindChild("Specifiche|Codice").Content) - 1)
                End If

                xch = XmlED.FindChild("Impianto|Ventilazione|Distribuzione_Aria")

                If iTrattamentoAria >= 0 Then
                    If EdRifScala Then
                        PotE = 0.25
                    Else
                        PotE = LoadNum(pntxNode.SearchForAttribute(pntxNode, "Tipologia", "id", iTrattamentoAria).GetAttrValue("El"))
                    End If
                End If
                xch = XmlED.FindChild("Impianto|Ventilazione|Distribuzione_Aria")
                If Not (xch Is Nothing) Then xch.AddAttribute("Ev", ReplaceComma(PotE))
                xch = XmlED.FindChild("Impianto|Ventilazione|Trattamento_Aria")
                If Not (xch Is Nothing) Then xch.AddAttribute("Ev", ReplaceComma(PotE))
            End If
        End If

        ' Runs whether or not the root has an Impianto; GeneratoriDM90 checks that itself and does
        ' nothing without one.
        GeneratoriDM90(XmlED, False)

#End Region

    End Sub

    ''''' GENERATORI DM 26-06-2015
    Private Sub GeneratoriDM90(ByVal xml1 As Chilkat.Xml, ByVal EdRif As Boolean)
        ' Appends a Rendimento child with Riscaldamento, Acqua_Calda_Sanitaria and El values to
        ' each Sottosistema under Impianto|Riscaldamento_ACS|Generazione. With EdRif True every
        ' subsystem gets 0.95, 0.85 and 0. Otherwise the values come from the subsystem's Tipo
        ' code, refined by the Sottosistema_Generazione_Riferimento code or, for type 4, by the
        ' heating Tipo_Circuito code.
        Dim xn As Chilkat.Xml
        Dim xNodeGen As Chilkat.Xml
        Dim iTipoGen As Integer
        Dim iTipoCombustibileGen As Integer
        Dim Codice As Integer

        '' GENERATORI SE DISPONIBILI NELL'ARCHIVIO DIAGNOSI
        If Not xml1.FindChild("Impianto") Is Nothing Then
            If Not xml1.FindChild("Impianto|Riscaldamento_ACS") Is Nothing Then
                xNodeGen = xml1.FindChild("Impianto|Riscaldamento_ACS|Generazione")
            End If
            ' xNodeGen stays Nothing unless Riscaldamento_ACS exists, so without it nothing is
            ' written.
            If Not xNodeGen Is Nothing Then
                xn = xml1.FindChild("Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                If Not (xn Is Nothing) Then
                    ' If the first Sottosistema has no child elements, the whole method returns
                    ' and none of its siblings get a Rendimento.
                    If xn.NumChildren = 0 Then Exit Sub
                End If

                Do While Not xn Is Nothing
                    ' Reset on every pass, so a Tipo or sub-code not matched below writes 0 for
                    ' all three values.
                    Dim Rc As Single = 0
                    Dim Rel As Single = 0
                    Dim Racs As Single = 0
                    If EdRif Then
                        Dim Pel As Single = 0
                        Racs = 0.85 ' Caldaia standard
                        Pel = 0
                        Rc = 0.95

                        Dim xx As Chilkat.Xml = xn.NewChild("Rendimento", vbNullString)
                        xx.NewChild("Riscaldamento", ReplaceComma(Rc))
                        xx.NewChild("Acqua_Calda_Sanitaria", ReplaceComma(Racs))
                        xx.NewChild("El", ReplaceComma(Pel))

                    Else
                        iTipoGen = CInt(LoadNum(XMLValueFromPath(xn, "Tipo|Codice")))
                        Codice = CInt(LoadNum(XMLValueFromPath(xn, "Utilizzo|Codice")))
                        iTipoCombustibileGen = 0
                        ' Without a Sottosistema_Generazione_Riferimento the code stays 0. Types 3
                        ' and 7 then write zeros, types 8 and 9 fall to Case Else (1, 1, 0), and
                        ' type 10 to its Case Else (0, 0.75, 0).
                        If Not (xn.FindChild("Sottosistema_Generazione_Riferimento") Is Nothing) Then
                            iTipoCombustibileGen = CInt(LoadNum(xn.FindChild("Sottosistema_Generazione_Riferimento|Codice").Content))
                        End If
                        Select Case iTipoGen
                            Case 1 ' Stufe
                                Rc = 0.3
                                Racs = 0.3
                                Rel = 0

                            Case 2 ' Resistenza elettrica

                                Rel = 0.1
                                Racs = 0
                                Rc = 0

                            Case 3 ' Caldaia
                                Select Case iTipoCombustibileGen
                                    Case 4 ' standard
                                        Rc = 0.72
                                        Rel = 0
                                        Racs = 0.65
                                    Case 5 ' a condensazione
                                        Rc = 0.82
                                        Rel = 0
                                        Racs = 0.75
                                End Select
                            Case 4 ' Pompa di calore

                                ' Type 4 takes both values from the heating circuit code: 1 gives
                                ' 3 and 2.5, 2 gives 1.15 and 1.05, 3 gives 1.2 and 1.1, and any
                                ' other code leaves both at 0.
                                Select Case LoadNum(XMLValueFromPath(xn, "Riscaldamento|Tipo_Circuito|Codice"))
                                    Case 1
                                        Rc = 3
                                        Racs = 2.5
                                    Case 2
                                        Rc = 1.15
                                        Racs = 1.05
                                    Case 3
                                        Rc = 1.2
                                        Racs = 1.1
                                End Select
                                Rel = 0

                            Case 5 ' Caldaia a pellet
                                Rc = 0.97
                                Rel = 0
                                Racs = 0.97

                            Case 6 ' Scaldaqcqua istontaneo
                                Rc = 0.55
                                Racs = 0.55
                                Rel = 0.25

                            Case 7 ' Teleriscaldamento
                                Select Case iTipoCombustibileGen
                                    Case 1 ' Immersione
                                        Rc = 0.82
                                        Rel = 0
                                        Racs = 0.8
                                    Case 2 ' Diretto flangiato
                                        Rc = 0.95
                                        Rel = 0
                                        Racs = 0.85
                                    Case 3 ' Diretto valvolato
                                        Rc = 0.72
                                        Rel = 0
                                        Racs = 0.7
                                End Select


                            Case 8, 9 ' Stufe
                                Select Case iTipoCombustibileGen
                                    Case 1 ' Immersione()
                                        Rc = 0.82
                                        Racs = 0.8
                                        Rel = 0
                                    Case 2 ' Diretto flangiato
                                        Rc = 0.95
                                        Racs = 0.85
                                        Rel = 0
                                    Case 3 ' Diretto flangiato
                                        Rc = 0.72
                                        Racs = 0.7
                                        Rel = 0
                                    Case 4 ' Diretto valvolato
                                        Rc = 0.72
                                        Racs = 0.65
                                        Rel = 0
                                    Case 5 ' Diretto valvolato
                                        Rc = 0.82
                                        Racs = 0.75
                                        Rel = 0
                                    Case Else
                                        Rc = 1
                                        Rel = 0
                                        Racs = 1
                                End Select

                            ' Every type 10 sub-code, Case Else included, writes Riscaldamento 0;
                            ' only the Acqua_Calda_Sanitaria value varies.
                            Case 10 ' Teleriscaldamento
                                Select Case iTipoCombustibileGen
                                    Case 1 ' Immersione()
                                        Rc = 0
                                        Racs = 0.8
                                        Rel = 0
                                        Exit Select
                                    Case 2 ' Diretto flangiato
                                        Rc = 0
                                        Racs = 0.85
                                        Rel = 0
                                        Exit Select
                                    Case 3 ' Diretto flangiato
                                        Rc = 0
                                        Racs = 0.7
                                        Rel = 0
                                        Exit Select
                                    Case 4 ' Diretto valvolato
                                        Rc = 0
                                        Racs = 0.65
                                        Rel = 0
                                        Exit Select
                                    Case 5 ' Diretto valvolato
                                        Rc = 0
                                        Racs = 0.75
                                        Rel = 0
                                        Exit Select
                                    Case Else
                                        Rc = 0
                                        Racs = 0.75
                                        Rel = 0
                                End Select

                        End Select
                        ' NewChild appends without removing earlier Rendimento nodes, so a second
                        ' run over the same tree adds another Rendimento to each subsystem.
                        Dim xx As Chilkat.Xml = xn.NewChild("Rendimento", vbNullString)
                        xx.NewChild("Riscaldamento", ReplaceComma(Rc))
                        xx.NewChild("Acqua_Calda_Sanitaria", ReplaceComma(Racs))
                        xx.NewChild("El", ReplaceComma(Rel))
                    End If
                    xn = xn.NextSibling

                Loop
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the element's Codice_Struttura, upper-cased, names a Struttura in
    ''' xmlStrutturePRJ whose Dati_Componente|Porta reads "True". The search runs over the whole
    ''' structures tree, not only one group.
    ''' </summary>
    Private Function VerificaSePorta(ByVal xnel As Chilkat.Xml) As Boolean
        Dim Codice As String
        Dim Porta As Boolean

        Codice = UCase(xnel.FindChild("Codice_Struttura").Content)
        ' Only a non-empty structure code is looked up; otherwise the result is the Boolean
        ' default, False.
        If Codice > "" Then
            Dim xn1 As Chilkat.Xml
            xn1 = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", Codice)
            If Not xn1 Is Nothing Then
                Dim xdc As Chilkat.Xml
                xdc = xn1.FindChild("Dati_Componente")
                If Not (xdc.FindChild("Porta") Is Nothing) Then
                    ' IIf returns Object, which is converted back to Boolean when stored in Porta.
                    Porta = IIf(xdc.FindChild("Porta").Content = "True", True, False)
                End If
            End If
        End If
        Return Porta
    End Function

    ''' <summary>
    ''' Same lookup as VerificaSePorta but limited to the Opachi group, and it checks the Cassonetto
    ''' flag; any missing piece leaves the result False.
    ''' </summary>
    Private Function VerificaSeCassonetto(ByVal xnel As Chilkat.Xml) As Boolean
        Dim Codice As String
        Dim Cassonetto As Boolean
        Codice = UCase(xnel.FindChild("Codice_Struttura").Content)

        If Codice > "" Then
            Dim xn1 As Chilkat.Xml
            Dim xp As Chilkat.Xml
            xp = XMLPointerToPath(xmlStrutturePRJ, "Opachi")
            xn1 = xp.SearchForAttribute(xp, "Struttura", "id", Codice)
            If Not xn1 Is Nothing Then
                Dim xdc As Chilkat.Xml = xn1.FindChild("Dati_Componente")
                If Not (xdc.FindChild("Cassonetto") Is Nothing) AndAlso
                    xdc.FindChild("Cassonetto").Content = "True" Then
                    Cassonetto = True
                End If
            End If
        End If
        Return Cassonetto
    End Function

    ''' <summary>
    ''' Maps the singular component type to its group name in xmlStrutturePRJ ("Opaco" to "Opachi",
    ''' "Trasparente" to "Trasparenti", "Ponte termico" to "Ponti_Termici"). It returns the
    ''' structure's Giacitura code, or 0 when the structure is not found. Because tipo is ByRef, the
    ''' caller's variable keeps the plural name; any other value is passed on unchanged as a group
    ''' name.
    ''' </summary>
    Public Function getCodiceGiacitura(ByVal codiceStruttura As String, ByRef tipo As String) As Integer
        Dim d As Integer
        Dim xn1 As Chilkat.Xml

        If tipo = "Opaco" Then
            tipo = "Opachi"
        End If

        If tipo = "Trasparente" Then
            tipo = "Trasparenti"
        End If

        If tipo = "Ponte termico" Then
            tipo = "Ponti_Termici"
        End If

        If VerificaCodiceEsistente(UCase(codiceStruttura), xn1, tipo) Then
            ' Struttura esistente 
            d = CInt(LoadNum(XMLValueFromPath(xn1, "Dati_Componente|Giacitura|Codice")))
        End If
        Return d
    End Function

    ''' <summary>
    ''' Searches only the direct child of xmlStrutturePRJ named tipo for a Struttura whose id
    ''' matches Id, trimmed and upper-cased. On success the found node is returned through
    ''' xNodeStruttura; when the group is missing, xNodeStruttura is left as the caller passed it
    ''' and False is returned.
    ''' </summary>
    Public Function VerificaCodiceEsistente(ByVal Id As String, ByRef xNodeStruttura As Chilkat.Xml, ByVal tipo As String) As Boolean
        Dim Esiste As Boolean
        Dim xp As Chilkat.Xml = xmlStrutturePRJ.FindChild(tipo)

        If xp Is Nothing Then
            Esiste = False
        Else
            xNodeStruttura = xp.SearchForAttribute(xp, "Struttura", "id", UCase(Trim(Id)))
            If Not xNodeStruttura Is Nothing Then
                Esiste = True
            End If
        End If
        Return Esiste
    End Function


End Module
