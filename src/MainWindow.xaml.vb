' Holds state on the Main window: an array of title-and-UserControl pairs, which is Nothing until
' something allocates it, and two Boolean flags that start False.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Chilkat

Imports System.Dynamic
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows.Forms.DataVisualization.Charting
Imports C1.WPF.FlexGrid
Imports Fluent
Imports System.Windows.Threading

Imports System.Windows.Media.Animation
Imports C1.WPF
Imports System.Printing

Partial Class Main

    ''' <summary>
    ''' Pairs a title string with the UserControl it labels; the constructor only stores the two
    ''' values it is given.
    ''' </summary>
    Private Class pagine_report
        Public titolo As String
        Public uc As UserControl
        Public Sub New(p_titolo As String, p_uc As UserControl)
            Me.titolo = p_titolo
            Me.uc = p_uc
        End Sub
    End Class

    Private listaPagineProgetto() As pagine_report


    Public ariaInizializzata As Boolean = False
    Dim _initializingControls As Boolean = False

End Class
