' Stand-in for Fluent.Backstage: the "File" button of the ribbon; while IsOpen its Content covers the
' window (shown in the window's adorner layer, outside the ribbon, so it stays usable when the ribbon
' is disabled).
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace Fluent
    <ContentProperty("Content")>
    Public Class Backstage
        Inherits Control

        Public Shared ReadOnly IsOpenProperty As DependencyProperty =
            DependencyProperty.Register("IsOpen", GetType(Boolean), GetType(Backstage),
                                        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnIsOpenChanged))
        Public Shared ReadOnly ContentProperty As DependencyProperty =
            DependencyProperty.Register("Content", GetType(Object), GetType(Backstage))

        Public Event IsOpenChanged As DependencyPropertyChangedEventHandler

        Private _layer As AdornerLayer
        Private _cover As CoverAdorner

        Public Sub New()
            Template = CreateTemplate()
            AddHandler Loaded, Sub() UpdateCover()
        End Sub

        Public Property IsOpen As Boolean
            Get
                Return CBool(GetValue(IsOpenProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsOpenProperty, value)
            End Set
        End Property

        Public Property Content As Object
            Get
                Return GetValue(ContentProperty)
            End Get
            Set(value As Object)
                SetValue(ContentProperty, value)
            End Set
        End Property

        ''' <summary>The look of the control inside the ribbon: a "File" toggle bound to IsOpen.</summary>
        Protected Overridable Function CreateTemplate() As ControlTemplate
            Dim toggle As New FrameworkElementFactory(GetType(ToggleButton))
            toggle.SetValue(ContentControl.ContentProperty, "File")
            toggle.SetValue(FrameworkElement.MarginProperty, New Thickness(2))
            toggle.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsOpen") With {.RelativeSource = RelativeSource.TemplatedParent, .Mode = BindingMode.TwoWay})
            Return New ControlTemplate(GetType(Backstage)) With {.VisualTree = toggle}
        End Function

        ''' <summary>Whether the open cover has a button that closes it.</summary>
        Protected Overridable ReadOnly Property HasCloseButton As Boolean
            Get
                Return True
            End Get
        End Property

        Private Shared Sub OnIsOpenChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(d, Backstage).OnIsOpenChanged(e)
        End Sub

        Private Sub OnIsOpenChanged(e As DependencyPropertyChangedEventArgs)
            UpdateCover()
            RaiseEvent IsOpenChanged(Me, e)
        End Sub

        ' Shows or hides the content over the window's content; before the control is loaded this waits
        ' for Loaded. The cover is built once and added to or removed from the adorner layer.
        Private Sub UpdateCover()
            If IsOpen Then
                If _layer IsNot Nothing OrElse Not IsLoaded Then Return
                Dim wnd = Window.GetWindow(Me)
                Dim root = If(wnd Is Nothing, Nothing, TryCast(wnd.Content, UIElement))
                If root Is Nothing Then Return
                _layer = AdornerLayer.GetAdornerLayer(root)
                If _layer Is Nothing Then Return

                If _cover Is Nothing OrElse _cover.AdornedElement IsNot root Then
                    Dim panel As New DockPanel With {.Background = SystemColors.WindowBrush}
                    If HasCloseButton Then
                        Dim back As New System.Windows.Controls.Button With {.Content = "←", .Width = 40, .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(2)}
                        AddHandler back.Click, Sub() IsOpen = False
                        DockPanel.SetDock(back, Dock.Top)
                        panel.Children.Add(back)
                    End If
                    Dim presenter As New ContentPresenter
                    presenter.SetBinding(ContentPresenter.ContentProperty, New Binding("Content") With {.Source = Me})
                    panel.Children.Add(presenter)
                    _cover = New CoverAdorner(root, panel)
                End If
                _layer.Add(_cover)
            ElseIf _layer IsNot Nothing Then
                _layer.Remove(_cover)
                _layer = Nothing
            End If
        End Sub

        ' An adorner that fills the adorned element with one child.
        Private Class CoverAdorner
            Inherits Adorner

            Private ReadOnly _child As UIElement

            Public Sub New(adorned As UIElement, child As UIElement)
                MyBase.New(adorned)
                _child = child
                AddVisualChild(child)
            End Sub

            Protected Overrides ReadOnly Property VisualChildrenCount As Integer
                Get
                    Return 1
                End Get
            End Property

            Protected Overrides Function GetVisualChild(index As Integer) As Visual
                Return _child
            End Function

            Protected Overrides Function MeasureOverride(constraint As Size) As Size
                _child.Measure(AdornedElement.RenderSize)
                Return AdornedElement.RenderSize
            End Function

            Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
                _child.Arrange(New Rect(finalSize))
                Return finalSize
            End Function
        End Class
    End Class

    ''' <summary>Stand-in for Fluent.StartScreen: a backstage shown at start-up, opened and closed by the
    ''' program; it has no button of its own in the ribbon.</summary>
    Public Class StartScreen
        Inherits Backstage

        Protected Overrides Function CreateTemplate() As ControlTemplate
            Return Nothing
        End Function

        Protected Overrides ReadOnly Property HasCloseButton As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>Stand-in for Fluent.BackstageTabControl: a TabControl with its tabs on the left; items that
    ''' are not tabs (buttons) stand in the tab strip as they are.</summary>
    Public Class BackstageTabControl
        Inherits TabControl

        Public Sub New()
            TabStripPlacement = Dock.Left
        End Sub

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is UIElement
        End Function
    End Class

    ''' <summary>Stand-in for Fluent.BackstageTabItem: a tab of the backstage.</summary>
    Public Class BackstageTabItem
        Inherits TabItem
    End Class
End Namespace
