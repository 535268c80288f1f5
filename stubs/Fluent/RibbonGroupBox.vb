' Stand-in for Fluent.RibbonGroupBox: a HeaderedItemsControl laying out its buttons in a row.
Imports System.Windows
Imports System.Windows.Controls

Namespace Fluent
    Public Class RibbonGroupBox
        Inherits HeaderedItemsControl

        Private Shared ReadOnly RowPanel As New ItemsPanelTemplate(New FrameworkElementFactory(GetType(WrapPanel)))

        Public Sub New()
            ItemsPanel = RowPanel
            Margin = New Thickness(2, 0, 6, 0)
        End Sub
    End Class
End Namespace
