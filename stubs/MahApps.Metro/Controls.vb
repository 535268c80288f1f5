' Stand-in for MahApps.Metro.Controls: ToggleSwitch, ProgressRing, TextBoxHelper, ControlsHelper and the
' FindChildren tree helper, as the program uses them. Drawing is plain WPF (CheckBox, ProgressBar).
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls

Namespace MahApps.Metro.Controls

    ''' <summary>On/off switch: IsChecked, Checked/Unchecked/Click as a toggle button; Header is shown as its content.</summary>
    Public Class ToggleSwitch
        Inherits CheckBox

        Public Shared ReadOnly HeaderProperty As DependencyProperty = DependencyProperty.Register("Header", GetType(Object), GetType(ToggleSwitch), New PropertyMetadata(Nothing, AddressOf OnLabelChanged))
        Public Shared ReadOnly OnLabelProperty As DependencyProperty = DependencyProperty.Register("OnLabel", GetType(String), GetType(ToggleSwitch), New PropertyMetadata("On", AddressOf OnLabelChanged))
        Public Shared ReadOnly OffLabelProperty As DependencyProperty = DependencyProperty.Register("OffLabel", GetType(String), GetType(ToggleSwitch), New PropertyMetadata("Off", AddressOf OnLabelChanged))

        Public Sub New()
            UpdateContent()
        End Sub

        Public Property Header As Object
            Get
                Return GetValue(HeaderProperty)
            End Get
            Set(value As Object)
                SetValue(HeaderProperty, value)
            End Set
        End Property

        Public Property OnLabel As String
            Get
                Return CStr(GetValue(OnLabelProperty))
            End Get
            Set(value As String)
                SetValue(OnLabelProperty, value)
            End Set
        End Property

        Public Property OffLabel As String
            Get
                Return CStr(GetValue(OffLabelProperty))
            End Get
            Set(value As String)
                SetValue(OffLabelProperty, value)
            End Set
        End Property

        Private Shared Sub OnLabelChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, ToggleSwitch).UpdateContent()
        End Sub

        Protected Overrides Sub OnChecked(e As RoutedEventArgs)
            MyBase.OnChecked(e)
            UpdateContent()
        End Sub

        Protected Overrides Sub OnUnchecked(e As RoutedEventArgs)
            MyBase.OnUnchecked(e)
            UpdateContent()
        End Sub

        ' Stand-in drawing: the check box shows "Header: On/Off".
        Private Sub UpdateContent()
            Dim state As String = If(IsChecked = True, OnLabel, OffLabel)
            Content = If(Header Is Nothing, state, Header.ToString() & ": " & state)
        End Sub
    End Class

    ''' <summary>Busy indicator: IsActive runs an indeterminate bar and shows it; inactive it is hidden.</summary>
    Public Class ProgressRing
        Inherits ProgressBar

        Public Shared ReadOnly IsActiveProperty As DependencyProperty = DependencyProperty.Register("IsActive", GetType(Boolean), GetType(ProgressRing), New PropertyMetadata(True, AddressOf OnIsActiveChanged))

        Public Sub New()
            IsIndeterminate = True
            MinWidth = 60
            MinHeight = 8
        End Sub

        Public Property IsActive As Boolean
            Get
                Return CBool(GetValue(IsActiveProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property

        Private Shared Sub OnIsActiveChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim r = DirectCast(d, ProgressRing)
            r.IsIndeterminate = CBool(e.NewValue)
            r.Opacity = If(CBool(e.NewValue), 1.0, 0.0)
        End Sub
    End Class

    ''' <summary>Attached text box options (no visual effect in the stand-in; values are stored and read back).</summary>
    Public NotInheritable Class TextBoxHelper
        Public Shared ReadOnly ClearTextButtonProperty As DependencyProperty = DependencyProperty.RegisterAttached("ClearTextButton", GetType(Boolean), GetType(TextBoxHelper), New PropertyMetadata(False))
        Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.RegisterAttached("Watermark", GetType(String), GetType(TextBoxHelper), New PropertyMetadata(String.Empty))

        Public Shared Function GetClearTextButton(obj As DependencyObject) As Boolean
            Return CBool(obj.GetValue(ClearTextButtonProperty))
        End Function
        Public Shared Sub SetClearTextButton(obj As DependencyObject, value As Boolean)
            obj.SetValue(ClearTextButtonProperty, value)
        End Sub

        Public Shared Function GetWatermark(obj As DependencyObject) As String
            Return CStr(obj.GetValue(WatermarkProperty))
        End Function
        Public Shared Sub SetWatermark(obj As DependencyObject, value As String)
            obj.SetValue(WatermarkProperty, value)
        End Sub
    End Class

    ''' <summary>ContentCharacterCasing: Upper turns a string Content of a ContentControl to upper case.</summary>
    Public NotInheritable Class ControlsHelper
        Public Shared ReadOnly ContentCharacterCasingProperty As DependencyProperty = DependencyProperty.RegisterAttached("ContentCharacterCasing", GetType(CharacterCasing), GetType(ControlsHelper), New PropertyMetadata(CharacterCasing.Normal, AddressOf OnCasingChanged))

        Public Shared Function GetContentCharacterCasing(obj As DependencyObject) As CharacterCasing
            Return CType(obj.GetValue(ContentCharacterCasingProperty), CharacterCasing)
        End Function
        Public Shared Sub SetContentCharacterCasing(obj As DependencyObject, value As CharacterCasing)
            obj.SetValue(ContentCharacterCasingProperty, value)
        End Sub

        Private Shared Sub OnCasingChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            ' Unlike the library, whose templates read this value to show the text in upper case
            ' without touching Content, this replaces a string Content with its upper-case copy on
            ' each Loaded event. Content set after loading stays as given until the control loads
            ' again, Lower changes nothing, and a target that is not a ContentControl throws on
            ' this cast.
            Dim cc = DirectCast(d, ContentControl)
            AddHandler cc.Loaded, Sub()
                                      Dim s = TryCast(cc.Content, String)
                                      If s IsNot Nothing AndAlso GetContentCharacterCasing(cc) = CharacterCasing.Upper Then cc.Content = s.ToUpper()
                                  End Sub
        End Sub
    End Class

    ''' <summary>Logical tree helper.</summary>
    Public Module TreeHelper
        ''' <summary>All logical descendants of type T, depth first (the program walks panels of images, passing False:
        ''' no visual-tree walk).</summary>
        <Extension>
        Public Iterator Function FindChildren(Of T As DependencyObject)(source As DependencyObject, Optional forceUsingTheVisualTreeHelper As Boolean = False) As IEnumerable(Of T)
            ' forceUsingTheVisualTreeHelper is ignored, so True still walks the logical tree,
            ' where the library then walks the visual tree.
            For Each child In LogicalTreeHelper.GetChildren(source).OfType(Of DependencyObject)()
                Dim typed = TryCast(child, T)
                If typed IsNot Nothing Then Yield typed
                For Each d In FindChildren(Of T)(child)
                    Yield d
                Next
            Next
        End Function
    End Module

End Namespace
