' Builds rows of results tables on C1FlexGrid grids from an XML results tree, and exports the
' results grid of the selected tab to PDF. ReportImpiantoRiferimentoStandard and sRepRinnovabile
' append rows to a grid supplied by the caller. Column 0 holds the running row number taken from
' idx, columns 1 to 3 hold a description, a symbol and a unit, column 4 holds the yearly figure
' and columns 5 to 16 hold the twelve monthly values. Because idx is passed ByRef and incremented
' once per appended row, successive calls keep numbering rows continuously. Option Compare Text
' makes string comparisons case-insensitive, so the "True" test on Incluso also accepts "true" or
' "TRUE".
Option Compare Text

Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports C1.WPF
Imports C1.WPF.FlexGrid
Imports Chilkat
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class ucRisultati
    Inherits UserControl

    ''' <summary>
    ''' Reports one service node, found at path sTagServizio, only when that node exists and its
    ''' Incluso value equals "True". It first loads four monthly series, then appends up to eleven
    ''' rows. Some rows show a series directly and others show sums or differences of the series,
    ''' computed month by month and for the year.
    ''' </summary>
    Private Sub ReportImpiantoRiferimentoStandard(pXML As Xml, ByRef grdTmp As C1FlexGrid, sTagServizio As String, ByRef idx As Integer)

        Dim sTmp As Xml
        Dim svalue As Xml
        Dim lstValues As New List(Of String)

        ' lstVal1 is filled from Qh1, lstVal2 from Qgnout, lstVal3 from Qve_vmc and lstVal4 from
        ' Qgnin. The numbering does not follow the order in which the series are loaded.
        Dim lstVal1 As New List(Of Double)
        Dim lstVal2 As New List(Of Double)
        Dim lstVal3 As New List(Of Double)
        Dim lstVal4 As New List(Of Double)
        ' Qh_tot is shared as the yearly accumulator by all four series and is reset to zero
        ' before each one.
        Dim Qh_tot As Double

        sTmp = mFunctionXml.XMLPointerToPath(pXML, sTagServizio)
        If sTmp IsNot Nothing AndAlso mFunctionXml.XMLValueFromPath(sTmp, "Incluso") = "True" Then

            svalue = sTmp.FindChild("Qh1")
            If svalue IsNot Nothing Then
                Qh_tot = 0.0
                ' Months are read by attribute position, 0 to 11, so the attribute order in the
                ' XML decides which month each value lands in. After the loop the yearly sum is
                ' appended at index 12. For example, twelve values of 100 give a total of 1200
                ' stored at index 12.
                For Ip As Integer = 0 To 11
                    lstVal1.Add(mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip)))
                    Qh_tot += mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip))
                Next
                lstVal1.Add(Qh_tot)
            End If
            ' When the node is missing, the list is padded with 13 zeros. Every series therefore
            ' always has 13 entries, so the later reads at indexes 0 to 11 and at Count - 1 cannot
            ' go out of range.
            If lstVal1.Count = 0 Then
                For Ip As Integer = 0 To 12
                    lstVal1.Add(0.0)
                Next
            End If

            svalue = sTmp.FindChild("Qgnout")
            If svalue IsNot Nothing Then
                Qh_tot = 0.0
                For Ip As Integer = 0 To 11
                    lstVal2.Add(mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip)))
                    Qh_tot += mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip))
                Next
                lstVal2.Add(Qh_tot)
            End If
            If lstVal2.Count = 0 Then
                For Ip As Integer = 0 To 12
                    lstVal2.Add(0.0)
                Next
            End If

            svalue = sTmp.FindChild("Qgnin")
            If svalue IsNot Nothing Then
                Qh_tot = 0.0
                For Ip As Integer = 0 To 11
                    lstVal4.Add(mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip)))
                    Qh_tot += mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip))
                Next
                lstVal4.Add(Qh_tot)
            End If
            If lstVal4.Count = 0 Then
                For Ip As Integer = 0 To 12
                    lstVal4.Add(0.0)
                Next
            End If

            svalue = sTmp.FindChild("Qve_vmc")
            If svalue IsNot Nothing Then
                Qh_tot = 0.0
                For Ip As Integer = 0 To 11
                    lstVal3.Add(mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip)))
                    Qh_tot += mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip))
                Next
                lstVal3.Add(Qh_tot)
            End If
            If lstVal3.Count = 0 Then
                For Ip As Integer = 0 To 12
                    lstVal3.Add(0.0)
                Next
            End If


            Dim r As New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Fabbisogno di energia termica per il servizio"
            r(2) = "Q"
            r(3) = "[Wh]"
            r(4) = ""
            ' The yearly column shows the last element, index 12, which is the sum computed above.
            ' "N00" formats with group separators and no decimals under the current culture.
            r(4) = lstVal1(lstVal1.Count - 1).ToString("N00")

            lstValues = New List(Of String)
            For Ip As Integer = 0 To 11
                lstValues.Add(lstVal1(Ip).ToString("N00"))
            Next
            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Efficienza dei sottosistemi di utilizzazione"
            r(2) = "η<sub>u</sub>"
            r(3) = ""
            r(4) = ""

            ' The seasonal efficiency is a single value repeated for all twelve months, and the
            ' yearly column stays blank. If Rendimento_Stagionale is missing, lstValues stays
            ' empty, so the loop below writes no month cells.
            lstValues = New List(Of String)
            Dim Rendimento As Double
            svalue = sTmp.FindChild("Rendimento_Stagionale")
            If svalue IsNot Nothing Then
                Rendimento = mGlobalFunctions.LoadNum(svalue.Content)
                For Ip As Integer = 0 To 11
                    lstValues.Add(Rendimento.ToString("N02"))
                Next
            End If
            For Ip As Integer = 0 To lstValues.Count - 1
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Perdite totali dei sottosistemi di utilizzazione"
            r(2) = "Q<sub>l,u</sub>"
            r(3) = "[Wh]"
            r(4) = ""
            lstValues = New List(Of String)
            ' Distribution losses are Qgnout minus Qh1, computed only when Qgnout is positive. For
            ' example, 1200 - 1000 gives 200. When Qgnout is zero, for instance because the node
            ' is missing and was padded with zeros, the cell shows "0" instead of the negative
            ' figure -1000.
            If lstVal2(lstVal2.Count - 1) > 0 Then
                r(4) = (lstVal2(lstVal2.Count - 1) - lstVal1(lstVal1.Count - 1)).ToString("N00")
            Else
                r(4) = "0"
            End If
            For Ip As Integer = 0 To 11
                If lstVal2(Ip) > 0 Then
                    lstValues.Add((lstVal2(Ip) - lstVal1(Ip)).ToString("N00"))
                Else
                    lstValues.Add("0")
                End If
            Next
            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Energia termica utile richiesta al generatore (circuito aeraulico)"
            r(2) = "Q<sub>gn,out</sub>"
            r(3) = "[Wh]"
            ' The aeraulic-circuit row takes its figures from lstVal3, which holds Qve_vmc, while
            ' the hydronic-circuit row below takes them from lstVal2, which holds Qgnout.
            r(4) = lstVal3(lstVal3.Count - 1).ToString("N00")

            lstValues = New List(Of String)
            For Ip As Integer = 0 To 11
                lstValues.Add(lstVal3(Ip).ToString("N00"))
            Next
            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Energia termica utile richiesta al generatore (circuito idronico)"
            r(2) = "Q<sub>gn,out</sub>"
            r(3) = "[Wh]"
            r(4) = lstVal2(lstVal2.Count - 1).ToString("N00")

            lstValues = New List(Of String)
            For Ip As Integer = 0 To 11
                lstValues.Add(lstVal2(Ip).ToString("N00"))
            Next
            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Energia termica utile richiesta al generatore"
            r(2) = "Q<sub>gn,out</sub>"
            r(3) = "[Wh]"
            ' The total useful energy required from the generator is the sum of both circuits. For
            ' example, a hydronic value of 1200 and an aeraulic value of 300 give 1500.
            r(4) = (lstVal2(lstVal2.Count - 1) + lstVal3(lstVal3.Count - 1)).ToString("N00")

            lstValues = New List(Of String)
            For Ip As Integer = 0 To 11
                lstValues.Add((lstVal2(Ip) + lstVal3(Ip)).ToString("N00"))
            Next

            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Efficienza del sottosistema di generazione"
            r(2) = "η<sub>gn</sub>"
            r(3) = ""
            r(4) = ""

            ' The list is prefilled with 13 empty strings so that the loop below can always read
            ' indexes 0 to 11. If Rendimento_Generatore is missing, the month cells are set to
            ' blanks instead of being left untouched.
            lstValues = New List(Of String)({"", "", "", "", "", "", "", "", "", "", "", "", ""})
            svalue = sTmp.FindChild("Rendimento_Generatore")
            If svalue IsNot Nothing Then
                lstValues = New List(Of String)
                For Ip As Integer = 0 To 11
                    ' The generator efficiency is one scalar value, repeated for each month with
                    ' two decimals.
                    lstValues.Add(mGlobalFunctions.LoadNum(svalue.Content).ToString("N02"))
                Next
            End If

            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Perdite totali del sottosistema di generazione"
            r(2) = "Q<sub>l,gn</sub>"
            r(3) = "[Wh]"
            ' Generation losses are Qgnin minus both outputs. For example, 2000 - 1200 - 300 gives
            ' 500. The result is not clamped, so it can be negative.
            r(4) = (lstVal4(lstVal4.Count - 1) - lstVal2(lstVal2.Count - 1) - lstVal3(lstVal3.Count - 1)).ToString("N00")

            lstValues = New List(Of String)
            For Ip As Integer = 0 To 11
                lstValues.Add((lstVal4(Ip) - lstVal2(Ip) - lstVal3(Ip)).ToString("N00"))
            Next

            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            r = New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Energia richiesta dal sottosistema"
            r(2) = "Q<sub>gn,in</sub>"
            r(3) = "[Wh]"
            r(4) = lstVal4(lstVal4.Count - 1).ToString("N00")

            lstValues = New List(Of String)
            For Ip As Integer = 0 To 11
                lstValues.Add(lstVal4(Ip).ToString("N00"))
            Next

            For Ip As Integer = 0 To 11
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1

            '*********************************************************************************************************
            svalue = sTmp.FindChild("QTot")
            If svalue IsNot Nothing Then
                r = New Row
                grdTmp.Rows.Add(r)
                r.Background = Brushes.White
                r(0) = idx.ToString
                r(1) = "Energia primaria fornita dal vettore energetico"
                r(2) = "Q<sub>p,del</sub>"
                r(3) = "[Wh]"
                r(4) = ""
                lstValues = New List(Of String)

                Dim Qptot As Double = 0
                For Ip As Integer = 0 To 11
                    Qptot += mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip))
                    lstValues.Add(mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip)).ToString("N00"))
                Next
                r(4) = Qptot.ToString("N00")
                For Ip As Integer = 0 To 11
                    r(Ip + 5) = lstValues(Ip)
                Next
                idx += 1
            End If

            '*********************************************************************************************************
            svalue = sTmp.FindChild("EP")
            If svalue IsNot Nothing Then
                r = New Row
                grdTmp.Rows.Add(r)
                r.Background = Brushes.White
                r(0) = idx.ToString
                r(1) = "Indice di prestazione energetica"
                r(2) = "EP<sub>nren,rif,standard(2019/21)</sub>"
                r(3) = "[kWh/m²]"
                r(4) = ""
                lstValues = New List(Of String)

                Dim EPtot As Double
                EPtot = mGlobalFunctions.LoadNum(svalue.Content)
                r(4) = EPtot.ToString("N04")
                idx += 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Appends up to three primary-energy rows, for delivered, renewable and total energy, read
    ''' from the QPdel, QPren and QPtot children of xNode0. Each row is added only when its node is
    ''' found, and idx advances only for rows actually added. Every row sums its twelve monthly
    ''' attributes into the yearly column.
    ''' </summary>
    Private Sub sRepRinnovabile(xNode0 As Xml, ByRef grdTmp As C1FlexGrid, ByRef idx As Integer)

        Dim sTmp As New Xml
        Dim svalue As Xml
        Dim lstValues As New List(Of String)

        sTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPdel")
        If sTmp IsNot Nothing Then
            Dim r As New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Energia primaria fornita dal vettore energetico"
            r(2) = "Q<sub>p,del</sub>"
            r(3) = "[Wh]"
            r(4) = ""
            lstValues = New List(Of String)

            Dim Qptot As Double = 0
            For Ip As Integer = 0 To 11
                Qptot += mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip))
                lstValues.Add(mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip)).ToString("N00"))
            Next
            r(4) = Qptot.ToString("N00")
            For Ip As Integer = 0 To lstValues.Count - 1
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1
        End If

        sTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPren")
        ' QPren_EL is optional. When it exists, its monthly values are added month by month to
        ' those of QPren, both in the cells and in the total. For example, 100 and 40 give 140 for
        ' that month.
        svalue = mFunctionXml.XMLPointerToPath(xNode0, "QPren_EL")
        If sTmp IsNot Nothing Then
            Dim r As New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Energia primaria rinnovabile totale"
            r(2) = "Q<sub>p,ren,tot</sub>"
            r(3) = "[Wh]"
            r(4) = ""
            lstValues = New List(Of String)

            Dim Qptot As Double = 0
            For Ip As Integer = 0 To 11
                ' This check runs inside the loop, so each month is taken from both nodes or from
                ' QPren alone, consistently for every month.
                If svalue IsNot Nothing Then
                    Qptot += mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip)) + mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip))
                    lstValues.Add((mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip)) + mGlobalFunctions.LoadNum(svalue.GetAttributeValue(Ip))).ToString("N00"))
                Else
                    Qptot += mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip))
                    lstValues.Add(mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip)).ToString("N00"))
                End If
            Next
            r(4) = Qptot.ToString("N00")
            For Ip As Integer = 0 To lstValues.Count - 1
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1
        End If

        sTmp = mFunctionXml.XMLPointerToPath(xNode0, "QPtot")
        If sTmp IsNot Nothing Then
            Dim r As New Row
            grdTmp.Rows.Add(r)
            r.Background = Brushes.White
            r(0) = idx.ToString
            r(1) = "Energia primaria totale"
            r(2) = "Q<sub>p,tot</sub>"
            r(3) = "[Wh]"
            r(4) = ""
            lstValues = New List(Of String)

            Dim Qptot As Double = 0
            For Ip As Integer = 0 To 11
                Qptot += mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip))
                lstValues.Add(mGlobalFunctions.LoadNum(sTmp.GetAttributeValue(Ip)).ToString("N00"))
            Next
            r(4) = Qptot.ToString("N00")
            For Ip As Integer = 0 To lstValues.Count - 1
                r(Ip + 5) = lstValues(Ip)
            Next
            idx += 1
        End If

        svalue = Nothing
        sTmp = Nothing

    End Sub

    ''' <summary>
    ''' Exports one results grid to a PDF file chosen by the user. Tab index 0 selects grdReale, 1
    ''' selects grdRif and any other index selects grdRifStandard, and the document title is set to
    ''' match. The PDF is landscape and uncompressed, and the grid is scaled to the page width with
    ''' a margin of 16.
    ''' </summary>
    Public Sub Stampa()
        Try
            Dim sfd As New Microsoft.Win32.SaveFileDialog
            sfd.FileName = "Risultati"
            sfd.Filter = "PDF files (*.pdf)|*.pdf"
            ' ShowDialog returns a nullable Boolean. The comparison with True is false both for
            ' False and for Nothing, so cancelling the dialog skips the export.
            If sfd.ShowDialog = True Then
                ' The wait cursor stays in place while the grid is rendered and the file is
                ' written.
                Mouse.OverrideCursor = Cursors.Wait
                Dim pdfExport As New C1.WPF.Pdf.C1PdfDocument With {.Landscape = True, .Compression = C1.WPF.Pdf.CompressionLevel.NoCompression}
                Dim options As New PdfExportOptions
                options.Margin = New Thickness(16.0)
                options.ScaleMode = C1.WPF.FlexGrid.ScaleMode.PageWidth
                ' Append the grid to the pdf
                If tabRisult.SelectedIndex = 0 Then
                    options.DocumentTitle = "Edificio Reale"
                    GridExport.RenderGrid(pdfExport, grdReale, options)
                ElseIf tabRisult.SelectedIndex = 1 Then
                    options.DocumentTitle = "Edificio Riferimento"
                    GridExport.RenderGrid(pdfExport, grdRif, options)
                Else
                    options.DocumentTitle = "Edificio Riferimento Standard"
                    GridExport.RenderGrid(pdfExport, grdRifStandard, options)
                End If

                ' File errors are caught here and reported together with the underlying message.
                ' The Finally block closes the stream whether or not the save succeeded.
                Dim stream As Stream = Nothing
                Try
                    stream = sfd.OpenFile()
                    If stream IsNot Nothing Then
                        pdfExport.Save(stream)
                    End If
                Catch exception As Exception
                    MessageBox.Show("Problema sul file. Errore originale: " & exception.Message)
                Finally
                    If stream IsNot Nothing Then
                        stream.Close()
                    End If
                End Try
                ' This line is reached both after a successful save and after a file error handled
                ' by the inner Catch. In both cases the normal cursor is restored.
                Mouse.OverrideCursor = Nothing
            End If
        Catch ex As Exception
            ' Any other exception, for example from the dialog or from rendering, is shown with
            ' its raw message.
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Class
