''' <summary>
''' Declares field-only containers that carry the figures of a calculation. None of them computes
''' anything, so every value is written and read by callers. Fzone is the root: it creates one
''' instance of each container when it is constructed. Several containers nest further: FRisc and
''' FAcs each own a GruppoTermico whose string-keyed dictionary holds Sottosistema objects, and each
''' Sottosistema owns one object of every generator-detail class. All fields are Public and the
''' nested objects are shared by reference, so any holder can change them. Apart from a few fields
''' that start as Nothing, construction is the only step needed before use.
''' </summary>
Public Class Fzone
    ''' <summary>
    ''' Guid and Id start as Nothing, and nothing here checks that they are present or unique;
    ''' FEnel, EnergiaPrimaria and the per-service containers repeat the same pair independently.
    ''' </summary>
    Public Guid As String
    Public Id As String

    'Dati Generali zona
    Public DGenerali As New DGenerali
    'Dati generali zona
    Public Impianto_Autonomo_V As Boolean
    Public ApeConvenzionale As Boolean

    ''''''''''''''''''''''''''FABBISOGNI UTENZE''''''''''''''''''''''''

    Public QMXEL As Double

    'Dizionario Degli Apporti Solari Per Elemento
    Public ASol_EL As New Dictionary(Of String, ApportiSolariE)

    'Calcolo Fabbisogni zona
    Public ScambiH As New STermici
    Public ScambiC As New STermici
    Public FabbACS As New FAcs
    Public FabbRisc As New FRisc
    Public FabbRaff As New FRaff
    Public FabbVent As New Fventilazione
    Public Fill As New FIlluminazione
    Public FTrasp As New FTrasporto
    Public RappFabb As New RapportoFabbisogno
    ''' <summary>
    ''' This EnergiaElettrica is separate from FabbEp.EPEnel, which is not created here, and from
    ''' the Enel objects held by each GruppoTermico.
    ''' </summary>
    Public Enel As New EnergiaElettrica

    Public DDim As New DDimensionali

    'Prestazione Energetica Zona
    Public fEL As New FEnel
    Public FabbEp As New EnergiaPrimaria
    ''' <summary>
    ''' EPH through EPT and EPglobale are seven distinct EPGlobale objects; they share a layout but
    ''' no data, and no total across them is kept automatically.
    ''' </summary>
    Public EPH As New EPGlobale
    Public EPW As New EPGlobale
    Public EPC As New EPGlobale
    Public EPV As New EPGlobale
    Public EPL As New EPGlobale
    Public EPT As New EPGlobale
    Public EPglobale As New EPGlobale
    Public EPcalc As New DatiEP
    ''' <summary>
    ''' The field has the same name as its type, and EPglobale matches EPGlobale because VB ignores
    ''' case. In expressions inside this class the bare name means the field; in type positions it
    ''' still means the class.
    ''' </summary>
    Public Epgl As New Epgl

    Public Fer As New cFer
    Public ZStagione As New stagione
    Public EZero As Boolean

End Class

''' <summary>
''' A small holder that pairs two scalar totals with its own ConsumoENEL; EnergiaPrimaria creates
''' one as apec.
''' </summary>
Public Class EPApeConvenzionale
    Public Qht As Double
    Public consumoenel As New ConsumoENEL
    Public Qct As Double


End Class

''' <summary>
''' Ten twelve-slot arrays (indexes 0 to 11). The W, H and C groups each pair an aux array with a
''' genel array, while L, V and T have only an aux array.
''' </summary>
Public Class FEnel
    Public Guid As String
    Public Id As String
    Public QWaux(11) As Double
    Public QWgenel(11) As Double

    Public QHaux(11) As Double
    Public QHgenel(11) As Double

    Public QCaux(11) As Double
    Public QCgenel(11) As Double

    Public QLaux(11) As Double
    Public QVaux(11) As Double
    Public QTaux(11) As Double
End Class

