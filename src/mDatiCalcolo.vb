''' <summary>
''' Holds the inputs and results of a calculation as public state with no methods, so other code
''' decides the order in which values are filled and read. A cStagione object and five cUMP objects
''' are created with each instance. Most other fields are twelve-element arrays (indices 0 to 11) of
''' Double, Single or Integer that start at zero. The nested structures group related values, and
''' their array members start as Nothing until some caller sizes them.
''' </summary>
Public Class mDatiCalcolo
    ''' <summary>
    ''' The object is created when mDatiCalcolo is constructed, so it is set from the start, but as
    ''' a public field it can later be replaced or set to Nothing.
    ''' </summary>
    Public ds As New cStagione
    ''' <summary>
    ''' Each of the five cUMP fields gets its own New instance, so changing one does not affect the
    ''' others.
    ''' </summary>
    Public Uopachi As New cUMP
    Public Ucopertura As New cUMP
    Public Ubasamento As New cUMP
    Public Uinfissi As New cUMP
    Public Utrasparenti As New cUMP


    ''' <summary>
    ''' These Single scalars start at 0 and have less precision than the Double arrays; mixing the
    ''' two widens Single to Double.
    ''' </summary>
    Public Umopachi As Single
    Public Umcopertura As Single
    Public Umbasamento As Single
    Public Uminfissi As Single

    ''' <summary>
    ''' A bound of 11 gives twelve slots, 0 through 11; index 12 raises IndexOutOfRangeException.
    ''' </summary>
    Public Htradj(11) As Double
    Public hveadj(11) As Double

    Public Qd(11) As Double

    Public QxsOP(11) As Double
    Public QxsTR(11) As Double
    Public Qxs_U(11) As Double
    Public Qg(11) As Double
    Public Qu(11) As Double
    Public Qa(11) As Double
    Public Qtr(11) As Double


    Public Qve(11) As Double
    Public Qve_vmc(11) As Double
    Public Qve_nat(11) As Double

    Public Qint(11) As Double
    Public Qint_U(11) As Double
    Public QsolOP(11) As Double


    Public QsolTR(11) As Double
    Public Qsol_U(11) As Double


    ''' <summary>
    ''' Tau and gamma are Single while the neighbouring quantities are Double, so arithmetic that
    ''' combines them widens to Double.
    ''' </summary>
    Public Tau(11) As Single
    ''' <summary>
    ''' Integer arrays start with every element at 0 until they are filled.
    ''' </summary>
    Public gg_attivazione(11) As Integer
    Public gg_attivazione_eff(11) As Integer
    Public Qgn(11) As Double
    Public qht(11) As Double
    Public Qht_eff(11) As Double
    Public gamma(11) As Single
    ''' <summary>
    ''' Aw and Af start at 0, so any division by them before assignment gives Infinity or NaN in
    ''' floating point rather than an exception.
    ''' </summary>
    Public Aw As Single
    Public Af As Single


    Public EtaGn(11) As Single
    Public EtaGn_Eff(11) As Single
    Public Qnd(11) As Double
    Public Qnd_eff(11) As Double
    Public Qh(11) As Double
    Public Qh_eff(11) As Double
    Public Q1h(11) As Double
    Public Qhr(11) As Double


    Public Pterm As Single
    Public FCe(11) As Single
    ''' <summary>
    ''' Structures are value types: assigning one copies its scalars, but its array fields are
    ''' references, so the copy and the original share the same array contents.
    ''' </summary>
    Public Structure DatiCogen
        Public FiCGterout() As Double
        Public FiCGelout() As Double
        Public FiCGpin() As Double
        ''' <summary>
        ''' These two-dimensional arrays are Nothing until sized with ReDim using both bounds;
        ''' indexing them earlier raises NullReferenceException.
        ''' </summary>
        Public cPelCGout(,) As Double
        Public cPterCGout(,) As Double
        Public cPpCGin(,) As Double
        Public FiCGteroutmin As Double
        Public FiCGeloutmin As Double
        Public FiCGpinmin As Double
        Public FCterm As Double
        ''' <summary>
        ''' Declared As Object, so it can hold a value of any type; using it needs late binding or
        ''' an explicit cast.
        ''' </summary>
        Public FCtermese As Object
        Public FCtermin As Double
        Public FiHdin() As Double
        Public FiWdin() As Double
        Public QCGterout() As Double
        Public QCGin() As Double
        Public QCGelout() As Double
        Public FiCGteroutnom As Double

    End Structure


    ''' <summary>
    ''' Every array member here (Qgnout, TaGn, Tgn, aEtaGn) is Nothing on a fresh instance and must
    ''' be allocated before it is indexed.
    ''' </summary>
    Public Structure DatiGeneratore
        Public iutilizzo As Integer
        Public tipoGeneratorePerFunzionamento As Integer
        Public tipoBruciatore As Integer
        Public UbicazioneGeneratore As Integer
        Public TipoCombustibile As Integer
        Public FignPn As Double
        Public FipInt As Double
        Public fiGnLPo As Double
        Public fCorPn As Double
        Public fCorPint As Double
        Public EtaGn As Double
        Public EtaGnPn As Double
        Public EtaGnPint As Double
        Public PgnEnv As Double
        Public Qgnout() As Double
        Public WgnAuxPn As Double
        Public WgnAuxPint As Double
        Public WgnAuxPo As Double
        Public TgnTestPint As Double
        Public TgnTestPn As Double
        Public TtestAvg As Double
        Public TaTest As Double
        Public TaGn() As Double
        Public Tgn() As Double
        Public Bgn As Double
        Public aEtaGn() As Double
        Public FignPint As Double
        Public FcuPx As Double
        Public FCuPint As Double
    End Structure

    ''' <summary>
    ''' Apart from a few scalar factors and id192, all members are arrays that begin as Nothing, so
    ''' each one must be sized by the code that fills it.
    ''' </summary>
    Public Structure RisultatiGeneratori
        Public QgnOut() As Double
        Public Q1gnOut() As Double
        Public Qgninrh() As Double
        Public Qgnin() As Double
        Public QgnAuxEl() As Double
        Public QgnAux() As Double
        Public QAUx() As Double
        Public Qdel() As Double
        Public QEl() As Double
        Public Qgnlt() As Double
        Public Qgnrl() As Double
        Public QgnEnvRl() As Double
        Public QgnAuxRl() As Double
        Public TempoAttivazione() As Single
        Public Qpdel() As Double
        Public Qpren() As Double
        Public Qpren_PDC() As Double
        Public Qptot() As Double
        Public QpdelEl() As Double
        Public QprenEL() As Double
        Public fiGnPx() As Double
        Public CO2Aux() As Double
        Public COP() As Double
        Public CO2Del() As Double
        Public Fuel() As Double
        Public kemdel As Double
        Public fpnren As Double
        Public fpren As Double
        Public fptot As Double
        Public fpaux As Double
        Public SPF As Double
        Public pci As Double
        ''' <summary>
        ''' A String field of a structure defaults to Nothing, not to an empty string.
        ''' </summary>
        Public id192 As String
        Public TgnwPint() As Double
        Public TgnwPn() As Double
        Public TgnwPmin() As Double
        Public Tgnavg() As Double
        Public FcuPx() As Double
        Public Qbr() As Double
        Public Qaf() As Double
    End Structure
    ''' <summary>
    ''' The As Single() form declares the same kind of unsized array as a trailing () on the name,
    ''' and it also starts as Nothing.
    ''' </summary>
    Public Structure TpTemperatureAcqua
        Public origineDati As Integer
        Public TempMandataPint As Single()
        Public TempRitornoPint As Single()
        Public TipoRegolazione As Double
        Public EsponenteCurvaCaratteristica As Double
        Public TempMandataProgetto As Double
        Public TempRitornoProgetto As Double
        Public TempSetPoint As Double
        Public PotenzaTermicaUnitaTerminali As Double
        Public TempAmbiente As Double
        Public FCux As Double()
        Public TempMediaStagionale As Double
        Public OrigineTempMediaReti As Integer
        Public TipoRete As Integer
    End Structure
    ''' <summary>
    ''' The Boolean flags start as False and the Integer selectors as 0 on a new instance.
    ''' </summary>
    Public Structure DatiAnaliticoB3
        Public WbrMin As Double
        Public generatoreCondensazione As Boolean
        Public TipologiaGeneratore As Integer
        Public UbicazioneGeneratore As Integer
        Public CircolazioneAcquaInCaldaia As Integer
        Public tipoGeneratorePerFunzionamento As Integer
        Public SistemaModulare As Integer
        Public OrigineDatiProva As Integer
        Public TipoCaldaia As Integer
        Public TipoIsolamento As Integer
        Public tipoBruciatore As Integer
        Public AltezzaCamino As Integer
        Public Generatore_ProspettoB19 As Integer
        Public TipoGeneratore_ProspettoB20 As Integer
        Public TipoVentilatore_ProspettoB21 As Integer
        Public TipoCombustibile As Integer
        Public Modulazione As Integer
        Public OrigineDatiEnergiaAux As Integer
        Public tipoApparecchio As Integer
        Public FattoreCaricoManuale As Boolean
        Public FiCn As Double
        Public FiRef As Double
        Public P1chOn As Double
        Public P1chOff As Double
        Public P1gnEnv As Double
        Public TgnTest As Double
        Public TaTest As Double
        Public Wbr As Double
        Public waf As Double
        Public NumModuli As Integer
        Public O2flDry As Double
        Public O2flDryMin As Double
        Public Humair As Double
        Public Humfl As Double
        Public RendimentoPmin As Double
        Public RendimentoPn As Double
        Public DtWfl As Double
        Public DtWflMin As Double
        Public fiCnMin As Double
        Public P1chOnMin As Double
        Public Hi As Double
        Public VairStDry As Double
        Public VflStDry As Double
        Public MH2OSt As Double
        Public TaGn() As Double
        Public TGn() As Double
        Public ParametroN As Double
        Public ParametroM As Double
        Public ParametroP As Double
        Public KgnEnv As Double
        ''' <summary>
        ''' Nothing in this structure ties the array's length or contents to the
        ''' FattoreCaricoManuale flag; it stays Nothing until allocated.
        ''' </summary>
        Public ArrayFattoreCaricoManuale() As Double
    End Structure
End Class
