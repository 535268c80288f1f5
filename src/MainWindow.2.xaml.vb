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

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow
    Implements System.Windows.Markup.IComponentConnector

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
    Friend WithEvents mainTabs As Fluent.Ribbon
    Friend WithEvents mainStartScreen As Fluent.StartScreen
    ''' <summary>
    ''' WPF control types are written with their full namespace because System.Windows.Forms and
    ''' Fluent are also imported, and a bare Button or Label would be ambiguous. The recent-file
    ''' list has ten fixed slots here and ten more in recentFileP1 to recentFileP10, so showing more
    ''' entries needs new fields as well as new markup.
    ''' </summary>
    Friend WithEvents recentFile1 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile2 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile3 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile4 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile5 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile6 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile7 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile8 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile9 As System.Windows.Controls.TabItem
    Friend WithEvents recentFile10 As System.Windows.Controls.TabItem
    Friend WithEvents butOpenAltro As System.Windows.Controls.Button
    Friend WithEvents butOpenSettings As System.Windows.Controls.Button
    Friend WithEvents mainNewLab As System.Windows.Controls.Label
    Friend WithEvents butMainNew As System.Windows.Controls.Button
    Friend WithEvents mainBackstage As Fluent.Backstage
    Friend WithEvents newTab As Fluent.BackstageTabItem
    Friend WithEvents mainNew As System.Windows.Controls.Label
    Friend WithEvents butMainNewP As System.Windows.Controls.Button
    Friend WithEvents butSave As Fluent.Button
    Friend WithEvents butSaveAsName As Fluent.Button
    Friend WithEvents butOpen As Fluent.Button
    Friend WithEvents recentTab As Fluent.BackstageTabItem
    Friend WithEvents recentLab As System.Windows.Controls.Label
    Friend WithEvents recentFileP1 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP2 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP3 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP4 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP5 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP6 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP7 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP8 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP9 As System.Windows.Controls.TabItem
    Friend WithEvents recentFileP10 As System.Windows.Controls.TabItem
    Friend WithEvents butPrint As Fluent.Button
    Friend WithEvents butImport As Fluent.Button
    Friend WithEvents butSettings As Fluent.Button
    Friend WithEvents butExit As Fluent.Button
    Friend WithEvents qatItem1 As Fluent.QuickAccessMenuItem
    Friend WithEvents qatItem2 As Fluent.QuickAccessMenuItem
    Friend WithEvents btnQuickCalc As Fluent.Button
    Friend WithEvents ribTab1Iniziale As Fluent.RibbonTabItem
    Friend WithEvents ribTab1GroupProj As Fluent.RibbonGroupBox
    Friend WithEvents ribTab1GroupProjButGenerale As Fluent.Button
    Friend WithEvents ribTab1GroupProjButDatiClima As Fluent.Button
    Friend WithEvents ribTab1GroupProjButComponenti As Fluent.Button
    Friend WithEvents ribTab1GroupProjButVettori As Fluent.Button
    Friend WithEvents ribTab1GroupButtons As Fluent.RibbonGroupBox
    Friend WithEvents btnAzzeraDatiGenerale As Fluent.Button
    Friend WithEvents btnApplicaGenerale As Fluent.Button
    Friend WithEvents btnSalvaPaginaGenerale As Fluent.Button
    Friend WithEvents ribTab2Fabbricato As Fluent.RibbonTabItem
    Friend WithEvents ribTab2GroupUtil As Fluent.RibbonGroupBox
    Friend WithEvents ribTab2GroupUtilButAllinea As Fluent.Button
    Friend WithEvents ribTab2GroupUtilButSostituzione As Fluent.Button
    Friend WithEvents ribTab2GroupEdificio As Fluent.RibbonGroupBox
    Friend WithEvents ribTab2GroupEdificioButGenerale As Fluent.Button
    Friend WithEvents ribTab2GroupEdificioButTermInt As Fluent.Button
    Friend WithEvents ribTab2GroupEdificioButACS As Fluent.Button
    Friend WithEvents ribTab2GroupZona As Fluent.RibbonGroupBox
    Friend WithEvents ribTab2GroupZonaButGenerale As Fluent.Button
    Friend WithEvents ribTab2GroupZonaButCapTerm As Fluent.Button
    Friend WithEvents ribTab2GroupZonaButVentil As Fluent.Button
    Friend WithEvents ribTab2GroupZonaButTermInt As Fluent.Button
    Friend WithEvents ribTab2GroupZonaButACS As Fluent.Button
    Friend WithEvents ribTab2GroupAmbiente As Fluent.RibbonGroupBox
    Friend WithEvents ribTab2GroupAmbienteButGenerale As Fluent.Button
    Friend WithEvents ribTab2GroupAmbienteButIllumin As Fluent.Button
    Friend WithEvents ribTab2GroupAmbienteButVentil As Fluent.Button
    Friend WithEvents ribTab2GroupAmbienteButTrasm As Fluent.Button
    Friend WithEvents ribTab2GroupAmbienteButTermInt As Fluent.Button
    Friend WithEvents btnAzzeraDatiFabbricato As Fluent.Button
    Friend WithEvents btnApplicaFabbricato As Fluent.Button
    Friend WithEvents btnSalvaPaginaFabbricato As Fluent.Button
    Friend WithEvents ribTab3Impianto As Fluent.RibbonTabItem
    Friend WithEvents ribTab3GroupRisc As Fluent.RibbonGroupBox
    Friend WithEvents ribTab3GroupRiscButEmissH As Fluent.Button
    Friend WithEvents ribTab3GroupRiscButDistrH As Fluent.Button
    Friend WithEvents ribTab3GroupRiscButErogW As Fluent.Button
    Friend WithEvents ribTab3GroupRiscButDistrW As Fluent.Button
    Friend WithEvents ribTab3GroupRiscButAccumHW As Fluent.Button
    Friend WithEvents ribTab3GroupRiscButPrimarioHW As Fluent.Button
    Friend WithEvents ribTab3GroupRiscButGenerHW As Fluent.Button
    Friend WithEvents ribTab3GroupRaffr As Fluent.RibbonGroupBox
    Friend WithEvents ribTab3GroupRaffrButEmiss As Fluent.Button
    Friend WithEvents ribTab3GroupRaffrButRegola As Fluent.Button
    Friend WithEvents ribTab3GroupRaffrButDistr As Fluent.Button
    Friend WithEvents ribTab3GroupRaffrButAccum As Fluent.Button
    Friend WithEvents ribTab3GroupRaffrButPrimario As Fluent.Button
    Friend WithEvents ribTab3GroupRaffrButGener As Fluent.Button
    Friend WithEvents ribTab3GroupRinno As Fluent.RibbonGroupBox
    Friend WithEvents ribTab3GroupRinnoButFotov As Fluent.Button
    Friend WithEvents ribTab3GroupRinnoButTermi As Fluent.Button
    Friend WithEvents ribTab3GroupVentil As Fluent.RibbonGroupBox
    Friend WithEvents ribTab3GroupVentilButDistrV As Fluent.Button
    Friend WithEvents ribTab3GroupVentilButTrattV As Fluent.Button
    Friend WithEvents ribTab3GroupTrasp As Fluent.RibbonGroupBox
    Friend WithEvents ribTab3GroupTraspButPiattaf As Fluent.Button
    Friend WithEvents btnAzzeraDatiImpianto As Fluent.Button
    Friend WithEvents btnApplicaImpianto As Fluent.Button
    Friend WithEvents btnSalvaPaginaImpianto As Fluent.Button
    Friend WithEvents ribTab4Calcolo As Fluent.RibbonTabItem
    Friend WithEvents ribTab4Group1ButCheck As Fluent.Button
    Friend WithEvents ribTab4GroupInterm As Fluent.RibbonGroupBox
    Friend WithEvents ribTab4GroupIntermButZoneNoClima As Fluent.Button
    Friend WithEvents ribTab4GroupIntermButVMC As Fluent.Button
    Friend WithEvents ribTab4GroupIntermButMillesimi As Fluent.Button
    Friend WithEvents ribTab4GroupRisultButRisult As Fluent.Button
    Friend WithEvents ribTab4GroupRisultBut12831 As Fluent.Button
    Friend WithEvents ribTab4GroupRisultButCarrier As Fluent.Button
    Friend WithEvents ribTab4GroupRisultButIndicat As Fluent.Button
    Friend WithEvents ribTab4GroupRisultButVerifiche As Fluent.Button
    Friend WithEvents ribTab4Group4ButStampa As Fluent.Button
    Friend WithEvents ribTab4GroupExpButEnergia As Fluent.Button
    Friend WithEvents ribTab4GroupExpButRaffresca As Fluent.Button
    Friend WithEvents ribTab5Elaborati As Fluent.RibbonTabItem
    Friend WithEvents ribTab5Group1ButAPE As Fluent.Button
    Friend WithEvents ribTab5Group1ButAQE As Fluent.Button
    Friend WithEvents ribTab5Group1ButConv As Fluent.Button
    Friend WithEvents ribTab5Group2ButCopia As Fluent.Button
    Friend WithEvents ribTab5Group2ButAggiorna As Fluent.Button
    Friend WithEvents ribTab5Group2ButStampa As Fluent.Button
    Friend WithEvents ribTab5Group2ButStampaComm As Fluent.Button
    Friend WithEvents ribTab5GroupAPE As Fluent.RibbonGroupBox
    Friend WithEvents iconBtnCollapseRisultati As MaterialDesignThemes.Wpf.PackIcon
    Friend WithEvents gridRisultati As System.Windows.Controls.Grid
    ''' <summary>
    ''' The project's own summary control is declared with its full namespace, and as WithEvents so
    ''' its events can be handled here the same way as the ribbon buttons.
    ''' </summary>
    Friend WithEvents ucRiepil As IXDEZA.ucRiepilogo
    Friend WithEvents butCollapseStrumenti As System.Windows.Controls.Button
    Friend WithEvents iconBtnCollapseStrumenti As MaterialDesignThemes.Wpf.PackIcon
    Friend WithEvents gridStrumenti As System.Windows.Controls.Grid
    Friend WithEvents grdMatBase As C1.WPF.FlexGrid.C1FlexGrid
    Friend WithEvents grdMatUtente As C1.WPF.FlexGrid.C1FlexGrid

    Private _contentLoaded As Boolean

End Class
