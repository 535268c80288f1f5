' Stand-in for MahApps.Metro.IconPacks.PackIconFontAwesome and the kinds the program's .xaml names.
' Drawing: the kind's first letter in a square of the icon's size.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace MahApps.Metro.IconPacks

    Public Enum PackIconFontAwesomeKind
        None
        AirFreshenerSolid
        ArrowCircleDown
        ArrowCircleOUp
        BackupSolid
        Download
        Files
        FireSolid
        GlassWhiskeySolid
        HexagonSolid
        HotTubSolid
        PlugSolid
        RoadSolid
        TimesCircle
        Trash
        TreeSolid
    End Enum

    Public Class PackIconFontAwesome
        Inherits Control

        Public Shared ReadOnly KindProperty As DependencyProperty = DependencyProperty.Register("Kind", GetType(PackIconFontAwesomeKind), GetType(PackIconFontAwesome), New FrameworkPropertyMetadata(PackIconFontAwesomeKind.None, FrameworkPropertyMetadataOptions.AffectsRender))

        Shared Sub New()
            WidthProperty.OverrideMetadata(GetType(PackIconFontAwesome), New FrameworkPropertyMetadata(16.0))
            HeightProperty.OverrideMetadata(GetType(PackIconFontAwesome), New FrameworkPropertyMetadata(16.0))
        End Sub

        Public Property Kind As PackIconFontAwesomeKind
            Get
                Return CType(GetValue(KindProperty), PackIconFontAwesomeKind)
            End Get
            Set(value As PackIconFontAwesomeKind)
                SetValue(KindProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim size = Math.Max(1.0, Math.Min(ActualWidth, ActualHeight))
            Dim brush = If(Foreground, Brushes.Black)
            ' Kind None still draws this outline and an "N", while the library shows nothing for
            ' None.
            dc.DrawRectangle(Brushes.Transparent, New Pen(brush, 1), New Rect(0.5, 0.5, size - 1, size - 1))
            Dim ft As New FormattedText(Kind.ToString().Substring(0, 1), CultureInfo.InvariantCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), size * 0.7, brush, 1.0)
            dc.DrawText(ft, New Point((size - ft.Width) / 2, (size - ft.Height) / 2))
        End Sub
    End Class

End Namespace
