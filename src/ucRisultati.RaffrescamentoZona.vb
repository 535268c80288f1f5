Imports System.Windows.Automation.Peers
Imports System.Windows.Media
Imports C1.WPF.FlexGrid


Partial Public Class ucRisultati

    ''' <summary>
    ''' Appends one zone's cooling-season rows to the grid chosen by tipoRisult: 0 real, 1
    ''' reference, 2 standard reference. Rows are only appended and never cleared here, so two calls
    ''' on the same grid without clearing it first repeat every row. If any level up to
    ''' Raffrescamento is missing, no rows are added at all.
    ''' </summary>
    Private Sub caricaDatiRaffrescamentoZona(tipoRisult As Integer)
        ' xmlZona moves twice, from the matched Zona to its Raffrescamento child, once under
        ' Scambi_Termici and again under Energia_Termica_Utile_Effettiva. xmlEdif holds the Zone
        ' container first and the energy container later. xmlEdifici ends up on the matched
        ' building, and xmlContenuto keeps the zone node so Cm can be read after xmlZona has moved
        ' down.
        Dim xmlEdifici, xmlEdif, xmlZona, xmlContenuto As Chilkat.Xml

        ' tipoRisult must be 0, 1 or 2. The same value picks both the results node here and the
        ' target grid in every row block below, and the two mappings must stay in step.
        Select Case tipoRisult
            ' The real building's results sit under the Calcolo_11300 child of xmlResP. The method
            ' assigns the field xmlRisultati rather than a local, so the chosen node stays
            ' available to other members of the class.
            Case 0 ' reale
                xmlRisultati = mFunctionXml.xmlResP.FindChild("Calcolo_11300")
            ' Both reference cases read from the same xmlResPEr root and differ only in the child
            ' tag they look up, so the node shapes below must match for all three results trees.
            Case 1 ' rif
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento")
            ' The standard reference uses the Edificio_Riferimento_Standard child of the same root
            ' as case 1, so cases 1 and 2 can only be told apart by this tag.
            Case 2 ' standard
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento_Standard")
        End Select

            ' If xmlRisultati has no Edifici child, nothing below runs and no grid is touched.
            xmlEdifici = mFunctionXml.XMLPointerToPath(xmlRisultati, "Edifici")

            ' The checks below are nested one inside another. A missing node at any level skips
            ' every remaining row, including the Qc rows at the end, and the method then reaches
            ' the cleanup lines without touching a grid.
            If Not xmlEdifici Is Nothing Then
                ' xmlEdifici now points at the one Edificio whose id equals guidEdif, no longer at
                ' the Edifici container. It is read again near the end for
                ' Energia_Termica_Utile_Effettiva, so it must keep this value through the whole
                ' method.
                xmlEdifici = xmlEdifici.GetChildWithAttr("Edificio", "id", guidEdif)

                ' Rows are produced only when tipoSel is 1. With any other value, or when no
                ' building matches, the method adds nothing to the grid.
                If Not xmlEdifici Is Nothing AndAlso tipoSel = 1 Then
                    ' The path has two levels, Scambi_Termici and then Zone, resolved from the
                    ' matched building. xmlEdif keeps this Zone container until it is reassigned
                    ' near the end to the Energia_Termica_Utile_Effettiva node of the same
                    ' building.
                    xmlEdif = mFunctionXml.XMLPointerToPath(xmlEdifici, "Scambi_Termici|Zone")

                    ' Without the Zone container there is no zone to match, so the method adds no
                    ' rows at all.
                    If Not xmlEdif Is Nothing Then
                        ' xmlMese holds the monthly node for the row being built. Each row
                        ' reassigns it through FindChild and tests it for Nothing before reading
                        ' any attribute.
                        Dim xmlMese As Chilkat.Xml
                        ' stUM is the unit label written into column 3 of every energy row. It is
                        ' set once before the first row, so all those rows show the same unit.
                        Dim stUM As String
                        ' cFattore is a Single. Dividing a Double by it widens 3.6F to about
                        ' 3.5999999, so 36 / cFattore is a hair above 10, and N02 still shows
                        ' 10.00.
                        Dim cFattore As Single
                        ' has_VMC relies on the Boolean default of False. Only the Qve_vmc row can
                        ' set it, and only the Qnd_eff row reads it.
                        Dim has_VMC As Boolean

                        ' The zone is picked by guidZona. When no Zona carries that guid, the
                        ' method adds no rows.
                        xmlZona = xmlEdif.GetChildWithAttr("Zona", "guid", guidZona)

                        ' Zones are matched on their guid attribute against the guidZona field, so
                        ' the caller must set guidZona before calling, as well as guidEdif,
                        ' tipoSel and umSel.
                        If Not xmlZona Is Nothing Then
                            ' xmlZona is about to move down to its Raffrescamento child.
                            ' xmlContenuto keeps the zone node because Cm is read from the zone
                            ' itself, not from Raffrescamento.
                            xmlContenuto = xmlZona
                            ' From here on xmlZona is the cooling node of the zone, and every
                            ' FindChild below except Cm searches its children.
                            xmlZona = xmlZona.GetChildWithTag("Raffrescamento")

                            ' The zone may exist without cooling data. In that case neither the
                            ' heat-exchange rows nor the Qc rows are added.
                            If Not xmlZona Is Nothing Then
                                ' lstStringhe carries the twelve month texts of the row being
                                ' built. It is replaced, never cleared, so each row starts from a
                                ' new list.
                                Dim lstStringhe As List(Of String)
                                ' nRiga is the visible row number in column 0. It is local to this
                                ' call, so each call numbers its rows from 1 whatever the grid
                                ' already holds.
                                Dim nRiga As Integer

                                ' This new object is never read. The first FindChild replaces it
                                ' before any attribute is accessed.
                                xmlMese = New Chilkat.Xml
                                ' [MJ] and a factor of 1 are the defaults, so the stored energy
                                ' values are displayed unchanged unless umSel asks for kWh.
                                stUM = "[MJ]"
                                cFattore = 1
                                lstStringhe = New List(Of String)
                                ' Starting at 1 makes Htradj row 1 and Qnd row 26. Qnd_eff takes
                                ' 27 when it is shown, and the two Qc rows then take 28 and 29,
                                ' otherwise 27 and 28.
                                nRiga = 1

                                ' When umSel is 1, every row that shows stUM is divided by 3.6 and
                                ' labelled [kWh]. Any other value keeps the factor at 1 and the
                                ' label at [MJ]. For example, a stored 36 shows as 10.00 under
                                ' [kWh] and as 36.00 under [MJ].
                                If umSel = 1 Then
                                    ' 3.6 is the number of megajoules in one kilowatt-hour, so
                                    ' dividing a value stored in MJ by it gives kWh.
                                    cFattore = 3.6
                                    stUM = "[kWh]"
                                End If

                                ' Each row is added to its grid before its cells are filled. The
                                ' same three-way Select repeats for every row and must keep the
                                ' same mapping as the one at the top.
                                Dim row As C1.WPF.FlexGrid.Row = New C1.WPF.FlexGrid.Row
                                ' If tipoRisult is outside 0 to 2, no Case matches and the row is
                                ' added to no grid, but its cells are still filled on a row that
                                ' never appears.
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        ' grdReale receives the rows for the real building,
                                        ' matching Case 0 of the first Select.
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        ' grdRif receives the reference-building rows, matching
                                        ' Case 1 of the first Select.
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        ' grdRifStandard receives the standard-reference rows,
                                        ' matching Case 2 of the first Select.
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                ' Unlike repPDC and repSolareTermico, this method adds no grey
                                ' header row and numbers its rows from its own counter rather than
                                ' from a ByRef idx.
                                row.Background = Brushes.White
                                ' Column layout for every row: 0 is the row number, 1 the
                                ' description, 2 the symbol with <sub> markup, 3 the unit, 4 a
                                ' single or annual value, and 5 to 16 the twelve months.
                                row(0) = nRiga.ToString
                                ' Column 1 holds the Italian row caption. The symbol in column 2
                                ' carries <sub> markup, which is stored in the cell as plain text.
                                row(1) = "Coefficiente globale di scambio termico per trasmissione"
                                row(2) = "H<sub>tr,adj</sub>"
                                ' Heat transfer coefficients use the fixed unit [W/K], not stUM,
                                ' because they are not energies and are never converted.
                                row(3) = "[W/K]"
                                ' Column 4 stays empty for every monthly row in the heat-exchange
                                ' block. Only Cm and the two Qc rows put a value there.
                                row(4) = ""
                                ' The preset holds thirteen empty strings, but only indexes 0 to
                                ' 11 are read below. When the child node is absent, the row keeps
                                ' all twelve month cells blank and still takes its row number.
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' FindChild looks among the direct children of the Raffrescamento
                                ' node, so a monthly node stored at any other level is not found.
                                xmlMese = xmlZona.FindChild("Htradj")

                                ' A present node replaces the blanks with exactly twelve values,
                                ' read by attribute position 0 to 11. Its first twelve attributes
                                ' map in order onto month columns 5 to 16.
                                If Not xmlMese Is Nothing Then
                                    ' The blank preset is replaced by an empty list that the loop
                                    ' fills with exactly twelve entries, so indexes 0 to 11 exist
                                    ' in either case.
                                    lstStringhe = New List(Of String)

                                    ' The twelve attributes are taken in document order. A node
                                    ' with its attributes in a different order shifts every month
                                    ' into the wrong column.
                                    For nMese As Integer = 0 To 11
                                        ' H values are in W/K and are never divided by cFattore.
                                        ' ToString("N02") applies the current culture's group and
                                        ' decimal separators, so the cells hold locale-formatted
                                        ' text, not numbers.
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N02"))
                                    Next
                                End If

                                ' Cells 5 to 16 receive list items 0 to 11, so month index nMese
                                ' always lands in column nMese + 5. For example, the seventh
                                ' month, index 6, goes to column 11.
                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                ' nRiga starts at 1 and increases after every row, whether or not
                                ' its node was found, so fixed rows always keep the same numbers.
                                nRiga += 1
                                ' A new Row object is made for each line, and the previous one
                                ' stays in its grid. Adding the row before filling it follows the
                                ' same pattern as in repPDC.
                                row = New C1.WPF.FlexGrid.Row
                                ' This Select repeats the tipoRisult mapping from the first row.
                                ' Every copy must send the row to the same grid, or one table
                                ' would end up with rows from two result types.
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                ' The number is written after nRiga was incremented at the end of
                                ' the previous row, so this ventilation coefficient row is always
                                ' number 2.
                                row(0) = nRiga.ToString
                                row(1) = "Coefficiente globale di scambio termico per ventilazione"
                                row(2) = "H<sub>ve, adj</sub>"
                                row(3) = "[W/K]"
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Hveadj is read exactly like Htradj: two decimals and no division
                                ' by cFattore, since its unit is also [W/K].
                                xmlMese = xmlZona.FindChild("Hveadj")

                                If Not xmlMese Is Nothing Then
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N02"))
                                    Next
                                End If

                                ' The month cells come from lstStringhe, which holds either the
                                ' twelve blanks or the twelve formatted values of the node.
                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                ' From here on, every energy row follows one shape: blank preset,
                                ' FindChild, twelve formatted months divided by cFattore, then the
                                ' twelve cells.
                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico per trasmissione con l'ambiente esterno"
                                row(2) = "Q<sub>d</sub>"
                                ' stUM makes this the first row whose unit label follows umSel,
                                ' either [MJ] or [kWh].
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qd is the first monthly node whose values are divided by
                                ' cFattore before formatting.
                                xmlMese = xmlZona.FindChild("Qd")

                                If Not xmlMese Is Nothing Then
                                    ' totale is declared inside the If, so each row gets a fresh
                                    ' variable set to zero. Rows never share a running sum.
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        ' The sum is built from the undivided values returned by
                                        ' LoadNum. The column 4 of this row is still left empty.
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        ' Only the displayed text is divided. A stored 7.2 shows
                                        ' as 2.00 when umSel is 1 and as 7.20 otherwise.
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                ' With umSel set to 1, a stored month of 18 is written as 5.00.
                                ' With any other umSel value it is written as 18.00.
                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                ' Row 4 follows; the fixed rows keep numbers 1 to 26 whichever of
                                ' their nodes are present.
                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico per trasmissione con il terreno"
                                row(2) = "Q<sub>g</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qg is the ground transmission term, handled exactly like Qd,
                                ' including the cFattore division.
                                xmlMese = xmlZona.FindChild("Qg")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                ' Missing Qg data still yields row 4 with a caption, a unit and
                                ' twelve empty month cells.
                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico per trasmissione con ambienti non climatizzati"
                                row(2) = "Q<sub>u</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qu covers transmission towards unconditioned spaces and uses the
                                ' same unit conversion as the rows above.
                                xmlMese = xmlZona.FindChild("Qu")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico per trasmissione con zone climatizzate a temperatura diversa"
                                row(2) = "Q<sub>a</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qa covers transmission towards conditioned zones at a different
                                ' temperature and is the sixth fixed row.
                                xmlMese = xmlZona.FindChild("Qa")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico per ventilazione"
                                row(2) = "Q<sub>ve</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qve is the total ventilation flow. It is displayed independently
                                ' of Qve_vmc, which is read in the next row.
                                xmlMese = xmlZona.FindChild("Qve")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico per ventilazione meccanica"
                                row(2) = "Q<sub>ve,vmc</sub>"
                                ' This mechanical ventilation row is always added, even when
                                ' has_VMC ends up False. Only the Qnd_eff row further down depends
                                ' on it.
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qve_vmc is both displayed and tested. Its raw monthly sum
                                ' decides whether the extra Qnd_eff row appears.
                                xmlMese = xmlZona.FindChild("Qve_vmc")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        ' The sum uses the undivided stored values, so the has_VMC
                                        ' threshold does not depend on umSel.
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                    ' has_VMC becomes True only when the raw Qve_vmc months add up
                                    ' to more than zero. It stays False if the node is absent, all
                                    ' zeros or sums to a negative value, and then the Qnd_eff row
                                    ' below is skipped. This row must therefore stay ahead of that
                                    ' check.
                                    If totale > 0 Then has_VMC = True
                                End If

                                ' When Qve_vmc is missing, the month cells stay blank and has_VMC
                                ' keeps its default value of False.
                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                ' Rows 9 to 11 hold the extra infrared flux towards the sky, split
                                ' into opaque, transparent and unconditioned-space components.
                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Extra flusso termico per radiazione infrarossa verso la volta celeste (opachi)"
                                row(2) = ""
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qxs_OP supplies the opaque component. Its symbol cell is left
                                ' empty, so only the caption identifies the row.
                                xmlMese = xmlZona.FindChild("Qxs_OP")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Extra flusso termico per radiazione infrarossa verso la volta celeste (trasparenti)"
                                row(2) = ""
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qxs_TR supplies the transparent component and is converted with
                                ' the same cFattore as the other energy rows.
                                xmlMese = xmlZona.FindChild("Qxs_TR")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Extra flusso termico per radiazione infrarossa verso la volta celeste (da NC)"
                                row(2) = ""
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qxs_U supplies the component that comes through unconditioned
                                ' spaces. It is the last of the three infrared rows.
                                xmlMese = xmlZona.FindChild("Qxs_U")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico prodotto da sorgenti di calore interne"
                                row(2) = "Q<sub>int</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qint holds internal gains, row 12, divided by cFattore like the
                                ' other energies.
                                xmlMese = xmlZona.FindChild("Qint")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Flusso termico prodotto da sorgenti di calore interne (da NC)"
                                row(2) = "Q<sub>int,u</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qint_U holds internal gains coming from unconditioned spaces and
                                ' is shown as row 13.
                                xmlMese = xmlZona.FindChild("Qint_U")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Apporti solari su componenti opachi"
                                row(2) = "Q<sub>sol,op</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qsol_OP holds solar gains on opaque components, the first of
                                ' three solar rows numbered 14 to 16.
                                xmlMese = xmlZona.FindChild("Qsol_OP")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Apporti solari su componenti trasparenti"
                                row(2) = "Q<sub>sol,w</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qsol_TR holds solar gains through transparent components and is
                                ' shown as row 15.
                                xmlMese = xmlZona.FindChild("Qsol_TR")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Apporti solari su componenti trasparenti (da NC)"
                                row(2) = "Q<sub>sol,w,u</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qsol_U holds solar gains through transparent components of
                                ' unconditioned spaces and is shown as row 16.
                                xmlMese = xmlZona.FindChild("Qsol_U")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Capacità termica"
                                row(2) = ""
                                ' The thermal capacity row always shows [kJ/K]. Its unit does not
                                ' follow umSel.
                                row(3) = "[kJ/K]"
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Cm is read from the zone node, not from Raffrescamento. Reading
                                ' it from xmlZona here would find nothing, or a different node.
                                xmlMese = xmlContenuto.FindChild("Cm")

                                ' When Cm is missing, column 4 stays empty and the month cells
                                ' keep the preset blanks, so the row looks the same apart from the
                                ' value.
                                If Not xmlMese Is Nothing Then
                                    ' The month list is rebuilt with twelve blanks because Cm has
                                    ' no monthly values, and the loop after the If still needs
                                    ' indexes 0 to 11.
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        ' Twelve Add calls here give exactly the count that the
                                        ' cell loop reads.
                                        lstStringhe.Add("")
                                    Next

                                    ' Capacity is a single value. Attribute index 1 goes into
                                    ' column 4, the twelve month cells stay blank, and the value
                                    ' is never divided by cFattore.
                                    row(4) = LoadNum(xmlMese.GetAttributeValue(1)).ToString("N00")
                                End If

                                ' For Cm this loop writes twelve empty strings, so the row never
                                ' shows monthly figures.
                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Costante di tempo"
                                row(2) = "τ"
                                row(3) = "[h]"
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Tau is read from the Raffrescamento node, unlike Cm, which is
                                ' read from the zone node above it.
                                xmlMese = xmlZona.FindChild("Tau")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        ' Tau is in hours and is shown as stored, with two
                                        ' decimals and no unit conversion.
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Giorni attivazione"
                                row(2) = ""
                                row(3) = ""
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Giorni_Attivazione holds the activation days per month. N00
                                ' shows a stored 30.6 as 31.
                                xmlMese = xmlZona.FindChild("Giorni_Attivazione")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        ' Day counts are shown with no decimals and are never
                                        ' converted.
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N00"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Giorni attivazione effettivi"
                                row(2) = ""
                                row(3) = ""
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' The effective activation days come from a separate node,
                                ' Giorni_Attivazione_Eff, and are formatted the same way as the
                                ' row above.
                                xmlMese = xmlZona.FindChild("Giorni_Attivazione_Eff")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N00"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Totale guadagni"
                                row(2) = "Q<sub>gn</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qgn holds total gains per month and is shown as row 21,
                                ' converted by cFattore.
                                xmlMese = xmlZona.FindChild("Qgn")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Totale dispersioni"
                                row(2) = "Q<sub>ht</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qht holds total losses per month and is shown as row 22, with
                                ' the same conversion as Qgn.
                                xmlMese = xmlZona.FindChild("Qht")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Rapporto apporti/dispersioni"
                                row(2) = "ƴ"
                                row(3) = ""
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Gamma is shown as stored. In an en-US culture a stored 0.5
                                ' appears as 0.5000.
                                xmlMese = xmlZona.FindChild("Gamma")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        ' Ratios and utilisation factors have no unit. They are
                                        ' shown with four decimals and never divided by cFattore.
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N04"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Fattore di utilizzazione delle dispersioni termiche"
                                row(2) = "ɳ<sub>ls</sub>"
                                row(3) = ""
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Etagn is shown as row 24 with four decimals and no unit.
                                xmlMese = xmlZona.FindChild("Etagn")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N04"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Fattore di utilizzazione delle dispersioni termiche effettive"
                                ' This row shares its caption's symbol with the previous row, so
                                ' the caption text is the only thing that tells the two apart.
                                row(2) = "ɳ<sub>ls</sub>"
                                row(3) = ""
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Etagn_eff holds the effective utilisation factor, read from its
                                ' own node and formatted like Etagn.
                                xmlMese = xmlZona.FindChild("Etagn_eff")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add(LoadNum(xmlMese.GetAttributeValue(nMese)).ToString("N04"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next

                                nRiga += 1
                                row = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0 ' reale
                                        grdReale.Rows.Add(row)
                                    Case 1 ' rif
                                        grdRif.Rows.Add(row)
                                    Case 2 ' rif standard
                                        grdRifStandard.Rows.Add(row)
                                End Select

                                row.Background = Brushes.White
                                row(0) = nRiga.ToString
                                row(1) = "Fabbisogno ideale di energia termica"
                                row(2) = "Q<sub>nd</sub>"
                                row(3) = stUM
                                row(4) = ""
                                lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                ' Qnd is the last fixed row, always number 26, and its values are
                                ' converted by cFattore like the other energies.
                                xmlMese = xmlZona.FindChild("Qnd")

                                If Not xmlMese Is Nothing Then
                                    Dim totale As Double

                                    totale = 0
                                    lstStringhe = New List(Of String)

                                    For nMese As Integer = 0 To 11
                                        totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                        lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                    Next
                                End If

                                For nMese As Integer = 0 To 11
                                    row(nMese + 5) = lstStringhe(nMese)
                                Next
                                ' After this increment nRiga is 27, which the optional Qnd_eff row
                                ' or else the first Qc row takes.
                                nRiga += 1

                                ' se dissipazioni vmc --> aggiungo riga fabbisogno in presenza di vmc
                                If has_VMC Then
                                    ' The VMC row is built only inside this If, so with has_VMC
                                    ' False neither a row nor a number is used.
                                    row = New C1.WPF.FlexGrid.Row
                                    Select Case tipoRisult
                                        Case 0 ' reale
                                            grdReale.Rows.Add(row)
                                        Case 1 ' rif
                                            grdRif.Rows.Add(row)
                                        Case 2 ' rif standard
                                            grdRifStandard.Rows.Add(row)
                                    End Select

                                    row.Background = Brushes.White
                                    row(0) = nRiga.ToString
                                    row(1) = "Fabbisogno ideale di energia termica in presenza di VMC"
                                    row(2) = "Q<sub>nd</sub>"
                                    row(3) = stUM
                                    row(4) = ""
                                    lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                    ' This row appears only when the Qve_vmc sum was positive.
                                    ' When it is added, every later row number moves up by one.
                                    xmlMese = xmlZona.FindChild("Qnd_eff")

                                    ' Even with has_VMC True, a missing Qnd_eff node still leaves
                                    ' a numbered row with blank month cells.
                                    If Not xmlMese Is Nothing Then
                                        Dim totale As Double

                                        totale = 0
                                        lstStringhe = New List(Of String)

                                        For nMese As Integer = 0 To 11
                                            totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                            lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese)) / cFattore).ToString("N02"))
                                        Next
                                    End If

                                    For nMese As Integer = 0 To 11
                                        row(nMese + 5) = lstStringhe(nMese)
                                    Next
                                    ' This increment is reached only when the VMC row was added,
                                    ' which shifts the following Qc rows up by one.
                                    nRiga += 1
                                End If

                                ' This reads from the building node, not from Scambi_Termici, and
                                ' reuses xmlEdif for the second path. The block sits inside the
                                ' Raffrescamento check of the heat-exchange branch, so the Qc rows
                                ' appear only when that zone's heat-exchange cooling data also
                                ' exists.
                                xmlEdif = mFunctionXml.XMLPointerToPath(xmlEdifici, "Energia_Termica_Utile_Effettiva")

                                ' Energia_Termica_Utile_Effettiva is looked up under the building
                                ' matched earlier. If it is missing, the method ends after the
                                ' heat-exchange rows.
                                If Not xmlEdif Is Nothing Then
                                    ' Zones are matched on the "guid" attribute here, as in
                                    ' Scambi_Termici, while buildings are matched on "id".
                                    xmlZona = xmlEdif.GetChildWithAttr("Zona", "guid", guidZona)

                                    ' The same guidZona picks the zone a second time, this time
                                    ' inside the energy container.
                                    If Not xmlZona Is Nothing Then
                                        ' Only the Raffrescamento child of that zone is used, so
                                        ' data for other services under the same zone is ignored
                                        ' here.
                                        xmlZona = xmlZona.GetChildWithTag("Raffrescamento")

                                        If Not xmlZona Is Nothing Then
                                            ' The Qc rows are added to the grid with the same
                                            ' three-way mapping as every row above.
                                            row = New C1.WPF.FlexGrid.Row
                                            Select Case tipoRisult
                                                Case 0 ' reale
                                                    grdReale.Rows.Add(row)
                                                Case 1 ' rif
                                                    grdRif.Rows.Add(row)
                                                Case 2 ' rif standard
                                                    grdRifStandard.Rows.Add(row)
                                            End Select

                                            row.Background = Brushes.White
                                            row(0) = nRiga.ToString
                                            row(1) = "Fabbisogno ideale di energia termica utile"
                                            row(2) = "Q<sub>c</sub>"
                                            ' This block does not follow umSel. The unit is always
                                            ' [Wh] and the values are shown without dividing by
                                            ' cFattore, even when the rows above are labelled
                                            ' [MJ].
                                            row(3) = "[Wh]"
                                            row(4) = ""
                                            lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                            ' Qc is read from the energy container's
                                            ' Raffrescamento node, not from the one under
                                            ' Scambi_Termici.
                                            xmlMese = xmlZona.FindChild("Qc")

                                            If Not xmlMese Is Nothing Then
                                                Dim totale As Double

                                                totale = 0
                                                lstStringhe = New List(Of String)

                                                ' The twelve raw monthly values are summed here, and
                                                ' the total becomes column 4 after the loop.
                                                For nMese As Integer = 0 To 11
                                                    totale += LoadNum(xmlMese.GetAttributeValue(nMese))
                                                    ' N00 shows a stored 12,345.4 Wh as 12,345 in en-US,
                                                    ' with no division by cFattore.
                                                    lstStringhe.Add((LoadNum(xmlMese.GetAttributeValue(nMese))).ToString("N00"))
                                                Next

                                                ' Column 4 receives the annual total of the raw
                                                ' monthly Wh values. It stays blank when the Qc node
                                                ' is missing.
                                                row(4) = totale.ToString("N00")
                                            End If

                                            For nMese As Integer = 0 To 11
                                                row(nMese + 5) = lstStringhe(nMese)
                                            Next

                                            nRiga += 1
                                            ' The kWh row comes right after the Wh row so both
                                            ' views of Qc sit together in the grid.
                                            row = New C1.WPF.FlexGrid.Row
                                            Select Case tipoRisult
                                                Case 0 ' reale
                                                    grdReale.Rows.Add(row)
                                                Case 1 ' rif
                                                    grdRif.Rows.Add(row)
                                                Case 2 ' rif standard
                                                    grdRifStandard.Rows.Add(row)
                                            End Select

                                            row.Background = Brushes.White
                                            row(0) = nRiga.ToString
                                            ' Caption and symbol are left empty, so this row reads
                                            ' as a continuation of the Wh row above it.
                                            row(1) = ""
                                            row(2) = ""
                                            row(3) = "[KWh]"
                                            row(4) = ""
                                            lstStringhe = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

                                            ' The same Qc node is read a second time for the kWh
                                            ' row, which always directly follows the Wh row.
                                            xmlMese = xmlZona.FindChild("Qc")

                                            ' When Qc is missing, this row also keeps blank month
                                            ' cells and an empty column 4, matching the Wh row.
                                            If Not xmlMese Is Nothing Then
                                                Dim totale As Double

                                                totale = 0
                                                lstStringhe = New List(Of String)

                                                For nMese As Integer = 0 To 11
                                                    ' Each month is divided by 1000 and rounded before
                                                    ' it is added, so the kWh total is the sum of
                                                    ' rounded months rather than the rounded annual sum.
                                                    ' Math.Round defaults to banker's rounding. Two
                                                    ' months of 1400 Wh give 1 + 1 = 2, while 2800 /
                                                    ' 1000 would round to 3. A month of 2500 Wh shows as
                                                    ' 2 and one of 3500 Wh shows as 4.
                                                    totale += Math.Round(LoadNum(xmlMese.GetAttributeValue(nMese)) / 1000, 0)
                                                    ' This uses the same rounded value as the sum above.
                                                    ' A month of 12,345 Wh is 12.345 kWh and is shown as
                                                    ' 12.
                                                    lstStringhe.Add((Math.Round(LoadNum(xmlMese.GetAttributeValue(nMese)) / 1000, 0)).ToString("N00"))
                                                Next

                                                ' This total can differ from the Wh total above
                                                ' divided by 1000, because it adds monthly figures
                                                ' that were already rounded.
                                                row(4) = totale.ToString("N00")
                                            End If

                                            ' The twelve rounded kWh figures fill columns 5 to 16,
                                            ' directly under the matching Wh months.
                                            For nMese As Integer = 0 To 11
                                                row(nMese + 5) = lstStringhe(nMese)
                                            Next

                                            ' nRiga is not read after this point, so this last
                                            ' increment only keeps the numbering pattern.
                                            nRiga += 1
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    End If
                End If
            End If

            ' Only the local node references are cleared here. xmlRisultati is a field, so it
            ' still points at the selected results node after the method returns.
            xmlContenuto = Nothing
            ' xmlZona is cleared whether it was last on a zone, on a Raffrescamento node or
            ' already Nothing.
            xmlZona = Nothing
            ' xmlEdif may still hold the Zone container or the energy container, depending on how
            ' far the method got.
            xmlEdif = Nothing
            ' xmlEdifici is cleared last. Up to here it has been the matched building, or Nothing
            ' when no building matched.
            xmlEdifici = Nothing




    End Sub

End Class
