Imports System.Windows
Imports System.Windows.Media
Imports System.Printing
Imports C1.WPF.Pdf


Partial Public Class ucRisultati
    Inherits System.Windows.Controls.UserControl

#Region "Variabili"

#End Region

#Region "Metodi Pubblici"

#Region "Riscaldamento"

    ''' <summary>
    ''' Appends the heating results of one zone to the grid chosen by tipoRisult. Building, zone,
    ''' view and units come from guidEdif, guidZona, tipoSel and umSel. Rows are only ever appended
    ''' and never cleared, so calling this twice on the same grid repeats the whole block. Column 0
    ''' holds the running row number, 1 the description, 2 the symbol with &lt;sub&gt; markup, 3 the
    ''' unit, 4 a single value or yearly total, and 5 to 16 the twelve monthly values.
    ''' </summary>
    Private Sub caricaDatiRiscaldamentoZona(ByVal tipoRisult As Integer)

        ' Only 0, 1 and 2 are handled. The same value picks the grid for every row below, so the
        ' XML root and the target grid stay paired: 0 reads Calcolo_11300 into grdReale, 1 and 2
        ' read the two reference variants into grdRif and grdRifStandard.
        Select Case tipoRisult
            ' Case 0 reads the root held in xmlResP, while cases 1 and 2 both read from xmlResPEr
            ' and differ only in the child tag. xmlRisultati is not declared in this method, so
            ' the root assigned here outlives the call, and it is the starting point for the
            ' Edifici lookup below.
            Case 0
                ' FindChild looks up the Calcolo_11300 child by tag. When that child is absent,
                ' xmlRisultati becomes Nothing, and that Nothing is what gets passed to
                ' XMLPointerToPath for the Edifici path.
                xmlRisultati = mFunctionXml.xmlResP.FindChild("Calcolo_11300")
            ' Cases 1 and 2 read the same xmlResPEr tree. Later the same numbers send rows to
            ' grdRif and grdRifStandard. Swapping the two tag names here would fill each reference
            ' grid with the other variant's data.
            Case 1
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento")
            ' Edificio_Riferimento_Standard sits next to Edificio_Riferimento under one root.
            ' Whatever the variant, the rest of the method walks the same Edifici, Scambi_Termici
            ' and Energia_Termica_Utile_Effettiva paths.
            Case 2
                xmlRisultati = mFunctionXml.xmlResPEr.FindChild("Edificio_Riferimento_Standard")
        End Select

        ' If the selected root has no Edifici, no rows are added and only the locals are cleared.
        Dim xmlEdifici As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xmlRisultati, "Edifici")
        ' xmlScambiTerm is used for two branches of the same building. It first holds
        ' Scambi_Termici|Zone for the exchange rows. Only after all of those rows are added is it
        ' reassigned to Energia_Termica_Utile_Effettiva for the Wh rows.
        Dim xmlScambiTerm As Chilkat.Xml
        ' xmlZona is narrowed step by step: first the Zona node, then its Riscaldamento child,
        ' then the Zona and Riscaldamento under the second branch. Any code that needs the Zona
        ' node after narrowing must keep its own reference, as xmlCapTerm does for Cm.
        Dim xmlZona As Chilkat.Xml

        ' Every later lookup is nested inside this check and the ones below it, so the method has
        ' a single path out. When any level is missing, control falls through to the clearing of
        ' the locals at the end, without throwing.
        If xmlEdifici IsNot Nothing Then

            ' From here on xmlEdifici is the single building whose id equals guidEdif, no longer
            ' the Edifici list. The later Energia_Termica_Utile_Effettiva lookup also starts from
            ' this building.
            xmlEdifici = xmlEdifici.GetChildWithAttr("Edificio", "id", guidEdif)
            ' Nothing is added unless the building is found and tipoSel is 1; any other tipoSel
            ' leaves the grid untouched.
            If xmlEdifici IsNot Nothing AndAlso tipoSel = 1 Then

                ' The zone is looked up under the Scambi_Termici|Zone path of the selected
                ' building only; a result without that path adds no rows.
                xmlScambiTerm = mFunctionXml.XMLPointerToPath(xmlEdifici, "Scambi_Termici|Zone")

                ' A building with no Scambi_Termici|Zone path adds no rows at all. That holds even
                ' when its Energia_Termica_Utile_Effettiva branch has data, because that branch is
                ' only read from inside this check.
                If xmlScambiTerm IsNot Nothing Then

                    ' SearchForAttribute looks below Zone for a Zona tag whose guid matches
                    ' guidZona. The later lookup under Energia_Termica_Utile_Effettiva uses
                    ' GetChildWithAttr, which checks direct children only.
                    xmlZona = xmlScambiTerm.SearchForAttribute(xmlScambiTerm, "Zona", "guid", guidZona)

                    ' The zone must be found under Scambi_Termici. If guidZona matches nothing
                    ' there, the Wh rows from the other branch are not shown either, even when
                    ' that branch has a matching Zona.
                    If xmlZona IsNot Nothing Then

                        ' Keep the Zona node itself before xmlZona is narrowed to its
                        ' Riscaldamento child. Cm is read from the zone node, not from
                        ' Riscaldamento, at the capacity row.
                        Dim xmlCapTerm As Chilkat.Xml = xmlZona
                        ' All monthly reads up to the Qnd rows come from this Riscaldamento node;
                        ' a zone without it adds no rows at all.
                        xmlZona = xmlZona.GetChildWithTag("Riscaldamento")

                        ' Once past this check, the 21 rows from Htradj to Qnd are always
                        ' appended, whatever children Riscaldamento actually has. The block
                        ' therefore grows to 21, 22, 25 or 26 rows, depending on VMC and on the
                        ' second branch.
                        If xmlZona IsNot Nothing Then

                            ' xmlDati is replaced by each FindChild call, so every row sees only
                            ' its own node, or Nothing.
                            Dim xmlDati As New Chilkat.Xml
                            ' Energy rows labelled with um are divided by valUm. With umSel other
                            ' than 1, the stored value is shown as is under [MJ]. With umSel = 1
                            ' it is divided by 3.6 under [kWh], so a stored 36 shows as 36.00 or as
                            ' 10.00.
                            Dim um As String = "[MJ]"
                            ' valUm is a Single. In each division below, the Double returned by
                            ' LoadNum is divided by it, and the Double result is then formatted:
                            ' N02 for most energy rows, N00 for Qnd_eff.
                            Dim valUm As Single = 1
                            ' vals is rebuilt for every row and only read at indexes 0 to 11.
                            ' Every path that assigns it must leave at least twelve entries, or
                            ' the copy loop into columns 5 to 16 would go out of range.
                            Dim vals As New List(Of String)
                            ' row is local and restarts at 1 on every call, so column 0 does not
                            ' continue from rows already in the grid. A full run numbers Htradj to
                            ' Qnd as 1 to 21. Qnd_eff takes 22 when VMC is present, and the four
                            ' Wh rows take 23 to 26, or 22 to 25 without VMC.
                            Dim row As Integer = 1

                            ' Only umSel = 1 switches units; any other value keeps [MJ] and a
                            ' divisor of 1.
                            If umSel = 1 Then
                                ' One kWh is 3.6 MJ, so dividing a value shown as MJ by 3.6 gives
                                ' kWh. For example, a stored 360 shows as 360.00 [MJ] with any
                                ' other umSel and as 100.00 [kWh] with umSel = 1.
                                valUm = 3.6
                                um = "[kWh]"
                            End If

                            ' Every row below follows the same pattern: create it, append it to
                            ' the grid picked by tipoRisult, then fill its cells by column index.
                            Dim r As New C1.WPF.FlexGrid.Row
                            ' Each of these Select Case blocks repeats the choice made at the top
                            ' of the method. To support another result type, add a case to the
                            ' first Select Case and to every one of these blocks. Otherwise rows
                            ' are still built and filled but attached to no grid.
                            Select Case tipoRisult
                                ' Case 0 sends rows to grdReale, which matches the Calcolo_11300
                                ' root chosen at the top. The numbering here and there must stay
                                ' in step.
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            ' The row is filled after it has been added to the grid. r still
                            ' refers to that same Row object, so the cell assignments that follow
                            ' land in the grid row.
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Coefficiente globale di scambio termico per trasmissione"
                            r(2) = "H<sub>tr, adj</sub>"
                            ' Because this unit label is fixed, the first two rows read the same
                            ' whichever unit umSel selects. Only rows labelled with um follow the
                            ' MJ or kWh choice.
                            r(3) = "[W/K]"
                            ' Column 4 stays blank for rows that only have monthly values.
                            r(4) = ""

                            ' Thirteen blank placeholders keep vals(j) indexable for j from 0 to
                            ' 11 when the node is missing. The month cells then come out empty
                            ' instead of failing. Only the first twelve entries are ever read.
                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' FindChild replaces xmlDati on each lookup. The New Chilkat.Xml
                            ' created at its declaration is overwritten here before it is ever
                            ' read.
                            xmlDati = xmlZona.FindChild("Htradj")
                            If xmlDati IsNot Nothing Then
                                vals = New List(Of String)
                                ' Attributes are read by position, not by name: the first twelve
                                ' attributes of the node, in order, fill columns 5 to 16. H values
                                ' are in W/K and are not divided by valUm.
                                For i As Integer = 0 To 11
                                    ' N02 uses the current culture's group and decimal separators.
                                    ' For example, 1234.5 becomes 1,234.50 in an English culture.
                                    ' Values with more decimals are rounded for display only.
                                    vals.Add(mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)).ToString("N02"))
                                Next
                            End If
                            ' Column j + 5 takes vals(j), so the first attribute lands in column 5
                            ' and the twelfth in column 16. Changing the first month column means
                            ' changing this offset in every row.
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            ' row counts only the rows actually added, so the numbers in column 0
                            ' stay consecutive even when the VMC row is skipped.
                            row += 1

                            ' A new Row is created for each line. The previous r already sits in
                            ' the grid with its cells filled, so pointing the variable at a new
                            ' object leaves that row untouched.
                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Coefficiente globale di scambio termico per ventilazione"
                            r(2) = "H<sub>ve, adj</sub>"
                            r(3) = "[W/K]"
                            r(4) = ""

                            ' The placeholder list is recreated here rather than reused, because
                            ' vals may still hold the twelve Htradj strings from the row above.
                            ' Without this reset, a missing Hveadj node would show the Htradj
                            ' values again.
                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Hveadj follows the Htradj row: twelve W/K values, two decimals, no
                            ' unit scaling.
                            xmlDati = xmlZona.FindChild("Hveadj")
                            If xmlDati IsNot Nothing Then
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    vals.Add(mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            ' row advances after every row, whether or not its node was found. A
                            ' missing node still takes a number and shows blank months, so the
                            ' numbering stays fixed for a given VMC state.
                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico per trasmissione con l'ambiente esterno"
                            r(2) = "Q<sub>d</sub>"
                            ' The unit label and the divisor were both set from umSel in the same
                            ' If block. So for every row labelled with um, the label matches the
                            ' scale of the numbers shown.
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Energy rows from here to Qsol_U divide each stored month by valUm
                            ' and show two decimals.
                            xmlDati = xmlZona.FindChild("Qd")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    ' With umSel = 1, a stored 7.2 gives 7.2 / 3.6 = 2.00. With
                                    ' umSel = 0, the same value is divided by 1 and shows as 7.20.
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico per trasmissione con il terreno"
                            r(2) = "Q<sub>g</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qg and each row after it read their own tag with FindChild on the
                            ' same Riscaldamento node. A node of that name placed under any other
                            ' parent is not picked up.
                            xmlDati = xmlZona.FindChild("Qg")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico per trasmissione con ambienti non climatizzati"
                            r(2) = "Q<sub>u</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qu follows the same reading and scaling as Qd and Qg. If its node is
                            ' missing, the row still appears with its description and unit but
                            ' with empty month cells.
                            xmlDati = xmlZona.FindChild("Qu")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico per trasmissione con zone climatizzate a temperatura diversa"
                            r(2) = "Q<sub>a</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qa is read the same way. The four transmission rows Qd, Qg, Qu and
                            ' Qa stay separate lines, and the grid shows no combined transmission
                            ' figure.
                            xmlDati = xmlZona.FindChild("Qa")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico per ventilazione"
                            r(2) = "Q<sub>ve</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qve is the zone's ventilation flow. The mechanical part follows in
                            ' its own row from Qve_vmc, and the two are not added together
                            ' anywhere in this method.
                            xmlDati = xmlZona.FindChild("Qve")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico per ventilazione meccanica"
                            r(2) = "Q<sub>ve,vmc</sub>"
                            r(3) = um
                            r(4) = ""

                            ' vmcpres must be known before the Qnd rows, because it decides
                            ' whether the Qnd_eff row is appended at all.
                            Dim vmcpres As Boolean = False

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' The Qve_vmc row fills its month cells like the other energy rows.
                            ' Its node is also the only input to vmcpres, so removing or renaming
                            ' this tag changes the layout further down.
                            xmlDati = xmlZona.FindChild("Qve_vmc")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next

                                ' The VMC flag is set only when the raw Qve_vmc months sum to more
                                ' than zero, before any unit division. A missing Qve_vmc node,
                                ' all-zero months or a negative sum leave it False. That drops the
                                ' Qnd_eff row further down and moves every later row number down
                                ' by one.
                                If tempSom > 0 Then
                                    ' For example, eleven zero months and one month of 12.5 sum to
                                    ' 12.5, so the flag is set. Months of 5 and −5 sum to 0, and
                                    ' the flag stays False.
                                    vmcpres = True
                                End If
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Extra flusso termico per radiazione infrarossa verso la volta celeste (opachi)"
                            ' The three infrared rows leave the symbol column empty, so only their
                            ' descriptions tell them apart in the grid.
                            r(2) = ""
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qxs_OP, Qxs_TR and Qxs_U are each read into their own row. The grid
                            ' lists the three parts side by side without summing them.
                            xmlDati = xmlZona.FindChild("Qxs_OP")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Extra flusso termico per radiazione infrarossa verso la volta celeste (trasparenti)"
                            r(2) = ""
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            xmlDati = xmlZona.FindChild("Qxs_TR")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Extra flusso termico per radiazione infrarossa verso la volta celeste (da NC)"
                            r(2) = ""
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            xmlDati = xmlZona.FindChild("Qxs_U")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico prodotto da sorgenti di calore interne"
                            r(2) = "Q<sub>int</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qint and Qint_U are separate rows: the zone's own internal gains and
                            ' those marked as coming from non-climatised spaces are never combined
                            ' here.
                            xmlDati = xmlZona.FindChild("Qint")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Flusso termico prodotto da sorgenti di calore interne (da NC)"
                            r(2) = "Q<sub>int,u</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            xmlDati = xmlZona.FindChild("Qint_U")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Apporti solari su componenti opachi"
                            r(2) = "Q<sub>sol,op</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qsol_OP fills the opaque solar gains row. Its tag and its symbol,
                            ' sol,op, match closely, unlike the transparent row that follows.
                            xmlDati = xmlZona.FindChild("Qsol_OP")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Apporti solari su componenti trasparenti"
                            r(2) = "Q<sub>sol,w</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qsol_TR fills the row whose symbol is Q<sub>sol,w</sub>. The tag
                            ' name and the displayed symbol differ, so search by tag when tracing
                            ' this row back to its data.
                            xmlDati = xmlZona.FindChild("Qsol_TR")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Apporti solari su componenti trasparenti (da NC)"
                            r(2) = "Q<sub>sol,w,u</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qsol_U is the last row divided by valUm before the capacity row. The
                            ' rows after it, up to Qnd, use their own units or none.
                            xmlDati = xmlZona.FindChild("Qsol_U")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            'capacita termica
                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Capacità termica"
                            r(2) = ""
                            ' The [kJ/K] label is fixed. Cm is not divided by valUm, so umSel has
                            ' no effect on this row.
                            r(3) = "[kJ/K]"
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Cm comes from the zone node held in xmlCapTerm. Only its first
                            ' attribute is used. It is shown in column 4 with no decimals and no
                            ' unit scaling, and the month columns stay blank from the placeholder
                            ' list.
                            xmlDati = xmlCapTerm.FindChild("Cm")
                            If xmlDati IsNot Nothing Then
                                ' GetAttributeValue(0) reads only the first attribute of Cm. N00
                                ' rounds to a whole number, so 52,345.6 shows as 52,346.
                                r(4) = mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(0)).ToString("N00")
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            'costante di tempo
                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Costante di tempo"
                            r(2) = "τ"
                            r(3) = "[h]"
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Tau is read from the Riscaldamento node like the energy rows, not
                            ' from the zone node used for Cm just above.
                            xmlDati = xmlZona.FindChild("Tau")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    ' Tau is in hours and is not divided by valUm, even though it
                                    ' goes through the same loop as the energy rows.
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            'rapporto apporti/disperisioni
                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Rapporto apporti/dispersioni"
                            r(2) = "ƴ"
                            r(3) = ""
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Gamma is shown as stored. The ratio is not recomputed from the gain
                            ' and loss rows above, so it only matches them if the stored data
                            ' agree.
                            xmlDati = xmlZona.FindChild("Gamma")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    ' Gamma and Etagn below are ratios: no unit, no scaling, four
                                    ' decimals.
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))).ToString("N04"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            'Fattore di utilizzazione degli apporti termici
                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Fattore di utilizzazione degli apporti termici"
                            r(2) = "ɳ<sub>gn</sub>"
                            r(3) = ""
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            xmlDati = xmlZona.FindChild("Etagn")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    ' For example, a stored 0.98765 shows as 0.9877, because N04
                                    ' rounds to four decimals.
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))).ToString("N04"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            'fabbisogno ideale
                            row += 1

                            r = New C1.WPF.FlexGrid.Row
                            Select Case tipoRisult
                                Case 0
                                    grdReale.Rows.Add(r)
                                Case 1
                                    grdRif.Rows.Add(r)
                                Case 2
                                    grdRifStandard.Rows.Add(r)
                            End Select
                            r.Background = Brushes.White
                            r(0) = row.ToString
                            r(1) = "Fabbisogno ideale di energia termica utile"
                            r(2) = "Q<sub>nd</sub>"
                            r(3) = um
                            r(4) = ""

                            vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                            ' Qnd is divided by valUm and shown with two decimals, so it reads in
                            ' the same unit as the rows from Qd to Qsol_U.
                            xmlDati = xmlZona.FindChild("Qnd")
                            If xmlDati IsNot Nothing Then
                                Dim tempSom = 0.0
                                vals = New List(Of String)
                                For i As Integer = 0 To 11
                                    tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                    vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N02"))
                                Next
                            End If
                            For j As Integer = 0 To 11
                                r(j + 5) = vals(j)
                            Next

                            ' After this step row is 22. Whether Qnd_eff or the Qh row takes that
                            ' number depends on vmcpres.
                            row += 1

                            'fabbisogno ideale vmc
                            If vmcpres Then
                                ' This row is added only when the Qve_vmc sum was positive.
                                ' Otherwise nothing is appended and row is not advanced, so the Qh
                                ' rows take this row's number.
                                r = New C1.WPF.FlexGrid.Row
                                Select Case tipoRisult
                                    Case 0
                                        grdReale.Rows.Add(r)
                                    Case 1
                                        grdRif.Rows.Add(r)
                                    Case 2
                                        grdRifStandard.Rows.Add(r)
                                End Select
                                r.Background = Brushes.White
                                r(0) = row.ToString
                                ' The VMC row keeps um as its unit label, so umSel applies to it
                                ' just as it does to Qnd.
                                r(1) = "Fabbisogno ideale di energia termica in presenza di VMC"
                                ' This row shares the Qnd symbol with the row above; only the
                                ' description tells the two apart.
                                r(2) = "Q<sub>nd</sub>"
                                r(3) = um
                                r(4) = ""

                                vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                                ' Qnd_eff is looked up only when vmcpres is True. If the zone has
                                ' no positive Qve_vmc total, a Qnd_eff node is never shown, even
                                ' when it is present.
                                xmlDati = xmlZona.FindChild("Qnd_eff")
                                If xmlDati IsNot Nothing Then
                                    Dim tempSom = 0.0
                                    vals = New List(Of String)
                                    For i As Integer = 0 To 11
                                        tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                        ' Qnd_eff is scaled by valUm like Qnd, but it is shown
                                        ' with no decimals where the Qnd row uses two.
                                        vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / valUm).ToString("N00"))
                                    Next
                                End If
                                For j As Integer = 0 To 11
                                    r(j + 5) = vals(j)
                                Next

                                row += 1
                            End If

                            'Fabbisogno utile per riscaldamento
                            xmlScambiTerm = mFunctionXml.XMLPointerToPath(xmlEdifici, "Energia_Termica_Utile_Effettiva")
                            ' This second branch of the same building is searched again by
                            ' guidZona. If the branch, the zone or its Riscaldamento child is
                            ' missing, the Qh, kWh, Qwlrh and Q'h rows are left out, and the rows
                            ' added so far remain in the grid.
                            If xmlScambiTerm IsNot Nothing Then

                                ' Only direct Zona children are matched here, unlike the subtree
                                ' search used for Scambi_Termici.
                                xmlZona = xmlScambiTerm.GetChildWithAttr("Zona", "guid", guidZona)
                                ' If guidZona matches no direct Zona child here, the four Wh rows
                                ' are skipped. The 21 or 22 rows already added then make up the
                                ' whole block.
                                If xmlZona IsNot Nothing Then

                                    ' This Riscaldamento is a different node from the one used
                                    ' above: it is the child of the Zona under
                                    ' Energia_Termica_Utile_Effettiva.
                                    xmlZona = xmlZona.GetChildWithTag("Riscaldamento")
                                    If xmlZona IsNot Nothing Then

                                        r = New C1.WPF.FlexGrid.Row
                                        Select Case tipoRisult
                                            Case 0
                                                grdReale.Rows.Add(r)
                                            Case 1
                                                grdRif.Rows.Add(r)
                                            Case 2
                                                grdRifStandard.Rows.Add(r)
                                        End Select
                                        r.Background = Brushes.White
                                        r(0) = row.ToString
                                        r(1) = "Fabbisogno ideale di energia termica utile"
                                        r(2) = "Q<sub>h</sub>"
                                        ' The Wh rows ignore umSel: values are not divided by
                                        ' valUm and the unit label is fixed.
                                        r(3) = "[Wh]"
                                        r(4) = ""

                                        vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                                        ' Qh is read from the second branch's Riscaldamento node.
                                        ' It feeds both this Wh row and the kWh row that follows.
                                        xmlDati = xmlZona.FindChild("Qh")
                                        If xmlDati IsNot Nothing Then
                                            Dim tempSom = 0.0
                                            vals = New List(Of String)
                                            For i As Integer = 0 To 11
                                                tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                                ' For example, a month stored as 1,234,567.8 shows
                                                ' as 1,234,568 in this Wh row, with no division by
                                                ' valUm.
                                                vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))).ToString("N00"))
                                            Next
                                            ' Column 4 holds the yearly total, the sum of the
                                            ' twelve unrounded monthly values, formatted with no
                                            ' decimals.
                                            r(4) = tempSom.ToString("N00")
                                        End If
                                        For j As Integer = 0 To 11
                                            r(j + 5) = vals(j)
                                        Next

                                        row += 1

                                        r = New C1.WPF.FlexGrid.Row
                                        Select Case tipoRisult
                                            Case 0
                                                grdReale.Rows.Add(r)
                                            Case 1
                                                grdRif.Rows.Add(r)
                                            Case 2
                                                grdRifStandard.Rows.Add(r)
                                        End Select
                                        r.Background = Brushes.White
                                        r(0) = row.ToString
                                        r(1) = ""
                                        r(2) = ""
                                        ' This row restates the Qh data from the row above in kWh.
                                        ' Description and symbol are left blank so it reads as a
                                        ' continuation of that row.
                                        r(3) = "[KWh]"
                                        r(4) = ""

                                        vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                                        ' Qh is read a second time from the same Riscaldamento
                                        ' node. A missing Qh leaves both the Wh row and this kWh
                                        ' row blank, month cells and total alike.
                                        xmlDati = xmlZona.FindChild("Qh")
                                        If xmlDati IsNot Nothing Then
                                            Dim tempSom = 0.0
                                            vals = New List(Of String)
                                            For i As Integer = 0 To 11
                                                ' Each month is rounded to whole kWh before it is
                                                ' added. The total in column 4 therefore matches the
                                                ' sum of the twelve months shown, and it can differ
                                                ' from the Wh total divided by 1000. Two months of
                                                ' 1,400 Wh show as 1 and 1 with a total of 2, not 3.
                                                ' Math.Round without a mode rounds halves to even,
                                                ' so 2,500 Wh shows as 2 and 3,500 Wh as 4.
                                                tempSom += Math.Round(mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / 1000, 0)
                                                ' Continuing the Wh example, 1,234,567.8 / 1000 =
                                                ' 1,234.5678, which rounds to 1,235 in the month
                                                ' cell.
                                                vals.Add((Math.Round(mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i)) / 1000, 0)).ToString("N00"))
                                            Next
                                            r(4) = tempSom.ToString("N00")
                                        End If
                                        For j As Integer = 0 To 11
                                            r(j + 5) = vals(j)
                                        Next

                                        row += 1

                                        r = New C1.WPF.FlexGrid.Row
                                        Select Case tipoRisult
                                            Case 0
                                                grdReale.Rows.Add(r)
                                            Case 1
                                                grdRif.Rows.Add(r)
                                            Case 2
                                                grdRifStandard.Rows.Add(r)
                                        End Select
                                        r.Background = Brushes.White
                                        r(0) = row.ToString
                                        r(1) = "Perdite recuperate dal sistema acqua calda sanitaria"
                                        r(2) = "Q<sub>W,lrh</sub>"
                                        r(3) = "[Wh]"
                                        r(4) = ""

                                        vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                                        ' Qwlrh is shown in Wh with no decimals. Its yearly total
                                        ' is the plain sum of the twelve stored values, as in the
                                        ' Qh row.
                                        xmlDati = xmlZona.FindChild("Qwlrh")
                                        If xmlDati IsNot Nothing Then
                                            Dim tempSom = 0.0
                                            vals = New List(Of String)
                                            For i As Integer = 0 To 11
                                                tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                                vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))).ToString("N00"))
                                            Next
                                            ' The total is summed before rounding. For example,
                                            ' twelve months of 100.4 each sum to 1,204.8 and show
                                            ' as 1,205, while each month shows as 100, so the
                                            ' visible months add up to 1,200.
                                            r(4) = tempSom.ToString("N00")
                                        End If
                                        For j As Integer = 0 To 11
                                            r(j + 5) = vals(j)
                                        Next

                                        row += 1

                                        r = New C1.WPF.FlexGrid.Row
                                        Select Case tipoRisult
                                            Case 0
                                                grdReale.Rows.Add(r)
                                            Case 1
                                                grdRif.Rows.Add(r)
                                            Case 2
                                                grdRifStandard.Rows.Add(r)
                                        End Select
                                        r.Background = Brushes.White
                                        r(0) = row.ToString
                                        r(1) = "Fabbisogno ideale netto per riscaldamento"
                                        r(2) = "Q'<sub>h</sub>"
                                        r(3) = "[Wh]"
                                        r(4) = ""

                                        vals = New List(Of String)From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
                                        ' Q1h is shown as stored; the grid does not derive it from
                                        ' Qh and Qwlrh.
                                        xmlDati = xmlZona.FindChild("Q1h")
                                        If xmlDati IsNot Nothing Then
                                            Dim tempSom = 0.0
                                            vals = New List(Of String)
                                            For i As Integer = 0 To 11
                                                tempSom += mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))
                                                vals.Add((mGlobalFunctions.LoadNum(xmlDati.GetAttributeValue(i))).ToString("N00"))
                                            Next
                                            ' If Q1h is missing, column 4 keeps the empty string
                                            ' set above and the months stay blank from the
                                            ' placeholder list.
                                            r(4) = tempSom.ToString("N00")
                                        End If
                                        For j As Integer = 0 To 11
                                            r(j + 5) = vals(j)
                                        Next

                                        ' The final value of row is dropped when the method ends.
                                        ' Unlike the ByRef idx in
                                        ' ReportImpiantoRiferimentoStandard, nothing carries the
                                        ' row count back to the caller.
                                        row += 1

                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            End If

        End If

        ' Only the local references are cleared; xmlRisultati keeps pointing at the root chosen
        ' above.
        xmlZona = Nothing
        ' The nodes still belong to the tree under xmlRisultati, so clearing these variables
        ' removes nothing from the results.
        xmlScambiTerm = Nothing
        ' xmlEdifici was narrowed earlier to the selected Edificio node, or became Nothing, so
        ' this clears the building reference and not the Edifici list.
        xmlEdifici = Nothing

    End Sub

#End Region

#End Region

End Class
