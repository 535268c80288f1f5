''' <summary>
''' Data holders with no logic: DatiEP groups six servizio results, unit and description strings and
''' a string-keyed consumption dictionary. Each servizio holds 12-element arrays plus scalar totals
''' and efficiencies, and ApportiSolariE holds 12-element Single arrays and two ASE sets. Every
''' nested object and dictionary is created with New at construction, so none is Nothing unless a
''' caller replaces it.
''' </summary>
Public Class DatiEP
    Public VolumeL As Double
    Public DestinazioneUsoCod As String
    Public DestinazioneUsoDesc As String
    Public fRiscaldamento As New servizio
    Public fRaffrescamento As New servizio
    Public fACS As New servizio
    Public fVentilazione As New servizio
    Public fIlluminazione As New servizio
    Public fTrasporto As New servizio
    Public UMKWH As String
    Public UMCO2 As String
    Public SUoVolDescr As String
    Public SUoVolUm As String
    ''' <summary>
    ''' Dictionary.Add throws on a duplicate key, while assigning through the indexer overwrites the
    ''' existing entry.
    ''' </summary>
    Public ConsumoTOT As New Generic.Dictionary(Of String, consumo)
    Public consumoENEL As Double
End Class
Public Class servizio
    Public presente As Boolean
    Public ImpiantoSimulato As Boolean
    Public SuperficieDisperdente As Double
    Public SuperficieUtile As Double 'SuperficieUtile
    Public SUEp As Double 'non utilizzato per l'Emilia Romagna
    Public VolumeL As Double
    Public SVRAtio As Double
    Public RapportoStrapSu As Double
    ''' <summary>
    ''' Dim x(11) declares 12 elements, indices 0 to 11, and every array in this file has that same
    ''' size.
    ''' </summary>
    Public Qmese(11) As Double 'EpH_nd per Risc; EpW per ACS, ecc...
    Public Qh1(11) As Double 'EpgHV
    Public Qlu(11) As Double 'EpgHL
    Public Qve_vmc(11) As Double 'Quota da vMC per la VEntilazione meccanica
    Public Qgnout(11) As Double 'Qgnout per il R e Qgwout per W
    Public Ql(11) As Double
    Public Qgnin(11) As Double 'Guadagni netti interni
    Public Qtot(11) As Double 'ESTRATTO DI dALLA CARTELLA DELL'UnI
    Public Qtotren(11) As Double 'ESTRATTO DI dALLA CARTELLA DELL'UnI
    Public Q As Double
    Public Qeff As Double
    Public Epinvol As Double
    Public EpinvolConv As Double
    Public Qren As Double
    Public Qelren As Double
    Public Qpnren As Double
    Public QPren As Double
    Public QPtot As Double
    Public Epnren As Double
    Public Epren As Double
    Public Eptot As Double
    Public EtaE As Double
    Public EtaC As Double
    Public EtaD As Double
    Public EtaG As Double
    Public Etagms As Double
    Public QR As Double
    Public QM As Double
    ''' <summary>
    ''' Each servizio keeps its own consumo dictionary, separate from DatiEP.ConsumoTOT, and nothing
    ''' here keeps the two in step.
    ''' </summary>
    Public Consumo As New Generic.Dictionary(Of String, consumo)
    Public consumoENEL As Double
End Class
Public Class ApportiSolariE

    Public guid As String
    Public id As String
    ''' <summary>
    ''' Single precision, unlike the Double arrays in ASE.
    ''' </summary>
    Public Fhor(11) As Single
    Public FSob(11) As Single
    Public Fov(11) As Single
    Public Ffin(11) As Single
    Public Asol As Double
    ''' <summary>
    ''' Risc and Raff are separate ASE instances, so writing into one never changes the other.
    ''' </summary>
    Public Risc As New ASE
    Public Raff As New ASE

End Class
Public Class ASE
    Public ISOL(11) As Double
    Public AsolOP As Double
    Public AsolTR(11) As Double
    Public PHI(11) As Double
    Public QXS(11) As Double
End Class
