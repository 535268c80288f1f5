''' <summary>
''' Plain data holders with auto-implemented properties and no behaviour: one groups identity
''' fields, a flag and two sets of text and integer fields, and the other wraps a single string
''' value.
''' </summary>
Public Class datiProgettista
    Property guid As String
    Property codice As String
    ''' <summary>
    ''' This is the only property with an explicit initial value; the rest start as Nothing or zero.
    ''' </summary>
    Property bPref As Boolean = False
    Property sogCertCertificatoreDesc As String
    Property sogCertCertificatoreIndex As Integer
    Property sogCertNome As String
    Property sogCertCognome As String
    Property sogCertDenominazione As String
    Property sogCertIndirizzo As String
    Property sogCertTelefono As String
    Property sogCertEmail As String
    Property sogCertTitolo As String
    Property sogCertOrdine As String
    Property sogCertInfo As String
    Property sogCertDichIndex As Integer
    Property sogCertDich2Index As Integer
    Property sogCertDich2Desc As String
    Property tecnAbilNome As String
    Property tecnAbilIndirizzo As String
    Property tecnAbilTelefono As String
    Property tecnAbilEmail As String
    Property tecnAbilTitolo As String
    Property tecnAbilOrdine As String
    Property tecnAbilRuolo As String
End Class
Public Class DichiarazioneIndipendenza
    Property valoreDich As String
End Class
