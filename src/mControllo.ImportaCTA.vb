' Builds automatic CTA entries: for each Ambiente in the source tree it scans five element groups
' (Esterno, Non_Climatizzato, Climatizzato, Terreno, Serra_Solare) and appends new Elemento nodes
' to a target node. It keeps only components that are not thermal bridges, come from "Da progetto"
' and have acronym "OP", or "PV" for Terreno. For each kept component, RecuperaCTAdaStruttura
' supplies a description and capacity, and SommaSuperficiXCta fills a winter and a summer area
' from a reparsed copy of the source tree. Equal non-zero areas give one element that copies the
' component's heating and cooling flags. Different areas give a heating-only element and a
' cooling-only element, each written only when its area is non-zero. Option Compare Text makes
' every string test here case-insensitive, including the "Ponte termico", "Da progetto" and
' acronym checks.
Option Compare Text

Imports C1.WPF.FlexGrid

Partial Module mControllo


    ''' <summary>
    ''' xnz is the source tree whose Ambienti|Ambiente nodes are read, and xncta is the parent that
    ''' receives new Elemento children. Nothing is removed from xncta, so calling this twice on the
    ''' same xncta appends a second set of elements beside the first.
    ''' </summary>
    Private Sub AutoImportaCTA(xnz As Chilkat.Xml, xncta As Chilkat.Xml)

        ' A separate tree, filled below from the serialized source; only SommaSuperficiXCta is
        ' given it.
        Dim xntemp As New Chilkat.Xml
        ' First Ambiente under Ambienti. When the path is absent, FindChild returns Nothing, the
        ' outer loop never runs and xncta is left unchanged.
        Dim xnambiente As Chilkat.Xml = xnz.FindChild("Ambienti|Ambiente")
        Dim xncomponente As Chilkat.Xml
        ' guidCorrente, idStruttura, acronimoStruttura and nomeStruttura hold per-component
        ' values. Each is assigned before it is read, so none carries anything from one component
        ' to the next.
        Dim guidCorrente As String
        Dim idStruttura As String

        Dim acronimoStruttura As String
        ' Plays the winter-area role in the Non_Climatizzato loop, where estesaInvernale is not
        ' used.
        Dim areaNUMConGuidCorrente As Single
        Dim nomeStruttura As String

        ' LoadXml parses the text of xnz into xntemp, so xntemp is a tree of its own. Whatever
        ' SommaSuperficiXCta does with it cannot move the xnambiente and xncomponente cursors
        ' walking xnz. The copy is taken once, before any loop, so it reflects xnz as it was on
        ' entry.
        xntemp.LoadXml(xnz.GetXml)


        ' Each group has its own name, capacity and area variables, filled by
        ' RecuperaCTAdaStruttura and SommaSuperficiXCta. By contrast, estesaInvernale is shared by
        ' the Esterno, Climatizzato and Terreno loops, and estesaEstivale by those three and
        ' Non_Climatizzato. Both are reset per component.
        Dim capacita As Single
        Dim estesa As Single
        Dim descrizioneCorrente As String
        Dim estesaInvernale As Single = 0
        Dim estesaEstivale As Single = 0
        Dim nomeStrutturaEx As String
        Dim nomeStrutturaInt As String
        Dim capacitaInt As Single
        Dim estesaInt As Single
        Dim nomeStrutturaClim As String
        Dim capacitaClim As Single
        Dim estesaClim As Single
        Dim capacitaTerreno As Single
        Dim estesaTerreno As Single
        Dim nomeStrutturaSerra As String
        Dim capacitaSerra As Single
        Dim estesaSerra As Single

        ' One pass per Ambiente sibling. Each pass runs the five group scans in the fixed order
        ' Esterno, Non_Climatizzato, Climatizzato, Terreno, Serra_Solare, so new elements in xncta
        ' appear grouped that way within each Ambiente.
        Do While Not xnambiente Is Nothing

            ' First Elemento in this Ambiente's Esterno group, or Nothing when the group or its
            ' elements are absent, which skips the inner loop.
            xncomponente = xnambiente.FindChild("Elementi|Esterno|Elemento")

            Do While Not xncomponente Is Nothing
                ' AndAlso stops at the first failing test. The first two values come through
                ' XMLValueFromPath, while the acronym uses FindChild(...).Content, which needs
                ' Tipo_Di_Componente|Acronimo to be present because FindChild returns Nothing for
                ' a missing path. Example: a component with origin "da progetto" and acronym "op"
                ' passes under Option Compare Text.
                If XMLValueFromPath(xncomponente, "Tipo_Di_Componente|Descrizione") <> "Ponte termico" AndAlso
                XMLValueFromPath(xncomponente, "Origine_Dei_Dati|Descrizione") = "Da progetto" AndAlso
                xncomponente.FindChild("Tipo_Di_Componente|Acronimo").Content = "OP" Then
                    ' The structure code is the key for both the structure lookup and the per-CTA
                    ' area sum below.
                    idStruttura = xncomponente.FindChild("Codice_Struttura").Content


                    ' GetAttrValue gives the component's guid attribute, which is passed to
                    ' SommaSuperficiXCta together with the structure code.
                    guidCorrente = xncomponente.GetAttrValue("guid")
                    ' Both areas are cleared before the call because the branch below reads them
                    ' afterwards. If SommaSuperficiXCta added to them or left one untouched, a
                    ' value from the previous component would otherwise decide whether elements
                    ' are created.
                    estesaInvernale = 0
                    estesaEstivale = 0

                    ' Looks up the structure in the "Opachi" category. The new elements take their
                    ' Descrizione from nomeStrutturaEx and their Capacita from capacita as this
                    ' call leaves them. The area it leaves in estesa is replaced by the next
                    ' assignment.
                    RecuperaCTAdaStruttura(idStruttura, "Opachi", nomeStrutturaEx, capacita, estesa)

                    'controllo se la struttura e' divisa in cta
                    estesa = SommaSuperficiXCta("Esterno", guidCorrente, idStruttura, xntemp, estesaInvernale, estesaEstivale)
                    ' Three outcomes. Equal non-zero areas give one element; both zero give none;
                    ' different areas give a heating element for the winter area and a cooling
                    ' element for the summer area, each only if non-zero. Example: 20 and 20 give
                    ' one element of 20; 20 and 12 give a heating element of 20 and a cooling
                    ' element of 12; 0 and 12 give only the cooling element.
                    If estesaInvernale = estesaEstivale Then
                        ' Equal areas of zero mean neither season counted any surface for this
                        ' component, so nothing is added.
                        If estesaInvernale <> 0 Then
                            ' NewChild appends the new Elemento as the last child of xncta and
                            ' returns it so the lines below can fill it.
                            Dim xnc = xncta.NewChild("Elemento", "")
                            ' Each generated element gets its guid from common.getGUID, not the
                            ' source component's guid attribute.
                            xnc.AddAttribute("guid", common.getGUID)
                            ' Auto is set to "True" on every element this method creates.
                            xnc.NewChild("Auto", "True")

                            ' In the equal-area case the heating and cooling flags are copied as
                            ' text from the source component, so the single element keeps whatever
                            ' combination the component had. These FindChild calls need both
                            ' children to exist on the component.
                            xnc.NewChild("Riscaldamento", xncomponente.FindChild("Riscaldamento").Content)
                            xnc.NewChild("Raffrescamento", xncomponente.FindChild("Raffrescamento").Content)
                            ' Origine_Dei_Dati is always code 3 with description "Da progetto",
                            ' the same description the filter above requires on the source.
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            ' The integer 3 is converted to the string "3" when passed to
                            ' NewChild.
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaEx)
                            ' The area goes through LoadNum and then ReplaceComma and is stored as
                            ' element text. Here it is the winter area, which equals the summer
                            ' one in this branch.
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInvernale)))
                            ' Lato is fixed to code 1, "Interno", for every generated element.
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            ' Caratteristiche_Costruttive always gets the same five children
                            ' (Intonaco, Isolamento, Pareti_Esterne, Pavimento, Numero_Piani),
                            ' each with Codice "0" and an empty Descrizione. A change to this
                            ' block has to be repeated in all fifteen element builders of this
                            ' method.
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            ' Capacita is the whole value left by RecuperaCTAdaStruttura; it is
                            ' not scaled by the area.
                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacita)))
                        End If
                    Else
                        ' The areas differ, so the winter area gets its own element, provided it
                        ' is non-zero.
                        If estesaInvernale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            ' The flags are fixed here instead of copied: this element only heats,
                            ' whatever the source component says.
                            xnc.NewChild("Riscaldamento", "True")
                            xnc.NewChild("Raffrescamento", "False")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaEx)
                            ' Winter area only, e.g. 20 when winter is 20 and summer 12.
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInvernale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            ' Both split elements carry the full capacita; it is not divided
                            ' between the heating and cooling elements.
                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacita)))
                        End If

                        ' This test is separate from the winter one, so with winter 0 and summer
                        ' 12 only the cooling element is written.
                        If estesaEstivale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            ' Cooling-only flags, mirroring the heating-only element above.
                            xnc.NewChild("Riscaldamento", "False")
                            xnc.NewChild("Raffrescamento", "True")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaEx)
                            ' Summer area, e.g. 12 in the 20/12 case.
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaEstivale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacita)))
                        End If

                    End If
                End If
                ' NextSibling moves to the following sibling whatever its tag and returns Nothing
                ' after the last one, which ends the loop. Components that fail the filter also
                ' reach this line.
                xncomponente = xncomponente.NextSibling
            Loop


            ' Same scan for the Non_Climatizzato group; its elements take their description and
            ' capacity from nomeStrutturaInt and capacitaInt.
            xncomponente = xnambiente.FindChild("Elementi|Non_Climatizzato|Elemento")
            Do While Not xncomponente Is Nothing
                ' Unlike the Esterno filter, all three tests use FindChild(...).Content, so each
                ' of these paths must exist on every component in this group.
                If xncomponente.FindChild("Tipo_Di_Componente|Descrizione").Content <> "Ponte termico" AndAlso
                    xncomponente.FindChild("Origine_Dei_Dati|Descrizione").Content = "Da progetto" AndAlso
                    xncomponente.FindChild("Tipo_Di_Componente|Acronimo").Content = "OP" Then
                    ' Structure code for this group, kept in acronimoStruttura and used for both
                    ' calls below.
                    acronimoStruttura = xncomponente.FindChild("Codice_Struttura").Content

                    guidCorrente = xncomponente.GetAttrValue("guid")

                    ' areaNUMConGuidCorrente takes the winter role in this loop. It and
                    ' estesaEstivale are cleared for the same reason as in the Esterno loop.
                    areaNUMConGuidCorrente = 0
                    estesaEstivale = 0


                    ' Fills nomeStrutturaInt and capacitaInt; estesaInt is overwritten by the sum
                    ' that follows.
                    RecuperaCTAdaStruttura(acronimoStruttura, "Opachi", nomeStrutturaInt, capacitaInt, estesaInt)

                    'controllo se la struttura e' divisa in cta
                    estesaInt = SommaSuperficiXCta("Non_Climatizzato", guidCorrente, acronimoStruttura, xntemp, areaNUMConGuidCorrente, estesaEstivale)
                    ' Same three-way decision as the Esterno loop, with areaNUMConGuidCorrente as
                    ' the winter area. Equal non-zero areas give one element, zero gives none, and
                    ' differing areas give up to two.
                    If areaNUMConGuidCorrente = estesaEstivale Then
                        If areaNUMConGuidCorrente <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            ' Flags copied from the component, so Riscaldamento and Raffrescamento
                            ' must be present on it.
                            xnc.NewChild("Riscaldamento", xncomponente.FindChild("Riscaldamento").Content)
                            xnc.NewChild("Raffrescamento", xncomponente.FindChild("Raffrescamento").Content)
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaInt)
                            ' Stores areaNUMConGuidCorrente, which equals the summer area in this
                            ' branch.
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(areaNUMConGuidCorrente)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaInt)))
                        End If
                    Else
                        ' Heating-only element for areaNUMConGuidCorrente when the two areas
                        ' differ.
                        If areaNUMConGuidCorrente <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "True")
                            xnc.NewChild("Raffrescamento", "False")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaInt)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(areaNUMConGuidCorrente)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaInt)))
                        End If

                        ' Cooling-only element for the summer area, written even when the winter
                        ' area is zero.
                        If estesaEstivale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "False")
                            xnc.NewChild("Raffrescamento", "True")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaInt)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaEstivale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaInt)))
                        End If

                    End If
                End If
                ' Advances to the next sibling; Nothing ends the Non_Climatizzato scan.
                xncomponente = xncomponente.NextSibling
            Loop

            ' Scan of the Climatizzato group. It fills nomeStrutturaClim and capacitaClim and
            ' shares estesaInvernale and estesaEstivale with the other loops.
            xncomponente = xnambiente.FindChild("Elementi|Climatizzato|Elemento")
            Do While Not xncomponente Is Nothing
                If xncomponente.FindChild("Tipo_Di_Componente|Descrizione").Content <> "Ponte termico" AndAlso
                    xncomponente.FindChild("Origine_Dei_Dati|Descrizione").Content = "Da progetto" AndAlso
                    xncomponente.FindChild("Tipo_Di_Componente|Acronimo").Content = "OP" Then
                    ' nomeStruttura holds the component's Codice_Struttura text and is the key for
                    ' both calls below.
                    nomeStruttura = xncomponente.FindChild("Codice_Struttura").Content

                    guidCorrente = xncomponente.GetAttrValue("guid")
                    ' Reset so that values left by an earlier loop or the previous component
                    ' cannot reach the comparison below.
                    estesaInvernale = 0
                    estesaEstivale = 0

                    ' Description and capacity for Climatizzato elements; estesaClim is replaced
                    ' by the sum below.
                    RecuperaCTAdaStruttura(nomeStruttura, "Opachi", nomeStrutturaClim, capacitaClim, estesaClim)

                    'controllo se la struttura e' divisa in cta
                    estesaClim = SommaSuperficiXCta("Non_Climatizzato", guidCorrente, nomeStruttura, xntemp, estesaInvernale, estesaEstivale)
                    ' Same decision as before. Example: winter 15 and summer 15 give one element
                    ' of 15 with the component's own flags.
                    If estesaInvernale = estesaEstivale Then
                        If estesaInvernale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            ' Flags copied from the source component, so both children must exist.
                            xnc.NewChild("Riscaldamento", xncomponente.FindChild("Riscaldamento").Content)
                            xnc.NewChild("Raffrescamento", xncomponente.FindChild("Raffrescamento").Content)
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaClim)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInvernale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaClim)))
                        End If
                    Else
                        ' Heating-only element when the areas differ and the winter area is
                        ' non-zero.
                        If estesaInvernale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "True")
                            xnc.NewChild("Raffrescamento", "False")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaClim)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInvernale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaClim)))
                        End If

                        ' Cooling-only element, independent of the winter test.
                        If estesaEstivale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "False")
                            xnc.NewChild("Raffrescamento", "True")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaClim)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaEstivale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaClim)))
                        End If

                    End If
                End If
                ' Next Climatizzato sibling; Nothing ends the scan.
                xncomponente = xncomponente.NextSibling
            Loop

            ' Scan of the Terreno group. It differs from the others in its filter, its lookup
            ' category and the area written in the equal case.
            xncomponente = xnambiente.FindChild("Elementi|Terreno|Elemento")
            Do While Not xncomponente Is Nothing
                ' Here the acronym must be "PV" instead of "OP", and the lookup below uses the
                ' "Pavimenti" category.
                If xncomponente.FindChild("Tipo_Di_Componente|Descrizione").Content <> "Ponte termico" AndAlso
                    xncomponente.FindChild("Origine_Dei_Dati|Descrizione").Content = "Da progetto" AndAlso
                    xncomponente.FindChild("Tipo_Di_Componente|Acronimo").Content = "PV" Then
                    nomeStruttura = xncomponente.FindChild("Codice_Struttura").Content

                    guidCorrente = xncomponente.GetAttrValue("guid")
                    estesaInvernale = 0
                    estesaEstivale = 0

                    ' Fills descrizioneCorrente and capacitaTerreno; estesaTerreno is replaced by
                    ' the sum that follows.
                    RecuperaCTAdaStruttura(nomeStruttura, "Pavimenti", descrizioneCorrente, capacitaTerreno, estesaTerreno)

                    'controllo se la struttura e' divisa in cta
                    estesaTerreno = SommaSuperficiXCta("Terreno", guidCorrente, nomeStruttura, xntemp, estesaInvernale, estesaEstivale)
                    ' Same three-way decision, but the equal branch writes a different area.
                    If estesaInvernale = estesaEstivale Then
                        If estesaInvernale <> 0 Then
                            ' The winter area is set to 1 before the element is built, so the
                            ' single element's Superficie comes from LoadNum(1) whatever the
                            ' summed area was. Example: winter 30 and summer 30 still store the
                            ' result for 1. The reset at the start of each later component keeps
                            ' this 1 from reaching later decisions.
                            estesaInvernale = 1
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            ' Flags copied from the source component, as in the other equal
                            ' branches.
                            xnc.NewChild("Riscaldamento", xncomponente.FindChild("Riscaldamento").Content)
                            xnc.NewChild("Raffrescamento", xncomponente.FindChild("Raffrescamento").Content)
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", descrizioneCorrente)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInvernale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaTerreno)))
                        End If
                    Else
                        ' The unequal branch stores the real winter area, unlike the equal branch
                        ' above.
                        If estesaInvernale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "True")
                            xnc.NewChild("Raffrescamento", "False")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", descrizioneCorrente)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInvernale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaTerreno)))
                        End If

                        ' Cooling-only element with the real summer area.
                        If estesaEstivale <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "False")
                            xnc.NewChild("Raffrescamento", "True")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", descrizioneCorrente)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaEstivale)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaTerreno)))
                        End If

                    End If
                End If
                ' Next Terreno sibling; Nothing ends the scan.
                xncomponente = xncomponente.NextSibling
            Loop

            ' Scan of the Serra_Solare group. It uses locals declared inside the loop instead of
            ' the shared area variables.
            xncomponente = xnambiente.FindChild("Elementi|Serra_Solare|Elemento")
            Do While Not xncomponente Is Nothing
                If xncomponente.FindChild("Tipo_Di_Componente|Descrizione").Content <> "Ponte termico" AndAlso
                    xncomponente.FindChild("Origine_Dei_Dati|Descrizione").Content = "Da progetto" AndAlso
                    xncomponente.FindChild("Tipo_Di_Componente|Acronimo").Content = "OP" Then
                    ' The structure code goes into idStruttura, also used by the Esterno loop. It
                    ' is reassigned before each use, so no value carries over.
                    idStruttura = xncomponente.FindChild("Codice_Struttura").Content

                    ' strGuid takes the place of guidCorrente in this loop.
                    Dim strGuid As String = xncomponente.GetAttrValue("guid")
                    ' A Dim with an initializer inside the loop body runs on every iteration, so
                    ' both areas start at 0 for each component without an explicit reset.
                    Dim estesaInv As Single = 0
                    Dim estesaEst As Single = 0


                    ' Fills nomeStrutturaSerra and capacitaSerra from the "Opachi" category, as
                    ' for Esterno.
                    RecuperaCTAdaStruttura(idStruttura, "Opachi", nomeStrutturaSerra, capacitaSerra, estesaSerra)

                    'controllo se la struttura e' divisa in cta
                    estesaSerra = SommaSuperficiXCta("Esterno", strGuid, idStruttura, xntemp, estesaInv, estesaEst)
                    ' Same three-way decision on estesaInv and estesaEst.
                    If estesaInv = estesaEst Then
                        If estesaInv <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            ' Flags copied from the component, which must carry both children.
                            xnc.NewChild("Riscaldamento", xncomponente.FindChild("Riscaldamento").Content)
                            xnc.NewChild("Raffrescamento", xncomponente.FindChild("Raffrescamento").Content)
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaSerra)
                            ' Winter area, equal to the summer one in this branch.
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInv)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaSerra)))
                        End If
                    Else
                        ' Heating-only element for the winter area when the areas differ.
                        If estesaInv <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "True")
                            xnc.NewChild("Raffrescamento", "False")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaSerra)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaInv)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaSerra)))
                        End If

                        ' Cooling-only element for the summer area, independent of the winter
                        ' test.
                        If estesaEst <> 0 Then
                            Dim xnc = xncta.NewChild("Elemento", "")
                            xnc.AddAttribute("guid", common.getGUID)
                            xnc.NewChild("Auto", "True")

                            xnc.NewChild("Riscaldamento", "False")
                            xnc.NewChild("Raffrescamento", "True")
                            Dim xnodo As Chilkat.Xml = xnc.NewChild("Origine_Dei_Dati", "")
                            xnodo.NewChild("Codice", 3)
                            xnodo.NewChild("Descrizione", "Da progetto")
                            xnc.NewChild("Codice_Struttura", xncomponente.FindChild("Codice_Struttura").Content)
                            xnc.NewChild("Descrizione", nomeStrutturaSerra)
                            xnc.NewChild("Superficie", ReplaceComma(LoadNum(estesaEst)))
                            Dim xnlato As Chilkat.Xml = xnc.NewChild("Lato", "")
                            xnlato.NewChild("Codice", "1")
                            xnlato.NewChild("Descrizione", "Interno")
                            Dim xncc As Chilkat.Xml = xnc.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnitem As Chilkat.Xml = xncc.NewChild("Intonaco", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Isolamento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pareti_Esterne", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Pavimento", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")
                            xnitem = xncc.NewChild("Numero_Piani", "")
                            xnitem.NewChild("Codice", "0")
                            xnitem.NewChild("Descrizione", "")

                            xnc.NewChild("Capacita", ReplaceComma(LoadNum(capacitaSerra)))
                        End If

                    End If
                End If
                ' Next Serra_Solare sibling; Nothing ends the last group scan for this Ambiente.
                xncomponente = xncomponente.NextSibling
            Loop
            ' Moves to the next Ambiente; NextSibling gives Nothing after the last one, which ends
            ' the method. All group cursors are found again from the new Ambiente, so nothing from
            ' this pass's inner loops is reused.
            xnambiente = xnambiente.NextSibling
        Loop


    End Sub

End Module
