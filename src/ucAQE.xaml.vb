Imports System.Windows.Threading
Imports C1.WPF.FlexGrid
Imports Chilkat
Imports C1.WPF
Imports System.Windows.Interop
Imports System.Printing
Imports System.Drawing.Printing

Partial Public Class ucAQE
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Public and writable by any holder of this control; Nothing until assigned.
    ''' </summary>
    Public descrElemento As String
    ''' <summary>
    ''' Private flag that starts False until this class sets it.
    ''' </summary>
    Private bCarica As Boolean

End Class
