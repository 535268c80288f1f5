Imports System.Windows.Controls.Primitives
Imports Fluent

Partial Public Class ucAPEConv

    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Because these are WithEvents fields, any handler bound with Handles follows the field.
    ''' Assigning a new control moves the handler to it, and setting the field to Nothing detaches
    ''' it.
    ''' </summary>
    ''' <summary>
    ''' The digit in each name gives the order of the building systems: heating, cooling,
    ''' ventilation, hot water, lighting and transport. Keep that order when adding or renaming one.
    ''' </summary>
    ''' <summary>
    ''' This is the first land-registry record: municipality name, registry code, registry type,
    ''' section, sheet and parcel. Then come eight txtda fields and twenty other sub-unit fields,
    ''' all ending in Cat1.
    ''' </summary>
    ''' <summary>
    ''' The second land-registry record uses the same field order as the first, with the suffix
    ''' Cat2. Code that reads both records by name must change the suffix only.
    ''' </summary>

#Region "CheckBox Lavorazioni"

#End Region

#Region "Categorie"


#End Region

End Class
