' Converts a project's ape2015 certificate tree into the XML each region accepts, validates it
' against a region-specific XSD and saves it, optionally with a SHA-256 digest comment.
' salvaXMLRegionale maps the region name to a code and a schema, and applicaFiltroRegionale
' renames, trims and recodes elements. Some regions get a documento wrapper merged with
' calculation results by a stylesheet that get_zipped_xsl assembles. Emilia-Romagna gets a
' Cert2016 document built by saceEsportaXML and the sace helpers, then appendDatiCalcoloEmilia;
' salvaXMLConvenzionale takes a shorter single-schema path. Option Compare Text makes every string
' =, Select Case and InStr test here case-insensitive.
Option Compare Text

Imports Chilkat
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Xsl

Module mXMLRegionale
    Private Const SM_CYCAPTION As Integer = 4
    Private Const SM_CXSIZEFRAME As Integer = 32
    Private Const SM_CYSIZEFRAME As Integer = 33
    Private Const SM_CXFIXEDFRAME As Integer = 7
    Private Const SM_CYFIXEDFRAME As Integer = 8

    ''' <summary>
    ''' Element names of the Cert2016 document. saceEsportaXML and its helpers write them and
    ''' appendDatiCalcoloEmilia reads them back, so renaming one here changes both sides at once;
    ''' the names must still agree with SaceCertificato.xsd, which validateFull checks.
    ''' </summary>
    Private Const TAG_ER_DescrizioneImpianto As String = "DescrizioneImpianto"
    Private Const TAG_ER_FontiEnergeticheUtilizzate As String = "FontiEnergeticheUtilizzate"
    Private Const TAG_ER_IDFontiEnergeticheUtilizzate As String = "IDFontiEnergeticheUtilizzate"
    Private Const TAG_ER_IDTipoFonteEnergetica As String = "IDTipoFonteEnergetica"
    Private Const TAG_ER_IDSistemaEdificioImpianto As String = "IDSistemaEdificioImpianto"
    Private Const TAG_ER_EnergiaTermicaUtile As String = "EnergiaTermicaUtile"

    Private Const TAG_ER_TipoFonteEnergetica As String = "TipoFonteEnergetica"
    ''' <summary>
    ''' Conversion-factor tags. The same string is used both to read a child of the
    ''' TipoFonteEnergetica lookup record and to name the child that is written, so the lookup table
    ''' file must use exactly these tags.
    ''' </summary>
    Private Const TAG_ER_FattoreConversioneEnergiaPrimariaRnen As String = "FattoreConversioneEnergiaPrimariaRnen"
    Private Const TAG_ER_FattoreConversioneEnergiaPrimariaRen As String = "FattoreConversioneEnergiaPrimariaRen"
    Private Const TAG_ER_FattoreConversioneEnergiaPrimariaTotale As String = "FattoreConversioneEnergiaPrimariaTotale"
    Private Const TAG_ER_FattoreConversioneVettore As String = "FattoreConversioneVettore"
    Private Const TAG_ER_FattoreConversioneCO2 As String = "FattoreConversioneCO2"

    Private Const TAG_ER_EmissioniCO2 As String = "EmissioniCO2"

    ''' <summary>
    ''' Written only by saceAddAltroERES, which labels the solar-thermal share as an "E-RES" source
    ''' under type 1.
    ''' </summary>
    Private Const TAG_ER_AltroFonteEnergeticaUtilizzata As String = "AltroFonteEnergeticaUtilizzata"

    ''' <summary>
    ''' IDCertificato is written as "0" wherever this module writes it; SuperficieUtileCalpestabile
    ''' is filled from the heated useful area in saceEsportaXML.
    ''' </summary>
    Private Const TAG_ER_Certificato As String = "Certificato"
    Private Const TAG_ER_IDCertificato As String = "IDCertificato"
    Private Const TAG_ER_SuperficieUtileCalpestabile As String = "SuperficieUtileCalpestabile"

    Private Declare Function GetSystemMetrics Lib "user32.dll" (ByVal nIndex As Long) As Long

    '€ questa funzione viene richiamata dopo il caricamento,
    '€ la funzione fotoEdificio viene cercata, nel caso in cui questo tag non sia presente
    '€ verrà ricercato nella versione nuova dell'xml per recuperare la foto .
    Public Sub caricaFotoEdificioDaAggiorna()
        Dim pImm, pDatiGenerali As Xml
        ' Only the first Edificio under Edifici of the shared xmlProgetto tree is examined.
        pImm = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
        If pImm IsNot Nothing Then
            pDatiGenerali = pImm.GetChildWithTag("Dati_Generali")
            If pDatiGenerali IsNot Nothing Then
                ' When the building's own Dati_Generali has no fotoEdificio, the root-level
                ' Dati_Generali of xmlProgetto is used instead, so in that case the project must
                ' have a root-level Dati_Generali.
                If Not pDatiGenerali.HasChildWithTag("fotoEdificio") Then
                    pDatiGenerali = xmlProgetto.GetChildWithTag("Dati_Generali")
                End If
                ' FindChild yields Nothing when fotoEdificio is absent, which clears
                ' xmlImmagineEdificio. If the Edificio or its Dati_Generali is missing,
                ' xmlImmagineEdificio keeps its previous value.
                xmlImmagineEdificio = pDatiGenerali.FindChild("fotoEdificio")
            End If
        End If
        pImm = Nothing
        pDatiGenerali = Nothing
    End Sub

    ''' <summary>
    ''' Adds transformed calculation results to the Cert2016 tree built by saceEsportaXML. It totals
    ''' the solar energy already listed under each system, patches variables in the assembled
    ''' xmlesteso stylesheet, merges copies of the project and result trees into one input file,
    ''' runs the XSLT and inserts the first output element into pdest.
    ''' </summary>
    Private Sub appendDatiCalcoloEmilia(pdest As Xml, idZona As String)
        Dim xmlApp As New Xml
        Dim xmlTemp As New Xml
        Dim xslCompiledTransform As New System.Xml.Xsl.XslCompiledTransform
        Dim pRes, pResPredest As Xml

        Dim pCert As New Xml
        Dim pFonte As New Xml
        Dim extErES, extEST As Double
        extEST = 0 ' energia solare utile solo solare termico
        extErES = 0 ' energia solare utile non solare termico

        ' pdest must already contain a Certificato. The loop starts at its first
        ' SistemaEdificioImpianto and walks all following siblings; the Tag test skips siblings of
        ' other kinds.
        pCert = pdest.FindChild(TAG_ER_Certificato).FindChild("SistemaEdificioImpianto")

        Do While pCert IsNot Nothing
            If pCert.Tag = "SistemaEdificioImpianto" Then
                ' saceEsportaXML copies the Fonte entries after a system's fixed fields, so
                ' walking NextSibling from the first FontiEnergeticheUtilizzate stays among Fonti
                ' up to the end of the system.
                pFonte = pCert.FindChild(TAG_ER_FontiEnergeticheUtilizzate)
                If pFonte IsNot Nothing Then
                    Do While pFonte IsNot Nothing
                        ' Type IDs match those written by saceEsportaXML: 10, 18, 31, 44, 92 and
                        ' 96 are the locally produced electric shares, and 11, 32 and 45 the
                        ' solar-thermal sources. Any ID outside the three lists adds nothing.
                        ' Example: Fonti of type 11 with 400 and type 45 with 150 give extEST =
                        ' 550.
                        Select Case CInt(LoadNum(XMLValueFromPath(pFonte, TAG_ER_IDTipoFonteEnergetica)))
                            Case 10, 18, 31, 44, 57 ' impianto fotovoltaico
                                extErES = extErES + LoadNum(XMLValueFromPath(pFonte, TAG_ER_EnergiaTermicaUtile))
                            Case 11, 19, 32, 45, 58, 72, 86 ' impianto solare termico
                                extEST = extEST + LoadNum(XMLValueFromPath(pFonte, TAG_ER_EnergiaTermicaUtile))
                            Case 71, 85, 92, 96, 100 ' impianto fotovoltaico
                                extErES = extErES + LoadNum(XMLValueFromPath(pFonte, TAG_ER_EnergiaTermicaUtile))
                        End Select
                        pFonte = pFonte.NextSibling
                    Loop
                End If
            End If
            pCert = pCert.NextSibling
        Loop
        'compilo il foglio xslt
        get_zipped_xsl(xmlApp, "xmlesteso")
        'setta la variabile gRegioneER come 1 per l'emilia
        Dim pvar As Xml
        ' pvar starts at the stylesheet root, and each later search starts after the previous
        ' match. The stylesheet must therefore declare gRegioneER, then gIDZona, then gERST in
        ' that document order. A search that finds nothing leaves pvar as Nothing, and the
        ' following UpdateAttribute then fails.
        pvar = xmlApp
        pvar = xmlApp.SearchForAttribute(pvar, "xsl:variable", "name", "gRegioneER")
        ' Rewriting the select attribute replaces the default value of the xsl:variable; "true()"
        ' makes it an XPath boolean.
        pvar.UpdateAttribute("select", "true()")
        'setta la variabile gIDZona per il riferimento ID
        If Len(idZona) > 0 Then
            pvar = xmlApp.SearchForAttribute(pvar, "xsl:variable", "name", "gIDZona")
            ' The zone id is wrapped in single quotes so XSLT reads it as a string literal, which
            ' requires that idZona holds no apostrophe. With an empty idZona the stylesheet keeps
            ' its own default.
            pvar.UpdateAttribute("select", "'" & idZona & "'")
        End If
        'setta la variabile gERST per l'energia termica solare utile
        If (extEST > 0) Then
            ' gERST is overwritten only when the solar-thermal total is positive; otherwise the
            ' stylesheet's default select stays in effect.
            pvar = xmlApp.SearchForAttribute(pvar, "xsl:variable", "name", "gERST")
            pvar.UpdateAttribute("select", ReplaceComma(extEST))
        End If
        'leggo risultati
        Dim dirTemp As String
        ' The MC scratch folder under the user's temp path is deleted with all its contents and
        ' recreated. Files from earlier steps (read.xml, write.xml, hash.xml) are lost, and
        ' Directory.Delete throws if one of them is still open.
        dirTemp = IO.Path.GetTempPath() & "MC\"
        If Directory.Exists(dirTemp) Then
            Directory.Delete(dirTemp, True)
            dirTemp = IO.Path.GetTempPath() & "MC\"
        End If
        Directory.CreateDirectory(dirTemp)
        xmlApp.SaveXml(dirTemp & "main.xsl")
        ' The stylesheet is saved and compiled from disk. Because get_zipped_xsl has already
        ' inlined the includes that it could load, the compiled sheet needs no companion files in
        ' MC.
        xslCompiledTransform.Load(dirTemp & "main.xsl")
        pResPredest = New Xml
        ' Each global result tree is serialised and reparsed into a new tree, so the AddChildTree
        ' calls below never move nodes out of xmlResP, xmlResPEr or xmlPrj.
        pResPredest.LoadXml(xmlResP.GetXml)
        pRes = New Xml
        pRes.LoadXml(xmlResPEr.GetXml)
        Dim prj As New Xml
        prj.LoadXml(xmlPrj.GetXml)
        'aggiungo i risultati del calcolo
        prj.AddChildTree(pResPredest)
        'aggiungo raccomandazioni

        prj.FindChild("Output").AddChildTree(pRes.FindChild("Edificio_Riferimento_Standard"))
        ' The project copy must contain Output, and xmlResPEr is expected to hold
        ' Edificio_Riferimento_Standard, Edificio_Riferimento and Requisiti_Minimi; they are
        ' attached in that order under Output for the stylesheet to read.
        prj.FindChild("Output").AddChildTree(pRes.FindChild("Edificio_Riferimento"))
        prj.FindChild("Output").AddChildTree(pRes.FindChild("Requisiti_Minimi"))

        'rimuovo i dati relativi alle stampe personalizzate
        pRes = prj.GetChildWithTag("Stampe_Personalizzate")
        ' Stampe_Personalizzate is removed only from the transform input; the global xmlPrj keeps
        ' it.
        If pRes IsNot Nothing Then
            pRes.RemoveFromTree()
        End If

        ' aggiungo il tag APE_Zona per setacciare le energie rinnovabili
        Dim xEle As New Xml
        ' Only the first child of the shared xmlAPEZona tree is appended to the transform input.
        xEle.LoadXml(xmlAPEZona.GetXml)
        prj.AddChildTree(xEle.FirstChild)
        ' The merged tree reaches XslCompiledTransform through read.xml and an XmlReader. The file
        ' stays in MC until the next call wipes the folder.
        prj.SaveXml(dirTemp & "read.xml")
        Dim reader2 As XmlReader
        reader2 = XmlReader.Create(dirTemp & "read.xml")
        'impossibile spostarsi sul nodo root devo forzare
        reader2.Read()
        'scrittura
        Dim settingsO As XmlWriterSettings = New XmlWriterSettings
        settingsO.Indent = True
        ' Fragment conformance lets the transform write output without a single document element,
        ' such as several top-level nodes or bare text.
        settingsO.ConformanceLevel = ConformanceLevel.Fragment
        Dim stBuild As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim writerO As XmlWriter = XmlWriter.Create(stBuild, settingsO)
        xslCompiledTransform.Transform(reader2, writerO)
        ' Closing the writer flushes all pending output into stBuild before its text is read
        ' below.
        writerO.Close()
        writerO.Flush()
        ' When the transform wrote nothing, xmlTemp ends with no children and pdest is left
        ' unchanged.
        xmlTemp.LoadXml(stBuild.ToString())
        reader2.Close()
        ' write.xml receives the transform output; nothing in this module reads it back.
        xmlTemp.SaveXml(dirTemp & "write.xml")
        ' Only the first top-level element of the output is inserted, placed after pdest's child
        ' at index 0.
        If (xmlTemp.NumChildren > 0) Then
            pdest.InsertChildTreeAfter(0, xmlTemp.FirstChild)
        End If
    End Sub


    ''' <summary>
    ''' Merges calculation results into a documento wrapper for the regions that use the
    ''' xmlestesoV12_00 stylesheet. The steps match appendDatiCalcoloEmilia without the solar
    ''' totals, without gRegioneER and without the APE_Zona and Stampe_Personalizzate edits.
    ''' Afterwards it copies three general fields from ape2015 into the generated datiCalcolo.
    ''' </summary>
    Private Sub appendDatiCalcoloV12(pdest As Xml, idZona As String)
        'In questa funzione aggiungo i risultati del calcolo direttamente nel caricamento delle stampe
        'Per questo calcolo è necessario che sia stato caricato il progetto
        'universale delle regioni
        Dim xmlApp As New Xml
        Dim xmlTemp As New Xml
        Dim xslCompiledTransform As New System.Xml.Xsl.XslCompiledTransform
        Dim pRes, pResPredest As Xml

        'compilo il foglio xslt
        get_zipped_xsl(xmlApp, "xmlestesoV12_00")
        'setta la variabile gIDZona per il riferimento ID
        Dim pvar As Xml
        pvar = xmlApp
        If Len(idZona) > 0 Then
            ' Here the search starts at the root, so gIDZona can be declared anywhere in the
            ' stylesheet.
            pvar = xmlApp.SearchForAttribute(pvar, "xsl:variable", "name", "gIDZona")
            pvar.UpdateAttribute("select", "'" & idZona & "'")
        End If

        'leggo risultati
        Dim dirTemp As String
        ' Same wipe and recreate of MC as in appendDatiCalcoloEmilia, with the same effect on
        ' files left there by earlier steps.
        dirTemp = IO.Path.GetTempPath() & "MC\"
        If Directory.Exists(dirTemp) Then
            Directory.Delete(dirTemp, True)
            dirTemp = IO.Path.GetTempPath() & "MC\"
        End If
        Directory.CreateDirectory(dirTemp)
        xmlApp.SaveXml(dirTemp & "main.xsl")
        xslCompiledTransform.Load(dirTemp & "main.xsl")
        pResPredest = New Xml
        pResPredest.LoadXml(xmlResP.GetXml)
        pRes = New Xml
        pRes.LoadXml(xmlResPEr.GetXml)
        Dim prj As New Xml
        prj.LoadXml(xmlPrj.GetXml)
        'aggiungo i risultati del calcolo
        prj.AddChildTree(pResPredest)
        'aggiungo raccomandazioni

        prj.FindChild("Output").AddChildTree(pRes.FindChild("Edificio_Riferimento_Standard"))
        prj.FindChild("Output").AddChildTree(pRes.FindChild("Edificio_Riferimento"))
        prj.FindChild("Output").AddChildTree(pRes.FindChild("Requisiti_Minimi"))

        ' Unlike the Emilia variant, the input keeps Stampe_Personalizzate and has no APE_Zona.
        prj.SaveXml(dirTemp & "read.xml")
        Dim reader2 As XmlReader
        reader2 = XmlReader.Create(dirTemp & "read.xml")
        'impossibile spostarsi sul nodo root devo forzare
        reader2.Read()
        'scrittura
        Dim settingsO As XmlWriterSettings = New XmlWriterSettings
        settingsO.Indent = True
        settingsO.ConformanceLevel = ConformanceLevel.Fragment
        Dim stBuild As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim writerO As XmlWriter = XmlWriter.Create(stBuild, settingsO)
        xslCompiledTransform.Transform(reader2, writerO)
        writerO.Close()
        writerO.Flush()
        xmlTemp.LoadXml(stBuild.ToString())
        reader2.Close()
        xmlTemp.SaveXml(dirTemp & "write.xml")
        ' salvaXMLRegionale calls this with a wrapper whose only child is ape2015, so the
        ' transform output lands after ape2015; the paths below rely on that output being rooted
        ' at datiCalcolo.
        If (xmlTemp.NumChildren > 0) Then
            pdest.InsertChildTreeAfter(0, xmlTemp.FirstChild)
        End If

        ' Latitude, longitude and address from ape2015 overwrite whatever the transform wrote in
        ' datiCalcolo|datiGenerali. All six paths must exist in pdest; a missing one leaves a
        ' Nothing pointer and the Content access fails.
        Dim pGen, pGenStampe As Xml
        'alcuni dati generali interni copiati
        pGen = XMLPointerToPath(pdest, "ape2015|datiGenerali|datiIdentificativi|LatitudineGIS")
        pGenStampe = XMLPointerToPath(pdest, "datiCalcolo|datiGenerali|latitudineGIS")
        pGenStampe.Content = pGen.Content
        pGen = XMLPointerToPath(pdest, "ape2015|datiGenerali|datiIdentificativi|LongitudineGIS")
        pGenStampe = XMLPointerToPath(pdest, "datiCalcolo|datiGenerali|longitudineGIS")
        pGenStampe.Content = pGen.Content
        pGen = XMLPointerToPath(pdest, "ape2015|datiGenerali|datiIdentificativi|indirizzo")
        pGenStampe = XMLPointerToPath(pdest, "datiCalcolo|datiGenerali|indirizzo")
        pGenStampe.Content = pGen.Content
    End Sub

    ''' <summary>
    ''' Loads main.xsl from the cartella subfolder of the tables path into p_xslfile and replaces
    ''' each xsl:include there with the children of the referenced file. It repeats until no include
    ''' is found, so the caller gets one self-contained stylesheet tree.
    ''' </summary>
    Private Sub get_zipped_xsl(p_xslfile As Xml, Optional cartella As String = "xmlesteso")
        Dim xTemp As New Xml
        Dim xData, xRef, x As Xml
        Dim iStart As Integer
        Dim pathTables As String
        Dim pHref As String

        ' cartella selects the stylesheet set: "xmlesteso" for Emilia-Romagna and
        ' "xmlestesoV12_00" for the V12 regions.
        pathTables = common.tablesPath & cartella
        ' A separator is appended when the last character is neither a backslash nor a slash.
        ' Example: a path ending in "xmlesteso" becomes "xmlesteso\".
        If InStr("\/", Right(pathTables, 1)) = 0 Then
            pathTables += "\"
        End If

        ' The caller's tree is loaded and edited in place; the caller saves it afterwards.
        p_xslfile.LoadXmlFile(pathTables & "main.xsl")
        xData = p_xslfile.GetSelf()
        xRef = p_xslfile.SearchForTag(xData, "xsl:include")
        Do
            If xRef Is Nothing Then Exit Do
            ' iStart becomes the include's 0-based position plus one, found by counting it and all
            ' previous siblings. Example: an include that is the third child gives iStart = 3, the
            ' index of the sibling just after it.
            iStart = 0
            x = xRef
            Do While x IsNot Nothing
                iStart += 1
                If x.PreviousSibling() Is Nothing Then Exit Do
                x = x.PreviousSibling()
            Loop
            xTemp.Clear()
            pHref = xRef.GetAttrValue("href")
            ' Only the file name is kept: InStrRev finds the last backslash in the href without
            ' its final character, and Mid takes what follows. Example: "sub\part.xsl" becomes
            ' "part.xsl". An href with no backslash stays whole, and forward slashes are not
            ' treated as separators.
            pHref = Mid(pHref, InStrRev(Left(pHref, Len(pHref) - 1), "\") + 1)
            ' Every included file is read from the same folder as main.xsl, whatever directory its
            ' href names.
            If xTemp.LoadXmlFile(pathTables & pHref) Then
                Do While xTemp.NumChildren > 0
                    ' Each child is inserted right after the include and iStart advances, which
                    ' keeps the original order. Example: [a, inc, c] with imported x, y gives [a,
                    ' inc, x, y, c], then [a, x, y, c] once the include is removed. The loop ends
                    ' because each insert detaches the child from xTemp.
                    xRef.GetParent.InsertChildTreeBefore(iStart, xTemp.FirstChild)
                    iStart += 1
                Loop
                xRef.RemoveFromTree()
            End If
            ' The search restarts from the root because the tree changed. Includes brought in by
            ' an included file are resolved on a later pass.
            xData = p_xslfile.GetSelf()
            xRef = p_xslfile.SearchForTag(xData, "xsl:include")
        Loop
        xTemp = Nothing
    End Sub

    ''' <summary>
    ''' Finds the share and the autonomy flag of zone sGUIDZona for one heating, cooling or
    ''' hot-water service in the results. Both outputs reset to 0 and False and keep those values on
    ''' every early exit. Callers pass their bZonaDedicato as bZonaAutonoma, which feeds the choice
    ''' made in saceElementoDaElaborare.
    ''' </summary>
    Private Sub saceDatiGeneraliServizio(bRichiestoEdificio As Boolean, pRisultati As Xml,
                                         sTagServizio As String,
                                         ByRef sGUIDZona As String, ByRef dQuotaMillesimaleZona As Double, ByRef bZonaAutonoma As Boolean)
        Dim pServizio, pZona, pQM, pNode As Xml
        'posso prendere il quote millesimali della zona e non dell'edificio dopo averle moltiplicate
        'per i QM della zona dell'edificio. (evito così che l'elemento sia impianto autonomo)
        'NOTE 26/04/2016
        'Anziche andare a moltiplicare i QM dell'elemento per i QM dell'edificio, prendo il QM direttamente dalla zona
        'che si deve computare. Inoltre escludo dal calcolo le zone autonome proprio per motivi legati alle caratteristiche
        'della zona autonoma.
        dQuotaMillesimaleZona = 0
        bZonaAutonoma = False
        ' For a whole-building export nothing is read; saceElementoDaElaborare then accepts every
        ' element with multiplier 1.
        If bRichiestoEdificio Then Exit Sub
        pServizio = XMLPointerToPath(pRisultati, "Fabbisogno_Termico|" & sTagServizio)
        If pServizio Is Nothing Then Exit Sub
        'cerco fra tutte le zone o zone autonome
        pZona = pServizio.SearchForAttribute(pServizio, "Zona", "guid", sGUIDZona)
        'la riduzione non credo sia applicabile alle zone autonome
        If pZona Is Nothing Then Exit Sub
        ' pZona comes from a search of the service subtree for a Zona whose guid is sGUIDZona. A
        ' zone whose result node has Impianto_Autonomo="True" is left with quota 0 and flag False.
        If pZona.Tag <> "Zona" Then Exit Sub
        If pZona.GetAttrValue("Impianto_Autonomo") = "True" Then Exit Sub

        ' This assumes the Zona sits two levels below the service node, so its third ancestor is
        ' Fabbisogno_Termico, where Quote_Millesimali is looked for.
        pQM = pZona.GetParent.GetParent.GetParent.FindChild("Quote_Millesimali")
        If pQM Is Nothing Then Exit Sub
        ' The section inside Quote_Millesimali is named after the tag of the zone's parent; that
        ' section must exist, since the search below runs on it. The zone is matched by its "id"
        ' attribute here, not "guid".
        pNode = pQM.FindChild(pZona.GetParent.Tag)
        pNode = pNode.SearchForAttribute(pNode, "Zona", "id", sGUIDZona)
        If pNode Is Nothing Then Exit Sub

        ' An autonomous zone sets only the flag and keeps the quota at 0.
        If pNode.GetAttrValue("Impianto_Autonomo") = "True" Then      ' impianto autonomo
            bZonaAutonoma = True
        Else
            'verifichiamo se la quota percentuale è 0, in questo caso prendiamo quella calcolata
            dQuotaMillesimaleZona = LoadNum(XMLValueFromPath(pNode, "QM")) / 1000
            ' QM is in thousandths, so 250 gives 0.25. When QM yields 0, the computed QM_Calc is
            ' used the same way.
            If dQuotaMillesimaleZona = 0 Then
                dQuotaMillesimaleZona = LoadNum(XMLValueFromPath(pNode, "QM_Calc")) / 1000
            End If
        End If
    End Sub
    ''' <summary>
    ''' Decides whether a child of a service node in the results belongs to the export and with what
    ''' weight. Building export: everything, weight 1. Autonomous zone (bZonaDedicato): only the
    ''' record whose guid is sGUIDZona, weight 1. Other zones: shared Impianto records weighted by
    ''' the zone's quota, plus the zone's own record at weight 1.
    ''' </summary>
    Private Function saceElementoDaElaborare(bRichiestoEdificio As Boolean, bZonaDedicato As Boolean, pRecord As Xml, sGUIDZona As String, dQMZona As Double, ByRef pMoltiplicatore As Double) As Boolean
        'determina se l'elemento inserito deve essere calcolato come edificio oppure zona specifica
        'il valore del moltiplicatore è il rapporto fra la quota millesimale della zona rispetto all'edificio
        Dim bReturn As Boolean
        bReturn = False
        pMoltiplicatore = 1
        If bRichiestoEdificio Then
            bReturn = True
        Else
            If bZonaDedicato Then
                If pRecord.GetAttrValue("guid") = sGUIDZona Then
                    bReturn = True
                End If
            Else
                ' Example: zone quota 0.25, record Impianto, gives True with pMoltiplicatore =
                ' 0.25, so a quarter of the shared plant's energy is counted for the zone.
                If pRecord.Tag = "Impianto" Then
                    bReturn = True
                    pMoltiplicatore = dQMZona
                Else
                    If pRecord.GetAttrValue("guid") = sGUIDZona Then
                        bReturn = True
                    End If
                End If
            End If
        End If
        saceElementoDaElaborare = bReturn
    End Function
    ''' <summary>
    ''' Reverses the order of pXML's children in place by swapping mirror pairs, so the entries
    ''' added last come first.
    ''' </summary>
    Private Sub saceRevertFontiEnergeticheUtilizzate(pXML As Xml)
        Dim i, n As Integer
        Dim p1, p2 As Xml
        i = 1
        n = pXML.NumChildren
        ' With two or fewer children nothing is swapped, so a pair of Fonti keeps its order.
        If n <= 2 Then Exit Sub
        ' Example n = 5: swaps positions 0 and 4, then 1 and 3; position 2 stays.
        For i = i To n \ 2
            p1 = pXML.GetChild(i - 1)
            p2 = pXML.GetChild(n - i)
            p1.SwapTree(p2)
        Next
    End Sub
    ''' <summary>
    ''' Linear search of a lookup table whose rows are the consecutive children tagged pTabella. It
    ''' returns True and sets Value from pTagValue for the first active row whose pTagSearch equals
    ''' pSearch.
    ''' </summary>
    Private Function saceTableLookup(xTabella As Xml, pTabella As String, pTagSearch As String, pSearch As String, pTagValue As String, ByRef Value As String) As Boolean
        'Trova il dato all'interno delle note tabelle. (se l'elemento attivo esiste)
        Dim pField As New Xml
        Dim xRecord As Xml
        Dim bReturn, bResult As Boolean
        Dim sValue As String

        bResult = False
        sValue = Nothing
        pField = xTabella.FindChild(pTabella)

        Do While pField IsNot Nothing
            xRecord = pField
            ' The scan stops at the first sibling with another tag, so rows of one table must be
            ' contiguous in the lookup file.
            If xRecord.Tag <> pTabella Then Exit Do
            bReturn = False
            ' A row without Attivo counts as active; one with Attivo counts only when its content
            ' is "true", compared case-insensitively.
            If xRecord.HasChildWithTag("Attivo") = False Then
                bReturn = True
            Else
                If xRecord.FindChild("Attivo").Content = "true" Then bReturn = True
            End If
            ' Each active row is expected to have a pTagSearch child, and the matching row a
            ' pTagValue child. The equality test is case-insensitive under Option Compare Text.
            If bReturn AndAlso xRecord.FindChild(pTagSearch).Content = pSearch Then
                sValue = xRecord.FindChild(pTagValue).Content
                bResult = True
                Exit Do
            End If
            pField = pField.NextSibling
        Loop
        saceTableLookup = bResult
        ' Value is left untouched when nothing matches, so callers preset it (x = Nothing) before
        ' calling.
        If bResult Then Value = sValue
    End Function
    ''' <summary>
    ''' Same scan and activity rule as saceTableLookup, but it returns the whole matching row, from
    ''' which callers read several conversion factors.
    ''' </summary>
    Private Function saceTableLookupGetRecord(xTabella As Xml, pTabella As String, pTagSearch As String, pSearch As String) As Xml
        'Trova il record con lo stesso valore all'interno delle note tabelle. (se l'elemento attivo esiste)
        Dim pField As New Xml
        Dim xRecord As Xml
        Dim bReturn, bResult As Boolean
        Dim result As Xml

        bResult = False
        result = Nothing
        pField = xTabella.FindChild(pTabella)

        Do While pField IsNot Nothing
            xRecord = pField
            If xRecord.Tag <> pTabella Then Exit Do
            bReturn = False
            If xRecord.HasChildWithTag("Attivo") = False Then
                bReturn = True
            Else
                If xRecord.FindChild("Attivo").Content = "true" Then bReturn = True
            End If
            If bReturn AndAlso xRecord.FindChild(pTagSearch).Content = pSearch Then
                result = xRecord
                bResult = True
                Exit Do
            End If
            pField = pField.NextSibling
        Loop
        ' When no row matches, the function result keeps its default, Nothing.
        If bResult Then
            saceTableLookupGetRecord = result
        End If
    End Function
    ''' <summary>
    ''' Edits a copy of ape2015 in place to fit one region's schema. A common cleanup of datiExtra
    ''' comes first, then the region's Case, then labelled blocks reached through GoTo. These blocks
    ''' convert booleans, blank plant descriptions, convert consumption units, recompute totals and
    ''' fill empty cooled areas. subVersione is not read.
    ''' </summary>
    Private Sub applicaFiltroRegionale(ByRef xmlBase As Xml, codiceRegione As Integer, subVersione As Integer)
        Dim pSezione, p, xApp As Xml
        'tolgo campi extra
        'pippo lo tolgo per tutti
        pSezione = xmlBase.FindChild("datiExtra")
        If pSezione IsNot Nothing Then
            ' pippo is dropped for every region.
            p = pSezione.FindChild("pippo")
            If p IsNot Nothing Then p.RemoveFromTree()
            'altri elementi sono in caso specifico
            p = pSezione.FindChild("codiceEdificioScolastico")
            If p IsNot Nothing Then p.RemoveFromTree()
            p = pSezione.FindChild("tipologiaEdilizia")
            If p IsNot Nothing Then p.RemoveFromTree()
            p = pSezione.FindChild("tipologiaCostruttiva")
            If p IsNot Nothing Then p.RemoveFromTree()
            p = pSezione.FindChild("EPglnrenRifStandard")
            If p IsNot Nothing Then p.Tag = "epglnrRif"
        End If

        ' Flow after this Select: 1 and 7 jump to kDatiImpianti, which falls into kConsumi. The 2,
        ' 6, 13, 19, 90 cases and the 4, 14, 18 and 9, 10, 11, 12, 15, 16 groups jump to kConsumi.
        ' 5 and any code without a Case fall through to kBoolean. From kConsumi, 2, 6, 13, 19 and
        ' 90 go on to kBoolean, 1 and 7 to kSuperfici, and the rest fall into kSuperfici. kBoolean
        ' ends with a jump to kSuperfici, so no block runs twice.
        Select Case codiceRegione
            Case 1 ' piemonte
                'xmlesteso 12.00
                xmlBase.FindChild("info").FindChild("versione").Content = "12.00"

                pSezione = xmlBase.FindChild("datiAttestato")
                ' The region code becomes the first child of datiAttestato.
                pSezione.NewChildBefore(0, "codiceISTATRegione", "01")
                'riduco informazioni miglioramento a 255 caratteri
                pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
                Dim sTemp As String
                sTemp = pSezione.Content
                ' Text longer than 255 characters is cut to its first 255.
                ' informazioniMiglioramento must be a direct child of the root, or the Content
                ' read fails.
                If Len(sTemp) > 255 Then
                    pSezione.Content = Left(sTemp, 255)
                End If

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        ' The tag test is case-insensitive under Option Compare Text; only the
                        ' element name changes, its content stays.
                        If xApp.Tag = "gasolioOlioCombustibile" Then
                            xApp.Tag = "gasolio"
                        End If
                        p = p.NextSibling
                    Loop
                End If

                ' Default "0" for dichiarazioneIndipendenza. A project code of 0 or more replaces
                ' it; a negative one leaves "0".
                sTemp = "0"

                pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
                If pSezione IsNot Nothing Then
                    ' Piemonte reads Dichiarazione_Indipendenza, while the other regions and the
                    ' conventional filter read Dichiarazione_Indipendenza_2.
                    xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza|Codice")
                    If xApp IsNot Nothing Then
                        Dim index As Integer
                        index = LoadNum(xApp.Content)
                        If index > -1 Then
                            sTemp = CStr(index)
                        End If
                    End If
                End If
                ' This assignment runs even when the section was not found, so
                ' soggettoCertificatore|dichiarazioneIndipendenza must exist.
                pSezione.Content = sTemp

                'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
                pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
                ' Undoes the rename made in the common cleanup, restoring the schema's tag name.
                If pSezione IsNot Nothing Then
                    pSezione.Tag = "EPglnrenRifStandard"
                End If
                '
                pSezione = XMLPointerToPath(xmlBase, "datiExtra")
                xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
                ' codiceEdificioScolastico is re-added from Codice_Edificio_E7, even when that
                ' value is empty.
                pSezione.NewChild("codiceEdificioScolastico", XMLValueFromPath(xApp, "Codice_Edificio_E7"))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Edilizia")
                ' Empty project values default to "9" for tipologiaEdilizia and "14" for
                ' tipologiaCostruttiva.
                pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp) = 0, "9", sTemp))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
                pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp) = 0, "14", sTemp))
                ' Piemonte continues with the plant-description block, then consumption and totals
                ' (see the flow note at the Select).
                GoTo kDatiImpianti

            Case 5 ' veneto
                'xmlesteso 7.00
                xmlBase.FindChild("info").FindChild("versione").Content = "7.00"

                'dichiarazioneIndipendenza è diventata dichirazioneIndipendenza
                'regimeProprieta è diventata propritaEdificio
                'tempoRitornoInvestimento è più corta

                xmlBase.FindChild("soggettoCertificatore").FindChild("dichiarazioneIndipendenza").Tag = "dichirazioneIndipendenza"
                xmlBase.FindChild("datiExtra").FindChild("proprietaEdificio").Tag = "propritaEdificio"

                p = xmlBase.FindChild("raccomandazioni")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.Tag = "interventoRaccomandato" Then
                            pSezione = xApp.FindChild("tempoRitornoInvestimento")
                            If pSezione IsNot Nothing Then
                                Const FORMAT_RIT_INVESTIMENTO As String = "00.##"
                                ' A "0" is prefixed so an empty value parses as 0. The format pads
                                ' to two integer digits and at most two decimals: 7.5 gives "07.5"
                                ' and 3 gives "03". The "." in the format stands for the current
                                ' culture's decimal separator.
                                pSezione.Content = LoadNum("0" & pSezione.Content).ToString(FORMAT_RIT_INVESTIMENTO)
                            End If
                        End If
                        p = p.NextSibling
                    Loop
                End If

                ' Each datiImpianti section is scanned for its consecutive impianto children.
                p = xmlBase.FindChild("datiImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        pSezione = xApp.FindChild("impianto")
                        Do While pSezione IsNot Nothing
                            Dim TipoImpianto As Integer
                            If pSezione.Tag <> "impianto" Then Exit Do
                            ' The plant type is capped at 30, raised by one and written as a
                            ' two-digit code with an rv prefix: 4 gives "rv05", 0 gives "rv01",
                            ' and 30 or more gives "rv31".
                            TipoImpianto = pSezione.FindChild("tipoImpianto").ContentInt
                            If TipoImpianto > 30 Then TipoImpianto = 30
                            pSezione.FindChild("tipoImpianto").Content = "rv" & Right("00" & (TipoImpianto + 1), 2)
                            pSezione = pSezione.NextSibling
                        Loop
                        p = p.NextSibling
                    Loop
                End If

            Case 2 ' valle d'aosta
                ' classificazioneEsistenti is removed when present.
                If XMLPointerToPath(xmlBase, "prestazioneGlobale|riferimenti|classificazioneEsistenti") IsNot Nothing Then
                    xmlBase.FindChild("prestazioneGlobale").FindChild("riferimenti").FindChild("classificazioneEsistenti").RemoveFromTree()
                End If
                'xmlesteso 12.00
                xmlBase.FindChild("info").FindChild("versione").Content = "12.00"

                pSezione = xmlBase.FindChild("datiAttestato")
                pSezione.NewChildBefore(0, "codiceISTATRegione", "02")
                'riduco informazioni miglioramento a 255 caratteri
                pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
                Dim sTemp As String
                sTemp = pSezione.Content
                If Len(sTemp) > 255 Then
                    pSezione.Content = Left(sTemp, 255)
                End If

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.Tag = "gasolioOlioCombustibile" Then
                            xApp.Tag = "gasolio"
                        End If
                        p = p.NextSibling
                    Loop
                End If

                sTemp = "0"

                pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
                If pSezione IsNot Nothing Then
                    ' The project path ends in Dichiarazione_Indipendenza_2 for this and the
                    ' following regions.
                    xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza_2|Codice")
                    If xApp IsNot Nothing Then
                        Dim index As Integer
                        index = LoadNum(xApp.Content)
                        If index > -1 Then
                            sTemp = CStr(index)
                        End If
                    End If
                End If
                pSezione.Content = sTemp

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.NumChildren > 0 Then
                            pSezione = xApp.FindChild("consumoAnnuo")
                            If pSezione IsNot Nothing Then
                                ' Annual consumption is truncated toward zero, so 123.9 gives 123.
                                ' Only services with children are touched.
                                pSezione.Content = ReplaceComma(Fix(LoadNum(pSezione.Content)))
                            End If
                        End If
                        p = p.NextSibling
                    Loop
                End If

                'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
                pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
                If pSezione IsNot Nothing Then
                    pSezione.Tag = "EPglnrenRifStandard"
                End If
                '
                pSezione = XMLPointerToPath(xmlBase, "datiExtra")
                xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
                pSezione.NewChild("codiceEdificioScolastico", XMLValueFromPath(xApp, "Codice_Edificio_E7"))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Edilizia")
                pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp) = 0, "9", sTemp))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
                pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp) = 0, "14", sTemp))
                ' Aosta skips the description blanking; from kConsumi it goes through totals and
                ' booleans.
                GoTo kConsumi
            Case 6, 13, 19   ' friuli-venezia giulia, abruzzo, sicilia
                If XMLPointerToPath(xmlBase, "prestazioneGlobale|riferimenti|classificazioneEsistenti") IsNot Nothing Then
                    xmlBase.FindChild("prestazioneGlobale").FindChild("riferimenti").FindChild("classificazioneEsistenti").RemoveFromTree()
                End If
                'xmlesteso 12.00
                xmlBase.FindChild("info").FindChild("versione").Content = "12.00"

                pSezione = xmlBase.FindChild("datiAttestato")
                ' Two-digit region code: 6 gives "06" and 13 stays "13".
                pSezione.NewChildBefore(0, "codiceISTATRegione", Right("00" & codiceRegione, 2))
                ' codiceIdentificativo is forced to "0" and must exist in datiAttestato.
                xmlBase.FindChild("datiAttestato").FindChild("codiceIdentificativo").Content = "0"
                'riduco informazioni miglioramento a 255 caratteri
                pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
                Dim sTemp As String
                sTemp = pSezione.Content
                If Len(sTemp) > 255 Then
                    pSezione.Content = Left(sTemp, 255)
                End If


                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.Tag = "gasolioOlioCombustibile" Then
                            xApp.Tag = "gasolio"
                        End If
                        p = p.NextSibling
                    Loop
                End If

                sTemp = "0"

                pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
                If pSezione IsNot Nothing Then
                    xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza_2|Codice")
                    If xApp IsNot Nothing Then
                        Dim index As Integer
                        index = LoadNum(xApp.Content)
                        If index > -1 Then
                            sTemp = CStr(index)
                        End If
                    End If
                End If
                pSezione.Content = sTemp

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.NumChildren > 0 Then
                            pSezione = xApp.FindChild("consumoAnnuo")
                            If pSezione IsNot Nothing Then
                                pSezione.Content = ReplaceComma(Fix(LoadNum(pSezione.Content)))
                            End If
                        End If
                        p = p.NextSibling
                    Loop
                End If

                'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
                pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
                If pSezione IsNot Nothing Then
                    pSezione.Tag = "EPglnrenRifStandard"
                End If
                '
                pSezione = XMLPointerToPath(xmlBase, "datiExtra")
                xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
                pSezione.NewChild("codiceEdificioScolastico", XMLValueFromPath(xApp, "Codice_Edificio_E7"))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Edilizia")
                pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp) = 0, "9", sTemp))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
                pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp) = 0, "14", sTemp))
                GoTo kConsumi
            Case 7 ' liguria
                'xmlesteso 12.00
                xmlBase.FindChild("info").FindChild("versione").Content = "12.00"

                pSezione = xmlBase.FindChild("datiAttestato")
                ' Liguria takes the same route as Piemonte: descriptions blanked, then consumption
                ' and totals, no boolean conversion.
                pSezione.NewChildBefore(0, "codiceISTATRegione", "07")
                'riduco informazioni miglioramento a 255 caratteri
                pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
                Dim sTemp As String
                sTemp = pSezione.Content
                If Len(sTemp) > 255 Then
                    pSezione.Content = Left(sTemp, 255)
                End If


                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.Tag = "gasolioOlioCombustibile" Then
                            xApp.Tag = "gasolio"
                        End If
                        p = p.NextSibling
                    Loop
                End If

                sTemp = "0"

                pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
                If pSezione IsNot Nothing Then
                    xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza_2|Codice")
                    If xApp IsNot Nothing Then
                        Dim index As Integer
                        index = LoadNum(xApp.Content)
                        If index > -1 Then
                            sTemp = CStr(index)
                        End If
                    End If
                End If

                pSezione.Content = sTemp

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.NumChildren > 0 Then
                            pSezione = xApp.FindChild("consumoAnnuo")
                            If pSezione IsNot Nothing Then
                                pSezione.Content = ReplaceComma(Fix(LoadNum(pSezione.Content)))
                            End If
                        End If
                        p = p.NextSibling
                    Loop
                End If

                'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
                pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
                If pSezione IsNot Nothing Then
                    pSezione.Tag = "EPglnrenRifStandard"
                End If
                '
                pSezione = XMLPointerToPath(xmlBase, "datiExtra")
                xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
                pSezione.NewChild("codiceEdificioScolastico", XMLValueFromPath(xApp, "Codice_Edificio_E7"))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Edilizia")
                pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp) = 0, "9", sTemp))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
                pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp) = 0, "14", sTemp))
                GoTo kDatiImpianti
            Case 4, 14, 18  ' trentino, molise, calabria
                'xmlesteso 12.00
                xmlBase.FindChild("info").FindChild("versione").Content = "12.00"

                pSezione = xmlBase.FindChild("datiAttestato")
                pSezione.NewChildBefore(0, "codiceISTATRegione", Right("00" & codiceRegione, 2))

                ' cambiamento inverno
                pSezione = XMLPointerToPath(xmlBase, "prestazioneGlobale|prestazioneEnergeticaFabbricato|inverno")
                ' The winter and summer performance codes 0 and 2 are swapped; any other value,
                ' such as "1", stays. Both elements must exist under
                ' prestazioneGlobale|prestazioneEnergeticaFabbricato.
                Dim sCur As String
                sCur = pSezione.Content
                If sCur = "0" Then
                    pSezione.Content = 2
                ElseIf sCur = "2" Then
                    pSezione.Content = 0
                End If
                ' cambiamento estate
                pSezione = XMLPointerToPath(xmlBase, "prestazioneGlobale|prestazioneEnergeticaFabbricato|estate")
                sCur = pSezione.Content
                If sCur = "0" Then
                    pSezione.Content = 2
                ElseIf sCur = "2" Then
                    pSezione.Content = 0
                End If

                'riduco informazioni miglioramento a 255 caratteri
                pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
                Dim sTemp As String
                sTemp = pSezione.Content
                If Len(sTemp) > 255 Then
                    pSezione.Content = Left(sTemp, 255)
                End If

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.Tag = "gasolioOlioCombustibile" Then
                            xApp.Tag = "gasolio"
                        End If
                        p = p.NextSibling
                    Loop
                End If

                sTemp = "0"

                pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
                If pSezione IsNot Nothing Then
                    xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza_2|Codice")
                    If xApp IsNot Nothing Then
                        Dim index As Integer
                        index = LoadNum(xApp.Content)
                        If index > -1 Then
                            sTemp = CStr(index)
                        End If
                    End If
                End If

                pSezione.Content = sTemp
                'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
                pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
                If pSezione IsNot Nothing Then
                    pSezione.Tag = "EPglnrenRifStandard"
                End If
                '
                pSezione = XMLPointerToPath(xmlBase, "datiExtra")
                xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
                pSezione.NewChild("codiceEdificioScolastico", XMLValueFromPath(xApp, "Codice_Edificio_E7"))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Edilizia")
                pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp) = 0, "9", sTemp))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
                pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp) = 0, "14", sTemp))
                ' These regions run only kConsumi and kSuperfici: no totals and no boolean
                ' conversion.
                GoTo kConsumi
            Case 90 ' bolzano
                If XMLPointerToPath(xmlBase, "prestazioneGlobale|riferimenti|classificazioneEsistenti") IsNot Nothing Then
                    xmlBase.FindChild("prestazioneGlobale").FindChild("riferimenti").FindChild("classificazioneEsistenti").RemoveFromTree()
                End If
                'xmlesteso 12.00
                xmlBase.FindChild("info").FindChild("versione").Content = "12.00"

                pSezione = xmlBase.FindChild("datiAttestato")
                ' Bolzano writes the fixed code "06" instead of deriving it from codiceRegione.
                pSezione.NewChildBefore(0, "codiceISTATRegione", "06")
                xmlBase.FindChild("datiAttestato").FindChild("codiceIdentificativo").Content = "0"
                'riduco informazioni miglioramento a 255 caratteri
                pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
                Dim sTemp As String
                sTemp = pSezione.Content
                If Len(sTemp) > 255 Then
                    pSezione.Content = Left(sTemp, 255)
                End If

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.Tag = "gasolioOlioCombustibile" Then
                            xApp.Tag = "gasolio"
                        End If
                        p = p.NextSibling
                    Loop
                End If

                sTemp = "0"

                pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
                If pSezione IsNot Nothing Then
                    xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza_2|Codice")
                    If xApp IsNot Nothing Then
                        Dim index As Integer
                        index = LoadNum(xApp.Content)
                        If index > -1 Then
                            sTemp = CStr(index)
                        End If
                    End If
                End If
                pSezione.Content = sTemp

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.NumChildren > 0 Then
                            pSezione = xApp.FindChild("consumoAnnuo")
                            If pSezione IsNot Nothing Then
                                pSezione.Content = ReplaceComma(Fix(LoadNum(pSezione.Content)))
                            End If
                        End If
                        p = p.NextSibling
                    Loop
                End If

                'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
                pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
                If pSezione IsNot Nothing Then
                    pSezione.Tag = "EPglnrenRifStandard"
                End If
                '
                pSezione = XMLPointerToPath(xmlBase, "datiExtra")
                xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
                pSezione.NewChild("codiceEdificioScolastico", XMLValueFromPath(xApp, "Codice_Edificio_E7"))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Edilizia")
                pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp) = 0, "9", sTemp))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
                pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp) = 0, "14", sTemp))
                GoTo kConsumi
            Case 9, 10, 11, 12, 15, 16 ' toscana, umbria, marche, lazio, campania, puglia
                'xmlesteso 12.00
                xmlBase.FindChild("info").FindChild("versione").Content = "12.00"

                pSezione = xmlBase.FindChild("datiAttestato")
                ' Same two-digit derivation as above, e.g. 9 gives "09" and 16 gives "16".
                pSezione.NewChildBefore(0, "codiceISTATRegione", Right("00" & codiceRegione, 2))
                'riduco informazioni miglioramento a 255 caratteri
                pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
                Dim sTemp As String
                sTemp = pSezione.Content
                If Len(sTemp) > 255 Then
                    pSezione.Content = Left(sTemp, 255)
                End If

                p = xmlBase.FindChild("prestazioneImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.Tag = "gasolioOlioCombustibile" Then
                            xApp.Tag = "gasolio"
                        End If
                        p = p.NextSibling
                    Loop
                End If

                sTemp = "0"

                pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
                If pSezione IsNot Nothing Then
                    xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza_2|Codice")
                    If xApp IsNot Nothing Then
                        Dim index As Integer
                        index = LoadNum(xApp.Content)
                        If index > -1 Then
                            sTemp = CStr(index)
                        End If
                    End If
                End If

                pSezione.Content = sTemp

                'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
                pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
                If pSezione IsNot Nothing Then
                    pSezione.Tag = "EPglnrenRifStandard"
                End If
                '
                pSezione = XMLPointerToPath(xmlBase, "datiExtra")
                xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
                pSezione.NewChild("codiceEdificioScolastico", XMLValueFromPath(xApp, "Codice_Edificio_E7"))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Edilizia")
                pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp) = 0, "9", sTemp))
                sTemp = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
                pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp) = 0, "14", sTemp))
                ' Like the 4, 14, 18 group, these regions go only through kConsumi and then
                ' kSuperfici.
                GoTo kConsumi
        End Select

