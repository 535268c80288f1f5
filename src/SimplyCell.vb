' Concrete CustomCell that adds nothing, so the abstract base can be instantiated.
Imports System.Windows.Controls
Imports System.Windows
Imports C1.WPF.FlexGrid

Imports c1.Wpf


Public Class SimplyCell
    Inherits CustomCell
    Public Sub New(ByVal row As Row)
        MyBase.New(row)
    End Sub
End Class
