' Builds the three buildings that Italy's minimum-requirements energy checks compare, runs those
' checks, and then runs the optional near-zero-energy and conventional APE calculations. The
' standard reference building comes from the project saved in the temp folder: it is reshaped with
' the 2019 limit transmittances and then recalculated by Step1, Step2 and Step3, which must run in
' that order because each works on the tree the previous one left in xmlPERif2019. The real
' reference building is rebuilt with the procedure's own transmittances. For the whole building
' and for each project zone, VerificheEPDM90 then compares the project, reference and standard
' reference results, matching zones by guid, and the results go into a Requisiti_Minimi tree
' appended to xmlOUTEr. The near-zero and APE steps read Edificio_Riferimento_Standard and
' Requisiti_Minimi back from xmlOUTEr, so those must be written first, and all steps share DatiC
' and the result trees.
Option Compare Text
Imports System.IO
Partial Module mDML90
    Dim EtaDRisc As Single
    Dim EtaDRaff As Single
    Dim EtaDACS As Single

    Dim pRiferimentoClassificazione As String         'Se VuotoSenzaLimiti (Riferimento DM2019 Fab. man.)
    Dim pEdificioPubblico As Boolean

    Dim tRiscER As mRiscaldamentoAcs.tOggettoIR

    ''' <summary>
    ''' ModificaXMLINput receives TLimite2019 in DML90StdStep1 and TLimite2015 for the project copy
    ''' in DML90vecchio.
    ''' </summary>
    Public TLimite2015 As TrasmittanzeLimiteDM90
    Public TLimite2019 As TrasmittanzeLimiteDM90

    'variabili globali x aprire xml 
    Public xmlPERif As New Chilkat.Xml 'edificio di riferimento standard
    ''' <summary>
    ''' Shared across calls: Step1 replaces and loads it, Step2 and Step3 compute on it, and the
    ''' near-zero calculation reads it again later.
    ''' </summary>
    Public xmlPERif2019 As New Chilkat.Xml 'edificio di riferimento standard


    '********************************************************************************************************************************************
    ' requisiti minimi per le varie verifiche
    '********************************************************************************************************************************************
    Public Function DML90StdStep1()

        ' A fresh instance is needed so a repeated run starts from the saved project and not from
        ' a tree that an earlier run already modified.
        xmlPERif2019 = New Chilkat.Xml()
        ' Chilkat.Xml is a class, so both names now refer to the same tree, and results that later
        ' steps write through xmlOUTEr end up in mCalcolo.xmlresER.
        mCreaXMLRes.xmlOUTEr = mCalcolo.xmlresER
        'carico la matrice dei limiti di trasmittanza 2019 e riferimento
        CaricaTrasmittanze2019()

        Dim path_home As String = System.IO.Path.GetTempPath + "MC\"

        ' The return value of LoadXmlFile is not checked, so the next step must be able to handle
        ' a tree without an Edifici|Edificio node.
        xmlPERif2019.LoadXmlFile(path_home & "\Progetto.xml")
        'LEGGO IL RIFERIMENTO PER LA VERIFICA 
        'C_DLGS192.xml --> Trasmittanze.xml
        'LIMITI %---> Requisiti_Minimi
        'faccio variazione geometrica facendo riferimento alle trasmittanze dell'anno 2019
        Dim xml As Chilkat.Xml = xmlPERif2019.FindChild("Edifici|Edificio")

        ' The edit is made in place on a node inside xmlPERif2019, which is why Step2 and Step3
        ' see the reshaped building without reloading it.
        ModificaXMLINput(xml, True, TLimite2019)

    End Function

    ''' <summary>
    ''' Returns True only when CalcoloInvolucro succeeds on the standard reference tree; otherwise
    ''' control reaches End Function and the default False is returned.
    ''' </summary>
    Public Function DML90StdStep2() As Boolean
        If CalcoloInvolucro(xmlPERif2019, True) Then
            Return True
        End If

    End Function

    ''' <summary>
    ''' The return value reflects only CalcoloQhDM90; the zone limits and plant limit computed
    ''' afterwards do not affect it.
    ''' </summary>
    Public Function DML90StdStep3() As Boolean
        Dim rit As Boolean = CalcoloQhDM90(xmlPERif2019, True)

        Dim zona As Chilkat.Xml = xmlPERif2019.FindChild("Edifici|Edificio|Zone|Zona")

        ' Every sibling after the first Zona is visited, and siblings are not filtered by tag, so
        ' each one is passed to CalcoloEpglLimDM90Zona together with its own guid.
        While Not zona Is Nothing
            CalcoloEpglLimDM90Zona(xmlPERif2019, zona, zona.GetAttrValue("guid"))

            zona = zona.NextSibling()
        End While

        Call CalcoloEpglLimDM90Impianto(
            xmlPERif2019,
            xmlPERif2019.FindChild("Edifici|Edificio")
            )

        Return rit
    End Function
    Public Function DML90STep(xmlprogetto1 As Chilkat.Xml, ByRef xmlzero1 As Chilkat.Xml) As Boolean
        'serie di calcoli da fare per ottenere l'edificio secondo le normative standard e le verifiche richieste
        'xmlprogetto1 --> dati completi con correzione area pannelli

        'chiedo il calcolo sull'edificio di riferimento standard
        Dim xmlRequisitiMinimi As New Chilkat.Xml

        ' The Edificio and Zona result nodes are added under this root, and the whole tree is
        ' appended to xmlOUTEr at the end of the requirements stage.
        mFunctionXml.clearXML(xmlRequisitiMinimi, "Requisiti_Minimi")

        'son sicuro che la variabile continua a puntare al punto giusto come se fosse 
        mCreaXMLRes.xmlOUTEr = mCalcolo.xmlresER

        'carico la matrice delle trasmittanze inizializzandola sull'anno richiesto
        If MsgBox("Calcolo edificio di riferimento standard", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            DML90StdStep1()
            DML90StdStep2()
            DML90StdStep3()
            mCalcolo.cNuovoMessaggio(2, "Calcolo edificio di riferimento standard eseguito!")
        End If

        If MsgBox("Scrivo xml edificio di riferimento standard", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            'creo l'edificio di riferimento standard
            mCreaXMLRes.CreaXMLResErifstandard()
        End If

        If MsgBox("Calcolo edificio di riferimento", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            ' Replacing DatiC with a new instance stops the reference building calculation from
            ' reusing objects left by the previous calculation.
            mCalcolo.DatiC = Nothing
            mCalcolo.DatiC = New cDatiCalc

            'edificio di riferimento
            CaricaTrasmittanze(mVariabili.Id_Procedura_Trasm)

            Call EdificioDIRiferimento()

            mCalcolo.cNuovoMessaggio(2, "Calcolo edificio di riferimento eseguito!")

        End If

        If MsgBox("Scrivo xml edificio di riferimento ", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            'creo l'edificio di riferimento
            mCreaXMLRes.CreaXMLResErif()

        End If

        If MsgBox("Calcolo requisiti minimi", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            'devo fare una verifica per ogni zona tra quello di progetto, di riferimento reale e di riferimento standard
            Dim xml_edificio_progetto As Chilkat.Xml = xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Edificio")
            Dim xml_edificio_riferimento As Chilkat.Xml = xmlOUTEr.FindChild("Edificio_Riferimento|Edifici|Edificio|EP|Edificio")
            Dim xml_edificio_riferimento_standard As Chilkat.Xml = xmlOUTEr.FindChild("Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard|Edificio")

            Dim zona As Chilkat.Xml
            Dim prova As Chilkat.Xml = Nothing
            Dim nodo_oggetto As Chilkat.Xml = xmlRequisitiMinimi.NewChild("Edificio", "")
            nodo_oggetto.AddAttribute("id", "")

            ' The whole building is checked first, with an empty guid and with the FER flag set to
            ' False.
            VerificheEPDM90(xml_edificio_progetto, xml_edificio_riferimento, xml_edificio_riferimento_standard, nodo_oggetto, False, "Edificio", "", xmlprogetto1)

            ' The loop starts at the first Zona under the project EP node. The Tag test skips any
            ' sibling with a different tag, and under Option Compare Text that test ignores case.
            xml_edificio_progetto = xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Zona")

            While Not xml_edificio_progetto Is Nothing
                If xml_edificio_progetto.Tag = "Zona" Then
                    Dim guid = xml_edificio_progetto.GetAttrValue("guid")
                    Dim id = xml_edificio_progetto.GetAttrValue("id")

                    nodo_oggetto = xmlRequisitiMinimi.NewChild("Zona", "")
                    nodo_oggetto.AddAttribute("guid", guid)
                    nodo_oggetto.AddAttribute("id", id)

                    xml_edificio_riferimento = xmlOUTEr.FindChild("Edificio_Riferimento|Edifici|Edificio|EP")
                    ' Zones are paired by guid, not by position, so the zone order may differ
                    ' between trees. A guid with no match gives Nothing, which VerificheEPDM90
                    ' receives unchanged.
                    prova = xml_edificio_riferimento.SearchForAttribute(xml_edificio_riferimento, "Zona", "guid", guid)

                    xml_edificio_riferimento_standard = xmlOUTEr.FindChild("Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard")
                    zona = xml_edificio_riferimento_standard.SearchForAttribute(xml_edificio_riferimento_standard, "Zona", "guid", guid)

                    VerificheEPDM90(xml_edificio_progetto, prova, zona, nodo_oggetto, False, "Zona", guid, xmlprogetto1)

                End If

                xml_edificio_progetto = xml_edificio_progetto.NextSibling
            End While
            ' Later stages look up this tree by the name Requisiti_Minimi, so this stage must run
            ' before them.
            xmlOUTEr.AddChildTree(xmlRequisitiMinimi)

            mCalcolo.cNuovoMessaggio(2, "Verifiche requisiti minimi eseguite!")


        End If

        If MsgBox("Calcolo edificio zero", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            'calcolo l'edificio di riferimento 2019 secondo le norme decreto Requisiti minimi e fac simile APE
            'xmlprogetto --> dati completi con correzione area pannelli
            If xmlprogetto1.FindChild("Dati_Generali|Edificio_Energia_Quasi_Zero").Content = "True" Then
                'effettuare il calcolo solo se richiesto il calcolo
                mFunctionXml.XMLPointerToPath(xmlPERif2019, "Edifici|Edificio")

                ' Both trees are read back from xmlOUTEr, so the standard reference stage and the
                ' minimum requirements stage must have run in this session or an earlier one.
                Dim xmlScalaEpglLim As Chilkat.Xml = mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Riferimento_Standard")
                xmlRequisitiMinimi = mCreaXMLRes.xmlOUTEr.FindChild("Requisiti_Minimi")
                EdificioEnergiaQuasiZero(xmlPERif2019, xmlprogetto1, xmlScalaEpglLim, xmlzero1, xmlRequisitiMinimi)

                ' The near-zero tree built into xmlzero1 is attached under the existing
                ' Edificio_Zero node of xmlOUTEr.
                mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Zero").AddChildTree(xmlzero1)

            End If

        End If

        'calcolo ape convenzionale
        If MsgBox("Calcolo ape convenzionale", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then

            ' The APE is computed only when regularPROVersion is set, the ApeConvenzionale section
            ' exists, and its Incluso value reads "True".
            If regularPROVersion Then
                If xmlprogetto1.FindChild("Dati_Generali|ApeConvenzionale") IsNot Nothing Then
                    If mFunctionXml.XMLValueFromPath(xmlprogetto1, "Dati_Generali|ApeConvenzionale|Incluso") = "True" Then
                        Dim xmlScalaEpglLim As Chilkat.Xml = mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Riferimento_Standard")
                        xmlRequisitiMinimi = mCreaXMLRes.xmlOUTEr.FindChild("Requisiti_Minimi")

                        Call CalcoloXApeConvenzionale(xmlScalaEpglLim, xmlRequisitiMinimi)

                    End If
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Runs the same building and per-zone comparison as the prompted requirements stage, without
    ''' prompts and using the module-level xmlProgetto. It returns True on every path.
    ''' </summary>
    Public Function CalcoloDecretoRMinimi() As Boolean
        Dim xmlRequisitiMinimi As New Chilkat.Xml
        Dim prova As Chilkat.Xml = Nothing
        Dim prova2 As Chilkat.Xml = Nothing

        mFunctionXml.clearXML(xmlRequisitiMinimi, "Requisiti_Minimi")

        Dim xml_edificio_progetto As Chilkat.Xml = xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Edificio")
        Dim xml_edificio_riferimento As Chilkat.Xml = xmlOUTEr.FindChild("Edificio_Riferimento|Edifici|Edificio|EP|Edificio")
        Dim xml_edificio_riferimento_standard As Chilkat.Xml = xmlOUTEr.FindChild("Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard|Edificio")
        Dim nodo_oggetto As Chilkat.Xml = xmlRequisitiMinimi.NewChild("Edificio", "")

        nodo_oggetto.AddAttribute("id", "")

        VerificheEPDM90(xml_edificio_progetto, xml_edificio_riferimento, xml_edificio_riferimento_standard, nodo_oggetto, False, "Edificio", "", xmlProgetto)

        xml_edificio_progetto = xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Zona")

        While Not xml_edificio_progetto Is Nothing
            If xml_edificio_progetto.Tag = "Zona" Then
                Dim guid = xml_edificio_progetto.GetAttrValue("guid")
                Dim id = xml_edificio_progetto.GetAttrValue("id")

                nodo_oggetto = xmlRequisitiMinimi.NewChild("Zona", "")
                nodo_oggetto.AddAttribute("guid", guid)
                nodo_oggetto.AddAttribute("id", id)

                xml_edificio_riferimento = xmlOUTEr.FindChild("Edificio_Riferimento|Edifici|Edificio|EP")
                prova = xml_edificio_riferimento.SearchForAttribute(xml_edificio_riferimento, "Zona", "guid", guid)

                xml_edificio_riferimento_standard = xmlOUTEr.FindChild("Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard")
                prova2 = xml_edificio_riferimento_standard.SearchForAttribute(xml_edificio_riferimento_standard, "Zona", "guid", guid)

                Call VerificheEPDM90(xml_edificio_progetto, prova, prova2, nodo_oggetto, False, "Zona", guid, xmlProgetto)
            End If

            xml_edificio_progetto = xml_edificio_progetto.NextSibling
        End While

        mCreaXMLRes.xmlOUTEr.AddChildTree(xmlRequisitiMinimi)

        mCalcolo.cNuovoMessaggio(2, "Verifiche requisiti minimi eseguite!")

        Return True
    End Function

    ''' <summary>
    ''' Appends xmlOUTZERO under Edificio_Zero and posts the completion message even when the
    ''' project flag is off. In that case the tree is still empty and the function returns False.
    ''' </summary>
    Public Function CalcoloEZero() As Boolean

        Dim xmlOUTZERO As New Chilkat.Xml

        Dim CalcoloEseguito As Boolean = False
        If xmlprogetto.FindChild("Dati_Generali|Edificio_Energia_Quasi_Zero").Content = "True" Then
            Call mFunctionXml.XMLPointerToPath(xmlPERif2019, "Edifici|Edificio")

            Dim xmlScalaEpglLim As Chilkat.Xml = xmlOUTEr.FindChild("Edificio_Riferimento_Standard")
            Dim xmlRequisitiMinimi As Chilkat.Xml = xmlOUTEr.FindChild("Requisiti_Minimi")
            CalcoloEseguito = EdificioEnergiaQuasiZero(xmlPERif2019, xmlprogetto, xmlScalaEpglLim, xmlOUTZERO, xmlRequisitiMinimi)
        End If

        mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Zero").AddChildTree(xmlOUTZERO)
        xmlOUTZERO = Nothing

        mCalcolo.cNuovoMessaggio(2, "Calcolo edificio energia quasi zero eseguito!")

        Return CalcoloEseguito
    End Function


    ''' <summary>
    ''' Runs the whole chain without prompts, building the standard reference with
    ''' CalcoloScalaEpglLIM. It returns True on every path, including when CalcoloScalaEpglLIM fails
    ''' and no other step runs.
    ''' </summary>
    Public Function DML90vecchio(xmlprogetto1 As Chilkat.Xml, xmlEdificioRiferimento1 As Chilkat.Xml, ByRef xmlzero1 As Chilkat.Xml) As Boolean
        'serie di calcoli da fare per ottenere l'edificio secondo le normative standard e le verifiche richieste
        'xmlprogetto1 --> dati completi con correzione area pannelli
        'chiedo il calcolo sull'edificio di riferimento standard
        Dim xmlScalaEpglLim As Chilkat.Xml
        Dim xmlRequisitiMinimi As Chilkat.Xml = New Chilkat.Xml
        Dim CalcoloEseguito As Boolean
        'son sicuro che la variabile continua a puntare al punto giusto come se fosse 
        mFunctionXml.clearXML(xmlRequisitiMinimi, "Requisiti_Minimi")

        CalcoloEseguito = True
        'carico la matrice definita prima
        CaricaTrasmittanze2019()

        If CalcoloScalaEpglLIM(xmlprogetto1, xmlPERif2019) Then
            cNuovoMessaggio(2, "Calcolo edificio di riferimento standard eseguito!")

            'creo l'edificio di riferimento standard
            mCreaXMLRes.CreaXMLResErifstandard()

            mCalcolo.DatiC = Nothing
            mCalcolo.DatiC = New cDatiCalc

            'edificio di riferimento
            CaricaTrasmittanze(mVariabili.Id_Procedura_Trasm)

            Call EdificioDIRiferimento()


            cNuovoMessaggio(2, "Calcolo edificio di riferimento eseguito!")

            'creo l'edificio di riferimento
            mCreaXMLRes.CreaXMLResErif()

            'devo fare una verifica per ogni zona tra quello di progetto, di riferimento reale e di riferimento standard
            Dim xml_edificio_progetto As Chilkat.Xml = xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Edificio")
            Dim xml_edificio_riferimento As Chilkat.Xml = xmlOUTEr.FindChild("Edificio_Riferimento|Edifici|Edificio|EP|Edificio")
            Dim xml_edificio_riferimento_standard As Chilkat.Xml = xmlOUTEr.FindChild("Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard|Edificio")

            Dim zona As Chilkat.Xml
            Dim prova As Chilkat.Xml = Nothing
            Dim nodo_oggetto As Chilkat.Xml = xmlRequisitiMinimi.NewChild("Edificio", "")
            nodo_oggetto.AddAttribute("id", "")

            VerificheEPDM90(xml_edificio_progetto, xml_edificio_riferimento, xml_edificio_riferimento_standard, nodo_oggetto, False, "Edificio", "", xmlprogetto1)

            xml_edificio_progetto = xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Zona")

            While Not xml_edificio_progetto Is Nothing
                If xml_edificio_progetto.Tag = "Zona" Then
                    Dim guid = xml_edificio_progetto.GetAttrValue("guid")
                    Dim id = xml_edificio_progetto.GetAttrValue("id")

                    nodo_oggetto = xmlRequisitiMinimi.NewChild("Zona", "")
                    nodo_oggetto.AddAttribute("guid", guid)
                    nodo_oggetto.AddAttribute("id", id)

                    xml_edificio_riferimento = xmlOUTEr.FindChild("Edificio_Riferimento|Edifici|Edificio|EP")
                    prova = xml_edificio_riferimento.SearchForAttribute(xml_edificio_riferimento, "Zona", "guid", guid)

                    xml_edificio_riferimento_standard = xmlOUTEr.FindChild("Edificio_Riferimento_Standard|Calcolo_Edificio_Riferimento_Standard")
                    zona = xml_edificio_riferimento_standard.SearchForAttribute(xml_edificio_riferimento_standard, "Zona", "guid", guid)

                    VerificheEPDM90(xml_edificio_progetto, prova, zona, nodo_oggetto, False, "Zona", guid, xmlprogetto1)

                End If

                xml_edificio_progetto = xml_edificio_progetto.NextSibling
            End While
            xmlOUTEr.AddChildTree(xmlRequisitiMinimi)

            mCalcolo.cNuovoMessaggio(2, "Verifiche requisiti minimi eseguite!")
            'calcolo l'edificio di riferimento 2019 secondo le norme decreto Requisiti minimi e fac simile APE
            'xmlprogetto --> dati completi con correzione area pannelli
            Dim xmlprogetto2015 As Chilkat.Xml = New Chilkat.Xml

            If xmlprogetto1.FindChild("Dati_Generali|Edificio_Energia_Quasi_Zero").Content = "True" Then
                CaricaTrasmittanze("2019/2021")
                ' The project is copied by reserialising it, so ModificaXMLINput applying the 2015
                ' limits changes only the copy and leaves xmlprogetto1 as it was.
                xmlprogetto2015.LoadXml(xmlprogetto1.GetXml)
                ModificaXMLINput(XMLPointerToPath(xmlprogetto2015, "Edifici|Edificio"), False, TLimite2015)

                ' If the envelope calculation on the 2015 copy fails, the function returns at once
                ' and the conventional APE step is skipped.
                If CalcoloInvolucro(xmlprogetto2015, True) Then

                    xmlScalaEpglLim = mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Riferimento_Standard")
                    xmlRequisitiMinimi = mCreaXMLRes.xmlOUTEr.FindChild("Requisiti_Minimi")

                    ' The 2015 copy feeds only CalcoloInvolucro; the near-zero check itself
                    ' receives xmlPERif2019 and the original project.
                    EdificioEnergiaQuasiZero(xmlPERif2019, xmlprogetto1, xmlScalaEpglLim, xmlzero1, xmlRequisitiMinimi)

                    mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Zero").AddChildTree(xmlzero1)

                Else
                    Return CalcoloEseguito
                End If
            End If

            'calcolo ape convenzionale
            If regularPROVersion Then
                If xmlprogetto1.FindChild("Dati_Generali|ApeConvenzionale") IsNot Nothing Then
                    If mFunctionXml.XMLValueFromPath(xmlprogetto1, "Dati_Generali|ApeConvenzionale|Incluso") = "True" Then
                        xmlScalaEpglLim = mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Riferimento_Standard")
                        xmlRequisitiMinimi = mCreaXMLRes.xmlOUTEr.FindChild("Requisiti_Minimi")

                        Call CalcoloXApeConvenzionale(xmlScalaEpglLim, xmlRequisitiMinimi)

                    End If
                End If

            End If

        End If

        Return CalcoloEseguito


    End Function

    ''' <summary>
    ''' The outcome depends on Incluso. "True" returns the result of CalcoloXApeConvenzionale, and
    ''' "False" returns True without calculating. Any other value, such as an empty one, posts a
    ''' severity-0 message and returns False. The function also returns False when not
    ''' regularPROVersion or when the ApeConvenzionale section is absent.
    ''' </summary>
    Public Function CalcoloAPEConvenzionale()

        Dim CalcoloEseguito As Boolean

        If regularPROVersion Then

            If xmlprogetto.FindChild("Dati_Generali|ApeConvenzionale") IsNot Nothing Then
                If mFunctionXml.XMLValueFromPath(xmlprogetto, "Dati_Generali|ApeConvenzionale|Incluso") = "True" Then
                    Dim xmlScalaEpglLim As Chilkat.Xml = mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Riferimento_Standard")
                    Dim xmlRequisitiMinimi As Chilkat.Xml = mCreaXMLRes.xmlOUTEr.FindChild("Requisiti_Minimi")

                    CalcoloEseguito = CalcoloXApeConvenzionale(xmlScalaEpglLim, xmlRequisitiMinimi)

                ElseIf mFunctionXml.XMLValueFromPath(xmlprogetto, "Dati_Generali|ApeConvenzionale|Incluso") = "False" Then    'Richiesto e non incluso; in quel caso non devo calcolarlo

                    CalcoloEseguito = True
                Else
                    mCalcolo.cNuovoMessaggio(0, "Dati generali non aggiornati. Confermare i valori di Pagina iniziale - Generale.")
                End If
            End If
        End If

        Return CalcoloEseguito

    End Function


    ''' <summary>
    ''' Recalculates the standard reference tree and compares the project with the near-zero and
    ''' standard reference results, for the whole building and for each zone. It fills xmlzero1 with
    ''' Edificio and Zona nodes, writes "true"/"false" into the Edificio_Energia_Quasi_Zero nodes of
    ''' xmlresERif (the Requisiti_Minimi tree), and stores the EZero and FER flags in DatiC. It
    ''' returns True on every path.
    ''' </summary>
    Public Function EdificioEnergiaQuasiZero(xml2019 As Chilkat.Xml, xmlprogetto1 As Chilkat.Xml, ByRef xmlScalaEpglLim1 As Chilkat.Xml, ByRef xmlzero1 As Chilkat.Xml, ByRef xmlresERif As Chilkat.Xml) As Boolean
        Dim xmlresERifZONA As New Chilkat.Xml
        Dim xmlzero_ass1 As New Chilkat.Xml
        Dim xmlprogetto_id_generale As Chilkat.Xml = XMLPointerToPath(xmlprogetto1, "Dati_Generali")
        ' Option Compare Text makes these tests case-insensitive: "TRUE" or "true" in
        ' Dati_Generali sets a flag, and any other value or an empty one clears it.
        Dim FER_potenza As Boolean = IIf(XMLValueFromPath(xmlprogetto_id_generale, "Potenza") = "True", True, False)
        Dim FER_pannelli As Boolean = IIf(XMLValueFromPath(xmlprogetto_id_generale, "Pannelli") = "True", True, False)

        Dim verificaFERglobale As Boolean = True
        Dim zona As Chilkat.Xml
        Dim srcIdGuidZona As String
        Dim aa As Chilkat.Xml
        Dim bb As Chilkat.Xml
        Dim scala_zona As Chilkat.Xml
        Dim oggetto_zero As Chilkat.Xml
        Dim zonaFER As Chilkat.Xml
        Dim zonaID As Chilkat.Xml
        Dim xmlFERge As Chilkat.Xml
        Dim xmlFERzo As Chilkat.Xml

        'inizializzo la classe che contiene tutti i dati
        mCalcolo.DatiC = Nothing
        ' DatiC is replaced here, so the ZoneT entries that are read later by guid must be created
        ' by the calculations that run in between.
        mCalcolo.DatiC = New cDatiCalc
        'prendo la parte che mi serve da zerttut
        Dim zonaZero As Chilkat.Xml

        clearXML(xmlzero_ass1, "Edificio_Zero")

        'calcolo edificio /zona e aggiorno il file xmlres
        CalcoloQhDM90(xml2019, False)

        cNuovoMessaggio(2, "Calcolo edificio di riferimento standard eseguito!")

        ' The Edificio_Zero paths read just below are looked up only after this call.
        Call CreaXMLEdificioZero()

        'scorro solo l'edificio che mi serve per l'edificio zero
        Dim xml_edificio_progetto As Chilkat.Xml = mCreaXMLRes.xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Edificio")
        Dim xml_edificio_zero As Chilkat.Xml = mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Zero|Edifici|Edificio|EP|Edificio")
        Dim xml_edificio_riferimento_standard As Chilkat.Xml = xmlScalaEpglLim1.FindChild("Calcolo_Edificio_Riferimento_Standard|Edificio")

        ' The caller's tree becomes the building node itself: it gets the tag Edificio and an
        ' empty id, and each zone is later added as its child.
        xmlzero1.Tag = "Edificio"
        xmlzero1.AddAttribute("id", "")

        'scorro tutte le zone del edificio guid gia presente sullo zone selezionata

        zona = xmlzero1

        ' This path requires the Edificio node of Requisiti_Minimi to contain
        ' Globale|Altre_Verifiche|Edificio_Energia_Quasi_Zero, because Content is set on it later.
        zonaFER = xmlresERif.FindChild("Edificio").FindChild("Globale|Altre_Verifiche|Edificio_Energia_Quasi_Zero")
        ' The FER flag is True only for this building-level check; each zone is checked with
        ' False.
        VerificheEPDM90(xml_edificio_progetto, xml_edificio_zero, xml_edificio_riferimento_standard, zona, verificaFERglobale, "Edificio", "", xmlprogetto1)
        ' Both FER options must be True for the building to pass. For example, Potenza True and
        ' Pannelli False makes Not Pannelli True, so the result is False.
        If Not FER_potenza Or Not FER_pannelli Then verificaFERglobale = False
        xmlFERge = mCreaXMLRes.xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Edificio|FER")
        If xmlFERge IsNot Nothing Then
            ' Saving to zona.xml and loading it back gives an independent copy of the FER subtree
            ' to graft into xmlzero1. The file is deleted further down.
            xmlFERge.SaveXml(mCalcolo.extractPath + "zona.xml")
            xmlresERifZONA.LoadXmlFile(mCalcolo.extractPath + "zona.xml")

            ' ACS coverage counts only when the building's Acqua_Calda_Sanitaria|Incluso reads
            ' "True"; a "Negativa" global coverage fails the check in every case.
            If XMLValueFromPath(xmlFERge.GetParent, "Acqua_Calda_Sanitaria|Incluso") = "True" Then

                If xmlresERifZONA.FindChild("Copertura_ACS|Verifica_QR").Content = "Negativa" Then
                    verificaFERglobale = False
                End If
            End If

            If xmlresERifZONA.FindChild("Copertura_Globale|Verifica_QR").Content = "Negativa" Then
                verificaFERglobale = False
            End If

            ' Globale is looked up under xmlzero1 after VerificheEPDM90 has written into it
            ' through zona, which refers to that same tree.
            aa = xmlzero1.FindChild("Globale")

            Call aa.AddChildTree(xmlresERifZONA)
            Call aa.NewChild("Potenza", IIf(FER_potenza, "True", "False"))
            Call aa.NewChild("Pannelli", IIf(FER_pannelli, "True", "False"))
            Call aa.NewChild("Verifica", IIf(verificaFERglobale, "True", "False"))

            ' Requisiti_Minimi gets lower-case text and the zero tree gets title case; comparisons
            ' in this module ignore that difference.
            zonaFER.Content = IIf(verificaFERglobale, "true", "false")
            DatiC.EZero = verificaFERglobale

            Kill(extractPath + "Zona.xml")

        End If

        'scorro tutte le zone del edificio

        xml_edificio_progetto = mCreaXMLRes.xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP|Zona")
        ' Each zone starts from True, so its Verifica and EZero rest on its own coverage and flags.
        While Not xml_edificio_progetto Is Nothing
            If xml_edificio_progetto.Tag = "Zona" Then
                verificaFERglobale = True
                srcIdGuidZona = xml_edificio_progetto.GetAttrValue("guid")
                zona = xmlzero1.NewChild("Zona", "")
                zona.AddAttribute("guid", srcIdGuidZona)
                ' Each project zone's guid must also exist as a Zona in Requisiti_Minimi, because
                ' FindChild is called directly on the result of the search.
                zonaFER = xmlresERif.SearchForAttribute(xmlresERif, "Zona", "guid", srcIdGuidZona).FindChild("Globale|Altre_Verifiche|Edificio_Energia_Quasi_Zero")


                xml_edificio_zero = mCreaXMLRes.xmlOUTEr.FindChild("Edificio_Zero|Edifici|Edificio|EP")
                ' oggetto_zero is reassigned only when Edificio_Zero|Edifici|Edificio|EP exists;
                ' otherwise it keeps the previous zone's match, or Nothing on the first zone.
                If xml_edificio_zero IsNot Nothing Then
                    oggetto_zero = xml_edificio_zero.SearchForAttribute(xml_edificio_zero, "Zona", "guid", srcIdGuidZona)
                End If
                scala_zona = xmlScalaEpglLim1.FindChild("Calcolo_Edificio_Riferimento_Standard")
                zonaZero = scala_zona.SearchForAttribute(scala_zona, "Zona", "guid", srcIdGuidZona)
                VerificheEPDM90(xml_edificio_progetto, oggetto_zero, zonaZero, zona, False, "Zona", srcIdGuidZona, xmlprogetto1)

                aa = mCreaXMLRes.xmlOUT.FindChild("Calcolo_11300|Edifici|Edificio|EP")
                zonaID = aa.SearchForAttribute(aa, "Zona", "guid", srcIdGuidZona)
                ' A zone whose guid is missing from the project's EP keeps its Zona node in
                ' xmlzero1, but gets no FER data and no EZero value in DatiC.
                If zonaID IsNot Nothing Then
                    xmlFERzo = zonaID.FindChild("FER")
                    ' When the zone has no FER child, xmlresERifZONA still holds the content
                    ' loaded earlier (the building's FER or the previous zone's), and this zone's
                    ' checks use that content.
                    If xmlFERzo IsNot Nothing Then xmlresERifZONA.LoadXml(xmlFERzo.GetXml)

                    ' As at building level, a "Negativa" ACS coverage fails the zone only when
                    ' that zone includes domestic hot water.
                    If zonaID.FindChild("Acqua_Calda_Sanitaria|Incluso").Content = "True" Then

                        If XMLValueFromPath(xmlresERifZONA, "Copertura_ACS|Verifica_QR") = "Negativa" Then
                            verificaFERglobale = False
                        End If
                    End If

                    If XMLValueFromPath(xmlresERifZONA, "Copertura_Globale|Verifica_QR") = "Negativa" Then
                        verificaFERglobale = False
                    End If

                    If Not FER_potenza Or Not FER_pannelli Then verificaFERglobale = False

                    bb = zona.FindChild("Globale")

                    Call bb.AddChildTree(xmlresERifZONA)
                    ' DatiC.ZoneT must hold an entry keyed by this guid; Item does the lookup.
                    DatiC.ZoneT.Item(srcIdGuidZona).Fer.Potenza = FER_potenza
                    DatiC.ZoneT.Item(srcIdGuidZona).Fer.Pannelli = FER_pannelli

                    Call bb.NewChild("Potenza", IIf(FER_potenza, "True", "False"))
                    Call bb.NewChild("Pannelli", IIf(FER_pannelli, "True", "False"))
                    Call bb.NewChild("Verifica", IIf(verificaFERglobale, "True", "False"))

                    zonaFER.Content = IIf(verificaFERglobale, "true", "false")
                    DatiC.ZoneT.Item(srcIdGuidZona).EZero = verificaFERglobale

                End If
            End If

            xml_edificio_progetto = xml_edificio_progetto.NextSibling
        End While

        ' The building-level FER options go to DatiC.IFer only after every zone has been
        ' processed.
        DatiC.IFer.Potenza = FER_potenza
        DatiC.IFer.Pannelli = FER_pannelli

        If Not FER_potenza Or Not FER_pannelli Then verificaFERglobale = False

        Return True

    End Function


End Module
