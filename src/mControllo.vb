' Validates a building energy project, held as Chilkat Xml trees, before the calculation runs, and
' prepares the data for that calculation. Controllo11300 is the entry point. It checks the
' climatic data, the structures through ControlloStrutture and the coordinates through
' ControlloCoordinate. It then runs AllineamentoStrutture and the envelope calculation, inspects
' the zones and plant generators, and finally moves some generator subsystems within their lists.
' AllineamentoStrutture chains the alignment helpers and calls ControlloVentilazione for each
' building, which may copy zone ventilation into rooms through AllineaVentilazione. Every check
' reports to the user through mCalcolo.cNuovoMessaggio. caricaValoriGlobaliPerVerifiche separately
' fills the globals used by the verifications: intervention scope, irradiance limit and material
' tables.
Option Compare Text

Imports Chilkat

Partial Module mControllo
    ''' <summary>
    ''' When False, AllineamentoStrutture skips AllineamentoMaterialiInStrutture entirely, because
    ''' AndAlso never evaluates the call.
    ''' </summary>
    Public EseguiAllineamento As Boolean
    Public Irradianza As Single

    ''' <summary>
    ''' Codes of Tipo_Di_Componente|Codice compared by ControlloStrutture; only SU_TERRENO and
    ''' SPAZIO_AERATO are tested in this module.
    ''' </summary>
    Private Const SU_TERRENO = 0
    Private Const SPAZIO_AERATO = 1
    Private Const interrato = 2
    Private Const INTERR_NONRISC = 3

    Public Const SCHEDA_OPACO = 1
    Public Const SCHEDA_TRASP = 2
    Public Const SCHEDA_AMB_NCLIMA1 = 3
    Public Const SCHEDA_AMB_NCLIMA2 = 4
    Public Const SCHEDA_AMB_TEMPDIV = 5
    Public Const SCHEDA_PAV_OR = 6
    Public Const SCHEDA_PAV_VE = 7

    Private condContorno As New System.Collections.ObjectModel.ObservableCollection(Of VIgroCondizioniContorno)
    Private condSuperficiale As New System.Collections.ObjectModel.ObservableCollection(Of VIgroCondensaSuperficiale)
    Private condInterstiziale As New System.Collections.ObjectModel.ObservableCollection(Of VIgroCondensaInterstiz)

    ''' <summary>
    ''' Posts a level 0 message that names the component, its grid row in the Trasmissione tab, the
    ''' zone and the room; tipo is the kind of component the row was expected to hold.
    ''' </summary>
    Public Sub MSG_CMP_ERRATO(codice As String, riga As Integer, idzona As String, idambiente As String, tipo As String)
        Dim msg As String = "Il componente " & codice & ", presente nella riga " & riga & " della griglia della scheda Trasmissione della zona " & idzona & ", dell' ambiente " & idambiente & ", non esiste o non è un " & tipo & "!"
        mCalcolo.cNuovoMessaggio(0, msg)
    End Sub
    ''' <summary>
    ''' Same location details as MSG_CMP_ERRATO, but the text asks the user to check inconsistent
    ''' data rather than stating that the component is missing.
    ''' </summary>
    Public Sub MSG_CMP_INCONGRUENTE(codice As String, riga As Integer, idzona As String, idambiente As String)
        Dim msg As String = "Verificare l'incongruenza dei dati per il componente " & codice & ", presente nella riga " & riga & " della griglia della scheda Trasmissione della zona " & idzona & ", dell'ambiente " & idambiente & "!"
        mCalcolo.cNuovoMessaggio(0, msg)
    End Sub

