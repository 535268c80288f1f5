Imports System.IO
Imports System.Xml

''' <summary>
''' The regional export of the APE (salvaXMLRegionale): the parts of it that run here, applicaFiltroRegionale and
''' appendDatiCalcoloV12 with the shipped Tabelle\xmlestesoV12_00\main.xsl, on a certificate as GeneraXMLApe writes it
''' (ucAPE is a WPF control, so the certificate is made for the test in GeneraXMLApe's element order), checked
''' against the schemas shipped in src\xml the way validateFull checks it (validateFull itself opens its error
''' window, a WPF type, so it can't run here).
''' </summary>
Public Class CertificatiTests

    ' One APE_Stampa node as Salva/GeneraXMLApe leave it: a residential building, heating and hot water,
    ' one recommendation, gas, grid electricity and gas oil consumptions.
    Private Const APE As String =
"<APE_Stampa guid=""ed-1"" Descrizione=""Edificio 1""><ape2015>
<info><copyright>FORMATO XML APE2015 STANDARD NAZIONALE</copyright><versione>8.00</versione></info>
<datiAttestato><codiceIdentificativo>123</codiceIdentificativo><dataScadenza>2035-03-01</dataScadenza></datiAttestato>
<datiGenerali><destinazioneUso>0</destinazioneUso><classificazioneDPR412>1</classificazioneDPR412><oggettoAttestato>0</oggettoAttestato>
<numeroUnitaImmobiliari>1</numeroUnitaImmobiliari><motivazione>0</motivazione><altraMotivazione>0</altraMotivazione>
<datiIdentificativi><fotoEdificio><immagine /><formatoImmagine>JPG</formatoImmagine></fotoEdificio><codiceISTAT>001272</codiceISTAT>
<indirizzo>Via Roma 1</indirizzo><piano>1</piano><interno>2</interno><LatitudineGIS>45.07</LatitudineGIS><LongitudineGIS>7.68</LongitudineGIS>
<zonaClimatica>E</zonaClimatica><annoCostruzione>1975</annoCostruzione><superficieUtileRiscaldata>100</superficieUtileRiscaldata>
<superficieUtileRaffrescata /><volumeLordoRiscaldato>350</volumeLordoRiscaldato><volumeLordoRaffrescato />
<catasto><datiCatastali><codiceCatastale>L219</codiceCatastale><comuneCatastale>Torino</comuneCatastale><tipoCatasto>0</tipoCatasto>
<sezione>A</sezione><foglio>12</foglio><particella>34</particella><subalterni><subDA>1</subDA><subA>2</subA></subalterni></datiCatastali></catasto>
</datiIdentificativi>
<serviziEnergeticiPresenti><climatizzazioneInvernale>1</climatizzazioneInvernale><climatizzazioneEstiva>0</climatizzazioneEstiva>
<ventilazioneMeccanica>0</ventilazioneMeccanica><produzioneAcquaCaldaSanitaria>1</produzioneAcquaCaldaSanitaria><illuminazione>0</illuminazione>
<trasportoPersoneCose>0</trasportoPersoneCose></serviziEnergeticiPresenti></datiGenerali>
<prestazioneGlobale><prestazioneEnergeticaFabbricato><inverno>2</inverno><estate>0</estate></prestazioneEnergeticaFabbricato>
<prestazioneEnergeticaGlobale><edificioEnergiaQuasiZero>0</edificioEnergiaQuasiZero><classificazione><classeEnergetica>E</classeEnergetica>
<epglnren>99</epglnren></classificazione></prestazioneEnergeticaGlobale>
<riferimenti><classificazioneNuovi><classeEnergetica>A1</classeEnergetica><epglnren>60</epglnren></classificazioneNuovi></riferimenti></prestazioneGlobale>
<prestazioneImpianti><energiaElettricaRete><consumoAnnuo>2500</consumoAnnuo><consumoAnnuoUM>3</consumoAnnuoUM></energiaElettricaRete>
<gasNaturale><consumoAnnuo>1000</consumoAnnuo><consumoAnnuoUM>0</consumoAnnuoUM></gasNaturale>
<gasolioOlioCombustibile><consumoAnnuo>100</consumoAnnuo><consumoAnnuoUM>1</consumoAnnuoUM></gasolioOlioCombustibile>
<epglnren>99</epglnren><epglren>5</epglren><emissioniCO2>21.5</emissioniCO2></prestazioneImpianti>
<raccomandazioni><interventoRaccomandato><codice>1</codice><tipoInterventoRaccomandato>Cappotto</tipoInterventoRaccomandato>
<ristrutturazioneImportante>0</ristrutturazioneImportante><tempoRitornoInvestimento>8</tempoRitornoInvestimento>
<classificazioneRaggiungibile><classeEnergetica>C</classeEnergetica><epglnren>70</epglnren></classificazioneRaggiungibile></interventoRaccomandato>
<classificazione><classeEnergetica>C</classeEnergetica><epglnren>70</epglnren></classificazione></raccomandazioni>
<datiEnergetici><energiaEsportata>0</energiaEsportata><vettoreEnergetico>0</vettoreEnergetico></datiEnergetici>
<datiFabbricato><volumeRiscaldato>350</volumeRiscaldato><superficieDisperdente>280</superficieDisperdente><rapportoSV>0.8</rapportoSV>
<ephnd>85</ephnd><rapportoAsolAsupUtile>0.04</rapportoAsolAsupUtile><yie>0.1</yie></datiFabbricato>
<datiImpianti><climatizzazioneInvernale><impianto><tipoImpianto>0</tipoImpianto><descrizioneImpianto>Caldaia</descrizioneImpianto>
<annoInstallazione>2010</annoInstallazione><codiceCatastoRegionaleImpiantiTermici /><vettoriEnergeticiUtilizzati><vettore>1</vettore></vettoriEnergeticiUtilizzati>
<potenzaNominale>24</potenzaNominale></impianto><efficienza>0.9</efficienza><prestazione><epren>3</epren><epnren>80.5</epnren></prestazione></climatizzazioneInvernale>
<produzioneACS><impianto><tipoImpianto>0</tipoImpianto><descrizioneImpianto>Caldaia</descrizioneImpianto><annoInstallazione>2010</annoInstallazione>
<codiceCatastoRegionaleImpiantiTermici /><vettoriEnergeticiUtilizzati><vettore>1</vettore></vettoriEnergeticiUtilizzati><potenzaNominale>24</potenzaNominale></impianto>
<efficienza>0.8</efficienza><prestazione><epren>2</epren><epnren>20.25</epnren></prestazione></produzioneACS></datiImpianti>
<informazioniMiglioramento /><soggettoCertificatore><tipoSoggettoCertificatore>1</tipoSoggettoCertificatore><nome>Anna</nome><cognome>Rossi</cognome>
<indirizzo>Via Po 2</indirizzo><email>a@b.it</email><telefono>011</telefono><titolo>Ing.</titolo><ordineIscrizione>TO 1</ordineIscrizione>
<dichiarazioneIndipendenza>0</dichiarazioneIndipendenza><informazioniAggiuntive /></soggettoCertificatore>
<sopralluogoObbligatorio>1</sopralluogoObbligatorio><softwareUtilizzato><requisitiRispondenzaRisultati>1</requisitiRispondenzaRisultati>
<calcoloSemplificato>0</calcoloSemplificato></softwareUtilizzato><dataEmissione>2025-03-01</dataEmissione>
<datiExtra><comune>Torino</comune><CAP>10100</CAP><provincia>TO</provincia><regione>Piemonte</regione><gradiGiorno>2617</gradiGiorno>
<dataSopralluogo>2025-02-20</dataSopralluogo><softwareUtilizzato>IXDEZA v. 3.4.0.10</softwareUtilizzato><numeroCertificatoSoftware>75</numeroCertificatoSoftware>
<ephndLim>90</ephndLim><EPglnrenRifStandard>110</EPglnrenRifStandard><idCatastale>L219</idCatastale><proprietaEdificio>0</proprietaEdificio>
<codiceEdificioScolastico /><tipologiaEdilizia>2</tipologiaEdilizia><tipologiaCostruttiva>3</tipologiaCostruttiva></datiExtra>
</ape2015><Dati_Aggiuntivi><Destinazione_Uso>E.1 (1) - abitazioni</Destinazione_Uso><Combinato>False</Combinato></Dati_Aggiuntivi></APE_Stampa>"

    ''' <summary>
    ''' Each test instance gets its own folder from CartellaTemp. File paths below are built by
    ''' plain concatenation (tmp &amp; "extrRegione.xml"), so the value is used as a prefix that a
    ''' file name can follow directly.
    ''' </summary>
    Private ReadOnly tmp As String = CartellaTemp()

    ''' <summary>
    ''' xUnit builds a new instance before every test, so this constructor resets the shared module
    ''' fields the export reads. The copy of main.xsl must happen before tablesPath points at tmp.
    ''' </summary>
    Public Sub New()
        ' The dot is the decimal separator, so values such as "45.07" and "100.75" are read and
        ' written exactly as the assertions spell them.
        common.separatoreDecimale = "."
        common.separatoreMigliaia = ","
        ' get_zipped_xsl reads tablesPath & "xmlestesoV12_00\main.xsl": on Linux that is one file name.
        File.Copy(Path.Combine(TabelleDir(), "xmlestesoV12_00", "main.xsl"), tmp & "xmlestesoV12_00\main.xsl", True)
        ' tablesPath & "xmlestesoV12_00\main.xsl" now resolves to the very file name written by
        ' the File.Copy above.
        common.tablesPath = tmp
        ' The project tree carries the same Tipologia_Edilizia 2 and Tipologia_Costruttiva 3 as
        ' the certificate's datiExtra, so both sources agree.
        mFunctionXml.xmlPrj = Nodo("<MasterClima><Progetto><Dati_Generali><Tipologia_Edilizia>2</Tipologia_Edilizia>" &
            "<Tipologia_Costruttiva>3</Tipologia_Costruttiva></Dati_Generali></Progetto></MasterClima>")
        ' Building results as CreaXmlEP writes them (EP|Edificio, one service per element).
        mFunctionXml.xmlResP = Nodo("<Output><Calcolo_11300><Edifici><Edificio><EP><Edificio guid=""ed-1"" id="""">" &
            "<Volume_Lordo>350</Volume_Lordo><Destinazione_Uso><Codice>1</Codice></Destinazione_Uso>" &
            "<Riscaldamento><Incluso>True</Incluso><EP>80.5</EP><EPren>3</EPren><EPtot>83.5</EPtot></Riscaldamento>" &
            "<Acqua_Calda_Sanitaria><Incluso>True</Incluso><EP>20.25</EP><EPren>2</EPren><EPtot>22.25</EPtot></Acqua_Calda_Sanitaria>" &
            "</Edificio></EP></Edificio></Edifici></Calcolo_11300></Output>")
        ' An empty Output replaces whatever an earlier test left in this shared field.
        mFunctionXml.xmlResPEr = Nodo("<Output />")
    End Sub

    ''' <summary>The ape2015 copy salvaXMLRegionale starts from.</summary>
    Private Shared Function Certificato() As Chilkat.Xml
        ' The ape2015 subtree is serialized and parsed again, so the result is the root of a new
        ' tree, detached from APE_Stampa and Dati_Aggiuntivi. Every call returns a fresh copy that
        ' a test may change freely.
        Return Nodo(Nodo(APE).FindChild("ape2015").GetXml())
    End Function

    ''' <summary>validateFull's check: the tree saved, loaded without resolver, validated against xml\nome_schema by
    ''' the program's XmlValidationErrorBuilder; Nothing means valid.</summary>
    Private Function Errori(nomeSchema As String, x As Chilkat.Xml) As List(Of clsErroreValidate)
        ' The tree is validated from its saved text rather than in memory, as validateFull does.
        ' The same file is overwritten on every call.
        x.SaveXml(tmp & "extrRegione.xml")
        ' With no resolver, loading does not fetch any external DTD or entity.
        Dim doc As New XmlDocument With {.XmlResolver = Nothing}
        doc.Load(tmp & "extrRegione.xml")
        ' A Nothing namespace makes the schema set use the schema's own targetNamespace.
        doc.Schemas.Add(Nothing, Path.Combine(SrcDir(), "xml", nomeSchema))
        Dim b As New XmlValidationErrorBuilder
        ' Because a handler is passed, schema errors and warnings go to the builder instead of
        ' being thrown, so one run collects all of them.
        doc.Validate(AddressOf b.ValidationEventHandler)
        Return b.GetErrors()
    End Function

    <Fact>
    Public Sub Sicilia_DocumentoEstesoValidoSchemaCompleto()
        Dim x = Certificato()
        ' Region code 19 is passed to the filter. The first thing checked is that datiAttestato
        ' now starts with the region's ISTAT code.
        Privata("mXMLRegionale", "applicaFiltroRegionale", x, 19, 0)
        Assert.Equal("codiceISTATRegione", x.FindChild("datiAttestato").FirstChild().Tag)
        Assert.Equal("19", x.FindChild("datiAttestato|codiceISTATRegione").Content)
        ' The certificate's own code "123" has been replaced with "0".
        Assert.Equal("0", x.FindChild("datiAttestato|codiceIdentificativo").Content)
        Assert.Equal("true", x.FindChild("sopralluogoObbligatorio").Content)     ' 1/0 flags become xs:boolean
        ' The document salvaXMLRegionale builds for the "_esteso" regions, with the calculation data.
        Dim doc As New Chilkat.Xml
        ' The document root named documento holds the filtered certificate as its child.
        ' appendDatiCalcoloV12 then adds the calculation data beside it.
        doc.Tag = "documento"
        doc.InsertChildTreeAfter(0, x)
        Privata("mXMLRegionale", "appendDatiCalcoloV12", doc, "")
        ' The complete schema accepts the whole document with no errors.
        Assert.Null(Errori("APEx2015_[completo]_(v5).xml", doc))
    End Sub

    <Fact>
    Public Sub Piemonte_DocumentoConDatiCalcoloValidoSchemaSipee()
        Dim x = Certificato()
        ' Region code 1 selects Piemonte's filter, which replaces the certificate's epglnren of 99
        ' with the sum over the services.
        Privata("mXMLRegionale", "applicaFiltroRegionale", x, 1, 0)
        ' Piemonte's totals are the sums over the services of datiImpianti: epnren 80.5 + 20.25, epren 3 + 2.
        Assert.Equal("100.75", x.FindChild("prestazioneImpianti|epglnren").Content)
        Assert.Equal("5", x.FindChild("prestazioneImpianti|epglren").Content)
        ' The document salvaXMLRegionale builds for Piemonte, then the calculation data from the shipped sheet.
        Dim doc As New Chilkat.Xml
        doc.Tag = "documento"
        ' Adding xmlns as an attribute sets a default namespace, so after saving and reloading
        ' every unprefixed element is in the namespace the schema targets.
        doc.Encoding = "UTF-8"
        doc.AddAttribute("xmlns", "http://www.csi.it/sicee/siceeweb/xml/xmlapecompleto2015/data")
        doc.InsertChildTreeAfter(0, x)
        Privata("mXMLRegionale", "appendDatiCalcoloV12", doc, "")
        ' The datiCalcolo branch spells the element latitudineGIS, while the certificate spells it
        ' LatitudineGIS. The value 45.07 is carried over unchanged.
        Assert.Equal("45.07", doc.FindChild("datiCalcolo|datiGenerali|latitudineGIS").Content)
        ' The first servizio carries 80.5, the same figure as the heating epnren of the
        ' certificate and the heating EP in xmlResP.
        Assert.Equal("80.5", doc.FindChild("datiCalcolo|servizi|servizio|epnren").Content)
        Assert.Null(Errori("APE2015completo-schema-v5.0.0.xsd", doc))
    End Sub

    <Fact>
    Public Sub Marche_CertificatoSenzaElementoObbligatorio_Respinto()
        Dim x = Certificato()
        ' Region code 11 selects the Marche filter. After it, the gas oil consumption appears
        ' under prestazioneImpianti as gasolio, not as gasolioOlioCombustibile.
        Privata("mXMLRegionale", "applicaFiltroRegionale", x, 11, 0)
        Assert.NotNull(x.FindChild("prestazioneImpianti|gasolio"))
        ' The filtered certificate is first shown to be valid as it stands. The check after the
        ' removal therefore depends on rapportoSV alone.
        Assert.Null(Errori("APEx2015_v12.xsd", x))
        x.FindChild("datiFabbricato|rapportoSV").RemoveFromTree()
        Dim e = Errori("APEx2015_v12.xsd", x)
        Assert.NotNull(e)
        ' The builder reports an entry of tipo 1 whose message names the missing element.
        Assert.Contains(e, Function(r) r.tipo = 1 AndAlso r.messaggio.Contains("rapportoSV"))
    End Sub

    <Fact>
    Public Sub EmiliaRomagna_CaldaiaAGas_FonteEnergeticaConIFattoriDelleTabelle()
        Dim lookups As New Chilkat.Xml
        ' The conversion factors come from SaCeLookups.xml as shipped in src\xml, so the asserted
        ' factor strings track that file.
        Assert.True(lookups.LoadXmlFile(Path.Combine(SrcDir(), "xml", "SaCeLookups.xml")))
        ' A gas boiler (carrier class 1) of a heating system, as saceEsportaXML passes each Sottosistema.
        Dim caldaia = Nodo("<Sottosistema><Combustibile_id192>1</Combustibile_id192>" &
            "<Q1gnout m1=""9000"" m2=""9000"" /><Qgnin m1=""10000"" m2=""10000"" /></Sottosistema>")
        Dim fonti As New Chilkat.Xml
        ' The arguments are passed as an array so the value the method writes to its sixth
        ' parameter can be read back from args(5). fonti starts empty, so any child it has
        ' afterwards was added by the call.
        Dim args() As Object = {"1", caldaia, 0, lookups, fonti, 0.0, 0.0, 1.0}
        Privata("mXMLRegionale", "saceAddFonteEnergeticaUtilizzata", args)
        ' One source entry: heating gas (id 1 + 2 = 3) with its input 20000 Wh / 1000 and the factors of SaCeLookups.
        Assert.Equal(18.0, CDbl(args(5)))
        Assert.Equal(1, fonti.NumChildren)
        ' Each tag is looked up under FontiEnergeticheUtilizzate, the single child added. Its
        ' contents are compared, as strings and in order, with the expected id, energy and
        ' factors.
        Assert.Equal({"3", "20", "1.05", "0.2020"}, {"IDTipoFonteEnergetica", "EnergiaTermicaUtile", "FattoreConversioneEnergiaPrimariaRnen",
            "FattoreConversioneCO2"}.Select(Function(t) fonti.FindChild("FontiEnergeticheUtilizzate|" & t).Content).ToArray())
    End Sub

    <Fact>
    Public Sub AQE_CopiaDa_RiordinaInOrdineDiProgetto()
        ' ucAQE.CopiaDa first reorders the saved AQE_Stampa certificates: building, then its classified zones;
        ' a certificate of an element no longer in the project is dropped.
        Dim pro = common.regularPROVersion
        common.regularPROVersion = True
        ' The project has building e1 and zone z1, and z1's Classificazione is True.
        mFunctionXml.xmlProgetto = Nodo("<Progetto><Edifici><Edificio guid=""e1""><Zone><Zona guid=""z1""><Dati_Generali>" &
            "<Classificazione>True</Classificazione></Dati_Generali></Zona></Zone></Edificio></Edifici></Progetto>")
        ' The saved certificates are in the wrong order (zone z1, an unknown guid "vecchio", then
        ' building e1), so both the drop and the reordering are exercised.
        mFunctionXml.xmlAQEStampa = Nodo("<Elaborati><AQE_Stampa guid=""z1""><aqe2015 /></AQE_Stampa>" &
            "<AQE_Stampa guid=""vecchio""><aqe2015 /></AQE_Stampa><AQE_Stampa guid=""e1""><aqe2015 /></AQE_Stampa></Elaborati>")
        mFunctionXml.RiordinaXmlAQE()
        common.regularPROVersion = pro
        ' Two certificates remain because the one for "vecchio" matches no project element and is
        ' removed.
        Assert.Equal(2, mFunctionXml.xmlAQEStampa.NumChildren)
        ' The building comes first and its classified zone second, whatever order they were saved
        ' in.
        Assert.Equal("e1", mFunctionXml.xmlAQEStampa.GetChild(0).GetAttrValue("guid"))
        Assert.Equal("z1", mFunctionXml.xmlAQEStampa.GetChild(1).GetAttrValue("guid"))
    End Sub

End Class
