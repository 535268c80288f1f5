' Stand-in for the Fluent ribbon library: first skeleton.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")>
<Assembly: XmlnsPrefix("urn:fluent-ribbon", "fluent")>

Namespace Fluent
    Public Class RibbonWindow
        Inherits Window
    End Class
    Public Class Ribbon
        Inherits TabControl
        Public Property SelectedTabIndex As Integer
        Public Event SelectedTabChanged As SelectionChangedEventHandler
    End Class
    Public Class RibbonTabItem
        Inherits TabItem
    End Class
    Public Class RibbonGroupBox
        Inherits HeaderedItemsControl
    End Class
    Public Class Button
        Inherits System.Windows.Controls.Button
    End Class
    Public Class Backstage
        Inherits ContentControl
        Public Property IsOpen As Boolean
        Public Event IsOpenChanged As DependencyPropertyChangedEventHandler
    End Class
    Public Class StartScreen
        Inherits Backstage
    End Class
    Public Class BackstageTabControl
        Inherits TabControl
    End Class
    Public Class BackstageTabItem
        Inherits TabItem
    End Class
    Public Class QuickAccessMenuItem
        Inherits MenuItem
    End Class
End Namespace
