'''<summary>
'''ucCanaliVentilazione
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ucCanaliVentilazione
    Inherits System.Windows.Controls.UserControl
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''panDati Name field
    '''</summary>
    Friend WithEvents panDati As System.Windows.Controls.StackPanel
    
    '''<summary>
    '''grdGen Name field
    '''</summary>
    Friend WithEvents grdGen As System.Windows.Controls.Grid
    
    '''<summary>
    '''txtDescrizione Name field
    '''</summary>
    Friend WithEvents txtDescrizione As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtPortata Name field
    '''</summary>
    Friend WithEvents txtPortata As System.Windows.Controls.TextBox
    
    '''<summary>
    '''cboTipoCondotta Name field
    '''</summary>
    Friend WithEvents cboTipoCondotta As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''cboClasse Name field
    '''</summary>
    Friend WithEvents cboClasse As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''btnClasse Name field
    '''</summary>
    Friend WithEvents btnClasse As System.Windows.Controls.Button
    
    '''<summary>
    '''txtPressione Name field
    '''</summary>
    Friend WithEvents txtPressione As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnPressione Name field
    '''</summary>
    Friend WithEvents btnPressione As System.Windows.Controls.Button
    
    '''<summary>
    '''cboCanaliPadre Name field
    '''</summary>
    Friend WithEvents cboCanaliPadre As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''cboMetodo Name field
    '''</summary>
    Friend WithEvents cboMetodo As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''grdAeraulica Name field
    '''</summary>
    Friend WithEvents grdAeraulica As System.Windows.Controls.Grid
    
    '''<summary>
    '''cboAmbiente Name field
    '''</summary>
    Friend WithEvents cboAmbiente As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''txtBtrx Name field
    '''</summary>
    Friend WithEvents txtBtrx As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnProspetto5 Name field
    '''</summary>
    Friend WithEvents btnProspetto5 As System.Windows.Controls.Button
    
    '''<summary>
    '''txtLunghezza Name field
    '''</summary>
    Friend WithEvents txtLunghezza As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtSuperficie Name field
    '''</summary>
    Friend WithEvents txtSuperficie As System.Windows.Controls.TextBox
    
    '''<summary>
    '''cboOrigineDatiTrasmittanza Name field
    '''</summary>
    Friend WithEvents cboOrigineDatiTrasmittanza As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''txtDint Name field
    '''</summary>
    Friend WithEvents txtDint As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtDest Name field
    '''</summary>
    Friend WithEvents txtDest As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtConduttivita Name field
    '''</summary>
    Friend WithEvents txtConduttivita As System.Windows.Controls.TextBox
    
    '''<summary>
    '''btnProspettoA3 Name field
    '''</summary>
    Friend WithEvents btnProspettoA3 As System.Windows.Controls.Button
    
    '''<summary>
    '''txtTrasmittanza Name field
    '''</summary>
    Friend WithEvents txtTrasmittanza As System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtWvn Name field
    '''</summary>
    Friend WithEvents txtWvn As System.Windows.Controls.TextBox
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/IXDEZA;component/uccanaliventilazione.xaml", System.UriKind.Relative)
        
        System.Windows.Application.LoadComponent(Me, resourceLocater)
        
    End Sub
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.panDati = CType(target,System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 2) Then
            Me.grdGen = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 3) Then
            Me.txtDescrizione = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.txtPortata = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.cboTipoCondotta = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 6) Then
            Me.cboClasse = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 7) Then
            Me.btnClasse = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 8) Then
            Me.txtPressione = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.btnPressione = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 10) Then
            Me.cboCanaliPadre = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 11) Then
            Me.cboMetodo = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 12) Then
            Me.grdAeraulica = CType(target,System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 13) Then
            Me.cboAmbiente = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 14) Then
            Me.txtBtrx = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.btnProspetto5 = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 16) Then
            Me.txtLunghezza = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 17) Then
            Me.txtSuperficie = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 18) Then
            Me.cboOrigineDatiTrasmittanza = CType(target,System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 19) Then
            Me.txtDint = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 20) Then
            Me.txtDest = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 21) Then
            Me.txtConduttivita = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 22) Then
            Me.btnProspettoA3 = CType(target,System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 23) Then
            Me.txtTrasmittanza = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 24) Then
            Me.txtWvn = CType(target,System.Windows.Controls.TextBox)
            Return
        End If
        Me._contentLoaded = True
    End Sub
End Class
