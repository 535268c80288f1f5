' Checks and realigns the thermal-exchange rows of one building XML tree. Each row is matched
' against the structure data returned by the CaricaDatiStruttura helpers, and descriptions,
' transmittances, glazing areas, thermal bridge categories and thermal capacity rows are rewritten
' in place. AllineamentoScambiTermici walks each zone and each room under Ambienti, then the
' room's Esterno, Serra_Solare, Terreno, Non_Climatizzato and Climatizzato lists in that order,
' and finally the zone's Capacita_Termica section. It returns True only if no check fails. The
' first failing row posts a message and returns False, and rows already processed stay rewritten.
' Option Compare Text makes every string comparison here case-insensitive, including the Select
' Case matches on descriptions and the "True" tests.
Option Compare Text

Partial Module mControllo

#Region "Fase 1"

#Region "Scambi Termici"

    ''' <summary>
    ''' XmlI is the building node and must hold a Zone child. All working variables are declared
    ''' once at function level, so values such as sngAltezza_Serramenti, intCodiceGiacitura,
    ''' strGiacitura and xmlStrutturaSerramento carry over from one row to the next unless the
    ''' current branch assigns them again.
    ''' </summary>
    Private Function AllineamentoScambiTermici(ByVal XmlI As Chilkat.Xml) As Boolean

        Dim xmlListaZone As Chilkat.Xml
        Dim xmlStruttura As Chilkat.Xml
        Dim xmlZona As Chilkat.Xml
        Dim xmlRiga As Chilkat.Xml
        ' Declared as Single despite the dbl prefix. Values are widened with CDbl and rounded
        ' before they are written back as text through ReplaceComma.
        Dim dblTrasmittanzaTermica As Single
        Dim dblFattoreAssorbimento As Single
        Dim strDescrizione As String
        Dim contatoreZona As Integer
        Dim contatoreAmbiente As Integer
        Dim contatoreRiga As Integer
        Dim PonteTermico As PontiTermici
        Dim XmlAbaco As Chilkat.Xml
        Dim codiceStruttura As String
        Dim strTempFormula As String
        Dim strNomeZona As String
        Dim strAmbiente As String
        ' Holds the reference code that CongruenzaEspoGiacitura compares against the row's
        ' exposure. The Opaco and Trasparente branches and every Non_Climatizzato and Climatizzato
        ' row reset it to 0, so a code from an earlier row never reaches the test.
        Dim RiferimentoRiga As Integer
        Dim varCodicePT As Long
        Dim strAcronimoPT As String
        Dim xmlStrutturaSerramento As Chilkat.Xml

        Dim strOrientamento As String
        Dim strTipoComponente As String
        Dim strTipoComponenteRif As String
        ' intCodiceGiacitura and strGiacitura are shared across Non_Climatizzato rows: a Livello 0
        ' row loads or computes them, and a later Livello 1 row with another data origin copies
        ' them into its own Giacitura node.
        Dim intCodiceGiacitura As Integer
        Dim strGiacitura As String
        Dim strGuidSerra As String
        Dim sngAltezza_Serramenti As Single
        Dim sngLarghezza_Serramenti As Single
        Dim sngSuperficieVetro_Unitaria As Single
        Dim sngPerimetroOpaco_Unitaria As Single
        Dim sngAreaVetroTotale As Single

        ' Used as 0/1 multipliers for the heating and cooling columns of the glazing areas. In the
        ' Capacita_Termica section intCriterioRiscaldamento is reused to hold the Lato code.
        Dim intCriterioRiscaldamento As Integer
        Dim intCriterioRaffrescamento As Integer
        Dim XmlValoreSCT As Chilkat.Xml

        Dim sngEmissivitaSuperficieEsterna As Single
        Dim intTipoVetro As Integer   '' Monovetro o Doppi vetri
        Dim sngGglSerramento As Single
        Dim XmlChiusureOsc As Chilkat.Xml 'Dichiarare un'istanza
        Dim XmlOrigine As Chilkat.Xml
        Dim XmlCategoria As Chilkat.Xml
        Dim xmlSCT_Formula As Chilkat.Xml

        ' Refilled on every call. A thermal bridge's origineDati indexes this array, and the value
        ' written to the XML as Codice is origineDati + 1, so index 0 becomes Codice 1.
        gArrayOrigineDatiPT(0) = "Da abaco CENED"
        gArrayOrigineDatiPT(1) = "Inserimento manuale"

        ' Index i is written with Codice i + 1. Index 8, "Altro" (Codice 9), is also forced on
        ' every thermal bridge whose structure does not come from a structure code.
        garrayCategoriaPT(0) = "Tetti (R)"
        garrayCategoriaPT(1) = "Balconi (B)"
        garrayCategoriaPT(2) = "Angoli (C)"
        garrayCategoriaPT(3) = "Pavimenti intermedi (IF)"
        garrayCategoriaPT(4) = "Pareti interne (IW)"
        garrayCategoriaPT(5) = "Pavimenti con soletta su terreno (GF)"
        garrayCategoriaPT(6) = "Pilastri (P)"
        garrayCategoriaPT(7) = "Aperture con porte e finestre (W)"
        garrayCategoriaPT(8) = "Altro"

        ' The default result is True. Every failure below posts a message first and then returns
        ' False at once, without restoring rows already changed.
        AllineamentoScambiTermici = True

        ' When the building's guid attribute differs from "1000", both the building and each zone
        ' must contain Dati_Generali|Distribuzione_ERIF. A missing node posts a level 2 message
        ' naming the node's id and stops the whole check.
        If XmlI.GetAttrValue("guid") <> "1000" Then
            ' Migrazione da 1.3.4
            If XmlI.FindChild("Dati_Generali|Distribuzione_ERIF") Is Nothing Then
                cNuovoMessaggio(2, "Attenzione! Definire il tipo di ditribuzione per l'edificio di riferimento in Fabbricato - " & XmlI.GetAttrValue("id"))
                Return False
            End If
        End If
        ' The building is expected to have a Zone child. contatoreRiga counts the component rows
        ' of each room list. Messages show
        ' contatoreRiga + 1 as the 1-based row number.
        xmlListaZone = XmlI.FindChild("Zone")
        ' Every child of Zone is handled as a zone whatever its tag. Row numbers in messages
        ' restart at 1 for each component list, because contatoreRiga is reused by every list
        ' loop.
        For contatoreZona = 0 To xmlListaZone.NumChildren - 1

            xmlZona = xmlListaZone.GetChild(contatoreZona)
            ' This test reads the building's guid, not the zone's, so the same condition decides
            ' for all zones.
            If XmlI.GetAttrValue("guid") <> "1000" Then
                ' Migrazione da 1.3.4
                If xmlZona.FindChild("Dati_Generali|Distribuzione_ERIF") Is Nothing Then
                    cNuovoMessaggio(2, "Attenzione! Definire il tipo di ditribuzione per l'edificio di riferimento in Fabbricato - " & xmlZona.GetAttrValue("id"))
                    Return False
                End If
            End If
            RiferimentoRiga = 0
            ' The id is wrapped in single quotes here because it is inserted as-is into the
            ' message texts.
            strNomeZona = "'" & xmlZona.GetAttrValue("id") & "'"

            Dim xmlListaAmbienti As Chilkat.Xml
            Dim xmlListaComponenti As Chilkat.Xml

            xmlListaAmbienti = xmlZona.FindChild("Ambienti")
            ' A zone without Ambienti skips all room lists but still reaches its Capacita_Termica
            ' section below.
            If xmlListaAmbienti IsNot Nothing Then
                For contatoreAmbiente = 0 To xmlListaAmbienti.NumChildren - 1
                    xmlRiga = xmlListaAmbienti.GetChild(contatoreAmbiente)
                    If xmlRiga IsNot Nothing Then
                        ' The room id is quoted the same way as the zone name for use in messages.
                        strAmbiente = "'" & xmlRiga.GetAttrValue("id") & "'"

                        ' External envelope rows. Each row is dispatched by
                        ' Tipo_Di_Componente|Descrizione, and rows of any other type are left
                        ' untouched.
                        xmlListaComponenti = xmlRiga.FindChild("Elementi|Esterno")
                        If xmlListaComponenti IsNot Nothing Then

                            For contatoreRiga = 0 To xmlListaComponenti.NumChildren - 1
                                xmlStruttura = xmlListaComponenti.GetChild(contatoreRiga)
                                Select Case XMLValueFromPath(xmlStruttura, "Tipo_Di_Componente|Descrizione")

                                    Case "Opaco"                     ' Se il componente è un opaco verificare soltanto che abbia un codice corretto e che il riferimento non sia cambiato
                                        RiferimentoRiga = 0 ' resetto sempre questa variabile di controllo
                                        ' Only opaque rows whose data origin is described as "Da
                                        ' progetto" are realigned. Any other origin leaves the row
                                        ' as it is.
                                        Select Case xmlStruttura.FindChild("Origine_Dei_Dati|Descrizione").Content
                                            Case "Da progetto"
                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content

                                                ' Se la struttura non è corretta, cerca se una struttura simile presente nel database, con esposizione diversa.
                                                ' In questo modo, se trova il codice corretto dell'opaco, permette di dare l'errore giusto:
                                                ' 1) errore congruenza
                                                ' 2) errore componente non valido
                                                If Not CaricaDatiStrutturaOP(codiceStruttura, dblTrasmittanzaTermica, dblFattoreAssorbimento, strDescrizione, RiferimentoRiga, strTempFormula) Then
                                                    ' On the failure path the congruence test uses
                                                    ' Esposizione|Codice, while the success path below
                                                    ' uses Esposizione|Descrizione. The outcome only
                                                    ' chooses which message is shown, and both outcomes
                                                    ' end in False.
                                                    strTempFormula = xmlStruttura.FindChild("Esposizione|Codice").Content
                                                    ' True means the exposure fits the reference code
                                                    ' left by the lookup, so the code itself is reported
                                                    ' as wrong. False means the exposure is incongruent.
                                                    Select Case CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 1)
                                                        Case True
                                                            MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "opaco")
                                                        Case False
                                                            MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                            Return False
                                                    End Select
                                                    ' Reached after the "component wrong" message, so a
                                                    ' failed lookup always stops the check.
                                                    Return False
                                                End If
                                                ' The description comes from the lookup and replaces
                                                ' whatever text the row held.
                                                xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)

                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                ' Even a structure that was found must agree with
                                                ' the exposure text. An incongruent pairing stops
                                                ' the check.
                                                If Not CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 1) Then
                                                    MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                    Return False
                                                End If

                                                ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))
                                                ' The transmittance is kept to 3 decimals and the
                                                ' solar absorption factor to 2. Both are read from
                                                ' the structure rather than trusted from the row.
                                                xmlStruttura.UpdateChildContent("Fattore_assorbimento_solare", ReplaceComma(Math.Round(CDbl(dblFattoreAssorbimento), 2)))

                                        End Select

                                    Case "Trasparente"
                                        ' Per-row values are reset before each transparent row.
                                        ' The glazing dimensions are not, so they keep the last
                                        ' values set.
                                        codiceStruttura = ""
                                        strDescrizione = ""
                                        Dim sngSuperficieTotaleVetro As Single
                                        sngSuperficieTotaleVetro = 0
                                        dblTrasmittanzaTermica = 0
                                        RiferimentoRiga = 0 ' resetto sempre questa variabile di controllo
                                        ' The node text is compared with the number 3, so the
                                        ' content is converted to a number for the match. Only
                                        ' origin code 3 rows are realigned.
                                        Select Case xmlStruttura.FindChild("Origine_Dei_Dati|Codice").Content
                                            Case 3
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                ' The lookup is expected to leave the window
                                                ' structure tree in xmlStrutturaSerramento and its
                                                ' text in strDescrizione. Both are used by the rest
                                                ' of this branch.
                                                If Not CaricaDatiStrutturaTR(codiceStruttura, xmlStrutturaSerramento, strDescrizione, strTempFormula) Then
                                                    ' On failure the reference code is read from the
                                                    ' Giacitura of whatever tree xmlStrutturaSerramento
                                                    ' holds. That code only decides between the two
                                                    ' error messages.
                                                    RiferimentoRiga = CInt(LoadNum(XMLValueFromPath(xmlStrutturaSerramento, "Dati_Componente|Giacitura|Codice")))
                                                    strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                    Select Case CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 2)
                                                        Case True
                                                            MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "trasparente")
                                                        Case False
                                                            MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                            Return False
                                                    End Select
                                                    Return False
                                                End If

                                                xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)

                                                ' After a successful lookup the reference code is
                                                ' the window's Dati_Componente|Giacitura|Codice,
                                                ' which is then checked against the exposure text.
                                                RiferimentoRiga = CInt(LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Giacitura|Codice").Content))

                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content

                                                If Not CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 2) Then
                                                    MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                    Return False
                                                End If

                                                ' The window type selects which Output subnode
                                                ' supplies Ag, Af and Ap: 1 reads Serramento, 2
                                                ' reads Serramento_Esterno and 3 reads
                                                ' Serramento_Interno.
                                                intTipoVetro = CInt(xmlStrutturaSerramento.FindChild("Dati_Componente|Tipo_Serramento|Codice").Content)
                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Output")
                                                ' A type outside 1 to 3 assigns nothing, so the
                                                ' three values stay as an earlier row set them, or 0
                                                ' on the first.
                                                Select Case intTipoVetro
                                                    Case 1 ' Inserimento monovetro
                                                        sngAltezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento|Ag").Content)
                                                        sngLarghezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento|Af").Content)
                                                        sngPerimetroOpaco_Unitaria = LoadNum(XmlOrigine.FindChild("Serramento|Ap").Content)
                                                    Case 2 ' Inserimento monovetro esterno + doppivetro (aria-aria)
                                                        sngAltezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Esterno|Ag").Content)
                                                        sngLarghezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Esterno|Af").Content)
                                                        sngPerimetroOpaco_Unitaria = LoadNum(XmlOrigine.FindChild("Serramento_Esterno|Ap").Content)
                                                    Case 3 ' Inserimento monovetro interno + doppio vetro
                                                        sngAltezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Interno|Ag").Content)
                                                        sngLarghezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Interno|Af").Content)
                                                        sngPerimetroOpaco_Unitaria = LoadNum(XmlOrigine.FindChild("Serramento_Interno|Ap").Content)
                                                End Select
                                                ' The unit area is the sum Ag + Af + Ap. For
                                                ' example, Ag 1.2, Af 0.3 and Ap 0.5 give 2.0, which
                                                ' is written to Risultato rounded to 2 decimals.
                                                sngSuperficieTotaleVetro = sngAltezza_Serramenti + sngLarghezza_Serramenti + sngPerimetroOpaco_Unitaria
                                                ' Formula stores the three addends as text joined by
                                                ' "+", for example "1.2+0.3+0.5", after
                                                ' ReplaceSeparatoreDecimale has adjusted the decimal
                                                ' separators.
                                                xmlStruttura.UpdateChildContent("Formula", ReplaceSeparatoreDecimale(sngAltezza_Serramenti & "+" & sngLarghezza_Serramenti & "+" & sngPerimetroOpaco_Unitaria))
                                                xmlStruttura.UpdateChildContent("Risultato", ReplaceComma(Math.Round(CDbl(sngSuperficieTotaleVetro), 2)))

                                                ' The Riscaldamento and Raffrescamento flags become
                                                ' 1 or 0. A column whose flag is off is written as 0
                                                ' rather than left unchanged.
                                                intCriterioRiscaldamento = IIf(xmlStruttura.FindChild("Riscaldamento").Content = "True", 1, 0)
                                                intCriterioRaffrescamento = IIf(xmlStruttura.FindChild("Raffrescamento").Content = "True", 1, 0)

                                                XmlValoreSCT = xmlStruttura.FindChild("Valore")

                                                ' The unit area is multiplied by Numero_Serramenti.
                                                ' For example, 2.0 × 3 windows gives 6.0 under
                                                ' Valore|Riscaldamento with heating on, and 0 under
                                                ' Raffrescamento with cooling off.
                                                sngAreaVetroTotale = sngSuperficieTotaleVetro * LoadNum(xmlStruttura.FindChild("Numero_Serramenti").Content)
                                                XmlValoreSCT.UpdateChildContent("Riscaldamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRiscaldamento), 2)))
                                                XmlValoreSCT.UpdateChildContent("Raffrescamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRaffrescamento), 2)))

                                                ' Aggiorno la trasmittanza termica se è cambiata la super struttura orientata
                                                dblTrasmittanzaTermica = Math.Round(LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Trasmittanza_Termica").Content), 3)
                                                ' The window's own Output transmittance replaces the
                                                ' row's value, rounded to 3 decimals.
                                                xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))

                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Apporti_Solari")

                                                ' Emissivita_Superficie_Esterna must be written
                                                ' before the shutter block is inserted, because that
                                                ' block is placed after this child's tag index.
                                                sngEmissivitaSuperficieEsterna = Math.Round(LoadNum(XmlOrigine.FindChild("Emissivita_Superficie_Esterna").Content), 3)
                                                xmlStruttura.UpdateChildContent("Emissivita_Superficie_Esterna", ReplaceComma(Math.Round(CDbl(sngEmissivitaSuperficieEsterna), 3)))

                                                ' Caricamento schede Chiusure oscuranti e trasmittanza energia solare
                                                XmlOrigine = xmlStruttura.FindChild("Chiusure_Oscuranti")
                                                ' Any existing Chiusure_Oscuranti subtree is removed
                                                ' so that the block is rebuilt from the window data
                                                ' and never duplicated.
                                                If XmlOrigine IsNot Nothing Then
                                                    XmlOrigine.RemoveFromTree()
                                                End If

                                                ' The block is assembled in a separate tree, then
                                                ' tagged and inserted into the row.
                                                XmlChiusureOsc = New Chilkat.Xml()
                                                XmlChiusureOsc.Clear()

                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Resistenza_Termica_Aggiuntiva")
                                                If XmlOrigine IsNot Nothing Then
                                                    ' Stato converts the Tapparelle_Presenti text to
                                                    ' Boolean through IIf and writes "True" or "False".
                                                    XmlChiusureOsc.NewChild("Stato", IIf(XmlOrigine.FindChild("Tapparelle_Presenti").Content, "True", "False"))
                                                Else
                                                    ' A window without Resistenza_Termica_Aggiuntiva
                                                    ' does not stop the check. A level 0 message is
                                                    ' posted and Stato is set to "False".
                                                    cNuovoMessaggio(0, "Attenzione, il componente trasparente " & codiceStruttura & " non è correttamente definito. Controllare i dati della resistenza termica aggiuntiva.")
                                                    XmlChiusureOsc.NewChild("Stato", "False")
                                                End If

                                                ' Here the origin and resistance details are added
                                                ' only when Tapparelle_Presenti reads "True".
                                                ' Tipo_Chiusura and Permeabilita_Chiusura are added
                                                ' only when that origin code is 1.
                                                If XmlOrigine IsNot Nothing AndAlso XmlOrigine.FindChild("Tapparelle_Presenti").Content = "True" Then

                                                    XmlCategoria = XmlChiusureOsc.NewChild("Origine_Dei_Dati", "")
                                                    XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Origine_Dei_Dati|Codice").Content))
                                                    XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Origine_Dei_Dati|Descrizione").Content)
                                                    If LoadNum(XmlOrigine.FindChild("Origine_Dei_Dati|Codice").Content) = 1 Then
                                                        XmlCategoria = XmlChiusureOsc.NewChild("Tipo_Chiusura", "")
                                                        XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Tipo_Chiusura|Codice").Content))
                                                        XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Tipo_Chiusura|Descrizione").Content)

                                                        XmlCategoria = XmlChiusureOsc.NewChild("Permeabilita_Chiusura", "")
                                                        XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Permeabilita_Chiusura|Codice").Content))
                                                        XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Permeabilita_Chiusura|Descrizione").Content)
                                                    End If
                                                    XmlChiusureOsc.NewChild("Resistenza_Termica_Addizionale", ReplaceComma(LoadNum(XmlOrigine.FindChild("Resistenza_Termica_Addizionale").Content)))
                                                End If
                                                XmlChiusureOsc.Tag = "Chiusure_Oscuranti"
                                                ' The block is inserted after the
                                                ' Emissivita_Superficie_Esterna child, which keeps
                                                ' the children in a fixed order in the row.
                                                xmlStruttura.InsertChildTreeAfter(xmlStruttura.TagIndex("Emissivita_Superficie_Esterna"), XmlChiusureOsc)

                                                ' Caricamento Trasmittanza_Energia_Solare
                                                XmlOrigine = xmlStruttura.FindChild("Trasmittanza_Energia_Solare")
                                                ' The solar-transmittance block is likewise removed
                                                ' and rebuilt from the window's Apporti_Solari data.
                                                If XmlOrigine IsNot Nothing Then
                                                    XmlOrigine.RemoveFromTree()
                                                End If
                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Apporti_Solari")

                                                ' The same Chilkat.Xml object is cleared and
                                                ' refilled for the second block.
                                                XmlChiusureOsc.Clear()

                                                XmlCategoria = XmlChiusureOsc.NewChild("Origine_Dei_Dati", "")
                                                XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Origine_Dei_Dati|Codice").Content))
                                                XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Origine_Dei_Dati|Descrizione").Content)

                                                XmlCategoria = XmlChiusureOsc.NewChild("Tipo_Vetro", "")
                                                ' A window with no Tipo_Vetro node still gets a
                                                ' Tipo_Vetro child, with empty Codice and
                                                ' Descrizione.
                                                If XmlOrigine.FindChild("Tipo_Vetro") Is Nothing Then
                                                    XmlCategoria.NewChild("Codice", "")
                                                    XmlCategoria.NewChild("Descrizione", "")
                                                Else
                                                    XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Tipo_Vetro|Codice").Content))
                                                    XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Tipo_Vetro|Descrizione").Content)
                                                End If
                                                sngGglSerramento = LoadNum(XmlOrigine.FindChild("Ggl").Content)
                                                ' Ggl is rounded to 3 decimals.
                                                XmlChiusureOsc.NewChild("Ggl", ReplaceComma(Math.Round(CDbl(sngGglSerramento), 3)))
                                                XmlChiusureOsc.Tag = "Trasmittanza_Energia_Solare"
                                                ' This block goes after Chiusure_Oscuranti, which
                                                ' exists from the insertion above. The two
                                                ' insertions must therefore stay in this order.
                                                xmlStruttura.InsertChildTreeAfter(xmlStruttura.TagIndex("Chiusure_Oscuranti"), XmlChiusureOsc)

                                                ' Caricamento superficie vetro e superficie vetro totale
                                                xmlStruttura.UpdateChildContent("Superficie_Vetro", ReplaceComma(Math.Round(CDbl(sngAltezza_Serramenti), 2)))

                                                ' The totals here use Ag alone, not the Ag + Af + Ap
                                                ' sum. For example, Ag 1.2 × 3 windows gives 3.6
                                                ' with heating on, and 0 in any column whose flag is
                                                ' off.
                                                XmlValoreSCT = xmlStruttura.FindChild("Superficie_Vetro_Totale")
                                                sngAreaVetroTotale = sngAltezza_Serramenti * LoadNum(xmlStruttura.FindChild("Numero_Serramenti").Content)
                                                XmlValoreSCT.UpdateChildContent("Riscaldamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRiscaldamento), 2)))
                                                XmlValoreSCT.UpdateChildContent("Raffrescamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRaffrescamento), 2)))
                                        End Select
                                        ' RIENTRO SU COMPONENTE 'DA PROGETTO"
                                    Case "Ponte termico"        ' Se il componente è un ponte termico allineare i dati
                                        codiceStruttura = ""
                                        strDescrizione = ""
                                        Dim sngSuperficieTotale As Single
                                        sngSuperficieTotale = 0
                                        dblTrasmittanzaTermica = 0
                                        ' The origin code is compared as a number. Code 1 loads
                                        ' the bridge by its structure code, and any other code
                                        ' keeps the row's own data but forces the "Altro"
                                        ' category.
                                        Select Case LoadNum(xmlStruttura.FindChild("Origine_Dati_Struttura|Codice").Content)
                                            Case 1
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                ' A False result from CaricaDatiStrutturaPT leads to
                                                ' the alignment path. A True result reports the code
                                                ' as a wrong thermal bridge and stops.
                                                If Not CaricaDatiStrutturaPT(codiceStruttura, PonteTermico, XmlAbaco) Then
                                                    ' Allineamento Descrizione
                                                    xmlStruttura.UpdateChildContent("Descrizione", PonteTermico.Descrizione)

                                                    XmlOrigine = xmlStruttura.FindChild("Origine_Dati_Trasmittanza")
                                                    If XmlOrigine IsNot Nothing Then
                                                        ' origineDati is stored shifted by one. For example,
                                                        ' origineDati 0 gives Codice 1 and Descrizione "Da
                                                        ' abaco CENED". This is written only if the row
                                                        ' already has Origine_Dati_Trasmittanza.
                                                        XmlOrigine.UpdateChildContent("Codice", PonteTermico.origineDati + 1)
                                                        XmlOrigine.UpdateChildContent("Descrizione", gArrayOrigineDatiPT(PonteTermico.origineDati))
                                                    End If
                                                    ' A category of -1 is stored as 8, "Altro", with
                                                    ' Codice 9.
                                                    If PonteTermico.Categoria = -1 Then PonteTermico.Categoria = 8
                                                    ' Categoria is created if missing, otherwise
                                                    ' updated. For example, Categoria 2 gives Codice 3
                                                    ' and Descrizione "Angoli (C)".
                                                    XmlOrigine = xmlStruttura.FindChild("Categoria")
                                                    If XmlOrigine Is Nothing Then
                                                        XmlOrigine = xmlStruttura.NewChild("Categoria", "")
                                                        XmlOrigine.NewChild("Codice", PonteTermico.Categoria + 1)
                                                        XmlOrigine.NewChild("Descrizione", garrayCategoriaPT(PonteTermico.Categoria))
                                                    Else
                                                        XmlOrigine.UpdateChildContent("Codice", PonteTermico.Categoria + 1)
                                                        XmlOrigine.UpdateChildContent("Descrizione", garrayCategoriaPT(PonteTermico.Categoria))
                                                    End If

                                                    ' origineDati 0 means the bridge comes from the
                                                    ' table in XmlAbaco. The row's Abaco child is
                                                    ' rebuilt and the transmittance is read back from
                                                    ' it.
                                                    If PonteTermico.origineDati = 0 Then
                                                        ' Caricamento XML Abaco
                                                        XmlOrigine = xmlStruttura.FindChild("Abaco")
                                                        If XmlOrigine Is Nothing Then
                                                            ' A new Abaco child is placed using
                                                            ' XMLEnumerateChild of the Valore child plus one. An
                                                            ' existing Abaco child is emptied and then refilled.
                                                            XmlOrigine = xmlStruttura.NewChildBefore(XMLEnumerateChild(xmlStruttura.FindChild("Valore")) + 1, "Abaco", "")
                                                        Else
                                                            XmlOrigine.RemoveAllChildren()
                                                        End If
                                                        ' AllineaXMLPTCened must run before the next line,
                                                        ' because the transmittance is read from the Valore
                                                        ' child that it leaves in Abaco.
                                                        AllineaXMLPTCened(XmlOrigine, XmlAbaco)

                                                        ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                        dblTrasmittanzaTermica = LoadNum(XmlOrigine.FindChild("Valore").Content)
                                                        ' A shared bridge gets half the value. For example,
                                                        ' 0.25 becomes 0.125 when Ponte_Termico_Condiviso is
                                                        ' "True", rounded to 3 decimals.
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica / 2), 3)))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))
                                                        End If
                                                    Else
                                                        ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            ' For a manually entered bridge, the value comes
                                                            ' from PonteTermico.trasmittanza and follows the
                                                            ' same halving rule.
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza / 2), 3)))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza), 3)))
                                                        End If
                                                    End If
                                                Else
                                                    ' Only the True result of CaricaDatiStrutturaPT
                                                    ' reaches this message.
                                                    MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "ponte termico")
                                                    Return False
                                                End If
                                            Case Else
                                                ' When Origine_Dati_Trasmittanza has code 1, the row
                                                ' is reconverted by AllineaPTCened. A failure is
                                                ' reported as incongruent with an empty structure
                                                ' code, since codiceStruttura was cleared above.
                                                Select Case LoadNum(XMLValueFromPath(xmlStruttura, "Origine_Dati_Trasmittanza|Codice"))
                                                    Case 1
                                                        ' RICONVERTE CAMPI IN FORMATO PT CENED
                                                        If Not AllineaPTCened(xmlStruttura, "") Then
                                                            MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                            Return False
                                                        End If
                                                End Select
                                                ' Bridges that do not come from a structure code
                                                ' always end up in category "Altro", Codice 9,
                                                ' whatever category they had before.
                                                XmlOrigine = xmlStruttura.FindChild("Categoria")
                                                If XmlOrigine Is Nothing Then
                                                    XmlOrigine = xmlStruttura.NewChild("Categoria", "")
                                                    XmlOrigine.NewChild("Codice", 9)
                                                    XmlOrigine.NewChild("Descrizione", garrayCategoriaPT(8))
                                                Else
                                                    XmlOrigine.UpdateChildContent("Codice", 9)
                                                    XmlOrigine.UpdateChildContent("Descrizione", garrayCategoriaPT(8))
                                                End If

                                        End Select
                                End Select
                            Next
                        End If

                        ' VERIFICA COMPONENTI TRASPARENTI (Serre solari)
                        xmlListaComponenti = xmlRiga.FindChild("Elementi|Serra_Solare")
                        If xmlListaComponenti IsNot Nothing Then

                            ' Rows facing a solar greenhouse get the same opaque and transparent
                            ' realignment as the external rows, plus the greenhouse reference
                            ' check that follows each row.
                            For contatoreRiga = 0 To xmlListaComponenti.NumChildren - 1
                                xmlStruttura = xmlListaComponenti.GetChild(contatoreRiga)
                                Select Case XMLValueFromPath(xmlStruttura, "Tipo_Di_Componente|Descrizione")

                                    Case "Opaco"                     ' Se il componente è un opaco verificare soltanto che abbia un codice corretto e che il riferimento non sia cambiato
                                        RiferimentoRiga = 0 ' resetto sempre questa variabile di controllo
                                        ' In this list an opaque row is selected by origin code 3,
                                        ' not by the "Da progetto" description used for external
                                        ' rows.
                                        Select Case xmlStruttura.FindChild("Origine_Dei_Dati|Codice").Content
                                            Case 3
                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                ' Se la struttura non è corretta, cerca se una struttura simile presente nel database, con esposizione diversa.
                                                ' In questo modo, se trova il codice corretto dell'opaco, permette di dare l'errore giusto:
                                                ' 1) errore congruenza
                                                ' 2) errore componente non valido
                                                If Not CaricaDatiStrutturaOP(codiceStruttura, dblTrasmittanzaTermica, dblFattoreAssorbimento, strDescrizione, RiferimentoRiga, strTempFormula) Then
                                                    ' The exposure code goes through LoadNum and is
                                                    ' stored back as text before the congruence test,
                                                    ' which only chooses the error message.
                                                    strTempFormula = LoadNum(xmlStruttura.FindChild("Esposizione|Codice").Content)
                                                    Select Case CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 1)
                                                        Case True
                                                            MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "opaco")
                                                        Case False
                                                            MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                            Return False
                                                    End Select
                                                    Return False
                                                End If
                                                xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)

                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                If Not CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 1) Then
                                                    MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                    Return False
                                                End If

                                                ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))
                                                xmlStruttura.UpdateChildContent("Fattore_assorbimento_solare", ReplaceComma(Math.Round(CDbl(dblFattoreAssorbimento), 2)))

                                        End Select

                                    Case "Trasparente"
                                        codiceStruttura = ""
                                        strDescrizione = ""
                                        Dim sngSuperficieTotaleVetro As Single
                                        sngSuperficieTotaleVetro = 0
                                        dblTrasmittanzaTermica = 0
                                        RiferimentoRiga = 0 ' resetto sempre questa variabile di controllo
                                        ' The origin code passes through LoadNum before being
                                        ' compared with 3.
                                        Select Case LoadNum(xmlStruttura.FindChild("Origine_Dei_Dati|Codice").Content)
                                            Case 3
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                If Not CaricaDatiStrutturaTR(codiceStruttura, xmlStrutturaSerramento, strDescrizione, strTempFormula) Then
                                                    RiferimentoRiga = CInt(LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Giacitura|Codice").Content))
                                                    strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                                    Select Case CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 2)
                                                        Case True
                                                            MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "trasparente")
                                                        Case False
                                                            MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                            Return False
                                                    End Select
                                                    Return False
                                                End If

                                                xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)

                                                RiferimentoRiga = CInt(LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Giacitura|Codice").Content))

                                                strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content

                                                If Not CongruenzaEspoGiacitura(strTempFormula, RiferimentoRiga, 2) Then
                                                    MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                    Return False
                                                End If
                                                ' The glazing dimensions follow the same type rule
                                                ' as the external rows: codes 1 to 3 choose the
                                                ' Output subnode, and any other code keeps the
                                                ' earlier values.
                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Output")
                                                intTipoVetro = CInt(LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Tipo_Serramento|Codice").Content))

                                                Select Case intTipoVetro
                                                    Case 1 ' Inserimento monovetro
                                                        sngAltezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento|Ag").Content)
                                                        sngLarghezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento|Af").Content)
                                                        sngPerimetroOpaco_Unitaria = LoadNum(XmlOrigine.FindChild("Serramento|Ap").Content)
                                                    Case 2 ' Inserimento monovetro esterno + doppivetro (aria-aria)
                                                        sngAltezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Esterno|Ag").Content)
                                                        sngLarghezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Esterno|Af").Content)
                                                        sngPerimetroOpaco_Unitaria = LoadNum(XmlOrigine.FindChild("Serramento_Esterno|Ap").Content)
                                                    Case 3 ' Inserimento monovetro interno + doppio vetro
                                                        sngAltezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Interno|Ag").Content)
                                                        sngLarghezza_Serramenti = LoadNum(XmlOrigine.FindChild("Serramento_Interno|Af").Content)
                                                        sngPerimetroOpaco_Unitaria = LoadNum(XmlOrigine.FindChild("Serramento_Interno|Ap").Content)
                                                End Select
                                                sngSuperficieTotaleVetro = sngAltezza_Serramenti + sngLarghezza_Serramenti + sngPerimetroOpaco_Unitaria
                                                xmlStruttura.UpdateChildContent("Formula", ReplaceSeparatoreDecimale(sngAltezza_Serramenti & "+" & sngLarghezza_Serramenti & "+" & sngPerimetroOpaco_Unitaria))
                                                xmlStruttura.UpdateChildContent("Risultato", ReplaceComma(Math.Round(CDbl(sngSuperficieTotaleVetro), 2)))

                                                intCriterioRiscaldamento = IIf(xmlStruttura.FindChild("Riscaldamento").Content = "True", 1, 0)
                                                intCriterioRaffrescamento = IIf(xmlStruttura.FindChild("Raffrescamento").Content = "True", 1, 0)

                                                XmlValoreSCT = xmlStruttura.FindChild("Valore")

                                                sngAreaVetroTotale = sngSuperficieTotaleVetro * LoadNum(xmlStruttura.FindChild("Numero_Serramenti").Content)
                                                XmlValoreSCT.UpdateChildContent("Riscaldamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRiscaldamento), 2)))
                                                XmlValoreSCT.UpdateChildContent("Raffrescamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRaffrescamento), 2)))

                                                ' Aggiorno la trasmittanza termica se è cambiata la super struttura orientata
                                                dblTrasmittanzaTermica = Math.Round(LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Trasmittanza_Termica").Content), 3)
                                                xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))

                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Apporti_Solari")

                                                sngEmissivitaSuperficieEsterna = Math.Round(LoadNum(XmlOrigine.FindChild("Emissivita_Superficie_Esterna").Content), 3)
                                                xmlStruttura.UpdateChildContent("Emissivita_Superficie_Esterna", ReplaceComma(Math.Round(CDbl(sngEmissivitaSuperficieEsterna), 3)))

                                                ' Caricamento schede Chiusure oscuranti e trasmittanza energia solare
                                                XmlOrigine = xmlStruttura.FindChild("Chiusure_Oscuranti")
                                                If XmlOrigine IsNot Nothing Then
                                                    XmlOrigine.RemoveFromTree()
                                                End If

                                                XmlChiusureOsc = New Chilkat.Xml()
                                                XmlChiusureOsc.Clear()

                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Resistenza_Termica_Aggiuntiva")
                                                If XmlOrigine IsNot Nothing Then
                                                    ' Unlike the external list, this list adds the
                                                    ' origin, closure type, permeability and resistance
                                                    ' details whenever Resistenza_Termica_Aggiuntiva
                                                    ' exists, whatever Tapparelle_Presenti says.
                                                    XmlChiusureOsc.NewChild("Stato", IIf(XmlOrigine.FindChild("Tapparelle_Presenti").Content, "True", "False"))
                                                Else
                                                    cNuovoMessaggio(0, "Attenzione, il componente trasparente " & codiceStruttura & " non è correttamente definito. Controllare i dati della resistenza termica aggiuntiva.")
                                                    XmlChiusureOsc.NewChild("Stato", "False")
                                                End If

                                                If XmlOrigine IsNot Nothing Then
                                                    XmlCategoria = XmlChiusureOsc.NewChild("Origine_Dei_Dati", "")
                                                    XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Origine_Dei_Dati|Codice").Content))
                                                    XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Origine_Dei_Dati|Descrizione").Content)

                                                    XmlCategoria = XmlChiusureOsc.NewChild("Tipo_Chiusura", "")
                                                    XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Tipo_Chiusura|Codice").Content))
                                                    XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Tipo_Chiusura|Descrizione").Content)

                                                    XmlCategoria = XmlChiusureOsc.NewChild("Permeabilita_Chiusura", "")
                                                    XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Permeabilita_Chiusura|Codice").Content))
                                                    XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Permeabilita_Chiusura|Descrizione").Content)

                                                    XmlChiusureOsc.NewChild("Resistenza_Termica_Addizionale", ReplaceComma(LoadNum(XmlOrigine.FindChild("Resistenza_Termica_Addizionale").Content)))
                                                End If
                                                XmlChiusureOsc.Tag = "Chiusure_Oscuranti"

                                                xmlStruttura.InsertChildTreeAfter(xmlStruttura.TagIndex("Emissivita_Superficie_Esterna"), XmlChiusureOsc)

                                                ' Caricamento Trasmittanza_Energia_Solare
                                                XmlOrigine = xmlStruttura.FindChild("Trasmittanza_Energia_Solare")
                                                If XmlOrigine IsNot Nothing Then
                                                    XmlOrigine.RemoveFromTree()
                                                End If
                                                XmlOrigine = xmlStrutturaSerramento.FindChild("Dati_Componente|Apporti_Solari")

                                                XmlChiusureOsc.Clear()

                                                XmlCategoria = XmlChiusureOsc.NewChild("Origine_Dei_Dati", "")
                                                XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Origine_Dei_Dati|Codice").Content))
                                                XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Origine_Dei_Dati|Descrizione").Content)

                                                XmlCategoria = XmlChiusureOsc.NewChild("Tipo_Vetro", "")
                                                ' Here Tipo_Vetro is read directly, with no empty
                                                ' fallback when the node is absent.
                                                XmlCategoria.NewChild("Codice", LoadNum(XmlOrigine.FindChild("Tipo_Vetro|Codice").Content))
                                                XmlCategoria.NewChild("Descrizione", XmlOrigine.FindChild("Tipo_Vetro|Descrizione").Content)
                                                sngGglSerramento = LoadNum(XmlOrigine.FindChild("Ggl").Content)
                                                ' Ggl is read again from the node and rounded to 3
                                                ' decimals. sngGglSerramento holds the same value
                                                ' unrounded.
                                                XmlChiusureOsc.NewChild("Ggl", ReplaceComma(Math.Round(LoadNum(XmlOrigine.FindChild("Ggl").Content), 3)))
                                                XmlChiusureOsc.Tag = "Trasmittanza_Energia_Solare"
                                                xmlStruttura.InsertChildTreeAfter(xmlStruttura.TagIndex("Chiusure_Oscuranti"), XmlChiusureOsc)

                                                ' Caricamento superficie vetro e superficie vetro totale
                                                xmlStruttura.UpdateChildContent("Superficie_Vetro", ReplaceComma(Math.Round(CDbl(sngAltezza_Serramenti), 2)))

                                                XmlValoreSCT = xmlStruttura.FindChild("Superficie_Vetro_Totale")
                                                sngAreaVetroTotale = sngAltezza_Serramenti * LoadNum(xmlStruttura.FindChild("Numero_Serramenti").Content)
                                                XmlValoreSCT.UpdateChildContent("Riscaldamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRiscaldamento), 2)))
                                                XmlValoreSCT.UpdateChildContent("Raffrescamento", ReplaceComma(Math.Round(CDbl(sngAreaVetroTotale * intCriterioRaffrescamento), 2)))
                                        End Select
                                        ' RIENTRO SU COMPONENTE 'DA PROGETTO"

                                    Case "Ponte termico"        ' Se il componente è un ponte termico allineare i dati
                                        codiceStruttura = ""
                                        strDescrizione = ""
                                        Dim sngSuperficieTotale As Single
                                        sngSuperficieTotale = 0
                                        dblTrasmittanzaTermica = 0

                                        ' For greenhouse-facing bridges, only the transmittance is
                                        ' realigned. Description, origin, category and Abaco are
                                        ' left as they are on this path.
                                        Select Case xmlStruttura.FindChild("Origine_Dati_Struttura|Codice").Content
                                            Case 1
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                If Not CaricaDatiStrutturaPT(codiceStruttura, PonteTermico, XmlAbaco) Then
                                                    ' For table bridges the value is read from
                                                    ' XmlAbaco's Dati_Componente|Trasmittanza_Termica,
                                                    ' and it is halved when the bridge is shared.
                                                    If PonteTermico.origineDati = 0 Then
                                                        ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                        dblTrasmittanzaTermica = LoadNum(XmlAbaco.FindChild("Dati_Componente|Trasmittanza_Termica").Content)
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica / 2), 3)))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))
                                                        End If
                                                    Else
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza / 2), 3)))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza), 3)))
                                                        End If
                                                    End If
                                                Else
                                                    MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "ponte termico")
                                                    Return False
                                                End If
                                            Case Else
                                                Select Case LoadNum(xmlStruttura.FindChild("Origine_Dati_Trasmittanza|Codice").Content)
                                                    Case 1
                                                End Select
                                                ' As in the external list, a bridge without
                                                ' structure code 1 is set to category "Altro",
                                                ' Codice 9.
                                                XmlOrigine = xmlStruttura.FindChild("Categoria")
                                                If XmlOrigine Is Nothing Then
                                                    XmlOrigine = xmlStruttura.NewChild("Categoria", "")
                                                    XmlOrigine.NewChild("Codice", 9)
                                                    XmlOrigine.NewChild("Descrizione", garrayCategoriaPT(8))
                                                Else
                                                    XmlOrigine.UpdateChildContent("Codice", 9)
                                                    XmlOrigine.UpdateChildContent("Descrizione", garrayCategoriaPT(8))
                                                End If
                                        End Select
                                End Select

                                ' This runs for every row. It applies to a Livello 0 row whose
                                ' neighbouring space is "Serra solare". A True result from
                                ' CercaSerreSolari rejects the row, and the message says the named
                                ' zone does not exist or is not a sunspace.
                                If xmlStruttura IsNot Nothing AndAlso LoadNum(xmlStruttura.FindChild("Livello").Content) = 0 AndAlso XMLValueFromPath(xmlStruttura, "Ambiente_confinante|Descrizione") = "Serra solare" Then
                                    ' The sunspace zone is looked up by its description. A True
                                    ' result from CercaSerreSolari stops the check with the
                                    ' message below.
                                    If CercaSerreSolari(xmlStruttura.FindChild("Serra_Solare|Descrizione").Content) = True Then
                                        cNuovoMessaggio(0, "La zona '" & xmlStruttura.FindChild("Serra_Solare|Descrizione").Content & "' indicata come serra solare nella riga " & contatoreRiga + 1 & " della scheda Trasmissione, nell'ambiente " & strAmbiente & " della zona " & strNomeZona & " non esiste o non è una serra solare! Verificare i dati.")
                                        Return False
                                    End If
                                    ' When the zone passes, its current guid replaces the stored
                                    ' one if they differ. This keeps the reference valid after the
                                    ' greenhouse zone changes identity but keeps its name.
                                    strGuidSerra = GuidDaSerraSolare(xmlStruttura.FindChild("Serra_Solare|Descrizione").Content)
                                    If xmlStruttura.FindChild("Serra_Solare|guid").Content <> strGuidSerra Then
                                        xmlStruttura.FindChild("Serra_Solare").UpdateChildContent("guid", strGuidSerra)
                                    End If
                                End If
                            Next
                        End If

                        ' Verifico componenti pavimento verso terra
                        xmlListaComponenti = xmlRiga.FindChild("Elementi|Terreno")
                        ' Ground-floor rows: pavements are realigned from CaricaDatiStrutturaPAV,
                        ' and thermal bridges are handled as in the other lists.
                        If xmlListaComponenti IsNot Nothing Then

                            For contatoreRiga = 0 To xmlListaComponenti.NumChildren - 1
                                xmlStruttura = xmlListaComponenti.GetChild(contatoreRiga)
                                codiceStruttura = ""
                                strDescrizione = ""
                                Dim sngSuperficie As Single
                                Dim sngPerimetro As Single
                                sngSuperficie = 0
                                dblTrasmittanzaTermica = 0
                                ' Only "Pavimento" and "Ponte termico" rows are handled here. Rows
                                ' of any other type are left untouched.
                                Select Case XMLValueFromPath(xmlStruttura, "Tipo_Di_Componente|Descrizione")
                                    Case "Pavimento"
                                        Select Case xmlStruttura.FindChild("Origine_Dei_Dati|Codice").Content
                                            Case 3

                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                ' The lookup is expected to give transmittance,
                                                ' surface, perimeter and description. A failure
                                                ' reports the code as a wrong pavement.
                                                If Not CaricaDatiStrutturaPAV(codiceStruttura, dblTrasmittanzaTermica, sngSuperficie, sngPerimetro, strDescrizione) Then
                                                    MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "pavimento")
                                                    Return False
                                                End If

                                                ' Aggiorno la descrizione
                                                xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)
                                                ' With Area_Locked "True", the structure's surface
                                                ' overwrites Formula and Risultato (rounded to 3
                                                ' decimals) whenever it differs from the row's
                                                ' Risultato.
                                                If xmlStruttura.FindChild("Area_Locked").Content = "True" Then
                                                    If LoadNum(xmlStruttura.FindChild("Risultato").Content) <> sngSuperficie Then
                                                        xmlStruttura.UpdateChildContent("Formula", ReplaceSeparatoreDecimale(Math.Round(CDbl(sngSuperficie), 3)))
                                                        xmlStruttura.UpdateChildContent("Risultato", ReplaceComma(Math.Round(CDbl(sngSuperficie), 3)))
                                                    End If
                                                Else
                                                    ' Correggo il valore del perimetro disperdente
                                                    If LoadNum(xmlStruttura.FindChild("Risultato").Content) <> sngSuperficie Then
                                                        ' Without the lock, the perimeter is scaled to the
                                                        ' row's own area. For example, surface 50, perimeter
                                                        ' 30 and Risultato 25 give 30 / 50 × 25 = 15. A
                                                        ' structure surface of 0 makes this Single division
                                                        ' infinite rather than raising an error.
                                                        sngPerimetro = sngPerimetro / sngSuperficie * LoadNum(xmlStruttura.FindChild("Risultato").Content)
                                                    End If
                                                End If
                                                xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))
                                                ' Hg receives the perimeter: the scaled value when
                                                ' the area is unlocked and differs, otherwise the
                                                ' value from the structure.
                                                xmlStruttura.UpdateChildContent("Hg", ReplaceComma(Math.Round(CDbl(sngPerimetro), 3)))
                                            Case 4

                                                ' Origin code 4 only records the row's Descrizione
                                                ' in codiceStruttura. Nothing in the row is
                                                ' rewritten.
                                                codiceStruttura = xmlStruttura.GetChildContent("Descrizione")
                                        End Select

                                    Case "Ponte termico"        ' Se il componente è un ponte termico allineare i dati
                                        codiceStruttura = ""
                                        strDescrizione = ""
                                        Dim sngSuperficieTotale As Single
                                        sngSuperficieTotale = 0
                                        dblTrasmittanzaTermica = 0

                                        Select Case xmlStruttura.FindChild("Origine_Dati_Struttura|Codice").Content
                                            Case 1
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                If Not CaricaDatiStrutturaPT(codiceStruttura, PonteTermico, XmlAbaco) Then
                                                    ' Both branches use PonteTermico.trasmittanza with
                                                    ' halving for shared bridges. Only the origineDati 0
                                                    ' branch rounds it to 3 decimals.
                                                    If PonteTermico.origineDati = 0 Then
                                                        ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza / 2), 3)))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza), 3)))
                                                        End If
                                                    Else
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(PonteTermico.trasmittanza / 2))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(PonteTermico.trasmittanza))
                                                        End If
                                                    End If
                                                Else
                                                    MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "ponte termico")
                                                    Return False
                                                End If
                                            Case Else
                                                Select Case LoadNum(XMLValueFromPath(XmlAbaco, "Origine_Dati_Trasmittanza|Codice"))
                                                    Case 1
                                                End Select
                                                XmlOrigine = xmlStruttura.FindChild("Categoria")
                                                If XmlOrigine Is Nothing Then
                                                    XmlOrigine = xmlStruttura.NewChild("Categoria", "")
                                                    XmlOrigine.NewChild("Codice", 9)
                                                    XmlOrigine.NewChild("Descrizione", garrayCategoriaPT(8))
                                                Else
                                                    XmlOrigine.UpdateChildContent("Codice", 9)
                                                    XmlOrigine.UpdateChildContent("Descrizione", garrayCategoriaPT(8))
                                                End If
                                        End Select
                                End Select
                            Next
                        End If

                        ' VERIFICA COMPONENTI AMBIENTI NON CLIMATIZZATI
                        xmlListaComponenti = xmlRiga.FindChild("Elementi|Non_Climatizzato")
                        If xmlListaComponenti IsNot Nothing Then
                            ' Rows bordering unheated spaces: bridges are realigned, other
                            ' components go through CaricaDatiStrutturaNR, and after every row the
                            ' Btrx zone reference is checked.
                            For contatoreRiga = 0 To xmlListaComponenti.NumChildren - 1
                                xmlStruttura = xmlListaComponenti.GetChild(contatoreRiga)
                                codiceStruttura = ""
                                strDescrizione = ""
                                Dim sngSuperficieTotale As Single
                                sngSuperficieTotale = 0
                                dblTrasmittanzaTermica = 0
                                RiferimentoRiga = 0
                                Select Case XMLValueFromPath(xmlStruttura, "Tipo_Di_Componente|Descrizione")
                                    Case "Ponte termico"        ' Se il componente è un ponte termico allineare i dati
                                        codiceStruttura = ""
                                        strDescrizione = ""
                                        sngSuperficieTotale = 0
                                        dblTrasmittanzaTermica = 0
                                        ' The bridge handling matches the ground-floor list: table
                                        ' bridges are rounded to 3 decimals, others are written
                                        ' unrounded, and shared bridges are halved.
                                        Select Case LoadNum(xmlStruttura.FindChild("Origine_Dati_Struttura|Codice").Content)
                                            Case 1
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                If Not CaricaDatiStrutturaPT(codiceStruttura, PonteTermico, XmlAbaco) Then
                                                    If PonteTermico.origineDati = 0 Then
                                                        ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza / 2), 3)))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(PonteTermico.trasmittanza), 3)))
                                                        End If
                                                    Else
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(PonteTermico.trasmittanza / 2))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(PonteTermico.trasmittanza))
                                                        End If
                                                    End If
                                                Else
                                                    MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "ponte termico")
                                                    Return False
                                                End If
                                            Case Else
                                                Select Case LoadNum(XMLValueFromPath(xmlStruttura, "Origine_Dati_Trasmittanza|Codice"))
                                                    Case 1
                                                End Select
                                                XmlOrigine = xmlStruttura.FindChild("Categoria")
                                                If XmlOrigine Is Nothing Then
                                                    XmlOrigine = xmlStruttura.NewChild("Categoria", "")
                                                    XmlOrigine.NewChild("Codice", 9)
                                                    XmlOrigine.NewChild("Descrizione", garrayCategoriaPT(8))
                                                Else
                                                    XmlOrigine.UpdateChildContent("Codice", 9)
                                                    XmlOrigine.UpdateChildContent("Descrizione", garrayCategoriaPT(8))
                                                End If
                                        End Select

                                    Case Else   ' Componente Opaco, trasparente, serra, terreno
                                        ' Non-bridge rows with origin code 1 are realigned from
                                        ' their structure code. A row with an empty code is
                                        ' skipped by the test below.
                                        Select Case LoadNum(XMLValueFromPath(xmlStruttura, "Origine_Dei_Dati|Codice"))
                                            Case 1
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                strTipoComponente = xmlStruttura.FindChild("Tipo_Di_Componente|Descrizione").Content
                                                strTipoComponenteRif = xmlStruttura.FindChild("Tipo_Di_Componente|Descrizione").Content
                                                If codiceStruttura <> "" Then
                                                    ' strTipoComponenteRif is read from the same node as
                                                    ' strTipoComponente and passed with the structure
                                                    ' code. A failed lookup posts the "does not exist or
                                                    ' is not valid" message.
                                                    If Not CaricaDatiStrutturaNR(codiceStruttura, dblTrasmittanzaTermica, sngSuperficieTotale, strDescrizione, strOrientamento, strTipoComponenteRif) Then
                                                        cNuovoMessaggio(0, "Il componente " & codiceStruttura & ", presente nella riga " & contatoreRiga + 1 & " della scheda Trasmissione della zona " & strNomeZona & " e dell'ambiente " & strAmbiente & ", non esiste o non è valido!")
                                                        Return False
                                                    End If
                                                    ' getCodiceGiacitura gives the reference code that
                                                    ' is used both for the orientation label and for the
                                                    ' congruence test with mode 3.
                                                    RiferimentoRiga = getCodiceGiacitura(codiceStruttura, strTipoComponenteRif)

                                                    ' Dati giacitura solo per componenti non disperdenti verso l'esterno
                                                    If LoadNum(xmlStruttura.FindChild("Livello").Content) = 0 Then
                                                        ' For Livello 0 rows a code above 2 is shifted down
                                                        ' by 3. For example, 4 becomes 1, "Verticale", and 6
                                                        ' becomes 3, "Orizzontale (pavimento)". A code of 2
                                                        ' or less keeps the previous intCodiceGiacitura.
                                                        If RiferimentoRiga > 2 Then intCodiceGiacitura = RiferimentoRiga - 3
                                                        Select Case intCodiceGiacitura
                                                            Case 1
                                                                strGiacitura = "Verticale"
                                                            Case 2
                                                                strGiacitura = "Orizzontale (copertura)"
                                                            Case 3
                                                                strGiacitura = "Orizzontale (pavimento)"
                                                        End Select
                                                    End If

                                                    ' An incongruent code is tolerated only when the
                                                    ' structure's orientation is "Ponte termico".
                                                    ' Otherwise the row stops the check.
                                                    If Not CongruenzaEspoGiacitura(0, RiferimentoRiga, 3) Then
                                                        If strOrientamento <> "Ponte termico" Then
                                                            MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                            Return False
                                                        End If
                                                    Else
                                                        ' A congruent window structure copies its total
                                                        ' surface, rounded to 2 decimals, into Formula,
                                                        ' Risultato and Valore. A congruent pavement
                                                        ' structure is rejected, because pavements are not
                                                        ' allowed in this list.
                                                        If IsStrutturaSerramento(codiceStruttura) Then
                                                            xmlStruttura.UpdateChildContent("Formula", ReplaceSeparatoreDecimale(Math.Round(CDbl(sngSuperficieTotale), 2)))
                                                            xmlStruttura.UpdateChildContent("Risultato", ReplaceComma(Math.Round(CDbl(sngSuperficieTotale), 2)))
                                                            xmlStruttura.UpdateChildContent("Valore", ReplaceComma(Math.Round(CDbl(sngSuperficieTotale), 2)))
                                                        Else
                                                            If IsStrutturaPavimento(codiceStruttura) Then
                                                                cNuovoMessaggio(0, "Il componente " & codiceStruttura & ", presente nella riga " & contatoreRiga + 1 & " della scheda Trasmissione della zona " & strNomeZona & ", non può essere un pavimento!")
                                                                Return False
                                                            End If
                                                        End If
                                                    End If
                                                    ' When the structure's orientation differs from the
                                                    ' row's component type, Tipo_Di_Componente is
                                                    ' rewritten with the code and acronym that
                                                    ' ConvertiStr_TipoComponente derives from it.
                                                    If strTipoComponente <> strOrientamento Then
                                                        ConvertiStr_TipoComponente(strOrientamento, varCodicePT, strAcronimoPT)
                                                        XmlOrigine = xmlStruttura.GetChildWithTag("Tipo_Di_Componente")
                                                        XmlOrigine.UpdateChildContent("Codice", varCodicePT)
                                                        XmlOrigine.UpdateChildContent("Descrizione", strOrientamento)
                                                        XmlOrigine.UpdateChildContent("Acronimo", strAcronimoPT)
                                                    End If
                                                    xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)
                                                    xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3))) 'forzo la decimalizzazione x/.xxx

                                                End If

                                            Case Else
                                                ' Rows with any other data origin keep their own
                                                ' values. A Livello 1 row receives the orientation
                                                ' carried from an earlier row, and any other level
                                                ' reloads the carried values from its own Giacitura.
                                                If LoadNum(xmlStruttura.FindChild("Livello").Content) = 1 Then
                                                    XmlOrigine = xmlStruttura.FindChild("Giacitura")
                                                    If XmlOrigine IsNot Nothing Then
                                                        XmlOrigine.UpdateChildContent("Codice", intCodiceGiacitura)
                                                        XmlOrigine.UpdateChildContent("Descrizione", strGiacitura)
                                                    End If
                                                Else
                                                    ' These values stay set for the next rows, so the
                                                    ' order of rows in the list decides what a later
                                                    ' Livello 1 row inherits.
                                                    intCodiceGiacitura = CInt(LoadNum(XMLValueFromPath(xmlStruttura, "Giacitura|Codice")))
                                                    strGiacitura = XMLValueFromPath(xmlStruttura, "Giacitura|Descrizione")
                                                End If
                                        End Select
                                End Select


                                ' Verifica fattore di correzione Btrx
                                strTempFormula = 0
                                codiceStruttura = ""
                                strDescrizione = ""
                                sngSuperficieTotale = 0
                                dblTrasmittanzaTermica = 0

                                ' strTempFormula is reused as a numeric holder for the Btrx origin
                                ' code. It stays "0" when the row has no
                                ' Fattore_Di_Correzione_Btrx node.
                                If xmlStruttura.FindChild("Fattore_Di_Correzione_Btrx") IsNot Nothing Then
                                    strTempFormula = LoadNum(xmlStruttura.FindChild("Fattore_Di_Correzione_Btrx|Origine_Dei_Dati|Codice").Content)
                                End If

                                ' Only origin code 4 names an unheated zone. A True result from
                                ' CercaZoneNC for that name stops the check.
                                If strTempFormula = 4 Then
                                    If CercaZoneNC(xmlStruttura.FindChild("Fattore_Di_Correzione_Btrx|Zona_Non_Climatizzata").Content) = True Then
                                        cNuovoMessaggio(0, "La zona '" & xmlStruttura.FindChild("Fattore_Di_Correzione_Btrx|Zona_Non_Climatizzata").Content & "' indicata come non climatizzata nella riga " & contatoreRiga + 1 & " della scheda Trasmissione, nell'ambiente " & strAmbiente & " della zona " & strNomeZona & " non esiste o è climatizzata oppure è una serra solare! Verificare i dati.")
                                        Return False
                                    End If
                                End If

                            Next
                        End If

                        ' Rows bordering conditioned spaces: bridges are realigned, and other
                        ' components go through CaricaDatiStrutturaEA with the congruence test in
                        ' mode 5.
                        xmlListaComponenti = xmlRiga.FindChild("Elementi|Climatizzato")
                        If xmlListaComponenti IsNot Nothing Then
                            For contatoreRiga = 0 To xmlListaComponenti.NumChildren - 1
                                xmlStruttura = xmlListaComponenti.GetChild(contatoreRiga)

                                codiceStruttura = ""
                                strDescrizione = ""
                                Dim sngSuperficieTotale As Single
                                sngSuperficieTotale = 0
                                dblTrasmittanzaTermica = 0
                                RiferimentoRiga = 0

                                Select Case XMLValueFromPath(xmlStruttura, "Tipo_Di_Componente|Descrizione")
                                    Case "Ponte termico"
                                        codiceStruttura = ""
                                        strDescrizione = ""
                                        sngSuperficieTotale = 0
                                        dblTrasmittanzaTermica = 0
                                        codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                        strTempFormula = xmlStruttura.FindChild("Esposizione|Descrizione").Content
                                        ' A bridge with exposure "Divisorio interno" is rejected
                                        ' before any lookup is made.
                                        If xmlStruttura.FindChild("Esposizione|Descrizione").Content = "Divisorio interno" Then
                                            cNuovoMessaggio(0, "Il componente " & codiceStruttura & " definito nella zona " & strNomeZona & " per l'ambiente " & strAmbiente & " è un ponte termico per cui non può essere definito con esposizione " & strTempFormula & "!")
                                            Return False
                                        End If
                                        Select Case xmlStruttura.FindChild("Origine_Dati_Struttura|Codice").Content
                                            Case 1
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                If Not CaricaDatiStrutturaPT(codiceStruttura, PonteTermico, XmlAbaco) Then
                                                    If PonteTermico.origineDati = 0 Then
                                                        ' Caricamento XML Abaco
                                                        XmlOrigine = xmlStruttura.FindChild("Abaco")
                                                        If XmlOrigine Is Nothing Then
                                                            ' The Abaco child is created or emptied, then given
                                                            ' just a Valore child with the table transmittance.
                                                            ' AllineaXMLPTCened is not called in this list.
                                                            XmlOrigine = xmlStruttura.NewChildBefore(XMLEnumerateChild(xmlStruttura.FindChild("Valore")) + 1, "Abaco", "")
                                                        Else
                                                            XmlOrigine.RemoveAllChildren()
                                                        End If

                                                        ' Aggiorno la trasmittanza termica con quella specifica della struttura orientata
                                                        dblTrasmittanzaTermica = LoadNum(XmlAbaco.FindChild("Dati_Componente|Trasmittanza_Termica").Content)

                                                        ' Valore keeps the unrounded transmittance, while
                                                        ' Trasmittanza_Termica below is rounded and halved
                                                        ' for shared bridges.
                                                        XmlOrigine.NewChild("Valore", ReplaceComma(dblTrasmittanzaTermica))

                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica / 2), 3)))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))
                                                        End If
                                                    Else
                                                        If xmlStruttura.FindChild("Ponte_Termico_Condiviso").Content = "True" Then
                                                            ' Manually entered bridges are written unrounded,
                                                            ' halved when shared.
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(PonteTermico.trasmittanza / 2))
                                                        Else
                                                            xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(PonteTermico.trasmittanza))
                                                        End If
                                                    End If
                                                Else
                                                    MSG_CMP_ERRATO(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente, "ponte termico")
                                                    Return False
                                                End If
                                            Case Else
                                                Select Case LoadNum(xmlStruttura.FindChild("Origine_Dati_Trasmittanza|Codice").Content)
                                                    Case 1
                                                End Select
                                                XmlOrigine = xmlStruttura.FindChild("Categoria")
                                                If XmlOrigine Is Nothing Then
                                                    XmlOrigine = xmlStruttura.NewChild("Categoria", "")
                                                    XmlOrigine.NewChild("Codice", 9)
                                                    XmlOrigine.NewChild("Descrizione", garrayCategoriaPT(8))
                                                Else
                                                    XmlOrigine.UpdateChildContent("Codice", 9)
                                                    XmlOrigine.UpdateChildContent("Descrizione", garrayCategoriaPT(8))
                                                End If

                                        End Select

                                    Case Else   ' Componente Opaco, trasparente, serra, terreno
                                        Select Case LoadNum(XMLValueFromPath(xmlStruttura, "Origine_Dei_Dati|Codice"))
                                            Case 1
                                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                                strTipoComponente = xmlStruttura.FindChild("Tipo_Di_Componente|Descrizione").Content
                                                If codiceStruttura <> "" Then
                                                    ' If the lookup fails, the congruence test only
                                                    ' picks the message: congruent gives "does not exist
                                                    ' or is not valid", incongruent gives the
                                                    ' incongruence message. Both return False.
                                                    If Not CaricaDatiStrutturaEA(codiceStruttura, dblTrasmittanzaTermica, sngSuperficieTotale, strDescrizione, strOrientamento, strTipoComponente) Then
                                                        RiferimentoRiga = getCodiceGiacitura(codiceStruttura, strTipoComponente)
                                                        ' This test uses mode 5, not the mode 3 used for
                                                        ' Non_Climatizzato rows.
                                                        If CongruenzaEspoGiacitura(0, RiferimentoRiga, 5) Then
                                                            cNuovoMessaggio(0, "Il componente " & codiceStruttura & ", presente nella scheda 'Ambienti a temperatura diversa' della zona " & strNomeZona & ", non esiste o non è valido!")
                                                            Return False
                                                        Else
                                                            MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                        End If
                                                        Return False
                                                    End If
                                                    RiferimentoRiga = getCodiceGiacitura(codiceStruttura, strTipoComponente)
                                                    ' Structures oriented as "Ponte termico" skip the
                                                    ' congruence test. Others must be congruent: a
                                                    ' congruent window copies its surface, and an
                                                    ' incongruent pavement or other structure stops the
                                                    ' check.
                                                    If strOrientamento <> "Ponte termico" Then
                                                        If CongruenzaEspoGiacitura(0, RiferimentoRiga, 5) Then
                                                            If IsStrutturaSerramento(codiceStruttura) Then
                                                                xmlStruttura.UpdateChildContent("Formula", ReplaceSeparatoreDecimale(Math.Round(CDbl(sngSuperficieTotale), 2)))
                                                                xmlStruttura.UpdateChildContent("Risultato", ReplaceComma(Math.Round(CDbl(sngSuperficieTotale), 2)))
                                                                xmlStruttura.UpdateChildContent("Valore", ReplaceComma(Math.Round(CDbl(sngSuperficieTotale), 2)))
                                                            End If
                                                        Else
                                                            If IsStrutturaPavimento(codiceStruttura) Then
                                                                cNuovoMessaggio(0, "Il componente " & codiceStruttura & ", presente nella riga " & contatoreRiga + 1 & " della scheda Trasmissione della zona " & strNomeZona & ", non può essere un pavimento!")
                                                                Return False
                                                            Else
                                                                MSG_CMP_INCONGRUENTE(codiceStruttura, contatoreRiga + 1, strNomeZona, strAmbiente)
                                                                Return False
                                                            End If
                                                        End If
                                                    End If
                                                    ' The component type is rewritten from the
                                                    ' structure's orientation as in the Non_Climatizzato
                                                    ' list, before the description and the transmittance
                                                    ' rounded to 3 decimals.
                                                    If strTipoComponente <> strOrientamento Then
                                                        ConvertiStr_TipoComponente(strOrientamento, varCodicePT, strAcronimoPT)
                                                        XmlOrigine = xmlStruttura.GetChildWithTag("Tipo_Di_Componente")
                                                        XmlOrigine.UpdateChildContent("Codice", varCodicePT)
                                                        XmlOrigine.UpdateChildContent("Descrizione", strOrientamento)
                                                        XmlOrigine.UpdateChildContent("Acronimo", strAcronimoPT)
                                                    End If
                                                    xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)
                                                    xmlStruttura.UpdateChildContent("Trasmittanza_Termica", ReplaceComma(Math.Round(CDbl(dblTrasmittanzaTermica), 3)))
                                                End If
                                        End Select
                                End Select
                            Next
                        End If

                    End If
                Next
            End If


            ' Each zone must have a Capacita_Termica node. The id_Origine attribute chooses the
            ' mode: "1" leaves the data as it is, "2" realigns the rows taken from a structure code
            ' (Origine Codice 3; rows typed by hand, Codice 2, stay as they are) and "3" rebuilds
            ' the automatic rows.
            xmlSCT_Formula = xmlZona.FindChild("Capacita_Termica")
            ' A zone without Capacita_Termica cannot be read here. An unknown id_Origine value
            ' matches no case, so the section is left unchanged.
            Select Case xmlSCT_Formula.GetAttrValue("id_Origine")
                Case "1"
                    ' Stop: non viene compilata la scheda
                Case "2"
                    ' Inserimento Manuale
                    xmlStruttura = xmlSCT_Formula.FindChild("Elemento")
                    ' The loop starts at the first Elemento child and moves through every
                    ' following sibling.
                    Do While xmlStruttura IsNot Nothing

                        ' An element with no children ends the walk, so siblings after it are
                        ' never realigned.
                        If xmlStruttura.NumChildren = 0 Then
                            Exit Do
                        End If
                        strTempFormula = xmlStruttura.FindChild("Origine_Dei_Dati|Codice").Content
                        Select Case strTempFormula
                            Case 3

                                codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content

                                ' The code is looked up first among "Opachi" and then among
                                ' "Pavimenti". A pavement match is accepted but leaves the row
                                ' unchanged, and a failure in both stops the check.
                                If Not CaricaDatiStrutturaCT(codiceStruttura, xmlStrutturaSerramento, strDescrizione, "Opachi") Then
                                    If CaricaDatiStrutturaCT(codiceStruttura, xmlStrutturaSerramento, strDescrizione, "Pavimenti") Then
                                        ' quì arrivi se hai ricevuto un pavimento
                                    Else
                                        cNuovoMessaggio(0, "Il componente " & codiceStruttura & ", presente nella scheda 'Capacità termica' della zona " & strNomeZona & ", non esiste o non è valido!")
                                        Return False
                                    End If
                                Else
                                    ' The component type chooses the update: 1 takes the capacity
                                    ' of the side named by Lato, and 4 sets Superficie to 1 and
                                    ' takes the single specific capacity. Any other type only
                                    ' refreshes the description.
                                    intTipoVetro = LoadNum(xmlStrutturaSerramento.FindChild("Tipo_Di_Componente|Codice").Content)
                                    If intTipoVetro = 1 Then
                                        ' Lato code 1 reads the Internal value and 2 the External
                                        ' value. Any other code keeps the capacity from an earlier
                                        ' element.
                                        intCriterioRiscaldamento = LoadNum(xmlStruttura.FindChild("Lato|Codice").Content)

                                        Select Case intCriterioRiscaldamento
                                            Case 1
                                                sngSuperficieVetro_Unitaria = LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica|Internal").Content)
                                            Case 2
                                                sngSuperficieVetro_Unitaria = LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica|External").Content)
                                        End Select

                                        xmlStruttura.UpdateChildContent("Capacita", ReplaceComma(Math.Round(CDbl(sngSuperficieVetro_Unitaria), 3)))
                                    ElseIf intTipoVetro = 4 Then
                                        ' Type 4 rows get a fixed surface of 1, written as 1
                                        ' rounded to 2 decimals.
                                        sngPerimetroOpaco_Unitaria = 1
                                        sngSuperficieVetro_Unitaria = LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica").Content)
                                        xmlStruttura.UpdateChildContent("Superficie", ReplaceComma(Math.Round(CDbl(sngPerimetroOpaco_Unitaria), 2)))
                                        xmlStruttura.UpdateChildContent("Capacita", ReplaceComma(Math.Round(CDbl(sngSuperficieVetro_Unitaria), 3)))
                                    End If
                                    xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)
                                End If

                        End Select
                        ' NextSibling returns Nothing after the last child, which ends the loop.
                        xmlStruttura = xmlStruttura.NextSibling()
                    Loop

                ' Automatic mode first clears every attribute of Capacita_Termica, id_Origine
                ' included, and then removes the rows marked Auto before realigning the rest.
                Case "3"
                    ' Automatico
                    xmlSCT_Formula.RemoveAllAttributes()
                    ' xmlRiga is reused to hold the Capacita_Termica node passed to AutoImportaCTA
                    ' at the end.
                    xmlRiga = xmlZona.FindChild("Capacita_Termica")
                    xmlStruttura = xmlZona.FindChild("Capacita_Termica|Elemento")
                    Do While xmlStruttura IsNot Nothing
                        ' The next sibling is saved before RemoveFromTree, and Continue Do skips
                        ' the NextSibling call at the bottom, so the walk goes on from the saved
                        ' node.
                        If XMLValueFromPath(xmlStruttura, "Auto") = "True" Then
                            ' Rimuovo solo gli elementi automatici
                            XmlOrigine = xmlStruttura.NextSibling()
                            xmlStruttura.RemoveFromTree()
                            xmlStruttura = XmlOrigine
                            Continue Do
                        Else
                            If xmlStruttura.NumChildren = 0 Then
                                Exit Do
                            End If
                            ' Here the rows are chosen by the origin description "Da progetto"
                            ' rather than by code 3. The realignment then matches the manual mode.
                            strTempFormula = xmlStruttura.FindChild("Origine_Dei_Dati|Descrizione").Content
                            Select Case strTempFormula
                                Case "Da progetto"
                                    codiceStruttura = xmlStruttura.FindChild("Codice_Struttura").Content
                                    If Not CaricaDatiStrutturaCT(codiceStruttura, xmlStrutturaSerramento, strDescrizione, "Opachi") Then
                                        If CaricaDatiStrutturaCT(codiceStruttura, xmlStrutturaSerramento, strDescrizione, "Pavimenti") Then

                                        Else
                                            cNuovoMessaggio(0, "Il componente " & codiceStruttura & ", presente nella scheda 'Capacità termica' della zona " & strNomeZona & ", non esiste o non è valido!")
                                            Return False
                                        End If
                                    Else
                                        intTipoVetro = LoadNum(xmlStrutturaSerramento.FindChild("Tipo_Di_Componente|Codice").Content)
                                        If intTipoVetro = 1 Then
                                            ' Lato|Codice is converted with CInt here instead of
                                            ' LoadNum, so its text must convert directly to an
                                            ' integer.
                                            intCriterioRiscaldamento = CInt(xmlStruttura.FindChild("Lato|Codice").Content)

                                            Select Case intCriterioRiscaldamento
                                                Case 1
                                                    sngSuperficieVetro_Unitaria = LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica|Internal").Content)
                                                Case 2
                                                    sngSuperficieVetro_Unitaria = LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica|External").Content)
                                            End Select

                                            xmlStruttura.UpdateChildContent("Capacita", ReplaceComma(Math.Round(CDbl(sngSuperficieVetro_Unitaria), 3)))
                                        ElseIf intTipoVetro = 4 Then
                                            sngPerimetroOpaco_Unitaria = 1
                                            sngSuperficieVetro_Unitaria = LoadNum(xmlStrutturaSerramento.FindChild("Dati_Componente|Output|Capacita_Termica_Specifica").Content)
                                            xmlStruttura.UpdateChildContent("Superficie", ReplaceComma(Math.Round(CDbl(sngPerimetroOpaco_Unitaria), 2)))
                                            xmlStruttura.UpdateChildContent("Capacita", ReplaceComma(Math.Round(CDbl(sngSuperficieVetro_Unitaria), 3)))
                                        End If
                                        xmlStruttura.UpdateChildContent("Descrizione", strDescrizione)
                                    End If
                            End Select
                        End If
                        xmlStruttura = xmlStruttura.NextSibling()
                    Loop
                    ' AutoImportaCTA receives the zone and its Capacita_Termica node only after
                    ' the automatic rows have been removed and the remaining rows realigned.
                    AutoImportaCTA(xmlZona, xmlRiga)
            End Select

        Next

    End Function

#End Region

#End Region

End Module