' updateXS_Boolean turns "1" into "true" and any other content into "false". A second pass would
' turn "true" into "false", so this block must run at most once per document, which the GoTo flow
' ensures.
kBoolean:
        'conversione dei valori booleani nel formato xs:boolean
        updateXS_Boolean(xmlBase.FindChild("sopralluogoObbligatorio"))
        ' Only the ristrutturazioneImportante flag of each interventoRaccomandato is converted.
        p = xmlBase.FindChild("raccomandazioni")
        If p IsNot Nothing Then
            p = p.FirstChild
            Do While p IsNot Nothing
                xApp = p
                If xApp.Tag = "interventoRaccomandato" Then
                    updateXS_Boolean(xApp.FindChild("ristrutturazioneImportante"))
                End If
                p = p.NextSibling
            Loop
        End If
        ' prestazioneGlobale|prestazioneEnergeticaGlobale and datiGenerali must exist, since
        ' FindChild is chained on them without checks.
        updateXS_Boolean(xmlBase.FindChild("prestazioneGlobale").FindChild("prestazioneEnergeticaGlobale").FindChild("edificioEnergiaQuasiZero"))
        updateXS_Boolean(xmlBase.FindChild("datiGenerali").FindChild("altraMotivazione"))

        ' Every child of serviziEnergeticiPresenti and of softwareUtilizzato is treated as a
        ' boolean flag.
        p = xmlBase.FindChild("datiGenerali").FindChild("serviziEnergeticiPresenti")
        If p IsNot Nothing Then
            p = p.FirstChild
            Do While p IsNot Nothing
                xApp = p
                updateXS_Boolean(xApp)
                p = p.NextSibling
            Loop
        End If

        p = xmlBase.FindChild("softwareUtilizzato")
        If p IsNot Nothing Then
            p = p.FirstChild
            Do While p IsNot Nothing
                xApp = p
                updateXS_Boolean(xApp)
                p = p.NextSibling
            Loop
        End If
        ' Skips the description, consumption and totals blocks that follow in the text.
        GoTo kSuperfici

