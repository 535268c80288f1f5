' Declares the imports and the private fields of the MainWindow ribbon window, which any member of
' the class can read and write.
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
    ''' Typed as Object, so using its members needs late binding or a cast, and it holds Nothing
    ''' until assigned.
    ''' </summary>
    Private uc As Object
    Private propostaChiusura As Boolean
    Private nomeDocumentoInApertura As String
    Private quale_Proc_Interrotto As common.proc_Interr

    ''' <summary>
    ''' All three strings start as Nothing, not as empty strings.
    ''' </summary>
    Private mailUtente, chiaveUtente, fileDaAprire As String

#End Region

End Class
