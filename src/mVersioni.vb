' Opens a zipped project archive: it extracts the archive into a fresh MC folder under the temp
' path, loads each XML document into module-level globals, converts projects at DB_Version 3.09 or
' lower to the grouped Strutture and Elementi layout, and copies climatic data into DClimatici.
' LoadDocument runs the whole sequence. TrasformaXML (with ModificaCassonetto) and
' TrasformaXMLElementi rewrite the Progetto tree in place, and ConfrontaVersione blocks archives
' from a newer release unless the user agrees. Option Compare Text makes the String equality tests
' on component types, neighbour descriptions and the IXDEZA prefix ignore case.
Option Compare Text

Module mVersioni

    ''' <summary>
    ''' The release this build reports. ConfrontaVersione compares only its first two dot-separated
    ''' parts with an archive's Config|Version, so here only 3 and 4 matter.
    ''' </summary>
    Public Const Versione_Soft_IXDEZA = "3.4.0.10"

    Public Function LoadDocument(ByVal fname As String) As Boolean
        Dim vPath As String = System.IO.Path.GetTempPath() & "MC\"
        Dim fnam1 As String
        Dim appo As Boolean = False
        ' newDocument runs before anything is read, so every later step starts from the state it
        ' leaves, even when the archive turns out to be invalid.
        newDocument()

        fnam1 = Replace(fname, "/", "\")
        fnam1 = Replace(fnam1, Chr(34), vbNullString)

        ' The whole MC folder is deleted first, so a document missing from this archive cannot be
        ' read from a file left behind by an earlier load.
        If (System.IO.Directory.Exists(vPath)) Then
            System.IO.Directory.Delete(vPath, True)
        End If
        Dim z As Ionic.Zip.ZipFile = Nothing
        Try
            z = New Ionic.Zip.ZipFile(fnam1)
            z.Password = "CHILKAT_KEY_ZIP"
            ' Every entry's destination is resolved to a full path and must stay under the
            ' extraction folder. An entry such as "..\x" resolves outside it, throws, and reaches
            ' the Catch, which shows "File non valido!" and returns False before anything is
            ' extracted.
            Dim vBase As String = System.IO.Path.GetFullPath(vPath)
            For Each zEntry As Ionic.Zip.ZipEntry In z
                Dim zDest As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(vBase, zEntry.FileName))
                If Not zDest.StartsWith(vBase, StringComparison.OrdinalIgnoreCase) Then
                    z.Dispose()
                    Throw New System.IO.InvalidDataException(zEntry.FileName)
                End If
            Next
            z.ExtractAll(vPath)
            z.Dispose()

            xmlPrj = Nothing
            ' The project document from the archive entry Masterclima. Its Progetto child becomes
            ' xmlProgetto, the root for every later lookup.
            xmlPrj = New Chilkat.Xml

            xmlProgetto = Nothing
            xmlPrj.Clear()
            xmlPrj.Encoding = "UTF-8"
            xmlPrj.LoadXmlFile(vPath & "Masterclima")
            xmlProgetto = xmlPrj.FindChild("Progetto")

            Dim xmlx As Chilkat.Xml
            ' Projects at DB_Version 3.09 or lower are converted first. Strutture is regrouped by
            ' component type, and every Ambiente's Elementi is regrouped by neighbouring space.
            ' Newer projects already have that layout.
            If XMLValueFromPath(xmlPrj, "Config|DB_Version") <= "3.09" Then
                xmlx = XMLPointerToPath(xmlProgetto, "Strutture")
                TrasformaXML(xmlx)

                ' Taken after TrasformaXML, so xmlStrutturePRJ points at the node whose children
                ' are already the four type groups.
                xmlStrutturePRJ = XMLPointerToPath(xmlProgetto, "Strutture")
                xmlx = Nothing

                xmlx = TrasformaXMLElementi(xmlProgetto)
            Else
                xmlStrutturePRJ = XMLPointerToPath(xmlProgetto, "Strutture")
            End If

            xmlVettoriEnergeticiProgetto = XMLPointerToPath(xmlProgetto, "Vettori_Energetici")
            ' Projects without a Vettori_Energetici node get the base set built by
            ' creaVettoriEnergeticiBaseInProgetto.
            If xmlVettoriEnergeticiProgetto Is Nothing Then
                creaVettoriEnergeticiBaseInProgetto()
            End If

            xmlResP = Nothing
            xmlResP = New Chilkat.Xml
            xmlResP.Encoding = "UTF-8"
            xmlResP.LoadXmlFile(vPath & "RisultatiP")

            xmlResPEr = Nothing
            xmlResPEr = New Chilkat.Xml
            xmlResPEr.Encoding = "UTF-8"
            xmlResPEr.LoadXmlFile(vPath & "RisultatiER")

            xml12831 = Nothing
            xml12831 = New Chilkat.Xml
            xml12831.Encoding = "UTF-8"
            xml12831.LoadXmlFile(vPath & "Res12831")

            xmlCarrierPrj = Nothing
            xmlCarrierPrj = New Chilkat.Xml
            xmlCarrierPrj.Encoding = "UTF-8"
            xmlCarrierPrj.LoadXmlFile(vPath & "ResCarrier")

            If xmlProgetto Is Nothing Then
                MsgBox("Progetto non compatibile", MsgBoxStyle.Critical)
                Return False
            End If
            ' xmlImpianto is the first Edificio. xmlImpiantoNC is the Edificio under Edifici whose
            ' guid attribute is "1000".
            xmlImpianto = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
            xmlImpiantoNC = XMLPointerToPath(xmlProgetto, "Edifici").SearchForAttribute(Nothing,
                                                                                        "Edificio",
                                                                                        "guid",
                                                                                        "1000")
            Dim xmlP As Chilkat.Xml
            ' Climatic values stored in RisultatiP replace xmlParametriClimatici only when that
            ' node exists. This must happen before LeggiVariabiliGlobali, which reads it first.
            xmlP = XMLPointerToPath(xmlResP, "Dati_Climatici")
            If Not xmlP Is Nothing Then
                xmlParametriClimatici = xmlP
            End If

            LeggiVariabiliGlobali()
            ' The APE print layout is always loaded. The AQE and conventional APE layouts are
            ' loaded only when regularPROVersion is set.
            xmlAPEStampa.Clear()
            xmlAPEStampa.LoadXmlFile(vPath & "APE_Stampa")
            If regularPROVersion Then
                xmlAQEStampa.Clear()
                xmlAQEStampa.LoadXmlFile(vPath & "AQE_Stampa")
                xmlAPEConvStampa.Clear()
                xmlAPEConvStampa.LoadXmlFile(vPath & "ApeConvenzionale")
            End If
            Dim appv1 As String = XMLValueFromPath(xmlPrj, "Config|Version")
            ' Checked only after every document is loaded. A non-IXDEZA file therefore returns
            ' False with the globals already replaced.
            If Len(appv1) = 0 Or Not Left(appv1, Len("IXDEZA")) = "IXDEZA" Then
                MsgBox("Il file selezionato non è un progetto di IXDEZA valido!", MsgBoxStyle.Critical, "Errore")
                Return False
            End If

            If ConfrontaVersione(Mid(appv1, Len("IXDEZA") + 2), Versione_Soft_IXDEZA) > 0 Then
                If MsgBox("Si sta cercando di aprire un archivio creato con una versione successiva di IXDEZA." &
                          vbCrLf &
                          "Per evitare perdite di dati e/o errori bloccanti, viene impedito l'accesso al file." & vbCrLf &
                          "Si desidera comunque continuare (potranno verificarsi errori nell'immediato e/o nel futuro)?",
                          MsgBoxStyle.Critical + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "IXDEZA") _
                    <> MsgBoxResult.Yes Then
                    ' Exit Function returns appo, which is still False here.
                    Exit Function
                End If
            End If

            ' Keeps the folder of the archive. "C:\prj\a.zip" gives "C:\prj". With no backslash,
            ' InStrRev returns 0 and Left receives -1, which throws and leads to the Catch branch.
            gDocumentPath = Left$(fnam1, InStrRev(fnam1, "\") - 1)
            progettoSalvato = True
            appo = True

        Catch ex As Exception
            If z IsNot Nothing Then z.Dispose()
            MsgBox("File non valido!", vbCritical)
            appo = False
        End Try
        Return appo


    End Function

    Private Function ConfrontaVersione(ByVal v1 As String, ByVal v2 As String) As Integer
        ' Appending "." guarantees at least two elements after Split. "3" becomes {"3", ""}, and
        ' Val("") is 0, so "3" compares equal to "3.0".
        Dim p1() As String = Split(v1 & ".", ".")
        Dim p2() As String = Split(v2 & ".", ".")
        For i As Integer = 0 To 1
            Dim n1 As Double = Val(p1(i))
            Dim n2 As Double = Val(p2(i))
            If n1 <> n2 Then Return n1.CompareTo(n2)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Rebuilds Strutture in place. Each flat Struttura child is copied, given a new guid and
    ''' placed under Opachi, Trasparenti, Ponti_Termici or Pavimenti according to its
    ''' Tipo_Di_Componente attribute. Always returns True.
    ''' </summary>
    Private Function TrasformaXML(ByRef xmls As Chilkat.Xml) As Boolean
        Dim xmlOpaco As New Chilkat.Xml
        Dim xmlTrasp As New Chilkat.Xml
        Dim xmlPonti As New Chilkat.Xml
        Dim xmlPavimenti As New Chilkat.Xml
        Dim xmlsOut As New Chilkat.Xml
        Dim xmlstruttura As Chilkat.Xml
        Dim appo As String


        xmlsOut.Tag = "Strutture"
        xmlOpaco.Tag = "Opachi"
        xmlTrasp.Tag = "Trasparenti"
        xmlPonti.Tag = "Ponti_Termici"
        xmlPavimenti.Tag = "Pavimenti"

        Dim xmlsx1 As New Chilkat.Xml
        xmlstruttura = XMLPointerToPath(xmls, "Struttura")
        Do Until xmlstruttura Is Nothing
            xmlsx1.LoadXml(xmlstruttura.GetXml)
            xmlsx1.AddAttribute("guid", common.getGUID)

            appo = xmlstruttura.GetAttrValue("Tipo_Di_Componente")
            If appo = "Opaco" Then
                xmlOpaco.AddChildTree(xmlsx1)
            ElseIf appo = "Trasparente" Then
                xmlTrasp.AddChildTree(xmlsx1)
            ElseIf appo = "Ponte termico" Then
                xmlPonti.AddChildTree(xmlsx1)
            ElseIf appo = "Pavimento" Then
                xmlPavimenti.AddChildTree(xmlsx1)
            ElseIf appo = "Cassonetto" Then
                ModificaCassonetto(xmlsx1)
                xmlOpaco.AddChildTree(xmlsx1)
            End If
            xmlstruttura = xmlstruttura.NextSibling
        Loop
        ' The original children are removed only after the loop. Removing them earlier would end
        ' the NextSibling walk.
        xmls.RemoveAllChildren()
        ' The four groups are always added, even empty ones, so the converted Strutture has the
        ' same four children in a fixed order.
        xmls.AddChildTree(xmlOpaco)
        xmls.AddChildTree(xmlTrasp)
        xmls.AddChildTree(xmlPonti)
        xmls.AddChildTree(xmlPavimenti)

        Return True

    End Function

    ''' <summary>
    ''' Turns a Cassonetto copy into an opaque component with code 1. It records manual data origin
    ''' (code 2), the first Giacitura entry and a Cassonetto flag, and adds an Output block whose
    ''' thickness, mass and surface-resistance values are zero.
    ''' </summary>
    Private Sub ModificaCassonetto(ByRef xnc As Chilkat.Xml)
        Dim valore As Single = LoadNum(XMLValueFromPath(xnc, "Dati_Componente|Trasmittanza_Termica|Valore"))
        xnc.UpdateAttribute("Tipo_Di_Componente", "Opaco")
        Dim xmlt As Chilkat.Xml = XMLPointerToPath(xnc, "Tipo_Di_Componente")
        xmlt.UpdateChildContent("Codice", 1)
        xmlt.UpdateChildContent("Descrizione", "Opaco")
        Dim xmld As Chilkat.Xml = XMLPointerToPath(xnc, "Dati_Componente")
        xmlt = xmld.NewChild("Origine_Dei_Dati", "")
        xmlt.NewChild("Codice", 2)
        xmlt.NewChild("Descrizione", "Inserimento manuale")
        xmlt = xmld.NewChild("Giacitura", "")
        xmlt.NewChild("Codice", 1)
        xmlt.NewChild("Descrizione", garrayGiacitura(0))
        xmlt = xmld.NewChild("Cassonetto", "True")

        xmlt = xmld.NewChild("Output", "")
        xmlt.NewChild("Spessore", 0)
        xmlt.NewChild("Massa_Superficiale", 0)
        xmlt.NewChild("Massa_Frontale", 0)
        xmlt.NewChild("Rsi", 0)
        xmlt.NewChild("Resistenza_Materiali", 0)
        xmlt.NewChild("Rse", 0)
        ' Resistenza is the reciprocal of the stored U-value. U = 2.5 gives 0.4. A U-value of 0
        ' writes 0 rather than 1/0.
        If valore = 0 Then
            xmlt.NewChild("Resistenza", 0)
        Else
            xmlt.NewChild("Resistenza", ReplaceComma(1 / valore))
        End If
        xmlt.NewChild("Trasmittanza_Termica", ReplaceComma(valore))

        xmlt.NewChild("Capacita_Termica_Specifica", "")
        xmlt.NewChild("Periodic_Thermal_Transmittance", "")
        xmlt.NewChild("Risultati_13786", "")

    End Sub

    ''' <summary>
    ''' Walks Edifici|Edificio, Zone|Zona and Ambienti|Ambiente. Within each Ambiente, every
    ''' Elemento is copied into one of five groups according to Ambiente_confinante|Descrizione. The
    ''' Elementi children are then replaced by those groups. The tree is changed in place and the
    ''' same node is returned.
    ''' </summary>
    Private Function TrasformaXMLElementi(ByRef xmlp As Chilkat.Xml) As Chilkat.Xml
        Dim xmls As New Chilkat.Xml
        Dim xmlTerreno As New Chilkat.Xml
        Dim xmlNC As New Chilkat.Xml
        Dim xmlC As New Chilkat.Xml
        Dim xmlo As New Chilkat.Xml
        Dim xmlse As New Chilkat.Xml


        Dim xmlamb As Chilkat.Xml
        Dim xmlSSu As Chilkat.Xml
        Dim xmls2 As Chilkat.Xml
        Dim xmlImp As Chilkat.Xml
        Dim appoy As String
        Dim xmlsNC As New Chilkat.Xml
        xmls.Tag = "Elementi"
        xmlo.Tag = "Esterno"
        xmlNC.Tag = "Non_Climatizzato"
        xmlC.Tag = "Climatizzato"
        xmlTerreno.Tag = "Terreno"
        xmlse.Tag = "Serra_Solare"

        Dim xmlisu As Chilkat.Xml
        xmlisu = XMLPointerToPath(xmlp, "Edifici|Edificio")
        Do Until xmlisu Is Nothing
            xmlSSu = XMLPointerToPath(xmlisu, "Zone|Zona")
            Do Until xmlSSu Is Nothing
                xmlamb = XMLPointerToPath(xmlSSu, "Ambienti|Ambiente")
                Do Until xmlamb Is Nothing
                    xmlImp = XMLPointerToPath(xmlamb, "Elementi")
                    xmls2 = XMLPointerToPath(xmlamb, "Elementi|Elemento")
                    Do Until xmls2 Is Nothing
                        xmlsNC.LoadXml(xmls2.GetXml)
                        ' Matches use the spaced text "Non climatizzato" while the group tag uses
                        ' an underscore. An Elemento whose description matches none of the five
                        ' values is not carried into the regrouped Elementi.
                        appoy = XMLValueFromPath(xmls2, "Ambiente_confinante|Descrizione")
                        If appoy = "Esterno" Then
                            xmlo.AddChildTree(xmlsNC)
                        ElseIf appoy = "Non climatizzato" Then
                            xmlNC.AddChildTree(xmlsNC)
                        ElseIf appoy = "Climatizzato" Then
                            xmlC.AddChildTree(xmlsNC)
                        ElseIf appoy = "Terreno" Then
                            xmlTerreno.AddChildTree(xmlsNC)
                        ElseIf appoy = "Serra_Solare" Then
                            xmlse.AddChildTree(xmlsNC)
                        End If
                        xmls2 = xmls2.NextSibling
                    Loop
                    ' Each Ambiente always ends with all five groups, in the order Esterno,
                    ' Non_Climatizzato, Climatizzato, Terreno and Serra_Solare, even when some are
                    ' empty.
                    xmlImp.RemoveAllChildren()
                    xmlImp.AddChildTree(xmlo)
                    xmlImp.AddChildTree(xmlNC)
                    xmlImp.AddChildTree(xmlC)
                    xmlImp.AddChildTree(xmlTerreno)
                    xmlImp.AddChildTree(xmlse)
                    ' The five group nodes are reused for every Ambiente, so each is passed to
                    ' clearXML with its tag before the next Ambiente is processed.
                    clearXML(xmlo, "Esterno")
                    clearXML(xmlNC, "Non_Climatizzato")
                    clearXML(xmlC, "Climatizzato")
                    clearXML(xmlTerreno, "Terreno")
                    clearXML(xmlse, "Serra_Solare")
                    xmlamb = xmlamb.NextSibling
                Loop
                xmlSSu = xmlSSu.NextSibling
            Loop
            xmlisu = xmlisu.NextSibling
        Loop
        Return xmlp

    End Function

    ''' <summary>
    ''' Copies climatic data into DClimatici and related globals. Station and location fields come
    ''' from Progetto|Dati_Climatici. Monthly series come from xmlParametriClimatici, or from the
    ''' project's own Valori when that node is missing or has no children. It ends by calling
    ''' calcoloDurataRiscaldamento.
    ''' </summary>
    Public Sub LeggiVariabiliGlobali()

        Dim xmlp As Chilkat.Xml
        xmlp = XMLPointerToPath(xmlPrj, "Progetto|Dati_Climatici")

        DClimatici.Regione = xmlp.GetChildContent("Codice_Regione")
        DClimatici.RegioneNome = xmlp.GetChildContent("Regione")
        DClimatici.LocRif = xmlp.GetChildContent("Riferimento_TMedia_Escursione")
        DClimatici.platitudine = Format(LoadNum(XMLValueFromPath(xmlp, "Stazione_di_Rilevazione|Latitudine")), "0.0000000")
        DClimatici.platitudinePrj = Format(LoadNum(xmlp.GetChildContent("Latitudine_Progetto")), "0.0000000")
        DClimatici.temperaturaEsternaProgettoInvernale = Format(Val(XMLValueFromPath(xmlp, "Temperatura_Progetto_Invernale|Valore")), "0.00")
        DClimatici.gradigiorno = LoadNum(xmlp.GetChildContent("Gradi_Giorno"))
        zonaClimatica = xmlp.GetChildContent("Zona_Climatica")
        DClimatici.pZonaClimatica = zonaClimatica
        LambdaG = CSng(LoadNum(XMLValueFromPath(xmlp, "Conduttivita_Terreno|Valore")))
        VVento = CSng(LoadNum(XMLValueFromPath(xmlp, "Velocita_Vento|Valore")))


        Dim xmlpv As Chilkat.Xml
        If xmlParametriClimatici Is Nothing Then
            xmlpv = XMLPointerToPath(xmlPrj, "Progetto|Dati_Climatici|Valori")
        Else
            xmlpv = xmlParametriClimatici
        End If

        If xmlpv Is Nothing OrElse xmlpv.NumChildren = 0 Then
            xmlpv = XMLPointerToPath(xmlPrj, "Progetto|Dati_Climatici|Valori")
        End If

        If Not xmlpv Is Nothing Then
            ' NumChildren is an Integer, so any non-zero count counts as True.
            If xmlpv.NumChildren Then
                Dim xmlpt As Chilkat.Xml
                xmlpt = xmlpv.FindChild("Hdh")
                ' The monthly series fill indexes 0 to 11, each read from the attribute named by
                ' gMonthDesc for that month.
                For mi = 0 To 11
                    DClimatici.HdH(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Hbh")
                For mi = 0 To 11
                    DClimatici.Hbh(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Hor")
                For mi = 0 To 11
                    DClimatici.Hor(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Hs")
                For mi = 0 To 11
                    DClimatici.Hs(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Hsose")
                For mi = 0 To 11
                    DClimatici.Hsose(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Heo")
                For mi = 0 To 11
                    DClimatici.Heo(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Hnone")
                For mi = 0 To 11
                    DClimatici.Hnone(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Hn")
                For mi = 0 To 11
                    DClimatici.Hn(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                DClimatici.temperaturaEsternaProgettoInvernale = LoadNum(xmlpv.GetChildContent("Temperatura_Progetto_Invernale"))

                DClimatici.temperaturaEsternaMediaAnnuale = LoadNum(xmlpv.GetChildContent("Temperatura_Esterna_Media_Annuale"))
                DClimatici.temperaturaEsternaProgettoEstiva = LoadNum(xmlpv.GetChildContent("Temperatura_Progetto_Estiva"))

                xmlpt = xmlpv.FindChild("Temperatura_Massima_Estiva")
                ' The summer maximum temperature has 24 hourly values, read from attributes z1 to
                ' z24 into indexes 0 to 23.
                For mi = 0 To 23
                    DClimatici.TmEstiva(mi) = LoadNum(xmlpt.GetAttrValue("z" & (mi + 1)))
                Next

                xmlpt = xmlpv.FindChild("Tmae")
                For mi = 0 To 11
                    DClimatici.Tmae(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next
                xmlpt = xmlpv.FindChild("Pvapmae")
                For mi = 0 To 11
                    DClimatici.Pve(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next

                xmlpt = xmlpv.FindChild("UR")
                For mi = 0 To 11
                    DClimatici.Ur(mi) = LoadNum(xmlpt.GetAttrValue(gMonthDesc(mi)))
                Next

                xmlpt = XMLPointerToPath(xmlpv, "Massima_insolazione")
                DClimatici.MeseMaxInsolazione = LoadNum(xmlpt.GetAttrValue("Mese"))
                DClimatici.ValoreMaxInsolazione = LoadNum(xmlpt.GetAttrValue("Valore"))
                ' Irradianza and Lim_Irradianza both take the maximum insolation value.
                Irradianza = DClimatici.ValoreMaxInsolazione
                Lim_Irradianza = DClimatici.ValoreMaxInsolazione
                DClimatici.CoeffCorrVent = LoadNum(XMLValueFromPath(xmlpv, "Coefficiente_correttivo_ventilazione"))

                xmlpt = xmlpv.FindChild("Gradi_Giorno")
                For mi = 0 To 11
                    DClimatici.GradiGiornoMese(mi) = LoadNum(XMLValueFromPath(xmlpt, gMonthDesc(mi)))
                Next

                calcoloDurataRiscaldamento(zonaClimatica)
            End If
        End If

    End Sub

End Module
