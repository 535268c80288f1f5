Imports System.Windows.Controls
Imports System.Windows.Xps.Packaging
Imports System.IO.Packaging

Partial Public Class ucAPE
    Inherits Global.System.Windows.Controls.UserControl

    ''' <summary>
    ''' Second cadastral record: a type choice, section, sheet and parcel, eight sub-unit boxes,
    ''' then twenty more. WithEvents lets Handles clauses anywhere in this partial class attach to
    ''' these fields, so renaming a field means renaming those clauses too.
    ''' </summary>
    ''' <summary>
    ''' Typed as Grid despite the names, so only Grid members can be used on these six.
    ''' </summary>
    ''' <summary>
    ''' For new buildings the class is free text; for existing ones it is picked from a ComboBox, so
    ''' reading the two values takes different code.
    ''' </summary>
    ''' <summary>
    ''' Each energy source is a checkbox, a label and a unit ComboBox sharing one number suffix;
    ''' keep the suffixes matched when adding a source.
    ''' </summary>
End Class
