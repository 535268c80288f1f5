Partial Public Class ucAppendiceA
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents btnProspetto7 As System.Windows.Controls.Button

    Friend WithEvents grdTrasm As System.Windows.Controls.Grid

    Friend WithEvents cboOrigineDatiTrasmittanza As System.Windows.Controls.ComboBox

    Friend WithEvents cboTipoTubazioni As System.Windows.Controls.ComboBox

    Friend WithEvents btnFigure As System.Windows.Controls.Button

    Friend WithEvents txtDiametroEst As System.Windows.Controls.TextBox

    Friend WithEvents grdLambdZ As System.Windows.Controls.Grid

    Friend WithEvents grdLambdaG As System.Windows.Controls.Grid

    Friend WithEvents cboOrigineDatiLambdaG As System.Windows.Controls.ComboBox

    Friend WithEvents txtLambdaG As System.Windows.Controls.TextBox

    Friend WithEvents btnLambdaG As System.Windows.Controls.Button

    Friend WithEvents grdZ As System.Windows.Controls.Grid

    Friend WithEvents cboOrigineDatiZ As System.Windows.Controls.ComboBox

    Friend WithEvents txtZ As System.Windows.Controls.TextBox

    Friend WithEvents grdInterasse As System.Windows.Controls.Grid

    Friend WithEvents txtInterasse As System.Windows.Controls.TextBox

    Friend WithEvents grdTabellaStrati As System.Windows.Controls.Grid

    Friend WithEvents txtNumStrati As Xceed.Wpf.Toolkit.IntegerUpDown

    Friend WithEvents grdStrati As System.Windows.Controls.Grid

    Friend WithEvents txtSpesStrato1 As System.Windows.Controls.TextBox

    Friend WithEvents cboOrigineStrato1 As System.Windows.Controls.ComboBox

    Friend WithEvents grdCondStrato1 As System.Windows.Controls.Grid

    Friend WithEvents txtCondutStrato1 As System.Windows.Controls.TextBox

    Friend WithEvents btnProspStrato1 As System.Windows.Controls.Button

    Friend WithEvents txtSpesStrato2 As System.Windows.Controls.TextBox

    Friend WithEvents cboOrigineStrato2 As System.Windows.Controls.ComboBox

    Friend WithEvents grdCondStrato2 As System.Windows.Controls.Grid

    Friend WithEvents txtCondutStrato2 As System.Windows.Controls.TextBox

    Friend WithEvents btnProspStrato2 As System.Windows.Controls.Button

    Friend WithEvents txtSpesStrato3 As System.Windows.Controls.TextBox

    Friend WithEvents cboOrigineStrato3 As System.Windows.Controls.ComboBox

    Friend WithEvents grdCondStrato3 As System.Windows.Controls.Grid

    Friend WithEvents txtCondutStrato3 As System.Windows.Controls.TextBox

    Friend WithEvents btnProspStrato3 As System.Windows.Controls.Button

    Friend WithEvents txtSpesStrato4 As System.Windows.Controls.TextBox

    Friend WithEvents cboOrigineStrato4 As System.Windows.Controls.ComboBox

    Friend WithEvents grdCondStrato4 As System.Windows.Controls.Grid

    Friend WithEvents txtCondutStrato4 As System.Windows.Controls.TextBox

    Friend WithEvents btnProspStrato4 As System.Windows.Controls.Button

    Friend WithEvents txtSpesStrato5 As System.Windows.Controls.TextBox

    Friend WithEvents cboOrigineStrato5 As System.Windows.Controls.ComboBox

    Friend WithEvents grdCondStrato5 As System.Windows.Controls.Grid

    Friend WithEvents txtCondutStrato5 As System.Windows.Controls.TextBox

    Friend WithEvents btnProspStrato5 As System.Windows.Controls.Button

    Friend WithEvents grdTrasmittanza As System.Windows.Controls.Grid

    Friend WithEvents txtTrasmittanze As System.Windows.Controls.TextBox

    Friend WithEvents gboxPT As System.Windows.Controls.GroupBox

    Friend WithEvents grdPT As System.Windows.Controls.Grid

    Friend WithEvents chkStaff As System.Windows.Controls.CheckBox

    Friend WithEvents txtLunghEqStaffe As System.Windows.Controls.TextBox

    Friend WithEvents gboxCentrale As System.Windows.Controls.GroupBox

    Friend WithEvents grdCentrale As System.Windows.Controls.Grid

    Friend WithEvents txtPompe As Xceed.Wpf.Toolkit.IntegerUpDown

    Friend WithEvents txtValvole As Xceed.Wpf.Toolkit.IntegerUpDown

    Friend WithEvents txtFlange As Xceed.Wpf.Toolkit.IntegerUpDown

End Class
