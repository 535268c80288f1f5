Partial Public Class wndMateriali
    Inherits System.Windows.Window
    
    '''<summary>
    '''ucMat control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents ucMat As IXDEZA.wndMateriali
    
    '''<summary>
    '''panCerca control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents panCerca As System.Windows.Controls.Grid
    
    '''<summary>
    '''rdCod control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents rdCod As System.Windows.Controls.RadioButton
    
    '''<summary>
    '''rdDesc control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents rdDesc As System.Windows.Controls.RadioButton
    
    '''<summary>
    '''txtBoxSearch control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtBoxSearch As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnnew control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnnew As System.Windows.Controls.Button
    
    '''<summary>
    '''tabGrid control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents tabGrid As System.Windows.Controls.TabControl
    
    '''<summary>
    '''grdBase control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents grdBase As C1.WPF.FlexGrid.C1FlexGrid
    
    '''<summary>
    '''grdUtente control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents grdUtente As C1.WPF.FlexGrid.C1FlexGrid
    
    '''<summary>
    '''butChiudi control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents butChiudi As System.Windows.Controls.Button
    
    '''<summary>
    '''butOk control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents butOk As System.Windows.Controls.Button
    
    '''<summary>
    '''panNuovo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents panNuovo As System.Windows.Controls.Grid
    
    '''<summary>
    '''lblCodice control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents lblCodice As System.Windows.Controls.TextBlock
    
    '''<summary>
    '''btngo control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btngo As System.Windows.Controls.Button
    
    '''<summary>
    '''btnindietro control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents btnindietro As System.Windows.Controls.Button
    
    '''<summary>
    '''txtDescrizione control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtDescrizione As System.Windows.Controls.TextBox
    
    '''<summary>
    '''chkInt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkInt As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''chkIso control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkIso As System.Windows.Controls.CheckBox
    
    '''<summary>
    '''chkCta control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkCta As MahApps.Metro.Controls.ToggleSwitch
    
    '''<summary>
    '''chkCza control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents chkCza As MahApps.Metro.Controls.ToggleSwitch
    
    '''<summary>
    '''txtCondta control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtCondta As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtCondza control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtCondza As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtSpessore control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtSpessore As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtMassa control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtMassa As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtcts control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtcts As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtmu control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Friend WithEvents txtmu As System.Windows.Controls.TextBox
    
End Class
