' Checks the thermal transmittance (U) of building envelope elements in the project against limits
' looked up for the building type, year and climate zone, and writes the results as five tables
' under one Trasmittanza_Media node of the output XML. The routine first reads four limits from
' the requirements table, raising them by 30% when deroga 2 is set. It then walks zones, their
' ambienti and each ambiente's Esterno, Non_Climatizzato, Terreno and Serra_Solare element lists.
' An element with Livello 0 opens a group, and the following siblings at other levels are folded
' into one area-weighted U for that group. Technical closures are listed once per structure code
' in Tabella4, and all tables stay detached until they are attached to the output at the end.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Chilkat

Partial Module mCalcolo

    ''' <summary>
    ''' Fills xmlout from xmlProgetto, pXmlProgetto and xmlTabelle_DM_RequisitiMinimi, none of which
    ''' is declared here. Nothing is written unless the fabbricato code, year description and
    ''' climate zone are all non-empty. The walking handles are named one level off: xmlEdificio
    ''' steps over Zona nodes, xmlZona over Ambiente nodes and xmlAmbiente over Elemento nodes. The
    ''' matching *Sub variables hold the current node of each level while the deeper handles move
    ''' on.
    ''' </summary>
    Public Sub VerificaTrasmittanza(ByVal xmlout As Chilkat.Xml)
        ' Working tree copied from xmlProgetto; the element walk and the deroga flag read from it,
        ' while the three header keys come from pXmlProgetto.
        Dim xmlTmp As New Chilkat.Xml
        ' Handle that is moved in place down the requirements tree until it rests on the
        ' Trasmittanza_Termica node for the chosen fabbricato and year.
        Dim xmlEdifEsist As Chilkat.Xml
        Dim xmlEdificio As New Chilkat.Xml
        Dim xmlZona As New Chilkat.Xml
        Dim xmlAmbiente As New Chilkat.Xml
        Dim xmlElemento As New Chilkat.Xml
        Dim xmlElementoSub As Chilkat.Xml
        Dim xmlElementoSub2 As Chilkat.Xml
        Dim xmlZonaSub As Chilkat.Xml
        Dim xmlAmbienteSub As Chilkat.Xml
        Dim xmlElementoSub21 As Chilkat.Xml
        Dim xmlElementoSub22 As Chilkat.Xml
        ' Result tables: 1 for opaque elements facing outside, 2 for OR(C) elements, 3 for ground
        ' elements, 4 for technical closures with one row per structure code, and 0 (tag
        ' TabellaNC) for opaque elements toward unheated spaces.
        Dim xmlTabella1 As New Chilkat.Xml
        Dim xmlTabella2 As New Chilkat.Xml
        Dim xmlTabella3 As New Chilkat.Xml
        Dim xmlTabella4 As New Chilkat.Xml
        Dim xmlTabella0 As New Chilkat.Xml
        Dim xmlChild As Chilkat.Xml
        Dim xmlTabLimiti As Chilkat.Xml
        Dim i As Integer
        Dim sCodice As String
        Dim sType As String
        Dim sCodiceFabbricato As String
        Dim sDescrizioneAnno As String
        Dim sZonaClimatica As String
        Dim dU As Double
        Dim dA As Double
        ' dHt sums area times U over a group and dComp sums the area that divides it; both are
        ' reset before each element is examined.
        Dim dHt As Double
        Dim dComp As Double
        ' Limits for DM tables 1 to 4 at indices 0 to 3; index 3 is used for every Tabella4 row.
        Dim UlimitiIR(3) As Double
        ' Btrx is the correction factor of a Non_Climatizzato head element and newVal is the limit
        ' divided by it; both are reset for every element, so newVal stays 0 when no division
        ' happens.
        Dim Btrx As Double
        Dim newVal As Single

        ' These tags become the element names of the tables once they are attached under
        ' Trasmittanza_Media.
        xmlTabella1.Tag = "Tabella1"
        xmlTabella2.Tag = "Tabella2"
        xmlTabella3.Tag = "Tabella3"
        xmlTabella4.Tag = "Tabella4"
        xmlTabella0.Tag = "TabellaNC"

        'recupera xml effettivo
        Call mFunctionXml.XMLCopyTree(xmlProgetto, xmlTmp)


        ' The three keys that select the limit row. Under Option Compare Text, later string tests
        ' such as = "True" or = "Da progetto" ignore case.
        sCodiceFabbricato = mFunctionXml.XMLValueFromPath(pXmlProgetto, "Dati_Generali|Calcolo_Prestazione_Energetica|Codice")
        sDescrizioneAnno = mFunctionXml.XMLValueFromPath(pXmlProgetto, "Dati_Generali|Verifica_Trasmittanza_Termica|Descrizione")
        sZonaClimatica = mFunctionXml.XMLValueFromPath(pXmlProgetto, "Dati_Climatici|Zona_Climatica")

        ' Len acts as a Boolean under Option Strict Off. If any key is empty, the whole check is
        ' skipped and xmlout receives no Trasmittanza_Media node.
        If Len(sCodiceFabbricato) Then
            If Len(sDescrizioneAnno) Then
                If Len(sZonaClimatica) Then

                    ' GetSelf gives a second handle on the requirements root. FindChild2 and
                    ' SearchForAttribute2 then move that handle in place: first to
                    ' Edificio_Esistente, then to the Fabbricato whose id_proc matches, then to
                    ' the Anno whose id matches the description.
                    xmlEdifEsist = xmlTabelle_DM_RequisitiMinimi.GetSelf
                    xmlEdifEsist.FindChild2("Edificio_Esistente")
                    xmlEdifEsist.SearchForAttribute2(xmlEdifEsist, "Fabbricato", "id_proc", sCodiceFabbricato)
                    xmlEdifEsist.SearchForAttribute2(xmlEdifEsist, "Anno", "id", sDescrizioneAnno)

                    'carica limiti di trasmittanza
                    xmlEdifEsist.FindChild2("Trasmittanza_Termica")
                    ' For each table number n from 1 to 4, a fresh handle is taken so that every
                    ' search starts at Trasmittanza_Termica. The Componente with TabellaDM = n
                    ' gives a Zona_Climatica child, and the attribute named after the climate zone
                    ' holds the limit, parsed with Val.
                    For i = 0 To 3
                        xmlTabLimiti = xmlEdifEsist.GetSelf
                        xmlTabLimiti = xmlTabLimiti.SearchForAttribute(xmlTabLimiti, "Componente", "TabellaDM", CStr(i + 1))
                        ' A missing Componente leaves that limit at 0, so any U above 0 then fails
                        ' that table's check.
                        If Not xmlTabLimiti Is Nothing Then UlimitiIR(i) = Val(xmlTabLimiti.FindChild("Zona_Climatica").GetAttrValue(sZonaClimatica))
                    Next

                    'incremento del 30% se e' presente la deroga 2 (CalcEseg)
                    If XMLValueFromPath(xmlTmp, "Progetto|Dati_Generali|Riqualificazione_Deroga2") = "True" Then
                        ' With deroga 2, every limit rises by 30%; for example, 0.30 becomes 0.39,
                        ' while a limit of 0 stays 0.
                        For i = 0 To 3
                            UlimitiIR(i) *= 1.3
                        Next
                    End If

                    'scorre gli edifici e le zone
                    xmlEdificio = XMLPointerToPath(xmlTmp, "Progetto|Edifici|Edificio|Zone|Zona")
                    ' Outer walk: it starts at the node returned for the Zona path and moves by
                    ' NextSibling, so only that node and the Zona siblings after it are visited.
                    Do Until xmlEdificio Is Nothing
                        ' Keeps the current zone so that its Descrizione can be written into rows
                        ' while the deeper handles move.
                        xmlZonaSub = xmlEdificio
                        'scorre gli ambienti
                        xmlZona = XMLPointerToPath(xmlZonaSub, "Ambienti|Ambiente")
                        ' Middle walk over the ambienti of the current zone; xmlAmbienteSub keeps
                        ' the ambiente whose id is written into each row.
                        Do Until xmlZona Is Nothing
                            xmlAmbienteSub = xmlZona
                            'elemento esterno
                            xmlAmbiente = XMLPointerToPath(xmlAmbienteSub, "Elementi|Esterno|Elemento")
                            ' Exterior element walk. The grouping branches below advance
                            ' xmlAmbiente themselves, so the NextSibling at the bottom of the loop
                            ' continues after the last element they consumed.
                            Do Until xmlAmbiente Is Nothing

                                xmlElementoSub = xmlAmbiente

                                ' Only elements with children and Riscaldamento True are checked.
                                ' And evaluates both sides, so the path lookup also runs for nodes
                                ' without children.
                                If xmlElementoSub.NumChildren > 0 And XMLValueFromPath(xmlElementoSub, "Riscaldamento") = "True" Then
                                    dHt = 0
                                    dComp = 0

                                    ' Elements bordering D split into two kinds: technical
                                    ' closures, which go to Tabella4, and opaque elements, which
                                    ' are grouped. Elements bordering anything else are not tabled
                                    ' from this list.
                                    If XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo") = "D" Then

                                        ' Here a technical closure is recorded only when it is a
                                        ' head element (Livello 0) with project data; sub-level
                                        ' closures are handled inside the grouping loops instead.
                                        If chiusuraTecnica(xmlElementoSub) Then
                                            If XMLValueFromPath(xmlElementoSub, "Livello") = "0" AndAlso XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                                sType = mFunctionXml.XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo")
                                                ' sType is already D because of the test above, so
                                                ' this check passes; the same block in other places
                                                ' filters for D, U or SS.
                                                If sType = "D" Or sType = "U" Or sType = "SS" Then
                                                    'elemento standard 

                                                    sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")
                                                    ' Tabella4 is de-duplicated by Codice_Struttura
                                                    ' across all zones and ambienti. The first element
                                                    ' with a given code writes the row, and later ones
                                                    ' add nothing, so these rows carry no zone or
                                                    ' ambiente.
                                                    xmlElementoSub22 = xmlTabella4.GetSelf
                                                    xmlElementoSub22 = xmlTabella4.SearchForContent(xmlElementoSub22, "Codice", sCodice)
                                                    If xmlElementoSub22 Is Nothing Then
                                                        xmlElementoSub21 = xmlTabella4.NewChild("TR", Nothing)
                                                        xmlElementoSub21.NewChild("Codice", sCodice)
                                                        xmlElementoSub21.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))
                                                        xmlElementoSub21.NewChild("Trasmittanza_Termica", XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                        ' The Trasmittanza_Termica column copies the
                                                        ' element's own value. For TR components, however,
                                                        ' the checked dU comes from
                                                        ' RecuperaUEffettivaInfissi, so the shown and the
                                                        ' checked value can differ.
                                                        dU = LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                        If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "TR" Then
                                                            dU = RecuperaUEffettivaInfissi(sCodice)

                                                        End If
                                                        xmlElementoSub21.NewChild("Limite", ReplaceComma(UlimitiIR(3)))
                                                        ' Equality passes: a U of 1.40 against a limit of
                                                        ' 1.40 gives True.
                                                        xmlElementoSub21.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(3), "True", "False")))
                                                    End If
                                                End If
                                            End If
                                        Else
                                            ' Non-closure elements count here only when they are
                                            ' opaque (OP) components.
                                            If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "OP" Then
                                                ' Exposures other than OR(C) and OR(P) go to
                                                ' Tabella1, and OR(C) goes to Tabella2. An OR(P)
                                                ' element fails both tests and is not tabled from
                                                ' this list.
                                                If XMLValueFromPath(xmlElementoSub, "Esposizione|Acronimo") <> "OR(C)" And XMLValueFromPath(xmlElementoSub, "Esposizione|Acronimo") <> "OR(P)" Then
                                                    If XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                                        If Not chiusuraTecnica(xmlElementoSub) Then
                                                            ' LoadNum's result is compared with "0" numerically
                                                            ' under Option Strict Off, so only a level-0 head
                                                            ' opens a group.
                                                            If LoadNum(XMLValueFromPath(xmlElementoSub, "Livello")) = "0" Then
                                                                'elemento opaco
                                                                sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")
                                                                ' A row is opened for the head element; its U, limit
                                                                ' and totals are appended once the grouping loop has
                                                                ' finished.
                                                                xmlElementoSub2 = xmlTabella1.NewChild("OP", Nothing)

                                                                xmlElementoSub2.NewChild("Codice", sCodice)
                                                                xmlElementoSub2.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))

                                                                ' The head contributes area times U to dHt and its
                                                                ' area to dComp. Val reads only a leading number
                                                                ' written with a dot decimal.
                                                                dA = Val(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                                                dHt = dA * Val(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                dComp = dA
                                                                ' Grouping loop: the following siblings whose
                                                                ' Livello is not 0 belong to this head. The loop
                                                                ' stops either at the end of the list, leaving
                                                                ' xmlAmbiente set to Nothing, or at the next level-0
                                                                ' element. In the second case it steps back one
                                                                ' sibling, so the outer NextSibling lands on that
                                                                ' element and processes it as a new head.
                                                                Do
                                                                    xmlAmbiente = xmlAmbiente.NextSibling
                                                                    If xmlAmbiente Is Nothing Then Exit Do
                                                                    xmlElementoSub = xmlAmbiente

                                                                    If LoadNum(XMLValueFromPath(xmlElementoSub, "Livello")) = "0" Then
                                                                        xmlAmbiente = xmlAmbiente.PreviousSibling
                                                                        xmlElementoSub = xmlAmbiente
                                                                        Exit Do
                                                                    Else
                                                                        ' Non-closure sub-elements add area times U. Thermal
                                                                        ' bridges (PT) add to dHt but not to dComp, so they
                                                                        ' raise the average without adding area.
                                                                        If Not chiusuraTecnica(xmlElementoSub) Then
                                                                            dA = LoadNum(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                                                            dHt += dA * LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                            If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") <> "PT" Then
                                                                                dComp += dA
                                                                            End If
                                                                        Else
                                                                            ' Sub-level technical closures are not averaged;
                                                                            ' when they come from project data and border D, U
                                                                            ' or SS, they get a Tabella4 row as above.
                                                                            If XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                                                                sType = mFunctionXml.XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo")
                                                                                If sType = "D" Or sType = "U" Or sType = "SS" Then

                                                                                    sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")

                                                                                    xmlElementoSub22 = xmlTabella4.GetSelf
                                                                                    xmlElementoSub22 = xmlTabella4.SearchForContent(xmlElementoSub22, "Codice", sCodice)
                                                                                    If xmlElementoSub22 Is Nothing Then
                                                                                        xmlElementoSub21 = xmlTabella4.NewChild("TR", Nothing)
                                                                                        xmlElementoSub21.NewChild("Codice", sCodice)
                                                                                        xmlElementoSub21.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))
                                                                                        xmlElementoSub21.NewChild("Trasmittanza_Termica", XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                                        dU = (Val(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica")))
                                                                                        If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "TR" Then
                                                                                            dU = RecuperaUEffettivaInfissi(sCodice)
                                                                                        End If
                                                                                        xmlElementoSub21.NewChild("Limite", ReplaceComma(UlimitiIR(3)))
                                                                                        xmlElementoSub21.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(3), "True", "False")))

                                                                                    End If


                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Loop
                                                                ' Area-weighted U rounded to 4 decimals, with zero
                                                                ' total area giving 0. Example: a head with A=10 and
                                                                ' U=0.50 gives Ht=5; a PT with A=2 and U=0.10 then
                                                                ' adds 0.2 to Ht only, so U = 5.2/10 = 0.52.
                                                                dU = 0
                                                                If dComp <> 0 Then dU = Math.Round(dHt / dComp, 4)

                                                                ' CStr follows the current culture, so any decimal
                                                                ' comma is replaced with a dot; Area and Ht below
                                                                ' are written the same way.
                                                                xmlElementoSub2.NewChild("Trasmittanza_Termica", Replace(CStr(dU), ",", "."))
                                                                xmlElementoSub2.NewChild("Limite", ReplaceComma(UlimitiIR(0)))
                                                                xmlElementoSub2.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(0), "True", "False")))
                                                                ' The children of each row follow this order:
                                                                ' Codice, Descrizione, Trasmittanza_Termica, Limite,
                                                                ' Verifica, Zona, Ambiente, Area, Ht.
                                                                xmlElementoSub2.NewChild("Zona", XMLValueFromPath(xmlZonaSub, "Descrizione"))
                                                                xmlElementoSub2.NewChild("Ambiente", xmlAmbienteSub.GetAttrValue("id"))
                                                                xmlElementoSub2.NewChild("Area", Replace(CStr(dComp), ",", "."))
                                                                xmlElementoSub2.NewChild("Ht", Replace(CStr(dHt), ",", "."))
                                                            End If
                                                        End If
                                                    End If
                                                ElseIf XMLValueFromPath(xmlElementoSub, "Esposizione|Acronimo") = "OR(C)" Then
                                                    ' OR(C) heads are selected by an Origine_Dei_Dati
                                                    ' Codice of 2 instead of the Descrizione test, with
                                                    ' no Livello test on the head; their rows go to
                                                    ' Tabella2 under the tag TR.
                                                    If XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Codice") = "2" Then

                                                        'elemento opaco
                                                        sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")
                                                        xmlElementoSub2 = xmlTabella2.NewChild("TR", Nothing)

                                                        xmlElementoSub2.NewChild("Codice", sCodice)
                                                        xmlElementoSub2.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))

                                                        dA = LoadNum(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                                        dHt = dA * Val(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                        dComp = dA
                                                        ' Same grouping as for Tabella1, except that Livello
                                                        ' is compared as text with "0" and sub-elements are
                                                        ' split by component type instead of by
                                                        ' chiusuraTecnica.
                                                        Do
                                                            xmlAmbiente = xmlAmbiente.NextSibling
                                                            If xmlAmbiente Is Nothing Then Exit Do
                                                            xmlElementoSub = xmlAmbiente

                                                            If XMLValueFromPath(xmlElementoSub, "Livello") = "0" Then
                                                                xmlAmbiente = xmlAmbiente.PreviousSibling
                                                                xmlElementoSub = xmlAmbiente
                                                                Exit Do
                                                            Else
                                                                ' Non-TR sub-elements are averaged, with PT adding
                                                                ' only to dHt. TR sub-elements go to Tabella4 when
                                                                ' they come from project data and border D, U or SS.
                                                                If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") <> "TR" Then
                                                                    dA = LoadNum(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                                                    dHt += dA * LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                    If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") <> "PT" Then
                                                                        dComp += dA
                                                                    End If
                                                                Else
                                                                    If XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                                                        sType = mFunctionXml.XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo")
                                                                        If sType = "D" Or sType = "U" Or sType = "SS" Then

                                                                            sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")

                                                                            xmlElementoSub22 = xmlTabella4.GetSelf
                                                                            xmlElementoSub22 = xmlTabella4.SearchForContent(xmlElementoSub22, "Codice", sCodice)
                                                                            If xmlElementoSub22 Is Nothing Then
                                                                                xmlElementoSub21 = xmlTabella4.NewChild("TR", Nothing)
                                                                                xmlElementoSub21.NewChild("Codice", sCodice)
                                                                                xmlElementoSub21.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))
                                                                                xmlElementoSub21.NewChild("Trasmittanza_Termica", XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                                dU = LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                                If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "TR" Then
                                                                                    dU = RecuperaUEffettivaInfissi(sCodice)
                                                                                End If
                                                                                xmlElementoSub21.NewChild("Limite", ReplaceComma(UlimitiIR(3)))
                                                                                xmlElementoSub21.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(3), "True", "False")))
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Loop
                                                        ' Same rounding and zero-area rule as for Tabella1,
                                                        ' but the check uses UlimitiIR(1).
                                                        dU = 0
                                                        If dComp <> 0 Then dU = Math.Round(dHt / dComp, 4)

                                                        xmlElementoSub2.NewChild("Trasmittanza_Termica", Replace(CStr(dU), ",", "."))
                                                        xmlElementoSub2.NewChild("Limite", ReplaceComma(UlimitiIR(1)))
                                                        xmlElementoSub2.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(1), "True", "False")))
                                                        xmlElementoSub2.NewChild("Zona", XMLValueFromPath(xmlZonaSub, "Descrizione"))
                                                        xmlElementoSub2.NewChild("Ambiente", xmlAmbienteSub.GetAttrValue("id"))
                                                        xmlElementoSub2.NewChild("Area", Replace(CStr(dComp), ",", "."))
                                                        xmlElementoSub2.NewChild("Ht", Replace(CStr(dHt), ",", "."))
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' A grouping loop that ran to the end of the list leaves
                                ' xmlAmbiente set to Nothing, and this exit keeps NextSibling from
                                ' being called on it.
                                If xmlAmbiente Is Nothing Then Exit Do
                                xmlAmbiente = xmlAmbiente.NextSibling
                            Loop

                            'elemento non climatizzato
                            xmlAmbiente = XMLPointerToPath(xmlAmbienteSub, "Elementi|Non_Climatizzato|Elemento")
                            ' Walk over elements bordering unheated spaces; the accumulators, Btrx
                            ' and newVal are reset for every element.
                            Do Until xmlAmbiente Is Nothing

                                xmlElementoSub = xmlAmbiente

                                dHt = 0
                                dComp = 0
                                Btrx = 0
                                newVal = 0
                                ' Only elements whose neighbour acronym is U are handled here.
                                ' Technical closures go to Tabella4, and opaque heads go to
                                ' TabellaNC.
                                If XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo") = "U" Then
                                    If chiusuraTecnica(xmlElementoSub) Then
                                        If XMLValueFromPath(xmlElementoSub, "Livello") = "0" AndAlso XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                            sType = mFunctionXml.XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo")
                                            If sType = "D" Or sType = "U" Or sType = "SS" Then
                                                'elemento standard 

                                                sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")
                                                xmlElementoSub22 = xmlTabella4.GetSelf
                                                xmlElementoSub22 = xmlTabella4.SearchForContent(xmlElementoSub22, "Codice", sCodice)
                                                If xmlElementoSub22 Is Nothing Then
                                                    xmlElementoSub21 = xmlTabella4.NewChild("TR", Nothing)
                                                    xmlElementoSub21.NewChild("Codice", sCodice)
                                                    xmlElementoSub21.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))
                                                    xmlElementoSub21.NewChild("Trasmittanza_Termica", XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                    dU = LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                    If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "TR" Then
                                                        dU = RecuperaUEffettivaInfissi(sCodice)
                                                    End If
                                                    xmlElementoSub21.NewChild("Limite", ReplaceComma(UlimitiIR(3)))
                                                    xmlElementoSub21.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(3), "True", "False")))
                                                End If
                                            End If
                                        End If
                                    Else
                                        If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "OP" Then
                                            ' Both tests compare exact text: Codice must be 1 and
                                            ' Livello must be 0.
                                            If XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Codice") = "1" AndAlso XMLValueFromPath(xmlElementoSub, "Livello") = "0" Then
                                                'elemento opaco
                                                sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")
                                                ' sGiacitura starts as Opaco for each head, because
                                                ' the initializer of a Dim inside a block runs every
                                                ' time the block is entered. It becomes Trasparente
                                                ' when a qualifying TR sub-element is met.
                                                ' sCodiceGruppo keeps the head's code, since sCodice
                                                ' is overwritten inside the loop.
                                                Dim sGiacitura As String = "Opaco"
                                                Dim sCodiceGruppo As String = sCodice
                                                xmlElementoSub2 = xmlTabella0.NewChild("OP", Nothing)

                                                xmlElementoSub2.NewChild("Codice", sCodice)
                                                xmlElementoSub2.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))
                                                ' Btrx is parsed for the check, while the btrx
                                                ' column copies the raw text.
                                                Btrx = LoadNum(XMLValueFromPath(xmlElementoSub, "Fattore_Di_Correzione_Btrx|btrx"))
                                                xmlElementoSub2.NewChild("btrx", XMLValueFromPath(xmlElementoSub, "Fattore_Di_Correzione_Btrx|btrx"))
                                                dA = LoadNum(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                                dHt = dA * Val(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                dComp = dA
                                                ' Same grouping as for Tabella2: non-TR sub-elements
                                                ' are averaged, with PT adding only to dHt.
                                                Do
                                                    xmlAmbiente = xmlAmbiente.NextSibling
                                                    If xmlAmbiente Is Nothing Then Exit Do
                                                    xmlElementoSub = xmlAmbiente

                                                    If XMLValueFromPath(xmlElementoSub, "Livello") = "0" Then
                                                        xmlAmbiente = xmlAmbiente.PreviousSibling
                                                        xmlElementoSub = xmlAmbiente
                                                        Exit Do
                                                    Else
                                                        If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") <> "TR" Then
                                                            dA = Val(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                                            dHt += dA * Val(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                            If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") <> "PT" Then
                                                                dComp += dA
                                                            End If
                                                        Else


                                                            If XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                                                sType = mFunctionXml.XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo")
                                                                If sType = "D" Or sType = "U" Or sType = "SS" Then

                                                                    sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")
                                                                    ' Marks the group as having a transparent part;
                                                                    ' getCodiceGiacitura receives this value below.
                                                                    sGiacitura = "Trasparente"
                                                                    xmlElementoSub22 = xmlTabella4.GetSelf
                                                                    xmlElementoSub22 = xmlTabella4.SearchForContent(xmlElementoSub22, "Codice", sCodice)
                                                                    If xmlElementoSub22 Is Nothing Then
                                                                        xmlElementoSub21 = xmlTabella4.NewChild("TR", Nothing)
                                                                        xmlElementoSub21.NewChild("Codice", sCodice)
                                                                        xmlElementoSub21.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))
                                                                        xmlElementoSub21.NewChild("Trasmittanza_Termica", XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                        dU = LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                                        If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "TR" Then
                                                                            dU = RecuperaUEffettivaInfissi(sCodice)
                                                                        End If
                                                                        xmlElementoSub21.NewChild("Limite", ReplaceComma(UlimitiIR(3)))
                                                                        xmlElementoSub21.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(3), "True", "False")))
                                                                    End If


                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Loop

                                                ' U is averaged and rounded as in the other tables;
                                                ' the limit it is checked against then depends on
                                                ' Btrx.
                                                dU = 0
                                                If dComp <> 0 Then
                                                    dU = Math.Round(dHt / dComp, 4)
                                                End If
                                                xmlElementoSub2.NewChild("Trasmittanza_Termica", Replace(CStr(dU), ",", "."))
                                                ' A Btrx of 0 skips the check: Verifica is True, and
                                                ' Limite is written as 0 from newVal.
                                                If Btrx = 0 Then
                                                    xmlElementoSub2.NewChild("Verifica", "True")
                                                Else
                                                    ' getCodiceGiacitura maps the head code and
                                                    ' giacitura to a case, and cases 4, 5 and 6 use
                                                    ' UlimitiIR(0), (1) and (2) divided by Btrx.
                                                    ' Example: a limit of 0.30 with Btrx 0.5 gives 0.6,
                                                    ' so a U of 0.55 passes. Any other code writes no
                                                    ' Verifica and leaves Limite at 0.
                                                    Select Case getCodiceGiacitura(sCodiceGruppo, sGiacitura)
                                                        Case 4
                                                            ' newVal is a Single copy of the divided limit for
                                                            ' the Limite column; the comparison itself uses the
                                                            ' Double quotient.
                                                            newVal = CSng(UlimitiIR(0) / Btrx)
                                                            xmlElementoSub2.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(0) / Btrx, "True", "False")))


                                                        Case 5
                                                            newVal = CSng(UlimitiIR(1) / Btrx)
                                                            xmlElementoSub2.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(1) / Btrx, "True", "False")))


                                                        Case 6
                                                            newVal = CSng(UlimitiIR(2) / Btrx)
                                                            xmlElementoSub2.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(2) / Btrx, "True", "False")))

                                                    End Select

                                                End If
                                                ' In TabellaNC rows, Verifica comes before Limite,
                                                ' and Limite is written last, after Ht.
                                                xmlElementoSub2.NewChild("Zona", XMLValueFromPath(xmlZonaSub, "Descrizione"))
                                                xmlElementoSub2.NewChild("Ambiente", xmlAmbienteSub.GetAttrValue("id"))
                                                xmlElementoSub2.NewChild("Area", Replace(CStr(dComp), ",", "."))
                                                xmlElementoSub2.NewChild("Ht", Replace(CStr(dHt), ",", "."))
                                                xmlElementoSub2.NewChild("Limite", Replace(CStr(newVal), ",", "."))

                                            End If
                                        End If
                                    End If
                                End If

                                If xmlAmbiente Is Nothing Then Exit Do
                                xmlAmbiente = xmlAmbiente.NextSibling
                            Loop


                            'elemento terreno
                            xmlAmbiente = XMLPointerToPath(xmlAmbienteSub, "Elementi|Terreno|Elemento")
                            ' Ground element walk. An element that comes from project data and is
                            ' either of type PV or has exposure OR(P) opens a group, with no
                            ' Livello test on the head.
                            Do Until xmlAmbiente Is Nothing

                                xmlElementoSub = xmlAmbiente

                                If (XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "PV" Or XMLValueFromPath(xmlElementoSub, "Esposizione|Acronimo") = "OR(P)") AndAlso XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                    sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")


                                    ' Rows use the tag PV inside Tabella3 and are checked against
                                    ' UlimitiIR(2).
                                    xmlElementoSub2 = xmlTabella3.NewChild("PV", Nothing)

                                    xmlElementoSub2.NewChild("Codice", sCodice)
                                    xmlElementoSub2.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))

                                    dA = LoadNum(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                    dHt = dA * LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                    dComp = dA
                                    ' The grouping stops at the next level-0 sibling and steps
                                    ' back, the same way as in the other lists.
                                    Do
                                        xmlAmbiente = xmlAmbiente.NextSibling
                                        If xmlAmbiente Is Nothing Then Exit Do
                                        xmlElementoSub = xmlAmbiente

                                        If XMLValueFromPath(xmlElementoSub, "Livello") = "0" Then
                                            xmlAmbiente = xmlAmbiente.PreviousSibling
                                            xmlElementoSub = xmlAmbiente
                                            Exit Do
                                        Else
                                            ' TR sub-elements are skipped entirely here; all
                                            ' others are averaged, with PT adding only to dHt.
                                            If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") <> "TR" Then
                                                dA = Val(XMLValueFromPath(xmlElementoSub, "Valore|Riscaldamento"))
                                                dHt += dA * LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") <> "PT" Then
                                                    dComp += dA
                                                End If
                                            End If
                                        End If
                                    Loop

                                    ' Same rounding and zero-area rule as for the other tables.
                                    dU = 0
                                    If dComp <> 0 Then dU = Math.Round(dHt / dComp, 4)

                                    xmlElementoSub2.NewChild("Trasmittanza_Termica", Replace(CStr(dU), ",", "."))
                                    xmlElementoSub2.NewChild("Limite", ReplaceComma(UlimitiIR(2)))
                                    xmlElementoSub2.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(2), "True", "False")))
                                    xmlElementoSub2.NewChild("Zona", XMLValueFromPath(xmlZonaSub, "Descrizione"))
                                    xmlElementoSub2.NewChild("Ambiente", xmlAmbienteSub.GetAttrValue("id"))
                                    xmlElementoSub2.NewChild("Area", Replace(CStr(dComp), ",", "."))
                                    xmlElementoSub2.NewChild("Ht", Replace(CStr(dHt), ",", "."))

                                End If

                                If xmlAmbiente Is Nothing Then Exit Do
                                xmlAmbiente = xmlAmbiente.NextSibling
                            Loop

                            'elemento serra solare
                            xmlAmbiente = XMLPointerToPath(xmlAmbienteSub, "Elementi|Serra_Solare|Elemento")
                            ' Serra_Solare elements are scanned only for technical closures.
                            ' Level-0 closures from project data that border D, U or SS get a
                            ' Tabella4 row, and nothing is averaged in this list.
                            Do Until xmlAmbiente Is Nothing

                                xmlElementoSub = xmlAmbiente

                                If chiusuraTecnica(xmlElementoSub) Then
                                    If XMLValueFromPath(xmlElementoSub, "Livello") = "0" AndAlso XMLValueFromPath(xmlElementoSub, "Origine_Dei_Dati|Descrizione") = "Da progetto" Then
                                        sType = mFunctionXml.XMLValueFromPath(xmlElementoSub, "Ambiente_confinante|Acronimo")
                                        If sType = "D" Or sType = "U" Or sType = "SS" Then
                                            'elemento standard 

                                            sCodice = XMLValueFromPath(xmlElementoSub, "Codice_Struttura")
                                            xmlElementoSub22 = xmlTabella4.GetSelf
                                            xmlElementoSub22 = xmlTabella4.SearchForContent(xmlElementoSub22, "Codice", sCodice)
                                            If xmlElementoSub22 Is Nothing Then
                                                xmlElementoSub21 = xmlTabella4.NewChild("TR", Nothing)
                                                xmlElementoSub21.NewChild("Codice", sCodice)
                                                xmlElementoSub21.NewChild("Descrizione", XMLValueFromPath(xmlElementoSub, "Descrizione"))
                                                xmlElementoSub21.NewChild("Trasmittanza_Termica", XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                dU = LoadNum(XMLValueFromPath(xmlElementoSub, "Trasmittanza_Termica"))
                                                If XMLValueFromPath(xmlElementoSub, "Tipo_Di_Componente|Acronimo") = "TR" Then
                                                    dU = RecuperaUEffettivaInfissi(sCodice)
                                                End If
                                                xmlElementoSub21.NewChild("Limite", ReplaceComma(UlimitiIR(3)))
                                                xmlElementoSub21.NewChild("Verifica", CStr(IIf(dU <= UlimitiIR(3), "True", "False")))
                                            End If
                                        End If
                                    End If
                                End If

                                If xmlAmbiente Is Nothing Then Exit Do
                                xmlAmbiente = xmlAmbiente.NextSibling
                            Loop

                            ' Move on to the next ambiente; the line further down moves on to the
                            ' next zone.
                            xmlZona = xmlZona.NextSibling
                        Loop

                        xmlEdificio = xmlEdificio.NextSibling
                    Loop

                    ' Results are attached only after every zone has been processed. One
                    ' Trasmittanza_Media node receives the five tables in the order 1, 2, 3, 4,
                    ' NC, each labelled with a Descrizione attribute, and tables without rows are
                    ' added as well.
                    xmlChild = xmlout.NewChild("Trasmittanza_Media", "")

                    xmlTabella1.AddAttribute("Descrizione", "Tabella 1 - Trasmittanza termica U massima delle strutture opache verticali, verso l'esterno soggette a riqualificazione")
                    xmlChild.AddChildTree(xmlTabella1)

                    xmlTabella2.AddAttribute("Descrizione", "Tabella 2 - Trasmittanza termica U massima delle strutture opache orizzontali o inclinate di copertura, verso l'esterno soggette a riqualificazione")
                    xmlChild.AddChildTree(xmlTabella2)

                    xmlTabella3.AddAttribute("Descrizione", "Tabella 3 - Trasmittanza termica U massima delle strutture opache orizzontali di pavimento, verso l'esterno soggette a riqualificazione")
                    xmlChild.AddChildTree(xmlTabella3)

                    ' Tabella4 holds the de-duplicated technical-closure rows gathered from all
                    ' four element lists.
                    xmlTabella4.AddAttribute("Descrizione", "Tabella 4 - Trasmittanza termica U massima delle strutture tecniche trasparenti e opache e dei cassonetti, comprensivi degli infissi, verso l'esterno e verso ambienti non climatizzati soggette a riqualificazione")
                    xmlChild.AddChildTree(xmlTabella4)

                    ' TabellaNC is attached last, after the four numbered tables.
                    xmlTabella0.AddAttribute("Descrizione", "Altro - Trasmittanza termica U massima delle strutture delimitanti lo spazio climatizzato verso ambienti non climatizzati")
                    xmlChild.AddChildTree(xmlTabella0)

                End If
            End If
        End If
    End Sub

End Module