#Region "Controllo"
    ''' <summary>
    ''' Returns True only when execution reaches the end of the generator-reordering step. Every
    ''' earlier failure jumps to Fine, which adds the generic abort message after whatever specific
    ''' message the failing check already posted.
    ''' </summary>
    Public Function Controllo11300(silentmode As Boolean) As Boolean
        ' An empty climatic zone is treated as missing climatic data, and nothing else is checked.
        If mCalcolo.DClimatici.pZonaClimatica = "" Then
            mCalcolo.cNuovoMessaggio(0, "Attenzione: mancano i dati climatici!")
            GoTo Fine
        End If

        Dim xmlenv As Xml
        Dim xmlch As Xml = New Xml
        ' res stays False unless the final step completes, so every GoTo Fine produces a False
        ' result.
        Dim res As Boolean = False
        Dim XmlTX As Xml
        Dim XmlGN As Xml
        Dim XmlTemp As Xml
        Dim bCalcolo As Boolean
        Dim cod As String
        Dim j As Integer
        Dim k As Integer

        ' ControlloStrutture works on the global structure tables, so it runs before pXmlProgetto
        ' is assigned on the next line.
        If ControlloStrutture() = False Then GoTo Fine
        mCalcolo.pXmlProgetto = xmlPrj.FindChild("Progetto")
        ' se richiesto, eseguo il calcolo automatico dati climatici
        If mCalcolo.pXmlProgetto.FindChild("Dati_Climatici|Origine_Gradi_Giorno").Content = "Automatico" Then
            mCalcolo.cNuovoMessaggio(1, _
               "E' stato richiesto il calcolo automatico dei gradi giorno. Ad oggi è in vigore il DPR 412/93. E' consigliato l'inserimento manuale del valore.")
        End If
        If ControlloCoordinate(mCalcolo.pXmlProgetto.FindChild("Dati_Climatici")) = False Then GoTo Fine
        ' Alignment runs before CalcoloInvolucro, so the envelope heat exchanges are computed on
        ' the aligned structures; a failure in either step aborts.
        If AllineamentoStrutture(mCalcolo.pXmlProgetto) = False Then GoTo Fine
        ' calcolo gli scambi termici anche con le nuove tabelle..
        If mDML90.CalcoloInvolucro(mCalcolo.pXmlProgetto, False) = False Then GoTo Fine

        ' controlli preliminari sull'esistenza delle masse nelle zone
        XmlTemp = mCalcolo.pXmlProgetto.FindChild("Edifici").FirstChild.FindChild("Zone")
        ' Only the zones of the first building are scanned; GetChild is zero-based, hence j - 1. A
        ' zone whose Capacita_Termica is absent or has no children only gets a warning.
        For j = 1 To XmlTemp.NumChildren
            xmlenv = XmlTemp.GetChild(j - 1)
            If xmlenv IsNot Nothing Then
                bCalcolo = False
                XmlGN = xmlenv.FindChild("Capacita_Termica")
                If XmlGN Is Nothing Then
                    bCalcolo = True
                Else
                    If XmlGN.NumChildren = 0 Then
                        bCalcolo = True
                    End If
                End If
                If bCalcolo Then
                    mCalcolo.cNuovoMessaggio(1, "La zona '" & xmlenv.GetAttrValue("id") & "' è priva di elementi per il calcolo della capacità termica. Il risultato energetico può risultare falsato.")
                End If
            End If
        Next

        ' With exactly one zone, a dedicated plant (Impianto_Autonomo "True") for heating, cooling
        ' or hot water is rejected and the whole check aborts.
        XmlTemp = mCalcolo.pXmlProgetto.FindChild("Edifici").FirstChild.FindChild("Zone")
        If XmlTemp.NumChildren = 1 Then
            XmlTX = XMLPointerToPath(XmlTemp.FirstChild, "Dati_Generali|Servizi_Inclusi")
            If XmlTX Is Nothing Then
            Else
                ' Replace turns the node name into readable text for the message, e.g.
                ' "Acqua_Calda_Sanitaria" becomes "Acqua Calda Sanitaria".
                For Each cod In {"Riscaldamento", "Raffrescamento", "Acqua_Calda_Sanitaria"}
                    xmlch = XmlTX.FindChild(cod & "|" & "Impianto_Autonomo")
                    If xmlch IsNot Nothing Then
                        If xmlch.Content = "True" Then
                            mCalcolo.cNuovoMessaggio(0, "Con una sola unità immobiliare non è possibile selezionare 'Impianto dedicato' per il servizio: " & Replace(cod, "_", " ") & ".")
                            GoTo Fine
                        End If
                    End If
                Next
            End If
        Else
            ' With several zones, three scans warn when a zone that shares a service
            ' (Impianto_Autonomo "False") still defines its own generator for it; these are
            ' warnings only.
            bCalcolo = False
            XmlTemp = mCalcolo.pXmlProgetto.FindChild("Edifici|Edificio|Zone|Zona")
            ' A zone with no Servizi_Inclusi ends the scan, so zones after it are not inspected.
            Do Until XmlTemp Is Nothing
                ' controllo la presenza di sottosistemi per il riscaldamento nelle altre zone..
                XmlTX = XmlTemp.FindChild("Dati_Generali|Servizi_Inclusi")
                If XmlTX Is Nothing Then
                    Exit Do
                Else
                    XmlGN = XmlTX.FindChild("Riscaldamento|Impianto_Autonomo")
                    If XmlGN IsNot Nothing Then
                        If XmlGN.Content = "False" Then
                            '05072013
                            If XmlTemp.FindChild("Impianto") IsNot Nothing Then
                                If XmlTemp.FindChild("Impianto|Riscaldamento_ACS") IsNot Nothing Then
                                    XmlGN = XmlTemp.FindChild("Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                                    ' Both branches leave the loop, so only the first Sottosistema
                                    ' of each zone is tested. A Utilizzo code of 2 or more
                                    ' triggers the heating warning, and it can be posted once per
                                    ' qualifying zone.
                                    Do Until XmlGN Is Nothing
                                        If LoadNum(XmlGN.FindChild("Utilizzo|Codice").Content) >= 2 Then
                                            mCalcolo.cNuovoMessaggio(1, "E' stato definito un generatore del riscaldamento nelle zone. Controllare se è necessario selezionare l'opzione 'Impianto dedicato'")
                                            Exit Do
                                        Else
                                            Exit Do
                                        End If
                                    Loop
                                    If bCalcolo = True Then Exit Do
                                End If
                            End If
                        End If
                    End If
                End If
                XmlTemp = XmlTemp.NextSibling
            Loop
            bCalcolo = False
            XmlTemp = mCalcolo.pXmlProgetto.FindChild("Edifici|Edificio|Zone|Zona")
            Do Until XmlTemp Is Nothing
                ' controllo la presenza di sottosistemi per l'ACS nelle altre zone..
                XmlTX = XmlTemp.FindChild("Dati_Generali|Servizi_Inclusi")
                If XmlTX Is Nothing Then
                    Exit Do
                Else
                    XmlGN = XmlTX.FindChild("Acqua_Calda_Sanitaria|Impianto_Autonomo")
                    If XmlGN IsNot Nothing Then
                        If XmlGN.Content = "False" Then
                            '05072013
                            If XmlTemp.FindChild("Impianto") IsNot Nothing Then
                                If XmlTemp.FindChild("Impianto|Riscaldamento_ACS") IsNot Nothing Then
                                    XmlGN = XmlTemp.FindChild("Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                                    Do Until XmlGN Is Nothing
                                        ' Hot-water warning for Utilizzo code 1 or above 2: e.g. 1
                                        ' and 3 warn, while 2 does not. Code 3 therefore warns in
                                        ' both the heating and the hot-water scans.
                                        If LoadNum(XmlGN.FindChild("Utilizzo|Codice").Content) = 1 Or LoadNum(XmlGN.FindChild("Utilizzo|Codice").Content) > 2 Then
                                            mCalcolo.cNuovoMessaggio(1, "E' stato definito un generatore per acqua calda sanitaria nelle zone. Controllare se è necessario selezionare l'opzione 'Impianto dedicato'")
                                            Exit Do
                                        Else
                                            Exit Do
                                        End If
                                    Loop
                                    If bCalcolo Then Exit Do
                                End If
                            End If
                        End If
                    End If
                End If
                XmlTemp = XmlTemp.NextSibling
            Loop
            ' Cooling uses the presence of Generazione|Descrizione as the sign of a generator; the
            ' first warning ends the scan, so at most one cooling message appears.
            XmlTemp = mCalcolo.pXmlProgetto.FindChild("Edifici|Edificio|Zone|Zona")
            Do Until XmlTemp Is Nothing
                ' controllo la presenza di sottosistemi per il raffrescamento nelle altre zone..
                XmlTX = XmlTemp.FindChild("Dati_Generali|Servizi_Inclusi")
                If XmlTX Is Nothing Then
                    Exit Do
                Else
                    XmlGN = XmlTX.FindChild("Raffrescamento|Impianto_Autonomo")
                    If XmlGN IsNot Nothing Then
                        If XmlGN.Content = "False" Then
                            If XmlTemp.FindChild("Impianto") IsNot Nothing Then
                                If XmlTemp.FindChild("Impianto|Raffrescamento") IsNot Nothing Then
                                    If XmlTemp.FindChild("Impianto|Raffrescamento|Generazione") IsNot Nothing Then
                                        If XmlTemp.FindChild("Impianto|Raffrescamento|Generazione|Descrizione") IsNot Nothing Then
                                            mCalcolo.cNuovoMessaggio(1, "E' stato definito un generatore del raffrescamento nelle zone. Controllare se è necessario selezionare l'opzione 'Impianto dedicato'")
                                            Exit Do
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                XmlTemp = XmlTemp.NextSibling
            Loop
        End If
        XmlTemp = mCalcolo.pXmlProgetto.FindChild("Edifici").FirstChild.FindChild("Zone")
        ' A single zone may not be marked for its own energy calculation (Classificazione "True");
        ' this aborts the check.
        If XmlTemp.NumChildren = 1 Then
            XmlTX = XMLPointerToPath(XmlTemp.FirstChild, "Dati_Generali|Classificazione")
            If Not XmlTX Is Nothing Then
                If XmlTX.Content = "True" Then
                    mCalcolo.cNuovoMessaggio(0, "Con una sola unità immobiliare non è possibile selezionare 'Calcolo energetico per questa zona'.")
                    GoTo Fine
                End If
            End If
        End If

        ' Controllo presenza di più caldaie in sequenza con fluido termovettore aria
        ' che non sono consentite dal sistema di calcolo..
        ' effettuo il controllo in tutte le zone..
        Dim pCaldaieAria As Boolean = False
        ' Counts, within one zone, the subsystems that match all four tests below; finding a
        ' second one sets pCaldaieAria. The counter is reset for each zone, so matches in
        ' different zones are never combined.
        Dim ritrovataCaldaiaAria As Boolean
        XmlTemp = mCalcolo.pXmlProgetto.FindChild("Edifici").FirstChild.FindChild("Zone")
        For j = 1 To XmlTemp.NumChildren
            pCaldaieAria = False
            xmlenv = XmlTemp.GetChild(j - 1)
            XmlTX = xmlenv
            If XmlTX IsNot Nothing Then
                ritrovataCaldaiaAria = False
                If XmlTX.FindChild("Impianto") IsNot Nothing Then
                    If XmlTX.FindChild("Impianto|Riscaldamento_ACS") IsNot Nothing Then
                        XmlGN = XmlTX.FindChild("Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                        Do Until XmlGN Is Nothing
                            ' controllo se il sottosistema è relativo ad una caldaia
                            If LoadNum(XmlGN.FindChild("Tipo|Codice").Content) = 3 Then
                                ' se relativo ad una caldaia controllo il tipo calcolo
                                ' se è 1 (caldaia standard) controllo l'utilizzo
                                If LoadNum(XMLValueFromPath(XmlGN, "Specifica_Tecnica_Calcolo|Codice")) = 1 Then
                                    If LoadNum(XmlGN.FindChild("Utilizzo|Codice").Content) = 2 Then
                                        ' se il riscaldamento verifico se il fluido termovettore è ad aria
                                        If XmlGN.FindChild("Dati_Generali|Fluido_Termovettore").Content = "Aria" Then
                                            If ritrovataCaldaiaAria = True Then
                                                ' se è stata già trovata una caldaia ad aria per il riscaldamento
                                                ' attivo un messaggio di errore..
                                                pCaldaieAria = True
                                                ' Exit For leaves the zone loop right away, so
                                                ' xmlenv still points at the offending zone when the
                                                ' message below is built.
                                                Exit For
                                            Else
                                                ritrovataCaldaiaAria = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            XmlGN = XmlGN.NextSibling
                        Loop
                    End If
                End If
            End If
        Next
        ' Reset so the building-level scan counts its own subsystems from zero.
        ritrovataCaldaiaAria = False
        ' verifico il controllo..
        If pCaldaieAria Then
            ' se rilevato errore attivo un msg che notifica l'errore..
            mCalcolo.cNuovoMessaggio(1, "La zona '" & xmlenv.GetAttrValue("id") & "' è stata definita con più generatori a biomassa in sequenza con fluidotermovettore aria. Il sistema di calcolo non consente questo tipo di inserimento.")
        Else
            ' Same four tests, applied to the generators defined directly on the first building
            ' instead of on a zone.
            XmlTX = mCalcolo.pXmlProgetto.FindChild("Edifici").FirstChild
            If XmlTX IsNot Nothing Then
                pCaldaieAria = False
                If XmlTX.FindChild("Impianto") IsNot Nothing Then
                    XmlGN = XmlTX.FindChild("Impianto|Riscaldamento_ACS|Generazione|Sottosistema")
                    Do Until XmlGN Is Nothing
                        ' controllo se il sottosistema è relativo ad una caldaia
                        If LoadNum(XMLValueFromPath(XmlGN, "Tipo|Codice")) = 3 Then
                            ' se relativo ad una caldaia controllo il tipo calcolo
                            ' se è 1 (caldaia standard) controllo l'utilizzo
                            If LoadNum(XMLValueFromPath(XmlGN, "Specifica_Tecnica_Calcolo|Codice")) = 1 Then
                                If LoadNum(XmlGN.FindChild("Utilizzo|Codice").Content) = 2 Then
                                    ' se il riscaldamento verifico se il fluido termovettore è ad aria
                                    If XmlGN.FindChild("Dati_Generali|Fluido_Termovettore").Content = "Aria" Then
                                        If ritrovataCaldaiaAria = True Then
                                            ' se è stata già trovata una caldaia ad aria per il riscaldamento
                                            ' attivo un messaggio di errore..
                                            pCaldaieAria = True
                                            Exit Do
                                        Else
                                            ritrovataCaldaiaAria = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        XmlGN = XmlGN.NextSibling
                    Loop
                End If
            End If
            If pCaldaieAria Then
                ' se rilevato errore attivo un msg che notifica l'errore..
                mCalcolo.cNuovoMessaggio(1, "L'edificio '" & XmlTX.GetAttrValue("id") & "' è stata definito con più generatori a biomassa in sequenza con fluidotermovettore aria. Il sistema di calcolo non consente questo tipo di inserimento.")
            Else
                ' sposto nella lista dei sottosistemi tutti i generatori che non sono associati a zone..
                XmlTX = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone|Zona")
                Do Until XmlTX Is Nothing
                    XmlGN = XMLPointerToPath(XmlTX, "Impianto|Riscaldamento_ACS|Generazione")
                    XmlTemp = XMLPointerToPath(XmlGN, "Sottosistema")
                    Do Until XmlTemp Is Nothing
                        If XMLValueFromPath(XmlTemp, "Tipo|Codice") = 1 Then
                            XmlGN.InsertChildTreeBefore(k, XmlTemp)
                            k += 1
                        End If
                        XmlTemp = XmlTemp.NextSibling
                    Loop
                    XmlTX = XmlTX.NextSibling
                Loop
                XmlTX = XMLPointerToPath(xmlProgetto, "Edifici|Edificio")
                If XmlTX IsNot Nothing Then
                    XmlGN = mFunctionXml.XMLPointerToPath(XmlTX, "Impianto|Riscaldamento_ACS|Generazione")
                    XmlTemp = XMLPointerToPath(XmlGN, "Sottosistema")
                    Do Until XmlTemp Is Nothing
                        If XMLValueFromPath(XmlTemp, "Tipo|Codice") = 1 Then
                            XmlGN.InsertChildTreeBefore(k, XmlTemp)
                            k += 1
                        End If
                        XmlTemp = XmlTemp.NextSibling
                    Loop
                End If

                ' This is the only place where the check is marked as passed.
                res = True
            End If
        End If

Fine:
        If res = False Then
            mCalcolo.cNuovoMessaggio(0, "Errore nei dati di ingresso. Procedura di calcolo interrotta.")
        End If
        Controllo11300 = res
    End Function

    ''' <summary>
    ''' Scans the Opachi and then the Trasparenti structures, stopping at the first faulty one in
    ''' each group. At most one message is posted per group, and Result is False if either group has
    ''' a fault; the second group is checked even when the first fails.
    ''' </summary>
    Public Function ControlloStrutture() As Boolean
        Dim Result As Boolean = True
        Dim xmlstruttura As Xml
        Dim xmlTemp As Xml
        Dim TC As Integer
        Dim cod As String
        Dim err As Boolean
        For Each codS As String In {"Opachi", "Trasparenti"}
            err = False
            xmlstruttura = xmlStrutturePRJ.FindChild(codS & "|" & "Struttura")
            Do Until xmlstruttura Is Nothing
                TC = XMLValueFromPath(xmlstruttura, "Tipo_Di_Componente|Codice")
                ' A component over a ventilated space needs a Giacitura node whose code is not 0.
                ' Code - 1 equals -1 only for code 0: e.g. code 2 gives 1 and passes, while a
                ' missing node also fails.
                If TC = SPAZIO_AERATO Then
                    ' The first attribute of the Struttura serves as its identifier in the error
                    ' message.
                    cod = xmlstruttura.GetAttributeValue(0)
                    xmlTemp = xmlstruttura.FindChild("Dati_Componente|Giacitura")
                    If xmlTemp Is Nothing Then
                        err = True
                        Exit Do
                    Else
                        If CInt(LoadNum(xmlTemp.FindChild("Codice").Content) - 1) = -1 Then
                            err = True
                            Exit Do
                        End If
                    End If
                End If
                ' Any component on ground is flagged, and it is reported with the same giacitura
                ' message.
                If TC = SU_TERRENO Then
                    cod = xmlstruttura.GetAttributeValue(0)
                    err = True
                    Exit Do
                End If
                ' Stops on the last sibling rather than assigning Nothing and letting the Until
                ' test end the loop.
                If xmlstruttura.NextSibling Is Nothing Then Exit Do
                xmlstruttura = xmlstruttura.NextSibling
            Loop
            If err Then
                mCalcolo.cNuovoMessaggio(0, "Il componente " & cod & " (" & codS & ") non è correttamente definito (indicare la giacitura)!")
                Result = False
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Loads coordinate.xml from PercorsoTabelle on each call. A missing Sigla posts a message and
    ''' returns the default False. A province absent from the table returns True, so no bounds check
    ''' is made.
    ''' </summary>
    Private Function ControlloCoordinate(xn As Xml) As Boolean
        Dim latmin As Single, longmin As Single, latmax As Single, longmax As Single, pLong As Single, pLat As Single
        Dim S As String
        Dim xnCord As Xml = New Xml
        xnCord.LoadXmlFile(PercorsoTabelle & "\coordinate.xml")
        Dim xnvoce As Xml
        If xn.FindChild("Sigla") Is Nothing Then
            mCalcolo.cNuovoMessaggio(0, "Attenzione! Controllare i dati climatici.")
            Exit Function
        End If
        S = xn.FindChild("Sigla").Content
        xnvoce = xnCord.SearchForAttribute(xnCord, "Provincia", "Sigla", S)
        If xnvoce Is Nothing Then
            Return True
        End If
        longmax = CSng(LoadNum(xnvoce.GetAttrValue("longmax")))
        longmin = CSng(LoadNum(xnvoce.GetAttrValue("longmin")))
        latmax = CSng(LoadNum(xnvoce.GetAttrValue("latmax")))
        latmin = CSng(LoadNum(xnvoce.GetAttrValue("latmin")))
        pLat = CSng(LoadNum(xn.FindChild("Latitudine_Progetto").Content))
        pLong = CSng(LoadNum(xn.FindChild("Longitudine_Progetto").Content))
        Dim err As Boolean = False
        ' The bounds are inclusive: with latmin 45.0 and latmax 45.6, a latitude of 45.6 passes
        ' and 45.7 fails. Longitude is checked the same way.
        If pLat > latmax Or pLat < latmin Then err = True
        If pLong > longmax Or pLong < longmin Then err = True
        If err Then
            mCalcolo.cNuovoMessaggio(0, "Attenzione: le coordinate definite in Dati climatici non corrispondono alla provincia indicata! Controllare i dati.")
            Return False
        End If
        Return True
    End Function

#End Region

#Region "Allineamenti Strutture"
    ''' <summary>
    ''' Returns False through Exit Function at the first failing step; the steps run in the order
    ''' shown. ControlloTreeviewEdificio receives only the first building, while the scambi termici
    ''' and ventilation checks run on every building sibling.
    ''' </summary>
    Public Function AllineamentoStrutture(xmlP As Xml) As Boolean
        ' Repeats the climatic-data check, so a direct call without climatic data also stops
        ' before any alignment.
        If mCalcolo.DClimatici.pZonaClimatica = "" Then
            mCalcolo.cNuovoMessaggio(0, "Attenzione: mancano i dati climatici!")
            Exit Function
        End If

        If EseguiAllineamento AndAlso AllineamentoMaterialiInStrutture() = False Then Exit Function
        If AllineamentoPontiTermici() = False Then Exit Function
        If AllineamentoStruttureDiPavimento() = False Then Exit Function

        Dim xnEdifico As Xml = xmlP.FindChild("Edifici|Edificio")
        If ControlloTreeviewEdificio(xnEdifico) = False Then Exit Function
        Do Until xnEdifico Is Nothing
            If AllineamentoScambiTermici(xnEdifico) = False Then Exit Function
            If ControlloVentilazione(xnEdifico) = False Then Exit Function
            xnEdifico = xnEdifico.NextSibling
        Loop
        Return True
    End Function
    ''' <summary>
    ''' TipV0 is the zone ventilation type, or -1 when the zone has no Ventilazione node or at most
    ''' one child in it. Each room with custom ventilation must agree with it: zone 0 or 1 requires
    ''' room type 1; zone 2 requires 2; zone 3 rejects 1 and 2. Any other value accepts the room.
    ''' The first mismatch posts a message and returns False; otherwise the result is True.
    ''' </summary>
    Private Function ControlloVentilazione(XmlI As Xml) As Boolean
        Dim Result As Boolean = True
        Dim XmlZ As Xml = XmlI.FindChild("Zone")
        Dim xmlzona, xnv, xnvA, xnVtemp As Xml
        Dim tipV, TipV0 As Integer
        Dim msg As String
        For i As Integer = 0 To XmlZ.NumChildren - 1
            xmlzona = XmlZ.GetChild(i)
            xnv = xmlzona.FindChild("Ventilazione")
            TipV0 = -1
            If (Not xnv Is Nothing) AndAlso xnv.NumChildren > 1 Then
                TipV0 = LoadNum(xnv.FindChild("Tipo_Ventilazione|Codice").Content)
            End If
            xnVtemp = xmlzona.FindChild("Ambienti|Ambiente")
            Do Until xnVtemp Is Nothing
                xnvA = xnVtemp.FindChild("Ventilazione")
                If (Not xnvA Is Nothing) AndAlso xnvA.NumChildren > 0 Then
                    If xnvA.FindChild("Ventilazione_Personalizzata").Content = "True" Then
                        tipV = LoadNum(xnvA.FindChild("Tipo_Ventilazione|Codice").Content)
                        ' Type 2 is described as mechanical; any other type is described as
                        ' hybrid.
                        msg = "L'ambiente " & xnVtemp.GetAttrValue("id") & " è stato definito con la ventilazione " & IIf(tipV = 2, "meccanica", "ibrida") & ". La ventilazione va definita nella zona " & xmlzona.GetAttrValue("id") & "!"
                        Select Case TipV0
                            Case -1
                            Case 0
                                If tipV <> 1 Then
                                    mCalcolo.cNuovoMessaggio(0, msg)
                                    Return False
                                End If
                            Case 1
                                If tipV <> 1 Then
                                    mCalcolo.cNuovoMessaggio(0, msg)
                                    Return False
                                End If
                            Case 2
                                If tipV <> 2 Then
                                    mCalcolo.cNuovoMessaggio(0, msg)
                                    Return False
                                Else
                                    ' For zone types 2 and 3, an accepted room has its ventilation
                                    ' replaced by the zone's own data.
                                    AllineaVentilazione(xnvA, xnv)
                                End If
                            Case 3
                                If tipV = 1 Or tipV = 2 Then
                                    mCalcolo.cNuovoMessaggio(0, msg)
                                    Return False
                                Else
                                    AllineaVentilazione(xnvA, xnv)
                                End If
                        End Select
                    End If
                End If
                xnVtemp = xnVtemp.NextSibling
            Loop
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Replaces the room Ventilazione content with a copy of the zone's, keeping
    ''' Ventilazione_Personalizzata "True". During the winter calculation, when the room Dati_12831
    ''' origin code is 2, the room's origin code, description and Tasso_Ricambio_Aria are kept over
    ''' the zone's values.
    ''' </summary>
    Private Sub AllineaVentilazione(xnA As Xml, xnZ As Xml)
        Dim xnV1 As Xml = New Xml
        Dim xnV2 As Xml = New Xml
        Dim xnT As Xml
        Dim est As Boolean
        If gCalcoloInvernale Then
            ' non devo allineare l'origine del tasso di ricambio
            ' in ambiente estivo quando effettuo il calcolo invernale
            If LoadNum(xnA.FindChild("Dati_12831|Origine_Dei_Dati|Codice").Content) = 2 Then
                xnT = xnA.FindChild("Dati_12831")
                ' The room values are copied out before RemoveAllChildren below clears the room
                ' node.
                xnV1.LoadXml(xnT.GetXml)
                est = True
            End If
        End If
        ' The zone is copied into xnV2, so its children can be moved out while the zone node
        ' itself stays unchanged.
        xnV2.LoadXml(xnZ.GetXml)
        If est Then
            xnT = xnV2.FindChild("Dati_12831")
            xnT.FindChild("Origine_Dei_Dati|Codice").Content = xnV1.FindChild("Origine_Dei_Dati|Codice").Content
            xnT.FindChild("Origine_Dei_Dati|Descrizione").Content = xnV1.FindChild("Origine_Dei_Dati|Descrizione").Content
            xnT.FindChild("Tasso_Ricambio_Aria").Content = xnV1.FindChild("Tasso_Ricambio_Aria").Content
        End If
        xnA.RemoveAllChildren()
        xnA.NewChild("Ventilazione_Personalizzata", "True")
        ' Ends when the copy has no children left. This relies on Chilkat AddChildTree moving each
        ' subtree out of its previous parent.
        Do Until xnV2 Is Nothing
            If xnV2.FirstChild Is Nothing Then Exit Do
            xnA.AddChildTree(xnV2.FirstChild)
        Loop
    End Sub

