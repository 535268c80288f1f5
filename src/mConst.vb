''' <summary>
''' Collects the program's shared constants in one module: decimal format patterns, standard labels,
''' command and list indexes, and sets of labels, short codes and integer indexes for boundary
''' types, component types, orientations and energy carriers. A label and its code are paired only
''' by name, so changing one side of a pair needs the matching change to the other. Index sets are
''' numbered on their own, so the same integer recurs across sets and means something only within
''' its set. ValutazioneDiCalcolo is the one writable field and is shared state.
''' </summary>
Module mConst
    Public Const ThisSection As String = "IXDEZAnet"
    Public Const ThisApp As String = "Aldenex"
    ''' <summary>
    ''' Holds Nothing rather than text, so calling a String instance method on it throws
    ''' NullReferenceException.
    ''' </summary>
    Public Const VERSIONE_RC As String = Nothing
    Public Const DISTRIBUTORE_MC As Integer = 1
    Public Const Versione_DB_IXDEZA As String = "3.1"
    Public Const Versione_Archivi As String = "1.00"
    Public Const CERTIFICATO_CTI_N As String = "75"
    Public Const CERTIFICATO_CTI_DATA As String = "15/03/2017"

    Public Const AppConst As String = "_IXDEZAbyALDENEX"
    Public Const AppConstFree As String = "_IXDEZAbyALDENEX_Free"
    Public Const LICENSE_FILENAME As String = "license.xml"
    ''' <summary>
    ''' Custom numeric format patterns: each 0 after the point forces one decimal digit, so
    ''' 3.14159.ToString(N2DEC) gives "3.14" and 2.5 with N3DEC gives "2.500".
    ''' </summary>
    Public Const N0DEC As String = "0"
    Public Const N1DEC As String = "0.0"
    Public Const N2DEC As String = "0.00"
    Public Const N3DEC As String = "0.000"
    Public Const N4DEC As String = "0.0000"
    Public Const N5DEC As String = "0.00000"
    Public Const N7DEC As String = "0.0000000"
    ''' <summary>
    ''' Unlike its neighbours this is a writable field, so its value is process-wide state that is
    ''' set and read at run time.
    ''' </summary>
    Public ValutazioneDiCalcolo As String
    ''' <summary>
    ''' The labels end in a space, so text appended directly after a label needs no added separator.
    ''' </summary>
    Public Const calcUNI11300x1 As String = "UNI/TS 11300-1:2014 "
    Public Const calcUNI11300x2 As String = "UNI/TS 11300-2:2014 "
    ''' <summary>
    ''' Aliases of the calc labels above, so both names always yield identical text.
    ''' </summary>
    Public Const UNI11300x1 As String = calcUNI11300x1
    Public Const UNI11300x2 As String = calcUNI11300x2
    Public Const UNI11300x3 As String = "UNI/TS 11300-3:2010 "
    Public Const UNI11300x4 As String = "UNI/TS 11300-4:2016 "
    Public Const UNI11300x6 As String = "UNI/TS 11300-6:2016 "
    Public Const UNI10077 As String = "UNI EN ISO 10077-1:2007 "

    ''' <summary>
    ''' Command identifiers; ANNULLA_CANCELLAZIONE and ID_ANNULLA_OPERAZIONE share the value 13, so
    ''' a test on the number alone cannot tell them apart.
    ''' </summary>
    Public Const ELIMINA_RIGA As Integer = 11
    Public Const AZZERA_GRIGLIA As Integer = 12
    Public Const ANNULLA_CANCELLAZIONE As Integer = 13
    Public Const ID_ANNULLA_OPERAZIONE As Integer = 13
    Public Const NUOVO_DOCUMENTO As Integer = 14
    Public Const ID_SAVE_EXIT As Integer = 15
    Public Const ID_EXIT As Integer = 16
    ''' <summary>
    ''' Indexes 0 to 2 line up with the three STR_ labels that follow; the label for
    ''' METODI_ANALITICI is the same text as INSERIMENTO_MANUALE.
    ''' </summary>
    Public Const VALORI_DA_PROSPETTO As Integer = 0
    Public Const APPENDICE_A As Integer = 1
    Public Const METODI_ANALITICI As Integer = 2
    Public Const STR_VALORI_DA_PROSPETTO As String = "UNI/TS 11300-2 Valori da prospetto"
    Public Const STR_APPENDICE_A As String = "Appendice A"
    Public Const STR_METODI_ANALITICI As String = "Inserimento manuale"
    ''' <summary>
    ''' Boundary labels paired with the SIGLA_AC codes below, e.g. Terreno with G; the solar
    ''' greenhouse label sits further down as STR_AC_SERRA_SOLARE.
    ''' </summary>
    Public Const STR_AC_ESTERNO As String = "Esterno"
    Public Const STR_AC_TERRENO As String = "Terreno"
    Public Const STR_AC_NONCLIMATIZZATO As String = "Non climatizzato"
    Public Const STR_AC_CLIMATIZZATO As String = "Climatizzato"
    Public Const SIGLA_AC_ESTERNO As String = "D"
    Public Const SIGLA_AC_TERRENO As String = "G"
    Public Const SIGLA_AC_NONCLIMATIZZATO As String = "U"
    Public Const SIGLA_AC_CLIMATIZZATO As String = "N"
    Public Const SIGLA_AC_SERRA_SOLARE As String = "SS"
    ''' <summary>
    ''' Component-type indexes; INDEX_TC_PAVIMENTO reuses 1, the value of INDEX_TC_OPACO, so the
    ''' number identifies a type only within its own list.
    ''' </summary>
    Public Const INDEX_TC_OPACO As Integer = 1
    Public Const INDEX_TC_TRASPARENTE As Integer = 2
    Public Const INDEX_TC_PONTE_TERMICO As Integer = 3
    Public Const INDEX_TC_PAVIMENTO As Integer = 1
    Public Const SIGLA_TC_OPACO As String = "OP"
    Public Const SIGLA_TC_TRASPARENTE As String = "TR"
    Public Const SIGLA_TC_PONTE_TERMICO As String = "PT"
    Public Const SIGLA_TC_PAVIMENTO As String = "PV"
    Public Const STR_AC_SERRA_SOLARE As String = "Serra solare"
    Public Const EDIFICI_DESTINATI_AD_ABITAZIONE As String = "Edifici destinati ad abitazioni"
    Public Const EDIFICI_A_DESTINAZIONE_DIVERSA_DALLE_ABITAZIONI As String = "Edifici a destinazione diversa dalle abitazioni"

    Public Const INSERIMENTO_MANUALE As String = "Inserimento manuale"
    Public Const pi As Double = 3.14159265358979
    ''' <summary>
    ''' Zero-based integer codes despite the STR_ prefix; each is one less than the GCT_ constant
    ''' with the same suffix, e.g. STR_VI 3 against GCT_VI 4 and STR_PT 7 against GCT_PT 8, so
    ''' converting between the two sets adds or subtracts 1.
    ''' </summary>
    Public Const STR_VE As Integer = 0
    Public Const STR_SE As Integer = 1
    Public Const STR_PE As Integer = 2
    Public Const STR_VI As Integer = 3
    Public Const STR_SI As Integer = 4
    Public Const STR_PI As Integer = 5
    Public Const STR_VT As Integer = 6
    Public Const STR_PT As Integer = 7

    Public Const COMP_VE As String = "Verticale verso l'esterno o verso locali non riscaldati"
    Public Const COMP_VI As String = "Separazione tra edifici o unità immobiliari confinanti"
    Public Const COMP_OR_PAV As String = "Pavimento verso l'esterno o verso locali non riscaldati"
    Public Const COMP_OR_COP As String = "Copertura"
    Public Const COMP_OR As String = "Orizzontale verso l'esterno o verso locali non riscaldati"
    Public Const COMP_CHIUSURA As String = "Chiusure apribili ed assimilabili"
    Public Const COMP_VET As String = "Vetro"
    Public Const COMP_TRASP As String = "Verso l'esterno o verso locali non riscaldati"

    ''' <summary>
    ''' Carrier codes are strings, so they compare as text: "9" and "09" are different codes.
    ''' </summary>
    Public Const CODICE_VETTORE_ENERGETICO_ENERGIA_ELETTRICA As String = "0"
    Public Const CODICE_VETTORE_ENERGETICO_GAS_NATURALE As String = "1"
    Public Const CODICE_VETTORE_ENERGETICO_SOLARE_TERMICO As String = "9"
    Public Const CODICE_VETTORE_ENERGETICO_ALTRO As String = "*99*"

    ''' <summary>
    ''' Each _ER form is "ER." followed by the carrier code padded to two digits, so "0" becomes
    ''' "ER.00" and "1" becomes "ER.01".
    ''' </summary>
    Public Const CODICE_VETTORE_ENERGETICO_ENERGIA_ELETTRICA_ER As String = "ER.00"
    Public Const CODICE_VETTORE_ENERGETICO_GAS_NATURALE_ER As String = "ER.01"

    Public Const IDX_RPT_VETTORI_ENERGETICI_PROGETTO As Integer = 6
    Public Const IDX_RPT_VETTORI_ENERGETICI_ARCHIVIO As Integer = 7

    Public Const TXT_CALCOLO As String = "CALC"

    Public Const TXT_NULL As String = "---"

    Public Const ESTERNO As String = "Esterno"
    Public Const STR_TC_OPACO As String = "Opaco"
    Public Const STR_TC_TRASPARENTE As String = "Trasparente"
    Public Const STR_TC_PONTE_TERMICO As String = "Ponte termico"
    Public Const STR_TC_PAVIMENTO As String = "Pavimento"
    Public Const STR_E_NORD As String = "Nord"
    Public Const STR_E_SUD As String = "Sud"
    Public Const STR_E_EST As String = "Est"
    Public Const STR_E_OVEST As String = "Ovest"
    Public Const STR_E_NORD_EST As String = "Nord/Est"
    Public Const STR_E_NORD_OVEST As String = "Nord/Ovest"
    Public Const STR_E_SUD_EST As String = "Sud/Est"
    Public Const STR_E_SUD_OVEST As String = "Sud/Ovest"
    Public Const STR_E_OR_COPERTURA As String = "Orizzontale (copertura)"
    Public Const STR_E_OR_PAVIMENTO As String = "Orizzontale (pavimento)"
    Public Const STR_E_TERRENO As String = "Terreno"
    Public Const STR_E_DIVISORI_INTERNI As String = "Divisorio interno"
    Public Const STR_E_AMB_TEMP_DIVERSA As String = "Ambienti a temperatura diversa"
    Public Const STR_E_VICINI_ASSENTI As String = "Vicini assenti"
    ''' <summary>
    ''' Orientation indexes: the two horizontal cases take 1 and 2, then the eight compass
    ''' directions run clockwise from Nord at 3, so each step of one is a 45-degree turn; Sud is 7
    ''' and Nord/Ovest is 10.
    ''' </summary>
    Public Const INDEX_E_OR_COPERTURA As Integer = 1
    Public Const INDEX_E_OR_PAVIMENTO As Integer = 2
    Public Const INDEX_E_NORD As Integer = 3
    Public Const INDEX_E_NORD_EST As Integer = 4
    Public Const INDEX_E_EST As Integer = 5
    Public Const INDEX_E_SUD_EST As Integer = 6
    Public Const INDEX_E_SUD As Integer = 7
    Public Const INDEX_E_SUD_OVEST As Integer = 8
    Public Const INDEX_E_OVEST As Integer = 9
    Public Const INDEX_E_NORD_OVEST As Integer = 10
    ''' <summary>
    ''' These three restart at 1 as a separate list, so INDEX_E_TERRENO and INDEX_E_AMB_TEMP_DIVERSA
    ''' equal INDEX_E_OR_COPERTURA and each other.
    ''' </summary>
    Public Const INDEX_E_TERRENO As Integer = 1
    Public Const INDEX_E_AMB_TEMP_DIVERSA As Integer = 1
    Public Const INDEX_E_DIVISORI_INTERNI As Integer = 2
    Public Const INDEX_E_VICINI_ASSENTI As Integer = 3
    ''' <summary>
    ''' Short codes use the Italian initials, so west is O (Ovest), not W.
    ''' </summary>
    Public Const SIGLA_E_NORD As String = "N"
    Public Const SIGLA_E_SUD As String = "S"
    Public Const SIGLA_E_EST As String = "E"
    Public Const SIGLA_E_OVEST As String = "O"
    Public Const SIGLA_E_NORD_EST As String = "NE"
    Public Const SIGLA_E_NORD_OVEST As String = "NO"
    Public Const SIGLA_E_SUD_EST As String = "SE"
    Public Const SIGLA_E_SUD_OVEST As String = "SO"
    Public Const SIGLA_E_OR_COPERTURA As String = "OR(C)"
    Public Const SIGLA_E_OR_PAVIMENTO As String = "OR(P)"
    Public Const SIGLA_E_TERRENO As String = "T"
    Public Const SIGLA_E_DIVISORI_INTERNI As String = "DI"
    Public Const SIGLA_E_AMB_TEMP_DIVERSA As String = "TD"
    Public Const SIGLA_E_VICINI_ASSENTI As String = "VA"
    Public Const DA_RISC As Integer = 0
    Public Const DA_ACS As Integer = 1
    Public Const DA_CIRCUITOPRIMARIO As Integer = 2
    Public Const DA_RAFF As Integer = 3
    Public Const PROFONDITA_Z As Double = 0.1
    Public Const LAMBDA_G As Double = 0.7

    ''' <summary>
    ''' Values 1 to 6; SING_ and COPPIA_ alternate for the wall and ground cases, so each COPPIA_
    ''' code is its SING_ code plus one.
    ''' </summary>
    Public Const NON_ISO_ARIA As Integer = 1
    Public Const ISO_ARIA As Integer = 2
    Public Const SING_MURO As Integer = 3
    Public Const COPPIA_MURO As Integer = 4
    Public Const SING_TERRA As Integer = 5
    Public Const COPPIA_TERRA As Integer = 6

    ''' <summary>
    ''' Two zero-based lists that overlap: LIST_ANALITICO and LIST_ARIA_TRATTATA are both 0, so each
    ''' value must be read against its own list.
    ''' </summary>
    Public Const LIST_ARIA_TRATTATA As Integer = 0
    Public Const LIST_ACQUA_REFRIGERATA As Integer = 1
    Public Const LIST_ANALITICO As Integer = 0
    Public Const LIST_SEMPLIFICATO As Integer = 1
    Public Const LIST_INSERIMENTO_MANUALE As Integer = 2

    Public Const STR_MATERIALI As String = "Materiali"
    Public Const STR_STRUTTURE = "Strutture"
    Public Const STR_BASE As String = "Base"
    Public Const STR_UTENTE As String = "Utente"
    Public Const STR_ABACO_11552 As String = "Abaco_11552"
    Public Const STR_OPACO = "Opaco"
    Public Const STR_TRASPARENTE = "Trasparente"
    Public Const STR_PTERMICO = "Ponte termico"
    Public Const STR_PAVIMENTO As String = "Pavimento"
    Public Const STR_SPECIALI As String = "Speciale"
    Public Const STR_CASSONETTO As String = "Cassonetto"

    Public Const GCT_VE = 1
    Public Const GCT_SE = 2 'Pareti con struttura secondaria su intercap daria
    Public Const GCT_PE = 3 ' Solaio di cop tura prefabbr e con soatta ventil
    Public Const GCT_VI = 4
    Public Const GCT_SI = 5 'solaio nterno non prev sto in 1130-1
    Public Const GCT_PI = 6  'pavimento interno non prev sto in 1130-1
    Public Const GCT_VT = 7
    Public Const GCT_PT = 8

    Public Const AMBITO_DI_INTERVENTO_RIQUALIFICAZIONE As Integer = 5
    Public Const AMBITO_DI_INTERVENTO_ACE As Integer = 99

End Module
