'''<summary>
'''wndCopiaElaborato
'''</summary>
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class wndCopiaElaborato
    Inherits System.Windows.Window
    Implements Global.System.Windows.Markup.IComponentConnector

    Friend WithEvents lstOrigine As Global.System.Windows.Controls.ListBox

    Friend WithEvents btnOk As Global.System.Windows.Controls.Button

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
        Dim resourceLocater As System.Uri = New System.Uri("/IXDEZA;component/wndcopiaelaborato.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>  _
    Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.lstOrigine = CType(target,Global.System.Windows.Controls.ListBox)
            Return
        End If
        If (connectionId = 2) Then
            Me.btnOk = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 3) Then
            Me.btnClose = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
