Option Strict Off
Option Explicit On


Imports C1.WPF
Imports C1.WPF.FlexGrid
Imports System.Windows


Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' WithEvents lets Handles clauses in other parts of this partial class bind to these controls.
    ''' Assigning a new instance to one of these fields moves its handlers to that instance and
    ''' leaves the old control unhandled. Friend makes every field reachable from anywhere in the
    ''' assembly.
    ''' </summary>
End Class
