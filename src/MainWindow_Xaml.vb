Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows
Partial Class MainWindow
    Inherits Fluent.RibbonWindow
    ''' <summary>
    ''' Friend WithEvents fields can be wired with Handles clauses in any part of this partial
    ''' class. Assigning a new control to one of these fields moves those handlers onto the new
    ''' control. Until a field is assigned it is Nothing, and no handler fires.
    ''' </summary>
    ''' <summary>
    ''' This is a RibbonTabItem, not a button, so handlers attached to it receive tab events rather
    ''' than clicks.
    ''' </summary>
    ''' <summary>
    ''' Each icon has its own field, apart from its button, so code can reach the glyph directly.
    ''' </summary>
End Class
