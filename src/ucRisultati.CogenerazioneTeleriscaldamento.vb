' Builds two report tables of results in a C1 FlexGrid from a results XML node: one for a
' cogeneration generator and one for a district-heating substation. Each method appends a gray
' header row, then one numbered row per quantity. Each data row holds a description, a symbol, a
' unit, a total and twelve values read by attribute position 0 to 11 from a child node. Both
' methods reset the shared ByRef counter idx and advance it only when they add a numbered row.
' Both call sRepRinnovabile at a fixed point in their sequence. Option Compare Text makes the
' servizio string tests in repTeleriscaldamento case-insensitive.
Option Compare Text

Imports System.Windows.Media

Partial Public Class ucRisultati
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Appends the cogeneration rows below whatever grdTmp already holds, because the grid is never
    ''' cleared here. The two output-energy rows are always written. Every later row appears only if
    ''' its XML node exists. Column layout is fixed: 0 is the row number, 1 the description, 2 the
    ''' symbol, 3 the unit, 4 the total, and 5 to 16 the twelve values.
    ''' </summary>
    Private Sub repCogenerazione(xNode0 As Chilkat.Xml, ByRef grdTmp As C1.WPF.FlexGrid.C1FlexGrid,
                                 ByRef idx As Integer)
        ' xNodetxt serves the two rows that are shown even when their node is missing; xNode
        ' serves the rows that are skipped entirely when their node is missing.
        Dim xNodetxt As Chilkat.Xml = New Chilkat.Xml
        Dim xNode As Chilkat.Xml
        Dim row As C1.WPF.FlexGrid.Row
        Dim _dati As List(Of String) = New List(Of String)
        Dim i As Integer
        Dim dTot As Double
        ' Resets the caller's counter, so numbering restarts at every call no matter how many rows
        ' grdTmp already has.
        idx = 0

        '--- intestazione --------------------------------------------------------------------------------------------------
        row = New C1.WPF.FlexGrid.Row
        ' The header row is styled gray with white text and carries no number, so it stands apart
        ' from the numbered data rows below it.
        grdTmp.Rows.Add(row)
        row.Background = Brushes.Gray
        row.Foreground = Brushes.White
        row(0) = ""
        ' The header text joins the value at Tipo|Descrizione with the node's own Descrizione
        ' attribute in parentheses, for example "X (Y)".
        row(1) = mFunctionXml.XMLValueFromPath(xNode0, "Tipo|Descrizione") & " (" & xNode0.GetAttrValue("Descrizione") & ")"
        row(2) = ""
        row(3) = ""
        row(4) = ""
        ' Fills the twelve value columns with empty strings so the header spans the full width of
        ' the grid.
        _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
        For i = 0 To 11
            row(5 + i) = _dati(i)
        Next
        ' After the header idx is 1, so the first data row is numbered 1.
        idx += 1
        '-------------------------------------------------------------------------------------------------------------------


        '--- Energia termica utile richiesta -------------------------------------------------------------------------------
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        ' The number shown in column 0 is the running idx, not the grid row index, because the
        ' header row and rows from earlier calls are not counted.
        row(0) = idx.ToString
        row(1) = "Energia termica utile richiesta"
        ' Symbols carry <sub> markup as literal text inside the cell string.
        row(2) = "Q<sub>gn,out</sub>"
        row(3) = "[Wh]"
        row(4) = ""
        ' Blank defaults mean the row still appears, with empty values and an empty total, when
        ' Qgnout is absent.
        _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
        dTot = 0.0
        ' If the path is found, _dati is rebuilt by appending one entry per position, so it ends
        ' up with exactly twelve items for the loop below.
        xNodetxt = mFunctionXml.XMLPointerToPath(xNode0, "Qgnout")
        If xNodetxt Is Nothing = False Then
            _dati = New List(Of String)
            For i = 0 To 11
                ' Each position is converted twice, once to add to the total and once to format.
                ' For example, values 1500.4 and 2499.7 with all other positions 0 give a total of
                ' 4000.1, shown as "4,000" under comma grouping, with cells "1,500" and "2,500".
                dTot += LoadNum(xNodetxt.GetAttributeValue(i))
                _dati.Add(LoadNum(xNodetxt.GetAttributeValue(i)).ToString("N00"))
            Next
            ' "N00" formats with no decimals and with culture group separators. The total cell is
            ' set only when the node exists, otherwise it stays "".
            row(4) = dTot.ToString("N00")
        End If
        For i = 0 To 11
            row(5 + i) = _dati(i)
        Next
        idx += 1
        '-------------------------------------------------------------------------------------------------------------------


        '--- Energia termica utile fornita dal sottosistema-----------------------------------------------------------------
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row(0) = idx.ToString
        row(1) = "Energia termica utile fornita dal sottosistema"
        row(2) = "Q'<sub>gn,out</sub>"
        row(3) = "[Wh]"
        row(4) = ""
        _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
        dTot = 0.0
        ' Same always-shown pattern as the Qgnout row, but reading the Q1gnout node.
        xNodetxt = mFunctionXml.XMLPointerToPath(xNode0, "Q1gnout")
        If xNodetxt Is Nothing = False Then
            _dati = New List(Of String)
            For i = 0 To 11
                dTot += LoadNum(xNodetxt.GetAttributeValue(i))
                _dati.Add(LoadNum(xNodetxt.GetAttributeValue(i)).ToString("N00"))
            Next
            row(4) = dTot.ToString("N00")
        End If
        For i = 0 To 11
            row(5 + i) = _dati(i)
        Next
        idx += 1
        '---------------------------------------------------------------------------------------------------------------------


        '--- Indice di congruità -------------------------------------------------------------------------------------------
        xNode = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Alfa")
        ' From here on, a row is created and idx advanced only when its node exists, so the
        ' numbering stays consecutive even if some quantities are missing.
        If xNode Is Nothing = False Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Indice di congruità"
            row(2) = "α"
            row(3) = ""
            row(4) = ""
            _dati = New List(Of String)
            dTot = 0.0
            ' Values are shown with three decimals, and column 4 stays empty for this index.
            For i = 0 To 11
                dTot += LoadNum(xNode.GetAttributeValue(i))
                _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N03"))
            Next

            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
        End If
        '-------------------------------------------------------------------------------------------------------------------


        '--- Rendimento (termico) di generazione ---------------------------------------------------------------------------
        xNode = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Etagn")
        If xNode Is Nothing = False Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Rendimento (termico) di generazione"
            row(2) = "η<sub>gn</sub>"
            row(3) = ""
            row(4) = ""
            _dati = New List(Of String)
            ' Efficiency values get four decimals and no total; column 4 is left empty.
            For i = 0 To 11
                _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N04"))
            Next

            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
        End If
        '-------------------------------------------------------------------------------------------------------------------

        '--- Perdite di generazione ----------------------------------------------------------------------------------------
        xNode = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Qgnlt")
        ' Losses follow the energy pattern: a whole-number total in column 4 and whole-number
        ' values in the twelve columns.
        If xNode Is Nothing = False Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Perdite di generazione"
            row(2) = "Q<sub>l,gn</sub>"
            row(3) = "[Wh]"
            row(4) = ""
            _dati = New List(Of String)
            dTot = 0.0
            For i = 0 To 11
                dTot += LoadNum(xNode.GetAttributeValue(i))
                _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
            Next
            row(4) = dTot.ToString("N00")
            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
        End If
        '-------------------------------------------------------------------------------------------------------------------

        '--- Fabbisogno di energia elettrica per il funzionamento degli ausiliari indipendenti -----------------------------
        xNode = mFunctionXml.XMLPointerToPath(xNode0, "Qaux")
        ' Row for the Qaux node, formatted like the other Wh rows.
        If xNode Is Nothing = False Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Fabbisogno di energia elettrica per il funzionamento degli ausiliari indipendenti"
            row(2) = "Q<sub>gn,aux</sub>"
            row(3) = "[Wh]"
            row(4) = ""
            _dati = New List(Of String)
            dTot = 0.0
            For i = 0 To 11
                dTot += LoadNum(xNode.GetAttributeValue(i))
                _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
            Next
            row(4) = dTot.ToString("N00")
            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
        End If
        '-------------------------------------------------------------------------------------------------------------------


        '--- Energia richiesta dal sottosistema  ---------------------------------------------------------------------------
        xNode = mFunctionXml.XMLPointerToPath(xNode0, "Qgnin")
        ' Row for the Qgnin node. It precedes the sRepRinnovabile call, so it appears before that
        ' section in the grid.
        If xNode Is Nothing = False Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Energia richiesta dal sottosistema"
            row(2) = "Q<sub>gn,in</sub>"
            row(3) = "[Wh]"
            row(4) = ""
            _dati = New List(Of String)
            dTot = 0.0
            For i = 0 To 11
                dTot += LoadNum(xNode.GetAttributeValue(i))
                _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
            Next
            row(4) = dTot.ToString("N00")

            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
        End If
        '--- Rinnovabili  --------------------------------------------------------------------------------------------------
        Call sRepRinnovabile(xNode0, grdTmp, idx)
        '-------------------------------------------------------------------------------------------------------------------


        '--- Fabbisogno di energia elettrica per il circuito del generatore
        xNode = mFunctionXml.XMLPointerToPath(xNode0, "Qgnauxel")
        ' This row comes after the sRepRinnovabile call and is numbered from the value idx holds
        ' at this point.
        If xNode Is Nothing = False Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Fabbisogno di energia elettrica per il circuito del generatore"
            row(2) = "Q<sub>gn,aux,el</sub>"
            row(3) = "[Wh]"
            row(4) = ""
            _dati = New List(Of String)
            dTot = 0.0
            For i = 0 To 11
                dTot += LoadNum(xNode.GetAttributeValue(i))
                _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
            Next
            row(4) = dTot.ToString("N00")

            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
        End If
        '-------------------------------------------------------------------------------------------------------------------

        xNode = Nothing
        ' Drops the node references once all rows are written; the grid keeps only the formatted
        ' strings.
        xNodetxt = Nothing

    End Sub

    ''' <summary>
    ''' Appends the district-heating substation rows for one service. After the common header, the
    ''' rows depend on both servizio and the Utilizzo|Codice value. If neither service test matches,
    ''' only the header row is added and idx is left at 1.
    ''' </summary>
    Private Sub repTeleriscaldamento(xNode0 As Chilkat.Xml, ByRef grdTmp As C1.WPF.FlexGrid.C1FlexGrid,
                                        servizio As String, ByRef idx As Integer)
        Dim xNodetxt As Chilkat.Xml = New Chilkat.Xml
        Dim xNode As Chilkat.Xml
        Dim row As C1.WPF.FlexGrid.Row
        Dim _dati As List(Of String) = New List(Of String)
        Dim i As Integer
        Dim dTot As Double
        ' Resets the caller's numbering in the same way as repCogenerazione.
        idx = 0

        '--- intestazione --------------------------------------------------------------------------------------------------
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.Gray
        row.Foreground = Brushes.White
        row(0) = ""
        ' The header text is built as in repCogenerazione: Tipo|Descrizione followed by the node's
        ' Descrizione attribute in parentheses.
        row(1) = mFunctionXml.XMLValueFromPath(xNode0, "Tipo|Descrizione") & " (" & xNode0.GetAttrValue("Descrizione") & ")"
        row(2) = ""
        row(3) = ""
        row(4) = ""

        ' Fills the twelve value columns of the header with empty strings.
        _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})

        For i = 0 To 11
            row(5 + i) = _dati(i)
        Next
        idx += 1
        '-------------------------------------------------------------------------------------------------------------------

        '--- Servizio Acqua Calda Sanitaria --------------------------------------------------------------------------------
        Dim Sistema As Integer = CInt(mGlobalFunctions.LoadNum(mFunctionXml.XMLValueFromPath(xNode0, "Utilizzo|Codice")))
        ' With Option Compare Text, "acqua_calda_sanitaria" also matches. Codes 1, 3 and 4 enable
        ' this block, and codes 2, 3 and 4 enable the heating block below. Only one block can run
        ' per call because servizio cannot equal both strings. For example, code 3 with servizio
        ' "Riscaldamento" skips this block and runs the other.
        If ((servizio = "Acqua_Calda_Sanitaria" AndAlso (Sistema = 1 Or Sistema = 3 Or Sistema = 4))) Then

            '--- Energia termica utile richiesta  --------------------------------------------------------------------------
            row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica utile richiesta"
                row(2) = "Q<sub>gn,out</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
                dTot = 0.0
                ' As in cogeneration, the first two rows of a service block are always added. If
                ' their node is absent they keep blank values and an empty total.
                xNodetxt = mFunctionXml.XMLPointerToPath(xNode0, "Qgnout")
                If xNodetxt Is Nothing = False Then
                    _dati = New List(Of String)
                    For i = 0 To 11
                        dTot += LoadNum(xNodetxt.GetAttributeValue(i))
                        _dati.Add(LoadNum(xNodetxt.GetAttributeValue(i)).ToString("N00"))
                    Next
                    row(4) = dTot.ToString("N00")
                End If
                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
            idx += 1
            '--------------------------------------------------------------------------------------------------------------

            '--- Energia termica utile In uscita dalla Sottostazione ------------------------------------------------------
            row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica utile In uscita dalla sottostazione"
                row(2) = "Q'<sub>ss,out</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
                dTot = 0.0
                ' Reads the same Q1gnout node as the cogeneration table but labels it as the
                ' output from the substation.
                xNodetxt = mFunctionXml.XMLPointerToPath(xNode0, "Q1gnout")
                If xNodetxt Is Nothing = False Then
                    _dati = New List(Of String)
                    For i = 0 To 11
                        dTot += LoadNum(xNodetxt.GetAttributeValue(i))
                        _dati.Add(LoadNum(xNodetxt.GetAttributeValue(i)).ToString("N00"))
                    Next
                    row(4) = dTot.ToString("N00")
                End If

                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
            idx += 1
            '--------------------------------------------------------------------------------------------------------------

            '--- Energia termica dispersa dalla sottostazione------------------------------------------------------
            xNode = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Qgnlt")
            ' Qgnlt is presented here as heat lost by the substation, with a whole-number total.
            If xNode Is Nothing = False Then
                row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica dispersa dalla sottostazione"
                row(2) = "Q<sub>l,ss,env</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)
                dTot = 0.0
                For i = 0 To 11
                    dTot += LoadNum(xNode.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
                idx += 1
            End If
            '---------------------------------------------------------------------------------------------------------

            '--- Energia termica recuperata---------- ------------------------------------------------------
            xNode = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Qgnlrh")
            ' Qgnlrh is read only in this method and presented as recovered heat. The row is
            ' skipped when the node is absent.
            If xNode Is Nothing = False Then
                row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica recuperata"
                row(2) = "Q<sub>ss,rhl</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)
                dTot = 0.0
                For i = 0 To 11
                    dTot += LoadNum(xNode.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
                idx += 1
            End If
            '---------------------------------------------------------------------------------------------------------

            '--- Energia termica in entrata alla sottostazione --------------------------------------------------------
            xNode = mFunctionXml.XMLPointerToPath(xNode0, "Qgnin")
            ' Qgnin is labeled here as the energy entering the substation. It is the last row
            ' before the sRepRinnovabile call for this service.
            If xNode Is Nothing = False Then
                row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica in entrata alla sottostazione"
                row(2) = "Q<sub>ss,in</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)
                dTot = 0.0
                For i = 0 To 11
                    dTot += LoadNum(xNode.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
                idx += 1
            End If

            '--- Rinnovabili  --------------------------------------------------------------------------------------------------
            Call sRepRinnovabile(xNode0, grdTmp, idx)
            '-------------------------------------------------------------------------------------------------------------------
        End If
        '-------------------------------------------------------------------------------------------------------------------


        '--- Servizio Riscaldamento ---------------------------------------------------------------------------------------
        If ((servizio = "Riscaldamento" AndAlso (Sistema = 2 Or Sistema = 3 Or Sistema = 4))) Then
            '--- Energia termica utile richiesta  --------------------------------------------------------------------------
            row = New C1.WPF.FlexGrid.Row
            ' The heating block repeats the same five rows, in the same order and from the same
            ' nodes, as the domestic hot water block. Only the capitalisation of one label
            ' differs. A change to one block's rows needs the same change in the other to keep the
            ' two tables aligned.
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Energia termica utile richiesta"
            row(2) = "Q<sub>gn,out</sub>"
            row(3) = "[Wh]"
            row(4) = ""
            _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
            dTot = 0.0
            xNodetxt = mFunctionXml.XMLPointerToPath(xNode0, "Qgnout")
            If xNodetxt Is Nothing = False Then
                _dati = New List(Of String)
                For i = 0 To 11
                    dTot += LoadNum(xNodetxt.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNodetxt.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
            End If

            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
            '----------------------------------------------------------------------------------------------------------

            '--- Energia termica utile In uscita dalla Sottostazione ------------------------------------------------------
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row(0) = idx.ToString
            row(1) = "Energia termica utile in uscita dalla sottostazione"
            row(2) = "Q'<sub>ss,out</sub>"
            row(3) = "[Wh]"
            row(4) = ""
            _dati = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
            dTot = 0.0
            ' Same always-shown Q1gnout row as in the domestic hot water block.
            xNodetxt = mFunctionXml.XMLPointerToPath(xNode0, "Q1gnout")
            If xNodetxt Is Nothing = False Then
                _dati = New List(Of String)
                For i = 0 To 11
                    dTot += LoadNum(xNodetxt.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNodetxt.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
            End If

            For i = 0 To 11
                row(5 + i) = _dati(i)
            Next
            idx += 1
            '----------------------------------------------------------------------------------------------------------

            '--- Energia termica dispersa dalla sottostazione------------------------------------------------------
            xNode = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Qgnlt")
            ' Optional loss row for the heating service, added only when Calcolo|Qgnlt exists.
            If xNode Is Nothing = False Then
                row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica dispersa dalla sottostazione"
                row(2) = "Q<sub>l,ss,env</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)
                dTot = 0.0
                For i = 0 To 11
                    dTot += LoadNum(xNode.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
                idx += 1
            End If
            '---------------------------------------------------------------------------------------------------------

            '--- Energia termica recuperata---------- ------------------------------------------------------
            xNode = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Qgnlrh")
            ' Optional recovered-heat row for the heating service, added only when Calcolo|Qgnlrh
            ' exists.
            If xNode Is Nothing = False Then
                row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica recuperata"
                row(2) = "Q<sub>ss,rhl</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)
                dTot = 0.0
                For i = 0 To 11
                    dTot += LoadNum(xNode.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
                idx += 1
            End If
            '---------------------------------------------------------------------------------------------------------

            '--- Energia termica in entrata alla sottostazione --------------------------------------------------------
            xNode = mFunctionXml.XMLPointerToPath(xNode0, "Qgnin")
            ' Optional input row for the heating service. It is followed by the sRepRinnovabile
            ' call.
            If xNode Is Nothing = False Then
                row = New C1.WPF.FlexGrid.Row
                grdTmp.Rows.Add(row)
                row.Background = Brushes.White
                row(0) = idx.ToString
                row(1) = "Energia termica in entrata alla sottostazione"
                row(2) = "Q<sub>ss,in</sub>"
                row(3) = "[Wh]"
                row(4) = ""
                _dati = New List(Of String)
                dTot = 0.0
                For i = 0 To 11
                    dTot += LoadNum(xNode.GetAttributeValue(i))
                    _dati.Add(LoadNum(xNode.GetAttributeValue(i)).ToString("N00"))
                Next
                row(4) = dTot.ToString("N00")
                For i = 0 To 11
                    row(5 + i) = _dati(i)
                Next
                idx += 1
            End If
            '--- Rinnovabili  --------------------------------------------------------------------------------------------------
            Call sRepRinnovabile(xNode0, grdTmp, idx)
            '-------------------------------------------------------------------------------------------------------------------
        End If
            '-------------------------------------------------------------------------------------------------------------------
            xNode = Nothing
        ' Releases the references held for the last rows, as at the end of repCogenerazione.
        xNodetxt = Nothing

    End Sub

End Class
