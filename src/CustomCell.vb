' Base cell for grid rows: a horizontal StackPanel whose last child is a TextBlock bound to the
' Categoria property of the row's data item. It rebinds when the row changes and offers a helper
' for loading image resources.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Data
Imports C1.WPF.FlexGrid

Imports System.Windows.Media
Imports c1.Wpf


Public MustInherit Class CustomCell
    Inherits StackPanel

    Public Sub New(row As Row)
        Orientation = Orientation.Horizontal


        ' add text
        Dim txt As New TextBlock
        txt.VerticalAlignment = VerticalAlignment.Center
        txt.Margin = New Thickness(5, 0, 0, 0)
        ' The TextBlock must be added before BindCell runs, because binding locates it as the last
        ' child.
        Children.Add(txt)

        ' bind everything
        BindCell(row.DataItem)
    End Sub

    ' textblock is always last
    Public ReadOnly Property TextBlock() As TextBlock
        Get
            ' TryCast yields Nothing if another child is appended after the text, so extra
            ' children belong before it.
            Return TryCast(Children(Children.Count - 1), TextBlock)
        End Get
    End Property

    ' use this to handle changes to Image
    Public Overridable WriteOnly Property Row() As C1.WPF.FlexGrid.Row
        Set(value As C1.WPF.FlexGrid.Row)
            BindCell(value.DataItem)
        End Set
    End Property


    ' bind cell to row data item
    Private Sub BindCell(ByVal dataItem As Object)
        Dim bind As Binding = New Binding("Categoria")
        ' Setting Source explicitly binds to the row's item regardless of this panel's
        ' DataContext.
        bind.Source = dataItem
        TextBlock.SetBinding(TextBlock.TextProperty, bind)

    End Sub

    '###################################################################################################
    Public Shared Function GetImageSource(ByVal imageName As String) As ImageSource
        Dim imageSourceConverter = New ImageSourceConverter()
        ' Builds a pack URI into the IXDEZA assembly, so the image must be compiled into its
        ' Resources folder as a resource.
        Dim uriSource = String.Format("pack://application:,,,/IXDEZA;component/Resources/{0}", imageName)
        Return DirectCast(imageSourceConverter.ConvertFromString(uriSource), ImageSource)
    End Function
    '###################################################################################################
End Class