''' <summary>
''' Four parallel twelve-slot arrays. GruppoTermico, GenSolareT, FRisc and FAcs declare their own Ph
''' or Pw arrays, which are separate storage.
''' </summary>
Public Class RapportoFabbisogno
    Public Qh(11) As Double
    Public Qw(11) As Double
    Public Ph(11) As Double
    Public Pw(11) As Double
End Class

''' <summary>
''' TipoCombCod, TipoCombDescr and Umisura start as "", so string calls on them work at once;
''' TipoCombId192 has no initializer and stays Nothing until it is set.
''' </summary>
Public Class VettoreEnergetico
    Public TipoCombCod As String = ""
    Public TipoCombDescr As String = ""
    Public TipoCombId192 As String
    ''' <summary>
    ''' These factors are Single, so a Double value assigned to them loses precision; Sottosistema
    ''' has its own fpnren and fpren, which nothing here keeps in step with these.
    ''' </summary>
    Public fpnren As Single
    Public fpren As Single
    Public fCo2 As Single
    Public Umisura As String = ""
    Public PCI As Single
End Class

''' <summary>
''' FRisc.gt and FAcs.gt are separate GruppoTermico objects, so their Gen dictionaries and arrays
''' never share entries.
''' </summary>
Public Class GruppoTermico
    Public Ph(11) As Double
    Public Pw(11) As Double
    Public Descrizione As String
    ''' <summary>
    ''' Starts empty and is keyed by string. Dictionary does not guarantee any enumeration order, so
    ''' code that depends on the order of the entries cannot rely on it.
    ''' </summary>
    Public Gen As New Dictionary(Of String, Sottosistema)
    Public QPauxRen(11) As Double
    Public QPauxNRen(11) As Double
    Public Qgnout_Next(11) As Double
    Public PotenzaNominale As Double

    Public Enel As New EnergiaElettrica
End Class

