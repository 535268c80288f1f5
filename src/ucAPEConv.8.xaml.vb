Imports System.Windows.Controls.Primitives

Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these boxes. Because the fields are Friend, any code
    ''' in the assembly can assign a new control, which moves those handlers to it and detaches them
    ''' from the old one.
    ''' </summary>












    ''' <summary>
    ''' Typed as Grid despite the prefix, so code that reaches it handles a panel with children, not
    ''' an image source.
    ''' </summary>









    ''' <summary>
    ''' For numbers 1 to 13, each checkbox shares its number with one label and one unit combo box,
    ''' so renumbering one of the three means renumbering the others.
    ''' </summary>


























    ''' <summary>
    ''' Number 14 has no lblFonti or cmbFontiUm field of its own; the next three combo boxes are
    ''' declared right after it instead.
    ''' </summary>







    ''' <summary>
    ''' Unlike the TextBox fields, these labels show their value through Content.
    ''' </summary>


    ''' <summary>
    ''' lblVolume, lblSd and lblSV are declared as TextBox, not Label, so their value goes through
    ''' Text rather than Content.
    ''' </summary>




End Class
