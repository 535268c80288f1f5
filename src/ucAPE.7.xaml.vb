Imports IXDEZA.ENUM
Imports C1.WPF
Imports C1.WPF.Pdf
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Partial Public Class ucAPE
    Inherits UserControl

#Region "Controlli"

    ''' <summary>
    ''' The eight da fields and the twenty AltriSub fields are numbered slots. The Cat1 block below
    ''' repeats this layout field for field, so a slot added to one group belongs in the other too.
    ''' </summary>
    ''' <summary>
    ''' The numeric prefix fixes the order of services: heating, cooling, ventilation, hot water,
    ''' lighting, transport.
    ''' </summary>
    ''' <summary>
    ''' WatermarkTextBox shows its hint only while Text is empty, and the hint never becomes part of
    ''' Text.
    ''' </summary>
    ''' <summary>
    ''' Fields ending in 2 follow the same naming as the Cat1 set.
    ''' </summary>
#End Region

End Class