''' <summary>
''' Every instance creates all eight generator-detail objects plus an EnergiaElettrica, whichever
''' kind of unit it describes, so the unused ones simply stay at zero.
''' </summary>
Public Class Sottosistema
    ' generico/Condizionatore/Hp/boilerel/boilerassorb
    Public Descrizione As String
    Public TipoCod As Integer
    Public TipoDesc As String
    Public UtilizzoCod As Integer
    Public UtilizzoDesc As String

    Public SpecificaTecnica As String
    Public Vett As New VettoreEnergetico

    Public Q1gnout(11) As Double
    Public Qgnout(11) As Double
    Public QgnAuxEl(11) As Double
    ''' <summary>
    ''' Ton is the only Single array among these Double arrays.
    ''' </summary>
    Public Ton(11) As Single
    Public Qgnin(11) As Double
    Public Qgninrh(11) As Double

    Public Qdel(11) As Double
    Public QPdel(11) As Double
    Public QPren(11) As Double
    Public QPtot(11) As Double

    Public Qel(11) As Double
    Public QPdel_EL(11) As Double
    Public QPren_EL(11) As Double

    Public CO2emdel(11) As Double
    Public Qaux(11) As Double

    Public CO2emaux(11) As Double
    Public fpnren As Single
    Public fptot As Single
    Public fpren As Single
    Public kemdel As Single
    Public fpaux As Single
    Public kemaux As Single

    Public Combustibile_id192 As String
    Public Combustibile_Descrizione As String
    Public Combustibile_Unita_Misura As String
    ''' <summary>
    ''' Twelve slots, separate from the consumo dictionaries that EnergiaPrimaria and EPGlobale
    ''' keep.
    ''' </summary>
    Public Combustibile_Consumo(11) As Double
    Public Energia_da_rete(11) As Double

    'Dati del singolo tipo di generatore
    Public genST As New GenSolareT
    Public GenPrecalc As New GenPrecalcolato
    Public GenDir As New GenDirettiva
    Public GenAnal As New GenAnalitico
    Public GenPdc As New GenPdc
    Public GenTele As New GenTelerisc
    Public GenCogn As New GenCogen
    Public GenGen As New GenGenerico
    Public EnEl As New EnergiaElettrica
End Class

''' <summary>
''' Per-service values use the suffixes H, C, W, V, L and T, with parallel pren, pnren and ptot
''' arrays for each service. Nothing here forces ptot to equal the sum of the other two.
''' </summary>
Public Class EnergiaPrimaria
    Public guid As String
    Public id As String
    Public apeconvenzionale As String

    Public ConsumoH As New Dictionary(Of String, consumo)
    Public ConsumoC As New Dictionary(Of String, consumo)
    Public ConsumoW As New Dictionary(Of String, consumo)
    Public ConsumoTOT As New Dictionary(Of String, consumo)
    Public ConsumoENEL As New ConsumoENEL
    Public ConsumoENELAPEC As New ConsumoENEL

    ''' <summary>
    ''' Has no New, so it is Nothing until it is assigned; reading any of its fields before then
    ''' throws NullReferenceException.
    ''' </summary>
    Public EPEnel As EnergiaElettrica
    ''' <summary>
    ''' One declaration creates three separate Double arrays of twelve elements each.
    ''' </summary>
    Public QHC(11), QWC(11), QCC(11) As Double
    Public QhAux(11) As Double
    Public Qwaux(11) As Double
    Public QCaux(11) As Double
    Public QLaux(11) As Double
    Public QVaux(11) As Double
    Public QTaux(11) As Double
    Public fpel As Double

    Public QPHaux(11) As Double
    Public QPWaux(11) As Double
    Public QPCaux(11) As Double
    Public Qp(11) As Double

    Public QHpren(11) As Double
    Public QCpren(11) As Double
    Public QWpren(11) As Double
    Public QVpren(11) As Double
    Public QLpren(11) As Double
    Public QTpren(11) As Double
    Public QHpnren(11) As Double
    Public QCpnren(11) As Double
    Public QWpnren(11) As Double
    Public QVpnren(11) As Double
    Public QLpnren(11) As Double
    Public QTpnren(11) As Double

    Public QHptot(11) As Double
    Public QCptot(11) As Double
    Public QWptot(11) As Double
    Public QVptot(11) As Double
    Public QLptot(11) As Double
    Public QTptot(11) As Double

    Public QHEres(11) As Double
    Public QWEres(11) As Double

    ''' <summary>
    ''' These are scalars, unlike the twelve-slot arrays above that use similar names.
    ''' </summary>
    Public QHren As Double
    Public QWren As Double
    Public QCren As Double
    Public QHelren As Double
    Public QWelren As Double
    Public QCelren As Double
    Public QLelren As Double
    Public QVelren As Double
    Public QTelren As Double

    Public QHtot As Double
    Public QWtot As Double
    Public QCtot As Double
    Public QVtot As Double
    Public QLtot As Double
    Public QTtot As Double

    Public QRH As Double
    Public QRW As Double
    Public QRC As Double
    Public QRV As Double
    Public QRL As Double
    Public QRT As Double
    Public QR As Double

    Public CO2eqH As Double
    Public CO2eqW As Double
    Public CO2eqC As Double
    Public CO2eqL As Double
    Public CO2eqV As Double
    Public CO2eqT As Double
    Public CO2eq As Double

    Public apec As New EPApeConvenzionale
End Class

''' <summary>
''' ScalaStr and ScalaVal are parallel arrays of ten slots (0 to 9); the strings start as Nothing
''' and the values start as 0.
''' </summary>
Public Class Epgl
    Public CO2eqH As Double
    Public CO2eqW As Double
    Public CO2eqC As Double
    Public CO2eqL As Double
    Public CO2eqV As Double
    Public CO2eqT As Double
    Public CO2eq As Double
    Public QR As Double

    Public Epnren As Double
    Public Epren As Double
    Public Eptot As Double
    Public EpApec As Double
    Public ScalaStr(9) As String
    Public ScalaVal(9) As Double

    ''' <summary>
    ''' Consumo differs from the element type consumo only in case. In the type argument the name
    ''' resolves to the class, but in expressions inside Epgl it means this field.
    ''' </summary>
    Public Consumo As New Dictionary(Of String, consumo)
    Public ConsumoENEL As New ConsumoENEL

    ''' <summary>
    ''' The CE_ values are plain scalars that default to 0.
    ''' </summary>
    Public CE_QPdel As Double
    Public CE_EPglren As Double
    Public CE_Eelpvexp As Double
    Public CE_Qren As Double
    Public CE_Qelren As Double
    Public CE_EPglTot As Double
    Public CE_Eelpvout As Double


