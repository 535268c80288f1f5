' Holds the room's XML element and the rename event the control raises.
Partial Class ucAmbienteGenerale
    Public xmlElemento As New Chilkat.Xml
#Region "Proprietà"
    Public Event Rinomina(s As String)
#End Region

End Class
