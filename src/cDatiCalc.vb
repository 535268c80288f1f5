''' <summary>
''' Single container for one calculation's inputs and results, grouping per-service, seasonal,
''' dimensional and primary-energy objects and three zone dictionaries keyed by string. Every object
''' field except MRisc and MAcs is created at construction.
''' </summary>
Public Class cDatiCalc

    Public IDGenerali As New DGenerali
    Public IStagione As New stagione
    ''' <summary>
    ''' Arrays of mBIN with no size given; they stay Nothing until a caller assigns them.
    ''' </summary>
    Public MRisc As mBIN()
    Public MAcs As mBIN()
    Public IDim As New DDimensionali
    Public IACS As New FAcs
    Public IRisc As New FRisc
    Public IRaff As New FRaff
    Public IVent As New Fventilazione
    Public IIll As New FIlluminazione
    Public IIllZNC As New FIlluminazione
    Public ITrasp As New FTrasporto
    Public ISTermiciH As New STermici
    Public ISTermiciC As New STermici
    Public IRappFabb As New RapportoFabbisogno
    Public IEnel As New EnergiaElettrica
    Public IEp As New EnergiaPrimaria
    Public IEPglH As New EPGlobale
    Public IEPglC As New EPGlobale
    Public IEPglW As New EPGlobale
    Public IEPglV As New EPGlobale
    Public IEPglL As New EPGlobale
    Public IEPglT As New EPGlobale
    Public IEPglobale As New EPGlobale
    Public IEPcalc As New DatiEP
    Public IEPgl As New Epgl
    Public IFer As New cFer
    Public EZero As Boolean
    Public ZoneT As New Generic.Dictionary(Of String, Fzone)
    Public ZoneNC As New Generic.Dictionary(Of String, Fzone)
    Public ZoneNCIU As New Generic.Dictionary(Of String, Fzone)
    ''' <summary>
    ''' A lone Fzone instance, separate from the three dictionaries.
    ''' </summary>
    Public Fzone As New Fzone
    Public Sub New()

    End Sub


End Class
