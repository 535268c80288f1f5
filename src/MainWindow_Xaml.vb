' Declares the named controls of the MainWindow ribbon window, both its Fluent ribbon items and
' its plain WPF layout, as fields that other code can reach by name. Each field is Friend
' WithEvents, so code in the same assembly can read it, and methods of this class can handle its
' events with a Handles clause. No field is assigned here, so each stays Nothing until it is set.
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows
Partial Class MainWindow
    Inherits Fluent.RibbonWindow
    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new control to one moves any Handles-bound
    ''' handlers from the old control to the new one.
    ''' </summary>
    Friend WithEvents ribTab5GroupApeButDati As Fluent.Button
    Friend WithEvents ribTab5GroupApeButEsporta As Fluent.Button
    Friend WithEvents ribTab5GroupApeButExpHash As Fluent.Button
    Friend WithEvents ribTab5GroupAPEConv As Fluent.RibbonGroupBox
    Friend WithEvents ribTab5GroupApeConvButEsporta As Fluent.Button
    Friend WithEvents ribTab5GroupApeConvButGuida As Fluent.Button
    Friend WithEvents ribTab5GroupButtons As Fluent.RibbonGroupBox
    Friend WithEvents btnEliminaPaginaElaborati As Fluent.Button
    Friend WithEvents btnRipristinaPaginaElaborati As Fluent.Button
    Friend WithEvents btnSalvaPaginaElaborati As Fluent.Button
    ''' <summary>
    ''' ribTab6Archivi is the only RibbonTabItem declared here. The ribTab6 buttons and the group
    ''' box declared after it share its prefix.
    ''' </summary>
    Friend WithEvents ribTab6Archivi As Fluent.RibbonTabItem
    Friend WithEvents ribTab6GroupBaseButMateriali As Fluent.Button
    Friend WithEvents ribTab6GroupBaseButVettori As Fluent.Button
    Friend WithEvents ribTab6GroupBaseButGeneratori As Fluent.Button
    Friend WithEvents ribTab6GroupBaseButComponenti As Fluent.Button
    Friend WithEvents ribTab6GroupUtenteButMateriali As Fluent.Button
    Friend WithEvents ribTab6GroupUtenteButVettori As Fluent.Button
    Friend WithEvents ribTab6GroupUtenteButGeneratori As Fluent.Button
    Friend WithEvents ribTab6GroupUtenteButComponenti As Fluent.Button
    Friend WithEvents ribTab6GroupUtenteButProfession As Fluent.Button
    Friend WithEvents ribTab6GroupButtons As Fluent.RibbonGroupBox
    Friend WithEvents btnAzzeraArchivi As Fluent.Button
    Friend WithEvents btnSalvaArchivi As Fluent.Button
    Friend WithEvents butLicenza As Fluent.Button
    Friend WithEvents butCronologie As Fluent.Button
    Friend WithEvents butCertificato As Fluent.Button
    Friend WithEvents butManuale As Fluent.Button
    Friend WithEvents butInfo As Fluent.Button
    Friend WithEvents butResetPan As Fluent.Button
    ''' <summary>
    ''' From here on the fields are standard WPF controls rather than Fluent ones, so their events
    ''' are the WPF Button and Grid events.
    ''' </summary>
    Friend WithEvents gridMain As System.Windows.Controls.Grid
    Friend WithEvents gridMainSX As System.Windows.Controls.Grid
    Friend WithEvents labGridProgetto As System.Windows.Controls.Label
    Friend WithEvents gridProgetto As System.Windows.Controls.Grid
    Friend WithEvents butCancellaMessaggi As System.Windows.Controls.Button
    Friend WithEvents butCollapseMessaggi As System.Windows.Controls.Button
    Friend WithEvents iconBtnCollapseMessaggi As MaterialDesignThemes.Wpf.PackIcon
    Friend WithEvents gridMessaggi As System.Windows.Controls.Grid
    Friend WithEvents butCollapseDX As System.Windows.Controls.Button
    Friend WithEvents iconBtnCollapseDX As MaterialDesignThemes.Wpf.PackIcon
    Friend WithEvents gridMainDX As System.Windows.Controls.Grid
    ''' <summary>
    ''' Of the three collapse buttons declared here, only butCollapseRisultati has no matching
    ''' PackIcon field.
    ''' </summary>
    Friend WithEvents butCollapseRisultati As System.Windows.Controls.Button
End Class
