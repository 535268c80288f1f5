'''<summary>
'''wndArchivi
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class wndArchivi
    Inherits System.Windows.Window
    Implements Global.System.Windows.Markup.IComponentConnector

    Friend WithEvents tglSalvaAuto As Global.MahApps.Metro.Controls.ToggleSwitch

    Friend WithEvents chkMat As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkCmp As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkVet As Global.System.Windows.Controls.CheckBox

    Friend WithEvents chkUpdt As Global.System.Windows.Controls.CheckBox

    Friend WithEvents btnUpld As Global.System.Windows.Controls.Button

    Friend WithEvents btnClose As Global.System.Windows.Controls.Button

    Private _contentLoaded As Boolean

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As System.Uri = New System.Uri("/IXDEZA;component/wndarchivi.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.tglSalvaAuto = CType(target,Global.MahApps.Metro.Controls.ToggleSwitch)
            Return
        End If
        If (connectionId = 2) Then
            Me.chkMat = CType(target,Global.System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 3) Then
            Me.chkCmp = CType(target,Global.System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 4) Then
            Me.chkVet = CType(target,Global.System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 5) Then
            Me.chkUpdt = CType(target,Global.System.Windows.Controls.CheckBox)
            Return
        End If
        If (connectionId = 6) Then
            Me.btnUpld = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 7) Then
            Me.btnClose = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
