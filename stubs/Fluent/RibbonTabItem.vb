' Stand-in for Fluent.RibbonTabItem: a TabItem whose content is its row of RibbonGroupBoxes.
Imports System.Windows.Controls
Imports System.Windows.Markup

Namespace Fluent
    <ContentProperty("Groups")>
    Public Class RibbonTabItem
        Inherits TabItem

        Private ReadOnly _groupsPanel As New StackPanel With {.Orientation = Orientation.Horizontal}

        Public Sub New()
            Content = _groupsPanel
        End Sub

        Public ReadOnly Property Groups As UIElementCollection
            Get
                Return _groupsPanel.Children
            End Get
        End Property
    End Class
End Namespace