#End Region

    ''' <summary>
    ''' Reads Ambito_Intervento only when pXmlProgetto is set; otherwise ambitoDiIntervento keeps
    ''' its previous value.
    ''' </summary>
    Public Sub caricaValoriGlobaliPerVerifiche()
        'carica percorsi file 
        'carica tag relativi ad ambito di intervento
        'carica valori di irradianza 
        If (mCalcolo.pXmlProgetto IsNot Nothing) Then ambitoDiIntervento = LoadNum(XMLValueFromPath(mCalcolo.pXmlProgetto, "Dati_Generali|Ambito_Intervento|Codice"))

        ' Scope codes up to 3 select Edificio_Riferimento; e.g. 4 selects Edificio_Esistente.
        If ambitoDiIntervento <= 3 Then
            TAG_ED = "Edificio_Riferimento" 'solo come tag
        Else
            TAG_ED = "Edificio_Esistente" 'solo come tag
        End If


        'carica tabelle
        id_Procedura = 0 'valore di default forse prendendo info anche dalla prossima sezione D aumento il numero di id_Proc.
        ' Looks up the Procedura whose id_proc is "0" under Limiti|Raffrescamento. If that
        ' Procedura is missing, Lim_Irradianza becomes 0; if the Limiti|Raffrescamento section
        ' itself is missing, Lim_Irradianza is left unchanged.
        Dim xnTempLimiti As Xml
        Dim xnTemp As Xml
        xnTempLimiti = xmlTabelle_DM_RequisitiMinimi.FindChild("Limiti|Raffrescamento")
        If Not xnTempLimiti Is Nothing Then
            xnTemp = xnTempLimiti.SearchForAttribute(xnTempLimiti, "Procedura", "id_proc", CStr(id_Procedura))
            If Not xnTemp Is Nothing Then
                Lim_Irradianza = LoadNum(xnTemp.GetChildContent("Irradianza"))
            Else
                Lim_Irradianza = 0
            End If
        End If


        ' The table path is built from the common application data folder, with the Tabelle
        ' subfolder under it.
        dataPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\IXDEZAnet\"
        tablesPath = dataPath & "Tabelle\"

        xmlMateriali.LoadXmlFile(tablesPath & "Materiali.xml")
        ' When the loaded root reports Cdata, the tree is unzipped and saved back, so later loads
        ' of the same file find it already expanded; the user materials file is handled the same
        ' way.
        If xmlMateriali.Cdata Then
            xmlMateriali.UnzipTree()
            xmlMateriali.SaveXml(tablesPath & "materiali.xml")
        End If
        xmlMaterialiUtente.Tag = "Materiali_Utente"
        xmlMaterialiUtente.LoadXmlFile(tablesPath & "MaterialiUtenteNet.xml")
        If xmlMaterialiUtente.Cdata Then
            xmlMaterialiUtente.UnzipTree()
            xmlMaterialiUtente.SaveXml(tablesPath & "MaterialiUtentenet.xml")
        End If
    End Sub

End Module
