' Holds process-wide state read and written directly by other modules: the calculation object, the
' message control with an observable message list that raises change notifications for bound UI,
' folder paths, calculation-mode flags, climate values, designer data and flags for which building
' services are present. The paths stay Nothing until assigned, yet other modules build file names
' from them.
Imports Chilkat
Imports System.Collections.ObjectModel
Module mVariabili
    Public calc As New cCalcolo
    Public ucMsg As New ucMessaggi
    Public itemsMsg As New ObservableCollection(Of Messaggi)

    Public PercorsoTabelle As String
    Public PercorsoDatiProgramma As String
    Public PercorsoDatiClimatici As String
    Public Enum PROCEDURA_DI_CALCOLO
        NAZIONALE = 0
    End Enum
    ''' <summary>
    ''' Without an assignment this defaults to 0, which is NAZIONALE, the enum's only member.
    ''' </summary>
    Public ProceduraDiCalcolo As PROCEDURA_DI_CALCOLO
    Public gCalcoloPE As Boolean
    Public gCalcoloInvernale As Boolean
    Public gCalcoloEstivo As Boolean
    Public gCalcoloDinamico As Boolean
    Public gCalcoloEZero As Boolean

    ''' <summary>
    ''' The limits module matches this against the Anno id attribute when it searches the
    ''' requirement tables.
    ''' </summary>
    Public Id_Procedura_Trasm As String
    Public ZonaClimatica As String
    Public LambdaG As Single
    Public VVento As Single
    Public professionistaProj As datiProgettista = Nothing

    Public Enum OrigineDatiGeneratore
        DICHIARATI = 0
        RILEVATI = 1
        SPECIFICA = 2
    End Enum

    ''' <summary>
    ''' Heating and hot water start as present; the other services start as absent.
    ''' </summary>
    Public RiscaldamentoPresente As Boolean = True
    Public AcsPresente As Boolean = True
    Public RaffrescamentoPresente As Boolean = False
    Public VentilazionePresente As Boolean = False
    Public IlluminiazionePresente As Boolean = False
    Public TrasportoPresente As Boolean = False
    Public PercorsoProspetti As String
    Public PercorsoImmagini As String
    Public Enum TipoDistribuzioneER
        IDRONICA
        AERAULICA
        MISTA
    End Enum
    ''' <summary>
    ''' Defaults to IDRONICA, the zero member, until assigned.
    ''' </summary>
    Public TipoDistribuzioneIdx As TipoDistribuzioneER
    ''' <summary>
    ''' TipoElemento of the 12831 and Carrier panels: 1 building, 2 zone, 3 room.
    ''' </summary>
    Public Enum EnTipoElemento
        bene = 1
        zona = 2
        ambiente = 3
    End Enum
    ''' <summary>
    ''' ucMainRisult.tipoRisultati: 0 winter, 1 summer, 2 annual.
    ''' </summary>
    Public Enum eTipoInvEst
        invernale = 0
        estivo = 1
        annuo = 2
    End Enum
End Module
