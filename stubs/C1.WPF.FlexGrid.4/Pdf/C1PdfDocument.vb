' Stand-in for the ComponentOne PDF library for WPF (C1.WPF.Pdf): a document of pages onto which WPF
' elements are drawn; each element is rendered to a bitmap and the document is written with PDFsharp.
Imports System.IO
Imports System.Windows.Media.Imaging
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace C1.WPF.Pdf

    Public Enum PaperKind
        Letter
    End Enum

    Public Enum CompressionLevel
        NoCompression
        DefaultCompression
    End Enum

    Public Class C1PdfDocument

        Private Class Placed
            Public Png As Byte()
            Public Bounds As Rect
        End Class

        ''' <summary>Bitmaps are rendered at this many dots per inch (1 point = 1/72 inch).</summary>
        Private Const RenderDpi As Double = 192
        Private ReadOnly _pages As New List(Of List(Of Placed)) From {New List(Of Placed)}

        Public Sub New()
        End Sub

        Public Sub New(paperKind As PaperKind, landscape As Boolean)
            Me.Landscape = landscape
        End Sub

        Public Property Landscape As Boolean

        Public Property Compression As CompressionLevel = CompressionLevel.DefaultCompression

        ''' <summary>The page area in points (Letter), origin at the top left.</summary>
        Public ReadOnly Property PageRectangle As Rect
            Get
                If Landscape Then Return New Rect(0, 0, 792, 612)
                Return New Rect(0, 0, 612, 792)
            End Get
        End Property

        ''' <summary>Zero-based index of the page being drawn.</summary>
        Public ReadOnly Property CurrentPage As Integer
            Get
                Return _pages.Count - 1
            End Get
        End Property

        Public Sub NewPage()
            _pages.Add(New List(Of Placed))
        End Sub

        ''' <summary>Draws a laid-out element into the given rectangle of the current page.</summary>
        Public Sub DrawElement(element As UIElement, rc As Rect)
            Dim size = element.RenderSize
            If size.Width <= 0 OrElse size.Height <= 0 Then size = rc.Size
            Dim scale = RenderDpi / 96.0
            Dim pw = Math.Max(1, CInt(Math.Ceiling(size.Width * scale)))
            Dim ph = Math.Max(1, CInt(Math.Ceiling(size.Height * scale)))
            ' The element is drawn at its offset in its parent, so the bitmap covers the offset too and is cropped.
            Dim offset = VisualTreeHelper.GetOffset(element)
            Dim ox = Math.Max(0, CInt(Math.Floor(offset.X * scale)))
            Dim oy = Math.Max(0, CInt(Math.Floor(offset.Y * scale)))
            Dim bmp As New RenderTargetBitmap(ox + pw, oy + ph, RenderDpi, RenderDpi, PixelFormats.Pbgra32)
            Dim back As New DrawingVisual()
            Using dc = back.RenderOpen()
                dc.DrawRectangle(Brushes.White, Nothing, New Rect(0, 0, (ox + pw) / scale, (oy + ph) / scale))
            End Using
            bmp.Render(back)
            bmp.Render(element)
            Dim enc As New PngBitmapEncoder()
            enc.Frames.Add(BitmapFrame.Create(New CroppedBitmap(bmp, New Int32Rect(ox, oy, pw, ph))))
            Using ms As New MemoryStream()
                enc.Save(ms)
                _pages(_pages.Count - 1).Add(New Placed() With {.Png = ms.ToArray(), .Bounds = rc})
            End Using
        End Sub

        ''' <summary>Writes the document as PDF to the stream (left open).</summary>
        Public Sub Save(stream As Stream)
            Dim rc = PageRectangle
            Dim streams As New List(Of MemoryStream)
            Using doc As New PdfDocument()
                doc.Options.CompressContentStreams = Compression <> CompressionLevel.NoCompression
                doc.Options.NoCompression = Compression = CompressionLevel.NoCompression
                For Each items In _pages
                    Dim page = doc.AddPage()
                    page.Width = XUnit.FromPoint(rc.Width)
                    page.Height = XUnit.FromPoint(rc.Height)
                    Using gfx = XGraphics.FromPdfPage(page)
                        For Each it In items
                            Dim ms As New MemoryStream(it.Png)
                            streams.Add(ms)
                            gfx.DrawImage(XImage.FromStream(ms), it.Bounds.X, it.Bounds.Y, it.Bounds.Width, it.Bounds.Height)
                        Next
                    End Using
                Next
                doc.Save(stream, False)
            End Using
            For Each s In streams
                s.Dispose()
            Next
        End Sub
    End Class

End Namespace