' Reached only from Piemonte and Liguria, and falls straight into kConsumi.
kDatiImpianti:
        'svuoto la descrizione degli impianti
        p = xmlBase.FindChild("datiImpianti")
        If p IsNot Nothing Then
            p = p.FirstChild
            Do While p IsNot Nothing
                xApp = p
                If xApp.NumChildren > 0 Then
                    pSezione = XMLPointerToPath(xApp, "impianto|descrizioneImpianto")
                    If pSezione IsNot Nothing Then
                        ' Only the first impianto of each service has its description blanked.
                        pSezione.Content = Nothing
                    End If
                End If
                p = p.NextSibling
            Loop
        End If

' Where consumoAnnuoUM is "0", the consumption is scaled by 1.0549, rounded to a whole number and
' its unit code set to "4".
kConsumi:
        p = xmlBase.FindChild("prestazioneImpianti")
        'Check preliminare degli impianti che serve ad efficientare lo schema in quanto la regione non aveva capito
        'la scritta delle opzioni.
        If p IsNot Nothing Then
            p = p.FirstChild
            Do While p IsNot Nothing
                xApp = p
                If xApp.NumChildren > 0 Then
                    pSezione = xApp.FindChild("consumoAnnuoUM")
                    If pSezione IsNot Nothing Then
                        If pSezione.Content = "0" Then
                            Dim dVal As Double
                            pSezione = xApp.FindChild("consumoAnnuo")
                            If pSezione IsNot Nothing Then
                                ' Val reads only a period as decimal separator and stops at the
                                ' first other character, so "1000,5" is read as 1000.
                                dVal = Val(pSezione.Content)
                                ' Example: 1000 gives 1054.9, which rounds to 1055. Math.Round
                                ' rounds exact halves to the even neighbour.
                                pSezione.Content = ReplaceComma(Math.Round(dVal * 1.0549, 0))
                                xApp.FindChild("consumoAnnuoUM").Content = "4"
                            End If
                        End If
                    End If
                End If
                p = p.NextSibling
            Loop
        End If

        ' For these regions the global renewable and non-renewable indices are rebuilt as the sums
        ' of every service's prestazione|epren and epnren. Decimal accumulators avoid binary drift
        ' in the totals.
        Select Case codiceRegione
            Case 1, 2, 6, 7, 13, 19, 90
                Dim fAttesaEpren, fAttesaEpnren As Decimal
                fAttesaEpren = 0
                fAttesaEpnren = 0

                p = xmlBase.FindChild("datiImpianti")
                If p IsNot Nothing Then
                    p = p.FirstChild
                    Do While p IsNot Nothing
                        xApp = p
                        If xApp.NumChildren > 0 Then
                            pSezione = XMLPointerToPath(xApp, "prestazione|epren")
                            If pSezione IsNot Nothing Then
                                ' Empty values are skipped, and Val cuts a decimal comma, so
                                ' "80,5" adds 80.
                                If Len(pSezione.Content) > 0 Then fAttesaEpren = fAttesaEpren + Val(pSezione.Content)
                            End If
                            pSezione = XMLPointerToPath(xApp, "prestazione|epnren")
                            If pSezione IsNot Nothing Then
                                If Len(pSezione.Content) > 0 Then fAttesaEpnren = fAttesaEpnren + Val(pSezione.Content)
                            End If
                        End If
                        p = p.NextSibling
                    Loop
                End If

                ' Example: epnren 80.5 for heating and 20 for hot water writes 100.5 into both
                ' epglnren elements; epglren gets the renewable sum.
                pSezione = XMLPointerToPath(xmlBase, "prestazioneGlobale|prestazioneEnergeticaGlobale|classificazione|epglnren")
                If pSezione IsNot Nothing Then
                    pSezione.Content = ReplaceComma(fAttesaEpnren)
                End If

                pSezione = XMLPointerToPath(xmlBase, "prestazioneImpianti|epglnren")
                If pSezione IsNot Nothing Then
                    pSezione.Content = ReplaceComma(fAttesaEpnren)
                End If

                pSezione = XMLPointerToPath(xmlBase, "prestazioneImpianti|epglren")
                If pSezione IsNot Nothing Then
                    pSezione.Content = ReplaceComma(fAttesaEpren)
                End If

                ' Piemonte and Liguria go to kSuperfici; the other codes of the outer list go to
                ' kBoolean, which then jumps to kSuperfici.
                Select Case codiceRegione
                    Case 1
                        GoTo kSuperfici
                    Case 2
                        GoTo kBoolean
                    Case 3, 4, 5
                        Exit Sub
                    Case 6
                        GoTo kBoolean
                    Case 7
                        GoTo kSuperfici
                    Case 13, 19, 90
                        GoTo kBoolean
                    Case Else
                        Exit Sub
                End Select
        End Select

