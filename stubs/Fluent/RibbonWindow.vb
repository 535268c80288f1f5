' Stand-in for Fluent.RibbonWindow: the window that hosts a ribbon; a plain WPF Window here.
Imports System.Windows

Namespace Fluent
    Public Class RibbonWindow
        Inherits Window
    End Class
End Namespace
