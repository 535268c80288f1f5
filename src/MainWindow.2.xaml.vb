#Region "Imports"

Imports C1.WPF
Imports Fluent
Imports ChilkatP = Chilkat.Pdf
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Controls
Imports System.Printing
Imports System.Windows.Xps.Packaging
Imports System.Windows.Media.TextFormatting
Imports System.Windows.Xps
Imports MaterialDesignThemes.Wpf
Imports C1.WPF.FlexGrid
Imports System.Collections.ObjectModel

#End Region

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Dichiarazioni variabili"

    ''' <summary>
    ''' Typed as Object, so members used on it are resolved only at run time; a call to a member the
    ''' current object lacks fails only when that line runs.
    ''' </summary>
    Private uc As Object
    ''' <summary>
    ''' Boolean fields start as False until something sets them.
    ''' </summary>
    Private propostaChiusura As Boolean
    Private nomeDocumentoInApertura As String
    Private quale_Proc_Interrotto As common.proc_Interr

    ''' <summary>
    ''' All three strings start as Nothing, not as an empty string; String.IsNullOrEmpty covers both
    ''' states when checking them.
    ''' </summary>
    Private mailUtente, chiaveUtente, fileDaAprire As String

#End Region

    ''' <summary>
    ''' These fields are WithEvents, so any Handles clauses on them are attached when the field is
    ''' assigned. If a field is pointed at another object, the handlers move to that object, and
    ''' assigning Nothing detaches them. Through IComponentConnector, the XAML connection step
    ''' assigns these fields, so each name must match an element in the markup.
    ''' </summary>
    ''' <summary>
    ''' WPF control types are written with their full namespace because System.Windows.Forms and
    ''' Fluent are also imported, and a bare Button or Label would be ambiguous. The recent-file
    ''' list has ten fixed slots here and ten more in recentFileP1 to recentFileP10, so showing more
    ''' entries needs new fields as well as new markup.
    ''' </summary>
    ''' <summary>
    ''' The project's own summary control is declared with its full namespace, and as WithEvents so
    ''' its events can be handled here the same way as the ribbon buttons.
    ''' </summary>


End Class
