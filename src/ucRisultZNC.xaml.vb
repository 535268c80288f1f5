' Shows the heat-transfer results of a project's unconditioned zones in a read-only tree grid, and
' lets the user print the grid or export it to several file formats. On load, the control takes
' the results document, writes its processing date into a label and calls caricaDati. caricaDati
' reads the first building under the Calcolo_11300|Edifici path and builds a heating section and a
' cooling section, each with one row per zone and three value rows under it. Stampa and Esporta
' work on whatever rows the grid holds, and Esporta hands PDF output to SavePdf. cResZNC is a
' separate record of strings that supports editing and raises change notifications. Option Compare
' Text makes every string comparison in the file case-insensitive.
Option Compare Text
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports C1.WPF.FlexGrid

Public Class ucRisultZNC
    ''' <summary>
    ''' Holds the results document copied from xmlResP at load; caricaDati reads only from this
    ''' field, so it must be set before that call.
    ''' </summary>
    Private xmlRisultati As Chilkat.Xml

    Private Sub ucRisultZNC_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' The grid stays hidden unless the results exist, so a project with no results shows only
        ' an empty panel.
        grdZNC.Visibility = Windows.Visibility.Hidden

        If xmlPrj IsNot Nothing Then
            ' Results are read only when a project is open, and only if xmlResP holds a document.
            xmlRisultati = xmlResP
            If xmlRisultati IsNot Nothing Then

                ' The processing date is shown as stored text, without parsing.
                labData.Content = xmlRisultati.GetChildContent("Data_Elaborazione")

                ' caricaDati appends rows and never clears the grid first.
                caricaDati()

                grdZNC.Visibility = Windows.Visibility.Visible

            End If
        End If


    End Sub

    Private Sub grdZNC_Loaded(sender As Object, e As RoutedEventArgs) Handles grdZNC.Loaded

        ' Sets header row 0 to a fixed height of 30 each time the grid raises Loaded.
        grdZNC.ColumnHeaders.Rows(0).Height = 30
    End Sub

    Private Sub grdZNC_SelectionChanging(sender As Object, e As CellRangeEventArgs) Handles grdZNC.SelectionChanging

        ' Cancelling every selection change keeps the grid without a selection, so it only
        ' displays data.
        e.Cancel = True

    End Sub

    Private Sub caricaDati()

        Dim xmlBuildings As Chilkat.Xml
        Dim xmlBuilding As Chilkat.Xml
        Dim xmlZnCond As Chilkat.Xml
        Dim xmlZone As Chilkat.Xml

        xmlBuildings = XMLPointerToPath(xmlRisultati, "Calcolo_11300|Edifici")

        If xmlBuildings IsNot Nothing Then
            xmlBuilding = xmlBuildings.FirstChild
            If xmlBuilding IsNot Nothing Then

                xmlZnCond = xmlBuilding.GetChildWithTag("Zone_Non_Climatizzate")

                Dim myRow As GroupRow

                Dim v As Double = 0

                ' Tree levels are 0 for the service, 1 for the zone id and 2 for each quantity.
                ' For example, two zones give 1 + 2×(1+3) = 9 rows per section, or 18 rows in
                ' total.
                myRow = New GroupRow
                grdZNC.Rows.Add(myRow)
                myRow.Background = Brushes.Red
                myRow.Foreground = Brushes.White
                myRow.Level = 0
                myRow(0) = "Riscaldamento"
                myRow(1) = ""
                myRow(2) = ""

                xmlZone = If(xmlZnCond Is Nothing, Nothing, xmlZnCond.GetChildWithTag("Zona"))
                If xmlZone IsNot Nothing Then
                    Do Until xmlZone Is Nothing
                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 1
                        myRow(0) = xmlZone.GetAttrValue("id")
                        myRow(1) = ""
                        myRow(2) = ""

                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 2
                        myRow(0) = "Coefficiente di trasmissione tra spazio climatizzato e non climatizzato, H<sub>iu</sub>"
                        myRow(1) = "[W/K]"
                        ' LoadNum converts the text at Riscaldamento|Hiu under the zone. "N03"
                        ' gives three decimals with group separators in the current culture, so
                        ' 1234.5 becomes "1,234.500" under en-US.
                        v = LoadNum(XMLValueFromPath(xmlZone, "Riscaldamento|Hiu"))
                        myRow(2) = v.ToString("N03")

                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 2
                        myRow(0) = "Coefficiente di trasmissione tra spazio non climatizzato ed ambiente esterno, H<sub>ue</sub>"
                        myRow(1) = "[W/K]"
                        v = LoadNum(XMLValueFromPath(xmlZone, "Riscaldamento|Hue"))
                        myRow(2) = v.ToString("N03")

                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 2
                        myRow(0) = "Fattore di correzione, b<sub>tr,x</sub>"
                        myRow(1) = "-"
                        v = LoadNum(XMLValueFromPath(xmlZone, "Riscaldamento|btrx"))
                        myRow(2) = v.ToString("N03")

                        xmlZone = xmlZone.NextSibling()
                    Loop
                End If

                ' The cooling section repeats the heating layout, re-reading the zone list from
                ' its start but taking values from the Raffrescamento paths.
                myRow = New GroupRow
                grdZNC.Rows.Add(myRow)
                myRow.Background = Brushes.Blue
                myRow.Foreground = Brushes.White
                myRow.Level = 0
                myRow(0) = "Raffrescamento"
                myRow(1) = ""
                myRow(2) = ""

                xmlZone = If(xmlZnCond Is Nothing, Nothing, xmlZnCond.GetChildWithTag("Zona"))
                If xmlZone IsNot Nothing Then
                    Do Until xmlZone Is Nothing
                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 1
                        myRow(0) = xmlZone.GetAttrValue("id")
                        myRow(1) = ""
                        myRow(2) = ""

                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 2
                        myRow(0) = "Coefficiente di trasmissione tra spazio climatizzato e non climatizzato, H<sub>iu</sub>"
                        myRow(1) = "[W/K]"
                        v = LoadNum(XMLValueFromPath(xmlZone, "Raffrescamento|Hiu"))
                        myRow(2) = v.ToString("N03")

                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 2
                        myRow(0) = "Coefficiente di trasmissione tra spazio non climatizzato ed ambiente esterno, H<sub>ue</sub>"
                        myRow(1) = "[W/K]"
                        v = LoadNum(XMLValueFromPath(xmlZone, "Raffrescamento|Hue"))
                        myRow(2) = v.ToString("N03")

                        myRow = New GroupRow
                        grdZNC.Rows.Add(myRow)
                        myRow.Level = 2
                        myRow(0) = "Fattore di correzione, b<sub>tr,x</sub>"
                        myRow(1) = "-"
                        v = LoadNum(XMLValueFromPath(xmlZone, "Raffrescamento|btrx"))
                        myRow(2) = v.ToString("N03")

                        xmlZone = xmlZone.NextSibling()
                    Loop
                End If

            End If
        End If
        ' The cell factory is assigned even when no rows were added.
        grdZNC.CellFactory = New TreeCellFactory

        xmlZone = Nothing
        xmlZnCond = Nothing
        xmlBuilding = Nothing

    End Sub

    Public Sub Stampa()
        ' A 12-unit margin on every side, and ActualSize keeps the grid unscaled.
        Dim margin As Single = 12.0F
        Dim mode As ScaleMode = ScaleMode.ActualSize

        ' print with defaults (no scaling, with preview)
        Dim pp As PrintParameters = New PrintParameters()
        pp.Margin = New Thickness(margin)
        pp.ScaleMode = mode
        ' Output is capped at 20 pages.
        pp.MaxPages = 20
        pp.ShowPrintPreview = True
        ' Uses the local default print queue, and forces landscape on that queue's default ticket.
        pp.PrintQueue = System.Printing.LocalPrintServer.GetDefaultPrintQueue()
        pp.PrintTicket = pp.PrintQueue.DefaultPrintTicket
        pp.PrintTicket.PageOrientation = System.Printing.PageOrientation.Landscape
        pp.DocumentName = "Risultati zone non climatizzate"
        grdZNC.Print(pp)
    End Sub

    Public Sub Esporta()
        Dim r As Row
        ' Every group is expanded before export, so saves using CurrentView (csv, txt) and the PDF
        ' page images include rows that sat under collapsed groups.
        For Each r In grdZNC.Rows
            If TypeOf r Is GroupRow Then
                TryCast(r, GroupRow).IsCollapsed = False
            End If
        Next r
        Dim dlg As New SaveFileDialog


        dlg.Filter = "Excel Workbook (*.xlsx)|*.xlsx|HTML File (*.htm;*.html)|*.htm;*.html|Comma Separated Values (*.csv)|*.csv|Text File (*.txt)|*.txt|PDF (*.pdf)|*.pdf"
        dlg.DefaultExt = "pdf"
        If dlg.ShowDialog().GetValueOrDefault() Then
            ' save using selected file format
            Using s As Stream = dlg.OpenFile()
            ' Lower-casing is redundant with Option Compare Text, which already ignores case in
            ' these comparisons.
            Dim ext As String = Path.GetExtension(dlg.SafeFileName).ToLower()
            If ext = ".htm" OrElse ext = ".html" Then
                grdZNC.Save(s, FileFormat.ExcelHtml, SaveOptions.None)
            ElseIf ext = ".csv" Then
                grdZNC.Save(s, FileFormat.Csv, SaveOptions.CurrentView)
            ElseIf ext = ".txt" Then
                grdZNC.Save(s, FileFormat.Text, SaveOptions.CurrentView)
            ElseIf ext = ".pdf" Then
                ' SavePdf writes the document and closes the stream itself.
                SavePdf(s)
            ElseIf ext = ".xlsx" Then
            End If
            End Using

        End If
    End Sub

    Private Sub SavePdf(ByVal s As Stream)
        ' find the container
        Dim container As Panel = Nothing
        ' The loop keeps overwriting container, so it ends holding the outermost Panel ancestor.
        ' The page template is added there briefly so it can be laid out.
        Dim e As FrameworkElement = TryCast(grdZNC.Parent, FrameworkElement)
        Do While e IsNot Nothing
            If TypeOf e Is Panel Then
                container = TryCast(e, Panel)
            End If
            e = TryCast(e.Parent, FrameworkElement)
        Loop

        ' create the pdf doc
        Dim doc As C1.WPF.Pdf.C1PdfDocument = New C1.WPF.Pdf.C1PdfDocument( _
             C1.WPF.Pdf.PaperKind.Letter, True)

        ' prepare print parameters
        Dim rc As Rect = doc.PageRectangle
        Dim margin As Thickness = New Thickness(18)
        ' PageWidth scales the grid's images to fit the width of the printable area.
        Dim mode As ScaleMode = ScaleMode.PageWidth

        ' print preview
        Dim page As New PageTemplate()
        page.Width = rc.Width
        page.Height = rc.Height
        page.SetPageMargin(margin)
        container.Children.Add(page)
        ' The printable area is the page rectangle minus the 18-unit margins on each side; for
        ' example, a rectangle 612 wide leaves 612 − 36 = 576.
        Dim sz As New Size(rc.Width - margin.Left - margin.Right, _
        rc.Height - margin.Top - margin.Bottom)
        Dim files = grdZNC.GetPageImages(mode, sz, 100)
        For i As Integer = 0 To files.Count - 1
            If i > 0 Then
                ' The document starts with one page, so a new page is added only from the second
                ' image onward.
                doc.NewPage()
            End If
            page.PageContent.Child = files(i)
            page.PageContent.Stretch = Stretch.Uniform
            ' The footer numbers pages from 1; with 3 images, the first page reads "Page 1 of 3".
            page.FooterRight.Text = String.Format("Page {0} of {1}", i + 1, files.Count)
            ' Measure and UpdateLayout run before DrawElement so the page is drawn with the
            ' current image and footer text.
            page.Measure(New Size(rc.Width, rc.Height))
            page.UpdateLayout()
            doc.DrawElement(page, rc)
        Next
        ' The temporary page is removed after all pages are drawn, so the container returns to its
        ' previous children.
        container.Children.Remove(page)

        ' save document
        doc.Save(s)
        s.Close()
    End Sub

