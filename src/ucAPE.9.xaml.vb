Partial Public Class ucAPE

    Inherits System.Windows.Controls.UserControl


#Region " Windows Form Designer generated code "


    ''' <summary>
    ''' Each numbered source row is a check box, a label and a unit combo box that share one numeric
    ''' suffix. Keep the suffixes aligned across all three when adding or removing a row.
    ''' </summary>
    ''' <summary>
    ''' Index 14 exists only as a check box. There is no lblFonti14 or cmbFontiUm14, and the Altro
    ''' and Val combo boxes below carry no number.
    ''' </summary>
    ''' <summary>
    ''' These fields are declared WithEvents, so assigning another control to one moves any
    ''' Handles-clause handlers to the new instance and detaches them from the old one.
    ''' </summary>
    ''' <summary>
    ''' Friend scope exposes these controls to any code in the assembly, not just this class.
    ''' </summary>
#End Region


End Class
