''' <summary>
''' Record whose fields are all text: a name, a UM field, a single Valore, and twelve month-named
''' properties. It performs no parsing or change notification.
''' </summary>
Public Class DclimaticiRes
    Public Property Nome As String
    Public Property UM As String
    Public Property Valore As String
    Public Property Gennaio As String
    Public Property Febbraio As String
    Public Property Marzo As String
    Public Property Aprile As String
    Public Property Maggio As String
    Public Property Giugno As String
    Public Property Luglio As String
    Public Property Agosto As String
    Public Property Settembre As String
    Public Property Ottobre As String
    Public Property Novembre As String
    Public Property Dicembre As String
End Class
