' Drives an energy calculation for the first building of the loaded project and collects warnings
' for display. Module-level XML trees, climate data, calculation data (DatiC) and the message list
' are shared by every routine here. Inizializza must run first: it resets the messages and result
' trees and points pXmlProgetto at the project node. Each entry point then runs a fixed sequence:
' input check, common calculation, Calcolo11300, the reference-building step through mDML90, and
' the 12831 and Carrier steps when those modules are active. Most steps return Boolean, and a
' False stops the sequence through GoTo Fine or Exit Function.
Option Compare Text
Option Strict Off
Option Explicit On
Imports Chilkat
Partial Module mCalcolo

    ''' <summary>
    ''' Set only by Inizializza, to the "Progetto" child of xmlPrj; every calculation entry point
    ''' reads it, so it is Nothing until Inizializza has run.
    ''' </summary>
    Public pXmlProgetto As Chilkat.Xml
    ''' <summary>
    ''' Replaced by Inizializza with an empty UTF-8 tree tagged "Output" on each run, as is
    ''' xmlresER.
    ''' </summary>
    Public xmlres As New Chilkat.Xml
    Public xmlresER As New Chilkat.Xml
    Private xmlEdificioRiferimento As New Chilkat.Xml
    ''' <summary>
    ''' Cleared by Inizializza and passed to both reference-building routines of mDML90.
    ''' </summary>
    Private xmlzero As New Chilkat.Xml
    Private Xml As New Chilkat.Xml
    Public xmlZoneNonClimatizzate_IU As New Chilkat.Xml
    Public xmlZoneNonClimatizzate As New Chilkat.Xml
    '********************** DATI CLIMATICI(Regione - Comune) ***********************
    Public xmlDC As Chilkat.Xml
    ''' <summary>
    ''' When both pmmOn and pmmOff are positive, climate data is reloaded before the
    ''' reference-building step; Inizializza copies its maximum insolation and climate zone into
    ''' globals.
    ''' </summary>
    Public DClimatici As New cDatiClimatici
    Public DClimaticiH As New cDatiClimatici
    '********************************************************************************

    Public mHeatingP As New mDatiCalcolo
    Public mHeatingP412 As New mDatiCalcolo
    Public mCoolingP As New mDatiCalcolo
    Public mHeating As New mDatiCalcolo
    Public mCooling As New mDatiCalcolo
    Private mFhor(11, 4, 4), mFov(11, 3, 4), mFfin(11, 3, 4) As Single
    Private Zero As String
    Public DatiC As New cDatiCalc
    ''' <summary>
    ''' Bound collection of calculation messages; Inizializza clears it, so it only shows messages
    ''' from the latest run.
    ''' </summary>
    Public itemsMsgCalc As New ObjectModel.ObservableCollection(Of Messaggi)
    '**********************************************
    Public tEL As mVariabiliCalc.tEnel
    Public dsinv As mCalcoloUDT.DurataStagione
    Public extractPath As String
    '**********************************************
    Public Sub AzzeraMemoriaXml()
        mCreaXMLRes.xmlOUT = Nothing
        mCreaXMLRes.xmlOUTEr = Nothing
        xmlEdificioRiferimento = Nothing
        xmlEdificioRiferimento = New Chilkat.Xml
        xmlzero = Nothing
        xmlzero = New Chilkat.Xml
        pXmlProgetto = Nothing
        Xml = Nothing
        xmlZoneNonClimatizzate_IU = Nothing
        xmlZoneNonClimatizzate = Nothing
        xmlDC = Nothing
        DatiC = Nothing
        GC.Collect()

    End Sub
    Public Sub Fine()

    End Sub

    ''' <summary>
    ''' Maps tipo 0, 1 and 2 to an icon name and an ARGB colour. Any other tipo still adds the
    ''' message, with icon and colour left Nothing.
    ''' </summary>
    Public Sub cNuovoMessaggio(tipo As Integer, descr As String)
        Dim icona As String
        Dim colore As String
        Select Case tipo
            Case 0
                icona = "AlertCircle"
                colore = "#FFBD3028"
            Case 1
                icona = "Alert"
                colore = "#FFF3DC69"
            Case 2
                icona = "Information"
                colore = "#FF52B6E8"
        End Select
        itemsMsgCalc.Add(New Messaggi With {.Descrizione = descr, .tipo = tipo, .ImgMsg = icona, .ColorMsg = colore})
    End Sub
    ''' <summary>
    ''' Runs only the reference-building step. If the climate data reload fails, it jumps to Fine
    ''' and returns Nothing. A new cDatiCalc is created first, so this step does not reuse values
    ''' left by an earlier calculation.
    ''' </summary>
    Public Function CDML90()

        If DClimatici.pmmOn > 0 And DClimatici.pmmOff > 0 Then
            If Not mDatiClimatici.CaricaDatiClimatici(xmlDC, DClimatici.pmmOff, DClimatici.pmmOn, DClimatici.pddOff, DClimatici.pddOn, 0, 0, 0, 0) Then GoTo Fine
        End If
        DatiC = Nothing
        DatiC = New cDatiCalc
        CDML90 = mDML90.DML90STep(pXmlProgetto, xmlzero)
Fine:

    End Function
    Public Function C11300()
        Dim XmlZona As Chilkat.Xml

        ' Only the first child of "Edifici" is checked and calculated.
        XmlZona = pXmlProgetto.FindChild("Edifici").FirstChild
        If XMLPointerToPath(XmlZona, "Dati_Generali") Is Nothing Then
            cNuovoMessaggio(1, "L'edificio '" & XmlZona.GetAttrValue("id") & "' (scheda 'Fabbricato') non è correttamente definito. I risultati potrebbero non essere validi.")
            C11300 = False
        Else
            ' The node was needed only for the check. Calcolo11300 finds the building again from
            ' the project.
            XmlZona = Nothing
            If Not Calcolo11300(pXmlProgetto) Then
                C11300 = False
            Else
                C11300 = True
            End If
        End If

    End Function
    ''' <summary>
    ''' Interactive version of the full calculation: each step runs only when its message box is
    ''' confirmed. A failed input check does not stop later steps. A failed climate reload or common
    ''' calculation jumps to Fine without setting a result, so the caller gets Nothing rather than
    ''' False.
    ''' </summary>
    Public Function CalcoloAStep()
        Dim XmlZona As Chilkat.Xml

        ' Each step runs only when the user answers OK; Cancel skips it.
        If MsgBox("inizializza", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            Inizializza()
        End If

        If MsgBox("Controllo dati di input", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            Controllo11300(False)
        End If

        If MsgBox("Calcolo comune", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            DatiC = Nothing
            DatiC = New cDatiCalc
            ' A False here skips every later step, including the Calcolo 11300 step.
            If Not CalcoloComune(pXmlProgetto) Then GoTo Fine
        End If

        If MsgBox("Calcolo 11300", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            ' This first-building node is passed on to the 10200 output and the mean transmittance
            ' checks below.
            XmlZona = pXmlProgetto.FindChild("Edifici").FirstChild
            If XMLPointerToPath(XmlZona, "Dati_Generali") Is Nothing Then
                cNuovoMessaggio(1, "L'edificio '" & XmlZona.GetAttrValue("id") & "' (scheda 'Fabbricato') non è correttamente definito. I risultati potrebbero non essere validi.")
                CalcoloAStep = False
                GoTo Fine
            End If
            If Not Calcolo11300(pXmlProgetto) Then
                CalcoloAStep = False
                GoTo Fine
            End If
            If MsgBox("Crea XML 11300", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then CreaXMLRes()
            If MsgBox("10200", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then OutputUNI10200(pXmlProgetto, XmlZona, False, "Edificio")
            If regularPROVersion Then
                If MsgBox("trasmittanza media", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    ' Reads the Calcolo_11300|Edifici|Edificio node of mCreaXMLRes.xmlOUT, so that
                    ' tree must already hold results when this step is confirmed.
                    VerificaTrasmittanza(XMLPointerToPath(mCreaXMLRes.xmlOUT, "Calcolo_11300|Edifici|Edificio"))
                    cTrasmittanzaMediaEmiliaRomagna(XmlZona)
                End If
            End If
            XmlZona = Nothing
        End If

        If MsgBox("Calcolo Edifici di riferimento ", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            If DClimatici.pmmOn > 0 And DClimatici.pmmOff > 0 Then
                If Not mDatiClimatici.CaricaDatiClimatici(xmlDC, DClimatici.pmmOff, DClimatici.pmmOn, DClimatici.pddOff, DClimatici.pddOn, 0, 0, 0, 0) Then GoTo Fine
            End If
            DatiC = Nothing
            DatiC = New cDatiCalc
            ' A failure only records False. The 12831 and Carrier steps still run.
            If Not mDML90.DML90STep(pXmlProgetto, xmlzero) Then CalcoloAStep = False
        End If
        ''''********************* +NEW + 27/06/2014 *******************
        If regularPROVersion Then
            Dim xmlModuliAttivi As New Chilkat.Xml
            ' Module flags come from xmlProgetto. If Moduli_Attivi is missing, gCalcoloInvernale
            ' and gCalcoloEstivo keep their previous values.
            xmlModuliAttivi = XMLPointerToPath(xmlProgetto, "Dati_Generali|Moduli_Attivi")
            If Not (xmlModuliAttivi Is Nothing) Then
                ' Under Option Compare Text the comparison ignores case, so "true" also enables
                ' the module.
                gCalcoloInvernale = IIf(xmlModuliAttivi.GetChildContent("Progetto_Invernale") = "True", True, False)
                gCalcoloEstivo = IIf(xmlModuliAttivi.GetChildContent("Progetto_Estivo") = "True", True, False)
            End If
            '***********************************************
            If gCalcoloInvernale Then
                If MsgBox("12831", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    Calcolo12831(False)
                End If
            Else
                ' With the winter module off, earlier 12831 results are cleared so none are left
                ' behind.
                xml12831.Clear()
            End If
            '***********************************************

            '''' CALCOLO ESTIVO
            If gCalcoloEstivo Then
                If MsgBox("Carrier", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                    ' The summer tables are reloaded and unzipped before every Carrier run.
                    xmlCarrier.LoadXmlFile(PercorsoTabelle & "\Tabelle_estivo.xml")
                    xmlCarrier.UnzipTree()
                    CalcoloCarrier()
                End If
            Else
                xmlCarrierPrj.Clear()
            End If


        End If

        '***********************************************
        If CalcoloAStep Is Nothing Then CalcoloAStep = True
Fine:

    End Function
    ''' <summary>
    ''' Non-interactive full calculation. It returns False if initialisation, the input check, the
    ''' common calculation, the building check, Calcolo11300 or the climate reload fails. Otherwise
    ''' it returns the reference-building result, which the 12831 and Carrier steps cannot change.
    ''' </summary>
    Public Function Calcolovecchio() As Boolean


        Calcolovecchio = False
        If Inizializza() = False Then Exit Function
        If Controllo11300(False) = False Then Exit Function

        DatiC = Nothing
        DatiC = New cDatiCalc

        Dim XmlT As New Chilkat.Xml

        ' If the common calculation fails, the whole block is skipped and the initial False is
        ' returned.
        If CalcoloComune(pXmlProgetto) Then
            Dim XmlZona As Chilkat.Xml
            XmlZona = pXmlProgetto.FindChild("Edifici").FirstChild


            If XMLPointerToPath(XmlZona, "Dati_Generali") Is Nothing Then
                cNuovoMessaggio(1, "L'edificio '" & XmlZona.GetAttrValue("id") & "' (scheda 'Fabbricato') non è correttamente definito. I risultati potrebbero non essere validi.")
                Calcolovecchio = False
                Exit Function
            End If

            If Not Calcolo11300(pXmlProgetto) Then Exit Function
            CreaXMLRes()

            XmlZona = Nothing
            If DClimatici.pmmOn > 0 And DClimatici.pmmOff > 0 Then
                If Not mDatiClimatici.CaricaDatiClimatici(xmlDC, DClimatici.pmmOff, DClimatici.pmmOn, DClimatici.pddOff, DClimatici.pddOn, 0, 0, 0, 0) Then Exit Function
            End If
            DatiC = Nothing
            DatiC = New cDatiCalc
            ' The result is captured before the seasonal steps, and it becomes the function's
            ' return value.
            Dim esitoRiferimento As Boolean = mDML90.DML90vecchio(pXmlProgetto, xmlEdificioRiferimento, xmlzero)
            If regularPROVersion Then
                XmlT = XMLPointerToPath(xmlProgetto, "Dati_Generali|Moduli_Attivi")
                If Not (XmlT Is Nothing) Then
                    gCalcoloInvernale = IIf(XmlT.GetChildContent("Progetto_Invernale") = "True", True, False)
                    gCalcoloEstivo = IIf(XmlT.GetChildContent("Progetto_Estivo") = "True", True, False)
                End If
            End If
            If gCalcoloInvernale Then
                Call mCalcolo12831.Calcolo12831(False)
            Else
                xml12831.Clear()
            End If

            If gCalcoloEstivo Then
                xmlCarrier.LoadXmlFile(PercorsoTabelle & "\Tabelle_estivo.xml")
                xmlCarrier.UnzipTree()
                Call CalcoloCarrier()
            Else
                xmlCarrierPrj.Clear()
            End If

            Calcolovecchio = esitoRiferimento
        End If

    End Function
    ''' <summary>
    ''' Returns False only when xmlPrj has no "Progetto" child. By then the messages and result
    ''' trees are already reset. Otherwise it saves a copy of the project, loads options and tables,
    ''' and refreshes the globals used by the checks.
    ''' </summary>
    Public Function Inizializza() As Boolean
        itemsMsgCalc.Clear()

        xmlres = New Chilkat.Xml
        xmlres.Clear()
        xmlres.Encoding = "UTF-8"
        xmlres.Tag = "Output"
        xmlresER = New Chilkat.Xml
        xmlresER.Clear()
        xmlresER.Encoding = "UTF-8"
        xmlresER.Tag = "Output"

        xmlzero.Clear()
        pXmlProgetto = xmlPrj.FindChild("Progetto")

        If pXmlProgetto Is Nothing Then Return False
        ' The project copy is written under the system temp folder, in the "MC\" subfolder.
        extractPath = System.IO.Path.GetTempPath & "MC\"
        pXmlProgetto.SaveXml(extractPath & "\Progetto.xml")

        xmlStrutturePRJ = pXmlProgetto.FindChild("Strutture")
        '**********************************************************************************
        Irradianza = DClimatici.ValoreMaxInsolazione
        ZonaClimatica = DClimatici.pZonaClimatica
        ' An empty or non-existent datiUtentiPath falls back to a fixed Tabelle folder under the
        ' user's Documents. A valid path gets a trailing backslash, so "D:\Dati" becomes
        ' "D:\Dati\" and options load from "D:\Dati\Opzioni.xml".
        Dim pathDati As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\Aldenex\MasterClima\"
        If datiUtentiPath = "" Then
            datiUtentiPath = pathDati & "Tabelle\"
        Else
            If IO.Directory.Exists(datiUtentiPath) = False Then datiUtentiPath = pathDati & "Tabelle\"
            If datiUtentiPath.EndsWith("\") = False Then datiUtentiPath = datiUtentiPath & "\"
        End If
        '**********************************************************************************
        If IO.File.Exists(datiUtentiPath & "Opzioni.xml") Then
            xmlOpzioni.LoadXmlFile(datiUtentiPath & "Opzioni.xml")
        Else
            EseguiAllineamento = True
        End If
        xmlAbacoPT.LoadXmlFile(PercorsoTabelle & "\AbacoPontitermici.xml")
        xmlAbacoPT.UnzipTree()
        If xmlOpzioni.FindChild("Calcolo") Is Nothing Then
            EseguiAllineamento = True
        Else
            EseguiAllineamento = IIf(XMLValueFromPath(xmlOpzioni, "Calcolo|Esegui_Allineamento") = "True", True, False)
        End If
        caricaValoriGlobaliPerVerifiche()
        Inizializza = True

    End Function
    Public Sub ScriviDatiClimatici(ByRef xmlEOut As Chilkat.Xml)



    End Sub
    ''' <summary>
    ''' Calculates the first building in dependency order: unheated zones, operating limits, heat
    ''' exchange, climate data, energy-vector factors, hot water, heating, ventilation, generation,
    ''' cooling, lighting, transport, electricity and primary energy. It returns True only when
    ''' every checked step succeeds, and the first failing step jumps to Fine with False.
    ''' </summary>
    Private Function Calcolo11300(ByVal pXmlProgetto1 As Chilkat.Xml) As Boolean
        Dim xmlE As Chilkat.Xml
        Dim xmlZona As Chilkat.Xml


        xmlE = pXmlProgetto1.FindChild("Edifici").FirstChild
        ' The building identity goes into the DatiC that the caller has just recreated.
        DatiC.IDGenerali.Guid = xmlE.GetAttrValue("guid")
        DatiC.IDGenerali.Id = xmlE.GetAttrValue("id")

        If mCalcolo.cZone_Non_Climatizzate(pXmlProgetto1) Then
            Call mEnergiaPrimaria.cLimitiFunzionamentoDPR412(pXmlProgetto1, DClimatici.pZonaClimatica)
            If Not mTrasmissione.cScambio_Termico(xmlE) Then GoTo Fine
            If Not mCalcolo.cLimitiFunzionamento(pXmlProgetto1, DClimatici.pZonaClimatica) Then GoTo Fine ' DPR412

            Call mDatiClimatici.CaricaDatiClimatici1()

            ' These global factors are the defaults. The loop overwrites them with each archived
            ' vector until it reaches one whose id192 is 0. For vectors with id192 3, 0 and 5, it
            ' keeps vector 0's factors. If no vector has 0, the last vector's factors are kept.
            tEL.fpel = fpNrenEl
            tEL.fpelren = fprenEl
            tEL.femel = FATTORE_EMISSIONE_CO2_ELETTRICO
            Dim xmlv As Chilkat.Xml
            xmlv = xmlVettoriEnergeticiArchivio.FindChild("Vettore_Energetico")
            Dim ti_id192 As String
            Do Until xmlv Is Nothing
                ti_id192 = XMLValueFromPath(xmlv, "id192")
                tEL.fpel = LoadNum(XMLValueFromPath(xmlv, "FPNREN"))
                tEL.fpelren = LoadNum(XMLValueFromPath(xmlv, "FPREN"))
                tEL.femel = LoadNum(XMLValueFromPath(xmlv, "FECO2"))
                If ti_id192 = 0 Then
                    Exit Do
                End If
                xmlv = xmlv.NextSibling
            Loop

            Call mRiscaldamentoAcs.caricaRiscaldamentoxmlPhPw()

#Region "Impianto Acs: energia utile, perdite invernali e estive, energia termica, energia primaria "

#Region "Perdite di energia termica (Edicicio, Zone)"

            If Not (mRiscaldamentoAcs.mainCalcoloImpiantoACS(xmlE)) Then GoTo Fine
#End Region


#End Region

#Region "Riscaldamento: fabbisogno energia utile "
            If Not mRiscaldamentoAcs.cFabbisognoEnergiaUtile(xmlE) Then GoTo Fine
#Region "Riscaldamento: fabbisogno energia termica "
            '*****  Aggiornato il 22-02-2014 **********************************************
            If Not mRiscaldamentoAcs.mainCalcoloFabbisognoRiscaldamento(xmlE, "Zona") Then GoTo Fine

#Region "Energia Primaria tutti i servizi " '""Riscaldamento_DPR412"
            mVentilazione.MainVentilazione(xmlE)

            If Not mRiscaldamentoAcs.mainCalcoloGruppoTermico(xmlE, "Zona") Then GoTo Fine
            ' The zone-level passes must finish before these recalculations. The "Impianto"-level
            ' heating and generation passes run only after them.
            Call mCalcolo.ricalcoloQgnOutRiscaldamento()
            Call mCalcolo.ricalcoloQgnOutAcs()
            If Not mRiscaldamentoAcs.mainCalcoloFabbisognoRiscaldamento(xmlE, "Impianto") Then GoTo Fine
            If Not mRiscaldamentoAcs.mainCalcoloGruppoTermico(xmlE, "Impianto") Then GoTo Fine
            ' An undersized generator only adds a warning (tipo 1). The calculation goes on.
            If Not mCalcolo.verificaDimensionamentoGruppoGenerazione("Acqua_Calda_Sanitaria") Then
                cNuovoMessaggio(1, "Attenzione! Fabbisogno di energia termica (acqua calda sanitaria) non soddisfatto dall'impianto.")
            End If
            If Not mCalcolo.verificaDimensionamentoGruppoGenerazione("Riscaldamento") Then
                cNuovoMessaggio(1, "Attenzione! Fabbisogno di energia termica (riscaldamento) non soddisfatto dall'impianto.")
            End If
#End Region

#End Region
#End Region
#Region "Raffrescamento: fabbisogno energia utile "
            If Not mRaffrescamento.mainCalcoloFabbisognoRaffrescamento(xmlE) Then GoTo Fine
#Region "Raffrescamento: fabbisogno energia termica "
            If Not mIlluminazione.mainCalcoloFabbisognoIlluminazione(xmlE) Then GoTo Fine


#End Region
#End Region
#Region "Illuminazione: fabbisogno energia utile "

#End Region
#Region "Trasporto: fabbisogno energia utile "
            ' The result is ignored, so unlike the steps around it this call cannot stop the
            ' calculation.
            Call mVentilazione.MainFabbisognoVentilazione(xmlE, False)
            If Not mTrasporto.mainCalcoloFabbisognoTrasporto(xmlE) Then GoTo Fine
#Region "Energia elettrica servizi, zone e quota rinnovabile "
            ' The shares are computed before the electricity and primary energy demands that
            ' follow.
            Call mCalcolo.CalcoloQuoteMillesimali(pXmlProgetto1)
            If Not mEnergiaPrimaria.cFabbisognoEnergiaElettrica(xmlE, True, False) Then GoTo Fine
            If Not mEnergiaPrimaria.cFabbisognoEnergiaPrimaria(True) Then GoTo Fine
#End Region
            Call mEnergiaPrimaria.MainFabbisognoEnergiaPrimaria(xmlE)
            'aggiornamento 06-03: 10200 (guid zona - per usciz in output per zona)
            xmlZona = XMLPointerToPath(pXmlProgetto1, "Edifici|Edificio|Zone|Zona")
            Do Until xmlZona Is Nothing
                Call mEnergiaPrimaria.CalcoloEp(pXmlProgetto1, xmlZona, False, "Zona")
                xmlZona = xmlZona.NextSibling
            Loop
            Call mEnergiaPrimaria.CalcoloEp(pXmlProgetto1, xmlE, False, "Edificio")


            ' When the check is enabled, each zone in DatiC.ZoneT is checked by its Guid, and the
            ' building is then checked with an empty guid.
            If XMLValueFromPath(pXmlProgetto1, "Dati_Generali|Quota_Rinnovabile|Verifica") = "True" Then
                For Each item As KeyValuePair(Of String, Fzone) In DatiC.ZoneT
                    Call verificaCoperturaQuotaRinnovabile(pXmlProgetto1, xmlE, item.Value.Guid, "Zona")
                Next
                Call verificaCoperturaQuotaRinnovabile(pXmlProgetto1, xmlE, "", "Edificio")
            End If
#End Region
            ' The only place that sets True, reached after every checked step has succeeded.
            Calcolo11300 = True
        End If
Fine:
    End Function
End Module
