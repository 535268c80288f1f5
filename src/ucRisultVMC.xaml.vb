' Fills a WPF FlexGrid with ventilation results read from the calculation result XML, and exports
' that grid to a PDF on request. When the grid loads, it takes the result tree, shows the
' processing date, narrows the tree to the buildings node and calls caricaDati, which builds the
' rows from top to bottom through the shared pointer field. caricaEstrazImmis adds the detail
' block for one extraction or supply node. Rows are GroupRows whose Level sets their depth in the
' outline, and each row has fifteen columns: label, unit, one single value, then twelve values in
' columns 3 to 14. Stampa exports the grid as it stands after loading, and Option Compare Text
' makes this file's string comparisons, such as the tag and id checks, ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Chilkat
Imports C1.WPF.FlexGrid
Imports C1.WPF.Pdf

Partial Public Class ucRisultVMC

    ''' <summary>
    ''' Shared between the grid's Loaded handler and caricaDati. The handler points it at the
    ''' Edifici node and caricaDati may move it on to the first building, so it must be set before
    ''' caricaDati runs.
    ''' </summary>
    Private xmlRisultati As New Chilkat.Xml

    ''' <summary>
    ''' Runs when the grid itself loads. The grid stays hidden unless the whole chain of result
    ''' nodes is found, so a project without results shows at most the date label.
    ''' </summary>
    Private Sub grdVMC_Loaded(sender As Object, e As RoutedEventArgs) Handles grdVMC.Loaded

        ' Hidden first, so any branch below that finds nothing leaves the grid collapsed instead
        ' of showing an empty table.
        grdVMC.Visibility = Windows.Visibility.Collapsed

        ' Only the presence of the project tree is checked here; the data actually read comes from
        ' the result tree in xmlResP.
        If Not mFunctionXml.xmlPrj Is Nothing Then
            'carica e mostra solo risultati zone
            xmlRisultati = mFunctionXml.xmlResP
            If Not xmlRisultati Is Nothing Then
                ' The date is read from the result root before the pointer is moved down, because
                ' after the next step the field no longer points at the root.
                labData.Content = xmlRisultati.GetChildContent("Data_Elaborazione")
                ' Narrows to the Edifici node through a pipe-separated path; a Nothing result
                ' leaves the grid hidden.
                xmlRisultati = mFunctionXml.XMLPointerToPath(xmlRisultati, "Calcolo_11300|Edifici")
                If Not xmlRisultati Is Nothing Then
                    caricaDati()
                    grdVMC.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets the height of the first column-header row once the whole control has loaded.
    ''' </summary>
    Private Sub ucRisultVMC_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        grdVMC.ColumnHeaders.Rows(0).Height = 30
    End Sub

    ''' <summary>
    ''' Cancelling every selection change keeps the grid from highlighting cells, so it works as a
    ''' display-only table.
    ''' </summary>
    Private Sub grdVMC_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdVMC.SelectionChanging
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Builds all grid rows in a fixed order. First comes a supply-flow summary with one row per
    ''' zone and a total. Then, for each Zona under the ventilation requirement, it adds a header, a
    ''' heating block (extraction and supply nodes, heat recovery unit, battery requirement) and a
    ''' cooling block. Each block is added only when its XML node is found, so missing data shortens
    ''' the table. Rows are appended in document order, and a row's children are the rows that
    ''' follow it with a higher Level.
    ''' </summary>
    Private Sub caricaDati()

        Dim xNode, zNode, nr0, zr0, tVNode, xr0 As Xml
        ' Unit shown beside each zone's flow and beside the total.
        Dim umPortata As String = "[m³/h]"
        Dim valN, sumEst As Double
        Dim row As GroupRow
        Dim nTipo As String

        ' When the pointer is still on the Edifici node it moves to the first child, so only the
        ' first building's results are shown.
        If xmlRisultati.Tag = "Edifici" Then
            xmlRisultati = xmlRisultati.FirstChild
        End If
        ' Scambi_Termici must exist; without it the method collapses the grid and adds no rows at
        ' all.
        tVNode = mFunctionXml.XMLPointerToPath(xmlRisultati, "Scambi_Termici")
        If tVNode Is Nothing Then
            grdVMC.Visibility = Windows.Visibility.Collapsed
            Exit Sub
        End If

        ' Level-0 blue header for the supply-flow section. The remaining columns get empty
        ' strings, as on every text-only row below.
        row = New GroupRow()
        grdVMC.Rows.Add(row)
        row.Background = Brushes.Blue
        row.Foreground = Brushes.White
        row.Level = 0
        row(0) = "Portata effettiva immissione"
        row(1) = ""
        row(2) = ""
        row(3) = ""
        row(4) = ""
        row(5) = ""
        row(6) = ""
        row(7) = ""
        row(8) = ""
        row(9) = ""
        row(10) = ""
        row(11) = ""
        row(12) = ""
        row(13) = ""
        row(14) = ""

        sumEst = 0
        ' Walks every child of Zone in sibling order, whatever its tag, reading its id and the
        ' Qve_sup value under Riscaldamento.
        zNode = tVNode.FindChild("Zone").FirstChild
        Do Until zNode Is Nothing
            row = New GroupRow()
            grdVMC.Rows.Add(row)
            row.Level = 1
            row(0) = zNode.GetAttrValue("id")
            row(1) = umPortata
            valN = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(zNode, "Riscaldamento|Qve_sup"))
            ' N03 gives three decimals using the current culture's separators, so 12.5 is shown as
            ' 12.500.
            row(2) = valN.ToString("N03")
            row(3) = ""
            row(4) = ""
            row(5) = ""
            row(6) = ""
            row(7) = ""
            row(8) = ""
            row(9) = ""
            row(10) = ""
            row(11) = ""
            row(12) = ""
            row(13) = ""
            row(14) = ""

            ' Running total for the Totale row; zones of 120.5 and 80 give 200.500.
            sumEst = sumEst + valN

            zNode = zNode.NextSibling

        Loop

        ' The total row appears only when the sum is positive, so with no zones, or only zero
        ' flows, the section ends after its header.
        If sumEst > 0 Then
            row = New GroupRow()
            grdVMC.Rows.Add(row)
            row.Level = 1
            row(0) = "Totale"
            row(1) = umPortata
            valN = mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(zNode, "Riscaldamento|Qve_sup"))
            ' The displayed total comes from sumEst, not from valN.
            row(2) = sumEst.ToString("N03")
            row(3) = ""
            row(4) = ""
            row(5) = ""
            row(6) = ""
            row(7) = ""
            row(8) = ""
            row(9) = ""
            row(10) = ""
            row(11) = ""
            row(12) = ""
            row(13) = ""
            row(14) = ""
        End If

        If Not tVNode Is Nothing Then
            ' nr0 starts at the first Zona under Fabbisogno_Termico|Ventilazione and then steps
            ' through all the siblings that follow it.
            nr0 = mFunctionXml.XMLPointerToPath(xmlRisultati, "Fabbisogno_Termico|Ventilazione|Zona")
            Do Until nr0 Is Nothing
                ' A Zona element without children gets no header and no heating block.
                If nr0.NumChildren > 0 Then
                    row = New GroupRow()
                    grdVMC.Rows.Add(row)
                    row.Background = Brushes.Gray
                    row.Foreground = Brushes.White
                    row.Level = 0
                    ' A Zona whose id is missing or empty is labelled Edificio.
                    If nr0.GetAttrValue("id") <> "" Then
                        row(0) = nr0.GetAttrValue("id")
                    Else
                        row(0) = "Edificio"
                    End If
                    row(1) = ""
                    row(2) = ""
                    row(3) = ""
                    row(4) = ""
                    row(5) = ""
                    row(6) = ""
                    row(7) = ""
                    row(8) = ""
                    row(9) = ""
                    row(10) = ""
                    row(11) = ""
                    row(12) = ""
                    row(13) = ""
                    row(14) = ""

                    '*****************riscaldamento VMC*******************************
                    row = New GroupRow()
                    grdVMC.Rows.Add(row)
                    ' Red level-1 row that opens the heating sub-section of this Zona.
                    row.Foreground = Brushes.Red
                    row.Level = 1
                    row(0) = "Riscaldamento"
                    row(1) = ""
                    row(2) = ""
                    row(3) = ""
                    row(4) = ""
                    row(5) = ""
                    row(6) = ""
                    row(7) = ""
                    row(8) = ""
                    row(9) = ""
                    row(10) = ""
                    row(11) = ""
                    row(12) = ""
                    row(13) = ""
                    row(14) = ""

                    '***************estrazione / immissione****************
                    For i = 1 To 2
                        ' With i = 1 the loop handles Estrazione and with i = 2 Immissione. Both
                        ' use the same row layout and differ only in the XML path.
                        nTipo = IIf(i = 1, "Estrazione", "Immissione")
                        xNode = mFunctionXml.XMLPointerToPath(nr0, "Riscaldamento|" + nTipo)
                        ' A missing Estrazione or Immissione node skips its header and its detail
                        ' rows entirely.
                        If Not xNode Is Nothing Then
                            row = New GroupRow()
                            grdVMC.Rows.Add(row)
                            row.Level = 2
                            row(0) = nTipo
                            row(1) = ""
                            row(2) = ""
                            row(3) = ""
                            row(4) = ""
                            row(5) = ""
                            row(6) = ""
                            row(7) = ""
                            row(8) = ""
                            row(9) = ""
                            row(10) = ""
                            row(11) = ""
                            row(12) = ""
                            row(13) = ""
                            row(14) = ""

                            ' Starts from the Node element that SearchForTag returns under xNode
                            ' and then walks its siblings. The Tag check skips siblings with other
                            ' tags.
                            xr0 = xNode.SearchForTag(xNode, "Node")
                            Do Until xr0 Is Nothing
                                If xr0.Tag = "Node" Then
                                    caricaEstrazImmis(xr0)
                                    ' Node children are followed two levels down. Each one found
                                    ' adds its own block through caricaEstrazImmis at the same
                                    ' grid levels, so the nesting is flattened into a list in
                                    ' visiting order. For example, Node A with children B and C,
                                    ' where B has child D, gives blocks A, B, D, C.
                                    If xr0.HasChildWithTag("Node") Then
                                        Dim xr1 = xr0.SearchForTag(xr0, "Node")
                                        Do Until xr1 Is Nothing
                                            If xr1.Tag = "Node" Then
                                                caricaEstrazImmis(xr1)
                                                If xr1.HasChildWithTag("Node") Then
                                                    Dim xr2 = xr1.SearchForTag(xr1, "Node")
                                                    Do Until xr2 Is Nothing
                                                        If xr2.Tag = "Node" Then caricaEstrazImmis(xr2)
                                                        xr2 = xr2.NextSibling
                                                    Loop
                                                    xr2 = Nothing
                                                End If
                                            End If
                                            xr1 = xr1.NextSibling
                                        Loop
                                        xr1 = Nothing
                                    End If
                                End If
                                xr0 = xr0.NextSibling
                            Loop
                        End If
                    Next

                    '***************recuperatore****************
                    xNode = mFunctionXml.XMLPointerToPath(nr0, "Riscaldamento|Recuperatore")
                    ' The recovery block needs the Recuperatore node to have children, since it
                    ' reads Rendimento, T_in_ext and T_out_re from them.
                    If Not xNode Is Nothing AndAlso xNode.NumChildren > 0 Then
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 2
                        row(0) = "Recuperatore"
                        row(1) = ""
                        row(2) = ""
                        row(3) = ""
                        row(4) = ""
                        row(5) = ""
                        row(6) = ""
                        row(7) = ""
                        row(8) = ""
                        row(9) = ""
                        row(10) = ""
                        row(11) = ""
                        row(12) = ""
                        row(13) = ""
                        row(14) = ""

                        '***************eta****************
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 3
                        row(0) = "Rendimento"
                        row(1) = ""
                        ' The efficiency is taken from the text content of the Rendimento child,
                        ' not from an attribute.
                        valN = mGlobalFunctions.LoadNum(xNode.FindChild("Rendimento").Content)
                        row(2) = valN.ToString("N03")
                        row(3) = ""
                        row(4) = ""
                        row(5) = ""
                        row(6) = ""
                        row(7) = ""
                        row(8) = ""
                        row(9) = ""
                        row(10) = ""
                        row(11) = ""
                        row(12) = ""
                        row(13) = ""
                        row(14) = ""

                        '**********************temperature recuperatore (in/out)*******************************
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 3
                        row(0) = "Ɵ<sub>in,ext</sub>"
                        row(1) = "[°C]"
                        row(2) = ""
                        zr0 = xNode.FindChild("T_in_ext")
                        ' Attribute i-1 goes to column i+2, so the first attribute of T_in_ext
                        ' fills column 3 and the twelfth fills column 14. Values are read by
                        ' position, not by attribute name.
                        For i = 1 To 12
                            valN = mGlobalFunctions.LoadNum(zr0.GetAttributeValue(i - 1))
                            row(i + 2) = valN.ToString("N02")
                        Next
                        '----------------
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 3
                        row(0) = "Ɵ<sub>out,re</sub>"
                        row(1) = "[°C]"
                        row(2) = ""
                        zr0 = xNode.FindChild("T_out_re")
                        For i = 1 To 12
                            valN = mGlobalFunctions.LoadNum(zr0.GetAttributeValue(i - 1))
                            row(i + 2) = valN.ToString("N02")
                        Next
                    End If

                    '***************fabbisogno termico batteria****************
                    xNode = mFunctionXml.XMLPointerToPath(nr0, "Riscaldamento|Qve_vmc")
                    ' The heating battery requirement is shown only when Qve_vmc exists under
                    ' Riscaldamento.
                    If Not xNode Is Nothing Then
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 2
                        row(0) = "Fabbisogno di energia termica della batteria"
                        row(1) = "[kWh]"
                        row(2) = ""

                        For i = 1 To 12
                            ' Each value is divided by 1000 and shown with no decimals, so 12345.6
                            ' is displayed as 12.
                            valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1)) / 1000
                            row(i + 2) = valN.ToString("N00")
                        Next
                    End If

                End If

                '*************** raffrescamento  vmc ****************
                row = New GroupRow()
                grdVMC.Rows.Add(row)
                ' This header sits outside the children check, so it is added for each Zona
                ' sibling, including childless ones. Its rows then follow whatever rows were added
                ' before.
                row.Foreground = Brushes.Blue
                row.Level = 1
                row(0) = "Raffrescamento"
                row(1) = ""
                row(2) = ""
                row(3) = ""
                row(4) = ""
                row(5) = ""
                row(6) = ""
                row(7) = ""
                row(8) = ""
                row(9) = ""
                row(10) = ""
                row(11) = ""
                row(12) = ""
                row(13) = ""
                row(14) = ""

                If Not tVNode Is Nothing Then
                    '**********************umidità specifica aria esterna*******************************
                    xNode = mFunctionXml.XMLPointerToPath(nr0, "Raffrescamento|Umidita_specifica")
                    If Not xNode Is Nothing Then
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 2
                        row(0) = "Umidità specifica aria esterna"
                        row(1) = "[g/kg]"
                        row(2) = ""

                        For i = 1 To 12
                            valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1))
                            row(i + 2) = valN.ToString("N04")
                        Next
                    End If

                    '**********************entalpia aria esterna*******************************
                    xNode = mFunctionXml.XMLPointerToPath(nr0, "Raffrescamento|Entalpia_aria_esterna")
                    If Not xNode Is Nothing Then
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 2
                        row(0) = "Entalpia dell'aria esterna"
                        row(1) = "[KJ/kg]"
                        row(2) = ""

                        For i = 1 To 12
                            valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1))
                            row(i + 2) = valN.ToString("N04")
                        Next
                    End If

                    '**********************fabbisogno specifico orario*******************************
                    xNode = mFunctionXml.XMLPointerToPath(nr0, "Raffrescamento|Fabbisogno_specifico_orario")
                    If Not xNode Is Nothing Then
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 2
                        row(0) = "Fabbisogno specifico orario"
                        row(1) = "[KJ/kg]"
                        row(2) = ""

                        For i = 1 To 12
                            valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1))
                            row(i + 2) = valN.ToString("N04")
                        Next
                    End If

                    '*************** raffrescamento  vmc ****************
                    xNode = mFunctionXml.XMLPointerToPath(nr0, "Raffrescamento|Qve_vmc")
                    If Not xNode Is Nothing Then
                        row = New GroupRow()
                        grdVMC.Rows.Add(row)
                        row.Level = 2
                        row(0) = "Fabbisogno di energia termica della batteria"
                        row(1) = "[kWh]"
                        row(2) = ""

                        For i = 1 To 12
                            valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1)) / 1000
                            row(i + 2) = valN.ToString("N00")
                        Next
                    End If
                End If
                ' Advances to the next sibling whatever its tag; the loop ends when there is none.
                nr0 = nr0.NextSibling
            Loop

        End If

        ' The cell factory is assigned only after all rows exist.
        grdVMC.CellFactory = New TreeCellFactory()
        xr0 = Nothing
        nr0 = Nothing
        zr0 = Nothing
        xNode = Nothing
        tVNode = Nothing
        zNode = Nothing

    End Sub

    ''' <summary>
    ''' Adds one detail block for an extraction or supply Node: a level-3 row with the node's id,
    ''' then level-4 rows for flow, mass losses and three temperature series. The level-4 rows
    ''' belong to the level-3 row because they are appended right after it.
    ''' </summary>
    Private Sub caricaEstrazImmis(xNode0 As Xml)

        Dim xNode As Xml
        Dim row As GroupRow
        Dim valN As Double
        Dim row0 As GroupRow

        row0 = New GroupRow()
        grdVMC.Rows.Add(row0)
        row0.Level = 3
        row0(0) = xNode0.GetAttrValue("id")
        row0(1) = ""
        row0(2) = ""
        row0(3) = ""
        row0(4) = ""
        row0(5) = ""
        row0(6) = ""
        row0(7) = ""
        row0(8) = ""
        row0(9) = ""
        row0(10) = ""
        row0(11) = ""
        row0(12) = ""
        row0(13) = ""
        row0(14) = ""

        '***************portata****************
        row = New GroupRow()
        grdVMC.Rows.Add(row)
        row.Level = 4
        row(0) = "Portata"
        row(1) = "[m³/h]"
        ' The flow comes from the node's own QV attribute, shown with three decimals.
        valN = mGlobalFunctions.LoadNum(xNode0.GetAttrValue("QV"))
        row(2) = valN.ToString("N03")
        row(3) = ""
        row(4) = ""
        row(5) = ""
        row(6) = ""
        row(7) = ""
        row(8) = ""
        row(9) = ""
        row(10) = ""
        row(11) = ""
        row(12) = ""
        row(13) = ""
        row(14) = ""

        '***************eventuale perdita massa****************
        row = New GroupRow()
        grdVMC.Rows.Add(row)
        row.Level = 4
        row(0) = "Perdite di massa"
        row(1) = "[m³/h]"
        ' Mass losses come from Qex_pm, shown with four decimals in the same unit as the flow.
        valN = mGlobalFunctions.LoadNum(xNode0.GetAttrValue("Qex_pm"))
        row(2) = valN.ToString("N04")
        row(3) = ""
        row(4) = ""
        row(5) = ""
        row(6) = ""
        row(7) = ""
        row(8) = ""
        row(9) = ""
        row(10) = ""
        row(11) = ""
        row(12) = ""
        row(13) = ""
        row(14) = ""

        '***************temperature****************
        row = New GroupRow()
        grdVMC.Rows.Add(row)
        row.Level = 4
        row(0) = "Ɵ<sub>in</sub>"
        row(1) = "[°C]"
        row(2) = ""
        ' When Tin is missing, the row keeps its label and unit and the twelve value cells stay
        ' empty.
        xNode = xNode0.FindChild("Tin")
        If Not xNode Is Nothing Then
            For i = 1 To 12
                valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1))
                row(i + 2) = valN.ToString("N02")
            Next
        Else
            row(3) = ""
            row(4) = ""
            row(5) = ""
            row(6) = ""
            row(7) = ""
            row(8) = ""
            row(9) = ""
            row(10) = ""
            row(11) = ""
            row(12) = ""
            row(13) = ""
            row(14) = ""
        End If

        row = New GroupRow()
        grdVMC.Rows.Add(row)
        row.Level = 4
        row(0) = "Ɵ<sub>surduct</sub>"
        row(1) = "[°C]"
        row(2) = ""
        ' The Tsurduct series fills columns 3 to 14 in the same way as Tin.
        xNode = xNode0.FindChild("Tsurduct")
        For i = 1 To 12
            valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1))
            row(i + 2) = valN.ToString("N02")
        Next

        row = New GroupRow()
        grdVMC.Rows.Add(row)
        row.Level = 4
        row(0) = "Ɵ<sub>out</sub>"
        row(1) = "[°C]"
        row(2) = ""
        xNode = xNode0.FindChild("Tout")
        ' Same fallback as Tin: a missing Tout leaves the value cells empty.
        If Not xNode Is Nothing Then
            For i = 1 To 12
                valN = mGlobalFunctions.LoadNum(xNode.GetAttributeValue(i - 1))
                row(i + 2) = valN.ToString("N02")
            Next
        Else
            row(3) = ""
            row(4) = ""
            row(5) = ""
            row(6) = ""
            row(7) = ""
            row(8) = ""
            row(9) = ""
            row(10) = ""
            row(11) = ""
            row(12) = ""
            row(13) = ""
            row(14) = ""
        End If

        ' Collapsed after its detail rows are added, so only the id row shows until the user
        ' expands it.
        row0.IsCollapsed = True

        xNode = Nothing

    End Sub

    ''' <summary>
    ''' Asks for a target file, renders the grid into a landscape PDF and writes it. Cancelling the
    ''' dialog does nothing.
    ''' </summary>
    Public Sub Stampa()

        ' Setting up SaveFileDialog
        Dim sfdSave As New Microsoft.Win32.SaveFileDialog
        sfdSave.FileName = "Risultati VMC" ' default file name
        sfdSave.Filter = "PDF files (*.pdf)|*.pdf" ' filter files by extension
        ' ShowDialog returns a nullable Boolean whose Value is True only when the user confirms
        ' the save.
        Dim result As Boolean? = sfdSave.ShowDialog()

        ' If the user clicks the save button, then set a wait cursor,
        ' create and save a pdf, and restore the cursor to normal
        If result.Value Then
            ' OverrideCursor sets the wait cursor for the whole application. It is reset at the
            ' end, including after a failed write, because that error is caught below.
            System.Windows.Input.Mouse.OverrideCursor = Cursors.Wait

            Dim outputFile As New C1PdfDocument
            outputFile.Landscape = True
            ' No compression is applied, so the file holds the uncompressed page content.
            outputFile.Compression = C1.WPF.Pdf.CompressionLevel.NoCompression

            ' PageWidth scaling fits the grid's width to the page, and the title is stored as the
            ' document title.
            Dim opts = New PdfExportOptions With {
            .Margin = New System.Windows.Thickness(16),
            .ScaleMode = ScaleMode.PageWidth,
            .DocumentTitle = "Risultati VMC"
        }

            ' Renders the grid's rows into the PDF document using the options above, before any
            ' file is opened.
            GridExport.RenderGrid(outputFile, grdVMC, opts)

            ' Write document
            Dim fileStream As System.IO.Stream = Nothing
            Try
                ' OpenFile opens the chosen file for writing. A failure here or in Save is
                ' reported in a message box with the exception text, and Finally closes the stream
                ' in either case.
                fileStream = sfdSave.OpenFile()
                If fileStream IsNot Nothing Then
                    outputFile.Save(fileStream)
                End If
            Catch ex As Exception
                MessageBox.Show("Problema sul file. Errore originale: " & ex.Message)
            Finally
                If fileStream IsNot Nothing Then
                    fileStream.Close()
                End If
            End Try

            System.Windows.Input.Mouse.OverrideCursor = Nothing

        End If

    End Sub

End Class
