Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' The print jobs' hand-over to the report program (mIPC). apriProcessoStampe itself stops here at
''' generateXML, which reads module mVariabili (WPF fields), before it starts ixdezaprint.exe and writes
''' parametri.xml and the APE/AQE/conventional Progetto1.xml; GridExport.RenderGrid lays out WPF
''' controls. Neither runs here: these tests cover the project file of the project report and the
''' "save" answer.
''' </summary>
Public Class StampeTests

    ' Project report (backstage butPrint, print type 0): Progetto1.xml is a copy of the project with the
    ' structures laid flat in the order Opachi, Trasparenti, Ponti_Termici, Pavimenti, each room's
    ' elements flat in the order Esterno, Non climatizzato, Climatizzato, Terreno, Serra_Solare, and the
    ' results (with the reference building) under Output; the live project is left as it was.
    <Fact>
    Public Sub ProgettoDellaStampaCalcolo_InPianoConRisultati()
        Dim d = CartellaTemp()
        Dim prj As New Chilkat.Xml
        prj.LoadXml("<Masterclima><Progetto><Strutture>" &
            "<Pavimenti><Struttura n=""pav""/></Pavimenti><Trasparenti><Struttura n=""fin""/></Trasparenti>" &
            "<Opachi><Struttura n=""mur1""/><Struttura n=""mur2""/></Opachi><Ponti_Termici><Struttura n=""pt""/></Ponti_Termici>" &
            "</Strutture><Edifici><Edificio guid=""E""><Zone><Zona guid=""Z""><Ambienti><Ambiente guid=""A""><Elementi>" &
            "<Terreno><Elemento n=""ter""/></Terreno><Climatizzato><Elemento n=""cli""/></Climatizzato>" &
            "<Esterno><Elemento n=""est1""/><Elemento n=""est2""/></Esterno>" &
            "</Elementi></Ambiente></Ambienti></Zona></Zone></Edificio></Edifici></Progetto></Masterclima>")
        Dim prima = prj.GetXml()
        IXDEZA.mFunctionXml.xmlPrj = prj
        IXDEZA.mFunctionXml.xmlResP = New Chilkat.Xml
        IXDEZA.mFunctionXml.xmlResP.LoadXml("<Output><EP>12</EP></Output>")
        IXDEZA.mFunctionXml.xmlResPEr = New Chilkat.Xml
        IXDEZA.mFunctionXml.xmlResPEr.LoadXml("<Output><Edificio_Riferimento_Standard/><Edificio_Riferimento/><Requisiti_Minimi/></Output>")
        IXDEZA.common.NProcessoStampe = 1
        IXDEZA.mIPC.percorsoProcesso = d
        Try
            IXDEZA.mIPC.aggiornaProgettoStampeDaCalcolo()
        Finally
            IXDEZA.common.NProcessoStampe = 0
        End Try

        Dim x = XDocument.Load(d & "\Progetto1.xml").Root
        Dim nomi = Function(e As XElement) String.Join(",", e.Elements().Select(Function(c) c.Attribute("n").Value))
        Assert.Equal("mur1,mur2,fin,pt,pav", nomi(x.Element("Progetto").Element("Strutture")))
        Assert.Equal("est1,est2,cli,ter", nomi(x.Descendants("Ambiente").Single().Element("Elementi")))
        Assert.Equal({"EP", "Edificio_Riferimento_Standard", "Edificio_Riferimento", "Requisiti_Minimi"},
                     x.Element("Output").Elements().Select(Function(e) e.Name.LocalName))
        Assert.Equal(prima, prj.GetXml())
        Directory.Delete(d, True)
    End Sub

    ' "save" from the report program: Stampe.xml's first child replaces the project's custom layouts,
    ' leaving one Stampe_Personalizzate, and xmlStampePersonalizzate points at the new one.
    <Fact>
    Public Sub SalvataggioStampe_SostituisceLeStampePersonalizzate()
        Dim d = CartellaTemp()
        File.WriteAllText(d & "\Stampe.xml",
            "<?xml version=""1.0"" encoding=""utf-8""?><Stampe><Stampe_Personalizzate><Layout n=""nuovo""/></Stampe_Personalizzate></Stampe>")
        Dim prj As New Chilkat.Xml
        prj.LoadXml("<Masterclima><Progetto/><Stampe_Personalizzate><Layout n=""vecchio""/></Stampe_Personalizzate></Masterclima>")
        IXDEZA.mFunctionXml.xmlPrj = prj
        IXDEZA.mIPC.percorsoProcesso = d

        IXDEZA.mIPC.salvataggioStampe()

        Dim x = XDocument.Parse(prj.GetXml()).Root
        Assert.Equal("nuovo", x.Elements("Stampe_Personalizzate").Single().Element("Layout").Attribute("n").Value)
        Assert.Equal("nuovo", IXDEZA.mFunctionXml.xmlStampePersonalizzate.FirstChild.GetAttrValue("n"))
        Directory.Delete(d, True)
    End Sub

End Class