End Class


''' <summary>
''' Supplies the one layout used for each of Fzone's seven EP objects; ImpiantoAutonomo defaults to
''' False.
''' </summary>
Public Class EPGlobale
    Public guid As String
    Public id As String
    Public apeconvenzionale As String

    Public ImpiantoAutonomo As Boolean

    ''' <summary>
    ''' Q and Q_eff run in parallel, with Qt and Qteff as their scalar counterparts.
    ''' </summary>
    Public Q(11) As Double
    Public Q_eff(11) As Double
    Public Qt As Double
    Public Qteff As Double
    Public Qc(11) As Double
    Public Qct As Double
    Public Qren As Double
    Public Qelren As Double
    Public Qpren(11) As Double
    Public Qpnren(11) As Double
    Public Qptot(11) As Double
    Public QrenT As Double
    Public QP_Eres(11) As Double
    Public QNrenT As Double
    Public Qtot As Double
    Public QR As Double
    Public Consumo As New Dictionary(Of String, consumo)
    Public ConsumoENEL As New ConsumoENEL
    Public CO2eq As Double
End Class

''' <summary>
''' ApeConvenzionale is a Double here, a Boolean on Fzone, FRaff, FRisc, FAcs and ServiziTermici,
''' and a String on EnergiaPrimaria and EPGlobale; the same name carries a different meaning in each
''' class.
''' </summary>
Public Class consumo
    Public combustibileId192 As String
    Public combustibileDescrizione As String
    Public CombustibileUM As String
    Public CombustibileConsumo As Double
    Public ApeConvenzionale As Double
    ''' <summary>
    ''' The empty parameterless constructor leaves every field at its default: Nothing for the
    ''' strings and 0 for the numbers.
    ''' </summary>
    Public Sub New()

    End Sub

End Class

''' <summary>
''' Six scalars that use the same H, C, W, V, L, T suffix pattern as the per-service arrays.
''' </summary>
Public Class ConsumoENEL
    Public CEnelH As Double
    Public CEnelC As Double
    Public CEnelW As Double
    Public CEnelV As Double
    Public CEnelL As Double
    Public CEnelT As Double
    Public Sub New()

    End Sub

End Class


''' <summary>
''' FV and CG are two Autoconsumo objects with identical layouts, created together with this
''' instance.
''' </summary>
Public Class EnergiaElettrica
    Public fEnergiaElettricaOnSite As Boolean
    ''' <summary>
    ''' An Integer that defaults to 0; nothing here limits its range.
    ''' </summary>
    Public suddivisionePer As Integer
    Public EELOut(11) As Double 'QelPv(11) + Qelcg(11)
    Public EELPVExp(11) As Double
    Public Qelcg(11) As Double
    Public Qelcgren(11) As Double
    Public QelPv(11) As Double
    Public QWElGen(11) As Double
    Public QCElGen(11) As Double
    Public QHElGen(11) As Double
    Public QHElAux(11) As Double
    Public QWElAux(11) As Double
    Public QCElAux(11) As Double
    Public QVElAux(11) As Double
    Public QLElAux(11) As Double
    Public QTElAux(11) As Double


    Public FV As New Autoconsumo
    Public CG As New Autoconsumo
End Class

''' <summary>
''' Holds ac-prefixed copies of the layout of the nine generator and auxiliary arrays in
''' EnergiaElettrica, QWElGen through QTElAux.
''' </summary>
Public Class Autoconsumo
    Public acQWElGen(11) As Double
    Public acQCElGen(11) As Double
    Public acQHElGen(11) As Double
    Public acQHElAux(11) As Double
    Public acQWElAux(11) As Double
    Public acQCElAux(11) As Double
    Public acQVElAux(11) As Double
    Public acQLElAux(11) As Double
    Public acQTElAux(11) As Double
