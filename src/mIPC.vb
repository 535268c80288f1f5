' Launches the separate print executable and talks to it over local Windows mailslots declared
' from kernel32. apriProcessoStampe starts ixdezaprint.exe and stores its process id in
' NProcessoStampe. It then creates a per-process folder under dataPath, writes parametri.xml and
' Progetto1.xml there, and has cIPC listen on the ixdeza- slot named from that id.
' IPCCheckForMessages and IPCReadMessage poll the slot whose handle is in hMyMailslot.
' salvataggioStampe, cancellaCartellaTMPStampe and aggiornaProgettoStampeDaCalcolo all work inside
' the folder stored in percorsoProcesso, so they depend on a launch having happened first.
Option Compare Text

Module mIPC
    ' Dichiarazione delle costanti

    Public Const MAILSLOT_WAIT_FOREVER As Integer = -1&
    ''' <summary>
    ''' IPCReadMessage compares the next-message size from GetMailslotInfo against this value to
    ''' detect an empty queue.
    ''' </summary>
    Public Const MAILSLOT_NO_MESSAGE As Long = -1&
    Public Const SW_HIDE = 0
    Public Const SW_SHOWNORMAL = 1
    Public Const SW_MAXIMIZE = 3
    Public Const SW_SHOW = 5
    Public Const SW_RESTORE = 9
    Public Const SW_SHOWDEFAULT = 10
    Public Const SW_FORCEMINIMIZE = 11

    ' Dichiarazione delle strutture utilizzate

    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As IntPtr
        Dim bInheritHandle As Boolean
    End Structure


    ' Struttura utilizzata dai  metodi asincroni


    Public Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim offset As Integer
        Dim OffsetHigh As Integer
        Dim hEvent As Integer

    End Structure
    ' Dichiarazione delle API esterne utilizzate

    Declare Auto Function CreateMailslot Lib "kernel32" Alias "CreateMailslot" (ByVal lpName As String, ByVal nMaxMessageSize As Integer, ByVal lReadTimeout As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES) As IntPtr

    ''' <summary>
    ''' The sizes, message count and timeout come back through the ByRef arguments.
    ''' </summary>
    Declare Function GetMailslotInfo Lib "kernel32" (ByVal hMailslot As IntPtr, ByRef lpMaxMessageSize As Integer, ByRef lpNextSize As Integer, ByRef lpMessageCount As Integer, ByRef lpReadTimeout As Integer) As Boolean

    Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByRef lpSecurityAttributes As SECURITY_ATTRIBUTES, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr


    Declare Function WriteFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer As String, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByRef lpOverlapped As OVERLAPPED) As IntPtr

    ''' <summary>
    ''' Because lpOverLapped is an IntPtr, passing Nothing makes this a plain synchronous read into
    ''' the byte array.
    ''' </summary>
    Declare Auto Function ReadFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer As Byte(), ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverLapped As IntPtr) As Integer

    Declare Function CloseHandle Lib "kernel32" Alias "CloseHandle" (ByVal hObject As IntPtr) As Long

    ' Variabili utilizzate 
    Public hMyMailslot As IntPtr
    ''' <summary>
    ''' apriProcessoStampe uses this instance to start listening on the reply slot.
    ''' </summary>
    Public cIPC As New IPC
    Public sIPC As New IPC
    Public secAttrib As SECURITY_ATTRIBUTES
    ''' <summary>
    ''' Set by apriProcessoStampe to dataPath &amp; "ixdeza-" &amp; the process id. The folder
    ''' receives parametri.xml and Progetto1.xml and is read back for Stampe.xml.
    ''' </summary>
    Public percorsoProcesso As String


    ''' <summary>
    ''' The print program receives on printMC- and this program reads replies on ixdeza-. Both
    ''' slots are on the local machine and tied to the print process id.
    ''' </summary>
    Public Function mailSlotFileNameSendTo() As String
        ' For example, process id 4321 gives "\\.\mailslot\printMC-4321"; the read-side name below
        ' differs only in its prefix.
        mailSlotFileNameSendTo = "\\.\mailslot\printMC-" & NProcessoStampe
    End Function

    Public Function mailSlotFileNameReadFrom() As String
        mailSlotFileNameReadFrom = "\\.\mailslot\ixdeza-" & NProcessoStampe
    End Function
    ''' <summary>
    ''' Only the message count is kept. The other ByRef arguments are literals or a constant, so
    ''' whatever the API writes into them is discarded.
    ''' </summary>
    Public Function IPCCheckForMessages() As Integer
        Dim MessagesWaitingToBeRead As Integer
        GetMailslotInfo(hMyMailslot, 0, 0, MessagesWaitingToBeRead, MAILSLOT_WAIT_FOREVER)
        IPCCheckForMessages = MessagesWaitingToBeRead
    End Function

    ''' <summary>
    ''' Returns True when one message was read into MailMessage, otherwise False. MessagesLeft is
    ''' ByVal, so the counts written into it stay local to this call.
    ''' </summary>
    Public Function IPCReadMessage(ByRef MailMessage As String, ByVal MessagesLeft As Integer)

        Dim Status As Integer
        Dim BytesRead As Integer
        Dim NextMessageInQueue As Integer


        IPCReadMessage = False

        GetMailslotInfo(hMyMailslot, 0&, NextMessageInQueue, MessagesLeft, 0&)

        ' A message is read only when the queue count is positive and the next size is not
        ' MAILSLOT_NO_MESSAGE.
        If MessagesLeft > 0 And NextMessageInQueue <> MAILSLOT_NO_MESSAGE Then

            ' An upper bound of 256 gives 257 bytes, so one read returns at most 257 bytes.
            Dim MyBuffer(256) As Byte
            BytesRead = 0
            Status = ReadFile(hMyMailslot, MyBuffer, MyBuffer.Length, BytesRead, Nothing)

            ' Any non-zero byte count converts to True.
            If BytesRead Then
                ' Only the BytesRead bytes actually received are decoded.
                MailMessage = System.Text.Encoding.Unicode.GetString(MyBuffer, 0, BytesRead)
                IPCReadMessage = True
                ' The queue is queried again after the read, so the local count reflects what
                ' remains.
                GetMailslotInfo(hMyMailslot, 0&, NextMessageInQueue, MessagesLeft, 0&)
            End If

        End If

    End Function

    ''' <summary>
    ''' The order matters: stampePronte is reset and generateXML runs, then the process starts. Its
    ''' id is needed to name the folder and the slot. parametri.xml and the project file go into
    ''' that folder, and listening begins last.
    ''' </summary>
    Public Sub apriProcessoStampe(xmlSrc As Chilkat.Xml)
        Dim xml As New Chilkat.Xml
        Dim main_app_path As String
        main_app_path = AppDomain.CurrentDomain.BaseDirectory
        Dim appPath As String
        Dim info As New ProcessStartInfo
        stampePronte = False
        Dim nomeProgettoUtente As String = Nothing

        ' The user project path is set only when the source has children and projectsPath is
        ' non-empty. Otherwise nome_progetto_utente is written from Nothing.
        If xmlSrc.NumChildren > 0 AndAlso projectsPath > "" Then
            nomeProgettoUtente = projectsPath & "\" & gDocumentName & ".xml"
        End If
        generateXML()

        ' BaseDirectory ends with a path separator, so the executable name is appended directly.
        appPath = main_app_path & "ixdezaprint.exe"
        info.WindowStyle = ProcessWindowStyle.Normal
        info.FileName = appPath
        ' cosaStampo 0, or any value outside 1–4, keeps "masterclima"; for example, 3 gives "com".
        Dim tipoStampa As String = "masterclima"

        Select Case cosaStampo
            Case 1 'APE
                tipoStampa = "ape"
            Case 2 'AQE
                tipoStampa = "aqe"
            Case 3 'IMPIANTI
                tipoStampa = "com"
            Case 4 ' CONV
                tipoStampa = "cnv"
        End Select
        ' The process id names both the temporary folder and the mailslots, which ties them to
        ' this launch.
        NProcessoStampe = Process.Start(info).Id
        If NProcessoStampe = Nothing Then
            MsgBox("errore processo stampe")
            Exit Sub
        End If
        percorsoProcesso = dataPath & "ixdeza-" & NProcessoStampe
        System.IO.Directory.CreateDirectory(percorsoProcesso)

        ''''''''''''xml per dire al processo che deve fare le stampe'''''''''''
        xml.Tag = "ixdezaprint"
        xml.NewChild("versione_programma", version)
        xml.NewChild("nome_progetto_temporaneo", "Progetto1.xml")
        xml.NewChild("nome_progetto_utente", nomeProgettoUtente)
        ' Writes "PRO" when regularPROVersion is true, otherwise "CE".
        xml.NewChild("license", IIf(regularPROVersion, "PRO", "CE"))
        xml.NewChild("tipo_stampa", tipoStampa)
        ' parametri.xml names Progetto1.xml as the temporary project, and the Select below writes
        ' that file into the same folder.
        xml.SaveXml(percorsoProcesso & "\parametri.xml")
        xml = Nothing

        ' 0 rebuilds the file from xmlPrj through aggiornaProgettoStampeDaCalcolo, 1 and 3 both
        ' save xmlAPEZona, 2 saves xmlAQEZona and 4 saves xmlAPEConv. Any other value writes no
        ' project file.
        Select Case cosaStampo
            Case 0
                'calcolo master clima
                aggiornaProgettoStampeDaCalcolo()
            Case 1, 3
                'ape
                xmlAPEZona.SaveXml(percorsoProcesso & "\Progetto1.xml")
            Case 2
                'aqe
                xmlAQEZona.SaveXml(percorsoProcesso & "\Progetto1.xml")
            Case 4
                'Enologico
                xmlAPEConv.SaveXml(percorsoProcesso & "\Progetto1.xml")
        End Select
        ' Listening starts only after both files are written, on the ixdeza- slot tied to the
        ' print process id.
        cIPC.startListen(mailSlotFileNameReadFrom)
    End Sub

    ''' <summary>
    ''' Deletes the folder and everything in it, and does nothing when the folder is absent or
    ''' percorsoProcesso was never set.
    ''' </summary>
    Public Sub cancellaCartellaTMPStampe()
        If System.IO.Directory.Exists(percorsoProcesso) = True Then
            System.IO.Directory.Delete(percorsoProcesso, True)
        End If
    End Sub

    Public Sub salvataggioStampe()

        Dim xml As New Chilkat.Xml
        ' A missing or unreadable Stampe.xml, or a root with no children, leaves the project
        ' unchanged.
        If Not xml.LoadXmlFile(percorsoProcesso & "\Stampe.xml") OrElse xml.NumChildren = 0 Then Exit Sub
        ' Any existing Stampe_Personalizzate node is removed before the new tree is added, so the
        ' project keeps only one.
        Dim daCanc As Chilkat.Xml = xmlPrj.GetChildWithTag("Stampe_Personalizzate")
        If Not daCanc Is Nothing Then
            daCanc.RemoveFromTree()
        End If
        daCanc = Nothing

        ' Only the first child of the loaded root is grafted into xmlPrj. The global
        ' xmlStampePersonalizzate is then looked up again by tag so it points at the new node.
        xml = xml.FirstChild
        xmlPrj.AddChildTree(xml)
        xmlStampePersonalizzate = XMLPointerToPath(xmlPrj, "Stampe_Personalizzate")
        If Not xml Is Nothing Then xml = Nothing

    End Sub

    Public Sub aggiornaProgettoStampeDaCalcolo()
        'sovrascrfive il progetto stampe in corso
        Dim xml As Chilkat.Xml
        ' Runs only after a print process has been launched. It works on a copy made by
        ' serializing xmlPrj and parsing it again, so the reshaping below never touches the live
        ' project.
        If NProcessoStampe > 0 Then
            xml = New Chilkat.Xml
            xml.LoadXml(xmlPrj.GetXml)
            ModificaXMLPerCompatibilitaColVecchioPerNonDovercambiareoralestampe(xml)
            xml.SaveXml(percorsoProcesso & "\Progetto1.xml")
        End If
    End Sub

    ''' <summary>
    ''' versione brutta, ma deadline alle porte..
    ''' </summary>
    Private Sub ModificaXMLPerCompatibilitaColVecchioPerNonDovercambiareoralestampe(ByRef xmlt As Chilkat.Xml)
        'inserisco le strutture al giusto posto nel programma di calcolo senza doversi rimettere le mani l'anima
        Dim xmlTemp As New Chilkat.Xml
        ' xmlTemp is a snapshot taken before any edit and is the read source while xmlt is changed
        ' in place.
        xmlTemp.LoadXml(xmlt.GetXml)

        Dim xmlStruttureSrc As Chilkat.Xml
        Dim xmlStruttureDst As Chilkat.Xml
        Dim xmlStrutturaSrc As Chilkat.Xml
        Dim xmlTemp2 As New Chilkat.Xml

        ' Strutture is emptied and then refilled as a flat list: every Struttura from Opachi,
        ' Trasparenti, Ponti_Termici and Pavimenti, in that order. For example, two opaque and one
        ' transparent structure give three direct Struttura children.
        xmlStruttureDst = XMLPointerToPath(xmlt, "Progetto|Strutture")
        If Not xmlStruttureDst Is Nothing Then xmlStruttureDst.RemoveAllChildren()

        xmlStruttureSrc = XMLPointerToPath(xmlTemp, "Progetto|Strutture")
        xmlStrutturaSrc = XMLPointerToPath(xmlStruttureSrc, "Opachi|Struttura")

        Do Until xmlStrutturaSrc Is Nothing
            xmlTemp2 = New Chilkat.Xml
            ' Each node is copied by parsing its XML again, so the added tree is separate from the
            ' snapshot node.
            xmlTemp2.LoadXml(xmlStrutturaSrc.GetXml)
            xmlStruttureDst.AddChildTree(xmlTemp2)
            xmlStrutturaSrc = xmlStrutturaSrc.NextSibling
        Loop
        xmlStrutturaSrc = XMLPointerToPath(xmlStruttureSrc, "Trasparenti|Struttura")

        Do Until xmlStrutturaSrc Is Nothing
            xmlTemp2 = New Chilkat.Xml
            xmlTemp2.LoadXml(xmlStrutturaSrc.GetXml)
            xmlStruttureDst.AddChildTree(xmlTemp2)
            xmlStrutturaSrc = xmlStrutturaSrc.NextSibling
        Loop
        xmlStrutturaSrc = XMLPointerToPath(xmlStruttureSrc, "Ponti_Termici|Struttura")

        Do Until xmlStrutturaSrc Is Nothing
            xmlTemp2 = New Chilkat.Xml
            xmlTemp2.LoadXml(xmlStrutturaSrc.GetXml)
            xmlStruttureDst.AddChildTree(xmlTemp2)
            xmlStrutturaSrc = xmlStrutturaSrc.NextSibling
        Loop
        xmlStrutturaSrc = XMLPointerToPath(xmlStruttureSrc, "Pavimenti|Struttura")

        Do Until xmlStrutturaSrc Is Nothing
            xmlTemp2 = New Chilkat.Xml
            xmlTemp2.LoadXml(xmlStrutturaSrc.GetXml)
            xmlStruttureDst.AddChildTree(xmlTemp2)
            xmlStrutturaSrc = xmlStrutturaSrc.NextSibling
        Loop
        'qui parto dal temp a modificare la griglia (spero solo)
        Dim xmlEdifici2 As Chilkat.Xml = XMLPointerToPath(xmlTemp, "Progetto|Edifici")
        Dim xmlEdificio2 As Chilkat.Xml
        Dim xmlZonaSrc As New Chilkat.Xml
        xmlStruttureDst = XMLPointerToPath(xmlt, "Progetto")
        Dim xmlEdificio As Chilkat.Xml = XMLPointerToPath(xmlStruttureDst, "Edifici|Edificio")
        Dim xmlZona As Chilkat.Xml
        Dim xmlAmbienteSrc As Chilkat.Xml
        Dim xmlElementi As Chilkat.Xml
        Dim xmlAmbiente As Chilkat.Xml
        Dim xmlZoneSrc As Chilkat.Xml
        Dim xmlAmbientiSrc As Chilkat.Xml
        Dim xmlElementiSrc As Chilkat.Xml

        Do Until xmlEdificio Is Nothing
            xmlEdificio2 = xmlTemp.SearchForAttribute(xmlEdifici2, "Edificio", "guid", xmlEdificio.GetAttrValue("guid"))
            xmlZoneSrc = XMLPointerToPath(xmlEdificio2, "Zone")
            xmlZona = XMLPointerToPath(xmlEdificio, "Zone|Zona")

            Do Until xmlZona Is Nothing
                xmlZonaSrc = xmlZoneSrc.SearchForAttribute(xmlZoneSrc, "Zona", "guid", xmlZona.GetAttrValue("guid"))
                xmlAmbientiSrc = XMLPointerToPath(xmlZonaSrc, "Ambienti")

                xmlAmbiente = XMLPointerToPath(xmlZona, "Ambienti|Ambiente")
                Do Until xmlAmbiente Is Nothing
                    xmlAmbienteSrc = xmlAmbientiSrc.SearchForAttribute(xmlAmbientiSrc, "Ambiente", "guid", xmlAmbiente.GetAttrValue("guid"))

                    'riempio gli Elementi con gli Elementi del progetto originale

                    xmlElementi = XMLPointerToPath(xmlAmbiente, "Elementi")
                    ' Existing elements are cleared, so the rebuilt list holds only copies taken
                    ' from the snapshot.
                    xmlElementi.RemoveAllChildren()

                    ' The groups Esterno, Non climatizzato, Climatizzato, Terreno and Serra_Solare
                    ' are appended in that order. For example, one Esterno and two Terreno
                    ' elements give three Elemento children, with Esterno first.
                    xmlElementiSrc = XMLPointerToPath(xmlAmbienteSrc, "Elementi|Esterno|Elemento")
                    Do Until xmlElementiSrc Is Nothing
                        Dim xmlDaInserire As New Chilkat.Xml
                        xmlDaInserire.LoadXml(xmlElementiSrc.GetXml)
                        xmlElementi.AddChildTree(xmlDaInserire)
                        xmlElementiSrc = xmlElementiSrc.NextSibling
                    Loop

                    xmlElementiSrc = XMLPointerToPath(xmlAmbienteSrc, "Elementi|Non climatizzato|Elemento")
                    Do Until xmlElementiSrc Is Nothing
                        Dim xmlDaInserire As New Chilkat.Xml
                        xmlDaInserire.LoadXml(xmlElementiSrc.GetXml)
                        xmlElementi.AddChildTree(xmlDaInserire)
                        xmlElementiSrc = xmlElementiSrc.NextSibling
                    Loop

                    xmlElementiSrc = XMLPointerToPath(xmlAmbienteSrc, "Elementi|Climatizzato|Elemento")
                    Do Until xmlElementiSrc Is Nothing
                        Dim xmlDaInserire As New Chilkat.Xml
                        xmlDaInserire.LoadXml(xmlElementiSrc.GetXml)
                        xmlElementi.AddChildTree(xmlDaInserire)
                        xmlElementiSrc = xmlElementiSrc.NextSibling
                    Loop

                    xmlElementiSrc = XMLPointerToPath(xmlAmbienteSrc, "Elementi|Terreno|Elemento")
                    Do Until xmlElementiSrc Is Nothing
                        Dim xmlDaInserire As New Chilkat.Xml
                        xmlDaInserire.LoadXml(xmlElementiSrc.GetXml)
                        xmlElementi.AddChildTree(xmlDaInserire)
                        xmlElementiSrc = xmlElementiSrc.NextSibling
                    Loop

                    xmlElementiSrc = XMLPointerToPath(xmlAmbienteSrc, "Elementi|Serra_Solare|Elemento")
                    Do Until xmlElementiSrc Is Nothing
                        Dim xmlDaInserire As New Chilkat.Xml
                        xmlDaInserire.LoadXml(xmlElementiSrc.GetXml)
                        xmlElementi.AddChildTree(xmlDaInserire)
                        xmlElementiSrc = xmlElementiSrc.NextSibling
                    Loop

                    xmlAmbiente = xmlAmbiente.NextSibling

                Loop
                xmlZona = xmlZona.NextSibling
            Loop

            xmlEdificio = xmlEdificio.NextSibling
        Loop

        ' After reshaping, the xmlResP tree is appended to the root of xmlt.
        xmlt.AddChildTree(xmlResP)
        Dim xmlresPEr2 As New Chilkat.Xml
        xmlresPEr2.LoadXml(xmlResPEr.GetXml)

        ' The three reference-building subtrees are copied under the Output child only when the
        ' copied result contains Edificio_Riferimento_Standard.
        If Not xmlresPEr2.FindChild("Edificio_Riferimento_Standard") Is Nothing Then
            xmlt.FindChild("Output").AddChildTree(XMLPointerToPath(xmlresPEr2, "Edificio_Riferimento_Standard"))
            xmlt.FindChild("Output").AddChildTree(XMLPointerToPath(xmlresPEr2, "Edificio_Riferimento"))
            xmlt.FindChild("Output").AddChildTree(XMLPointerToPath(xmlresPEr2, "Requisiti_Minimi"))
        End If

    End Sub

End Module
