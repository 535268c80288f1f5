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
