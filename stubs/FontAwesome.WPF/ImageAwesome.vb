' Stand-in for FontAwesome.WPF: ImageAwesome and the FontAwesomeIcon values the program's .xaml names.
' Drawing: the icon's first letter in the Foreground brush, as the image source.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

<Assembly: XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")>

Namespace FontAwesome.WPF

    Public Enum FontAwesomeIcon
        None
        FileExcelOutline
        Print
    End Enum

    Public Class ImageAwesome
        Inherits Image

        Public Shared ReadOnly IconProperty As DependencyProperty = DependencyProperty.Register("Icon", GetType(FontAwesomeIcon), GetType(ImageAwesome), New PropertyMetadata(FontAwesomeIcon.None, AddressOf OnIconChanged))
        Public Shared ReadOnly ForegroundProperty As DependencyProperty = DependencyProperty.Register("Foreground", GetType(Brush), GetType(ImageAwesome), New PropertyMetadata(Brushes.Black, AddressOf OnIconChanged))

        Public Property Icon As FontAwesomeIcon
            Get
                Return CType(GetValue(IconProperty), FontAwesomeIcon)
            End Get
            Set(value As FontAwesomeIcon)
                SetValue(IconProperty, value)
            End Set
        End Property

        Public Property Foreground As Brush
            Get
                Return CType(GetValue(ForegroundProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(ForegroundProperty, value)
            End Set
        End Property

        Private Shared Sub OnIconChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim img = DirectCast(d, ImageAwesome)
            ' The library draws the icon's own FontAwesome glyph; here the geometry is a Segoe UI
            ' letter at size 16, which the Image then scales to its own size.
            Dim ft As New FormattedText(img.Icon.ToString().Substring(0, 1), CultureInfo.InvariantCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), 16, img.Foreground, 1.0)
            img.Source = New DrawingImage(New GeometryDrawing(img.Foreground, Nothing, ft.BuildGeometry(New Point(0, 0))))
        End Sub
    End Class

End Namespace
