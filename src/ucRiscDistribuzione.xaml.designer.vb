Partial Public Class ucRiscDistribuzione
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents btnAggiungi As System.Windows.Controls.Button

    Friend WithEvents btnDuplica As System.Windows.Controls.Button

    Friend WithEvents btnElimina As System.Windows.Controls.Button

    Friend WithEvents btnAzzera As System.Windows.Controls.Button

    Friend WithEvents lstElementi As System.Windows.Controls.ListBox

    Friend WithEvents tabDati As System.Windows.Controls.TabControl

    Friend WithEvents panDati As System.Windows.Controls.StackPanel

    Friend WithEvents txtDescrizioneZonaDist As System.Windows.Controls.TextBox

    Friend WithEvents cboMetodoCalcolo As System.Windows.Controls.ComboBox

    Friend WithEvents gboxRendimento As System.Windows.Controls.GroupBox

    Friend WithEvents grdProspetto21 As System.Windows.Controls.Grid

    Friend WithEvents cboTipoImp As System.Windows.Controls.ComboBox

    Friend WithEvents txtEtaD21 As System.Windows.Controls.TextBox

    Friend WithEvents btnProspetto21 As System.Windows.Controls.Button

    Friend WithEvents txtFattoreCorr As System.Windows.Controls.TextBox

    Friend WithEvents btnProspetto24 As System.Windows.Controls.Button

    Friend WithEvents grdInserimentoManuale As System.Windows.Controls.Grid

    Friend WithEvents TxtEtaD As System.Windows.Controls.TextBox

    Friend WithEvents gboxWpo As System.Windows.Controls.GroupBox

    Friend WithEvents ucWpo As IXDEZA.ucCalcoloWpo

    Friend WithEvents tabAppA As System.Windows.Controls.TabItem

    Friend WithEvents ucAppA As IXDEZA.ucAppendiceA
End Class