End Class

''' <summary>
''' A row-like record of six strings that supports one level of edit rollback and reports each real
''' change through PropertyChanged.
''' </summary>
Public Class cResZNC
    Implements ComponentModel.IEditableObject
    Implements ComponentModel.INotifyPropertyChanged

    Private m_guid As String

    Public Property Guid As String
        Get
            Return m_guid
        End Get
        Set(value As String)
            ' Under Option Compare Text, a value differing only in case, or "" against Nothing,
            ' counts as equal. In that case the field keeps its old value and no event is raised.
            ' The same applies to every setter below.
            If m_guid <> value Then
                m_guid = value
                OnPropertyChanged("Guid")
            End If
        End Set
    End Property

    Private m_zona As String

    Public Property Zona As String
        Get
            Return m_zona
        End Get
        Set(value As String)
            If m_zona <> value Then
                m_zona = value
                OnPropertyChanged("Zona")
            End If
        End Set
    End Property

    Private m_servizio As String

    Public Property Servizio As String
        Get
            Return m_servizio
        End Get
        Set(value As String)
            If m_servizio <> value Then
                m_servizio = value
                OnPropertyChanged("Servizio")
            End If
        End Set
    End Property

    Private m_elemento As String

    Public Property Elemento As String
        Get
            Return m_elemento
        End Get
        Set(value As String)
            If m_elemento <> value Then
                m_elemento = value
                OnPropertyChanged("Elemento")
            End If
        End Set
    End Property

    Private m_um As String

    Public Property Um As String
        Get
            Return m_um
        End Get
        Set(value As String)
            If m_um <> value Then
                m_um = value
                OnPropertyChanged("Um")
            End If
        End Set
    End Property

    Private m_valore As String

    Public Property Valore As String
        Get
            Return m_valore
        End Get
        Set(value As String)
            If m_valore <> value Then
                m_valore = value
                OnPropertyChanged("Valore")
            End If
        End Set
    End Property

    ''' <summary>
    ''' backupCopy holds the snapshot taken by BeginEdit, and inEdit marks an open edit.
    ''' </summary>
    Private backupCopy As cResZNC
    Private inEdit As Boolean

    Public Sub BeginEdit() Implements ComponentModel.IEditableObject.BeginEdit

        ' Repeated BeginEdit calls are ignored, so the snapshot always reflects the state at the
        ' first call.
        If inEdit = True Then Return
        inEdit = True
        ' MemberwiseClone copies the current field values, including the string references, into a
        ' new object.
        backupCopy = Me.MemberwiseClone

    End Sub

    Public Sub CancelEdit() Implements ComponentModel.IEditableObject.CancelEdit

        If inEdit = False Then Return
        inEdit = False
        ' Restoring through the property setters raises PropertyChanged only for the properties
        ' whose values differ from the snapshot.
        Guid = backupCopy.Guid
        Zona = backupCopy.Zona
        Servizio = backupCopy.Servizio
        Elemento = backupCopy.Elemento
        Um = backupCopy.Um
        Valore = backupCopy.Valore

    End Sub

    Public Sub EndEdit() Implements ComponentModel.IEditableObject.EndEdit

        If inEdit = False Then Return
        ' EndEdit keeps the current values and drops the snapshot.
        inEdit = False
        backupCopy = Nothing

    End Sub

    Public Event PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(propertyName As String)

        ' Every setter passes its own property name as a literal, so bound listeners refresh only
        ' that property.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propertyName))

    End Sub

End Class
