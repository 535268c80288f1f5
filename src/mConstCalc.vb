' Shared calculation constants: generation subsystem kinds, bordering-environment codes,
' record-level and string identifiers, an electricity CO2 emission factor and electricity
' primary-energy factors.
Imports Microsoft.VisualBasic
Imports System

Module mConstCalc

#Region "Sistemi"
    ''' <summary>
    ''' Members carry explicit values 1 to 11, so codes stored or compared elsewhere stay stable if
    ''' members are reordered.
    ''' </summary>
    Public Enum SOTTOSISTEMA_DI_GENERAZIONE
        SOLARE_TERMICO = 1
        SOLARE_FOTOVOLTAICO = 2
        BIOMASSA = 3
        PDC = 4
        TELERISCALDAMENTO = 5
        COGENERAZIONE = 6
        FOSSILE = 7
        GENERICO = 8
        RECUPERO = 9
        SCALDACQUA = 10
        ELETTRICO = 11
    End Enum

#End Region

#Region "Indice ambiente confinante"
    ''' <summary>
    ''' Codes of the bordering environment (Ambiente_confinante|Codice), 1-based.
    ''' </summary>
    Public Const INDEX_AC_ESTERNO As Integer = 1
    Public Const INDEX_AC_TERRENO As Integer = 2
    Public Const INDEX_AC_NONCLIMATIZZATO As Integer = 3
    Public Const INDEX_AC_CLIMATIZZATO As Integer = 4
    Public Const INDEX_AC_SERRA_SOLARE As Integer = 5
#End Region

    Public Const ID_RECORD_LIVELLO_0 As String = "0"
    Public Const ID_RECORD_LIVELLO_1 As String = "1"

    Public Const PaCa As Integer = 1200
    Public Const FATTORE_EMISSIONE_CO2_ELETTRICO As Double = 0.4332

    Public Const ZEROSTRING As String = "0"
    Public Const UNOSTRING As String = "1"

    ''' <summary>
    ''' Unlike the constants above, these three are writable fields; fpTotEl equals fprenEl plus
    ''' fpNrenEl (0.47 + 1.95 = 2.42) and is not recomputed when either changes.
    ''' </summary>
    Public fprenEl As Single = 0.47F
    Public fpNrenEl As Single = 1.95F
    Public fpTotEl As Single = 2.42F
End Module
