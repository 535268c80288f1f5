Imports System.IO
Imports System.Reflection
Public Class ZzScratchCert
    <Fact>
    Public Sub Dump()
        Dim c As New CertificatiTests()
        Dim ape = GetType(CertificatiTests).GetField("APE", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim m = GetType(IXDEZA.common).Assembly.GetType("IXDEZA.mXMLRegionale")
        Dim filtro = m.GetMethod("applicaFiltroRegionale", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim v12 = m.GetMethod("appendDatiCalcoloV12", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim emil = m.GetMethod("appendDatiCalcoloEmilia", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim conv = m.GetMethod("applicaFiltroConvenzionale", BindingFlags.NonPublic Or BindingFlags.Static)
        Directory.CreateDirectory("/tmp/c18/dump")
        For Each cod In {0, 1, 2, 4, 5, 6, 7, 9, 10, 11, 12, 13, 14, 15, 16, 18, 19}
            Dim a As New Chilkat.Xml : a.LoadXml(ape)
            Dim x As New Chilkat.Xml : x.LoadXml(a.FindChild("ape2015").GetXml())
            filtro.Invoke(Nothing, New Object() {x, cod, 0})
            Select Case cod
                Case 1, 2, 6, 7, 13, 19
                    Dim d As New Chilkat.Xml : d.Tag = "documento" : d.Encoding = "UTF-8"
                    If cod = 1 Then d.AddAttribute("xmlns", "http://www.csi.it/sicee/siceeweb/xml/xmlapecompleto2015/data")
                    d.InsertChildTreeAfter(0, x)
                    v12.Invoke(Nothing, New Object() {d, "z-1"})
                    x = d
                Case 10, 4
                    x.AddAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                Case 0
                    x.AddAttribute("xmlns", "http://www.w3.org/2001/XMLSchema")
                    x.AddAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            End Select
            x.SaveXml("/tmp/c18/dump/r" & cod & ".xml")
        Next
        ' Emilia: a Certificato doc standing in for saceEsportaXML's output, then the xmlesteso sheet
        File.Copy(Path.Combine(TabelleDir(), "xmlesteso", "main.xsl"), Path.Combine(Path.GetTempPath(), "certificati-test") & "/xmlesteso\main.xsl", True)
        IXDEZA.mFunctionXml.xmlAPEZona = New Chilkat.Xml : IXDEZA.mFunctionXml.xmlAPEZona.LoadXml(ape)
        Dim er As New Chilkat.Xml : er.Tag = "Cert2016" : er.AddAttribute("xmlns", "http://simatica.it/SaCe")
        Dim ce = er.NewChild("Certificato", "")
        Dim s = ce.NewChild("SistemaEdificioImpianto", "")
        Dim f = s.NewChild("FontiEnergeticheUtilizzate", "") : f.NewChild("IDTipoFonteEnergetica", "11") : f.NewChild("EnergiaTermicaUtile", "1.5")
        emil.Invoke(Nothing, New Object() {er, ""})
        er.SaveXml("/tmp/c18/dump/er.xml")
        Dim a2 As New Chilkat.Xml : a2.LoadXml(ape)
        Dim c2 As New Chilkat.Xml : c2.LoadXml(a2.FindChild("ape2015").GetXml())
        c2.FindChild("datiAttestato").RemoveAllChildren()
        Dim g = c2.FindChild("datiGenerali")
        g.FindChild("altraMotivazione").RemoveFromTree()
        Dim u = g.NewChildAfter(3, "unitaImmobiliare", "")
        u.NewChild("descrizione", "Z1") : Dim se = u.NewChild("serviziEnergeticiPresenti", "")
        For Each t In {"climatizzazioneInvernale", "climatizzazioneEstiva", "ventilazioneMeccanica", "produzioneAcquaCaldaSanitaria", "illuminazione", "trasportoPersoneCose"}
            se.NewChild(t, "1")
        Next
        u.NewChild("EPglren", "1") : u.NewChild("EPglnrenRifStandard", "2") : u.NewChild("superficieUtile", "3")
        g.NewChildAfter(5, "descrizioneAltraMotivazione", "")
        c2.FindChild("raccomandazioni").RemoveFromTree()
        c2.FindChild("datiImpianti|climatizzazioneInvernale|efficienza").RemoveFromTree()
        c2.FindChild("datiImpianti|produzioneACS|efficienza").RemoveFromTree()
        c2.FindChild("datiImpianti|climatizzazioneInvernale|impianto").NewChildAfter(0, "Tipo_Impianto", "1")
        conv.Invoke(Nothing, New Object() {c2, 5, 0})
        c2.Tag = "apeDetrazioni"
        c2.SaveXml("/tmp/c18/dump/conv.xml")
    End Sub
End Class
