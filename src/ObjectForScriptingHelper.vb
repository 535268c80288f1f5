' COM-visible bridge that a hosted page can call: ClickAction stores the passed value on the
' frmProspettoNew form, then triggers its HyperClick.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

<PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
<ComVisible(True)>
Public Class ObjectForScriptingHelper

    Dim objProspetto As frmProspettoNew

    Sub New(ByVal objTmp As frmProspettoNew)
        objProspetto = objTmp
    End Sub

    Public Sub ClickAction(ByVal valore As String)
        objProspetto.ValoreP = valore
        objProspetto.HyperClick()

    End Sub


End Class
