Imports System.IO
Imports IXDEZA

''' <summary>
''' The project file. newDocument, generateXML and LoadDocument reach module mVariabili (ucMsg,
''' professionistaProj), whose WPF controls can't be made here; so these tests run the parts of
''' Save and Open that don't: scriviFile's archive and the conversion of older projects.
''' </summary>
Public Class ProgettoTests

    Private Shared Function Doc(tag As String, figlio As String, testo As String) As Chilkat.Xml
        Dim x As New Chilkat.Xml
        mFunctionXml.clearXML(x, tag)
        x.NewChild(figlio, testo)
        Return x
    End Function

    ''' <summary>Save writes the eight entries Open extracts, each holding the document it came from.</summary>
    <Fact>
    Public Sub Salva_ScriveLeVociCheApriRilegge()
        Dim d = CartellaTemp()
        common.version = "3.4.0.10"
        Dim prj = Doc("MasterClima", "Progetto", "")
        prj.FindChild("Progetto").NewChild("Dati_Generali", "").NewChild("Nome", "Villetta però")
        mFunctionXml.xml_write_config(prj)
        mFunctionXml.xmlPrj = prj
        mFunctionXml.xmlResP = Doc("Output", "EP", "101,5")
        mFunctionXml.xmlResPEr = Doc("Output", "EP", "88,2")
        mFunctionXml.xml12831 = Doc("Output", "Phi", "4200")
        mFunctionXml.xmlCarrierPrj = Doc("Output", "Phi", "3100")
        mFunctionXml.xmlAPEStampa = Doc("Elaborati", "APE", "A4")
        mFunctionXml.xmlAQEStampa = Doc("Elaborati", "AQE", "B")
        mFunctionXml.xmlAPEConvStampa = Doc("Elaborati", "APE", "conv")
        Privata("common", "scriviFile", d & "casa.mcfx")

        ' Every entry is password-protected; read back as LoadDocument does: opened with its password, all extracted.
        Using z As New Ionic.Zip.ZipFile(d & "casa.mcfx")
            Assert.All(z.Entries, Sub(e) Assert.True(e.UsesEncryption, e.FileName))
            z.Password = "CHILKAT_KEY_ZIP"
            z.ExtractAll(d & "MC")
        End Using
        Dim attesi As New Dictionary(Of String, Chilkat.Xml) From {
            {"Masterclima", prj}, {"RisultatiP", mFunctionXml.xmlResP}, {"RisultatiER", mFunctionXml.xmlResPEr},
            {"Res12831", mFunctionXml.xml12831}, {"ResCarrier", mFunctionXml.xmlCarrierPrj}, {"APE_Stampa", mFunctionXml.xmlAPEStampa},
            {"AQE_Stampa", mFunctionXml.xmlAQEStampa}, {"ApeConvenzionale", mFunctionXml.xmlAPEConvStampa}}
        For Each voce In attesi
            Dim letto As New Chilkat.Xml
            Assert.True(letto.LoadXmlFile(Path.Combine(d, "MC", voce.Key)), voce.Key)
            Assert.Equal(voce.Value.GetXml(), letto.GetXml())
        Next
        ' LoadDocument accepts only a Config|Version starting with IXDEZA and converts DB_Version <= "3.09".
        Assert.Equal("IXDEZA 3.4.0.10", mFunctionXml.XMLValueFromPath(prj, "Config|Version"))
        Assert.True(String.Compare(mFunctionXml.XMLValueFromPath(prj, "Config|DB_Version"), "3.09", StringComparison.OrdinalIgnoreCase) > 0)
    End Sub

    ''' <summary>A project saved with the .xml extension is the plain project XML.</summary>
    <Fact>
    Public Sub Salva_InXml_ScriveIlProgettoInChiaro()
        Dim d = CartellaTemp()
        mFunctionXml.xmlPrj = Doc("MasterClima", "Progetto", "")
        Privata("common", "scriviFile", d & "casa.xml")
        Dim letto As New Chilkat.Xml
        Assert.True(letto.LoadXmlFile(d & "casa.xml"))
        Assert.Equal(mFunctionXml.xmlPrj.GetXml(), letto.GetXml())
    End Sub

    ''' <summary>
    ''' An older project's flat list of Struttura is regrouped by type; a Cassonetto becomes an opaque
    ''' component with R = 1/U (U = 2 gives 0.5); other types are dropped.
    ''' </summary>
    <Fact>
    Public Sub Apri_VecchioProgetto_RaggruppaLeStrutture()
        Dim separatori = (common.separatoreDecimale, common.separatoreMigliaia)
        common.initGlobalStrings() ' the separators, as the main window sets them before any project opens
        Dim s As New Chilkat.Xml
        s.Tag = "Strutture"
        For Each t In {"Opaco", "Trasparente", "Ponte termico", "Pavimento", "Cassonetto", "Altro"}
            Dim x = s.NewChild("Struttura", "")
            x.AddAttribute("id", t)
            x.AddAttribute("Tipo_Di_Componente", t)
            x.NewChild("Tipo_Di_Componente", "").NewChild("Codice", "5")
            x.NewChild("Dati_Componente", "").NewChild("Trasmittanza_Termica", "").NewChild("Valore", "2")
        Next
        Try
            Assert.True(CBool(Privata("mVersioni", "TrasformaXML", s)))
        Finally
            common.separatoreDecimale = separatori.Item1 : common.separatoreMigliaia = separatori.Item2
        End Try

        Dim ids = Function(gruppo As String) String.Join(",", Enumerable.Range(0, s.FindChild(gruppo).NumChildren).Select(Function(i) s.FindChild(gruppo).GetChild(i).GetAttrValue("id")))
        Assert.Equal(4, s.NumChildren)
        Assert.Equal("Opaco,Cassonetto", ids("Opachi"))
        Assert.Equal("Trasparente", ids("Trasparenti"))
        Assert.Equal("Ponte termico", ids("Ponti_Termici"))
        Assert.Equal("Pavimento", ids("Pavimenti"))
        Dim cass = s.FindChild("Opachi").GetChild(1)
        Assert.Equal("Opaco", cass.GetAttrValue("Tipo_Di_Componente"))
        Assert.Equal("1", mFunctionXml.XMLValueFromPath(cass, "Tipo_Di_Componente|Codice"))
        Assert.Equal("0.5", mFunctionXml.XMLValueFromPath(cass, "Dati_Componente|Output|Resistenza"))
        Assert.Equal("True", mFunctionXml.XMLValueFromPath(cass, "Dati_Componente|Cassonetto"))
        Assert.False(String.IsNullOrEmpty(cass.GetAttrValue("guid")))
    End Sub

    ''' <summary>
    ''' An older project's rooms list their Elemento flat; each room's are split by the bordering
    ''' space, and no element passes on to the next room.
    ''' </summary>
    <Fact>
    Public Sub Apri_VecchioProgetto_DivideGliElementiPerConfine()
        Dim p As New Chilkat.Xml
        p.Tag = "Progetto"
        Dim ambienti = p.NewChild("Edifici", "").NewChild("Edificio", "").NewChild("Zone", "").NewChild("Zona", "").NewChild("Ambienti", "")
        For Each confini In {({"Esterno", "Terreno"}), ({"Non climatizzato"})}
            Dim el = ambienti.NewChild("Ambiente", "").NewChild("Elementi", "")
            For Each c In confini
                el.NewChild("Elemento", "").NewChild("Ambiente_confinante", "").NewChild("Descrizione", c)
            Next
        Next
        Privata("mVersioni", "TrasformaXMLElementi", p)

        Dim conta = Function(amb As Integer) {"Esterno", "Non_Climatizzato", "Climatizzato", "Terreno", "Serra_Solare"}.
            Select(Function(g) ambienti.GetChild(amb).FindChild("Elementi|" & g).NumChildren).ToArray()
        Assert.Equal({1, 0, 0, 1, 0}, conta(0))
        Assert.Equal({0, 1, 0, 0, 0}, conta(1))
    End Sub

End Class
