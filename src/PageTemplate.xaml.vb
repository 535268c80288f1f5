' Page layout control: shows today's date in the left footer and turns a margin into outer grid
' band sizes.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PageTemplate
    Inherits UserControl

    Public Sub New()

        InitializeComponent()

        FooterLeft.Text = Date.Today.ToShortDateString()

    End Sub

    Public Sub SetPageMargin(ByVal margin As Thickness)

        ' Rows and columns 0 and 2 are the bands around index 1.
        LayoutRoot.RowDefinitions(0).Height = New GridLength(margin.Top)
        LayoutRoot.RowDefinitions(2).Height = New GridLength(margin.Bottom)
        LayoutRoot.ColumnDefinitions(0).Width = New GridLength(margin.Left)
        LayoutRoot.ColumnDefinitions(2).Width = New GridLength(margin.Right)
    End Sub

End Class
