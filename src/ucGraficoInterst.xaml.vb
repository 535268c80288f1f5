' Draws monthly charts of a section split into layers, with temperature and pressure profiles, on
' WPF canvases and saves them as PNG images. Callers fill the properties with pipe-separated
' values. creaGrafico then draws one month onto the grafico canvas, and salvaGrafico encodes that
' canvas into a stream. Alternatively, callers fill arrTemp, arrPs and arrPv, and salvaGraficiAll
' draws all twelve months into one grid image file. Both paths go through disegnaGrafico, which
' reads layer thicknesses, TipoSpessore and TipoGrafico from instance state and takes only the
' profiles and label as arguments. Every panel therefore shares one layer layout and chart type.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes

Public Class ucGraficoInterst

    Private m_mese As String
    Private m_ps As String
    Private m_pv As String
    Private m_temp As String
    Private m_d As String
    Private m_sd As String
    Private m_dt As Single
    Private m_sdt As Single
    Private m_tipoSpessore As Integer
    Private m_tipoGrafico As Integer
    Private m_pepi As Boolean

    Public Property Mese() As String
        Get
            Return m_mese
        End Get
        Set(ByVal value As String)
            m_mese = value
        End Set
    End Property

    Public Property Ps() As String
        Get
            Return m_ps
        End Get
        Set(ByVal value As String)
            m_ps = value
        End Set
    End Property

    Public Property Pv() As String
        Get
            Return m_pv
        End Get
        Set(ByVal value As String)
            m_pv = value
        End Set
    End Property

    Public Property Temp() As String
        Get
            Return m_temp
        End Get
        Set(ByVal value As String)
            m_temp = value
        End Set
    End Property

    Public Property D() As String
        Get
            Return m_d
        End Get
        Set(ByVal value As String)
            m_d = value
        End Set
    End Property

    Public Property Sd() As String
        Get
            Return m_sd
        End Get
        Set(ByVal value As String)
            m_sd = value
        End Set
    End Property

    Public Property Dt() As Single
        Get
            Return m_dt
        End Get
        Set(ByVal value As Single)
            m_dt = value
        End Set
    End Property

    Public Property Sdt() As Single
        Get
            Return m_sdt
        End Get
        Set(ByVal value As Single)
            m_sdt = value
        End Set
    End Property

    Public Property TipoGrafico() As Integer
        Get
            Return m_tipoGrafico
        End Get
        Set(ByVal value As Integer)
            m_tipoGrafico = value
        End Set
    End Property

    Public Property TipoSpessore() As Integer
        Get
            Return m_tipoSpessore
        End Get
        Set(ByVal value As Integer)
            m_tipoSpessore = value
        End Set
    End Property

    Public Property Pepi() As Boolean
        Get
            Return m_pepi
        End Get
        Set(ByVal value As Boolean)
            m_pepi = value
        End Set
    End Property

    ''' <summary>
    ''' Indexed 0 to 11 by salvaGraficiAll, one entry per panel, each a pipe-separated profile in
    ''' the same format as Temp, Ps and Pv.
    ''' </summary>
    Public arrTemp() As String = {"", "", "", "", "", "", "", "", "", "", "", ""}
    Public arrPs() As String = {"", "", "", "", "", "", "", "", "", "", "", ""}
    Public arrPv() As String = {"", "", "", "", "", "", "", "", "", "", "", ""}

    Private arrMese As New List(Of String)

    ''' <summary>
    ''' Rebuilt by disegnaGrafico only when the chart type includes that profile, so after
    ''' salvaGraficiAll they hold the twelfth panel's points.
    ''' </summary>
    Private pointsTemp As List(Of Point)
    Private pointsPresSat As List(Of Point)
    Private pointsPresVap As List(Of Point)

    Private Sub ucGraficoInterst_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' Draws the month held in Mese, Temp, Pv and Ps onto grafico, replacing whatever it held.
    ''' </summary>
    Public Sub creaGrafico()
        disegnaGrafico(grafico, m_temp, m_pv, m_ps, m_mese)
    End Sub

    Public Function salvaGrafico(ByRef ms As MemoryStream) As Boolean
        Dim reso As Boolean = False

        ' disegnaGrafico adds at least six children, so this passes once creaGrafico has run.
        ' Otherwise the method returns False and leaves the stream untouched.
        If grafico.Children.Count > 2 Then

            Dim rtb As RenderTargetBitmap = Nothing
            ' RenderSize is only set after layout, so grafico must have been measured and
            ' arranged. At 96 dpi one pixel equals one device-independent unit.
            Dim bounds As Rect = New Rect(grafico.RenderSize)
            rtb = New RenderTargetBitmap(
              CType(bounds.Right, Integer),
              CType(bounds.Bottom, Integer),
              96, 96, System.Windows.Media.PixelFormats.[Default])

            Dim encoder1 As PngBitmapEncoder = New PngBitmapEncoder()
            rtb.Render(grafico)

            encoder1.Frames.Add(BitmapFrame.Create(rtb))
            ' The PNG is written at the stream's current position, and the stream is left open for
            ' the caller.
            encoder1.Save(ms)

            reso = True

        End If

        Return reso

    End Function

    ''' <summary>
    ''' Builds an off-screen 6 by 2 grid of bordered 900-unit panels, draws each month into its own
    ''' canvas and writes the rendered grid to pathFile as PNG.
    ''' </summary>
    Public Function salvaGraficiAll(ByVal pathFile As String) As Boolean
        Dim encoder As BitmapEncoder = New PngBitmapEncoder()

        Dim ms As New MemoryStream

        Dim canvas As New Canvas

        Dim outer As New Grid
        Dim currentSize As Size

        ' Six 900-unit columns and two 900-unit rows give a 5400 by 1800 image.
        currentSize = New Size(900 * 6, 900 * 2)

        Dim y As Integer = 0
        Dim x As Integer = 0

        ' Recreated on each call so that repeated calls keep exactly twelve labels.
        arrMese = New List(Of String)
        For i As Integer = 1 To 12
            arrMese.Add(LongMonthDesc(i))
        Next

        canvas.Background = Brushes.White
        canvas.Width = currentSize.Width
        canvas.Height = currentSize.Height

        canvas.Children.Clear()

        outer.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(900)})
        outer.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(900)})
        outer.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(900)})
        outer.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(900)})
        outer.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(900)})
        outer.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(900)})

        outer.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(900)})
        outer.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(900)})

        For i As Integer = 1 To 12
            Dim brdr As New Border With {
            .BorderThickness = New Thickness(2),
            .BorderBrush = New BrushConverter().ConvertFrom("#41B1E1")
            }

            Dim cnvd As New Canvas With {.Width = 900, .Height = 900, .Background = Brushes.White}

            ' Only the profiles and label change per panel. Thicknesses and chart type come from
            ' the instance.
            disegnaGrafico(cnvd, arrTemp(i - 1), arrPv(i - 1), arrPs(i - 1), arrMese(i - 1))

            brdr.Child = cnvd

            Grid.SetRow(brdr, y)
            Grid.SetColumn(brdr, x)
            outer.Children.Add(brdr)

            x += 1
            ' Panels 1 to 6 fill row 0, columns 0 to 5. After the sixth, x becomes 6 and is reset,
            ' so panels 7 to 12 fill row 1.
            If x > 5 Then
                y = 1
                x = 0
            End If
        Next

        canvas.Children.Add(outer)

        ' The canvas is never attached to a window, so layout must be forced here. Without it the
        ' grid would not size or place its cells before rendering.
        canvas.Measure(currentSize)
        canvas.Arrange(New Rect(currentSize))

        Dim rtb As New RenderTargetBitmap(CType(currentSize.Width, Integer), CType(currentSize.Height, Integer),
                                 96, 96, PixelFormats.[Default])

        rtb.Render(canvas)

        encoder.Frames.Add(BitmapFrame.Create(rtb))

        encoder.Save(ms)

        ' Overwrites any existing file. The method returns True whenever it gets this far, and
        ' failures in drawing or writing surface as exceptions.
        File.WriteAllBytes(pathFile, ms.ToArray())

        Return True

    End Function

    ''' <summary>
    ''' Clears the canvas and draws the frame, the layer boundaries and the profiles selected by
    ''' TipoGrafico.
    ''' </summary>
    Private Sub disegnaGrafico(ByRef canvTmp As Canvas, tempTmp As String, pvTmp As String, psTmp As String, meseTmp As String)

        Dim spessori As String
        Dim arrSpessori() As Single
        Dim spessoreTotale As Single
        Dim arrPrev() As Single

        Dim arrDZ As New List(Of Integer)

        ' miY is the baseline and maY the highest y a point may reach. y1 and y2 serve as the x
        ' positions of the two outer faces, so inter is 720.
        Dim miY As Integer = 820
        Dim maY As Integer = 20
        Dim y1 As Integer = 90
        Dim y2 As Integer = 810
        Dim inter = y2 - y1

        canvTmp.Children.Clear()

        canvTmp.Children.Add(disegnaTesto("E", 0, 825, 90, 70, 50, TextAlignment.Right))
        canvTmp.Children.Add(disegnaTesto(meseTmp, 90, 825, 720, 70, 50, TextAlignment.Center))
        canvTmp.Children.Add(disegnaTesto("I", 810, 825, 90, 70, 50, TextAlignment.Left))

        ' The baseline runs 20 units past each face, from x 70 to 830.
        canvTmp.Children.Add(disegnaLinea(y1 - 20, y2 + 20, miY, miY, 2, 0, Brushes.Black))

        canvTmp.Children.Add(disegnaLinea(y1, y1, miY, maY, 8, 0, Brushes.Black))
        canvTmp.Children.Add(disegnaLinea(y2, y2, miY, maY, 8, 0, Brushes.Black))

        ' TipoSpessore 0 selects D and Dt; any other value selects Sd and Sdt.
        If TipoSpessore = 0 Then
            spessori = m_d
            spessoreTotale = m_dt
        Else
            spessori = m_sd
            spessoreTotale = m_sdt
        End If
        arrSpessori = GetArrayFromString(spessori, "|")

        arrDZ.Add(y1)
        ' This check also keeps the division inside the loop from dividing by zero.
        If spessoreTotale <> 0 Then
            For i = 0 To arrSpessori.Count - 1
                ' This accumulates each layer's share of the 720 units between the faces. For
                ' example, with spessoreTotale 0.3 and layers 0.1 and 0.2 it adds 240 and then 480,
                ' giving boundaries 90, 330 and 810, and y2 is then appended again.
                arrDZ.Add(CType(arrSpessori(i) * inter / spessoreTotale, Int32))
                arrDZ(i + 1) += arrDZ(i)
                canvTmp.Children.Add(disegnaLinea(arrDZ(i + 1), arrDZ(i + 1), miY, maY, 1, 0, Brushes.Black))
            Next
            arrDZ.Add(y2)
        End If

        ' TipoGrafico 0 draws temperature, 1 draws both pressures and 2 draws all three. Any other
        ' value leaves only the frame and boundaries.
        If m_tipoGrafico = 0 Or m_tipoGrafico = 2 Then

            pointsTemp = New List(Of Point)

            arrPrev = GetArrayFromString(tempTmp, "|")

            ' Each value is placed at the boundary of the same index in arrDZ. A profile therefore
            ' cannot hold more values than arrDZ has entries, and when spessoreTotale is zero arrDZ
            ' holds only y1.
            For i = 0 To arrPrev.Length - 1
                pointsTemp.Add(New Point(Fix(arrDZ(i)), Fix(YTemperatura(arrPrev(i), miY, maY))))
            Next

            ' Joins consecutive points, so n values give n-1 segments and a single value draws
            ' nothing.
            For i = 0 To pointsTemp.Count - 1
                If i < pointsTemp.Count - 1 Then
                    canvTmp.Children.Add(disegnaLinea(pointsTemp(i).X, pointsTemp(i + 1).X, pointsTemp(i).Y, pointsTemp(i + 1).Y, 2, 0, Brushes.Red))
                End If
            Next
        End If

        If m_tipoGrafico = 1 Or m_tipoGrafico = 2 Then

            pointsPresSat = New List(Of Point)
            pointsPresVap = New List(Of Point)

            arrPrev = GetArrayFromString(psTmp, "|")
            For i = 0 To arrPrev.Length - 1
                pointsPresSat.Add(New Point(Fix(arrDZ(i)), Fix(YPressione(arrPrev(i), miY, maY))))
            Next
            For i = 0 To pointsPresSat.Count - 1
                If i < pointsPresSat.Count - 1 Then
                    ' With thickness 2, the dash pattern 4, 2 gives 8-unit dashes and 4-unit gaps,
                    ' because WPF scales dashes by stroke thickness.
                    canvTmp.Children.Add(disegnaLinea(pointsPresSat(i).X, pointsPresSat(i + 1).X, pointsPresSat(i).Y, pointsPresSat(i + 1).Y, 2, 2, Brushes.Black))
                End If
            Next

            arrPrev = GetArrayFromString(pvTmp, "|")
            For i = 0 To arrPrev.Length - 1
                pointsPresVap.Add(New Point(Fix(arrDZ(i)), Fix(YPressione(arrPrev(i), miY, maY))))
            Next
            For i = 0 To pointsPresVap.Count - 1
                If i < pointsPresVap.Count - 1 Then
                    canvTmp.Children.Add(disegnaLinea(pointsPresVap(i).X, pointsPresVap(i + 1).X, pointsPresVap(i).Y, pointsPresVap(i + 1).Y, 2, 0, Brushes.Blue))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The arguments are x1, x2, y1, y2, in that order. The dash array is 4 followed by spazio, so
    ''' a spazio of 0 draws a solid line.
    ''' </summary>
    Private Function disegnaLinea(x1 As Integer, x2 As Integer, y1 As Integer, y2 As Integer, spessore As Integer, spazio As Integer, colore As Brush) As Line
        Dim lin As New Line
        Dim dashes As New DoubleCollection()

        dashes.Add(4)
        dashes.Add(spazio)

        lin.Stroke = colore
        lin.StrokeThickness = spessore
        lin.StrokeDashArray = dashes

        lin.X1 = x1
        lin.X2 = x2
        lin.Y1 = y1
        lin.Y2 = y2

        Return lin
    End Function

    ''' <summary>
    ''' Positions the text through its top-left margin, which offsets it from the canvas origin
    ''' because no Canvas.Left or Canvas.Top is set.
    ''' </summary>
    Private Function disegnaTesto(testo As String, left As Integer, top As Integer, width As Integer, height As Integer, fntSize As Integer, align As TextAlignment) As TextBlock
        Return New TextBlock With {
            .Margin = New Thickness(left, top, 0, 0),
            .Width = width,
            .Height = height,
            .FontSize = fntSize,
            .Foreground = Brushes.Black,
            .TextAlignment = align,
            .Text = testo
        }
    End Function

    ''' <summary>
    ''' Maps 0 to 3000 linearly onto the baseline-to-top range. For example, 1500 gives 820 - 400 =
    ''' 420. Values above 3000 are clamped to maY, but negative values fall below the baseline.
    ''' </summary>
    Private Function YPressione(p As Single, miY As Integer, maY As Integer) As Double

        YPressione = miY + p * (maY - miY) / 3000
        If YPressione < maY Then
            YPressione = maY
        End If

    End Function

    ''' <summary>
    ''' inc is 5 * -800 / 30 = -133.3, rounded to -133 on assignment to Integer, which moves zero up
    ''' to y 687. Each unit then rises 800/30 units, so 10 gives 687 - 266.7 = 420.3. Values above
    ''' 25 clamp to maY, and values near -5 land on the baseline.
    ''' </summary>
    Private Function YTemperatura(p As Single, miY As Integer, maY As Integer) As Double

        Dim inc As Integer = (Math.Abs(-5) * (maY - miY)) / (25 + Math.Abs(-5))

        YTemperatura = miY + inc + p * (maY - miY) / 30
        If YTemperatura < maY Then
            YTemperatura = maY
        End If

    End Function
End Class