End Class


Public Class GenPrecalcolato
    Public fluidoTermovettore As String
    Public Qgnlt(11) As Double
    Public aEtaGn(11) As Double
    Public QgnAux(11) As Double
    Public Qgnrl(11) As Double
End Class

''' <summary>
''' The smallest detail class; its Etagn is Single, as it is in GenCogen and in GenAnalitico's
''' aEtagn, while GenDirettiva and GenPrecalcolato hold Double.
''' </summary>
Public Class GenGenerico
    Public Qgnlt(11) As Double
    Public Etagn(11) As Single
End Class

Public Class GenCogen
    Public IndiceAlfa(11) As Double
    Public Tgn(11) As Double
    Public Qgnlt(11) As Double
    Public Etagn(11) As Single
    Public QCGelout(11) As Double
End Class


Public Class GenPdc
    Public COP(11) As Double
    Public QpEres(11) As Double
    Public SPF As Double
    ''' <summary>
    ''' Declares twelve mBIN references that all start as Nothing; each element must be created
    ''' before its fields are written.
    ''' </summary>
    Public BinPdc(11) As mBIN
End Class


Public Class GenTelerisc
    Public Qlssenv(11) As Double
    Public Qssrhl(11) As Double
End Class

Public Class GenDirettiva
    Public TaGn(11) As Double
    Public TempMediaPint(11) As Double
    Public TempRitornoPint(11) As Double
    Public Qgnlt(11) As Double
    Public aEtagn(11) As Double
    Public QgnAux(11) As Double
    Public QgnAuxRl(11) As Double
    Public QgnEnvRl(11) As Double
    Public Qgnrl(11) As Double
End Class

Public Class GenAnalitico
    Public TaGn(11) As Double
    Public TempMediaPint(11) As Double
    Public TempRitornoPint(11) As Double
    Public Qgnlt(11) As Double
    Public aEtagn(11) As Single
    Public QgnAux(11) As Double
    Public Qbr(11) As Double
    Public Qaf(11) As Double
End Class

Public Class GenSolareT
    Public Ph(11) As Double
    Public Pw(11) As Double
    Public QsolOut(11) As Double
    Public QsolAux(11) As Double
    Public Qsolstls(11) As Double
    Public Qbustls(11) As Double
    Public QBuDisLs(11) As Double
End Class

''' <summary>
''' Mixes scalars (Hd, Hg, Hu, Hve) with twelve-slot arrays (Ha, Htradj, HveAdj). gg_attivazione and
''' gg_attivazione_eff are Integer arrays, and TotGiorni is a single Integer.
''' </summary>
Public Class STermici
    Public Hd As Double 'Coeff Globale di scambio termico per trasmissione per diretta
    Public Hg As Double
    Public Hu As Double
    Public Ha(11) As Double
    Public Hve As Double
    Public HveVmc As Double
    Public HveNat As Double
    Public Htradj(11) As Double
    Public Ht As Double
    Public Su As Double
    Public HveAdj(11) As Double
    Public QveSup As Double

    Public Qd(11) As Double 'Energia Dispersa per Trasmissione verso Esterno [MJ]
    Public Qg(11) As Double
    Public Qu(11) As Double
    Public Qa(11) As Double
    Public Qve(11) As Double
    Public Qvevmc(11) As Double
    Public QveNat(11) As Double
    Public QxsOP(11) As Double 'Energia Scambiata per Trasmissione Esterna Periodo Operativo[MJ]
    Public QxsTR(11) As Double
    Public Qxs_U(11) As Double 'Qxs utilizzato
    Public Qint(11) As Double 'Contributi Interni
    Public Qint_U(11) As Double 'Contributi Interni Utillizzati
    Public QsolOP(11) As Double 'Contributi Solari
    Public QsolTR(11) As Double 'Contributi Solari
    Public Qsol_U(11) As Double 'Contributi Solari Utillizzati
    Public Tau(11) As Double
    Public Qgn(11) As Double 'Fabbisogno netto corrispondente
    Public qht(11) As Double 'Fabbisogno netto corrispondente
    Public Qht_eff(11) As Double 'Fabbisogno netto corrispondente
    Public gamma(11) As Double
    Public EtaGn(11) As Double
    Public EtaGn_eff(11) As Double
    Public Qnd(11) As Double
    ''' <summary>
    ''' QndWh and Qnd_effWh run parallel to Qnd and Qnd_eff; nothing here derives one from the
    ''' other.
    ''' </summary>
    Public QndWh(11) As Double
    Public Qnd_eff(11) As Double
    Public Qnd_effWh(11) As Double
    Public pCm As Double
    Public Af As Double
    Public Aw As Double

    Public Q1(11) As Double
    Public Q1eff(11) As Double
    Public QTot As Double
    Public QTot_eff As Double
    Public gg_attivazione(11) As Integer
    Public gg_attivazione_eff(11) As Integer
    Public TotGiorni As Integer


    Public QIdronico(11) As Double
    Public QAeraulico(11) As Double
    Public Q(11) As Double
    Public Qeff(11) As Double
    Public QBiomassa(11) As Double

