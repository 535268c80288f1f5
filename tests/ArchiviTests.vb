Imports System.IO
Imports IXDEZA

''' <summary>Archives, options and the licence check, through the program's own functions on data made here.</summary>
Public Class ArchiviTests

    <Fact>
    Public Sub MaterialeUtenteAggiuntoSalvatoERiletto()
        ' The user archive as shipped (empty), one material added and saved compressed, as the archive
        ' service sends it; the side panel's list (CaricaMaterialiUtente) reads it back.
        common.datiUtentiPath = CartellaTemp()
        mFunctionXml.xmlCatMateriali.LoadXmlFile(TabelleDir() & "Categorie.xml")
        Dim arch As New Chilkat.Xml
        arch.LoadXmlFile(Path.Combine(SrcDir(), "DatiUtente", "MaterialiUtenteNet.xml"))
        Dim m As Chilkat.Xml = arch.NewChild("Materiali", "")
        m.AddAttribute("id", "UTE001")
        m.NewChild("Categoria", "ISO")
        m.NewChild("Descrizione", "Fibra di legno")
        m.NewChild("Intonaco", "False")
        m.NewChild("ConduttivitaCalcolo", "0.038")
        m.NewChild("Massa_Volumica", "160")
        arch.ZipTree()
        arch.SaveXml(common.datiUtentiPath & "MaterialiUtenteNet.xml")

        mAltro.matUte.Add(New CMat With {.Codice = "PRIMA"})
        mAltro.CaricaMaterialiUtente()

        ' The list is rebuilt from the file: only the saved material, with its category's description.
        Dim letto As CMat = Assert.Single(mAltro.matUte)
        Assert.Equal("UTE001", letto.Codice)
        Assert.Equal("Isolanti", letto.Categoria)
        Assert.False(letto.Intonaco)
        Assert.Equal(0.038, letto.Conduttivita, 9)
        Assert.Equal(160.0, letto.MassaVolumica)
    End Sub

    <Fact>
    Public Sub ArchivioBaseNonCambiaQuandoIlProgettoNePrendeIVettori()
        ' A new project takes electricity (id 0) and natural gas (id 1) of the base archive as its own
        ' carriers, marked "Utente" and without Tipo, CodiceAPE, PC_S: the copies change, the base does not.
        Dim base As Chilkat.Xml = mFunctionXml.xmlVettoriEnergeticiArchivio
        base.LoadXmlFile(TabelleDir() & "Vettori_Energetici.xml")
        Dim prima As String = base.GetXml()
        mFunctionXml.xmlVettoriEnergeticiProgetto = New Chilkat.Xml

        Assert.True(mFunctionXml.creaVettoriEnergeticiBaseInProgetto())

        Dim prj As Chilkat.Xml = mFunctionXml.xmlVettoriEnergeticiProgetto
        Assert.Equal(2, prj.NumChildren)
        Assert.Equal("Gas naturale", prj.GetChild(1).FindChild("Descrizione").Content)
        Assert.Equal("Utente", prj.GetChild(1).FindChild("Archivio").Content)
        Assert.Null(prj.GetChild(1).FindChild("PC_S"))
        Assert.Equal(prima, base.GetXml())
        ' A project that already has carriers is not seeded again.
        Assert.False(mFunctionXml.creaVettoriEnergeticiBaseInProgetto())
    End Sub

    <Fact>
    Public Sub ProfessionistaAggiuntoAllaListaEScrittoNelProgetto()
        ' Saving a second professional adds a node to DatiProfessionisti and leaves the first as it was;
        ' the project's professional is written into a project without one and read back.
        mFunctionXml.xmlTabelle_DM_RequisitiMinimi.LoadXmlFile(TabelleDir() & "DM_Requisiti_minimi.xml")
        Dim lista As Chilkat.Xml = mFunctionXml.xmlProfessionisti
        lista.Clear()
        lista.Tag = "DatiProfessionisti"
        Dim primo As New datiProgettista With {.guid = "G1", .codice = "Rossi", .bPref = True, .sogCertNome = "Mario"}
        Dim secondo As New datiProgettista With {.guid = "G2", .codice = "Bianchi", .sogCertNome = "Anna", .sogCertDichIndex = 1}
        mFunctionXml.xml_write_dati_progettista(lista, primo, False)
        mFunctionXml.xml_write_dati_progettista(lista, secondo, False)
        Assert.Equal(2, lista.NumChildren)
        Assert.Equal("Mario", mFunctionXml.xml_read_dati_progettista(lista, "G1").sogCertNome)

        Dim progetto As New Chilkat.Xml
        progetto.Tag = "Progetto"
        mFunctionXml.xml_write_dati_progettista(progetto, mFunctionXml.xml_read_dati_progettista(lista, "G2"), False)
        Dim letto As datiProgettista = mFunctionXml.xml_read_dati_progettista(progetto, "")
        Assert.Equal("Bianchi", letto.codice)
        Assert.Equal("Anna", letto.sogCertNome)
        Assert.StartsWith("Il sottoscritto dichiara, ai sensi dell'art. 3 del D.P.R. 75/2013, per l'edificio esistente",
                          mFunctionXml.XMLValueFromPath(progetto, "Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza|Descrizione"))
    End Sub

    <Fact>
    Public Sub OpzioniScritteERiletteDaOpzioniXml()
        ' First start: no Opzioni.xml in the user folder, the start (initXMLTabelle) writes the defaults.
        common.tablesPath = TabelleDir()
        common.datiUtentiPath = CartellaTemp()
        Dim nomeFile As String = common.datiUtentiPath & "Opzioni.xml"
        mFunctionXml.xmlOpzioni.Clear()
        common.initXMLTabelle()
        Assert.True(File.Exists(nomeFile))
        Assert.Equal("True", mFunctionXml.XMLValueFromPath(mFunctionXml.xmlOpzioni, "Calcolo|Esegui_Allineamento"))
        Assert.Equal("True", mFunctionXml.XMLValueFromPath(mFunctionXml.xmlOpzioni, "Archivi|Auto_Update"))
        Assert.Equal("https://archivi.example/mc/", mFunctionXml.urlArchivi())

        ' The options as the options window stores them: no automatic update; a local archive service.
        Dim x As New Chilkat.Xml
        x.LoadXmlFile(nomeFile)
        x.UpdateChildContent("Archivi|Auto_Update", "False")
        x.UpdateChildContent("Archivi|Server", "http://127.0.0.1:8765/mc/")
        x.SaveXml(nomeFile)

        ' Next start: read back; with Auto_Update False the archive options download nothing and
        ' keep what the file holds.
        mFunctionXml.xmlOpzioni.Clear()
        common.initXMLTabelle()
        common.LeggiOpzioniArchivi()
        Assert.Equal("http://127.0.0.1:8765/mc/", mFunctionXml.urlArchivi())
        x.LoadXmlFile(nomeFile)
        Assert.Equal("False", mFunctionXml.XMLValueFromPath(x, "Archivi|Auto_Update"))
        Assert.Equal("True", mFunctionXml.XMLValueFromPath(x, "Calcolo|Esegui_Allineamento"))
    End Sub

    <Fact>
    Public Sub LicenzaRifiutaChiaveENessunaLicenza()
        ' A key that is not the one issued for the mail is refused (check of licences of Origine 1,
        ' made here without the server); no valid key is made.
        Dim tipo As common.licenseType = common.licenseType.PRO
        Assert.False(common.checkValidKeyOld("tecnico@example.it", "ABCDEFGHJKLMNPQR", tipo))
        Assert.Equal(common.licenseType.NOT_VALID, tipo)
        ' Registration closed without a licence: the start finds no licence and runs NOT_VALID.
        mFunctionXml.xmlLicense.Clear()
        Assert.Equal(common.licenseType.NOT_VALID, common.getLicenseType())
    End Sub

End Class
