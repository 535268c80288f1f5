' Fills a results grid with one generator's monthly energy report, read from a Chilkat XML node.
' Each report method resets the caller's row counter and adds a gray title row. It then appends
' numbered rows whose columns hold the number, an Italian description, the symbol with <sub>
' markup, the unit, the yearly total and twelve monthly values. Monthly figures are read by
' attribute position, so attribute order decides which month column a value lands in. The
' combustion variant adds recovered-energy and auxiliary rows that the generic one lacks, and both
' pass the grid and counter to sRepRinnovabile before the final electrical-demand row.
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports C1.WPF.FlexGrid
Imports System.Xml
Imports C1.WPF
Imports System.Drawing.Printing
Imports C1.WPF.C1Chart
Imports Chilkat
Imports System.Math
Imports System.Windows.Threading
Imports System.Xml.Serialization
Imports C1.C1Excel
Imports System.Windows.Media.Effects
Imports System.Net.Mail

Partial Public Class ucRisultati
    Inherits UserControl

    ''' <summary>
    ''' Builds the generic generator section by appending rows to grdTmp. After the last row this
    ''' method numbers itself, idx is one higher than that row's number, so the caller can read
    ''' where numbering stopped. With every node present, rows are numbered 1 to 5 up to Qgnin, and
    ''' sRepRinnovabile is called with idx = 6.
    ''' </summary>
    Private Sub repGenerico(ByVal xNode0 As Chilkat.Xml, ByRef grdTmp As C1FlexGrid, ByRef idx As Integer)
        Dim x As Chilkat.Xml
        Dim xTmp As New Chilkat.Xml
        Dim riga As Row
        Dim valori As New List(Of String)

        ' Zeroing the ByRef counter restarts numbering at 1 for each section, whatever value the
        ' caller passed in.
        idx = 0

        ' Title row: it is unnumbered, gray with white text and only column 1 is filled, built as
        ' "Tipo|Descrizione value (node's Descrizione attribute)".
        riga = New Row()
        grdTmp.Rows.Add(riga)
        riga.Background = System.Windows.Media.Brushes.Gray
        riga.Foreground = System.Windows.Media.Brushes.White
        riga(0) = ""
        riga(1) = XMLValueFromPath(xNode0, "Tipo|Descrizione") & " (" & xNode0.GetAttrValue("Descrizione") & ")"
        riga(2) = ""
        riga(3) = ""
        riga(4) = ""
        ' Thirteen blanks, of which only the first twelve are copied into the monthly columns 5 to
        ' 16.
        valori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
        For i = 0 To 11
            riga(5 + i) = valori(i)
        Next

        ' The first two data rows increment before writing, so they are always numbered 1 and 2.
        idx += 1
        riga = New Row()
        grdTmp.Rows.Add(riga)
        riga.Background = System.Windows.Media.Brushes.White
        riga(0) = idx.ToString()
        riga(1) = "Energia termica utile richiesta"
        riga(2) = "Q<sub>gn,out</sub>"
        riga(3) = "[Wh]"
        riga(4) = ""
        ' Blank defaults keep this row in the grid, with empty month cells and no total, even when
        ' the Qgnout node is missing.
        valori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
        xTmp = XMLPointerToPath(xNode0, "Qgnout")
        If Not xTmp Is Nothing Then
            Dim comp As Double
            valori = New List(Of String)
            ' Attribute i is taken as month i and parsed by LoadNum twice: once into the running
            ' sum comp and once for its N00 text, which has no decimals. The total is rounded only
            ' after summing, so twelve months of 0.4 each show as 0 while column 4 shows 5 (4.8
            ' rounded).
            For i = 0 To 11
                comp += LoadNum(xTmp.GetAttributeValue(i))
                valori.Add(LoadNum(xTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
        End If
        For i = 0 To 11
            riga(5 + i) = valori(i)
        Next

        idx += 1
        riga = New Row()
        grdTmp.Rows.Add(riga)
        riga.Background = System.Windows.Media.Brushes.White
        riga(0) = idx.ToString()
        riga(1) = "Energia termica utile fornita dal sottosistema"
        riga(2) = "Q'<sub>gn,out</sub>"
        riga(3) = "[Wh]"
        riga(4) = ""
        ' Same always-present pattern as the row above, fed from the Q1gnout node.
        valori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
        xTmp = XMLPointerToPath(xNode0, "Q1gnout")
        If Not xTmp Is Nothing Then
            Dim comp As Double
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(xTmp.GetAttributeValue(i))
                valori.Add(LoadNum(xTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
        End If
        For i = 0 To 11
            riga(5 + i) = valori(i)
        Next
        ' From here the counter switches to write-then-increment. This bump makes it 3, the number
        ' the next optional row takes, and because each optional row increments only after it is
        ' written, a skipped row leaves no gap.
        idx += 1

        ' Each row below appears only when its node is found. A missing node neither adds a row
        ' nor uses a number.
        x = XMLPointerToPath(xNode0, "Calcolo|Etagn")
        If Not x Is Nothing Then
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Rendimento (termico) di generazione"
            riga(2) = "η<sub>gn</sub>"
            riga(3) = ""
            riga(4) = ""
            ' Efficiency is shown to four decimals and gets no yearly total, because summing
            ' ratios would mean nothing; column 4 stays blank. For example, 0.91237 shows as
            ' 0.9124.
            valori = New List(Of String)
            For i = 0 To 11
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N04"))
            Next
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' The loss row is summed into column 4 exactly like the energy rows.
        x = XMLPointerToPath(xNode0, "Calcolo|Qgnlt")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Perdite di generazione"
            riga(2) = "Q<sub>l,gn</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Qgnin is looked up directly under the node, not under Calcolo like the efficiency and
        ' loss values.
        x = XMLPointerToPath(xNode0, "Qgnin")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Energia richiesta dal sottosistema"
            riga(2) = "Q<sub>gn,in</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Called after Qgnin and before Qgnauxel with the current counter, so any rows it adds sit
        ' between those two in the grid.
        sRepRinnovabile(xNode0, grdTmp, idx)

        ' Last row of the section. It uses the counter as left after the sRepRinnovabile call.
        x = XMLPointerToPath(xNode0, "Qgnauxel")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Fabbisogno di energia elettrica per il circuito del generatore"
            riga(2) = "Q<sub>gn,aux,el</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Only drops the local reference. The rows stay in grdTmp.
        x = Nothing
    End Sub
    ''' <summary>
    ''' Builds the combustion generator section. It has the same title, Qgnout, Q1gnout, efficiency,
    ''' loss, Qgnin and Qgnauxel rows as repGenerico, with six optional auxiliary and
    ''' recovered-energy rows placed between the loss row and the Qgnin row. With every node
    ''' present, rows run 1 to 11 (Qgnout 1, Q1gnout 2, efficiency 3, losses 4, the six extras 5 to
    ''' 10, Qgnin 11), and sRepRinnovabile is called with idx = 12.
    ''' </summary>
    Private Sub repCombustione(ByVal xNode0 As Chilkat.Xml, ByRef grdTmp As C1FlexGrid, ByRef idx As Integer)
        Dim x As Chilkat.Xml
        Dim xTmp As New Chilkat.Xml
        Dim riga As Row
        Dim valori As New List(Of String)

        ' Restarts numbering at 1 for this section.
        idx = 0

        ' The unnumbered gray title row is built the same way as in repGenerico.
        riga = New Row()
        grdTmp.Rows.Add(riga)
        riga.Background = System.Windows.Media.Brushes.Gray
        riga.Foreground = System.Windows.Media.Brushes.White
        riga(0) = ""
        riga(1) = XMLValueFromPath(xNode0, "Tipo|Descrizione") & " (" & xNode0.GetAttrValue("Descrizione") & ")"
        riga(2) = ""
        riga(3) = ""
        riga(4) = ""
        valori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
        For i = 0 To 11
            riga(5 + i) = valori(i)
        Next

        idx += 1
        riga = New Row()
        grdTmp.Rows.Add(riga)
        riga.Background = System.Windows.Media.Brushes.White
        riga(0) = idx.ToString()
        riga(1) = "Energia termica utile richiesta"
        riga(2) = "Q<sub>gn,out</sub>"
        riga(3) = "[Wh]"
        riga(4) = ""
        ' Default blanks keep row 1 present even without a Qgnout node.
        valori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
        xTmp = XMLPointerToPath(xNode0, "Qgnout")
        If Not xTmp Is Nothing Then
            Dim comp As Double
            valori = New List(Of String)
            For i = 0 To 11
                ' Sums before rounding, so column 4 can differ from the sum of the rounded month
                ' cells.
                comp += LoadNum(xTmp.GetAttributeValue(i))
                valori.Add(LoadNum(xTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
        End If
        For i = 0 To 11
            riga(5 + i) = valori(i)
        Next

        idx += 1
        riga = New Row()
        grdTmp.Rows.Add(riga)
        riga.Background = System.Windows.Media.Brushes.White
        riga(0) = idx.ToString()
        riga(1) = "Energia termica utile fornita dal sottosistema"
        riga(2) = "Q'<sub>gn,out</sub>"
        riga(3) = "[Wh]"
        riga(4) = ""
        ' Row 2 is also always added, blank when the Q1gnout node is missing.
        valori = New List(Of String)(New String() {"", "", "", "", "", "", "", "", "", "", "", "", ""})
        xTmp = XMLPointerToPath(xNode0, "Q1gnout")
        If Not xTmp Is Nothing Then
            Dim comp As Double
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(xTmp.GetAttributeValue(i))
                valori.Add(LoadNum(xTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
        End If
        For i = 0 To 11
            riga(5 + i) = valori(i)
        Next
        ' The counter becomes 3 here, and from now on each row writes before it increments, so
        ' absent nodes leave no gaps.
        idx += 1

        x = XMLPointerToPath(xNode0, "Calcolo|Etagn")
        If Not x Is Nothing Then
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Rendimento (termico) di generazione"
            riga(2) = "η<sub>gn</sub>"
            riga(3) = ""
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                ' Four-decimal efficiency values with no yearly total, as in repGenerico.
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N04"))
            Next
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' From here on, each block sums its twelve monthly attributes into column 4 and shows
        ' whole numbers.
        x = XMLPointerToPath(xNode0, "Calcolo|Qgnlt")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Perdite di generazione"
            riga(2) = "Q<sub>l,gn</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' First of the six rows that only the combustion section has. Auxiliary electrical demand
        ' read from Calcolo.
        x = XMLPointerToPath(xNode0, "Calcolo|Qgnaux")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Fabbisogno di energia elettrica per il funzionamento degli ausiliari"
            riga(2) = "Q<sub>gn,aux</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Heat recovered from the auxiliary electrical energy. Its position directly after Qgnaux
        ' keeps the two auxiliary figures adjacent.
        x = XMLPointerToPath(xNode0, "Calcolo|Qgnauxrl")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Energia termica recuperata dall'energia ausiliare elettrica"
            riga(2) = "Q<sub>aux,gn,rl</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Heat recovered from the generator envelope. It is shown only if Calcolo has this node.
        x = XMLPointerToPath(xNode0, "Calcolo|Qgnenvrl")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Energia termica recuperata dall'involucro del generatore"
            riga(2) = "Q<sub>gn,env,rl</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Total recovered heat row. No check ties it to the two recovery rows above; each row
        ' shows its node's values as stored.
        x = XMLPointerToPath(xNode0, "Calcolo|Qgnrl")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Energia termica recuperata"
            riga(2) = "Q<sub>gn,rl</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Auxiliary energy recovered before the furnace. A missing node skips the row without
        ' using a number.
        x = XMLPointerToPath(xNode0, "Calcolo|Qbr")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Energia ausiliaria immessa prima del focolare e recuperata"
            riga(2) = "Q<sub>br</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Auxiliary energy recovered after the furnace, the last combustion-only row.
        x = XMLPointerToPath(xNode0, "Calcolo|Qaf")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Energia ausiliaria immessa dopo il focolare e recuperata"
            riga(2) = "Q<sub>af</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Energy required by the subsystem, read directly under the node as in repGenerico.
        x = XMLPointerToPath(xNode0, "Qgnin")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Energia richiesta dal sottosistema"
            riga(2) = "Q<sub>gn,in</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' As in repGenerico, any rows it adds fall between the Qgnin row and the Qgnauxel row.
        sRepRinnovabile(xNode0, grdTmp, idx)

        ' Final row of the section, numbered from the counter left after the sRepRinnovabile call.
        x = XMLPointerToPath(xNode0, "Qgnauxel")
        If Not x Is Nothing Then
            Dim comp As Double
            riga = New Row()
            grdTmp.Rows.Add(riga)
            riga.Background = System.Windows.Media.Brushes.White
            riga(0) = idx.ToString()
            riga(1) = "Fabbisogno di energia elettrica per il circuito del generatore"
            riga(2) = "Q<sub>gn,aux,el</sub>"
            riga(3) = "[Wh]"
            riga(4) = ""
            valori = New List(Of String)
            For i = 0 To 11
                comp += LoadNum(x.GetAttributeValue(i))
                valori.Add(LoadNum(x.GetAttributeValue(i)).ToString("N00"))
            Next
            riga(4) = comp.ToString("N00")
            For i = 0 To 11
                riga(5 + i) = valori(i)
            Next
            idx += 1
        End If

        ' Clears both local references. The grid keeps every row already added.
        x = Nothing
        xTmp = Nothing
    End Sub
End Class
