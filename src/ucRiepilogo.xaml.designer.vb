Partial Public Class ucRiepilogo
    Inherits System.Windows.Controls.UserControl

    '''<summary>
    '''Controllo scrRisult.
    '''</summary>
    Friend WithEvents scrRisult As Global.System.Windows.Controls.ScrollViewer

    '''<summary>
    '''Controllo labData.
    '''</summary>
    Friend WithEvents labData As Global.System.Windows.Controls.Label

    '''<summary>
    '''Controllo cboSelect.
    '''</summary>
    Friend WithEvents cboSelect As Global.System.Windows.Controls.ComboBox

    '''<summary>
    '''Controllo grdResult.
    '''</summary>
    Friend WithEvents grdResult As Global.C1.WPF.FlexGrid.C1FlexGrid

    '''<summary>
    '''Controllo energyLab.
    '''</summary>
    Friend WithEvents energyLab As Global.IXDEZA.ucEPNazionale

    '''<summary>
    '''Controllo boxTabScalaA4.
    '''</summary>
    Friend WithEvents boxTabScalaA4 As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaA3.
    '''</summary>
    Friend WithEvents boxTabScalaA3 As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaA2.
    '''</summary>
    Friend WithEvents boxTabScalaA2 As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaA1.
    '''</summary>
    Friend WithEvents boxTabScalaA1 As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaB.
    '''</summary>
    Friend WithEvents boxTabScalaB As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaC.
    '''</summary>
    Friend WithEvents boxTabScalaC As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaD.
    '''</summary>
    Friend WithEvents boxTabScalaD As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaE.
    '''</summary>
    Friend WithEvents boxTabScalaE As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaF.
    '''</summary>
    Friend WithEvents boxTabScalaF As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''Controllo boxTabScalaG.
    '''</summary>
    Friend WithEvents boxTabScalaG As Global.System.Windows.Controls.TextBlock
End Class