End Class

''' <summary>
''' Riscaldamento and Raffrescamento are STermici objects separate from Fzone.ScambiH and ScambiC.
''' </summary>
Public Class ServiziTermici
    Public Guid As String
    Public Id As String
    Public Impianto_Autonomo As Boolean
    Public ApeConvenzionale As Boolean
    Public Riscaldamento As New STermici
    Public Raffrescamento As New STermici

    Public QMXEL As Double

End Class

Public Class stagione
    Public dsH As New cStagione
    Public dsC As New cStagione
End Class

''' <summary>
''' Qill, QillRen and QillNren are independent arrays; nothing enforces that the last two add up to
''' the first.
''' </summary>
Public Class FIlluminazione
    Public Guid As String
    Public Id As String

    Public Qill(11) As Double
    Public QillRen(11) As Double
    Public QillNren(11) As Double


    ''' <summary>
    ''' FIlluminazione, FRaff, FRisc, Fventilazione, FTrasporto and FAcs each own a separate
    ''' QMillesimali.
    ''' </summary>
    Public QMill As New QMillesimali
End Class

Public Class FRaff
    Public Guid As String
    Public Id As String
    Public Impianto_Autonomo As Boolean
    Public ApeConvenzionale As Boolean

    Public Qmel As Double
    Public Qc(11) As Double
    Public Qc1(11) As Double
    Public Qlc(11) As Double
    Public Qvmc(11) As Double
    Public Qle(11) As Double
    Public Qlrg(11) As Double
    Public Qldw(11) As Double
    Public Qlrhdw(11) As Double
    Public Qlda(11) As Double
    Public Qlrhda(11) As Double
    Public Qld(11) As Double
    Public Qlrhd(11) As Double
    Public Qls(11) As Double
    Public Qlcp(11) As Double
    Public Qlrhcp(11) As Double

    Public Qgnout(11) As Double
    Public Fk(11) As Double
    ''' <summary>
    ''' EERmensile and RendimentoGeneratore are Single arrays, and EtaC is a Single scalar.
    ''' </summary>
    Public EERmensile(11) As Single
    Public RendimentoGeneratore(11) As Single
    Public EtaC As Single

    Public Qdel(11) As Double
    Public Qdelel(11) As Double
    Public fpnren As Single
    Public fpren As Single
    Public CO2emdel(11) As Double
    Public CO2emaux(11) As Double
    Public Qpdel(11) As Double
    Public Qpren(11) As Double
    Public Qptot(11) As Double

    Public Qauxe(11) As Double
    Public Qauxdvn(11) As Double
    Public Qauxdpo(11) As Double
    Public Qauxd(11) As Double
    Public Qauxcp(11) As Double
    Public Qauxgn(11) As Double

    ''' <summary>
    ''' QauxTot, QauxNRenTot and QauxRenTot are parallel arrays with no enforced sum.
    ''' </summary>
    Public QauxTot(11) As Double
    Public QauxNRenTot(11) As Double
    Public QauxRenTot(11) As Double

    Public Combustibile_id192 As String
    Public Combustibile_Descrizione As String
    Public Combustibile_Unita_Misura As String
    Public Combustibile_Consumo(11) As Double
    Public QMill As New QMillesimali

End Class

''' <summary>
''' Every field is a Double that starts at 0, so dividing by one before it is set gives Infinity or
''' NaN, not an exception.
''' </summary>
Public Class DDimensionali
    Public Guid As String
    Public Id As String
    Public Sdh As Double
    Public Awh As Double

    Public ApeconvSdh As Double
    Public SUHnd As Double
    Public SUCnd As Double
    Public SUEP As Double
    Public SUH As Double
    Public SUC As Double
    Public SUW As Double
    Public SUL As Double
    Public SUV As Double
    Public SUT As Double
    Public ApeconvSU As Double
End Class


Public Class FRisc
    Public Guid As String
    Public Id As String
    Public Impianto_Autonomo As Boolean
    Public ApeConvenzionale As Boolean

    Public Qh(11) As Double
    Public Qh1(11) As Double
    Public CaricoTermico As Double
    Public PotenzaTerminali As Double
    Public Qle(11) As Double
    ''' <summary>
    ''' Ne, EtaD and EtaS are Single arrays, while the other arrays in this class are Double.
    ''' </summary>
    Public Ne(11) As Single
    Public QauxE(11) As Double
    Public QauxElrh(11) As Double
    Public Qlrg(11) As Double
    Public Nrg(11) As Double
    Public Qhr(11) As Double
    Public Fce(11) As Double

    Public Qdout(11) As Double
    Public Qld(11) As Double
    Public Qrhd(11) As Double
    Public QauxD(11) As Double
    Public QhauxDistrTOT As Double
    Public QauxDlrh(11) As Double
    Public Qls(11) As Double
    Public Qrhs(11) As Double
    Public Qlcp(11) As Double
    Public Qlrhcp(11) As Double
    Public Qauxdpp(11) As Double
    Public Qauxdlrhpp(11) As Double
    Public AuxDTot As Double
    Public EtaD(11) As Single
    Public EtaS(11) As Single
    Public Qgnout(11) As Double
    Public Qve_vmc(11) As Double
    Public PortataImmissione As Double
    'Fabbisogno Sistema edificio-impianto.
    'Non necessita di specifiche tecniche particolare
    Public ImpiantoAutonomoV As Boolean
    Public Ph(11) As Double
    Public gt As New GruppoTermico
    Public QMill As New QMillesimali
