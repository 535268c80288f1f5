' Stand-in for MaterialDesignThemes.Wpf.PackIcon, its markup extension and PackIconKind (only the kinds the
' program names, in its .xaml, its code and the icon names its view models bind). Drawing: the kind's
' first letter in a square of the icon's size.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace MaterialDesignThemes.Wpf

    Public Enum PackIconKind
        Add
        AirHumidifier
        Alert
        AlertCircle
        AlphaGCircle
        AlphaPCircle
        AlphabetS
        ApproximatelyEqualBox
        ArrowAll
        ArrowCollapseUp
        ArrowExpandDown
        ArrowLeft
        Autorenew
        BackupRestore
        Blur
        BorderAll
        Buffer
        Cached
        Calculator
        ChairRolling
        CheckCircle
        CloseBox
        CloseCircle
        Codepen
        Collage
        ContentCopy
        ContentDuplicate
        Crosshairs
        Database
        DatabaseImport
        Delete
        Elevator
        EmoticonHappy
        EmoticonSad
        Equal
        Fan
        FanOff
        FileEditOutline
        FileExportOutline
        FileImportOutline
        FileRemove
        FileSearch
        Fire
        FloorPlan
        FormatListBulleted
        HotTub
        Import
        Information
        Link
        LinkOff
        Lock
        LockOpen
        LockOpenOutline
        LockOutline
        LooksOne
        LooksTwo
        Magnify
        MapMarker
        Menu
        Minus
        MinusBox
        MinusBoxMultiple
        OfficeBuilding
        PackageVariantClosed
        PageLayoutSidebarRight
        PineTree
        Plus
        PowerPlug
        Radiator
        RayStart
        ReloadAlert
        SolarPanel
        SquareOutline
        Stairs
        StairsUp
        Star
        Table
        TextureBox
        VectorSquare
        Wall
        Warehouse
        WaterBoiler
        Waves
        WhiteBalanceSunny
    End Enum

    Public Class PackIcon
        Inherits Control

        Public Shared ReadOnly KindProperty As DependencyProperty = DependencyProperty.Register("Kind", GetType(PackIconKind), GetType(PackIcon), New FrameworkPropertyMetadata(PackIconKind.Add, FrameworkPropertyMetadataOptions.AffectsRender))

        Shared Sub New()
            WidthProperty.OverrideMetadata(GetType(PackIcon), New FrameworkPropertyMetadata(16.0))
            HeightProperty.OverrideMetadata(GetType(PackIcon), New FrameworkPropertyMetadata(16.0))
            ForegroundProperty.OverrideMetadata(GetType(PackIcon), New FrameworkPropertyMetadata(Brushes.Black, FrameworkPropertyMetadataOptions.AffectsRender Or FrameworkPropertyMetadataOptions.Inherits))
        End Sub

        Public Property Kind As PackIconKind
            Get
                Return CType(GetValue(KindProperty), PackIconKind)
            End Get
            Set(value As PackIconKind)
                SetValue(KindProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnRender(dc As DrawingContext)
            Dim size = Math.Max(1.0, Math.Min(ActualWidth, ActualHeight))
            dc.DrawRectangle(Brushes.Transparent, New Pen(Foreground, 1), New Rect(0.5, 0.5, size - 1, size - 1))
            Dim ft As New FormattedText(Kind.ToString().Substring(0, 1), CultureInfo.InvariantCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), size * 0.7, Foreground, 1.0)
            dc.DrawText(ft, New Point((size - ft.Width) / 2, (size - ft.Height) / 2))
        End Sub
    End Class

    ''' <summary>{materialDesign:PackIcon Kind=..., Size=...}</summary>
    <MarkupExtensionReturnType(GetType(PackIcon))>
    Public Class PackIconExtension
        Inherits MarkupExtension

        ''' <summary>
        ''' The library's extension also takes Kind, or Kind and Size, as constructor arguments, as
        ''' in {materialDesign:PackIcon Star}; with no such constructors here, only the named form
        ''' works.
        ''' </summary>
        Public Property Kind As PackIconKind
        Public Property Size As Double?

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Dim icon As New PackIcon With {.Kind = Kind}
            If Size.HasValue Then
                icon.Width = Size.Value
                icon.Height = Size.Value
            End If
            Return icon
        End Function
    End Class

End Namespace
