' Holds the program's shared XML trees as module-level Chilkat.Xml fields, together with the
' helpers that read, build, copy and refresh them. Lookups pass pipe-separated tag paths to
' FindChild through XMLValueFromPath and XMLPointerToPath, and get Nothing where a node is
' missing. Most readers then fall back to a default value instead of failing. Reference fields
' such as xmlImpianto, xmlZone and xmlZoneNC point into the project tree and are set by routines
' like popolaXmlImpianto. Archive refreshes download a file, place it on disk and reload the
' matching global tree. Numbers go into XML with dot decimals, and twelve-month arrays are stored
' as attributes named after gMonthDesc.
Option Compare Text
Imports Chilkat
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Xml.Serialization
Module mFunctionXml
    ''' <summary>
    ''' Fields declared without New hold no tree of their own. They are set to nodes inside other
    ''' trees (popolaXmlImpianto sets xmlImpianto, xmlZone, xmlImpiantoNC and xmlZoneNC), so any
    ''' change made through them changes that tree.
    ''' </summary>
    Public xmlPrj As Chilkat.Xml
    Public xmlVettoriEnergeticiProgetto As Chilkat.Xml
    Public xmlStrutturePRJ As Chilkat.Xml

    ''' <summary>
    ''' Fields created with New each own a separate document, filled by LoadXml or LoadXmlFile. The
    ''' archive refreshes below Clear and reload the same object, so other code holding that root
    ''' object sees the new content.
    ''' </summary>
    Public xmlProgetto As New Chilkat.Xml
    Public xmlVettoriEnergeticiArchivio As New Chilkat.Xml
    Public xmlVettoriEnergeticiUtente As New Chilkat.Xml
    Public xmlTabelle_DM_RequisitiMinimi As New Chilkat.Xml

    Public xmlImpianto As Chilkat.Xml
    Public xmlZone As Chilkat.Xml
    ''' <summary>
    ''' xmlzona is read as the zone level by RecuperaDestinazioneUso and RecuperaTipoVentilazione.
    ''' </summary>
    Public xmlzona As Chilkat.Xml


    Public xmlParametriClimatici As New Chilkat.Xml
    Public xmlStampePersonalizzate As New Chilkat.Xml

    Public xmlStrutture As New Chilkat.Xml
    Public xmlDatiClimatici As New Chilkat.Xml
    Public xmlAmbiente As Chilkat.Xml ' reference to a subset of xmlProgetto used to speedup

    Public xmlImpiantoNC As Chilkat.Xml
    Public xmlZoneNC As Chilkat.Xml
    Public xmlElementi As Chilkat.Xml
    Public xmlCanaliVentilazione As Chilkat.Xml

    Public xmlProfessionisti As New Chilkat.Xml
    Public xmlAPEStampa As New Chilkat.Xml
    Public xmlAQEStampa As New Chilkat.Xml
    Public xmlAPEConvStampa As New Chilkat.Xml
    Public xmlAPEZona As New Chilkat.Xml
    Public xmlAQEZona As New Chilkat.Xml
    Public xmlAPEConv As New Chilkat.Xml

    Public xmlRetino As New Chilkat.Xml
    Public xmlCatMateriali As New Chilkat.Xml

    Public xmlAbaco11552 As New Chilkat.Xml
    Public xmlAbacoPT As New Chilkat.Xml
    Public xmlCarrier As New Chilkat.Xml

    Public xmlLicense As New Chilkat.Xml

    Public xmlMateriali As New Chilkat.Xml
    Public xmlMaterialiUtente As New Chilkat.Xml

    Public xmlGeneratori As New Chilkat.Xml
    Public xmlGeneratoriUtente As New Chilkat.Xml

    Public xmlResP As New Chilkat.Xml
    Public xmlResPEr As New Chilkat.Xml
    Public xmlTABE As New Chilkat.Xml

    Public xmlOpzioni As New Chilkat.Xml

    ''' <summary>
    ''' The three RiscAcs fields are read by the description checks and by
    ''' RefreshComboCircuitoGenerazione, each of which does nothing with a field that is Nothing.
    ''' </summary>
    Public xmlRiscAcs_Accumulo As Chilkat.Xml
    Public xmlRiscAcs_CircuitoPrimario As Chilkat.Xml
    Public xmlRiscAcs_Generazione As Chilkat.Xml

    Public xml13786 As New Chilkat.Xml

    Public xmlCodiciISTAT As New Chilkat.Xml

    Public xmlImmagineEdificio As New Chilkat.Xml

    Public xml12831 As New Chilkat.Xml
    ''' <summary>
    ''' These are kept as strings because CreaXMLGeneraleACS writes them directly as node content.
    ''' ACSMassaH2O is also reused by popolaXmlImpianto as the guid of the building that holds
    ''' non-climatized zones. SiamoInZonaNC and the RiordinaXml routines compare guids with it to
    ''' recognise that building.
    ''' </summary>
    Public Const ACSMassaH2O As String = "1000"
    Public Const ACSCaloreSpecH2O As String = "1.162"
    Public Const ACSTempErogazione As String = "40"
    Public Const ACSTempIngresso As String = "15"

    Public xmlCarrierPrj As New Chilkat.Xml

    ''' <summary>
    ''' Being an extension method, it can be written xmlNode.XMLValueFromPath(path). The path may
    ''' name nested tags separated by "|", as in "Dati_Generali|Destinazione_Uso|Codice". A Nothing
    ''' start node or a missing tag both give Nothing, which callers compare with "" or pass to
    ''' LoadNum.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function XMLValueFromPath(ByRef xmlPartenza As Xml, vparam As String) As String
        Dim xbufR As Xml

        If xmlPartenza Is Nothing Then Return Nothing

        xbufR = xmlPartenza.FindChild(vparam)
        If xbufR Is Nothing Then
            Return Nothing
        Else
            Return xbufR.Content
        End If
    End Function
    ''' <summary>
    ''' Adds the first twelve attribute values to pArray(0..11), matching them by position rather
    ''' than by name. The order that XMLSaveArray12N writes (gMonthDesc 0 to 11) is what pairs each
    ''' attribute with its month. pArray needs at least twelve slots, and a Nothing node leaves the
    ''' array unchanged.
    ''' </summary>
    Public Sub XMLIncrementArrayByAttributes12(ByRef pArray As Double(), ByRef pXML As Xml)
        If pXML Is Nothing Then Exit Sub

        Dim i As Integer
        For i = 0 To 12 - 1
            pArray(i) = pArray(i) + LoadNum(pXML.GetAttributeValue(i))
        Next

    End Sub

    ''' <summary>
    ''' Returns the node itself rather than its content, with the same path rules and the same
    ''' Nothing results as XMLValueFromPath.
    ''' </summary>
    Public Function XMLPointerToPath(ByRef xmlPartenza As Xml, sparam As String) As Xml
        If xmlPartenza Is Nothing Then Return Nothing
        Return xmlPartenza.FindChild(sparam)
    End Function
    ''' <summary>
    ''' Joins all entries of aValues with "|" into one path and resolves it with FindChild from
    ''' xmlPartenza. For example, {"Zone","Zona"} becomes "Zone|Zona". aValues must hold at least
    ''' one entry.
    ''' </summary>
    Private Function xmlFindChildbyPathx(ByRef xmlPartenza As Xml, ByRef aValues() As String, iStart As Integer, iCount As Integer) As Chilkat.Xml
        Dim xmlbuf As Chilkat.Xml
        Dim sBuf As String
        Dim i As Integer

        sBuf = aValues(0)
        For i = 1 To aValues.Count - 1
            sBuf = sBuf + "|" + aValues(i)
        Next

        xmlbuf = xmlPartenza.FindChild(sBuf)
        Return xmlbuf
    End Function
    ''' <summary>
    ''' Copies by serializing xmlsrc with GetXml and parsing the text into a fresh UTF-8 node.
    ''' xmlDest therefore receives its own copy, appended as its last child, while xmlsrc stays
    ''' where it is. The function returns True in every case, including a Nothing source, where
    ''' nothing is added.
    ''' </summary>
    Public Function XMLCopyTree(ByRef xmlsrc As Chilkat.Xml, ByRef xmlDest As Chilkat.Xml) As Boolean
        Dim xmlTmp As New Chilkat.Xml
        xmlTmp.Encoding = "UTF-8"
        If Not (xmlsrc Is Nothing) Then
            xmlTmp.LoadXml(xmlsrc.GetXml)
            xmlDest.AddChildTree(xmlTmp)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Replaces the whole content of xmlDest with a copy of xmlsrc, going through a parsed
    ''' temporary. xmlDest is cleared before the Nothing check, so a Nothing source leaves it empty
    ''' and returns False.
    ''' </summary>
    Public Function XMLCopyTreeM(ByRef xmlsrc As Chilkat.Xml, ByRef xmlDest As Chilkat.Xml) As Boolean
        Dim xmlTmp As New Chilkat.Xml

        xmlDest.Clear()
        If Not (xmlsrc Is Nothing) Then
            xmlTmp.LoadXml(xmlsrc.GetXml)
            xmlDest.LoadXml(xmlTmp.GetXml)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Appends a parsed copy of every child of xmlsrc to xmlDest, in order, leaving out xmlsrc's
    ''' own tag. Returns True when at least one child was copied. When either node is Nothing or
    ''' xmlsrc has no children, the function reaches its end without Return and gives False.
    ''' </summary>
    Public Function XMLCopyChildTree(ByRef xmlsrc As Chilkat.Xml, ByRef xmlDest As Chilkat.Xml) As Boolean
        Dim xchild As Xml
        Dim xmlTmp As New Chilkat.Xml

        If Not (xmlsrc Is Nothing Or xmlDest Is Nothing) Then
            If xmlsrc.NumChildren > 0 Then
                xchild = xmlsrc.FirstChild

                Do While Not xchild Is Nothing
                    xmlTmp.LoadXml(xchild.GetXml)
                    xmlDest.AddChildTree(xmlTmp)
                    xchild = xchild.NextSibling
                Loop
                Return True
            End If
        End If
        xmlTmp = Nothing
    End Function
    ''' <summary>
    ''' Zero-based position of xNode among its parent's children, counted over the siblings before
    ''' it, as the child indexes of NewChildBefore and NewChildAfter count. Nothing gives -1.
    ''' </summary>
    Public Function XMLEnumerateChild(ByVal xNode As Xml) As Integer
        Dim pos As Integer = -1
        Do While xNode IsNot Nothing
            pos += 1
            xNode = xNode.PreviousSibling
        Loop
        Return pos
    End Function
    ''' <summary>
    ''' Adds up all attribute values of pXML through LoadNum, however many there are; for the
    ''' twelve-month nodes written by XMLSaveArray12N this is the yearly total. Return Nothing in a
    ''' Double function gives 0 for a missing node.
    ''' </summary>
    Public Function XMLSumArrayOfAttributes(ByRef pXML As Xml) As Double
        If pXML Is Nothing Then Return Nothing

        Dim i As Long

        Dim total As Double

        total = 0
        For i = 0 To pXML.NumAttributes - 1
            total = total + LoadNum(pXML.GetAttributeValue(i))
        Next
        Return total
    End Function

    ''' <summary>
    ''' Moves xNode0 one place among the children of xmlPadre: up for a negative offset, down
    ''' otherwise, so only the sign of offset matters. The position n is found by matching the guid
    ''' attribute, so guids must be unique among the siblings. Example with children A,B,C,D and C
    ''' moved (n = 2): removal leaves A,B,D; moving up inserts before index 1, giving A,C,B,D;
    ''' moving down inserts after index 2, giving A,B,D,C.
    ''' </summary>
    Public Sub XMLSpostaTree(xNode0 As Xml, ByRef xmlPadre As Xml, offset As Integer)
        Dim xNode As Xml
        Dim sguid As String
        sguid = xNode0.GetAttrValue("guid")
        Dim n As Integer = 0
        xNode = xmlPadre.FirstChild
        Do While Not xNode Is Nothing
            If xNode.GetAttrValue("guid") = sguid Then Exit Do
            n = n + 1
            xNode = xNode.NextSibling
        Loop

        ' Removal comes before insertion, so indexes n-1 and n refer to the list without xNode0.
        ' That shift is what makes each branch move the node by exactly one place.
        xNode0.RemoveFromTree()
        If offset < 0 Then
            xmlPadre.InsertChildTreeBefore(n - 1, xNode0)
        Else
            xmlPadre.InsertChildTreeAfter(n, xNode0)
        End If
        xNode = Nothing

    End Sub
    ''' <summary>
    ''' Dati_Generali_ACS, with the four default constants, is created only when it is missing, so
    ''' values already edited are kept. Fabbisogno_ACS, by contrast, is appended on every call, so a
    ''' second call on the same node adds another one.
    ''' </summary>
    Public Sub CreaXMLGeneraleACS(ByVal xmlACS As Chilkat.Xml)
        'Verifico l'eventuale presenza dei dati generali
        Dim xmlTmp As Chilkat.Xml
        If Not xmlACS.HasChildWithTag("Dati_Generali_ACS") Then
            xmlTmp = xmlACS.NewChild("Dati_Generali_ACS", "")
            xmlTmp.NewChild("Massa_Volumica_Acqua", ACSMassaH2O)
            xmlTmp.NewChild("Calore_Specifico", ACSCaloreSpecH2O)
            xmlTmp.NewChild("Temperatura_Erogazione", ACSTempErogazione)
            xmlTmp.NewChild("Temperatura_Ingresso", ACSTempIngresso)
        End If
        xmlACS.NewChild("Fabbisogno_ACS", "")
    End Sub
    ''' <summary>
    ''' Walks the siblings from the first Categoria child and returns the Descrizione of the first
    ''' one whose Codice equals codCategoria. The comparison ignores case under Option Compare Text.
    ''' No match, an empty catalogue or any exception gives an empty string.
    ''' </summary>
    Public Function recuperaCategoriaMat(ByVal codCategoria As String) As String
        Dim xBuf As Chilkat.Xml
        Dim sRet As String
        sRet = ""
        Try
            If xmlCatMateriali.NumChildren > 0 Then
                xBuf = xmlCatMateriali.GetChildWithTag("Categoria")
                Do While Not xBuf Is Nothing
                    If xBuf.GetChildContent("Codice") = codCategoria Then
                        sRet = xBuf.GetChildContent("Descrizione")
                        Exit Do
                    End If
                    xBuf = xBuf.NextSibling
                Loop
                xBuf = Nothing
            End If
        Catch ex As Exception

        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' Only swaps commas for dots and does no number parsing. So "3,14" becomes "3.14", and
    ''' "1.234,5" becomes "1.234.5".
    ''' </summary>
    Public Function ReplaceCommastr(ByVal s As String) As String
        Return Replace(s, ",", ".",,, CompareMethod.Text)
    End Function
    ''' <summary>
    ''' Normalises a number for XML. The value goes through LoadNum, then the thousands separator
    ''' held in separatoreMigliaia is stripped and any comma is turned into a dot, so the written
    ''' text uses a dot as the decimal mark. Numeric arguments are converted to text with the
    ''' current culture before this runs.
    ''' </summary>
    Public Function ReplaceComma(ByVal s As String) As String

        s = LoadNum(s)
        s = s.Replace(separatoreMigliaia, "")
        Return Replace(s, ",", ".",,, CompareMethod.Text)
    End Function
    ''' <summary>
    ''' Appends a child named pTAG with twelve attributes named gMonthDesc(0..11), one per array
    ''' item in that order. A Nothing array writes "0" for every month. The array must have at least
    ''' twelve items. XMLLoadArrayByAttributes and XMLIncrementArrayByAttributes12 read these
    ''' attributes back by position.
    ''' </summary>
    Public Sub XMLSaveArray12N(ByRef xnode As Xml, ByVal pTAG As String, ByVal pArray As Double())
        Dim xchild As Chilkat.Xml
        Dim i As Integer
        xchild = xnode.NewChild(pTAG, vbNullString)
        If pArray Is Nothing Then
            For i = 0 To 11
                xchild.AddAttribute(gMonthDesc(i), "0")
            Next
            Exit Sub
        End If
        For i = 0 To 11
            xchild.AddAttribute(gMonthDesc(i), ReplaceComma(pArray(i)))
        Next
    End Sub
    ''' <summary>
    ''' Builds a year-month-day string from s: each part passes through AllineaCodice with widths 4,
    ''' 2 and 2, and the parts are joined by hyphens. Year, Month and Day parse s as a date, so s
    ''' must be a date the current culture can read. An empty s returns an empty string.
    ''' </summary>
    Public Function ConvertiDataPerXML(ByVal s As String) As String
        Dim sRet As String
        sRet = ""
        If s > "" Then
            sRet = AllineaCodice(Year(s), 4) & "-" & AllineaCodice(Month(s), 2) & "-" & AllineaCodice(Day(s), 2)
        End If
        Return sRet
    End Function
    ''' <summary>
    ''' Single-precision twin of XMLSaveArray12N, with the same attribute names and the same zero
    ''' filling.
    ''' </summary>
    Public Sub XMLSaveArray12NSng(ByRef xnode As Xml, ByVal pTAG As String, ByVal pArray As Single())
        Dim xchild As Chilkat.Xml
        Dim i As Integer
        xchild = xnode.NewChild(pTAG, vbNullString)
        If pArray Is Nothing Then
            For i = 0 To 11
                xchild.AddAttribute(gMonthDesc(i), "0")
            Next
            Exit Sub
        End If
        For i = 0 To 11
            xchild.AddAttribute(gMonthDesc(i), ReplaceComma(pArray(i)))
        Next
    End Sub
    ''' <summary>
    ''' Integer twin of XMLSaveArray12N, with the same attribute names and the same zero filling.
    ''' </summary>
    Public Sub XMLSaveArray12NInt(ByRef xnode As Xml, ByVal pTAG As String, ByVal pArray As Integer())
        Dim xchild As Chilkat.Xml
        Dim i As Integer
        xchild = xnode.NewChild(pTAG, vbNullString)
        If pArray Is Nothing Then
            For i = 0 To 11
                xchild.AddAttribute(gMonthDesc(i), "0")
            Next
            Exit Sub
        End If
        For i = 0 To 11
            xchild.AddAttribute(gMonthDesc(i), ReplaceComma(pArray(i)))
        Next
    End Sub

 
    ''' <summary>
    ''' Resets a node to an empty UTF-8 root with the given tag, ready to be filled again.
    ''' </summary>
    Public Sub clearXML(ByRef xxx As Chilkat.Xml, ByVal strTAG As String)
        xxx.Clear()
        xxx.Encoding = "UTF-8"
        xxx.Tag = strTAG
    End Sub

    ''' <summary>
    ''' Overwrites pArray(0..11) with the first twelve attribute values, by position;
    ''' XMLIncrementArrayByAttributes12 adds to the values instead. A Nothing node leaves the array
    ''' as it was.
    ''' </summary>
    Public Sub XMLLoadArrayByAttributes(ByRef pArray As Double(), ByRef pXML As Xml)
        If pXML Is Nothing Then Exit Sub

        Dim i As Integer
        For i = 0 To 12 - 1
            pArray(i) = LoadNum(pXML.GetAttributeValue(i))
        Next

    End Sub

    ''' <summary>
    ''' Seeds the project's energy carriers, but only when the project list is empty. Archive
    ''' entries whose id is "0" or "1" are copied in. Each copy is then marked as belonging to the
    ''' "Utente" archive and loses Tipo, CodiceAPE and PC_S. Returns True only when this seeding
    ''' ran; a Nothing list, or one that already has entries, gives False. Every archive entry needs
    ''' an id child, and every copy needs the four tags touched.
    ''' </summary>
    Public Function creaVettoriEnergeticiBaseInProgetto() As Boolean
        Dim i As Integer

        creaVettoriEnergeticiBaseInProgetto = False
        If xmlVettoriEnergeticiProgetto Is Nothing Then Exit Function

        If xmlVettoriEnergeticiProgetto.NumChildren <= 0 Then
            For i = 0 To xmlVettoriEnergeticiArchivio.NumChildren - 1
                If xmlVettoriEnergeticiArchivio.GetChild(i).FindChild("id").Content = "0" _
                Or
                xmlVettoriEnergeticiArchivio.GetChild(i).FindChild("id").Content = "1" Then
                    XMLCopyTree(xmlVettoriEnergeticiArchivio.GetChild(i), xmlVettoriEnergeticiProgetto)
                End If
            Next
            'Fase 2 :Rimuovo i tag non più utilizzati
            For i = 0 To xmlVettoriEnergeticiProgetto.NumChildren - 1
                ' The second pass runs over all project children, which at this point are only the
                ' copies just made, since the list was empty on entry.
                With xmlVettoriEnergeticiProgetto.GetChild(i)
                    .FindChild("Archivio").Content = "Utente"
                    .FindChild("Tipo").RemoveFromTree()
                    .FindChild("CodiceAPE").RemoveFromTree()
                    .FindChild("PC_S").RemoveFromTree()
                End With
            Next
            creaVettoriEnergeticiBaseInProgetto = True
        End If
    End Function
    ''' <summary>
    ''' Finds the Ambiente with guid Key under xmlA and gives it an empty skeleton: Dati_Generali,
    ''' Elementi with its five boundary groups, and Ventilazione. Nothing happens when no such
    ''' Ambiente is found.
    ''' </summary>
    Public Sub xmlAggiungiAmbiente(ByRef xmlA As Chilkat.Xml, Key As String)
        Dim xChild As Chilkat.Xml
        Dim xAmb As Chilkat.Xml

        xAmb = xmlA.SearchForAttribute(Nothing, "Ambiente", "guid", Key)
        If Not xAmb Is Nothing Then
            xAmb.NewChild("Dati_Generali", "")
            xChild = xAmb.NewChild("Elementi", "")
            xChild.NewChild("Esterno", "")
            xChild.NewChild("Terreno", "")
            xChild.NewChild("Non_Climatizzato", "")
            xChild.NewChild("Climatizzato", "")
            xChild.NewChild("Serra_Solare", "")
            xAmb.NewChild("Ventilazione", "")
        End If
        xAmb = Nothing
    End Sub


    ''' <summary>
    ''' Finds the Zona with guid Key under xmlZ and adds its skeleton. Descrizione starts as the
    ''' zone's id attribute. Dati_Generali|Zona_Climatizzata stores zonarisc as "True" or "False",
    ''' the value that SiamoInZonaNC reads back.
    ''' </summary>
    Public Sub xmlAggiungiZona(ByRef xmlZ As Chilkat.Xml, Key As String, zonarisc As Boolean)
        Dim xZona As Chilkat.Xml

        xZona = xmlZ.SearchForAttribute(Nothing, "Zona", "guid", Key)
        If Not xZona Is Nothing Then
            xZona.NewChild("Descrizione", xZona.GetAttrValue("id"))
            xZona.NewChild("Dati_Generali", "").NewChild("Zona_Climatizzata", IIf(zonarisc, "True", "False"))
            xZona.NewChild("Capacita_Termica", "")
            xZona.NewChild("Apporti_Termici_Interni", "")
            xZona.NewChild("Acqua_Calda_Sanitaria", "")
            xZona.NewChild("Ventilazione", "")
        End If
        xZona = Nothing

    End Sub
   
    ''' <summary>
    ''' Returns True when no other generation subsystem already uses Descrizione. It walks the
    ''' siblings from the first Sottosistema found in xmlRiscAcs_Generazione. The subsystem whose
    ''' guid is sguid is skipped, so a subsystem can keep its own description. The walk stops at the
    ''' first clash and returns False. A Nothing generation tree gives True, and each sibling needs
    ''' a Descrizione child.
    ''' </summary>
    Public Function xml_check_descrizioneGenerazione(ByVal Descrizione As String, sguid As String) As Boolean
        Dim bRet As Boolean

        Dim xSottosistema As Chilkat.Xml
        Dim i As Integer

        bRet = True

        i = 0
        If Not xmlRiscAcs_Generazione Is Nothing Then
            xSottosistema = xmlRiscAcs_Generazione.SearchForTag(Nothing, "Sottosistema")
            Do While Not xSottosistema Is Nothing
                If sguid <> xSottosistema.GetAttrValue("guid") Then
                    If Descrizione = xSottosistema.FindChild("Descrizione").Content Then
                        i = i + 1
                    End If
                End If
                If i > 0 Then
                    bRet = False
                    Exit Do
                End If
                xSottosistema = xSottosistema.NextSibling
            Loop
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Same check over the storage subsystems, but with no guid to skip, so every Sottosistema with
    ''' an equal Descrizione counts as a clash.
    ''' </summary>
    Public Function xml_check_descrizioneAccumulo(ByVal Descrizione As String) As Boolean
        Dim bRet As Boolean

        Dim xSottosistema As Chilkat.Xml
        Dim i As Integer

        bRet = True

        i = 0
        If Not xmlRiscAcs_Accumulo Is Nothing Then
            xSottosistema = xmlRiscAcs_Accumulo.SearchForTag(Nothing, "Sottosistema")
            Do While Not xSottosistema Is Nothing
                If Descrizione = xSottosistema.FindChild("Descrizione").Content Then
                    i = i + 1
                End If
                If i > 0 Then
                    bRet = False
                    Exit Do
                End If
                xSottosistema = xSottosistema.NextSibling
            Loop
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Returns True when Descrizione is unused among the ventilation ducts. Matches are counted
    ''' across the children of both Immissione and Estrazione, and any match gives False. A Nothing
    ''' xmlCanaliVentilazione, or a missing group, counts as no match.
    ''' </summary>
    Public Function xml_check_descrizioneUnivoca(ByVal Descrizione As String) As Boolean
        Dim bRet As Boolean

        Dim xCanali As Chilkat.Xml
        Dim xCanale As Chilkat.Xml
        Dim i As Integer

        bRet = True

        i = 0
        If Not xmlCanaliVentilazione Is Nothing Then
            xCanali = xmlCanaliVentilazione.GetChildWithTag("Immissione")
            If Not xCanali Is Nothing Then
                If xCanali.NumChildren > 0 Then
                    xCanale = xCanali.FirstChild
                    Do While Not xCanale Is Nothing
                        If Descrizione = xCanale.GetChildContent("Descrizione") Then
                            i = i + 1
                        End If
                        xCanale = xCanale.NextSibling
                    Loop
                End If
            End If

            xCanali = xmlCanaliVentilazione.GetChildWithTag("Estrazione")
            If Not xCanali Is Nothing Then
                If xCanali.NumChildren > 0 Then
                    xCanale = xCanali.FirstChild
                    Do While Not xCanale Is Nothing
                        If Descrizione = xCanale.FindChild("Descrizione").Content Then
                            i = i + 1
                        End If
                        xCanale = xCanale.NextSibling
                    Loop
                End If
            End If

            If i > 0 Then
                bRet = False
            End If
        End If
        Return bRet
    End Function
    ''' <summary>
    ''' Builds the default structure of a new project under xmlImpianti and points the module's
    ''' references at it. Two Edificio nodes are added. The first gets a fresh guid, one Zona and
    ''' one Ambiente. The second holds only an empty Zone list and takes ACSMassaH2O as its guid,
    ''' the marker SiamoInZonaNC and the RiordinaXml routines use for the building of non-climatized
    ''' zones.
    ''' </summary>
    Public Sub popolaXmlImpianto(ByRef xmlImpianti As Chilkat.Xml)
        Dim Key As String
        With xmlImpianti
            xmlImpianto = .NewChild("Edificio", "")
            With xmlImpianto
                Key = getGUID()
                .AddAttribute("guid", Key)
                .AddAttribute("id", "Nuovo edificio")

            End With

            'aggiungo una zona e un ambiente di default
            Dim xZona As Chilkat.Xml
            Dim xAmb As Chilkat.Xml

            xZona = xmlImpianto.NewChild("Zone", "").NewChild("Zona", "")
            Key = getGUID()
            ' The guid is set before xmlAggiungiZona runs, because that routine locates the zone
            ' by tag and by this guid.
            With xZona
                .AddAttribute("guid", Key)
                .AddAttribute("id", "Nuova zona")
            End With
            xmlAggiungiZona(xZona, Key, True)
            xAmb = xZona.NewChild("Ambienti", "").NewChild("Ambiente", "")
            Key = getGUID()
            ' Same order for the Ambiente: its guid attribute must exist before
            ' xmlAggiungiAmbiente searches for it.
            With xAmb
                .AddAttribute("guid", Key)
                .AddAttribute("id", "Nuovo ambiente")
            End With
            xmlAggiungiAmbiente(xAmb, Key)

            ' xmlZone is taken from the first building's Zone list, not from the second
            ' building's.
            xmlZone = XMLPointerToPath(xmlImpianto, "Zone")

            xmlImpiantoNC = .NewChild("Edificio", "")
            With xmlImpiantoNC
                Key = ACSMassaH2O
                .AddAttribute("guid", Key)
                .AddAttribute("id", "Zone non climatizzate")
            End With
            xmlZoneNC = xmlImpiantoNC.NewChild("Zone", "")
        End With
    End Sub
    ''' <summary>
    ''' Config is rebuilt from scratch each time, and the separators recorded are those of the
    ''' current culture.
    ''' </summary>
    Public Sub xml_write_config(ByRef xmlP As Chilkat.Xml)
        Dim xN As Chilkat.Xml

        ' An existing Config node is reused and emptied rather than replaced, so it keeps its
        ' position among xmlP's children.
        xN = XMLPointerToPath(xmlP, "Config")
        If xN Is Nothing Then
            xN = xmlP.NewChild("Config", "")
        Else
            xN.RemoveAllChildren()
        End If

        xN.NewChild("Version", "IXDEZA " & version)
        xN.NewChild("DB_Version", "3.1")
        xN.NewChild("Number-Grouping-Separator", System.Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator)
        xN.NewChild("Decimal-Separator", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
        ' UserName comes from the license tree's Software|UserName and is Nothing when the license
        ' tree lacks that entry.
        xN.NewChild("UserName", XMLValueFromPath(xmlLicense, "Software|UserName"))
        ' Now is turned into text using the current culture's date format.
        xN.NewChild("TimeStamp", Now)
        xN.NewChild("Certificato_Software", CERTIFICATO_SOFTWARE)
        xN = Nothing

    End Sub

    ''' <summary>
    ''' Writes the professional data held in dati into a Dati_Progettista node under xmlP, which may
    ''' be a project tree or the list xmlProfessionisti. For a project tree, the user is asked
    ''' before data with an empty or different GUID overwrites what is there; answering No leaves
    ''' xmlP untouched. The target node is emptied and rebuilt, so every field is rewritten from
    ''' dati.
    ''' </summary>
    Public Sub xml_write_dati_progettista(ByRef xmlP As Chilkat.Xml, dati As datiProgettista, bOpzioni As Boolean)
        Dim xN As Chilkat.Xml
        Dim xN2 As Chilkat.Xml

        Dim bSostituisci As Boolean
        bSostituisci = False

        Dim sGuid As String

        ' The list of professionals (xmlProfessionisti) holds one node per GUID: there a new GUID adds a
        ' node, without the question and without taking over the first one.
        If dati.guid = "" Then
            ' An empty GUID always raises the question, even when xmlP is the professionals list.
            bSostituisci = True
        ElseIf xmlP IsNot xmlProfessionisti Then
            xN = XMLPointerToPath(xmlP, "Dati_Progettista")
            If Not xN Is Nothing Then
                ' A Dati_Progettista without a GUID attribute also counts as different. With no
                ' Dati_Progettista at all there is nothing to replace, so no question is asked.
                If Not xN.GetAttrValue("GUID") Is Nothing Then
                    sGuid = xN.GetAttrValue("GUID")
                    If dati.guid <> sGuid Then
                        bSostituisci = True
                    End If
                Else
                    bSostituisci = True
                End If
            End If
        End If

        If bSostituisci Then
            If MsgBox("Nel progetto sono già impostati i dati del professionista diversi da quello indicato come preferito nel programma. " +
                      "Vuoi sostituire i dati del progettista con quelli indicato come preferito?", MsgBoxStyle.YesNo Or MsgBoxStyle.Information) = MsgBoxResult.No Then
                Exit Sub
            End If
        End If

        If dati.guid = "" Then
            xN = XMLPointerToPath(xmlP, "Dati_Progettista")
        Else
            ' When a GUID is given, the target is chosen by that GUID. In a project tree with no
            ' node carrying it, the single Dati_Progettista is reused, so a project keeps one such
            ' node. In xmlProfessionisti, a new GUID instead leads to a new node below.
            xN = xmlP.GetChildWithAttr("Dati_Progettista", "GUID", dati.guid)
            If xN Is Nothing AndAlso xmlP IsNot xmlProfessionisti Then
                xN = XMLPointerToPath(xmlP, "Dati_Progettista")
            End If
        End If

        ' A reused node keeps its place and only has its attributes updated; a new node is
        ' appended.
        If Not xN Is Nothing Then
            xN.RemoveAllChildren()
            xN.UpdateAttribute("GUID", dati.guid)
            xN.UpdateAttribute("Code", dati.codice)
            xN.UpdateAttribute("Pref", dati.bPref.ToString)
        Else
            xN = xmlP.NewChild("Dati_Progettista", "")
            xN.AddAttribute("GUID", dati.guid)
            xN.AddAttribute("Code", dati.codice)
            xN.AddAttribute("Pref", dati.bPref.ToString)
        End If

        With dati

            xN2 = xN.NewChild("Soggetto_Certificatore", "")
            ' Codice holds the certifier category index, and at most one of the four flags is
            ' "True". Example: index 2 marks only Certificatore_Energy_Manager, while an index
            ' outside 0..3 leaves all four "False".
            With xN2.NewChild("Categoria", "")
                .NewChild("Codice", dati.sogCertCertificatoreIndex)
                .NewChild("Descrizione", dati.sogCertCertificatoreDesc)
                .NewChild("Certificatore_Ente_Pubblico", IIf(dati.sogCertCertificatoreIndex = 0, "True", "False"))
                .NewChild("Certificatore_Tecnico_Abilitato", IIf(dati.sogCertCertificatoreIndex = 1, "True", "False"))
                .NewChild("Certificatore_Energy_Manager", IIf(dati.sogCertCertificatoreIndex = 2, "True", "False"))
                .NewChild("Certificatore_Organismo_Societa", IIf(dati.sogCertCertificatoreIndex = 3, "True", "False"))
            End With
            xN2.NewChild("Nome", dati.sogCertNome)
            xN2.NewChild("Cognome", dati.sogCertCognome)
            xN2.NewChild("Denominazione", dati.sogCertDenominazione)
            xN2.NewChild("Indirizzo", dati.sogCertIndirizzo)
            xN2.NewChild("Telefono_Email", dati.sogCertTelefono)
            xN2.NewChild("Email", dati.sogCertEmail)
            xN2.NewChild("Titolo", dati.sogCertTitolo)
            xN2.NewChild("Ordine_Iscrizione", dati.sogCertOrdine)

            Dim xn3 As Chilkat.Xml
            Dim xTesto As Chilkat.Xml
            Dim stmp As String
            xn3 = xN2.NewChild("Dichiarazione_Indipendenza", vbNullString)
            xn3.NewChild("Codice", dati.sogCertDichIndex)
            ' The declaration text is looked up in the requirement tables as the Testo node whose
            ' id equals the chosen index. When none matches, Descrizione gets stmp, which is still
            ' Nothing.
            xTesto = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Dichiarazione_Indipendenza")
            xTesto = xTesto.SearchForAttribute(xTesto, "Testo", "id", dati.sogCertDichIndex)
            If Not xTesto Is Nothing Then
                stmp = xTesto.Content
            End If
            xn3.NewChild("Descrizione", stmp)

            ' The second declaration is written only when bOpzioni is False. Its description is
            ' kept only for an index above -1; otherwise Descrizione gets Nothing.
            If Not bOpzioni Then
                xn3 = xN2.NewChild("Dichiarazione_Indipendenza_2", vbNullString)
                xn3.NewChild("Codice", dati.sogCertDich2Index)
                stmp = Nothing
                If dati.sogCertDich2Index > -1 Then
                    stmp = dati.sogCertDich2Desc
                End If
                xn3.NewChild("Descrizione", stmp)
            End If
            xN2.NewChild("Informazioni_Aggiuntive", dati.sogCertInfo)
            xTesto = Nothing

            xN2 = xN.NewChild("Tecnico_Abilitato", "")
            xN2.NewChild("Nome", dati.tecnAbilNome)
            xN2.NewChild("Indirizzo", dati.tecnAbilIndirizzo)
            xN2.NewChild("Telefono_Email", dati.tecnAbilTelefono)
            xN2.NewChild("Email", dati.tecnAbilEmail)
            xN2.NewChild("Titolo", dati.tecnAbilTitolo)
            xN2.NewChild("Ordine_Iscrizione", dati.tecnAbilOrdine)
            xN2.NewChild("Ruolo_Rispetto_Edificio", dati.tecnAbilRuolo)
        End With
        xN = Nothing
        xN2 = Nothing
    End Sub

    ''' <summary>
    ''' Reads a Dati_Progettista back into a new datiProgettista, choosing the node as the writer
    ''' does: the single node when guid is empty, otherwise the one with that GUID attribute. Fields
    ''' whose nodes are missing keep datiProgettista's defaults, so an unknown GUID returns an
    ''' object holding only defaults.
    ''' </summary>
    Public Function xml_read_dati_progettista(ByVal xmlP As Chilkat.Xml, guid As String) As datiProgettista
        Dim xN As Chilkat.Xml
        Dim xN2 As Chilkat.Xml
        Dim xN3 As Chilkat.Xml

        Dim dati As New datiProgettista
        If guid = "" Then
            xN = XMLPointerToPath(xmlP, "Dati_Progettista")
        Else
            xN = xmlP.GetChildWithAttr("Dati_Progettista", "GUID", guid)
        End If
        If Not xN Is Nothing Then
            'Guid
            If xN.HasAttribute("GUID") Then
                ' GUID, Code and Pref are read only together, and only when the GUID attribute
                ' exists.
                dati.guid = xN.GetAttrValue("GUID")
                dati.codice = xN.GetAttrValue("Code")
                dati.bPref = LoadBool(xN.GetAttrValue("Pref"))
            End If

            xN2 = xN.FindChild("Soggetto_Certificatore")
            If Not xN2 Is Nothing Then
                xN3 = xN2.FindChild("Categoria")
                If Not xN3 Is Nothing Then
                    Dim stmp As String
                    stmp = xN3.GetChildContent("Descrizione")
                    ' Codice is converted to the index field's type on assignment. Descrizione
                    ' replaces the default only when it is not empty.
                    dati.sogCertCertificatoreIndex = xN3.GetChildContent("Codice")
                    If stmp <> "" Then
                        dati.sogCertCertificatoreDesc = stmp
                    End If
                End If
                dati.sogCertNome = xN2.GetChildContent("Nome")
                dati.sogCertCognome = xN2.GetChildContent("Cognome")
                dati.sogCertDenominazione = xN2.GetChildContent("Denominazione")
                dati.sogCertIndirizzo = xN2.GetChildContent("Indirizzo")
                dati.sogCertTelefono = xN2.GetChildContent("Telefono_Email")
                dati.sogCertEmail = xN2.GetChildContent("Email")
                dati.sogCertTitolo = xN2.GetChildContent("Titolo")
                dati.sogCertOrdine = xN2.GetChildContent("Ordine_Iscrizione")
                xN3 = xN2.FindChild("Dichiarazione_Indipendenza")
                If Not xN3 Is Nothing Then
                    dati.sogCertDichIndex = xN3.GetChildContent("Codice")
                End If

                xN3 = xN2.FindChild("Dichiarazione_Indipendenza_2")
                If Not xN3 Is Nothing Then
                    dati.sogCertDich2Index = xN3.GetChildContent("Codice")
                    dati.sogCertDich2Desc = xN3.GetChildContent("Descrizione")
                End If
                dati.sogCertInfo = xN2.GetChildContent("Informazioni_Aggiuntive")

            End If

            xN2 = xN.FindChild("Tecnico_Abilitato")
            If Not xN2 Is Nothing Then
                dati.tecnAbilNome = xN2.GetChildContent("Nome")
                dati.tecnAbilIndirizzo = xN2.GetChildContent("Indirizzo")
                dati.tecnAbilTelefono = xN2.GetChildContent("Telefono_Email")
                dati.tecnAbilEmail = xN2.GetChildContent("Email")
                dati.tecnAbilTitolo = xN2.GetChildContent("Titolo")
                dati.tecnAbilOrdine = xN2.GetChildContent("Ordine_Iscrizione")
                dati.tecnAbilRuolo = xN2.GetChildContent("Ruolo_Rispetto_Edificio")
            End If
        End If
        xN = Nothing
        xN2 = Nothing
        xN3 = Nothing
        Return dati
    End Function


    ''' <summary>
    ''' Maps Config|Tipo_Di_Calcolo to the marker kept in common.tipoCalcolo: "Invernale" to
    ''' "&lt;i&gt;", "Estivo" to "&lt;e&gt;", and "Invernale/Estivo" to "&lt;i&gt; &lt;e&gt;".
    ''' Anything else, including an empty or missing entry, maps to "&lt;&gt;". Without a Config
    ''' node, common.tipoCalcolo keeps its previous value. Comparisons ignore case under Option
    ''' Compare Text.
    ''' </summary>
    Public Sub xml_read_tipocalcolo(ByVal xmlP As Chilkat.Xml)
        Dim xN As New Chilkat.Xml
        Dim stmp As String

        xN = xmlP.SearchForTag(Nothing, "Config")
        If Not xN Is Nothing Then
            stmp = xN.GetChildContent("Tipo_Di_Calcolo")
            If stmp = "Invernale" Then
                common.tipoCalcolo = "<i>"
            ElseIf stmp = "Estivo" Then
                common.tipoCalcolo = "<e>"
            ElseIf stmp = "Invernale/Estivo" Then
                common.tipoCalcolo = "<i> <e>"
            Else
                common.tipoCalcolo = "<>"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverse mapping of xml_read_tipocalcolo. NewChild appends, so each call adds another
    ''' Tipo_Di_Calcolo; xml_write_config empties Config first, which leaves a single entry when it
    ''' runs beforehand. A marker outside the four known ones writes nothing.
    ''' </summary>
    Public Sub xml_write_tipocalcolo(ByRef xmlP As Chilkat.Xml)
        Dim xN As New Chilkat.Xml
        Dim stmp As String

        xN = xmlP.SearchForTag(Nothing, "Config")
        If Not xN Is Nothing Then
            stmp = common.tipoCalcolo

            Select Case stmp
                Case "<>"
                    xN.NewChild("Tipo_Di_Calcolo", "")
                Case "<i>"
                    xN.NewChild("Tipo_Di_Calcolo", "Invernale")
                Case "<e>"
                    xN.NewChild("Tipo_Di_Calcolo", "Estivo")
                Case "<i> <e>"
                    xN.NewChild("Tipo_Di_Calcolo", "Invernale/Estivo")
            End Select

        End If
        xN = Nothing
    End Sub

    ''' <summary>
    ''' Maps the two-letter component code to its description, ignoring case. Any other code returns
    ''' Nothing.
    ''' </summary>
    Public Function DecodificaTipoComponente(sigla_componente As String) As String
        Dim sRet As String
        Select Case UCase(sigla_componente)
            Case "OP"
                sRet = "Opaco"
            Case "TR"
                sRet = "Trasparente"
            Case "PT"
                sRet = "Ponte termico"
            Case "PV"
                sRet = "Pavimento su terreno"
        End Select
        Return sRet
    End Function

    ''' <summary>
    ''' Returns True when the building's Dati_Generali|Fabbisogno_ACS content is "True", compared
    ''' without case under Option Compare Text. A missing node gives False. With xmlImpianto
    ''' Nothing, the function ends without Return and also yields False.
    ''' </summary>
    Public Function RecuperaACSEdificio() As Boolean
        Dim bRet As Boolean
        Dim xmlBuf As Chilkat.Xml
        bRet = False
        If Not xmlImpianto Is Nothing Then
            xmlBuf = xmlImpianto.GetChildWithTag("Dati_Generali")
            If Not xmlBuf Is Nothing Then
                If xmlBuf.HasChildWithTag("Fabbisogno_ACS") Then
                    bRet = IIf(xmlBuf.FindChild("Fabbisogno_ACS").Content = "True", True, False)
                End If
            End If
            xmlBuf = Nothing
            Return bRet
        End If
    End Function

    ''' <summary>
    ''' Same reading for Dati_Generali|Apporti_Termici_Interni, with the same False results for
    ''' missing nodes.
    ''' </summary>
    Public Function RecuperaApportiEdificio() As Boolean
        Dim bRet As Boolean
        Dim xmlBuf As Chilkat.Xml
        bRet = False
        If Not xmlImpianto Is Nothing Then
            xmlBuf = xmlImpianto.GetChildWithTag("Dati_Generali")
            If Not xmlBuf Is Nothing Then
                If xmlBuf.HasChildWithTag("Apporti_Termici_Interni") Then
                    bRet = IIf(xmlBuf.FindChild("Apporti_Termici_Interni").Content = "True", True, False)
                End If
            End If
            xmlBuf = Nothing
            Return bRet
        End If
    End Function
    ''' <summary>
    ''' Reads the region code from the project's Dati_Climatici, or returns "" when that node is
    ''' missing.
    ''' </summary>
    Public Function RecuperaCodiceRegione() As String
        Dim xmlBuf As Chilkat.Xml

        Dim sRegione As String
        sRegione = ""
        xmlBuf = xmlProgetto.FindChild("Dati_Climatici")
        If Not (xmlBuf Is Nothing) Then
            sRegione = xmlBuf.GetChildContent("Codice_Regione")
        End If
        xmlBuf = Nothing

        Return sRegione
    End Function

    ''' <summary>
    ''' Looks for the intended-use code at three levels in turn: environment (xmlAmbiente), then
    ''' zone (xmlzona), then building (xmlImpianto). It moves on only while the result is -1. Codes
    ''' are stored from 1, so 1 is subtracted; for example, "5" gives 4. When the code at a level is
    ''' "1" and Collegi is "True" at that same level, the result is 99 instead of 0.
    ''' </summary>
    Public Function RecuperaDestinazioneUso() As Integer
        Dim iDest As Integer
        ' in Xml la dest d'uso è da 1 a XX quindi dovrò togliere 1 al valore letto nel file xml
        iDest = LoadNum(XMLValueFromPath(xmlAmbiente, "Dati_Generali|Destinazione_Uso|Codice")) - 1
        'se è zero potrei anche essermi spostato nel caso dei caselli autostradali
        If iDest = 0 Then
            If XMLValueFromPath(xmlAmbiente, "Dati_Generali|Destinazione_Uso|Collegi") = "True" Then
                iDest = 99
            End If
        End If

        If iDest = -1 Then  'non ho trovato la destinazione a livello di ambiente guardo quella di zona
            iDest = LoadNum(XMLValueFromPath(xmlzona, "Dati_Generali|Destinazione_Uso|Codice")) - 1
            If iDest = 0 Then
                'se è zero potrei anche essermi spostato nel caso dei caselli autostradali
                If XMLValueFromPath(xmlzona, "Dati_Generali|Destinazione_Uso|Collegi") = "True" Then
                    iDest = 99
                End If
            End If
        End If

        If iDest = -1 Then  'non ho trovato la destinazione a livello di zona ho guardo quella edificio
            iDest = LoadNum(XMLValueFromPath(xmlImpianto, "Dati_Generali|Destinazione_Uso|Codice")) - 1
            If iDest = 0 Then
                'se è zero potrei anche essermi spostato nel caso dei caselli autostradali
                If XMLValueFromPath(xmlImpianto, "Dati_Generali|Destinazione_Uso|Collegi") = "True" Then
                    iDest = 99
                End If
            End If
        End If

        Return iDest
    End Function

    ''' <summary>
    ''' Reads the zone-level ventilation type, shifted down by one as in RecuperaDestinazioneUso,
    ''' with no fallback to other levels.
    ''' </summary>
    Public Function RecuperaTipoVentilazione() As Integer
        Dim iDest As Integer
        iDest = LoadNum(XMLValueFromPath(xmlzona, "Ventilazione|Tipo_Ventilazione|Codice")) - 1
        Return iDest
    End Function

    ''' <summary>
    ''' Decides whether a zone counts as non-climatized. Nothing counts as non-climatized, and so
    ''' does Zona_Climatizzata "False"; any other non-empty value does not. When the flag is empty,
    ''' the zone is judged by its building: Zona sits under Zone under Edificio, so two GetParent
    ''' calls reach the Edificio, whose ACSMassaH2O guid marks the non-climatized building.
    ''' </summary>
    Public Function SiamoInZonaNC(xmlZ As Chilkat.Xml) As Boolean
        If xmlZ Is Nothing Then Return True

        If XMLValueFromPath(xmlZ, "Dati_Generali|Zona_Climatizzata") = "" Then
            If xmlZ.GetParent.GetParent.GetAttrValue("guid") = ACSMassaH2O Then
                Return True
            Else
                Return False
            End If
        ElseIf XMLValueFromPath(xmlZ, "Dati_Generali|Zona_Climatizzata") = "False" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns the guid of the non-climatized zone whose id attribute equals descr. It first
    ''' refreshes the global xmlZoneNC from xmlImpiantoNC. "---" means that building has no Zone
    ''' list, and Nothing means no zone has that id.
    ''' </summary>
    Public Function GuidDaSerraSolare(ByVal descr As String) As String
        Dim xb As Chilkat.Xml

        xmlZoneNC = XMLPointerToPath(xmlImpiantoNC, "Zone")
        If xmlZoneNC Is Nothing Then
            Return "---"
        End If
        xb = xmlZoneNC.SearchForAttribute(Nothing, "Zona", "id", descr)
        If Not xb Is Nothing Then
            Return xb.GetAttrValue("guid")
        End If
        xb = Nothing
    End Function

    ''' <summary>
    ''' Refills cbo with the descriptions of the project's energy carriers, skipping entries whose
    ''' id is "*99*". If the previously selected item is still present, it is selected again.
    ''' </summary>
    Public Sub popolaComboVettore(ByRef cbo As System.Windows.Controls.ComboBox)
        Dim xmlTmp As Chilkat.Xml
        Dim selVal As String
        selVal = Nothing
        If cbo.SelectedIndex <> -1 Then
            selVal = cbo.SelectedValue
        End If
        cbo.Items.Clear()
        If Not xmlVettoriEnergeticiProgetto Is Nothing Then
            ' GetSelf gives a separate Chilkat.Xml on the same node. FirstChild2 and NextSibling2
            ' move the object they are called on, so using this copy leaves the shared
            ' xmlVettoriEnergeticiProgetto at the list root.
            xmlTmp = xmlVettoriEnergeticiProgetto.GetSelf

            If xmlTmp.NumChildren > 0 Then
                xmlTmp.FirstChild2()
                Do While Not xmlTmp Is Nothing
                    If Not xmlTmp.FindChild("id").Content = "*99*" Then
                        cbo.Items.Add(xmlTmp.FindChild("Descrizione").Content)
                        If xmlTmp.FindChild("Descrizione").Content = selVal Then
                            cbo.SelectedIndex = cbo.Items.Count - 1
                        End If
                    End If
                    ' NextSibling2 returns False past the last entry, and clearing xmlTmp then
                    ' ends the loop.
                    If xmlTmp.NextSibling2() = False Then
                        xmlTmp = Nothing
                    End If
                Loop
            End If

            xmlTmp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the Stato content of the Vettore_Energetico whose guid is codice, or Nothing when
    ''' none is found.
    ''' </summary>
    Public Function getStatoAggregazioneVettoreEnergetico(ByVal codice As String) As String
        Dim xB As Chilkat.Xml
        Dim s As String
        s = Nothing
        xB = xmlVettoriEnergeticiProgetto
        xB = xmlVettoriEnergeticiProgetto.SearchForAttribute(xB, "Vettore_Energetico", "guid", codice)
        If Not xB Is Nothing Then
            s = xB.FindChild("Stato").Content
        End If
        xB = Nothing
        getStatoAggregazioneVettoreEnergetico = s
    End Function


    ''' <summary>
    ''' Writes a Vettore_Energetico block into xDest for the carrier whose Descrizione equals
    ''' codice, copying its id as Codice along with its factors and units. The first search must
    ''' succeed, because its parent's id is read straight away. When the second search, by id, finds
    ''' nothing, the block is written with an empty description, id192 "*99*" and zero factors.
    ''' </summary>
    Public Sub xml_write_xVettoreEnergetico(ByVal codice As String, ByVal xDest As Chilkat.Xml)
        Dim xB As Chilkat.Xml
        Dim xC As Chilkat.Xml
        Dim sCod As String

        xB = xmlVettoriEnergeticiProgetto.SearchForContent(xmlVettoriEnergeticiProgetto, "Descrizione", codice)

        sCod = xB.GetParent.FindChild("id").Content
        xC = xDest.NewChild("Vettore_Energetico", vbNullString)
        With xC.NewChild("Tipo_Combustibile", vbNullString)
            .NewChild("Codice", sCod)
            ' The search by id restarts from a GetSelf copy. GetParent2 then moves that copy from
            ' the id node up to its carrier, whose children are read below.
            xB = xmlVettoriEnergeticiProgetto.GetSelf
            xB = xmlVettoriEnergeticiProgetto.SearchForContent(xB, "id", sCod)
            If Not xB Is Nothing Then
                xB.GetParent2()
                .NewChild("Descrizione", xB.FindChild("Descrizione").Content)
                .NewChild("id192", xB.FindChild("id192").Content)
                xC.NewChild("Fattore_Conversione_Energia_Primaria", xB.FindChild("FPNREN").Content)
                xC.NewChild("Fattore_Conversione_Energia_Primaria_Rinnovabile", xB.FindChild("FPREN").Content)
                xC.NewChild("Fattore_Emissione_CO2_Eq", xB.FindChild("FECO2").Content)
                xC.NewChild("Unita_Misura", xB.FindChild("UM").Content)
                xC.NewChild("Potere_Calorifico_Inferiore", xB.FindChild("PC_I").Content)
            Else
                .NewChild("Descrizione", vbNullString)
                .NewChild("id192", "*99*")
                xC.NewChild("Fattore_Conversione_Energia_Primaria", "0")
                xC.NewChild("Fattore_Conversione_Energia_Primaria_Rinnovabile", "0")
                xC.NewChild("Fattore_Emissione_CO2_Eq", "0")
                xC.NewChild("Unita_Misura", vbNullString)
                xC.NewChild("Potere_Calorifico_Inferiore", "0")
            End If
        End With
        xC = Nothing
        xB = Nothing

    End Sub

    ''' <summary>
    ''' Refills the primary-circuit combo with "(assente)" first, then one Descrizione per child of
    ''' xmlRiscAcs_CircuitoPrimario, in order. It then tries to restore the previous selection by
    ''' value; when nothing ends up selected, index 0, "(assente)", is chosen.
    ''' </summary>
    Public Sub RefreshComboCircuitoGenerazione(ByRef oCombo As System.Windows.Controls.ComboBox)
        Dim xmlBuf As Chilkat.Xml
        Dim ival As String
        ival = Nothing
        If oCombo.SelectedIndex <> -1 Then
            ival = oCombo.SelectedValue
        End If

        oCombo.Items.Clear()
        oCombo.Items.Add("(assente)")

        If Not xmlRiscAcs_CircuitoPrimario Is Nothing Then
            Dim i As Integer
            Dim xSottosistema As Chilkat.Xml
            For i = 0 To xmlRiscAcs_CircuitoPrimario.NumChildren - 1
                xSottosistema = xmlRiscAcs_CircuitoPrimario.GetChild(i)
                oCombo.Items.Add(xSottosistema.FindChild("Descrizione").Content)
            Next
            oCombo.SelectedValue = ival
        End If
        If oCombo.SelectedIndex < 0 Then
            oCombo.SelectedIndex = 0
        End If
        xmlBuf = Nothing
    End Sub
    ''' <summary>
    ''' Rebuilds xmlAPEStampa so that its APE_Stampa entries follow the project's order. Each
    ''' building comes first, except the one marked with the ACSMassaH2O guid, followed by its zones
    ''' whose Dati_Generali|Classificazione is "True". Entries are matched by guid against a parsed
    ''' copy of the current tree, and entries matching no building or classified zone are not
    ''' carried over. The result replaces xmlAPEStampa through LoadXml only at the end.
    ''' </summary>
    Public Sub RiordinaXmlAPE()
        Dim xmApeStampaZone As New Chilkat.Xml
        Dim xmApeStampaEdifici As Chilkat.Xml
        Dim xbPunto As Chilkat.Xml
        Dim xbZone As Chilkat.Xml
        Dim sguidZ As String
        Dim sguidE As String
        Dim tmp As String

        xmApeStampaZone.LoadXml(xmlAPEStampa.GetXml)
        xmApeStampaEdifici = New Chilkat.Xml
        xmApeStampaEdifici.Tag = "Elaborati"
        xbPunto = XMLPointerToPath(xmlProgetto, "Edifici").FirstChild()
        While Not xbPunto Is Nothing
            If xbPunto.GetAttrValue("guid") <> ACSMassaH2O Then
                sguidE = xbPunto.GetAttrValue("guid")
                tmp = xbPunto.GetAttrValue("id")
                xmApeStampaEdifici.AddChildTree(xmApeStampaZone.GetChildWithAttr("APE_Stampa", "guid", sguidE))

                ' Without regularPROVersion, the outer loop stops right after the first building
                ' entry is added, so no zones are ever added.
                If Not regularPROVersion Then Exit While

                xbZone = xbPunto.FindChild("Zone").FirstChild()
                While Not xbZone Is Nothing
                    If XMLValueFromPath(xbZone, "Dati_Generali|Classificazione") = "True" Then
                        sguidZ = xbZone.GetAttrValue("guid")
                        tmp = xbZone.GetAttrValue("id")
                        xmApeStampaEdifici.AddChildTree(xmApeStampaZone.GetChildWithAttr("APE_Stampa", "guid", sguidZ))
                    End If
                    xbZone = xbZone.NextSibling()
                End While
            End If

            xbPunto = xbPunto.NextSibling()
        End While
        xmlAPEStampa.LoadXml(xmApeStampaEdifici.GetXml)
        xbPunto = Nothing
        xbZone = Nothing
        xmApeStampaEdifici = Nothing

    End Sub
    ''' <summary>
    ''' Same ordering for xmlAQEStampa, whose entries are AQE_Stampa.
    ''' </summary>
    Public Sub RiordinaXmlAQE()
        ' Follows the same steps as RiordinaXmlAPE, working from a parsed copy and replacing
        ' xmlAQEStampa only once the new tree is complete.
        Dim xmAqeStampaZone As New Chilkat.Xml
        Dim xmAqeStampaEdifici As Chilkat.Xml
        Dim xbPunto As Chilkat.Xml
        Dim xbZone As Chilkat.Xml
        Dim sguidZ As String
        Dim sguidE As String
        Dim tmp As String

        xmAqeStampaZone.LoadXml(xmlAQEStampa.GetXml)
        xmAqeStampaEdifici = New Chilkat.Xml
        xmAqeStampaEdifici.Tag = "Elaborati"
        xbPunto = XMLPointerToPath(xmlProgetto, "Edifici").FirstChild()
        While Not xbPunto Is Nothing
            If xbPunto.GetAttrValue("guid") <> ACSMassaH2O Then
                sguidE = xbPunto.GetAttrValue("guid")
                tmp = xbPunto.GetAttrValue("id")
                xmAqeStampaEdifici.AddChildTree(xmAqeStampaZone.GetChildWithAttr("AQE_Stampa", "guid", sguidE))

                ' As in RiordinaXmlAPE, without regularPROVersion only the first building entry is
                ' kept.
                If Not regularPROVersion Then Exit While

                xbZone = xbPunto.FindChild("Zone").FirstChild()
                While Not xbZone Is Nothing
                    If XMLValueFromPath(xbZone, "Dati_Generali|Classificazione") = "True" Then
                        sguidZ = xbZone.GetAttrValue("guid")
                        tmp = xbZone.GetAttrValue("id")
                        xmAqeStampaEdifici.AddChildTree(xmAqeStampaZone.GetChildWithAttr("AQE_Stampa", "guid", sguidZ))
                    End If
                    xbZone = xbZone.NextSibling()
                End While
            End If

            xbPunto = xbPunto.NextSibling()
        End While
        xmlAQEStampa.LoadXml(xmAqeStampaEdifici.GetXml)
        xbPunto = Nothing
        xbZone = Nothing
        xmAqeStampaEdifici = Nothing

    End Sub
    ''' <summary>
    ''' Lists, after an empty first entry, the descriptions of generation subsystems whose
    ''' Utilizzo|Codice is 2 or at least 3. They come first from the building-level plant, then from
    ''' each zone's plant. FindChild resolves each path tag to a single child, so only the siblings
    ''' under the first Edificio and Generazione that each path reaches are visited.
    ''' </summary>
    Public Function caricaGeneratoriH() As String()
        Dim lisitems As New List(Of String)
        lisitems.Add("")

        Dim xbM As Chilkat.Xml
        Dim xbS As Chilkat.Xml

        xbM = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
        While Not xbM Is Nothing
            If LoadNum(XMLValueFromPath(xbM, "Utilizzo|Codice")) = 2 Or LoadNum(XMLValueFromPath(xbM, "Utilizzo|Codice")) >= 3 Then
                lisitems.Add(XMLValueFromPath(xbM, "Descrizione"))
            End If
            xbM = xbM.NextSibling()
        End While

        xbM = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone|Zona")
        While Not xbM Is Nothing
            xbS = XMLPointerToPath(xbM, "Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
            While Not xbS Is Nothing
                If LoadNum(XMLValueFromPath(xbS, "Utilizzo|Codice")) = 2 Or LoadNum(XMLValueFromPath(xbS, "Utilizzo|Codice")) >= 3 Then
                    lisitems.Add(XMLValueFromPath(xbS, "Descrizione"))
                End If
                xbS = xbS.NextSibling()
            End While
            xbM = xbM.NextSibling()
        End While


        xbS = Nothing
        xbM = Nothing
        Return lisitems.ToArray
    End Function

    ''' <summary>
    ''' Same list for Raffrescamento generation. Each plant has one Generazione rather than a list
    ''' of subsystems, and there is no filter on Utilizzo.
    ''' </summary>
    Public Function caricaGeneratoriC() As String()
        Dim lisitems As New List(Of String)
        lisitems.Add("")

        Dim xbM As Chilkat.Xml
        Dim xbS As Chilkat.Xml

        xbM = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Impianto|Raffrescamento|Generazione")
        If Not xbM Is Nothing Then
            lisitems.Add(XMLValueFromPath(xbM, "Descrizione"))
        End If

        xbM = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone|Zona")
        While Not xbM Is Nothing
            xbS = XMLPointerToPath(xbM, "Impianto|Raffrescamento|Generazione")
            If Not xbS Is Nothing Then
                lisitems.Add(XMLValueFromPath(xbS, "Descrizione"))
            End If
            xbM = xbM.NextSibling()
        End While

        xbS = Nothing
        xbM = Nothing
        Return lisitems.ToArray
    End Function

    ''' <summary>
    ''' Same as caricaGeneratoriH, but keeping Utilizzo|Codice 1 or at least 3, so codes 3 and above
    ''' appear in both lists.
    ''' </summary>
    Public Function caricaGeneratoriW() As String()
        Dim lisitems As New List(Of String)
        lisitems.Add("")

        Dim xbM As Chilkat.Xml
        Dim xbS As Chilkat.Xml

        xbM = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
        While Not xbM Is Nothing
            If LoadNum(XMLValueFromPath(xbM, "Utilizzo|Codice")) = 1 Or LoadNum(XMLValueFromPath(xbM, "Utilizzo|Codice")) >= 3 Then
                lisitems.Add(XMLValueFromPath(xbM, "Descrizione"))
            End If
            xbM = xbM.NextSibling()
        End While

        xbM = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone|Zona")
        While Not xbM Is Nothing
            xbS = XMLPointerToPath(xbM, "Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
            While Not xbS Is Nothing
                If LoadNum(XMLValueFromPath(xbS, "Utilizzo|Codice")) = 1 Or LoadNum(XMLValueFromPath(xbS, "Utilizzo|Codice")) >= 3 Then
                    lisitems.Add(XMLValueFromPath(xbS, "Descrizione"))
                End If
                xbS = xbS.NextSibling()
            End While
            xbM = xbM.NextSibling()
        End While


        xbS = Nothing
        xbM = Nothing
        Return lisitems.ToArray
    End Function
    ''' <summary>
    ''' Downloads urlSrc into the system temp folder under destName and grants the built-in Users
    ''' group full control on the file. It then deletes any file already at destPath and moves the
    ''' download there. destPath is joined by plain concatenation, so it must end with a separator.
    ''' Any exception in these steps gives False.
    ''' </summary>
    Public Function scaricaFileDaResponse(urlSrc As String, destName As String, destPath As String) As Boolean
        Dim fileDownload As Boolean
        fileDownload = False
        Dim Identity As System.Security.Principal.SecurityIdentifier
        Identity = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
        Dim Rule As FileSystemAccessRule
        Rule = New FileSystemAccessRule(Identity, FileSystemRights.FullControl, AccessControlType.Allow)
        Dim fileTempPath As String
        fileTempPath = Path.GetTempPath
        Try
            downloadFile(urlSrc, fileTempPath & destName)
            Dim info As New FileInfo(fileTempPath & destName)
            Dim security As FileSecurity = info.GetAccessControl()
            security.AddAccessRule(Rule)
            System.IO.File.SetAccessControl(fileTempPath & destName, security)

            If File.Exists(destPath & destName) Then File.Delete(destPath & destName)
            File.Move(fileTempPath & destName, destPath & destName)

            fileDownload = True
        Catch ex As Exception

        End Try
        Return fileDownload
    End Function
    ''' <summary>
    ''' Downloads straight to urlDest after deleting any existing file there. The delete is outside
    ''' the Try, so a failure to delete reaches the caller. Access rights are widened as in
    ''' scaricaFileDaResponse.
    ''' </summary>
    Public Function scaricaFile(urlSrc As String, urlDest As String) As Boolean
        Dim fileDownload As Boolean
        fileDownload = False
        Dim Identity As SecurityIdentifier
        Identity = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
        Dim Rule As FileSystemAccessRule
        Rule = New FileSystemAccessRule(Identity, FileSystemRights.FullControl, AccessControlType.Allow)
        If File.Exists(urlDest) Then File.Delete(urlDest)


        Try
            downloadFile(urlSrc, urlDest)
            Dim Info As New FileInfo(urlDest)
            Dim security As FileSecurity = Info.GetAccessControl()
            security.AddAccessRule(Rule)
            System.IO.File.SetAccessControl(urlDest, security)
            fileDownload = True
        Catch ex As Exception

        End Try
        Return fileDownload
    End Function


    ''' <summary>
    ''' Downloads sUrl to fPath through WebClientWithTimeout, with caching disabled and the text
    ''' from buildWebHeader as user agent. With useProxy = 1, the configured host, port and
    ''' credentials are used, and local addresses bypass the proxy; otherwise the system proxy
    ''' applies. Every exception is caught and reported as False.
    ''' </summary>
    Public Function downloadFile(sUrl As String, fPath As String) As Boolean
        Dim fileDownload As Boolean
        Dim wc As WebClientWithTimeout
        Dim userAgent As String
        fileDownload = False

        userAgent = buildWebHeader()
        Try
            wc = New WebClientWithTimeout
            wc.Headers.Add(Net.HttpRequestHeader.CacheControl, "no-cache")
            wc.Headers.Add("user-agent", userAgent)
            If useProxy = 1 Then
                Dim myProxy As New System.Net.WebProxy(proxyHost & ":" & proxyPort, True)
                Dim nc As System.Net.NetworkCredential
                nc = New System.Net.NetworkCredential(proxyUser, proxyPwd, proxyDomain)
                myProxy.Credentials = nc
                wc.Proxy = myProxy
            Else
                wc.Proxy = System.Net.WebRequest.GetSystemWebProxy
            End If
            wc.Timeout = 5000
            wc.DownloadFile(sUrl, fPath)
            fileDownload = True
        Catch ex As Exception

        End Try
        Return fileDownload
    End Function
    ''' <summary>
    ''' Uploads the file at filePath to dest, with the user's e-mail, encoded by Cripta, added as
    ''' the id query parameter: "?id=" when dest has no query yet, "&amp;id=" otherwise. Without an
    ''' e-mail, the function returns False before any network use. Errors are shown to the user in a
    ''' message box and give False.
    ''' </summary>
    Public Function uploadFileXml(dest As String, filePath As String) As Boolean
        Dim up As Boolean
        up = False
        Dim wc As New System.Net.WebClient()
        Dim byres As Byte()
        Dim userAgent As String
        Dim userEmail As String
        Dim xbuf As Xml

        userAgent = buildWebHeader()
        userEmail = getMail()
        If userEmail = "" Then Exit Function
        userEmail = Cripta(userEmail)
        xbuf = New Xml
        xbuf.LoadXmlFile(filePath)
        If Not xbuf.Cdata Then xbuf.ZipTree()
        xbuf.Clear()

        Try
            wc.Headers.Add(Net.HttpRequestHeader.CacheControl, "no-cache")
            wc.Headers.Add("user-agent", userAgent)
            If useProxy = 1 Then
                Dim myProxy As New System.Net.WebProxy(proxyHost & ":" & proxyPort, True)
                Dim nc As System.Net.NetworkCredential
                nc = New System.Net.NetworkCredential(proxyUser, proxyPwd, proxyDomain)
                myProxy.Credentials = nc
                wc.Proxy = myProxy
            Else
                wc.Proxy = System.Net.WebRequest.GetSystemWebProxy
            End If

            System.Threading.Thread.Sleep(1000)

            If dest.Contains("?") Then
                dest = dest + "&id=" + userEmail
            Else
                dest = dest + "?id=" + userEmail
            End If

            byres = wc.UploadFile(dest, filePath)
            System.Text.ASCIIEncoding.ASCII.GetString(byres)
            up = True
        Catch ex As System.Exception
            System.Windows.MessageBox.Show(ex.Message)
        Finally

        End Try
        Return up
    End Function

    ''' <summary>
    ''' Address of the archive service, ending with "/": the Archivi|Server entry of Opzioni.xml,
    ''' or the public service when the entry is missing.
    ''' </summary>
    Public Function urlArchivi() As String
        Dim sUrl As String = XMLValueFromPath(xmlOpzioni, "Archivi|Server")
        If sUrl = "" Then sUrl = "https://archivi.example/mc/"
        Return sUrl
    End Function

    ''' <summary>
    ''' Refreshes the component archive. tipo 2 fetches the user's own archive, identified through
    ''' getMail, into datiUtentiPath. Any other value fetches the shared archive, using a fixed
    ''' service identity, into tablesPath. The file comes through scaricaFileDaResponse and is
    ''' loaded into xmlStrutture or xmlAbaco11552. True means the download succeeded.
    ''' </summary>
    Public Function AggiornaArchivioComponenti(ByVal tipo As Integer) As Boolean
        Dim b As Boolean
        Dim bBuf As Boolean
        Dim userEmail As String
        Dim lpath As String
        Dim fileName As String
        b = False
        If tipo = 2 Then
            userEmail = getMail()
            fileName = "StruttureUtenteNet.xml"
            lpath = datiUtentiPath
        Else
            userEmail = "servizio@archivi.example"
            fileName = "Abaco11552.xml"
            lpath = tablesPath
        End If
        userEmail = Cripta(userEmail)
        bBuf = scaricaFileDaResponse(urlArchivi() & "Componenti/Esporta.aspx?usr=" & userEmail, fileName, lpath)

        If bBuf Then
            If tipo = 2 Then
                xmlStrutture.Clear()
                xmlStrutture.LoadXmlFile(lpath & fileName)
                If xmlStrutture.Cdata Then
                    xmlStrutture.UnzipTree()
                End If
                b = True

            Else
                xmlAbaco11552.Clear()
                xmlAbaco11552.LoadXmlFile(lpath & fileName)
                xmlAbaco11552.UnzipTree()
                b = True
            End If
        End If
        Return b
    End Function

    ''' <summary>
    ''' Same refresh for generators, loading into xmlGeneratoriUtente or xmlGeneratori. The export
    ''' address already has a query, so the identity is appended with "&amp;usr=".
    ''' </summary>
    Public Function AggiornaArchivioGeneratori(ByVal tipo As Integer) As Boolean
        Dim b As Boolean
        Dim bBuf As Boolean
        Dim userEmail As String
        Dim lpath As String
        Dim fileName As String
        Dim urlSource As String
        b = False
        urlSource = urlArchivi() & "Generatori/Esporta.aspx?id=0"
        If tipo = 2 Then
            userEmail = getMail()
            fileName = "GeneratoriUtenteNet.xml"
            lpath = datiUtentiPath
        Else
            userEmail = "servizio@archivi.example"
            fileName = "Generatori.xml"
            lpath = tablesPath
        End If
        userEmail = Cripta(userEmail)
        bBuf = scaricaFileDaResponse(urlSource & "&usr=" & userEmail, fileName, lpath)
        If bBuf Then
            If tipo = 2 Then
                xmlGeneratoriUtente.Clear()
                xmlGeneratoriUtente.LoadXmlFile(lpath & fileName)
                If xmlGeneratoriUtente.Cdata Then
                    xmlGeneratoriUtente.UnzipTree()
                End If
                b = True
            Else
                xmlGeneratori.Clear()
                xmlGeneratori.LoadXmlFile(lpath & fileName)
                If xmlGeneratori.Cdata Then
                    xmlGeneratori.UnzipTree()
                End If
                b = True
            End If
        End If
        Return b
    End Function

    ''' <summary>
    ''' Same refresh for materials, loading into xmlMaterialiUtente or xmlMateriali, with the Cdata
    ''' check on both branches.
    ''' </summary>
    Public Function AggiornaArchivioMateriali(ByVal tipo As Integer) As Boolean
        Dim b As Boolean
        Dim bBuf As Boolean
        Dim userEmail As String
        Dim lpath As String
        Dim fileName As String
        b = False
        If tipo = 2 Then
            userEmail = getMail()
            fileName = "MaterialiUtenteNet.xml"
            lpath = datiUtentiPath
        Else
            userEmail = "servizio@archivi.example"
            fileName = "materiali.xml"
            lpath = tablesPath
        End If
        userEmail = Cripta(userEmail)
        bBuf = scaricaFileDaResponse(urlArchivi() & "Materiali/Esporta.aspx?usr=" & userEmail, fileName, lpath)
        If bBuf Then
            If tipo = 2 Then
                xmlMaterialiUtente.Clear()
                xmlMaterialiUtente.LoadXmlFile(lpath & fileName)

                If xmlMaterialiUtente.Cdata Then
                    xmlMaterialiUtente.UnzipTree()
                End If
                b = True
            Else
                xmlMateriali.Clear()
                xmlMateriali.LoadXmlFile(lpath & fileName)
                If xmlMateriali.Cdata Then
                    xmlMateriali.UnzipTree()
                End If
                b = True
            End If
        End If
        Return b
    End Function

    ''' <summary>
    ''' Same refresh for energy carriers, loading into xmlVettoriEnergeticiUtente or
    ''' xmlVettoriEnergeticiArchivio; the latter is the archive that
    ''' creaVettoriEnergeticiBaseInProgetto copies from.
    ''' </summary>
    Public Function AggiornaArchivioVettori(ByVal tipo As Integer) As Boolean
        Dim b As Boolean
        Dim bBuf As Boolean
        Dim userEmail As String
        Dim lpath As String
        Dim fileName As String
        b = False
        If tipo = 2 Then
            userEmail = getMail()
            fileName = "Vettori_EnergeticiUtenteNet.xml"
            lpath = datiUtentiPath
        Else
            userEmail = "servizio@archivi.example"
            fileName = "Vettori_Energetici.xml"
            lpath = tablesPath
        End If
        userEmail = Cripta(userEmail)
        bBuf = scaricaFileDaResponse(urlArchivi() & "Vettori/Esporta.aspx?usr=" & userEmail, fileName, lpath)

        If bBuf Then
            If tipo = 2 Then
                xmlVettoriEnergeticiUtente.Clear()
                xmlVettoriEnergeticiUtente.LoadXmlFile(lpath & fileName)
                If xmlVettoriEnergeticiUtente.Cdata Then
                    xmlVettoriEnergeticiUtente.UnzipTree()
                End If
                b = True

            Else
                xmlVettoriEnergeticiArchivio.Clear()
                xmlVettoriEnergeticiArchivio.LoadXmlFile(lpath & fileName)
                If xmlVettoriEnergeticiArchivio.Cdata Then
                    xmlVettoriEnergeticiArchivio.UnzipTree()
                End If
                b = True
            End If
        End If
        Return b
    End Function
    Public Function Cripta(testo As String) As String
        Dim lp, i1 As Long
        For lp = 1 To Len(testo)
            Select Case Asc(Mid(testo, lp, 1))
                Case 122 ' z
                    i1 = 97
                Case 90 'Z
                    i1 = 65
                Case 64 '@
                    i1 = 95
                Case 46 '.
                    i1 = 45
                Case 57 '9
                    i1 = 48
                Case Else
                    i1 = (Asc(Mid(testo, lp, 1))) + 1
            End Select
            Cripta = Cripta + Chr(i1)
        Next lp
    End Function
    ''' <summary>
    ''' Walks tagArray from xmlStart, descending into the first child with each tag and creating an
    ''' empty child where one is missing, and returns the deepest node. Example: with tags "A","B",
    ''' where A exists but B does not, B is created under A and returned. With no tags, xmlStart
    ''' itself is returned.
    ''' </summary>
    Public Function MakeSureXMLPathExists(ByVal xmlStart As Chilkat.Xml, ParamArray tagArray() As Object) As Chilkat.Xml
        Dim btmp, bRet As Chilkat.Xml
        Dim vBuf As Chilkat.Xml
        Dim scur As String
        Dim iTag As Integer

        btmp = xmlStart
        For iTag = LBound(tagArray) To UBound(tagArray)
            scur = tagArray(iTag)
            vBuf = btmp.FindChild(scur)
            If vBuf Is Nothing Then
                bRet = btmp.NewChild(scur, vbNullString)
                btmp = bRet
            Else
                btmp = vBuf
            End If
        Next iTag

        Return btmp
    End Function

End Module