End Class

Public Class Fventilazione
    Public Guid As String
    Public Id As String
    Public Canali As Boolean
    Public ImpiantoAutonomo As Boolean

    Public QveH_vmc(11) As Double
    Public QveC_vmc(11) As Double
    Public UmiditasSpec(11) As Double
    Public EntalpiaAExt(11) As Double
    Public FabbSpecificoOrario(11) As Double
    Public EV As Double
    Public EVi(11) As Double
    Public QMill As New QMillesimali
    ''' <summary>
    ''' A Chilkat.Xml object is created for each Fventilazione, and so for each Fzone, whether or
    ''' not it is used.
    ''' </summary>
    Public xmlv As New Chilkat.Xml
End Class

Public Class FTrasporto

    Public Guid As String
    Public Id As String
    Public EA(11) As Double
    Public EH(11) As Double
    Public EM(11) As Double 'EMM
    Public ES(11) As Double 'EMS
    Public QMill As New QMillesimali

End Class


Public Class FAcs
    Public Guid As String
    Public Id As String
    Public Impianto_Autonomo As Boolean
    Public ApeConvenzionale As Boolean

    Public ZVw As Double
    Public QhW(11) As Double
    Public QhW1(11) As Double
    Public QlWer(11) As Double
    Public Etaer(11) As Double
    Public QlWd(11) As Double
    Public QrhWd(11) As Double
    Public ETaD(11) As Double
    Public Qauxd(11) As Double
    Public Qauxdlrh(11) As Double

    Public Qlws(11) As Double
    Public Qrhws(11) As Double
    Public EtaS(11) As Double

    Public Qldpp(11) As Double
    Public Qrhdpp(11) As Double
    Public Qauxdpp(11) As Double
    Public Qauxdlrhpp(11) As Double

    Public Qgnout(11) As Double
    Public Pw(11) As Double
    Public gt As New GruppoTermico

    ''' <summary>
    ''' Separate from gt.Qgnout_Next; writing one does not update the other.
    ''' </summary>
    Public Qgnout_Next(11) As Double
    Public tQwrhZ(11) As Double
    Public totQhw As Double
    Public QMill As New QMillesimali
End Class

''' <summary>
''' QMInserita and QMCalc sit next to QM, but nothing here chooses between them; Autonomo defaults
''' to False.
''' </summary>
Public Class QMillesimali
    Public QM As Double
    Public QMInserita As Double
    Public QMCalc As Double
    Public QMEl As Double
    Public Autonomo As Boolean

End Class

''' <summary>
''' Only mese, tmin and tmax are numeric. The bin results are stored as strings, so arithmetic needs
''' parsing, and Double.Parse follows the current culture's decimal separator.
''' </summary>
Public Class mBIN
    Public mese As Integer
    Public tmin As Integer
    Public tmax As Integer

    Public t As String
    Public H As String
    Public Qhpoutbin As String
    Public COP_Effettivo As String
    Public Q1hpoutbin As String
    Public Q1hprhbin As String
    Public Qauxmotorebin As String

End Class

Public Class cDatiClimatici
    Public dC2 As Single
    Public Regione As String 'regione Ricerca SQL per determinare i dati del rendimento
    Public RegioneNome As String 'Denominazione della regione
    Public HdH(11) As Double
    Public Hbh(11) As Double
    Public Hor(11) As Double
    Public Hs(11) As Double
    Public Hsose(11) As Double
    Public Heo(11) As Double
    Public Hnone(11) As Double
    Public Hn(11) As Double
    Public platitudinePrj As Single
    Public platitudine As Single
    Public temperaturaEsternaProgettoInvernale As Double
    Public Tmae(11) As Double
    Public temperaturaEsternaMediaAnnuale As Double
    Public temperaturaEsternaProgettoEstiva As Double
    ''' <summary>
    ''' Twenty-four slots (0 to 23), unlike the twelve-slot arrays around it.
    ''' </summary>
    Public TmEstiva(23) As Double
    Public Pve(11) As Double
    Public Ur(11) As Double
    Public MeseMaxInsolazione As Integer
    Public ValoreMaxInsolazione As Integer
    Public CoeffCorrVent As Integer
    ''' <summary>
    ''' Stored as text, like gradigiorno and ProfiloTAriaEsterna, so numeric use requires parsing.
    ''' </summary>
    Public GradiGiornoMese(11) As String
    Public pZonaClimatica As String
    Public accensione As String
    Public spegnimento As String
    Public LambdaG As Double
    Public VVento As Double
    Public LocRif As String
    Public pmmOff As Integer
    Public pmmOn As Integer
    Public pddOff As Integer
    Public pddOn As Integer
    'db clima
    Public gradigiorno As String
    Public ProfiloTAriaEsterna(11) As String

    ''' <summary>
    ''' Holds 12 × 5 × 5 = 300 Singles; mFov and mFfin are each 12 × 4 × 5 = 240, since every VB
    ''' bound is inclusive.
    ''' </summary>
    Public mFhor(11, 4, 4) As Single
    Public mFov(11, 3, 4) As Single
    Public mFfin(11, 3, 4) As Single
End Class
