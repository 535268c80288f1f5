Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports C1.WPF


Partial Public Class ucAPE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Declared WithEvents so any Handles clause in this partial class can bind to these controls;
    ''' assigning a different control to a field moves its handlers to that control.
    ''' </summary>
    ''' <summary>
    ''' Despite the lbl prefix these two are TextBlocks, not Labels, so code must set Text rather
    ''' than Content.
    ''' </summary>
End Class
