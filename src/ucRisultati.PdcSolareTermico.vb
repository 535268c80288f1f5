' Builds two report sections, repPDC and repSolareTermico, in a C1 FlexGrid from a Chilkat XML
' result node, one row per computed quantity. Each section resets the caller's idx and adds a grey
' header row. Every quantity row then gets its running number in column 0, label, symbol markup
' and unit in columns 1 to 3, a yearly figure in column 4 and twelve period values in columns 5 to
' 16. idx is passed by reference, so the caller (and sRepRinnovabile, for the solar section)
' continues numbering after the last row added. Option Compare Text makes the string test on
' tagServizio ignore letter case.
Option Compare Text

Imports System.Windows.Media

Partial Public Class ucRisultati
    Inherits System.Windows.Controls.UserControl

#Region " Report PDC "

    ''' <summary>
    ''' Appends the repPDC section. The header, Qgnout, Q1gnout and Qp,tot rows are always added;
    ''' every other quantity gets a row only when its node exists, so absent quantities leave no gap
    ''' in the numbering. Each period cell reads the i-th attribute of the node, so the twelve
    ''' values must be the node's first twelve attributes in column order. The yearly figure is
    ''' their sum. On return idx holds the next free row number.
    ''' </summary>
    Private Sub repPDC(ByVal xNode0 As Chilkat.Xml, ByRef grdTmp As C1.WPF.FlexGrid.C1FlexGrid, ByRef idx As Integer)

        Dim xNodeTmp As New Chilkat.Xml
        Dim xNodeSub As New Chilkat.Xml
        Dim row As C1.WPF.FlexGrid.Row

        ' Reused for each row to hold its twelve formatted period strings before they are copied
        ' into columns 5 to 16.
        Dim list As New List(Of String)

        ' Numbering restarts for each section, and the header row itself carries no number.
        idx = 0
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.Gray
        row.Foreground = Brushes.White
        row.Item(0) = ""
        ' The header text joins the Tipo|Descrizione value with the node's own Descrizione
        ' attribute in parentheses, for example "A (B)".
        row.Item(1) = mFunctionXml.XMLValueFromPath(xNode0, "Tipo|Descrizione") & " (" & xNode0.GetAttrValue("Descrizione") & ")"
        row.Item(2) = ""
        row.Item(3) = ""
        row.Item(4) = ""
        ' Only the first twelve entries are copied, which clears the period columns of the header
        ' row.
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        ' The first two quantity rows bump idx before writing it, so they are numbered 1 and 2.
        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Energia termica utile richiesta"
        row.Item(2) = "Q<sub>gn,out</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        ' These blank defaults stay in place when Qgnout is missing, so the row is still added but
        ' shows empty period cells and an empty total.
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        ' valueTot starts at zero here; later rows reset it explicitly because the same variable
        ' is reused for every sum.
        Dim valueTot As Double
        xNodeSub = xNode0.FindChild("Qgnout")
        If xNodeSub IsNot Nothing Then
            list = New List(Of String)
            For i = 0 To 11
                valueTot += LoadNum(xNodeSub.GetAttributeValue(i))
                ' N00 gives group separators and no decimals, for example 1234.6 shows as 1,235
                ' under an English culture. The yearly sum is built from the unrounded values, so
                ' it can differ from the sum of the displayed cells.
                list.Add(LoadNum(xNodeSub.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Energia termica utile fornita dal sottosistema"
        row.Item(2) = "Q'<sub>gn,out</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        ' Like Qgnout, this quantity is a direct child of xNode0. The quantities read below are
        ' looked up by path, some of them under Calcolo.
        xNodeSub = xNode0.FindChild("Q1gnout")
        If xNodeSub IsNot Nothing Then
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeSub.GetAttributeValue(i))
                list.Add(LoadNum(xNodeSub.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next
        ' From here on each row writes the current idx and increments afterwards, so this extra
        ' step makes the next row number 3.
        idx += 1

        ' The efficiency row shows four decimals (N04) and leaves the yearly column blank.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|Etag")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Rendimento (termico) di generazione"
            row.Item(2) = "η<sub>gn</sub>"
            row.Item(3) = ""
            row.Item(4) = ""
            list = New List(Of String)
            For i = 0 To 11
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N04"))
            Next
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        ' COP/GUE values are accumulated into valueTot like the energy rows, but the yearly column
        ' is set blank, so only the twelve four-decimal values appear.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Cop")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "COP/GUE"
            row.Item(2) = ""
            row.Item(3) = ""
            row.Item(4) = ""
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N04"))
            Next
            row.Item(4) = ""
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        ' The energy rows from here to Qgnauxel share one pattern. The row is skipped entirely
        ' when the node is missing; otherwise each period is shown rounded to whole Wh and their
        ' sum goes in column 4.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Qgnin")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Energia richiesta dal sottosistema"
            row.Item(2) = "Q<sub>gn,in</sub>"
            row.Item(3) = "[Wh]"
            row.Item(4) = ""
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Qgninrh")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Energia termica recuperabile dal sottosistema"
            row.Item(2) = "Q<sub>gn,in,rh</sub>"
            row.Item(3) = "[Wh]"
            row.Item(4) = ""
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPdel")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Energia primaria fornita dal vettore energetico"
            row.Item(2) = "Q<sub>p,del</sub>"
            row.Item(3) = "[Wh]"
            row.Item(4) = ""
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPren")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Energia primaria rinnovabile (ERES)"
            row.Item(2) = ""
            row.Item(3) = "[Wh]"
            row.Item(4) = ""
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        ' QPren_EL gets its own row here and is also added into the Qp,tot row below.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPren_EL")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Energia primaria rinnovabile da energia elettrica"
            row.Item(2) = ""
            row.Item(3) = "[Wh]"
            row.Item(4) = ""
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        ' totalA holds the twelve period values at indices 0 to 11 and the yearly sum at index 12.
        Dim totalA(12) As Double
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPtot")
        ' Unlike its neighbours, the Qp,tot row is always added. With neither QPtot nor QPren_EL
        ' present, it shows zeros rather than blanks.
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Energia primaria totale"
        row.Item(2) = "Q<sub>p,tot</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        If xNodeTmp IsNot Nothing Then
            For i = 0 To 11
                ' The yearly sum is accumulated alongside the per-period copy, so after both loops
                ' totalA(12) equals the sum of totalA(0) to totalA(11).
                totalA(12) += LoadNum(xNodeTmp.GetAttributeValue(i))
                totalA(i) = LoadNum(xNodeTmp.GetAttributeValue(i))
            Next
        End If

        ' Each period adds QPren_EL on top of QPtot. With QPtot 1000 Wh and QPren_EL 200 Wh in the
        ' first period, column 5 shows 1,200, and the yearly figure grows by those 200 Wh as well.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPren_EL")
        If xNodeTmp IsNot Nothing Then
            For i = 0 To 11
                totalA(i) += LoadNum(xNodeTmp.GetAttributeValue(i))
                totalA(12) += LoadNum(xNodeTmp.GetAttributeValue(i))
            Next
        End If
        ' Written only after both sources are added, so the yearly cell matches the displayed
        ' period columns.
        row.Item(4) = totalA(12).ToString("N00")
        For i = 0 To 11
            row.Item(i + 5) = totalA(i).ToString("N00")
        Next
        idx += 1


        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Qgnauxel")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Fabbisogno di energia elettrica per il circuito del generatore"
            row.Item(2) = "Q<sub>gn,aux,el</sub>"
            row.Item(3) = "[Wh]"
            row.Item(4) = ""
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
            For i = 0 To 11
                row.Item(i + 5) = list(i)
            Next
            idx += 1
        End If

        ' SPF is a single value taken from the node's text content rather than its attributes. It
        ' is shown with four decimals in the yearly column, and the period columns stay blank.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "SPF")
        If xNodeTmp IsNot Nothing Then
            row = New C1.WPF.FlexGrid.Row
            grdTmp.Rows.Add(row)
            row.Background = Brushes.White
            row.Item(0) = idx.ToString
            row.Item(1) = "Seasonal Performance Factor (SPF)"
            row.Item(2) = ""
            row.Item(3) = ""
            row.Item(4) = LoadNum(xNodeTmp.Content).ToString("N04")
            For i = 0 To 11
                row.Item(i + 5) = ""
            Next
            idx += 1
            list = New List(Of String)
        End If

        xNodeSub = Nothing

    End Sub


#End Region ' End Report PDC

#Region " Report SOLARE TERMICO "

    ''' <summary>
    ''' Appends the solar section: after the header, six quantity rows are always added, with blank
    ''' cells when their node is missing, and then sRepRinnovabile continues in the same grid.
    ''' tagServizio picks the Calcolo children. "Riscaldamento", in any letter case because of
    ''' Option Compare Text, selects the H variants such as PH, QsolOutH and QsolAuxH; any other
    ''' value selects the W variants.
    ''' </summary>
    Private Sub repSolareTermico(ByVal xNode0 As Chilkat.Xml, ByRef grdTmp As C1.WPF.FlexGrid.C1FlexGrid, tagServizio As String, ByRef idx As Integer)

        Dim xNodeTmp As New Chilkat.Xml
        Dim row As C1.WPF.FlexGrid.Row

        Dim list As New List(Of String)

        ' Numbering restarts for this section, and here every quantity row increments idx before
        ' writing it.
        idx = 0
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.Gray
        row.Foreground = Brushes.White
        row.Item(0) = ""
        row.Item(1) = mFunctionXml.XMLValueFromPath(xNode0, "Tipo|Descrizione") & " (" & xNode0.GetAttrValue("Descrizione") & ")"
        row.Item(2) = ""
        row.Item(3) = ""
        row.Item(4) = ""
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Energia termica utile richiesta al generatore"
        row.Item(2) = "Q<sub>gn,out</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        ' Qgnout and Q1gnout are direct children of xNode0, while the service-dependent quantities
        ' below sit under Calcolo.
        xNodeTmp = xNode0.FindChild("Qgnout")
        ' Starts at zero for the first sum; each later row resets it before accumulating.
        Dim valueTot As Double
        If xNodeTmp IsNot Nothing Then
            list = New List(Of String)
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Energia termica fornita dal sottosistema"
        row.Item(2) = "Q'<sub>sol,out</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        xNodeTmp = xNode0.FindChild("Q1gnout")
        If xNodeTmp IsNot Nothing Then
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Rapporto tra il fabbisogno per il servizio e fabbisogno totale"
        row.Item(2) = "P<sub>H</sub>"
        row.Item(3) = ""
        row.Item(4) = ""
        ' If the selected PH or PW node is missing, these blanks keep the row present with empty
        ' cells.
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        ' IIf returns an Object, which the & operator turns back into text to complete the path.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|" & IIf(tagServizio = "Riscaldamento", "PH", "PW"))
        If xNodeTmp IsNot Nothing Then
            list = New List(Of String)
            For i = 0 To 11
                ' The ratio is shown with four decimals, and the yearly column stays blank for
                ' this row.
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N04"))
            Next
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Energia termica utile prodotta dal sottosistema"
        row.Item(2) = "Q<sub>sol,out</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        xNodeTmp = xNode0.FindChild("Qgnout")
        ' With tagServizio "riscaldamento" this reads Calcolo|QsolOutH; with any other value, for
        ' example "ACS", it reads Calcolo|QsolOutW.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|" & IIf(tagServizio = "Riscaldamento", "QsolOutH", "QsolOutW"))
        If xNodeTmp IsNot Nothing Then
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Fabbisogno di energia elettrica degli ausiliari"
        row.Item(2) = "Q<sub>sol,aux</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        ' Auxiliary electricity uses the same H/W selection and the same whole-Wh rounding and
        ' yearly sum as the energy rows.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|" & IIf(tagServizio = "Riscaldamento", "QsolAuxH", "QsolAuxW"))
        If xNodeTmp IsNot Nothing Then
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        idx += 1
        row = New C1.WPF.FlexGrid.Row
        grdTmp.Rows.Add(row)
        row.Background = Brushes.White
        row.Item(0) = idx.ToString
        row.Item(1) = "Perdite di distribuzione con il riscaldatore ausiliario"
        row.Item(2) = "Q<sub>bu,dis,ls</sub>"
        row.Item(3) = "[Wh]"
        row.Item(4) = ""
        list = New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", ""}
        xNodeTmp = xNode0.FindChild("Qgnout")
        ' The distribution-loss node is chosen by the same H/W test, and a missing node again
        ' leaves a blank row rather than skipping it.
        xNodeTmp = mFunctionXml.XMLPointerToPath(xNode0, "Calcolo|" & IIf(tagServizio = "Riscaldamento", "QHbudisls", "QWbudisls"))
        If xNodeTmp IsNot Nothing Then
            list = New List(Of String)
            valueTot = 0.0
            For i = 0 To 11
                valueTot += LoadNum(xNodeTmp.GetAttributeValue(i))
                list.Add(LoadNum(xNodeTmp.GetAttributeValue(i)).ToString("N00"))
            Next
            row.Item(4) = valueTot.ToString("N00")
        End If
        For i = 0 To 11
            row.Item(i + 5) = list(i)
        Next

        ' Because this section increments before writing, idx equals the last number used. This
        ' step hands sRepRinnovabile the next free number, together with the same node and grid.
        idx += 1
        sRepRinnovabile(xNode0, grdTmp, idx)

        xNodeTmp = Nothing

    End Sub


#End Region ' End Report SOLARE TERMICO


End Class
