' Stand-in for Fluent.Ribbon: a TabControl whose tabs are RibbonTabItems, with the backstage (Menu),
' the start screen and the quick access items shown in a plain strip above the tab headers.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Namespace Fluent
    ''' <summary>
    ''' Unlike Fluent.Ribbon, which is a Control that keeps its tabs in a Tabs collection, this stub
    ''' is itself a TabControl, so its tabs are its Items and its selection comes from Selector.
    ''' </summary>
    Public Class Ribbon
        Inherits TabControl

        Public Shared ReadOnly MenuProperty As DependencyProperty =
            DependencyProperty.Register("Menu", GetType(Object), GetType(Ribbon))
        Public Shared ReadOnly StartScreenProperty As DependencyProperty =
            DependencyProperty.Register("StartScreen", GetType(StartScreen), GetType(Ribbon))

        ''' <summary>Raised when the selected tab changes (the ribbon's own selection only).</summary>
        Public Event SelectedTabChanged As SelectionChangedEventHandler

        Private ReadOnly _quickAccessItems As New ObservableCollection(Of QuickAccessMenuItem)

        Public Sub New()
            Template = CreateTemplate()
        End Sub

        Public Property Menu As Object
            Get
                Return GetValue(MenuProperty)
            End Get
            Set(value As Object)
                SetValue(MenuProperty, value)
            End Set
        End Property

        Public Property StartScreen As StartScreen
            Get
                Return CType(GetValue(StartScreenProperty), StartScreen)
            End Get
            Set(value As StartScreen)
                SetValue(StartScreenProperty, value)
            End Set
        End Property

        Public ReadOnly Property QuickAccessItems As ObservableCollection(Of QuickAccessMenuItem)
            Get
                Return _quickAccessItems
            End Get
        End Property

        ''' <summary>
        ''' Unlike Fluent.Ribbon, where SelectedTabIndex is a dependency property, this stub only
        ''' wraps SelectedIndex, so a binding cannot target SelectedTabIndex and must use
        ''' SelectedIndex instead.
        ''' </summary>
        Public Property SelectedTabIndex As Integer
            Get
                Return SelectedIndex
            End Get
            Set(value As Integer)
                SelectedIndex = value
            End Set
        End Property

        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            RaiseEvent SelectedTabChanged(Me, e)
        End Sub

        ' Top strip (backstage button, quick access items, start screen), tab headers, selected tab's groups.
        Private Shared Function CreateTemplate() As ControlTemplate
            Dim root As New FrameworkElementFactory(GetType(DockPanel))

            Dim strip As New FrameworkElementFactory(GetType(StackPanel))
            strip.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            strip.SetValue(DockPanel.DockProperty, Dock.Top)
            Dim menuHost As New FrameworkElementFactory(GetType(ContentPresenter))
            menuHost.SetValue(ContentPresenter.ContentProperty, New TemplateBindingExtension(MenuProperty))
            strip.AppendChild(menuHost)
            Dim qat As New FrameworkElementFactory(GetType(System.Windows.Controls.Menu))
            qat.SetBinding(ItemsControl.ItemsSourceProperty, New Binding("QuickAccessItems") With {.RelativeSource = RelativeSource.TemplatedParent})
            strip.AppendChild(qat)
            Dim startHost As New FrameworkElementFactory(GetType(ContentPresenter))
            startHost.SetValue(ContentPresenter.ContentProperty, New TemplateBindingExtension(StartScreenProperty))
            strip.AppendChild(startHost)
            root.AppendChild(strip)

            Dim headers As New FrameworkElementFactory(GetType(TabPanel))
            headers.SetValue(Panel.IsItemsHostProperty, True)
            headers.SetValue(DockPanel.DockProperty, Dock.Top)
            root.AppendChild(headers)

            Dim content As New FrameworkElementFactory(GetType(ContentPresenter))
            content.SetValue(ContentPresenter.ContentProperty, New TemplateBindingExtension(SelectedContentProperty))
            content.SetValue(ContentPresenter.ContentTemplateProperty, New TemplateBindingExtension(SelectedContentTemplateProperty))
            content.SetValue(FrameworkElement.MarginProperty, New Thickness(2))
            root.AppendChild(content)

            Return New ControlTemplate(GetType(Ribbon)) With {.VisualTree = root}
        End Function
    End Class
End Namespace