' Empty cooled area and volume become "0". Both elements must exist under
' datiGenerali|datiIdentificativi.
kSuperfici:
        'cambio metri quadri e metri cubi rispettivamente da null a 0
        pSezione = xmlBase.FindChild("datiGenerali").FindChild("datiIdentificativi").FindChild("superficieUtileRaffrescata")
        If Len(pSezione.Content) = 0 Then
            pSezione.Content = "0"
        End If
        pSezione = xmlBase.FindChild("datiGenerali").FindChild("datiIdentificativi").FindChild("volumeLordoRaffrescato")
        If Len(pSezione.Content) = 0 Then
            pSezione.Content = "0"
        End If
    End Sub
    ''' <summary>
    ''' Appends one FontiEnergeticheUtilizzate entry for an electric share of a system, with the
    ''' given type ID and energy. When the type is found in the TipoFonteEnergetica table, the five
    ''' conversion factors are copied and zero emissions and certificate ID follow. Otherwise the
    ''' entry has only its first four fields.
    ''' </summary>
    Private Sub saceAddEnergiaElettrica(pEnergiaElettrica As Double, idTipoFonteEnergetica As String, idSistemaEdificioImpianto As Integer, xTableSACE As Xml, pxmlOut As Xml)
        Dim xApp, pForPrim As Xml
        Dim sTag As String
        ' NewChild appends, so the child order written here is the element order in the output and
        ' must follow the schema.
        xApp = pxmlOut.NewChild(TAG_ER_FontiEnergeticheUtilizzate, Nothing)
        xApp.NewChild(TAG_ER_IDFontiEnergeticheUtilizzate, "-1")
        xApp.NewChild(TAG_ER_IDSistemaEdificioImpianto, idSistemaEdificioImpianto)
        xApp.NewChild(TAG_ER_IDTipoFonteEnergetica, idTipoFonteEnergetica)
        xApp.NewChild(TAG_ER_EnergiaTermicaUtile, ReplaceComma(pEnergiaElettrica))


        ' The lookup uses the active row whose IDTipoFonteEnergetica matches the type passed, such
        ' as "36" or "44".
        pForPrim = saceTableLookupGetRecord(xTableSACE, TAG_ER_TipoFonteEnergetica, TAG_ER_IDTipoFonteEnergetica, idTipoFonteEnergetica)
        If pForPrim IsNot Nothing Then
            sTag = TAG_ER_FattoreConversioneEnergiaPrimariaRen
            xApp.NewChild(sTag, pForPrim.FindChild(sTag).Content)
            sTag = TAG_ER_FattoreConversioneEnergiaPrimariaRnen
            xApp.NewChild(sTag, pForPrim.FindChild(sTag).Content)
            sTag = TAG_ER_FattoreConversioneEnergiaPrimariaTotale
            xApp.NewChild(sTag, pForPrim.FindChild(sTag).Content)
            sTag = TAG_ER_FattoreConversioneVettore
            xApp.NewChild(sTag, pForPrim.FindChild(sTag).Content)
            sTag = TAG_ER_FattoreConversioneCO2
            xApp.NewChild(sTag, pForPrim.FindChild(sTag).Content)

            xApp.NewChild(TAG_ER_EmissioniCO2, "0")
            xApp.NewChild(TAG_ER_IDCertificato, "0")
        End If
    End Sub

    ''' <summary>
    ''' Appends the solar-thermal share as type 1 labelled "E-RES", with fixed factors: renewable
    ''' 1.00, non-renewable 0.00, total 1.00, carrier 0.00, CO2 0.00. No lookup table is consulted.
    ''' </summary>
    Private Sub saceAddAltroERES(pERES As Double, idSistemaEdificioImpianto As Integer, pxmlOut As Xml)
        Dim xApp As Xml
        Dim sTag As String
        xApp = pxmlOut.NewChild(TAG_ER_FontiEnergeticheUtilizzate, Nothing)
        xApp.NewChild(TAG_ER_IDFontiEnergeticheUtilizzate, "-1")
        xApp.NewChild(TAG_ER_IDSistemaEdificioImpianto, idSistemaEdificioImpianto)
        xApp.NewChild(TAG_ER_IDTipoFonteEnergetica, "1")
        xApp.NewChild(TAG_ER_AltroFonteEnergeticaUtilizzata, "E-RES")
        xApp.NewChild(TAG_ER_EnergiaTermicaUtile, ReplaceComma(pERES))

        sTag = TAG_ER_FattoreConversioneEnergiaPrimariaRen
        xApp.NewChild(sTag, "1.00")
        sTag = TAG_ER_FattoreConversioneEnergiaPrimariaRnen
        xApp.NewChild(sTag, "0.00")
        sTag = TAG_ER_FattoreConversioneEnergiaPrimariaTotale
        xApp.NewChild(sTag, "1.00")
        sTag = TAG_ER_FattoreConversioneVettore
        xApp.NewChild(sTag, "0.00")
        sTag = TAG_ER_FattoreConversioneCO2
        xApp.NewChild(sTag, "0.00")

        '
        xApp.NewChild(TAG_ER_EmissioniCO2, "0")
        xApp.NewChild(TAG_ER_IDCertificato, "0")
    End Sub


    ''' <summary>
    ''' Handles one generator of a service. It returns its useful heat in pEnergiaTermicaUtile and
    ''' adds base-type grid electricity to the caller's running total pEnergiaElettricaDaRete (the
    ''' caller's extERes). For other types it appends, or merges for the combined service, a Fonte
    ''' under pxmlOut with the source energy and the conversion factors.
    ''' </summary>
    Private Sub saceAddFonteEnergeticaUtilizzata(sTipoServizio As String, pGeneratore As Xml, idSistemaEdificioImpianto As Integer, xTableSACE As Xml, pxmlOut As Xml,
             ByRef pEnergiaTermicaUtile As Double, ByRef pEnergiaElettricaDaRete As Double, dQuotaMillesimale As Double)
        Dim sTagCombPrim As String
        Dim pForPrim As Xml
        Dim t As Double
        Dim d2 As Integer

        Dim xApp As Xml
        Dim pFonte As Xml
        'aggiungo la quota millesimale solo se non è uguale a 0
        Dim dQuotaMillesimale2 As Double
        Dim EnergiaTermicaUtile As Double
        Dim EnergiaFonte As Double
        Dim EnergiaElettricaRete As Double
        ' The multiplier from saceElementoDaElaborare (1, or a zone share such as 0.25) is divided
        ' by 1000 here. Every energy below is therefore attribute sum × multiplier / 1000;
        ' example: a sum of 5,000,000 with multiplier 1 gives 5000.
        dQuotaMillesimale2 = dQuotaMillesimale / 1000
        If dQuotaMillesimale2 = 0 Then dQuotaMillesimale2 = 1 * dQuotaMillesimale2

        ' Reset first so that early exits report no useful heat.
        pEnergiaTermicaUtile = 0

        Select Case sTipoServizio
            Case "1" ' riscaldamento
                ' Heating type = fuel code + 2, with 13 moved to 14. Examples: fuel 0 gives 2,
                ' fuel 9 gives 11 (solar thermal), fuel 11 gives 14.
                d2 = CInt(LoadNum(XMLValueFromPath(pGeneratore, "Combustibile_id192")))
                d2 = d2 + 2
                If d2 = 13 Then d2 = 14

                ' sTagCombPrim is a String holding the numeric type; the Case labels below compare
                ' it as a number.
                sTagCombPrim = d2

                Select Case sTagCombPrim
                    Case 2
                        'energia utile è Q1Out
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Q1gnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnin")) * dQuotaMillesimale2
                        ' For the base type 2 the grid electricity goes into the caller's running
                        ' total rather than into a Fonte of its own. The caller later reports that
                        ' total as type "2", "36" or "23" through saceAddEnergiaElettrica.
                        pEnergiaElettricaDaRete = pEnergiaElettricaDaRete + EnergiaElettricaRete
                    ' Solar thermal: the source energy is the solar output itself.
                    Case 11
                        ' solare termico
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(XMLPointerToPath(pGeneratore, "Calcolo|QsolOutH")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qdel")) * dQuotaMillesimale2
                        EnergiaFonte = EnergiaTermicaUtile
                    ' For other heating fuels the source energy is the generator input Qgnin.
                    Case Else
                        'energia utile è Q1Out
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Q1gnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnin")) * dQuotaMillesimale2
                        EnergiaFonte = EnergiaElettricaRete
                        ' A generator with no input contributes neither a Fonte nor useful heat.
                        If EnergiaFonte = 0 Then
                            'se non ci sono consumi devo verificare se ci sono inserimenti più avanti da aggiungere
                            pEnergiaTermicaUtile = 0
                            Exit Sub
                        End If
                End Select
            Case "2" 'raffrescamento
                ' generale
                sTagCombPrim = 15
                Dim combPri As Double
                ' Cooling type is 15 by default, 16 when the fuel code is 1 and 17 when it is 2;
                ' only 15 feeds the running electric total.
                combPri = LoadNum(XMLValueFromPath(pGeneratore, "Combustibile_id192"))
                If combPri = 1 Then
                    'rete distrubuita gas
                    sTagCombPrim = 16
                ElseIf combPri = 2 Then
                    ' rete distribuita acqua
                    sTagCombPrim = 17
                End If

                Select Case sTagCombPrim
                    ' Like type 2 for heating, type 15 adds its delivered electricity to the
                    ' caller's running total and writes no Fonte here.
                    Case 15
                        ' climatizzazione estiva
                        'energia utile è Qgnout
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qdel")) * dQuotaMillesimale2
                        pEnergiaElettricaDaRete = pEnergiaElettricaDaRete + EnergiaElettricaRete
                    ' Types 16 and 17 use the delivered energy Qdel as source energy; when it is
                    ' zero the rule after the Select decides.
                    Case Else
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qdel")) * dQuotaMillesimale2
                        EnergiaFonte = EnergiaElettricaRete
                End Select
            Case "3" 'produzione acqua calda

                ' Hot-water type = fuel code + 23, with 34 moved to 35: fuel 0 gives 23, fuel 9
                ' gives 32 (solar), fuel 11 gives 35.
                d2 = CInt(LoadNum(XMLValueFromPath(pGeneratore, "Combustibile_id192")))
                d2 = d2 + 23
                If d2 = 34 Then d2 = 35

                sTagCombPrim = d2

                Select Case sTagCombPrim
                    Case 23
                        'energia utile è Q1Out
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Q1gnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnin")) * dQuotaMillesimale2
                        pEnergiaElettricaDaRete = pEnergiaElettricaDaRete + EnergiaElettricaRete
                    ' Solar thermal for hot water reads the QsolOutW series instead of QsolOutH.
                    Case 32
                        ' solare termico
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(XMLPointerToPath(pGeneratore, "Calcolo|QsolOutW")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qdel")) * dQuotaMillesimale2
                        EnergiaFonte = EnergiaTermicaUtile
                    Case Else
                        'energia utile è Q1Out
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Q1gnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnin")) * dQuotaMillesimale2
                        EnergiaFonte = EnergiaElettricaRete
                        If EnergiaFonte = 0 Then
                            'se non ci sono consumi devo verificare se ci sono inserimenti più avanti da aggiungere
                            pEnergiaTermicaUtile = 0
                            Exit Sub
                        End If
                End Select
            Case "4" 'servizio combinato
                ' Combined-service type = fuel code + 36, with 47 moved to 48: fuel 0 gives 36,
                ' fuel 9 gives 45, fuel 11 gives 48.
                d2 = CInt(LoadNum(XMLValueFromPath(pGeneratore, "Combustibile_id192")))
                d2 = d2 + 36
                If d2 = 47 Then d2 = 48

                sTagCombPrim = d2

                Select Case sTagCombPrim
                    Case 36
                        'energia utile è Q1Out
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Q1gnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnin")) * dQuotaMillesimale2
                        pEnergiaElettricaDaRete = pEnergiaElettricaDaRete + EnergiaElettricaRete
                    ' Combined solar thermal sums both the heating and the hot-water solar output
                    ' before scaling.
                    Case 45
                        ' solare termico per riscaldamento e acqua calda
                        t = 0
                        t = t + XMLSumArrayOfAttributes(XMLPointerToPath(pGeneratore, "Calcolo|QsolOutH"))
                        t = t + XMLSumArrayOfAttributes(XMLPointerToPath(pGeneratore, "Calcolo|QsolOutW"))

                        EnergiaTermicaUtile = t * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qdel")) * dQuotaMillesimale2
                        EnergiaFonte = EnergiaTermicaUtile
                    Case Else
                        'energia utile è Q1Out
                        EnergiaTermicaUtile = XMLSumArrayOfAttributes(pGeneratore.FindChild("Q1gnout")) * dQuotaMillesimale2
                        pEnergiaTermicaUtile = EnergiaTermicaUtile
                        'added 26-06-2017
                        EnergiaElettricaRete = XMLSumArrayOfAttributes(pGeneratore.FindChild("Qgnin")) * dQuotaMillesimale2
                        EnergiaFonte = EnergiaElettricaRete
                        If EnergiaFonte = 0 Then
                            'se non ci sono consumi devo verificare se ci sono inserimenti più avanti da aggiungere
                            pEnergiaTermicaUtile = 0
                            Exit Sub
                        End If
                End Select
        End Select

        ' gestione elettrico di tutto impianto (avviamento e circolazione)
        If (sTagCombPrim <> 11) AndAlso (sTagCombPrim <> 32) AndAlso (sTagCombPrim <> 45) AndAlso EnergiaFonte = 0 Then
            ' Reached when a non-solar type has no source energy: no Fonte is written. Useful heat
            ' is zeroed only when the running grid total is also zero; otherwise the computed
            ' value is returned and added to the caller's sum.
            If pEnergiaElettricaDaRete = 0 Then
                pEnergiaTermicaUtile = 0
                Exit Sub
            End If
        Else
            ' Only the combined service merges entries. The caller shares one pImmissione across
            ' heating and hot water, so the same type can occur twice; other services append a new
            ' entry each time.
            If sTipoServizio = "4" Then
                ' se la fonte energetica è già presente ne aggiorno il quantitativo
                pFonte = pxmlOut
                ' Searches the whole pxmlOut tree for an IDTipoFonteEnergetica whose content
                ' equals the type number.
                xApp = pxmlOut.SearchForContent(pFonte, TAG_ER_IDTipoFonteEnergetica, sTagCombPrim)
                If xApp IsNot Nothing Then
                    pFonte = xApp.GetParent.FindChild(TAG_ER_EnergiaTermicaUtile)
                    If pFonte Is Nothing Then Exit Sub
                    ' Example: a first type-40 generator wrote 300 and a second brings 200; the
                    ' existing entry becomes 500 and no new entry is added.
                    t = LoadNum(pFonte.Content) + EnergiaFonte
                    pFonte.Content = ReplaceComma(t)
                    Exit Sub
                End If
            End If

            ' New entry: IDFontiEnergeticheUtilizzate is "-1", and the energy is the source energy
            ' chosen above.
            xApp = pxmlOut.NewChild(TAG_ER_FontiEnergeticheUtilizzate, Nothing)
            xApp.NewChild(TAG_ER_IDFontiEnergeticheUtilizzate, "-1")
            xApp.NewChild(TAG_ER_IDSistemaEdificioImpianto, idSistemaEdificioImpianto)
            xApp.NewChild(TAG_ER_IDTipoFonteEnergetica, sTagCombPrim)
            xApp.NewChild(TAG_ER_EnergiaTermicaUtile, ReplaceComma(EnergiaFonte))

            ' From here sTagCombPrim holds factor tag names, so the type ID is no longer available
            ' in it.
            pForPrim = saceTableLookupGetRecord(xTableSACE, TAG_ER_TipoFonteEnergetica, TAG_ER_IDTipoFonteEnergetica, sTagCombPrim)
            If pForPrim IsNot Nothing Then
                sTagCombPrim = TAG_ER_FattoreConversioneEnergiaPrimariaRen
                xApp.NewChild(sTagCombPrim, pForPrim.FindChild(sTagCombPrim).Content)
                sTagCombPrim = TAG_ER_FattoreConversioneEnergiaPrimariaRnen
                xApp.NewChild(sTagCombPrim, pForPrim.FindChild(sTagCombPrim).Content)
                sTagCombPrim = TAG_ER_FattoreConversioneEnergiaPrimariaTotale
                xApp.NewChild(sTagCombPrim, pForPrim.FindChild(sTagCombPrim).Content)
                sTagCombPrim = TAG_ER_FattoreConversioneVettore
                xApp.NewChild(sTagCombPrim, pForPrim.FindChild(sTagCombPrim).Content)
                sTagCombPrim = TAG_ER_FattoreConversioneCO2
                xApp.NewChild(sTagCombPrim, pForPrim.FindChild(sTagCombPrim).Content)

                xApp.NewChild(TAG_ER_EmissioniCO2, "0")
                xApp.NewChild(TAG_ER_IDCertificato, "0")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the Cert2016 document in xmlER from ape2015, Dati_Aggiuntivi and the calculation
    ''' results. First come one Certificato with general, cadastral, technician, intervention and
    ''' owner data, then one SistemaEdificioImpianto per present service, each with Fonti computed
    ''' by the sace helpers. sguid picks the building or a zone. It returns early, with xmlER
    ''' unchanged, when the lookup file is empty or ape2015 is missing.
    ''' </summary>
    Private Sub saceEsportaXML(xmlBase As Xml, xmlRisultati As Xml, sguid As String, xmlER As Xml)
        Dim pCat As Xml
        Dim pNode As New Xml
        Dim vstrutturaConversioneER As New Xml
        Dim pSottosistema As Xml
        Dim pElem As New Xml
        Dim pItem As Xml
        Dim pImmissione As New Xml
        Dim pInterventi As New Xml
        Dim pAppoggio, xApp, pEdificio, pInvernale, pImpianto, pDatiImpianto, pForPrim As Xml
        Dim x, t As String
        Dim i, k, j As Integer
        Dim catSub(4, 2) As Long
        Dim dSubDa, dSubA As Long
        Dim dEnergia As Double
        Dim extERes, extE1Res, extEfaux As Double
        Dim energiaTermicaUtile As Double
        Dim bCombinato As Boolean
        Dim bImpiantoEdificio As Boolean = False
        Dim dQuotaMillesimale As Double
        Dim bZonaDedicato As Boolean
        Dim moltiplicatore As Double

        'verifico se richiedo edificio imposto come combinato, in questo caso si devono gestire prima i sistemi combinati
        'e successivamente i sistemi separati.
        pEdificio = xmlRisultati.FindChild("Edifici").FirstChild
        ' Only the first Edificio is used. A building export is detected when the heating
        ' Impianto's guid equals sguid; otherwise sguid is treated as a zone guid throughout.
        pInvernale = XMLPointerToPath(pEdificio, "Fabbisogno_Termico|Riscaldamento|Impianto")
        If pInvernale IsNot Nothing Then
            bImpiantoEdificio = (pInvernale.GetAttrValue("guid") = sguid)
        End If
        ' A stored "True" in any letter case selects combined heating and hot water.
        bCombinato = (XMLValueFromPath(xmlBase, "Dati_Aggiuntivi|Combinato") = "True")

        ' Lookup tables (TipoFonteEnergetica, CodiciCatastali, UnitaImmobiliare, ClasseEnergetica)
        ' come from xml\SaCeLookups.xml in the program folder; without any content nothing is
        ' produced.
        vstrutturaConversioneER.LoadXmlFile(My.Application.Info.DirectoryPath & "\xml\SaCeLookups.xml")

        If vstrutturaConversioneER.NumChildren = 0 Then Exit Sub
        'inizio

        pAppoggio = xmlBase.FindChild("ape2015")
        If pAppoggio Is Nothing Then Exit Sub
        xApp = xmlBase.FindChild("Dati_Aggiuntivi")
        ' xmlER is cleared only after both checks have passed, so the caller can test NumChildren
        ' to see whether export happened.
        xmlER.Clear()
        xmlER.Tag = "Cert2016"
        xmlER.Encoding = "UTF-8"
        xmlER.AddAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
        xmlER.AddAttribute("xmlns:xsd", "http://www.w3.org/2001/XMLSchema")
        xmlER.AddAttribute("xmlns", "http://simatica.it/SaCe")

        pCat = xmlER.NewChild(TAG_ER_Certificato, Nothing)

        pCat.NewChild(TAG_ER_IDCertificato, "0")
        k = 0
        ' The reason code maps 0→1, 1→4, 2→3, 3→5, 4→2, 5→6 to IDTipoRilascio; any value outside
        ' 0–5 leaves the element out.
        Select Case XMLValueFromPath(pAppoggio, "datiGenerali|motivazione")
            Case 0
                k = 1
            Case 1 ' nuova costruzione
                k = 4
            Case 2
                k = 3
            Case 3
                k = 5
            Case 4
                k = 2
            Case 5
                k = 6
        End Select
        If (k > 0) And (k < 7) Then
            pCat.NewChild("IDTipoRilascio", k)
        End If

        x = Nothing
        ' The municipality name is upper-cased and matched against the Comune column; without a
        ' match IDCodiceCatastale is omitted.
        t = UCase(XMLValueFromPath(pAppoggio, "datiExtra|comune"))
        If saceTableLookup(vstrutturaConversioneER, "CodiciCatastali", "Comune", t, "ID", x) Then
            pCat.NewChild("IDCodiceCatastale", x)
        End If

        If bCombinato Then pCat.NewChild("IDTipologiaProduzioneACS", "5")

        pCat.NewChild("Indirizzo", XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|indirizzo"))

        x = Nothing
        t = XMLValueFromPath(xApp, "Destinazione_Uso")
        If Len(t) > 0 Then
            ' The use code before the first "-" is normalised for the UnitaImmobiliare table.
            ' Example: "E.1 (1) - abitazioni" becomes "E.1 (1)", then "E-1 (1)", then "E-1 (1" and
            ' finally "E-1.1". Text without "-" is looked up unchanged.
            k = InStr(t, "-")
            If k > 0 Then
                t = Trim(Left(t, k - 1))
                t = Replace(t, "bis", Nothing)
                'sconto l'elemento
                t = Replace(t, "E1", "E.1")

                t = Replace(t, ".", "-")
                t = Replace(t, ")", Nothing)
                t = Replace(t, " (", ".")

            End If
        End If
        If saceTableLookup(vstrutturaConversioneER, "UnitaImmobiliare", "CodiceUnitaImmobiliare", t, "ID", x) Then
            pCat.NewChild("IDUnitaImmobiliare", x)
        End If

        x = Nothing
        t = XMLValueFromPath(pAppoggio, "prestazioneGlobale|prestazioneEnergeticaGlobale|classificazione|classeEnergetica")
        If saceTableLookup(vstrutturaConversioneER, "ClasseEnergetica", "Descrizione", t, "ID", x) Then
            pCat.NewChild("IDClasseEnergetica", x)
        End If

        ' Dates get a fixed midnight time and +01:00 offset appended to the stored text.
        pCat.NewChild("DataRilascio", XMLValueFromPath(pAppoggio, "dataEmissione") & "T00:00:00+01:00")

        ' CDate parses the literal with the machine's current culture; the parts are reassembled
        ' as year-month-day with two-digit month and day.
        pCat.NewChild("DataValidazioneSoftware", Year(CDate("15/03/2017")) & "-" &
                       Format(Month(CDate("15/03/2017")), "00") & "-" &
                       Format(Microsoft.VisualBasic.DateAndTime.Day(CDate("15/03/2017")), "00") &
                       "T00:00:00+01:00")

        pCat.NewChild("ValidazioneSoftware", "n.75")
        pCat.NewChild("Eptot", XMLValueFromPath(pAppoggio, "prestazioneGlobale|prestazioneEnergeticaGlobale|classificazione|epglnren"))
        pCat.NewChild("Eptotlim", XMLValueFromPath(pAppoggio, "datiExtra|EPglnrenRifStandard"))

        pCat.NewChild("FabbisognoEnergiaInvernale", XMLValueFromPath(pAppoggio, "datiFabbricato|ephnd"))

        x = Nothing
        ' The hot-water need comes from the building node, or from the zone matching sguid under
        ' EP; when empty the element is omitted.
        If bImpiantoEdificio Then
            x = XMLValueFromPath(pEdificio, "EP|Edificio|Acqua_Calda_Sanitaria|QpW")
        Else
            pInvernale = XMLPointerToPath(pEdificio, "EP")
            pNode = pInvernale.SearchForAttribute(pInvernale, "Zona", "guid", sguid)
            If pNode IsNot Nothing Then
                x = XMLValueFromPath(pNode, "Acqua_Calda_Sanitaria|QpW")
            End If
        End If


        If Len(x) > 0 Then pCat.NewChild("FabbisognoEnergiaAcs", x)
        pCat.NewChild("VolumeRiscaldato", XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|volumeLordoRiscaldato"))
        pCat.NewChild("SuperficieUtile", XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata"))
        pCat.NewChild("SuperficieDisperdente", XMLValueFromPath(pAppoggio, "datiFabbricato|superficieDisperdente"))
        pCat.NewChild("RapportoSv", XMLValueFromPath(pAppoggio, "datiFabbricato|rapportoSV"))

        ' Weighted transmittances are read from the Edificio or Zona node of Trasmittanza_Media
        ' with guid sguid; if that node is not found, the four elements are omitted.
        x = IIf(bImpiantoEdificio, "Edificio", "Zona")
        pInvernale = pEdificio.FindChild("Trasmittanza_Media")
        If pInvernale IsNot Nothing Then
            pInvernale = pInvernale.SearchForAttribute(pInvernale, x, "guid", sguid)
        End If
        If pInvernale IsNot Nothing Then
            pCat.NewChild("TrasmittanzaInvolucro", XMLValueFromPath(pInvernale, "Pareti_Opache|Valore_Pesato"))
            pCat.NewChild("TrasmittanzaCopertura", XMLValueFromPath(pInvernale, "Copertura|Valore_Pesato"))
            pCat.NewChild("TrasmittanzaBasamento", XMLValueFromPath(pInvernale, "Basamento|Valore_Pesato"))
            pCat.NewChild("TrasmittanzaInfissi", XMLValueFromPath(pInvernale, "Infissi|Valore_Pesato"))
        End If


        ' The service flag from ape2015 is replaced by "0" when the results mark that service as
        ' simulated (Impianto_Simulato "True").
        x = XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneInvernale")
        If bImpiantoEdificio Then
            If XMLValueFromPath(pEdificio, "EP|Edificio|Servizi_Energetici|Riscaldamento|Impianto_Simulato") = "True" Then
                x = "0"
            End If
        Else
            pInvernale = XMLPointerToPath(pEdificio, "EP")
            pNode = pInvernale.SearchForAttribute(pInvernale, "Zona", "guid", sguid)
            If pNode IsNot Nothing AndAlso XMLValueFromPath(pNode, "Servizi_Energetici|Riscaldamento|Impianto_Simulato") = "True" Then
                x = "0"
            End If
        End If
        pCat.NewChild("fImpiantoTermicoClimatizzazioneInvernale", x)

        pCat.NewChild("fImpiantoTermicoClimatizzazioneEstiva", XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneEstiva"))

        x = XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|produzioneAcquaCaldaSanitaria")
        If bImpiantoEdificio Then
            If XMLValueFromPath(pEdificio, "EP|Edificio|Servizi_Energetici|Acqua_Calda_Sanitaria|Impianto_Simulato") = "True" Then
                x = "0"
            End If
        Else
            pInvernale = XMLPointerToPath(pEdificio, "EP")
            pNode = pInvernale.SearchForAttribute(pInvernale, "Zona", "guid", sguid)
            If pNode IsNot Nothing AndAlso XMLValueFromPath(pNode, "Servizi_Energetici|Acqua_Calda_Sanitaria|Impianto_Simulato") = "True" Then
                x = "0"
            End If
        End If
        pCat.NewChild("fImpiantoTermicoProduzioneAcs", x)

        pCat.NewChild("fImpiantoIlluminazioneArtificiale", XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|illuminazione"))

        pCat.NewChild("AnnoCostruzione", XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|annoCostruzione"))

        ' Certificate type: reason 0→2, 1→1, 2→3; other reasons omit IDRifTipoAttestato.
        k = 0
        Select Case XMLValueFromPath(pAppoggio, "datiGenerali|motivazione")
            Case 0 ' edificio/impianto esistente
                k = 2
            Case 1 ' progetto nuova costruzione
                k = 1
            Case 2 ' edificio/impianto ristrutturato
                k = 3
        End Select
        If (k > 0) And (k < 4) Then
            pCat.NewChild("IDRifTipoAttestato", k)
        End If

        pCat.NewChild("IDSoftwareDiCalcolo", "58")

        x = IIf(bImpiantoEdificio, "Edificio", "Zona")
        pInvernale = pEdificio.FindChild("Trasmittanza_Media")
        If pInvernale IsNot Nothing Then
            pInvernale = pInvernale.SearchForAttribute(pInvernale, x, "guid", sguid)
        End If
        If pInvernale IsNot Nothing Then
            pCat.NewChild("TrasmittanzaUInvolucro", XMLValueFromPath(pInvernale, "Pareti_Opache|Valore"))
            pCat.NewChild("TrasmittanzaUCopertura", XMLValueFromPath(pInvernale, "Copertura|Valore"))
            pCat.NewChild("TrasmittanzaUBasamento", XMLValueFromPath(pInvernale, "Basamento|Valore"))
            pCat.NewChild("TrasmittanzaUInfissi", XMLValueFromPath(pInvernale, "Infissi|Valore"))
        End If


        pCat.NewChild("Annotazioni", Nothing)
        ' destinazione d'uso (1-->2, 0-->1)
        pCat.NewChild("IDDestinazioneUso", IIf(XMLValueFromPath(pAppoggio, "datiGenerali|destinazioneUso") = "1", "2", "1"))

        pCat.NewChild("NumeroUnitaImmobiliari", XMLValueFromPath(pAppoggio, "datiGenerali|numeroUnitaImmobiliari"))
        pCat.NewChild("Cap", XMLValueFromPath(pAppoggio, "datiExtra|CAP"))
        pCat.NewChild("FotoEdificio", XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|fotoEdificio|immagine"))

        ' Empty cooled area, volume and coordinates are written as "0" so the numeric elements are
        ' never blank.
        x = XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRaffrescata")
        If Len(x) = 0 Then x = "0"
        pCat.NewChild("SuperficieUtileRaffrescata", x)

        x = XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|volumeLordoRaffrescato")
        If Len(x) = 0 Then x = "0"
        pCat.NewChild("VolumeLordoRaffrescato", x)

        pCat.NewChild("fVentilazioneMeccanica", XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|ventilazioneMeccanica"))
        pCat.NewChild("fTrasportoPersoneCose", XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|trasportoPersoneCose"))

        x = XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|LatitudineGIS")
        If Len(x) = 0 Then x = "0"
        pCat.NewChild("CoordinateEdificio_Lat", x)

        x = XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|LongitudineGIS")
        If Len(x) = 0 Then x = "0"
        pCat.NewChild("CoordinateEdificio_Long", x)

        pCat.NewChild("EPHndlimite", XMLValueFromPath(pAppoggio, "datiExtra|ephndLim"))
        pCat.NewChild("YIE", XMLValueFromPath(pAppoggio, "datiFabbricato|yie"))

        'ASolest in modo errato come As/Su
        'bisogna moltiplicare per la superficie utile.
        Dim ds, su, AS1 As Double
        ' ASolest = ratio × heated useful area. Example: 0.03 × 120 gives 3.6.
        su = LoadNum(XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata"))
        ds = LoadNum(XMLValueFromPath(pAppoggio, "datiFabbricato|rapportoAsolAsupUtile"))
        AS1 = ds * su
        pCat.NewChild("ASolest", ReplaceComma(AS1))
        '

        pCat.NewChild("fEnergiaEdificioZero", XMLValueFromPath(pAppoggio, "prestazioneGlobale|prestazioneEnergeticaGlobale|edificioEnergiaQuasiZero"))
        'energia elettrica esportata
        su = LoadNum(XMLValueFromPath(xApp, "energiaElettricaEsportata")) / 1000
        ' Exported electricity is divided by 1000. Zero writes "0.00" with carrier "6"; any other
        ' value writes the amount with carrier "3".
        If su = 0 Then
            'nessuna esportazione
            pCat.NewChild("EnergiaEsportata", "0.00")
            pCat.NewChild("IDVettoreEnergeticoGenerale", "6")
        Else
            pCat.NewChild("EnergiaEsportata", ReplaceComma(su))
            pCat.NewChild("IDVettoreEnergeticoGenerale", "3") '
        End If

        pCat.NewChild("fRequisitiSoftwareDiCalcolo", "1")
        pCat.NewChild("fSoftwareDiCalcoloSemplificato", "0")
        'da inserire il tag da far compilare con valore 0
        pCat.NewChild("IDClasseEnergeticaY", "0")
        'da inserire il tag da far compilare con valore 0
        pCat.NewChild("IDClasseEnergeticaZ", "0")
        pCat.NewChild("MiglioramentoPrestazioneEnergetica", " ")

        pCat.NewChild("fSopralluogo", XMLValueFromPath(pAppoggio, "sopralluogoObbligatorio"))
        ' An empty inspection date still gets the time suffix, producing a value that starts with
        ' "T".
        pCat.NewChild("DataSopralluogo", XMLValueFromPath(pAppoggio, "datiExtra|dataSopralluogo") & "T00:00:00+01:00")
        pCat.NewChild("fEdificioPrivoImpianto", "0")

        pCat.NewChild("IDClassePrestazionaleInvernale", "0")

        pCat.NewChild("IDClassePrestazionaleEstiva", "0")

        pCat.NewChild("fEdificioPrivoImpiantoAcs", "0")

        pCat.NewChild(TAG_ER_SuperficieUtileCalpestabile, XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata"))

        pCat.NewChild("SuperficieUtileClimatizzata", XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata"))

        pCat.NewChild("RapportoAS", XMLValueFromPath(pAppoggio, "datiFabbricato|rapportoAsolAsupUtile"))

        pCat.NewChild("Eptotrinn", XMLValueFromPath(pAppoggio, "prestazioneImpianti|epglren"))
        pCat.NewChild("IndiceEmissioneCO2", XMLValueFromPath(pAppoggio, "prestazioneImpianti|emissioniCO2"))
        pCat.NewChild("EptotNc", XMLValueFromPath(pAppoggio, "prestazioneGlobale|riferimenti|classificazioneNuovi|epglnren"))

        ' catSub has rows 0 to 4, so at most five subalterni ranges can be read; a sixth would
        ' overflow the array.
        pNode = XMLPointerToPath(pAppoggio, "datiGenerali|datiIdentificativi|catasto")
        If pNode IsNot Nothing Then

            For i = 0 To 3
                For j = 0 To 1
                    catSub(i, j) = 0
                Next
            Next

            pElem = pNode.FindChild("datiCatastali")
            k = 0
            If pElem IsNot Nothing Then
                pElem = pElem.FirstChild
                Do While pElem IsNot Nothing
                    pItem = pElem
                    If pItem.Tag = "subalterni" Then
                        catSub(k, 0) = LoadNum(XMLValueFromPath(pItem, "subDA"))
                        catSub(k, 1) = LoadNum(XMLValueFromPath(pItem, "subA"))
                        k = k + 1
                    End If
                    pElem = pElem.NextSibling
                Loop
            End If

            ' Each range with a positive start becomes one DatoCatastale per sub number; an end
            ' below the start is raised to it. Example: 3 to 5 gives three entries, 3, 4 and 5.
            For i = 0 To k - 1
                If catSub(i, 0) > 0 Then
                    dSubDa = catSub(i, 0)
                    dSubA = catSub(i, 1)
                    If dSubA < dSubDa Then dSubA = dSubDa
                    For j = dSubDa To dSubA
                        pImpianto = pCat.NewChild("DatoCatastale", Nothing)
                        pImpianto.NewChild("IDDatiCatastali", "0")
                        ' Foglio and particella always come from the first datiCatastali,
                        ' whichever range is being expanded.
                        pImpianto.NewChild("Foglio", XMLValueFromPath(pNode, "datiCatastali|foglio"))
                        pImpianto.NewChild("Mappatura", XMLValueFromPath(pNode, "datiCatastali|particella"))
                        pImpianto.NewChild("SubMappatura", j)
                    Next
                End If
            Next

        End If

        pImpianto = pCat.NewChild("TecnicoQualificato", Nothing)
        pImpianto.NewChild("IDTecnicoQualificato", "0")

        ' interventoRaccomandato children become InterventoMigliorativo entries. Any other child
        ' of raccomandazioni is treated as the overall target and collected in pInterventi.
        pElem = XMLPointerToPath(pAppoggio, "raccomandazioni")
        If pElem IsNot Nothing Then
            pElem = pElem.FirstChild
            Do While pElem IsNot Nothing
                pItem = pElem
                If pItem.Tag = "interventoRaccomandato" Then
                    'Nel caso di efficientamento sarà una raccomandazione
                    pImpianto = pCat.NewChild("InterventoMigliorativo", Nothing)
                    pImpianto.NewChild("IDInterventoMigliorativo", "0")
                    ' Adding 12 turns the text code into a number: codice "3" gives 15.
                    pImpianto.NewChild("IDTipoInterventoMigliorativo", XMLValueFromPath(pItem, "codice") + 12)
                    pImpianto.NewChild("AnniStimaRitorno", XMLValueFromPath(pItem, "tempoRitornoInvestimento"))
                    pImpianto.NewChild("fRistrutturazioneImportante", XMLValueFromPath(pItem, "ristrutturazioneImportante"))
                    pImpianto.NewChild("IndiceEpRaggiungibile", XMLValueFromPath(pItem, "classificazioneRaggiungibile|epglnren"))
                    x = Nothing
                    t = XMLValueFromPath(pItem, "classificazioneRaggiungibile|classeEnergetica")
                    If saceTableLookup(vstrutturaConversioneER, "ClasseEnergetica", "Descrizione", t, "ID", x) Then
                        pImpianto.NewChild("IDClasseEnergeticaRaggiungibile", x)
                    End If
                    pImpianto.NewChild("DescrizioneInterventoMigliorativo", XMLValueFromPath(pItem, "tipoInterventoRaccomandato"))
                Else
                    pImpianto = pInterventi.NewChild("InterventoMigliorativoTotale", Nothing)
                    pImpianto.NewChild(TAG_ER_IDCertificato, "0")

                    pImpianto.NewChild("IndiceEpRaggiungibileTotale", XMLValueFromPath(pItem, "epglnren"))
                    x = Nothing
                    t = XMLValueFromPath(pItem, "classeEnergetica")
                    If saceTableLookup(vstrutturaConversioneER, "ClasseEnergetica", "Descrizione", t, "ID", x) Then
                        pImpianto.NewChild("IDClasseEnergeticaRaggiungibileTotale", x)
                    End If

                End If
                pElem = pElem.NextSibling
            Loop
        End If

        ' The owner block is written with empty fields.
        pImpianto = pCat.NewChild("Proprietari", Nothing)
        pImpianto.NewChild("IDProprietario", "0")
        pImpianto.NewChild(TAG_ER_IDCertificato, "0")
        pImpianto.NewChild("IDTipoProprietario", "0")
        pImpianto.NewChild("Nome", Nothing)
        pImpianto.NewChild("Cognome", Nothing)
        pImpianto.NewChild("CodiceFiscale", Nothing)
        pImpianto.NewChild("NomeAzienda", Nothing)
        pImpianto.NewChild("PartitaIva", Nothing)

        ' Only the first collected overall target is moved into Certificato, after its existing
        ' children.
        pCat.InsertChildTreeAfter(pCat.NumChildren, pInterventi.FirstChild)

        ' k numbers the systems from 0 in the order they are added: combined or heating, cooling,
        ' hot water (non-combined only), ventilation, lighting. Example: heating, hot water and
        ' lighting give 0, 1 and 2.
        k = -1 ' numero sistema edificio impianto
        'elaborazione climatizzazione invernale e raffrescamento (fan coil)
        If pEdificio IsNot Nothing Then
            Dim pFotov As Xml
            Dim EnergiaTermicaUtile2 As Double
            ' In combined mode heating and hot-water generators feed one system of service type 4
            ' and share one pImmissione, so Fonti of equal type merge.
            If bCombinato Then
                pImmissione.Clear()

                extE1Res = 0 ' energia solare utile solo solare termico
                extERes = 0
                extEfaux = 0
                If XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneInvernale") = "1" Then
                    'aggiungo tabella
                    pDatiImpianto = XMLPointerToPath(pAppoggio, "datiImpianti|climatizzazioneInvernale")
                    If pDatiImpianto IsNot Nothing Then
                        k = k + 1
                        'inserisco un nuovo sistema combinato
                        EnergiaTermicaUtile2 = 0
                        pImpianto = pCat.NewChild("SistemaEdificioImpianto", Nothing)

                        pImpianto.NewChild(TAG_ER_IDSistemaEdificioImpianto, k)
                        pImpianto.NewChild(TAG_ER_IDCertificato, "0")
                        pImpianto.NewChild("IDTipoServizio", "4") 'riscaldamento 4 perchè combinato
                        pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impianto|descrizioneImpianto"))

                        x = XMLValueFromPath(pDatiImpianto, "impianto|annoInstallazione")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("AnnoInstallazione", x)

                        pImpianto.NewChild("CodiceImpianto", XMLValueFromPath(pDatiImpianto, "impianto|codiceCatastoRegionaleImpiantiTermici"))
                        x = XMLValueFromPath(pDatiImpianto, "impianto|potenzaNominale")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("Potenza", x)

                        x = XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("SuperficieUtile", x)

                        ' The efficiency is stored as a fraction and written as a percentage: 0.92
                        ' gives 92.
                        pImpianto.NewChild("EfficienzaMediaStagionale",
                            ReplaceComma(LoadNum(XMLValueFromPath(pAppoggio, "datiImpianti|climatizzazioneInvernale|efficienza")) * 100))

                        ' Fills the zone share and the autonomy flag; the flag lands in
                        ' bZonaDedicato, which saceElementoDaElaborare then reads.
                        saceDatiGeneraliServizio(bImpiantoEdificio, pEdificio, "Riscaldamento", sguid, dQuotaMillesimale, bZonaDedicato)
                        pElem = XMLPointerToPath(pEdificio, "Fabbisogno_Termico|Riscaldamento")
                        If pElem IsNot Nothing Then
                            pElem = pElem.FirstChild
                            Do While pElem IsNot Nothing
                                If saceElementoDaElaborare(bImpiantoEdificio, bZonaDedicato, pElem, sguid, dQuotaMillesimale, moltiplicatore) Then
                                    pNode = pElem.FindChild("Gruppo_Termico")
                                    If pNode IsNot Nothing Then
                                        pNode = pNode.FirstChild
                                        Do While pNode IsNot Nothing
                                            pSottosistema = pNode
                                            If pSottosistema.Tag = "Sottosistema" Then
                                                ' Subsystems with type code 4 add their renewable
                                                ' primary energy QPren, scaled like the other
                                                ' energies, to extE1Res, which is reported later as
                                                ' E-RES.
                                                If LoadNum(XMLValueFromPath(pSottosistema, "Tipo|Codice")) = 4 Then
                                                    extE1Res = extE1Res + XMLSumArrayOfAttributes(pSottosistema.FindChild("QPren")) * moltiplicatore / 1000
                                                End If

                                                ' extERes is passed by reference as the running grid
                                                ' total, so base-type generators add their
                                                ' electricity to it.
                                                saceAddFonteEnergeticaUtilizzata("4", pSottosistema, k, vstrutturaConversioneER, pImmissione, energiaTermicaUtile, extERes, moltiplicatore)
                                                EnergiaTermicaUtile2 = EnergiaTermicaUtile2 + energiaTermicaUtile
                                            End If
                                            pNode = pNode.NextSibling
                                        Loop


                                    End If
                                    ' Auxiliary electricity is read only for the shared Impianto
                                    ' or for the exported zone's own record.
                                    If (pElem.Tag = "Impianto") Or (pElem.GetAttrValue("guid") = sguid) Then
                                        pFotov = XMLPointerToPath(pEdificio, "Energia_Elettrica")
                                        If pFotov IsNot Nothing Then
                                            ' Source of the electric data: the building Impianto
                                            ' for shared plants when exporting the building or a
                                            ' non-autonomous zone; the zone's own element for an
                                            ' autonomous zone; otherwise none.
                                            If pElem.Tag = "Impianto" And (bImpiantoEdificio Or (Not bZonaDedicato)) Then
                                                pFotov = pFotov.FindChild("Impianto")
                                            ElseIf bZonaDedicato Then
                                                pFotov = pFotov.SearchForAttribute(pFotov, pElem.Tag, "guid", pElem.GetAttrValue("guid"))
                                            Else
                                                pFotov = Nothing
                                            End If
                                            If pFotov IsNot Nothing Then
                                                ' QHelaux is the total auxiliary demand; the
                                                ' photovoltaic and cogenerator parts are also
                                                ' collected in extEfaux as locally produced.
                                                extERes = extERes + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "QHelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QHelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QHelgen")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QHelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QHelgen")) * moltiplicatore / 1000
                                            End If
                                        End If
                                    End If
                                End If
                                pElem = pElem.NextSibling
                            Loop
                        End If

                        ' Hot-water generators join the same combined system k.
                        saceDatiGeneraliServizio(bImpiantoEdificio, pEdificio, "Acqua_Calda_Sanitaria", sguid, dQuotaMillesimale, bZonaDedicato)
                        pElem = XMLPointerToPath(pEdificio, "Fabbisogno_Termico|Acqua_Calda_Sanitaria")
                        If pElem IsNot Nothing Then
                            pElem = pElem.FirstChild
                            Do While pElem IsNot Nothing
                                If saceElementoDaElaborare(bImpiantoEdificio, bZonaDedicato, pElem, sguid, dQuotaMillesimale, moltiplicatore) Then
                                    pNode = pElem.FindChild("Gruppo_Termico")
                                    If pNode IsNot Nothing Then
                                        pNode = pNode.FirstChild
                                        Do While pNode IsNot Nothing
                                            pSottosistema = pNode
                                            If pSottosistema.Tag = "Sottosistema" Then
                                                If LoadNum(XMLValueFromPath(pSottosistema, "Tipo|Codice")) = 4 Then
                                                    extE1Res = extE1Res + XMLSumArrayOfAttributes(pSottosistema.FindChild("QPren")) * moltiplicatore / 1000
                                                End If

                                                saceAddFonteEnergeticaUtilizzata("4", pSottosistema, k, vstrutturaConversioneER, pImmissione, energiaTermicaUtile, extERes, moltiplicatore)
                                                EnergiaTermicaUtile2 = EnergiaTermicaUtile2 + energiaTermicaUtile
                                            End If
                                            pNode = pNode.NextSibling
                                        Loop


                                    End If
                                    If (pElem.Tag = "Impianto") Or (pElem.GetAttrValue("guid") = sguid) Then
                                        pFotov = XMLPointerToPath(pEdificio, "Energia_Elettrica")
                                        If pFotov IsNot Nothing Then
                                            If pElem.Tag = "Impianto" And (bImpiantoEdificio Or (Not bZonaDedicato)) Then
                                                pFotov = pFotov.FindChild("Impianto")
                                            ElseIf bZonaDedicato Then
                                                pFotov = pFotov.SearchForAttribute(pFotov, pElem.Tag, "guid", pElem.GetAttrValue("guid"))
                                            Else
                                                pFotov = Nothing
                                            End If
                                            If pFotov IsNot Nothing Then
                                                extERes = extERes + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "QWelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QWelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QWelgen")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QWelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QWelgen")) * moltiplicatore / 1000
                                            End If
                                        End If
                                    End If
                                End If
                                pElem = pElem.NextSibling
                            Loop
                        End If

                        ' gestione elettrico di tutto impianto (avviamento e circolazione)
                        If extERes > 0 Then
                            ' Grid share = total minus local share. Example: extERes 1200 and
                            ' extEfaux 300 write 900 as type 36 and 300 as type 44. When extERes
                            ' is not positive, neither entry is written.
                            dEnergia = extERes - extEfaux
                            If dEnergia > 0 Then ' circolazione fluido impianto combinato
                                saceAddEnergiaElettrica(dEnergia, "36", k, vstrutturaConversioneER, pImmissione)
                            End If
                            dEnergia = extEfaux
                            If dEnergia > 0 Then ' circolazione fluido impianto combinato
                                saceAddEnergiaElettrica(dEnergia, "44", k, vstrutturaConversioneER, pImmissione)
                            End If
                        End If
                        ' The collected renewable primary energy becomes a single E-RES entry.
                        If extE1Res > 0 Then ' tutto l'energia termica era del solare termico a bassa temperatura
                            saceAddAltroERES(extE1Res, k, pImmissione)
                        End If
                        ' Reversing puts the electric and E-RES entries, added last, before the
                        ' generator entries.
                        saceRevertFontiEnergeticheUtilizzate(pImmissione)
                        'inserisco le fonti energetiche sotto il sistema
                        If pImmissione.NumChildren > 0 Then
                            ' Fonti are copied after the system's fixed fields, the order
                            ' appendDatiCalcoloEmilia relies on.
                            XMLCopyChildTree(pImmissione, pImpianto)
                        End If
                    End If
                End If

            End If
            ' Non-combined mode: heating gets its own system of service type 1, with electric
            ' types 2 (grid) and 10 (local).
            If Not bCombinato Then
                '***********************************
                'Aggiungo il sistema di climatizzazione invernale
                '***********************************
                pImmissione.Clear()
                extERes = 0
                extEfaux = 0
                extE1Res = 0
                If XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneInvernale") = "1" Then
                    'aggiungo tabella
                    pDatiImpianto = XMLPointerToPath(pAppoggio, "datiImpianti|climatizzazioneInvernale")
                    If pDatiImpianto IsNot Nothing Then
                        k = k + 1
                        'inserisco un nuovo sistema di climatizzazione invernale
                        EnergiaTermicaUtile2 = 0
                        pImpianto = pCat.NewChild("SistemaEdificioImpianto", Nothing)
                        pImpianto.NewChild(TAG_ER_IDSistemaEdificioImpianto, k)
                        pImpianto.NewChild(TAG_ER_IDCertificato, "0")
                        pImpianto.NewChild("IDTipoServizio", "1") 'riscaldamento
                        ' When impiantoSimulato is present, its text is written as the plant
                        ' description instead of the real plant's.
                        If Not pDatiImpianto.HasChildWithTag("impiantoSimulato") Then
                            pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impianto|descrizioneImpianto"))
                        Else
                            pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impiantoSimulato"))
                        End If

                        x = XMLValueFromPath(pDatiImpianto, "impianto|annoInstallazione")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("AnnoInstallazione", x)

                        pImpianto.NewChild("CodiceImpianto", XMLValueFromPath(pDatiImpianto, "impianto|codiceCatastoRegionaleImpiantiTermici"))
                        x = XMLValueFromPath(pDatiImpianto, "impianto|potenzaNominale")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("Potenza", x)

                        x = XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRiscaldata")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("SuperficieUtile", x)

                        pImpianto.NewChild("EfficienzaMediaStagionale",
                            ReplaceComma(LoadNum(XMLValueFromPath(pAppoggio, "datiImpianti|climatizzazioneInvernale|efficienza")) * 100))

                        ' Same share, flag and element selection as in the combined branch, for
                        ' the Riscaldamento service.
                        saceDatiGeneraliServizio(bImpiantoEdificio, pEdificio, "Riscaldamento", sguid, dQuotaMillesimale, bZonaDedicato)
                        pElem = XMLPointerToPath(pEdificio, "Fabbisogno_Termico|Riscaldamento")
                        If pElem IsNot Nothing Then
                            pElem = pElem.FirstChild
                            Do While pElem IsNot Nothing
                                If saceElementoDaElaborare(bImpiantoEdificio, bZonaDedicato, pElem, sguid, dQuotaMillesimale, moltiplicatore) Then
                                    pNode = pElem.FindChild("Gruppo_Termico")
                                    If pNode IsNot Nothing Then
                                        pNode = pNode.FirstChild
                                        Do While pNode IsNot Nothing
                                            pSottosistema = pNode
                                            If pSottosistema.Tag = "Sottosistema" Then
                                                If LoadNum(XMLValueFromPath(pSottosistema, "Tipo|Codice")) = 4 Then
                                                    extE1Res = extE1Res + XMLSumArrayOfAttributes(pSottosistema.FindChild("QPren")) * moltiplicatore / 1000
                                                End If

                                                saceAddFonteEnergeticaUtilizzata("1", pSottosistema, k, vstrutturaConversioneER, pImmissione, energiaTermicaUtile, extERes, moltiplicatore)
                                                EnergiaTermicaUtile2 = EnergiaTermicaUtile2 + energiaTermicaUtile
                                            End If
                                            pNode = pNode.NextSibling
                                        Loop


                                    End If
                                    If (pElem.Tag = "Impianto") Or (pElem.GetAttrValue("guid") = sguid) Then
                                        pFotov = XMLPointerToPath(pEdificio, "Energia_Elettrica")
                                        If pFotov IsNot Nothing Then
                                            If pElem.Tag = "Impianto" And (bImpiantoEdificio Or (Not bZonaDedicato)) Then
                                                pFotov = pFotov.FindChild("Impianto")
                                            ElseIf bZonaDedicato Then
                                                pFotov = pFotov.SearchForAttribute(pFotov, pElem.Tag, "guid", pElem.GetAttrValue("guid"))
                                            Else
                                                pFotov = Nothing
                                            End If
                                            If pFotov IsNot Nothing Then
                                                extERes = extERes + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "QHelaux")) * moltiplicatore / 1000
                                                extEfaux = XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QHelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QHelgen")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QHelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QHelgen")) * moltiplicatore / 1000
                                            End If
                                        End If
                                    End If
                                End If
                                pElem = pElem.NextSibling
                            Loop
                        End If


                        ' gestione elettrico di tutto impianto (avviamento e circolazione)
                        If extERes > 0 Then
                            ' Grid electricity is written as type 2 and local production as type
                            ' 10, the latter matched by appendDatiCalcoloEmilia as a photovoltaic
                            ' entry.
                            dEnergia = extERes - extEfaux
                            If dEnergia > 0 Then ' circolazione fluido impianto climatizzazione invernale
                                saceAddEnergiaElettrica(dEnergia, "2", k, vstrutturaConversioneER, pImmissione)
                            End If
                            dEnergia = extEfaux
                            If dEnergia > 0 Then ' circolazione fluido impianto climatizzazione invernale
                                saceAddEnergiaElettrica(dEnergia, "10", k, vstrutturaConversioneER, pImmissione)
                            End If
                        End If
                        If extE1Res > 0 Then ' tutto l'energia termica era del solare termico a bassa temperatura
                            saceAddAltroERES(extE1Res, k, pImmissione)
                        End If
                        ' Same reversal as for the combined system before the Fonti are copied.
                        saceRevertFontiEnergeticheUtilizzate(pImmissione)

                        'inserisco le fonti energetiche sotto il sistema
                        If pImmissione.NumChildren > 0 Then
                            XMLCopyChildTree(pImmissione, pImpianto)
                        End If
                    End If
                End If
            End If
            ' Cooling is handled in both modes. Its accumulators are reset because the running
            ' electric total must not carry heating values.
            extERes = 0
            extEfaux = 0
            pImmissione.Clear()
            'Aggiungo il sistema di climatizzazione estiva
            If XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|climatizzazioneEstiva") = "1" Then
                'aggiungo tabella
                pDatiImpianto = XMLPointerToPath(pAppoggio, "datiImpianti|climatizzazioneEstiva")
                ' Cooling writes its plant fields as read, with no "0" default for empty values.
                If pDatiImpianto IsNot Nothing Then
                    'inserisco un nuovo sistema di climatizzazione Estiva
                    k = k + 1
                    EnergiaTermicaUtile2 = 0
                    pImpianto = pCat.NewChild("SistemaEdificioImpianto", Nothing)
                    pImpianto.NewChild(TAG_ER_IDSistemaEdificioImpianto, k)
                    pImpianto.NewChild(TAG_ER_IDCertificato, "0")
                    pImpianto.NewChild("IDTipoServizio", "2")
                    pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impianto|descrizioneImpianto"))
                    pImpianto.NewChild("AnnoInstallazione", XMLValueFromPath(pDatiImpianto, "impianto|annoInstallazione"))
                    pImpianto.NewChild("CodiceImpianto", XMLValueFromPath(pDatiImpianto, "impianto|codiceCatastoRegionaleImpiantiTermici"))
                    pImpianto.NewChild("Potenza", XMLValueFromPath(pDatiImpianto, "impianto|potenzaNominale"))
                    pImpianto.NewChild("SuperficieUtile", XMLValueFromPath(pAppoggio, "datiGenerali|datiIdentificativi|superficieUtileRaffrescata"))
                    pImpianto.NewChild("EfficienzaMediaStagionale",
                         ReplaceComma(LoadNum(XMLValueFromPath(pAppoggio, "datiImpianti|climatizzazioneEstiva|efficienza")) * 100))

                    ' Cooling elements are the direct children of
                    ' Fabbisogno_Termico|Raffrescamento, not Gruppo_Termico subsystems.
                    saceDatiGeneraliServizio(bImpiantoEdificio, pEdificio, "Raffrescamento", sguid, dQuotaMillesimale, bZonaDedicato)
                    pElem = XMLPointerToPath(pEdificio, "Fabbisogno_Termico|Raffrescamento")
                    If pElem IsNot Nothing Then
                        pElem = pElem.FirstChild
                        Do While pElem IsNot Nothing
                            If saceElementoDaElaborare(bImpiantoEdificio, bZonaDedicato, pElem, sguid, dQuotaMillesimale, moltiplicatore) Then
                                pSottosistema = pElem
                                ' Only elements with positive delivered energy produce a Fonte or
                                ' feed the running total.
                                dEnergia = XMLSumArrayOfAttributes(XMLPointerToPath(pSottosistema, "Qdel"))
                                If dEnergia > 0 Then
                                    saceAddFonteEnergeticaUtilizzata("2", pSottosistema, k, vstrutturaConversioneER, pImmissione, energiaTermicaUtile, extERes, moltiplicatore)
                                    EnergiaTermicaUtile2 = EnergiaTermicaUtile2 + energiaTermicaUtile
                                End If
                                If (pElem.Tag = "Impianto") Or (pElem.GetAttrValue("guid") = sguid) Then
                                    pFotov = XMLPointerToPath(pEdificio, "Energia_Elettrica")
                                    If pFotov IsNot Nothing Then
                                        If pElem.Tag = "Impianto" And (bImpiantoEdificio Or (Not bZonaDedicato)) Then
                                            pFotov = pFotov.FindChild("Impianto")
                                        ElseIf bZonaDedicato Then
                                            pFotov = pFotov.SearchForAttribute(pFotov, pElem.Tag, "guid", pElem.GetAttrValue("guid"))
                                        Else
                                            pFotov = Nothing
                                        End If
                                        If pFotov IsNot Nothing Then
                                            extERes = extERes + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "QCelaux")) * moltiplicatore / 1000
                                            extEfaux = XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QCelaux")) * moltiplicatore / 1000
                                            extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QCelgen")) * moltiplicatore / 1000
                                            extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QCelaux")) * moltiplicatore / 1000
                                            extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QCelgen")) * moltiplicatore / 1000
                                        End If
                                    End If
                                End If
                            End If
                            pElem = pElem.NextSibling
                        Loop
                    End If

                    ' gestione elettrico di tutto impianto (avviamento e circolazione)
                    If extERes > 0 Then
                        ' Cooling electricity is written as type 15 (grid) and type 18 (local).
                        dEnergia = extERes - extEfaux
                        If dEnergia > 0 Then ' circolazione fluido impianto climatizzazione
                            saceAddEnergiaElettrica(dEnergia, "15", k, vstrutturaConversioneER, pImmissione)
                        End If
                        dEnergia = extEfaux
                        If dEnergia > 0 Then ' circolazione fluido impianto climatizzazione
                            saceAddEnergiaElettrica(dEnergia, "18", k, vstrutturaConversioneER, pImmissione)
                        End If
                    End If
                    ' sistemazione dati
                    saceRevertFontiEnergeticheUtilizzate(pImmissione)
                    If pImmissione.NumChildren > 0 Then
                        XMLCopyChildTree(pImmissione, pImpianto)
                    End If
                End If
            End If
            ' Non-combined mode adds a separate hot-water system of service type 3, with electric
            ' types 23 and 31.
            If Not bCombinato Then
                extERes = 0
                extEfaux = 0
                extE1Res = 0
                pImmissione.Clear()
                'Aggiungo l'impianto di preparazione acqua calda sanitaria
                If XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|produzioneAcquaCaldaSanitaria") = "1" Then
                    'aggiungo tabella
                    pDatiImpianto = XMLPointerToPath(pAppoggio, "datiImpianti|produzioneACS")
                    If pDatiImpianto IsNot Nothing Then
                        'inserisco un nuovo sistema di preparazione acs
                        k = k + 1
                        EnergiaTermicaUtile2 = 0
                        pImpianto = pCat.NewChild("SistemaEdificioImpianto", Nothing)
                        pImpianto.NewChild(TAG_ER_IDSistemaEdificioImpianto, k)
                        pImpianto.NewChild(TAG_ER_IDCertificato, "0")
                        pImpianto.NewChild("IDTipoServizio", "3") 'acqua calda sanitaria

                        If Not pDatiImpianto.HasChildWithTag("impiantoSimulato") Then
                            pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impianto|descrizioneImpianto"))
                        Else
                            pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impiantoSimulato"))
                        End If

                        x = XMLValueFromPath(pDatiImpianto, "impianto|annoInstallazione")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("AnnoInstallazione", x)

                        pImpianto.NewChild("CodiceImpianto", XMLValueFromPath(pDatiImpianto, "impianto|codiceCatastoRegionaleImpiantiTermici"))

                        x = XMLValueFromPath(pDatiImpianto, "impianto|potenzaNominale")
                        If Len(x) = 0 Then x = "0"
                        pImpianto.NewChild("Potenza", x)

                        ' The hot-water area comes from Dati_Aggiuntivi, not from ape2015.
                        pImpianto.NewChild("SuperficieUtile", XMLValueFromPath(xApp, "superficieUtileACS"))
                        pImpianto.NewChild("EfficienzaMediaStagionale",
                            ReplaceComma(LoadNum(XMLValueFromPath(pAppoggio, "datiImpianti|produzioneACS|efficienza")) * 100))

                        saceDatiGeneraliServizio(bImpiantoEdificio, pEdificio, "Acqua_Calda_Sanitaria", sguid, dQuotaMillesimale, bZonaDedicato)
                        pElem = XMLPointerToPath(pEdificio, "Fabbisogno_Termico|Acqua_Calda_Sanitaria")
                        If pElem IsNot Nothing Then
                            pElem = pElem.FirstChild
                            Do While pElem IsNot Nothing
                                If saceElementoDaElaborare(bImpiantoEdificio, bZonaDedicato, pElem, sguid, dQuotaMillesimale, moltiplicatore) Then
                                    pNode = pElem.FindChild("Gruppo_Termico")
                                    If pNode IsNot Nothing Then
                                        pNode = pNode.FirstChild
                                        Do While pNode IsNot Nothing
                                            pSottosistema = pNode
                                            If pSottosistema.Tag = "Sottosistema" Then
                                                If LoadNum(XMLValueFromPath(pSottosistema, "Tipo|Codice")) = 4 Then
                                                    extE1Res = extE1Res + XMLSumArrayOfAttributes(pSottosistema.FindChild("QPren")) * moltiplicatore / 1000
                                                End If

                                                ' Hot-water generators go through the type-23
                                                ' mapping in saceAddFonteEnergeticaUtilizzata.
                                                saceAddFonteEnergeticaUtilizzata("3", pSottosistema, k, vstrutturaConversioneER, pImmissione, energiaTermicaUtile, extERes, moltiplicatore)
                                                EnergiaTermicaUtile2 = EnergiaTermicaUtile2 + energiaTermicaUtile
                                            End If
                                            pNode = pNode.NextSibling
                                        Loop
                                    End If
                                    If (pElem.Tag = "Impianto") Or (pElem.GetAttrValue("guid") = sguid) Then
                                        pFotov = XMLPointerToPath(pEdificio, "Energia_Elettrica")
                                        If pFotov IsNot Nothing Then
                                            If pElem.Tag = "Impianto" And (bImpiantoEdificio Or (Not bZonaDedicato)) Then
                                                pFotov = pFotov.FindChild("Impianto")
                                            ElseIf bZonaDedicato Then
                                                pFotov = pFotov.SearchForAttribute(pFotov, pElem.Tag, "guid", pElem.GetAttrValue("guid"))
                                            Else
                                                pFotov = Nothing
                                            End If
                                            If pFotov IsNot Nothing Then
                                                extERes = extERes + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "QWelaux")) * moltiplicatore / 1000
                                                extEfaux = XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QWelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Fotovoltaico|AC_QWelgen")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QWelaux")) * moltiplicatore / 1000
                                                extEfaux = extEfaux + XMLSumArrayOfAttributes(XMLPointerToPath(pFotov, "Cogeneratore|AC_QWelgen")) * moltiplicatore / 1000
                                            End If
                                        End If
                                    End If
                                End If
                                pElem = pElem.NextSibling
                            Loop
                        End If

                        ' gestione elettrico di tutto impianto (avviamento e circolazione)
                        If extERes > 0 Then
                            ' Grid share becomes type 23 and local production type 31.
                            dEnergia = extERes - extEfaux
                            If dEnergia > 0 Then ' circolazione fluido  acqua calda sanitaria
                                saceAddEnergiaElettrica(dEnergia, "23", k, vstrutturaConversioneER, pImmissione)
                            End If
                            dEnergia = extEfaux
                            If dEnergia > 0 Then ' circolazione fluido  acqua calda sanitaria
                                saceAddEnergiaElettrica(dEnergia, "31", k, vstrutturaConversioneER, pImmissione)
                            End If
                        End If
                        If extE1Res > 0 Then ' tutto l'energia termica era del solare termico a bassa temperatura
                            saceAddAltroERES(extE1Res, k, pImmissione)
                        End If
                        saceRevertFontiEnergeticheUtilizzate(pImmissione)

                        'inserisco le fonti energetiche sotto il sistema
                        If pImmissione.NumChildren > 0 Then
                            XMLCopyChildTree(pImmissione, pImpianto)
                        End If
                    End If
                End If
            End If
            ' Ventilation and lighting are added in both modes, with area and efficiency taken
            ' from Dati_Aggiuntivi.
            extERes = 0
            extEfaux = 0
            pImmissione.Clear()
            'Aggiungo l'impianto di ventilazione meccanica
            If XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|ventilazioneMeccanica") = "1" Then
                'aggiungo tabella
                pDatiImpianto = XMLPointerToPath(pAppoggio, "datiImpianti|ventilazioneMeccanica")
                If pDatiImpianto IsNot Nothing Then
                    'inserisco un nuovo sistema di ventilazione meccanica
                    k = k + 1
                    ' Ventilation is service type 8.
                    pImpianto = pCat.NewChild("SistemaEdificioImpianto", Nothing)
                    pImpianto.NewChild(TAG_ER_IDSistemaEdificioImpianto, k)
                    pImpianto.NewChild(TAG_ER_IDCertificato, "0")
                    pImpianto.NewChild("IDTipoServizio", "8")

                    pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impianto|descrizioneImpianto"))
                    pImpianto.NewChild("AnnoInstallazione", XMLValueFromPath(pDatiImpianto, "impianto|annoInstallazione"))
                    pImpianto.NewChild("CodiceImpianto", XMLValueFromPath(pDatiImpianto, "impianto|codiceCatastoRegionaleImpiantiTermici"))
                    pImpianto.NewChild("Potenza", XMLValueFromPath(pDatiImpianto, "impianto|potenzaNominale"))
                    pImpianto.NewChild("SuperficieUtile", XMLValueFromPath(xApp, "superficieUtileVentilazione"))
                    pImpianto.NewChild("EfficienzaMediaStagionale",
                        ReplaceComma(LoadNum(XMLValueFromPath(xApp, "efficienzaVentilazione")) * 100))

                    ' Ventilation energy is not scaled by a zone share: the building Impianto is
                    ' read for a building export, and the Zona with guid sguid otherwise.
                    pDatiImpianto = XMLPointerToPath(pEdificio, "Energia_Elettrica")
                    If bImpiantoEdificio Then 'impianto esiste solo se è edificio
                        pForPrim = XMLPointerToPath(pDatiImpianto, "Impianto")
                    Else
                        pForPrim = pDatiImpianto
                        pForPrim = pDatiImpianto.SearchForAttribute(pForPrim, "Zona", "guid", sguid)
                    End If

                    ' Example: QVelaux sum 500,000 and local sums 120,000 give su = 500 and ds =
                    ' 120, so 380 is written as type 91 and 120 as type 92.
                    su = XMLSumArrayOfAttributes(XMLPointerToPath(pForPrim, "QVelaux")) / 1000
                    ds = XMLSumArrayOfAttributes(XMLPointerToPath(pForPrim, "Fotovoltaico|AC_QVelaux")) / 1000
                    ds = ds + XMLSumArrayOfAttributes(XMLPointerToPath(pForPrim, "Cogeneratore|AC_QVelaux")) / 1000

                    dEnergia = su - ds
                    If dEnergia > 0 Then
                        saceAddEnergiaElettrica(dEnergia, "91", k, vstrutturaConversioneER, pImmissione)
                    End If
                    dEnergia = ds
                    If dEnergia > 0 Then
                        saceAddEnergiaElettrica(dEnergia, "92", k, vstrutturaConversioneER, pImmissione)
                    End If
                    'inserisco le fonti energetiche sotto il sistema
                    XMLCopyChildTree(pImmissione, pImpianto)
                End If
            End If
            ' Lighting follows the same pattern as ventilation, with service type 9 and electric
            ' types 95 (grid) and 96 (local).
            pImmissione.Clear()

            'Aggiungo l'impianto di illuminazione
            If XMLValueFromPath(pAppoggio, "datiGenerali|serviziEnergeticiPresenti|illuminazione") = "1" Then
                'aggiungo tabella
                pDatiImpianto = XMLPointerToPath(pAppoggio, "datiImpianti|illuminazione")
                If pDatiImpianto IsNot Nothing Then
                    'inserisco un nuovo sistema di illuminazione artificiale
                    k = k + 1
                    pImpianto = pCat.NewChild("SistemaEdificioImpianto", Nothing)
                    pImpianto.NewChild(TAG_ER_IDSistemaEdificioImpianto, k)
                    pImpianto.NewChild(TAG_ER_IDCertificato, "0")
                    pImpianto.NewChild("IDTipoServizio", "9")

                    pImpianto.NewChild(TAG_ER_DescrizioneImpianto, XMLValueFromPath(pDatiImpianto, "impianto|descrizioneImpianto"))
                    pImpianto.NewChild("AnnoInstallazione", XMLValueFromPath(pDatiImpianto, "impianto|annoInstallazione"))
                    pImpianto.NewChild("CodiceImpianto", XMLValueFromPath(pDatiImpianto, "impianto|codiceCatastoRegionaleImpiantiTermici"))
                    pImpianto.NewChild("Potenza", XMLValueFromPath(pDatiImpianto, "impianto|potenzaNominale"))
                    pImpianto.NewChild("SuperficieUtile", XMLValueFromPath(xApp, "superficieUtileIlluminazione"))
                    pImpianto.NewChild("EfficienzaMediaStagionale",
                        ReplaceComma(LoadNum(XMLValueFromPath(xApp, "efficienzaIlluminazione")) * 100))

                    pDatiImpianto = XMLPointerToPath(pEdificio, "Energia_Elettrica")
                    If bImpiantoEdificio Then 'impianto esiste solo se è edificio
                        pForPrim = XMLPointerToPath(pDatiImpianto, "Impianto")
                    Else
                        pForPrim = pDatiImpianto
                        pForPrim = pDatiImpianto.SearchForAttribute(pForPrim, "Zona", "guid", sguid)
                    End If
                    ' Totals and local share use the L-series attributes, divided by 1000 as for
                    ' ventilation.
                    su = XMLSumArrayOfAttributes(XMLPointerToPath(pForPrim, "QLelaux")) / 1000
                    ds = XMLSumArrayOfAttributes(XMLPointerToPath(pForPrim, "Fotovoltaico|AC_QLelaux")) / 1000
                    ds = ds + XMLSumArrayOfAttributes(XMLPointerToPath(pForPrim, "Cogeneratore|AC_QLelaux")) / 1000

                    dEnergia = su - ds
                    If dEnergia > 0 Then
                        saceAddEnergiaElettrica(dEnergia, "95", k, vstrutturaConversioneER, pImmissione)
                    End If
                    dEnergia = ds
                    If dEnergia > 0 Then
                        saceAddEnergiaElettrica(dEnergia, "96", k, vstrutturaConversioneER, pImmissione)
                    End If
                    'inserisco le fonti energetiche sotto il sistema
                    XMLCopyChildTree(pImmissione, pImpianto)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns "1" into "true" and any other content into "false"; a missing node is ignored.
    ''' </summary>
    Private Sub updateXS_Boolean(ByVal pnode As Xml)
        If pnode Is Nothing Then Exit Sub
        pnode.Content = IIf(pnode.Content = "1", "true", "false")
    End Sub

    ''' <summary>
    ''' Exports ape2015 as an apeDetrazioni document: it copies the tree, derives the region code
    ''' from its name, applies applicaFiltroConvenzionale, validates against
    ''' APE_DETRAZIONI_v1_Rev4.xsd and saves where the user chooses. objGUID is not read.
    ''' </summary>
    Public Function salvaXMLConvenzionale(xmlBase As Xml, objGUID As String) As Boolean
        Dim bReturn As Boolean
        Dim xmlDaSalvare As New Xml

        Dim pAppoggio As Xml
        Dim xsdFileName As String
        Dim objSave As SaveFileDialog

        Dim CodiceRegione As Integer = 0
        Dim ris As System.Nullable(Of Boolean)

        pAppoggio = XMLPointerToPath(xmlBase, "ape2015")

        ' Works on a copy, so the filter never alters xmlBase.
        XMLCopyTreeM(pAppoggio, xmlDaSalvare)
        xmlDaSalvare.Tag = "apeDetrazioni"
        'aggiungo la validazione
        xsdFileName = "APE_DETRAZIONI_v1_Rev4.xsd"

        Dim sTemp As String
        ' Names are matched case-insensitively but otherwise exactly, including the bilingual
        ' forms. An unmatched name leaves code 0, written as region "00".
        Select Case LCase(XMLValueFromPath(xmlBase, "ape2015|datiExtra|regione"))
            Case "piemonte"
                CodiceRegione = 1
            Case "valle d'aosta/vallée d'aoste"
                CodiceRegione = 2
            Case "lombardia"
                CodiceRegione = 3
            Case "trentino-alto adige/südtirol"
                CodiceRegione = 4
            Case "veneto"
                CodiceRegione = 5
            Case "friuli-venezia giulia"
                CodiceRegione = 6
            Case "liguria"
                CodiceRegione = 7
            Case "emilia-romagna"
                CodiceRegione = 8
            Case "toscana"
                CodiceRegione = 9
            Case "umbria"
                CodiceRegione = 10
            Case "marche"
                CodiceRegione = 11
            Case "lazio"
                CodiceRegione = 12
            Case "abruzzo"
                CodiceRegione = 13
            Case "molise"
                CodiceRegione = 14
            Case "campania"
                CodiceRegione = 15
            Case "puglia"
                CodiceRegione = 16
            Case "basilicata"
                CodiceRegione = 17
            Case "calabria"
                CodiceRegione = 18
            Case "sicilia"
                CodiceRegione = 19
            Case "sardegna"
                CodiceRegione = 20
        End Select


        ' Default file name: document name plus "_xmlconvenzionale".
        sTemp = common.gDocumentName & "_xmlconvenzionale"

        applicaFiltroConvenzionale(xmlDaSalvare, CodiceRegione, 0)

        'controllo ed in caso segnalo.
        If validateFull(xsdFileName, xmlDaSalvare, 0) Then
            ' The save dialog appears only when validateFull returns True.
            objSave = New SaveFileDialog()
            objSave.DefaultExt = ".xml"
            objSave.FileName = sTemp
            objSave.Filter = "File xml(*.xml)|*.xml"
            ris = objSave.ShowDialog()

            ' ShowDialog returns a nullable Boolean; only a confirmed dialog compares equal to
            ' True, so cancelling writes nothing.
            If ris = True Then
                xmlDaSalvare.SaveXml(objSave.FileName)
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Filter for the apeDetrazioni export. It does the same cleanup as applicaFiltroRegionale and
    ''' removes Tipo_Impianto from plants, but does not re-add codiceEdificioScolastico, convert
    ''' booleans or recompute totals. Consumption in unit "0" is converted without rounding.
    ''' subVersione is not read.
    ''' </summary>
    Private Sub applicaFiltroConvenzionale(ByRef xmlBase As Xml, codiceRegione As Integer, subVersione As Integer)
        Dim pSezione, p, xApp As Xml
        'tolgo campi extra
        'pippo lo tolgo per tutti
        pSezione = xmlBase.FindChild("datiExtra")
        ' Same datiExtra cleanup and epglnrRif rename as the regional filter.
        If pSezione IsNot Nothing Then
            p = pSezione.FindChild("pippo")
            If p IsNot Nothing Then p.RemoveFromTree()
            'altri elementi sono in caso specifico
            p = pSezione.FindChild("codiceEdificioScolastico")
            If p IsNot Nothing Then p.RemoveFromTree()
            p = pSezione.FindChild("tipologiaEdilizia")
            If p IsNot Nothing Then p.RemoveFromTree()
            p = pSezione.FindChild("tipologiaCostruttiva")
            If p IsNot Nothing Then p.RemoveFromTree()
            p = pSezione.FindChild("EPglnrenRifStandard")
            If p IsNot Nothing Then p.Tag = "epglnrRif"
        End If

        pSezione = xmlBase.FindChild("datiAttestato")
        ' Two-digit region code as first child of datiAttestato; datiAttestato must exist.
        pSezione.NewChildBefore(0, "codiceISTATRegione", Right("00" & codiceRegione, 2))

        p = XMLPointerToPath(xmlBase, "datiImpianti|climatizzazioneInvernale|impianto")
        ' Starting at the first impianto, every following sibling loses its Tipo_Impianto child,
        ' whatever the sibling's tag.
        Do While p IsNot Nothing
            p.RemoveChild("Tipo_Impianto")
            p = p.NextSibling
        Loop
        p = XMLPointerToPath(xmlBase, "datiImpianti|climatizzazioneEstiva|impianto")
        Do While p IsNot Nothing
            p.RemoveChild("Tipo_Impianto")
            p = p.NextSibling
        Loop
        p = XMLPointerToPath(xmlBase, "datiImpianti|produzioneACS|impianto")
        Do While p IsNot Nothing
            p.RemoveChild("Tipo_Impianto")
            p = p.NextSibling
        Loop


        'riduco informazioni miglioramento a 255 caratteri
        pSezione = XMLPointerToPath(xmlBase, "informazioniMiglioramento")
        Dim sTemp As String
        sTemp = pSezione.Content
        ' Same 255-character cut; informazioniMiglioramento must be a direct child of the root.
        If Len(sTemp) > 255 Then
            pSezione.Content = Left(sTemp, 255)
        End If

        p = xmlBase.FindChild("prestazioneImpianti")
        If p IsNot Nothing Then
            p = p.FirstChild
            Do While p IsNot Nothing
                xApp = p
                If xApp.Tag = "gasolioOlioCombustibile" Then
                    xApp.Tag = "gasolio"
                End If
                p = p.NextSibling
            Loop
        End If

        sTemp = "0"

        pSezione = XMLPointerToPath(xmlBase, "soggettoCertificatore|dichiarazioneIndipendenza")
        If pSezione IsNot Nothing Then
            ' Reads Dichiarazione_Indipendenza_2; negative or missing codes leave "0", and the
            ' target element must exist.
            xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Progettista|Soggetto_Certificatore|Dichiarazione_Indipendenza_2|Codice")
            If xApp IsNot Nothing Then
                Dim index As Integer
                index = LoadNum(xApp.Content)
                If index > -1 Then
                    sTemp = CStr(index)
                End If
            End If
        End If

        pSezione.Content = sTemp
        'il tag "EPglnrenRifStandard" va cambiato da epglnrRif
        pSezione = XMLPointerToPath(xmlBase, "datiExtra|epglnrRif")
        If pSezione IsNot Nothing Then
            pSezione.Tag = "EPglnrenRifStandard"
        End If
        '
        pSezione = XMLPointerToPath(xmlBase, "datiExtra")
        xApp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Generali")
        Dim sTemp2 As String
        sTemp2 = XMLValueFromPath(xApp, "Tipologia_Edilizia")
        ' Empty project values default to "9" and "14", as in the regional filter.
        pSezione.NewChild("tipologiaEdilizia", IIf(Len(sTemp2) = 0, "9", sTemp2))
        sTemp2 = XMLValueFromPath(xApp, "Tipologia_Costruttiva")
        pSezione.NewChild("tipologiaCostruttiva", IIf(Len(sTemp2) = 0, "14", sTemp2))

        'Check preliminare degli impianti che serve ad efficientare lo schema in quanto la regione non aveva capito
        'la scritta delle opzioni.
        p = xmlBase.FindChild("prestazioneImpianti")
        If p IsNot Nothing Then
            p = p.FirstChild
            Do While p IsNot Nothing
                xApp = p
                If xApp.NumChildren > 0 Then
                    pSezione = xApp.FindChild("consumoAnnuoUM")
                    If pSezione IsNot Nothing Then
                        If pSezione.Content = "0" Then
                            Dim dVal As Double
                            pSezione = xApp.FindChild("consumoAnnuo")
                            If pSezione IsNot Nothing Then
                                dVal = Val(pSezione.Content)
                                ' Unlike kConsumi in the regional filter, the scaled value is not
                                ' rounded: 1000 gives 1054.9.
                                pSezione.Content = ReplaceComma(dVal * 1.0549)
                                xApp.FindChild("consumoAnnuoUM").Content = "4"
                            End If
                        End If
                    End If
                End If
                p = p.NextSibling
            Loop
        End If

    End Sub
    ''' <summary>
    ''' Exports the certificate for the region named in ape2015|datiExtra|regione. It chooses the
    ''' schema and file suffix, applies the region's filter or wrapper, or the Emilia-Romagna
    ''' Cert2016 path, and validates. Once the user picks a file it saves either the plain XML or,
    ''' when HASH is set, the XML followed by a SHA-256 digest comment.
    ''' </summary>
    Public Function salvaXMLRegionale(xmlBase As Xml, objGUID As String, HASH As Boolean) As Boolean
        Dim bReturn As Boolean
        Dim xmlDaSalvare As New Xml
        Dim xmlER As New Xml

        Dim pAppoggio As Xml
        Dim xsdFileName As String
        Dim objSave As SaveFileDialog
        Dim pImpianto As Xml
        Dim zonaDefault As String
        Dim CodiceRegione As Integer
        Dim ris As System.Nullable(Of Boolean)
        Dim dlg As New wndTaskDialogER
        Dim bValido As Boolean = False
        Dim pCombinatiON As Xml
        Dim bCombinato As Boolean

        pAppoggio = XMLPointerToPath(xmlBase, "ape2015")

        ' All edits are made on a copy of ape2015.
        XMLCopyTreeM(pAppoggio, xmlDaSalvare)
        zonaDefault = ""
        ' zonaDefault stays empty for a building export, when objGUID is the heating Impianto's
        ' guid, or when no such Impianto exists; otherwise objGUID becomes the stylesheet's
        ' gIDZona.
        pImpianto = XMLPointerToPath(xmlResP, "Calcolo_11300|Edifici|Edificio|Fabbisogno_Termico|Riscaldamento|Impianto")
        If pImpianto IsNot Nothing Then
            If pImpianto.GetAttrValue("guid") <> objGUID Then
                zonaDefault = objGUID
            End If
        End If

        'aggiungo la validazione
        CodiceRegione = 0
        ' Default schema for regions without their own entry; Emilia-Romagna replaces it later.
        xsdFileName = "APEx2015_(v8).xsd"
        Dim sTemp As String
        ' Regions not listed here (for example lombardia) keep code 0 and end up in Case Else.
        Select Case LCase(XMLValueFromPath(xmlBase, "ape2015|datiExtra|regione"))
            Case "piemonte"
                CodiceRegione = 1
                xsdFileName = "APE2015completo-schema-v5.0.0.xsd"
            Case "trentino-alto adige/südtirol"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 4
            Case "valle d'aosta/vallée d'aoste"
                CodiceRegione = 2
                xsdFileName = "APEx2015_[completo]_(v5).xml"
            Case "veneto"
                CodiceRegione = 5
                xsdFileName = "APEx2015(v7-Veneto).xsd"
            Case "friuli-venezia giulia"
                CodiceRegione = 6
                xsdFileName = "APEx2015_[completo]_(v5).xml"

            Case "abruzzo"
                CodiceRegione = 13
                xsdFileName = "APEx2015_[completo]_(v5).xml"

            Case "sicilia"
                CodiceRegione = 19
                xsdFileName = "APEx2015_[completo]_(v5).xml"

            Case "liguria"
                xsdFileName = "APEx2015_[completo]_(v5).xml"
                CodiceRegione = 7
            Case "emilia-romagna"
                CodiceRegione = 8
            Case "umbria"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 10
            Case "marche"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 11
            Case "lazio"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 12
            Case "molise"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 14
            Case "campania"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 15
            Case "toscana"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 9
            Case "calabria"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 18
            Case "puglia"
                xsdFileName = "APEx2015_v12.xsd"
                CodiceRegione = 16

        End Select

        Select Case CodiceRegione
            Case 1 ' piemonte
                sTemp = common.gDocumentName & "_sipee"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)
                'costituzione documento XML che ha un tag top-level "documento" invece che "apeDetrazioni"
                xmlER.Clear()
                ' xmlER starts empty, so ape2015 becomes its only child, which the paths in
                ' appendDatiCalcoloV12 rely on.
                xmlER.Tag = "documento"
                xmlER.Encoding = "UTF-8"
                xmlER.AddAttribute("xmlns", "http://www.csi.it/sicee/siceeweb/xml/xmlapecompleto2015/data")
                xmlER.InsertChildTreeAfter(0, xmlDaSalvare)
                ' Adds datiCalcolo and fills its general fields.
                appendDatiCalcoloV12(xmlER, zonaDefault)

                ' The wrapper is validated; on success the saved document is the whole wrapper,
                ' not just the filtered ape2015.
                bValido = validateFull(xsdFileName, xmlER, CodiceRegione)
                If bValido Then
                    'leggo le modifiche implementate durante il calcolo in xmlEr
                    xmlDaSalvare.LoadXml(xmlER.GetXml)
                End If
            Case 5 ' veneto
                sTemp = common.gDocumentName & "_xmlridotto"
                ' Veneto saves the filtered ape2015 alone, without calculation results.
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)
            Case 2, 6, 13, 19 ' aosta, friuli, abruzzo, sicilia
                'elemento radice documento

                sTemp = common.gDocumentName & "_esteso"

                ' Aosta, Friuli-Venezia Giulia, Abruzzo and Sicilia use a documento wrapper
                ' without the namespace attribute.
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)

                xmlER.Clear()
                xmlER.Tag = "documento"
                xmlER.InsertChildTreeAfter(0, xmlDaSalvare)
                appendDatiCalcoloV12(xmlER, zonaDefault)

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlER, CodiceRegione)
                If bValido Then
                    xmlDaSalvare.LoadXml(xmlER.GetXml)
                End If
            Case 7 ' liguria
                sTemp = common.gDocumentName & "_celeste"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)

                xmlER.Clear()
                xmlER.Tag = "documento"
                xmlER.InsertChildTreeAfter(0, xmlDaSalvare)
                appendDatiCalcoloV12(xmlER, zonaDefault)
                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlER, CodiceRegione)
                If bValido Then
                    xmlDaSalvare.LoadXml(xmlER.GetXml)
                End If
            Case 8 ' emilia romagna
                sTemp = common.gDocumentName & "_sace"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)
                ' The combined-service choice is preset from Dati_Aggiuntivi|Combinato.
                pCombinatiON = XMLPointerToPath(xmlBase, "Dati_Aggiuntivi|Combinato")
                If pCombinatiON IsNot Nothing Then
                    dlg.VerifyCheckState = (pCombinatiON.Content = "True")
                Else
                    dlg.VerifyCheckState = False
                End If
                dlg.ShowDialog()
                ' Cancelling ends the export before anything is saved.
                If dlg.ReturnCode = System.Windows.MessageBoxResult.Cancel Then
                    'annulla
                    Exit Function
                Else
                    If pCombinatiON Is Nothing Then
                        ' The path is created when missing, so the choice persists in xmlBase,
                        ' where saceEsportaXML reads it.
                        pCombinatiON = MakeSureXMLPathExists(xmlBase, New Object() {"Dati_Aggiuntivi", "Combinato"})
                    End If
                    pCombinatiON.Content = IIf(dlg.VerifyCheckState, "True", "False")
                    ' The local bCombinato, used after validation, is read from the dialog's
                    ' chkComb check box.
                    bCombinato = dlg.chkComb.IsChecked
                End If
                dlg = Nothing
                xsdFileName = "SaceCertificato.xsd"

                ' The filtered copy is discarded; the saved document is what saceEsportaXML
                ' builds.
                xmlDaSalvare.Clear()
                saceEsportaXML(xmlBase, xmlResP.FindChild("Calcolo_11300"), objGUID, xmlDaSalvare)
                ' No output (missing lookup file or ape2015) ends the export silently.
                If xmlDaSalvare.NumChildren = 0 Then Exit Function
                appendDatiCalcoloEmilia(xmlDaSalvare, zonaDefault)

                ' Validation runs before datiCalcolo|impianti is removed, so the schema check sees
                ' that section while the saved file for non-combined mode lacks it.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)
                If bCombinato = False Then
                    pImpianto = XMLPointerToPath(xmlDaSalvare, "datiCalcolo|impianti")
                    If pImpianto IsNot Nothing Then
                        pImpianto.RemoveFromTree()
                    End If
                End If
            Case 10 ' umbria
                sTemp = common.gDocumentName & "_xmlridotto"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)
                ' Umbria and Trentino get only the xsi namespace declaration on the root.
                xmlDaSalvare.AddAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)
            Case 4 ' trentino
                sTemp = common.gDocumentName & "_xmlridotto"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)
                xmlDaSalvare.AddAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)


            Case 11 ' marche
                sTemp = common.gDocumentName & "_xmlridotto"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)
            Case 15 ' campania
                sTemp = common.gDocumentName & "_xmlridotto"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)


            Case 16 ' puglia
                sTemp = common.gDocumentName & "_xmlridotto"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)

            Case 18 ' calabria
                sTemp = common.gDocumentName & "_xmlridotto"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)
            Case Else
                sTemp = common.gDocumentName & "_xmlridotto"
                applicaFiltroRegionale(xmlDaSalvare, CodiceRegione, 0)
                ' Toscana, Lazio and Molise also land in Case Else but get no namespace
                ' attributes; other codes here, such as 0, get both.
                If CodiceRegione <> 9 And CodiceRegione <> 14 And CodiceRegione <> 12 Then
                    xmlDaSalvare.AddAttribute("xmlns", "http://www.w3.org/2001/XMLSchema")
                    xmlDaSalvare.AddAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                End If

                'controllo ed in caso segnalo.
                bValido = validateFull(xsdFileName, xmlDaSalvare, CodiceRegione)
        End Select

        If bValido Then
            objSave = New SaveFileDialog()
            objSave.DefaultExt = ".xml"
            objSave.FileName = sTemp
            objSave.Filter = "File xml(*.xml)|*.xml"
            ris = objSave.ShowDialog()

            If ris = True Then
                'calcolo se richiesto l'hash
                If HASH Then
                    ' The hashed text is the serialised XML with CRLF normalised to LF, followed
                    ' by a fixed suffix string.
                    Dim stringData As String
                    Dim stringFirma As String
                    stringData = xmlDaSalvare.GetXml
                    stringData = stringData.Replace(vbNewLine, vbLf)
                    stringFirma = stringData & "HASH_KEY_PLACEHOLDER"
                    Dim sFileName As String
                    Dim byteArray As Byte()
                    sFileName = IO.Path.GetTempPath() & "MC\"
                    If Not Directory.Exists(sFileName) Then
                        Directory.CreateDirectory(sFileName)
                    End If
                    ' Encoded as UTF-8 without byte-order mark and written to hash.xml in MC. The
                    ' bytes read back and hashed are exactly those written.
                    byteArray = Utf8StringToBytes(stringFirma)
                    File.WriteAllBytes(sFileName & "hash.xml", byteArray)
                    byteArray = File.ReadAllBytes(sFileName & "hash.xml")

                    ' create a new Hash Algorithm
                    Using hashAlgorithm As New SHA256Managed()
                        Dim hashByteArray As Byte() = hashAlgorithm.ComputeHash(byteArray)
                        Dim build As New System.Text.StringBuilder

                        ' Each of the 32 digest bytes becomes two lowercase hex digits, giving a
                        ' 64-character string.
                        For m As Integer = 0 To hashByteArray.Length - 1
                            build.Append(hashByteArray(m).ToString("x2"))
                        Next

                        ' return the Hexadecimal string
                        Dim sHash As String = build.ToString()
                        ' stringData already has LF line ends, so the file holds the hashed XML
                        ' text without the suffix, followed by the hex digest inside an XML
                        ' comment. A check must strip the comment and re-append the suffix before
                        ' hashing.
                        byteArray = Utf8StringToBytes(Replace(Replace(stringData, vbNewLine, "") & "<!--" & sHash & "-->", vbNewLine, ""))
                        ' Overwrite the file content.
                        File.WriteAllBytes(objSave.FileName, byteArray)
                    End Using

                Else
                    'FULL (senza firma digitale)
                    xmlDaSalvare.SaveXml(objSave.FileName)
                End If

            End If
        End If


        Return bReturn
    End Function
    ''' <summary>
    ''' Encodes with a UTF8Encoding built without a byte-order mark, the same bytes used for hashing
    ''' and for the saved file.
    ''' </summary>
    Private Function Utf8StringToBytes(str As String) As Byte()
        Return (New System.Text.UTF8Encoding(False)).GetBytes(str)
    End Function

    Public Sub LoadValidatedXmlDocument(xmlFilePath As String, xsdFilePath As String)
    End Sub

    ''' <summary>
    ''' Validates a tree against a schema from the xml folder of the program. It saves the tree to
    ''' MC\extrRegione.xml, loads it into an XmlDocument, collects validation errors and deletes the
    ''' file. It returns True when there are no errors, otherwise the result of an error window.
    ''' </summary>
    Private Function validateFull(nome_schema As String, xml_da_validare As Xml, iRegione As Integer) As Boolean
        Dim bReturn As Boolean
        ' path e nomi allegati.
        Dim xsdPath As String
        Dim document As New XmlDocument
        Dim xmlFileToValidate As New XmlValidationErrorBuilder
        Dim listErrori As New List(Of clsErroreValidate)
        bReturn = False
        ' A Nothing tree gives False without any validation.
        If xml_da_validare IsNot Nothing Then
            xsdPath = IO.Path.GetTempPath() & "MC\"
            If Not Directory.Exists(xsdPath) Then
                Directory.CreateDirectory(xsdPath)
            End If
            xml_da_validare.SaveXml(xsdPath & "extrRegione.xml")
            ' With no resolver the document load does not fetch external resources; the schema is
            ' added separately by file path.
            document.XmlResolver = Nothing
            document.Load(xsdPath & "extrRegione.xml")
            ' Passing Nothing as namespace takes the target namespace from the schema file itself.
            document.Schemas.Add(Nothing, My.Application.Info.DirectoryPath & "\xml\" & nome_schema)

            ' Every error and warning goes to the builder's handler instead of raising an
            ' exception, so all problems are listed together.
            document.Validate(AddressOf xmlFileToValidate.ValidationEventHandler)

            listErrori = xmlFileToValidate.GetErrors()
            document = Nothing
            ' The temporary file is removed before any window is shown.
            System.IO.File.Delete(xsdPath & "extrRegione.xml")

            ' Either a Nothing list or an empty list counts as valid.
            If listErrori Is Nothing Then
                bReturn = True
            Else
                If listErrori.Count > 0 Then
                    Dim wndErrori As New wndMarkupLabel
                    Dim sMessagge As String = ""
                    ' For region code 1 the window says no error is accepted; for other codes it
                    ' warns that reported errors may be false positives.
                    If iRegione = 1 Then
                        sMessagge = "SIPEE non accetta nessun errore di nessun tipo."
                    Else
                        sMessagge = "E' possibile venga segnalato un errore quando errore non c'è (falso positivo). Provare con il salvataggio del file e successivo caricamento nel portale regionale."
                    End If
                    wndErrori.descrizione = sMessagge
                    wndErrori.errori = listErrori
                    ' The window's dialog result becomes the return value, so the caller saves
                    ' only when that result is True.
                    bReturn = wndErrori.ShowDialog
                Else
                    bReturn = True
                End If
            End If
        End If

        validateFull = bReturn
    End Function
End Module
