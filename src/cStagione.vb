''' <summary>
''' Heating season bounds as day-of-year numbers and months.
''' </summary>
Public Class cStagione
    Public gOn As Integer 'numero del giorno di accensione 1 per primo gennaio
    Public gOff As Integer 'numero del giorno di spegnimento
    Public mOn As Integer 'mese con rif. a gOm
    Public mOff As Integer 'mese con rif. a gOm
    Public ng As Integer 'numero giorni cons
End Class
