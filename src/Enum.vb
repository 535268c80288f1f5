''' <summary>
''' Members are numbered from 0 in declared order; inserting one renumbers all later members.
''' </summary>
Enum EEvento
    Calcolo_Start
    Calcolo_End
    Calcolo_InProgress
    cleanMess
End Enum

Enum EnumNomiTasti
    aumNodo
    ApplicaFinGiorno
    ApplicaFine
    ApplicaInizio
    calcola
    Cancella
    Cancella1
    cancellaEdificio
    CMS
    cubatura
    varie
End Enum

Enum EnumTipoFilter
    EnergiaPrimInvernoEstate
End Enum

Enum EnumTipoMsg
    normale
    errore
    attenzione
    warning
End Enum

Enum EnumTipoSpec
    Text
    AbstractSpec
End Enum

' Levels of the messages panel. ucMessaggi.NuovoMessaggio and cNuovoMessaggio draw 0 as an
' error (red), 1 as a warning (yellow) and 2 as a confirmation (blue); these names used by
' single forms carry those numbers.
Enum MessaggioIcona
    AVVISO = 1
End Enum

Enum MsgType
    Warning = 1
    Conferma = 2
End Enum

Enum TipoMessaggio
    Errore = 0
    Conferma = 2
End Enum

Enum livelloMessaggio
    ERRORE = 0
End Enum

Enum MsgSeverity
    Errors = 0
End Enum

Enum Messaggio
    Errore = 0
End Enum

Enum enMsgColor
    rosso = 0
    blu = 2
End Enum

''' <summary>
''' Level of the calculation checks of mControllo: out-of-range inputs are warnings (1), missing
''' data stops validation (0).
''' </summary>
Enum target
    validazione = 0
    calcolo = 1
End Enum

''' <summary>
''' Riscaldamento|Tipo_Circuito|Codice of a heat pump: 2 engine-driven (part-load CR, GUE and RH
''' lists, Prh and Paux), 3 absorption (generator temperature).
''' </summary>
Enum TipoCircuitoPDC
    Water_HP = 2
    Air_HP = 3
End Enum

''' <summary>
''' Part-load operating mode code when none is stored; codes below 1 are then read as 1.
''' </summary>
Enum TipoMFCR
    NonDefinita = 0
End Enum

''' <summary>
''' Tipo_Circuito|Codice of a primary circuit: combo index + 1.
''' </summary>
Enum enTipoCircuitoGenerarore
    circuitoPrimario = 1
    circuitoDelGeneratore = 2
End Enum

''' <summary>
''' tipoElemento of the certificate pages: 0 building, 1 zone.
''' </summary>
Enum eTipoElemento
    Edificio = 0
End Enum

''' <summary>
''' Ribbon tab index of the results tab.
''' </summary>
Enum ETab
    Risultati = 3
End Enum

''' <summary>
''' Ambito_Intervento code of a certificate-only project (no requirement checks).
''' </summary>
Enum eIntervento
    APE = 99
End Enum

''' <summary>
''' ucVIgro.tipoComponente of an opaque component; 1 is the transparent one.
''' </summary>
Enum TIpoVerificaDinamica
    CAVITA = 0
End Enum

Namespace My
    ''' <summary>
    ''' Combo indexes of ucVentilazione: ventilation type in the order popolaCombo adds it, and
    ''' origin of the air change rate (0 table, 1 typed rate, 2 typed design data, -1 none chosen).
    ''' </summary>
    Public Module Enumeration
        Public Enum TipoVentilazione
            Naturale = 0
            Meccanica = 1
            Ibrida = 2
        End Enum

        Public Enum OrigineDatoQve
            NonDefinita = -1
            UNI_TS_11300_1_2008_Prospetto12e13 = 0
            UNI_TS_11300_1_2008_Tabella2 = 1
            Progetto = 2
        End Enum
    End Module
End Namespace
