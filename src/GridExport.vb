' Renders a FlexGrid into a C1PdfDocument page by page. SavePdf creates the document, calls
' RenderGrid, then saves and closes the stream. RenderGrid temporarily changes the grid's frozen
' columns and font size to produce page images, then restores them. It draws each image inside a
' PageTemplate with a title header and page-number footer. PdfExportOptions supplies the margin,
' scaling, title and footer style, and its defaults apply when Nothing is passed.
Imports System.Windows
Imports System.Windows.Controls
Imports C1.WPF.FlexGrid
Imports C1.WPF.Pdf

Public Class PdfExportOptions

    Property Margin As System.Windows.Thickness = New System.Windows.Thickness(96)
    Property ScaleMode As ScaleMode = C1.WPF.FlexGrid.ScaleMode.PageWidth
    Property DocumentTitle As String = "ComponentOne FlexGrid"
    Property KnownPageCount As Boolean

End Class

Public NotInheritable Class GridExport
    ''' <summary>
    ''' Only shared members exist, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub


    Public Shared Sub SavePdf(ByVal flex As C1FlexGrid, ByVal s As System.IO.Stream)
        Dim options = New PdfExportOptions()
        SavePdf(flex, s, options)
    End Sub

    Public Shared Sub SavePdf(ByVal flex As C1FlexGrid, ByVal s As System.IO.Stream, ByVal options As PdfExportOptions)
        Dim pdf = New C1PdfDocument()
        ' The footer shows a total only when the caller's options ask for one.
        RenderGrid(pdf, flex, options)
        pdf.Save(s)
        ' The stream is closed here, so callers cannot write to it afterwards.
        s.Close()
    End Sub

    Public Shared Sub RenderGrid(ByVal pdf As C1PdfDocument, ByVal flex As C1FlexGrid)
        RenderGrid(pdf, flex, Nothing)
    End Sub

    Public Shared Sub RenderGrid(ByVal pdf As C1PdfDocument, ByVal flex As C1FlexGrid, ByVal options As PdfExportOptions)
        If options Is Nothing Then
            options = New PdfExportOptions()
        End If

        Dim panel As Panel = Nothing
        Dim fe = TryCast(flex.Parent, FrameworkElement)
        ' This keeps the outermost Panel ancestor, if any. The page template is put there while it is
        ' laid out and drawn; without one, the Arrange below lays it out on its own.
        While fe IsNot Nothing
            If TypeOf fe Is Panel Then
                panel = TryCast(fe, Panel)
            End If
            fe = TryCast(fe.Parent, FrameworkElement)
        End While

        Dim rc = pdf.PageRectangle
        Dim page = New PageTemplate()
        page.Width = rc.Width
        page.Height = rc.Height
        page.SetPageMargin(options.Margin)
        If panel IsNot Nothing Then panel.Children.Add(page)

        Dim fontSize = flex.FontSize
        Dim margin As Windows.Thickness = options.Margin

        ' The printable area is the page rectangle less the margins; for example, an 816-wide page
        ' with 96 on each side leaves 624.
        Dim size = New Size(rc.Width - margin.Left - margin.Right, rc.Height - margin.Top - margin.Bottom)

        Dim frozenColumns = flex.FrozenColumns
        flex.FrozenColumns = 0
        ' For example, at width 624 with 12 columns the font becomes 624 / 12 / 8 = 6.5. It is put
        ' back right after the images are made.
        If options.ScaleMode = ScaleMode.PageWidth AndAlso flex.Columns.Count > 5 Then flex.FontSize = size.Width / flex.Columns.Count / 8.0

        Dim images = flex.GetPageImages(options.ScaleMode, size, 100)
        flex.FontSize = fontSize

        ' The grid gets its original frozen column count back afterwards.
        flex.FrozenColumns = frozenColumns

        For x As Integer = 0 To images.Count - 1
            If x > 0 Then
                ' Each image after the first starts a new PDF page.
                pdf.NewPage()
            End If
            page.PageContent.Child = images(x)
            If options.ScaleMode = C1.WPF.FlexGrid.ScaleMode.ActualSize Then
                ' Actual-size images keep their own dimensions, while other modes stretch to fill
                ' the content area.
                page.PageContent.Stretch = System.Windows.Media.Stretch.None
            Else
                page.PageContent.Stretch = System.Windows.Media.Stretch.Fill
            End If

            page.HeaderLeft.Text = options.DocumentTitle
            page.HeaderRight.Text = ""
            If options.KnownPageCount Then
                page.FooterRight.Text = String.Format("Page {0} of {1}", pdf.CurrentPage + 1, images.Count)
            Else
                page.FooterRight.Text = String.Format("Page {0}", pdf.CurrentPage + 1)
            End If
            page.UpdateLayout()

            ' Layout is updated and the template arranged to the full page before drawing, so
            ' DrawElement sees the current text and sizes.
            page.Arrange(New System.Windows.Rect(0, 0, rc.Width, rc.Height))
            pdf.DrawElement(page, rc)
        Next

        If panel IsNot Nothing Then panel.Children.Remove(page)
    End Sub
End Class
