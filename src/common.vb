Option Compare Text

Imports C1.WPF
Imports System.Windows.Controls
Imports System.IO
Imports System.Windows
Imports System.Text
Imports System.Threading.Thread
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Windows.Documents
Imports MaterialDesignThemes.Wpf
Imports Xceed.Wpf.Toolkit.PropertyGrid.InlineEditors
Imports Xceed.Wpf.Toolkit
Imports MahApps.Metro
Imports System.Net
Imports System.Resources
Imports ChilkatResources
Imports C1.C1Pdf
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Net.Http
Imports C1.WPF.Pdf
Imports StreamWriter = System.IO.StreamWriter
Imports System.Windows.Controls.Primitives

''' <summary>
''' Holds the application's shared state and start-up plumbing. Settings are kept in the
''' current-user registry, and license state moves from loadLicense (which fills xmlLicense) into
''' getLicenseType, which verifies the key online, either against the server or with the local hash
''' scheme, and caches the result back to the license file. Reference tables and user archives are
''' loaded as Chilkat XML trees, the UI picklists hold fixed texts, and project files are created,
''' saved and opened here. Several routines depend on earlier ones: file names are appended directly
''' to datiUtentiPath and tablesPath, and the structure migration reads garrayGiacitura, so
''' inizializzaArray must run before controlloVersioneArchivioStrutture. Project handling goes
''' through newDocument, then generateXML and scriviFile on save, all sharing the global project
''' trees. Option Compare Text makes every string =, &lt; and Select Case here case-insensitive, so
''' tests such as "PRO", "ok" or "True" also match other casings.
''' </summary>
Module common
    ''' <summary>
    ''' Win32 imports for the print-window helpers. getWinHandle walks the top-level windows with
    ''' FindWindow, GetWindow and GetParent. procIDFromWnd maps a window to its owning process id.
    ''' apriStampe uses IsIconic, ShowWindow and BringWindowToTop to bring the window it found to
    ''' the front.
    ''' </summary>
    Declare Auto Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal uCmd As UInt32) As IntPtr
    Declare Function GetParent Lib "user32" (ByVal hWnd As IntPtr) As IntPtr
    Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    Declare Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    Declare Function BringWindowToTop Lib "user32" (ByVal hwnd As IntPtr) As Boolean
    Declare Function IsIconic Lib "user32" (ByVal hwnd As IntPtr) As Boolean

    ''' <summary>
    ''' Ten most-recently-used project paths in slots 0 to 9, stored as registry values File1 to
    ''' File10 under the Recent File List subkey. leggiImpostazioni fills every slot and
    ''' salvaImpostazioni writes every slot back, so the array size must stay in step with both
    ''' loops.
    ''' </summary>
    Public recentFiles(9) As String

    Public APECH, APECW, APECC, APECV, APECL, APECT, mAPEConv As Boolean
    Public stampeOn As Boolean = False
    Public CERTIFICATO_SOFTWARE As String
    Public tipoCalcolo As String
    Public id_Procedura As Integer
    Public Lim_Irradianza As Single = 290
    ''' <summary>
    ''' An alphabet of exactly 32 characters, 10 digits and 22 capital letters, used by keyMC. A
    ''' hash byte taken modulo 32 picks one character, so the length must stay 32 for every
    ''' remainder from 0 to 31 to have a character.
    ''' </summary>
    Private Const VALID_CHARS As String = "0123456789" & "ABCDEFGHJKLMNPQRTUVWXY"
    ''' <summary>
    ''' The Win32 GetWindow command for the next window in Z order; getWinHandle passes it to step
    ''' through all top-level windows.
    ''' </summary>
    Private Const GW_HWNDNEXT As Int32 = 2
    Public Const CHILKAT_KEY_ZIP As String = "YOUR_ZIP_PASSWORD"
    Public Const XSLT_FILE_KEY As String = "YOUR_XSLT_FILE_KEY"
    Public Const ETA_EROGAZIONE As Integer = 1

    Public projectsPath As String
    Public projPath As String
    Public prospettiPath As String
    Public modelliBasePath As String
    Public modelliPersonalizzatiPath As String
    Public immaginiPath As String
    Public dataPath As String
    Public datiUtentiPath As String
    Public tablesPath As String
    Public version As String
    Public strLicense As String
    ''' <summary>
    ''' Stored as the registry value license, written as "ok" or "no" by salvaImpostazioni and read
    ''' back by leggiImpostazioni. There, an empty reading of that value also marks a first run.
    ''' </summary>
    Public bLicenzaOk As Boolean
    Public regularPROVersion As Boolean
    Public tipoOption As Integer
    ''' <summary>
    ''' Main window geometry. leggiImpostazioni and creaImpostazioni both default it to state 2 over
    ''' an 800×600 area at 0,0, and leggiImpostazioni then overrides each value found in the
    ''' registry.
    ''' </summary>
    Public windState As Integer
    Public windLeft As Integer
    Public windTop As Integer
    Public windHeight As Integer
    Public windWidth As Integer
    ''' <summary>
    ''' Splitter sizes, saved as GridLength.ToString text and parsed back with GridLengthConverter
    ''' in leggiImpostazioni. That parsing can turn a long star value into a fixed pixel size.
    ''' </summary>
    Public panMainDx As GridLength
    Public panSxTop As GridLength
    Public panDxTop As GridLength
    Public panTrasmTree As GridLength
    Public panCompTree As GridLength
    Public titoloSftw As String
    Public separatoreDecimale As String
    Public separatoreMigliaia As String
    Public proxyHost As String
    Public proxyPort As String
    Public proxyUser As String
    Public proxyPwd As String
    Public proxyDomain As String
    ''' <summary>
    ''' Only the value 1 makes GenerateHttpClientWithProxySettings route requests through
    ''' proxyHost:proxyPort; any other value means a direct connection. It is stored as text under
    ''' UseProxy and defaults to 0 when that value is absent.
    ''' </summary>
    Public useProxy As Integer
    ''' <summary>
    ''' Defaults to True, but leggiImpostazioni forces it to False when datiUtentiPath holds none of
    ''' the three files that checkArchiviOld looks for.
    ''' </summary>
    Public bShowArchivi As Boolean
    Public autoSavePath As String
    Public gDocumentName As String
    Public gZonaCorrente As String
    ''' <summary>
    ''' True once the project has a file path, after a save-as or an open. saveDocument uses it to
    ''' choose between showing the dialog and rewriting projPath directly.
    ''' </summary>
    Public progettoSalvato As Boolean
    Public gChanged As Boolean
    Public gSalvaDettaglioCalcoli As Boolean
    Public stampaChanged As Boolean
    Public stampePronte As Boolean
    Public cosaStampo As Integer
    Public salvarePrimaDiUscire As System.Windows.MessageBoxResult
    Public matCopiato As CMat
    Public risultTabSel As Integer
    Public NWE As Single
    ''' <summary>
    ''' Started by apriStampe and stopped by stampeChiuse. It must be assigned before apriStampe
    ''' runs, because Start is called on it without a Nothing test.
    ''' </summary>
    Public timerStampe As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Picklists whose contents depend on the current selection. CambiaArrayNumPiani,
    ''' cambiaArrayTipoTerminali, cambiaArrayVersioneGeneratore and CambiaArrayTipoTubazione rebuild
    ''' them with ReDim, which allocates a new array, so a reference held to the old array keeps the
    ''' old entries.
    ''' </summary>
    Public gArrayNumPiani() As String
    Public gArrayTipoTerminali() As String
    Public gArrayVersioneGenACS() As String
    Public gArrayTipoTubazioni() As String

    ''' <summary>
    ''' Picklists filled with array literals in initGlobalStrings; they stay Nothing until that
    ''' runs. Where an entry starts with a number and "|", that number is a code kept inside the
    ''' text and is separate from the array position.
    ''' </summary>
    Public gArrayTipologiaEdilizia() As Object
    Public gArrayTipologiaCostruttiva() As Object
    Public gArrayZonaGeografica() As Object
    Public gTipoVerifica() As Object
    Public gAmbitoIntervento() As Object
    Public gMetodoDiCalcolo() As Object
    Public gSuperficiDiCalcolo() As Object
    Public gOrigineCalcoloSuperficie() As Object
    Public gOrigineCalcoloSuperficieUtile() As Object
    Public gScaglioneVerifica() As Object
    Public gArrayOrigineDatiAutomatici() As Object
    Public gArrayOrigineConduttivitaTermicaTerreno() As Object
    Public gArrayOrigineVento() As Object
    Public gArrayCategoriaTerreno() As Object
    Public gArrayUtilizzoSolareTermico() As Object
    Public gArrayTipoSottosistemaGenerazione() As Object
    Public gArrayUtilizzoGeneratore() As Object
    Public gArrayUtilizzoAccumulo() As Object
    Public gArraySorgenteFredda() As Object
    Public gArrayPozzoCaldo() As Object
    Public gArrayTipoPompaCalore() As Object
    Public gArrayModalitaInserimentoRE() As Object
    Public gArrayTipoCircuitoPdC() As Object
    Public gArrayModalitaFunzionamentoPompeCalore() As Object
    Public gArrayComportamentoBivalentePdC() As Object
    Public gArrayMacroTipologiaMacchineFrigorifere() As Object
    Public gArrayVelocitaVentilatoreUnitaInterna() As Object
    Public gArrayTipologiaMotorePrimo() As Object
    Public gArrayMetodoCalcoloCogenerazione() As Object
    Public gArrayOrigineDatiResaTermica() As Object
    Public gArrayStatoAggregazione() As Object
    Public gArraySottosistemaGenerazioneEdificioRiferimento() As Object
    Public gArrayTipoCircuitoGeneratore() As Object
    Public garrayDestUso() As Object
    Public garrayDistribuzioneEdRif() As Object
    Public garrayCampoApplicazione() As Object
    Public garrayCalcoloApporti() As Object
    Public garrayEsposizioneElemento() As Object
    Public garrayOrigineTrasmittanza() As Object
    Public garrayMaggiorazioniPontiTermici() As Object
    Public garraySelezionaProspetto() As Object
    Public garraySpessoreChiusuraVerticale() As Object
    Public garrayTipoChiusuraVerticale() As Object
    Public garrayTipoCopertura() As Object
    Public garrayTipoStrutturaCoibentata() As Object
    Public garrayOrigineTrasmittanzaPavimento() As Object
    Public garrayAmbienteConfinante() As Object
    Public garrayProspettoA6A7() As Object
    Public garraySpessoreSolaio() As Object
    Public garrayTipoSolaio() As Object
    Public garrayZonaClimatica() As Object
    Public garrayAnnoCostruzioneSolaio() As Object
    Public garrayOrigineTrasmittanzaEnSolare() As Object
    Public garrayOrigineDR() As Object
    Public garrayOrigineRiduzioneSchermatMob() As Object
    Public garrayTipoChiusura() As Object
    Public garrayPermeabilitaChiusuraOscurante() As Object
    Public garrayTipoVetro() As Object
    Public garrayTipoTenda() As Object
    Public garrayTrasmissioneTenda() As Object
    Public garrayPosizioneTenda() As Object
    Public garrayUg() As Object
    Public garrayUf() As Object
    Public garrayTipoVetrata() As Object
    Public garrayOrigineTrasmittanzaSerramento() As Object
    Public garrayProspettiTrasmittanzaSerramento() As Object
    Public garrayOrigineCapacitaTermica() As Object
    Public garrayIntonaci() As Object
    Public garrayIsolamento() As Object
    Public garrayParetiEsterneGesso() As Object
    Public garrayParetiEsterneMalta() As Object
    Public garrayPavimenti() As Object
    Public garrayNumeroPiani() As Object
    Public garrayOrigineDatiStruttura() As Object
    Public garrayPosizioneStruttura() As Object
    Public garrayTipologiaGeneratore() As Object
    Public garrayTipoIsolamento() As Object
    Public garrayCircolazioneAcquaInCaldaia() As Object
    Public garrayAltezzaCamino() As Object
    Public garrayTipoApparecchio() As Object
    Public garrayTipoGeneratorePerFunzionamento() As Object
    Public garrayVentilatore() As Object
    Public garrayPotereCalorificoInferiore() As Object
    Public garraySistemaModulare() As Object
    Public garrayOrigineDati() As Object
    Public garrayTipoCaldaia() As Object
    Public garrayPropettoB19() As Object
    Public garrayPropettoB20() As Object
    Public garrayPropettoB21() As Object
    Public garrayModulazione() As Object
    Public garrayTipoCombustibilePompeCalore() As Object
    Public garrayTipoGeneratore() As Object
    Public garrayTipoBruciatoreDirettiva() As Object
    Public garrayUbicazioneGeneratoreDirettiva() As Object
    Public garrayTipoBruciatoreAnalitico() As Object
    Public garrayTipoCombustibileCondensazione() As Object
    Public garrayUbicazioneGeneratoreAnalitico() As Object
    Public garrayRegolazioneMandataRitorno() As Object
    Public garrayOrigineTempAcquaMandRit() As Object
    Public garrayOrigineTempMediaReti() As Object
    Public garrayTipoReti() As Object
    Public garrayTipoCombustibile() As Object
    Public garrayOrigineBtrx() As Object
    Public garrayAmbienteConfinanteBtrx() As Object
    Public garrayTipologiaCassonetto() As Object
    Public garrayAlberghi() As Object
    Public garrayUffici() As Object
    Public garrayOspedali() As Object
    Public garrayCinema() As Object
    Public garrayMostre() As Object
    Public garrayBar() As Object
    Public garrayAttivitaCommerciali() As Object
    Public garrayPiscine() As Object
    Public garrayPalestre() As Object
    Public garrayScuole() As Object
    Public garrayAttivitaRicreative() As Object
    Public garrayResidenze() As Object
    Public garrayAmbiente() As Object
    Public garrayOrigineDatoQveProspetti() As Object
    Public garrayOrigineDatoQveUniTS() As Object
    Public garrayOrigineDatoK() As Object
    Public garraySistemaVentilazione() As Object

    Public Const sRoot_String As String = "Nuovo edificio"
    Public Const sRootNC_Zone_Key As String = "1000"
    Public Const sRootNC_Zone_String As String = "Zone non climatizzate"

    Public ambitoDiIntervento As Integer
    Public SalvataggioGiaChiesto As Boolean
    Public MCImportazioneIncorso As Boolean
    ''' <summary>
    ''' Process id of the running print helper, or 0 when there is none. apriStampe finds the
    ''' helper's window by this id, ChiudiProcessoStampe sends it the close command, and
    ''' stampeChiuse resets it to 0.
    ''' </summary>
    Public NProcessoStampe As Long

    Public ddMatBase As New C1.WPF.C1DragDropManager
    Public ddMatUtente As New C1.WPF.C1DragDropManager

    ''' <summary>
    ''' Fixed-size picklists filled by inizializzaArray and inizializzaArray2. The declared bound is
    ''' the upper index, so (2) gives three slots, and any slot the initializers leave unassigned
    ''' stays Nothing.
    ''' </summary>
    Public gArrayTipoCalcoloWpo(2) As String
    Public gArrayOrigineDatiAccumulo(2) As String
    Public gArrayOrigineDatiAccumuloXZona(0) As String
    Public garrayOrigineDatiDistribuzioneXZona(2) As String
    Public gArrayACSOrigineDatiErogazione(1) As String
    Public gArrayACSCalcoloVwPer(2) As String
    Public gArrayACSTipoAttivitaVw(16) As String
    Public gArrayACSTipoDistribuzione(2) As String
    Public gArrayACSMetodoCalcoloDist(3) As String
    Public gArrayACSTipologiaSistema(2) As String
    Public gArrayACSProspettoTemperatura(9) As String
    Public gArrayCPDistanzaSerbatoioGen(2) As String
    Public gArrayOrigineDatiPT(2) As String
    Public garrayCategoriaPT(9) As String
    Public garrayCategoriaPTimg(9) As String
    Public garrayRipartizione(2) As String
    Public garrayTipoLavoro(2) As String
    Public garraySoggettoCertificatore(2) As String
    Public garrayGiacitura(7) As String
    Public gArrayAmbienteXTemp12831(12) As String
    Public gArrayFRTempoRipresa12831(3) As String
    Public gArrayFRCadutaTemperatura12831(2) As String
    Public gArrayFRMassaEdificio12831(2) As String
    Public gArrayNumPianiE(6) As String
    Public gArrayFvPompa(1) As String
    Public gArrayMetodoCalcoloDist(2) As String
    Public gArrayTipoDistribuzione(3) As String
    Public gArrayTipoDistribuzioneE(2) As String
    Public gArrayTipoImp(2) As String
    Public garrayTipoIsolamentoP21(4) As String
    Public gArrayTipologiaImp(4) As String
    Public gArrayFunzionamentoElettroventilatore(2) As String
    Public gArrayFvVentilatore(2) As String
    Public gArrayOrigineDatiWvn(2) As String
    Public gArrayTipoCalcoloWvn(2) As String
    Public gArrayTipoVentilatore(2) As String
    Public gArrayTipoPannelli(1) As String
    Public gArrayOrigineDatiCaricoTermico(1) As String
    Public gArrayTipoRegolazione(5) As String
    Public gArrayCaratteristicheReg(4) As String
    Public gArrayTipoCalcoloEmissione(1) As String
    Public gArrayFunzVentilatore(1) As String
    Public gArrayTipoCalcoloQauxE(1) As String
    Public gArrayTipoCalcoloRegolazione(1) As String
    Public garrayOrigineDatiGenACS(2) As String
    Public garrayTipoApparecchioGenACS(4) As String
    Public gArrayPosTubazioni(9) As String
    Public gArrayTerminali(5) As String
    Public gArrayLambdaG(1) As String
    Public gArrayZ(1) As String
    Public gArrayOrigineDatiTrasmittanza(1) As String
    Public gArrayTipoCalcoloTmedia(1) As String
    Public gArrayTipoCalcoloTmediaRaffr(1) As String
    Public gArrayTipoCalcoloTmediaCP(0) As String
    Public gArrayTipoCalcoloTmediaEst(0) As String
    Public gArrayDatiDisponibili(2) As String
    Public gArrayDatiDisponibiliMu(2) As String
    Public gArrayColore(3) As String
    Public gArrayOrigineDatiPonteTermico(1) As String
    Public gArrayLimGiacitura(6) As String
    Public gArrayInterventiMigliorativiER(10) As String
    Public gMonthDesc(11) As String

    ''' <summary>
    ''' One record covers two people. The ACE-prefixed fields line up by name with the
    ''' Soggetto_Certificatore group that creaXmlOpzioni builds, and the AQE-prefixed fields with
    ''' its Tecnico_Abilitato group. The Index/Desc pairs mirror the Codice/Descrizione pairs used
    ''' in those XML groups.
    ''' </summary>
    Public Structure datiProgettista
        Dim ACECertificatoreDesc As String
        Dim ACECertificatoreIndex As Integer
        Dim ACENome As String
        Dim ACECognome As String
        Dim ACEDenominazione As String
        Dim ACEIndirizzo As String
        Dim ACETelefono As String
        Dim ACEEmail As String
        Dim ACETitolo As String
        Dim ACEOrdine As String
        Dim ACEInfo As String
        Dim DichiarazioneIndex As Integer
        Dim Dichiarazione2Index As Integer
        Dim Dichiarazione2Desc As String
        Dim AQENome As String
        Dim AQEIndirizzo As String
        Dim AQETelefono As String
        Dim AQEEmail As String
        Dim AQETitolo As String
        Dim AQEOrdine As String
        Dim AQERuolo As String
    End Structure

    Public Structure AriaUmida
        Dim db As Double
        Dim wb As Double
        Dim dp As Double
        Dim pb As Double
        Dim pv As Double
        Dim w As Double
        Dim H As Double
        Dim V As Double
        Dim rh As Double
        Dim Temp As Double
        Dim er As Integer
    End Structure

    ''' <summary>
    ''' Numbered from 1 to match the labels Solido, Liquido and Gassoso at positions 1 to 3 of
    ''' gArrayStatoAggregazione.
    ''' </summary>
    Public Enum STATO_AGGREGAZIONE_COMBUSTIBILE As Integer
        SOLIDO = 1
        LIQUIDO = 2
        GASSOSO = 3
    End Enum

    ''' <summary>
    ''' getLicenseType caches an edition by its enum name, as Base64 of "PRO" or "CE", and decodes
    ''' it by comparing with those exact names. Renaming PRO or CE would stop cached licenses from
    ''' being recognised.
    ''' </summary>
    Public Enum licenseType As Integer
        CE = 1
        PRO = 2
        NOT_VALID = 3
    End Enum

    Public Enum proc_Interr As Integer
        INTERR_NOTHING = 0
        INTERR_NEW_DOC = 1
        INTERR_LOAD_DOC = 2
        INTERR_OPEN_DOC = 3
        INTERR_UNLOAD_ME = 4
    End Enum

    Public Enum tipo_Stampa As Integer
        STAMPA_TUTTO = 0
        STAMPA_APE = 1
        STAMPA_AQE = 2
        STAMPA_COMM = 3
        STAMPA_APE_CONV = 4
    End Enum

    ''' <summary>
    ''' INVERNALE_ESTIVO equals INVERNALE Or ESTIVO (1 Or 2 = 3), so the combined value carries both
    ''' season bits.
    ''' </summary>
    Public Enum tipo_calcolo As Integer
        NULLO = 0
        INVERNALE = 1
        ESTIVO = 2
        INVERNALE_ESTIVO = 3
    End Enum

    ''' <summary>
    ''' Builds the client used by GetRequestWithProxy. When useProxy is 1, requests go through an
    ''' HTTP proxy at proxyHost:proxyPort using the process's default credentials, redirects are
    ''' followed, and the handler is passed with disposeHandler True so that disposing the client
    ''' also disposes the handler. Any other useProxy value returns a plain HttpClient with default
    ''' settings.
    ''' </summary>
    Private Function GenerateHttpClientWithProxySettings() As HttpClient
        Dim client As New HttpClient()
        If useProxy = 1 Then
            Dim proxy As New WebProxy() With {.Address = New Uri("http://" & proxyHost & ":" & proxyPort), .BypassProxyOnLocal = False, .UseDefaultCredentials = True}
            Dim handler As New HttpClientHandler() With {.Proxy = proxy, .UseProxy = True, .AllowAutoRedirect = True}
            client = New HttpClient(handler, True)
        End If
        Return client
    End Function

    ''' <summary>
    ''' Reports connectivity in two stages. The operating system must report an available network,
    ''' and DNS must resolve a well-known public host to at least one address. Any exception from
    ''' the resolver is swallowed and counts as offline, so this returns False rather than throwing.
    ''' </summary>
    Public Function checkConnection() As Boolean
        Dim bConnesso As Boolean = False
        If My.Computer.Network.IsAvailable Then
            Try
                If Dns.GetHostEntry("google.com").AddressList.Length > 0 Then
                    bConnesso = True
                End If
            Catch ex As Exception
            End Try
        End If
        Return bConnesso
    End Function

    ''' <summary>
    ''' Returns 1 when a newer release is published and 0 otherwise. It downloads a small version
    ''' XML into the temp folder, parses its version child with System.Version.TryParse and compares
    ''' the result with the version written in the test below. Being offline, a failed download or
    ''' unparsable text all give 0. System.Version compares field by field, so a higher third field
    ''' wins even when the fourth field is lower, unlike a plain text comparison.
    ''' </summary>
    Public Function checkUpdate() As Integer
        Dim r As Integer = 0
        If checkConnection() Then
            Dim fileName As String = System.IO.Path.GetTempPath() & "vers.xml"
            If downloadFile("https://updates.example/files/ixdezastats.xml", fileName) Then
                Dim xml As New Chilkat.Xml
                xml.LoadXmlFile(fileName)
                If Not xml Is Nothing Then
                    Dim nuovaVersione As System.Version = Nothing
                    ' TryParse leaves nuovaVersione as Nothing for bad text, and the IsNot Nothing
                    ' test below then keeps the result at 0.
                    System.Version.TryParse(xml.GetChildContent("version"), nuovaVersione)
                    Dim sPath As String = xml.FindChild("path").Content
                    If nuovaVersione IsNot Nothing AndAlso nuovaVersione > New System.Version("3.4.0.10") Then
                        r = 1
                    End If
                End If
                xml = Nothing
            End If
        End If
        Return r
    End Function

    ''' <summary>
    ''' Returns a new GUID as 32 uppercase hex digits without hyphens (format "N"). On failure it
    ''' returns a short fixed fallback instead, so callers cannot rely on the 32-character length.
    ''' </summary>
    Public Function getGUID() As String
        Dim sGuid As String
        Try
            sGuid = Guid.NewGuid().ToString("N").ToUpper()
        Catch ex As Exception
            sGuid = "00000000"
        End Try
        Return sGuid
    End Function

    ''' <summary>
    ''' Makes sure xmlLicense is loaded and that a copy sits in dataPath. If dataPath has no license
    ''' file, it tries up to four older locations under the common application data folder, newest
    ''' first. Each later attempt runs only while NumChildren is still 0, so the first candidate
    ''' that loads with content wins. That copy is saved into dataPath, so later runs take the short
    ''' branch. Returns False only when no candidate yields any children; the dataPath branch
    ''' returns True without checking what was loaded.
    ''' </summary>
    Public Function loadLicense() As Boolean
        Dim r As Boolean = True
        If Not System.IO.File.Exists(dataPath & "license.xml") Then
            xmlLicense.LoadXmlFile(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\IXDEZAv3\license.xml")
            If xmlLicense.NumChildren = 0 Then
                xmlLicense.LoadXmlFile(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\IXDEZAv2-15\license.xml")
            End If
            If xmlLicense.NumChildren = 0 Then
                xmlLicense.LoadXmlFile(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\IXDEZAv2\license.xml")
            End If
            If xmlLicense.NumChildren = 0 Then
                xmlLicense.LoadXmlFile(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\ixdezalicense.xml")
            End If
            If xmlLicense.NumChildren > 0 Then
                ' The folder is created first so that SaveXml has somewhere to write on a fresh
                ' profile; CreateDirectory does nothing if the folder already exists.
                System.IO.Directory.CreateDirectory(dataPath)
                xmlLicense.SaveXml(dataPath & "license.xml")
            Else
                r = False
            End If
        Else
            xmlLicense.LoadXmlFile(dataPath & "license.xml")
        End If
        Return r
    End Function

    ''' <summary>
    ''' Works out the license edition from the Software element in xmlLicense whose id attribute
    ''' names the product, so loadLicense must have run first. Online, the stored user name and key
    ''' are verified: with Origine absent or 0 the server check in checkValidKey is used, otherwise
    ''' the local hash check in checkValidKeyOld. A verified result is cached in the Tipo child,
    ''' with today's date as yyyyMMdd in update. When verification does not succeed, the cached Tipo
    ''' decides, within a 20-day limit. Without the element, the result is NOT_VALID and nothing is
    ''' saved.
    ''' </summary>
    Public Function getLicenseType() As licenseType
        Dim userName, activationKey As String
        Dim origine As Integer = 0
        Dim tipo As licenseType = licenseType.NOT_VALID
        Dim xn As Chilkat.Xml
        Dim bVerificata As Boolean = False

        ' SearchForAttribute searches the tree from xmlLicense down for a Software element whose
        ' id attribute has the product value; Nothing means no license for this product.
        xn = xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA")
        If Not xn Is Nothing Then
            ' Without a connection neither check runs, so offline the cached Tipo below decides,
            ' even for licenses that use the local hash scheme.
            If checkConnection() Then
                userName = xn.FindChild("UserName").Content
                activationKey = xn.FindChild("Activation_Key").Content
                If xn.HasChildWithTag("Origine") Then
                    ' Origine is optional; when it is missing, origine stays 0 and the server
                    ' check is used. Any non-zero value selects the local key check instead.
                    origine = CInt(LoadNum(xn.FindChild("Origine").Content))
                End If
                If origine = 0 Then
                    ' Both values are passed to checkValidKey as Base64 of their UTF-8 bytes
                    ' rather than as raw text, and checkValidKey puts them into its query string
                    ' as given.
                    Dim userBytes As Byte() = Encoding.UTF8.GetBytes(userName)
                    Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(activationKey)
                    Dim userB64 As String = Convert.ToBase64String(userBytes)
                    Dim keyB64 As String = Convert.ToBase64String(keyBytes)
                    If checkValidKey(userB64, keyB64, tipo) Then
                        bVerificata = True
                    End If
                ElseIf checkValidKeyOld(userName, activationKey, tipo) Then
                    bVerificata = True
                End If
            End If
            If bVerificata Then
                ' The edition is stored as Base64 of the enum name, "PRO" or "CE", which is
                ' exactly the text the decoding branch below compares against.
                Dim tipoB64 As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(tipo.ToString()))
                xn.UpdateChildContent("Tipo", tipoB64)
                xn.UpdateChildContent("update", DateTime.Now.ToString("yyyyMMdd"))
            ElseIf Not xn.FindChild("Tipo") Is Nothing Then
                Dim tipoBytes As Byte() = Convert.FromBase64String(xn.FindChild("Tipo").Content)
                Dim sTipo As String = Encoding.Default.GetString(tipoBytes)
                Dim sUpdate As String = xn.FindChild("update").Content
                If sTipo = "PRO" Then
                    tipo = licenseType.PRO
                ElseIf sTipo = "CE" Then
                    tipo = licenseType.CE
                Else
                    tipo = licenseType.NOT_VALID
                End If
                ' An empty stamp is treated as fresh: today is written into it and the cached
                ' edition is accepted this time.
                If sUpdate = "" Then
                    xn.UpdateChildContent("update", DateTime.Now.ToString("yyyyMMdd"))
                Else
                    Try
                        ' The cached edition expires 20 days after its stamp. For a stamp on day
                        ' D, Compare still returns 0 on day D+20 and the edition is kept; on D+21
                        ' it returns a value greater than 0 and the edition becomes NOT_VALID. A
                        ' stamp that is too short or not numeric throws in Substring, CInt or the
                        ' DateTime constructor, and that also gives NOT_VALID.
                        If DateTime.Compare(DateTime.Today, New DateTime(CInt(sUpdate.Substring(0, 4)), CInt(sUpdate.Substring(4, 2)), CInt(sUpdate.Substring(6, 2))).AddDays(20)) > 0 Then
                            tipo = licenseType.NOT_VALID
                        End If
                    Catch ex As Exception
                        tipo = licenseType.NOT_VALID
                    End Try
                End If
            End If
            ' Saved whenever the element exists, changed or not, so a newly verified edition or a
            ' newly set stamp reaches the file in dataPath.
            xmlLicense.SaveXml(dataPath & "license.xml")
        End If
        xn = Nothing
        Return tipo
    End Function

    ''' <summary>
    ''' Returns the stored user name of the product's Software element, or an empty string when the
    ''' license tree has no such element.
    ''' </summary>
    Public Function getMail() As String
        Dim sMail As String
        Dim xn As Chilkat.Xml = xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA")
        If xn Is Nothing Then
            sMail = ""
        Else
            sMail = xn.FindChild("UserName").Content
        End If
        xn = Nothing
        Return sMail
    End Function

    ''' <summary>
    ''' Online key check. One reserved address is rejected at once, without any network use.
    ''' Otherwise tipo starts as NOT_VALID and is set from the server's plain-text answer. PRO or CE
    ''' make the key valid with that edition. "error", which GetRequestWithProxy also returns after
    ''' its 5-second timeout, shows a connection message. Any other answer is invalid. Offline, or
    ''' on any exception, the result is False with tipo NOT_VALID.
    ''' </summary>
    Public Function checkValidKey(ByVal email As String, ByVal chiave As String, Optional ByRef tipo As licenseType = licenseType.NOT_VALID) As Boolean
        Dim bValida As Boolean = False
        If LCase(email) = "no-reply@aldenex.com" Then
            bValida = False
            tipo = licenseType.NOT_VALID
            Return bValida
        Else
            tipo = licenseType.NOT_VALID
            If checkConnection() Then
                Dim url As String = "https://updates.example/licenza.aspx?mail=" & email & "&chiave=" & chiave
                Try
                    ' The async request runs on this thread up to its Await. Because it sleeps 700
                    ' ms before racing the 5-second delay, its task is already complete here only
                    ' if the HTTP answer arrived during that pause; otherwise no answer is read
                    ' and the result stays False. GetResult on the next line starts the request
                    ' again and waits for that second result.
                    If GetRequestWithProxy(url).GetAwaiter().IsCompleted Then
                        Dim risposta As String = GetRequestWithProxy(url).GetAwaiter().GetResult()
                        ' Under Option Compare Text these tests ignore case, so answers such as
                        ' "pro" or "Ce" are accepted too.
                        If risposta = "PRO" Then
                            bValida = True
                            tipo = licenseType.PRO
                        ElseIf risposta = "CE" Then
                            bValida = True
                            tipo = licenseType.CE
                        ElseIf risposta = "error" Then
                            System.Windows.MessageBox.Show("Problemi di connessione.", "IXDEZAnet", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand)
                            bValida = False
                            tipo = licenseType.NOT_VALID
                        Else
                            bValida = False
                            tipo = licenseType.NOT_VALID
                        End If
                    End If
                Catch ex As Exception
                    Return bValida
                End Try
            End If
            Return bValida
        End If
    End Function

    ''' <summary>
    ''' Local key check, used for licenses whose Origine is non-zero. The key must equal keyMC of
    ''' the e-mail with the PRO suffix; CE is tried only when PRO does not match. The reserved
    ''' address is rejected, as in checkValidKey. tipo is always set, so callers can read it
    ''' whatever the result.
    ''' </summary>
    Public Function checkValidKeyOld(ByVal email As String, ByVal chiave As String, Optional ByRef tipo As licenseType = licenseType.NOT_VALID) As Boolean
        Dim bValida As Boolean = False
        If LCase(email) = "no-reply@aldenex.com" Then
            tipo = licenseType.NOT_VALID
            bValida = False
            Return bValida
        Else
            If keyMC(email, "YOUR_KEY_SALT_PRO") = chiave Then
                bValida = True
                tipo = licenseType.PRO
            Else
                bValida = False
                tipo = licenseType.NOT_VALID
            End If
            If Not bValida Then
                If keyMC(email, "YOUR_KEY_SALT_CE") = chiave Then
                    bValida = True
                    tipo = licenseType.CE
                Else
                    bValida = False
                    tipo = licenseType.NOT_VALID
                End If
            End If
            Return bValida
        End If
    End Function

    ''' <summary>
    ''' Derives a 16-character key from a name. The trimmed, uppercased name plus an application
    ''' suffix is hashed with MD5 into 32 hex digits. Each of the 16 hex pairs, read as a byte and
    ''' taken modulo 32, picks one character from VALID_CHARS. For example, the pair "ff" is 255,
    ''' 255 Mod 32 = 31, and Mid at position 32 gives "Y"; the pair "0a" is 10 and gives "A" at
    ''' position 11. Because of the trim and uppercase, " user " and "USER" give the same key.
    ''' </summary>
    Public Function keyMC(ByVal sRegisteredName As String, ByVal sAppChars As String) As String
        Dim n As Long
        Dim i As Long
        Dim sKey As String
        Dim hash As String = getMd5Hash(System.Security.Cryptography.MD5.Create(), UCase(Trim(sRegisteredName)) & sAppChars)
        sKey = ""
        For i = 1 To 16
            ' i * 2 - 1 walks the 1-based hex string two characters at a time, at positions 1, 3,
            ' … 31. The "&H" prefix makes CLng read the pair as hexadecimal, in either letter
            ' case.
            n = CLng("&H" & Mid(hash, CInt(i * 2 - 1), 2)) Mod 32
            sKey &= Mid(VALID_CHARS, CInt(n + 1), 1)
        Next
        Return sKey
    End Function

    ''' <summary>
    ''' Returns the MD5 digest of the input's UTF-8 bytes as lowercase hex, two digits per byte,
    ''' which gives 32 characters for MD5. keyMC relies on that fixed length and on the two-digit
    ''' pair layout.
    ''' </summary>
    Public Function getMd5Hash(ByVal md5Hash As System.Security.Cryptography.MD5, ByVal input As String) As String
        Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
        Dim sBuilder As New StringBuilder()
        For i As Integer = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next
        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Builds a user-agent style string: a fixed prefix and product tag, the version global, the OS
    ''' name and architecture from GetOSinfo, and the machine GUID from the local-machine registry,
    ''' each followed by "; " and the whole closed with ")". The OS name, the architecture and the
    ''' GUID each have an "undef ..." fallback, so those slots are present even when the value
    ''' cannot be read.
    ''' </summary>
    Public Function buildWebHeader() As String
        Dim sb As New StringBuilder()
        Dim machineGuid As String
        Dim osInfo As New GetOSinfo()
        Dim osArch As GetOSinfo.OSarchitecture = osInfo.getOSarchitecture()
        sb.Append("Mozilla/4.0 (compatible; ")
        sb.Append("IXDEZA; ")
        sb.Append(version & "; ")
        Try
            sb.Append(osInfo.getOSname() & "; ")
        Catch ex As Exception
            sb.Append("undef OS name; ")
        End Try
        If osArch = GetOSinfo.OSarchitecture.undefined Then
            sb.Append("undef OS type; ")
        Else
            sb.Append(osArch.ToString() & "-bit; ")
        End If
        ' readRegistryValue returns an empty string, never Nothing, when the key or value cannot
        ' be read; the String.Empty test below relies on that.
        machineGuid = readRegistryValue("SOFTWARE\\Microsoft\\Cryptography", "MachineGuid", Microsoft.Win32.Registry.LocalMachine)
        If machineGuid = String.Empty Then
            machineGuid = "undef GUID"
        End If
        sb.Append(machineGuid & ")")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Renders simple subscript markup in a TextBlock. Text before the first &lt;sub&gt; stays
    ''' plain, text between the first &lt;sub&gt; and the first &lt;/sub&gt; becomes a 9-point
    ''' subscript Run, and the rest after &lt;/sub&gt; follows as plain text. For
    ''' "U&lt;sub&gt;w&lt;/sub&gt; max" the result is "U", a subscript "w" and then " max". Only the
    ''' first tag pair is converted; later tags stay in the trailing text as written. Text without
    ''' both tags is shown whole, followed by an empty subscript run.
    ''' </summary>
    Public Sub FormattedSymbolText(ByRef txtBlock As System.Windows.Controls.TextBlock)
        Dim strSymbolText As String = txtBlock.Text
        Dim strStartSub As String = "<sub>"
        Dim strEndSub As String = "</sub>"
        Dim strSub As String = String.Empty
        Dim strDopo As String = String.Empty
        ' Cleared first so that the Inlines added below replace the old text instead of being
        ' appended to it; Nothing or empty text leaves the block blank.
        txtBlock.Text = ""

        If Not strSymbolText Is Nothing AndAlso strSymbolText <> "" Then
            If strSymbolText.Contains(strStartSub) AndAlso strSymbolText.Contains(strEndSub) Then
                Dim StartIndex As Integer = strSymbolText.IndexOf(strStartSub) + strStartSub.Length
                strSub = strSymbolText.Substring(StartIndex, strSymbolText.IndexOf(strEndSub) - StartIndex)
                strDopo = strSymbolText.Substring(strSymbolText.IndexOf(strEndSub) + strEndSub.Length)
            End If
            ' The split is used only for the leading part: arrSTR(0) is everything before the
            ' first <sub>, or the whole text when there is no tag.
            Dim arrSTR() As String = strSymbolText.Split(New String() {strStartSub}, StringSplitOptions.None)
            txtBlock.Inlines.Add(arrSTR(0))
            Dim subscriptRun As New System.Windows.Documents.Run(strSub)
            subscriptRun.BaselineAlignment = BaselineAlignment.Subscript
            subscriptRun.FontSize = 9
            txtBlock.Inlines.Add(subscriptRun)
            If strDopo <> "" Then txtBlock.Inlines.Add(strDopo)
        End If
    End Sub

    ''' <summary>
    ''' Loads all user settings from the current-user registry into the globals. Each value
    ''' overrides its default only when present, so deleting a single registry value restores just
    ''' that default at the next start. The archive check near the end builds paths from
    ''' datiUtentiPath, so that path has to be read first, as it is here.
    ''' </summary>
    Public Sub leggiImpostazioni()
        Dim s As String

        'SALVATAGGIO NEL REGISTRO

        'verifica la presenza della chiave di config
        ' sul registro ed eventualmente la crea
        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "license", Microsoft.Win32.Registry.CurrentUser)
        'Salvataggio su registro IMPOSTAZIONI 
        'in caso di nuova installazione le impostazioni si salvano su registro e non in USERPROFILE
        If s Is String.Empty Then
            ' creaImpostazioni sets every global to its default and writes the whole set to the
            ' registry, so after a first run the globals hold defaults rather than values read
            ' back.
            creaImpostazioni()
            Exit Sub
        End If

        ' verifica l'esistenza del codice di licenza
        If s = "ok" Then
            ' Under Option Compare Text the test above also accepts "OK" or "Ok".
            bLicenzaOk = True
        Else
            bLicenzaOk = False
        End If

        ' Defaults used when the matching values are missing: state 2 over an 800×600 area at 0,0,
        ' the same values creaImpostazioni writes.
        windState = 2
        windLeft = 0
        windTop = 0
        windHeight = 600
        windWidth = 800

        projectsPath = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "ProjectsPath", Microsoft.Win32.Registry.CurrentUser)
        ' datiUtentiPath is stored under the value name TablesPath. File names are appended to it
        ' directly throughout this module, so the stored text needs its trailing separator, as
        ' creaImpostazioni provides.
        datiUtentiPath = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "TablesPath", Microsoft.Win32.Registry.CurrentUser)

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "WindowState", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then windState = Convert.ToInt32(s)

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "WindowLeft", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then windLeft = Convert.ToInt32(s)

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "WindowTop", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then windTop = Convert.ToInt32(s)

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "WindowHeight", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then windHeight = Convert.ToInt32(s)

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "WindowWidth", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then windWidth = Convert.ToInt32(s)

        Dim glcDx As New GridLengthConverter

        ' GridLength text as salvaImpostazioni writes it, such as "20*" or "370". A star value
        ' longer than three characters loses its star and any decimal part, so "123.5*" becomes a
        ' fixed 123 pixels while "85*" stays proportional. A plain pixel value only loses its
        ' fraction, so "395.2" becomes 395.
        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "panMainDx", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then
            If s.EndsWith("*") And s.Length > 3 Then s = s.Replace("*", "")
            If s.Contains(".") Then s = s.Substring(0, s.IndexOf("."))
            panMainDx = CType(glcDx.ConvertFromString(s), GridLength)
        End If

        ' Unlike the other panes, panSxTop drops the fraction only inside the star branch. "85.5*"
        ' becomes 85 pixels, while a plain "395.2" goes to the converter unchanged and keeps its
        ' fraction.
        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "panSxTop", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then
            If s.EndsWith("*") And s.Length > 3 Then
                s = s.Replace("*", "")
                If s.Contains(".") Then s = s.Substring(0, s.IndexOf("."))
            End If
            panSxTop = CType(glcDx.ConvertFromString(s), GridLength)
        End If

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "panDxTop", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then
            If s.EndsWith("*") And s.Length > 3 Then s = s.Replace("*", "")
            If s.Contains(".") Then s = s.Substring(0, s.IndexOf("."))
            panDxTop = CType(glcDx.ConvertFromString(s), GridLength)
        End If

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "panCompTree", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then
            If s.EndsWith("*") And s.Length > 3 Then s = s.Replace("*", "")
            If s.Contains(".") Then s = s.Substring(0, s.IndexOf("."))
            panCompTree = CType(glcDx.ConvertFromString(s), GridLength)

        End If
        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "panTrasmTree", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then
            If s.EndsWith("*") And s.Length > 3 Then s = s.Replace("*", "")
            If s.Contains(".") Then s = s.Substring(0, s.IndexOf("."))
            panTrasmTree = CType(glcDx.ConvertFromString(s), GridLength)
        End If

        'elenco ultimi files aperti
        For i As Integer = 1 To 10
            ' File1 to File10 go into slots 0 to 9. A missing value comes back as an empty string,
            ' so every slot holds a non-Nothing string afterwards.
            recentFiles(i - 1) = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet\Recent File List", "File" & i, Microsoft.Win32.Registry.CurrentUser)
        Next

        bShowArchivi = True
        ' Stored as Boolean.ToString text ("True" or "False") by salvaImpostazioni and converted
        ' back here with LoadBool.
        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "ShowArchivi", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then
            bShowArchivi = LoadBool(s)
        End If


        If bShowArchivi Then
            Dim bMat As Boolean
            Dim bCmp As Boolean
            Dim bVet As Boolean
            'Verifica che almeno uno degli archivi esista
            'Altrimenti considero inutile la loro visualizzazione
            checkArchiviOld(bMat, bCmp, bVet)
            If bMat = False And bCmp = False And bVet = False Then
                bShowArchivi = False
            End If
        End If
        ' proxy impostazioni
        proxyHost = ""
        proxyPort = ""
        proxyUser = ""
        proxyPwd = ""
        proxyDomain = ""

        ' The proxy fields were reset to empty just above, so values deleted from the registry do
        ' not survive from an earlier call. UseProxy itself falls back to 0, a direct connection.
        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "UseProxy", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then
            useProxy = Convert.ToInt32(s)
        Else
            useProxy = 0
        End If

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "ProxyHost", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then proxyHost = s

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "ProxyPort", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then proxyPort = s

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "ProxyUser", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then proxyUser = s

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "ProxyPwd", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then proxyPwd = s

        s = readRegistryValue("SOFTWARE\Aldenex\IXDEZAnet", "ProxyDomain", Microsoft.Win32.Registry.CurrentUser)
        If s IsNot String.Empty Then proxyDomain = s

    End Sub

    ''' <summary>
    ''' Reports which of the three user archive files exist in datiUtentiPath, with one ByRef flag
    ''' per file. leggiImpostazioni uses the flags to turn bShowArchivi off when all three are
    ''' missing.
    ''' </summary>
    Public Sub checkArchiviOld(ByRef bMat As Boolean, ByRef bCmp As Boolean, ByRef bVet As Boolean)
        'Materiali
        If System.IO.File.Exists(datiUtentiPath & "MaterialiUtente.xml") Then bMat = True Else bMat = False
        'Componenti
        If System.IO.File.Exists(datiUtentiPath & "Strutture.xml") Then bCmp = True Else bCmp = False
        'Vettori
        If System.IO.File.Exists(datiUtentiPath & "Vettori_Energetici.xml") Then bVet = True Else bVet = False
    End Sub

    ''' <summary>
    ''' Writes every setting global to the current-user registry, and the ten recent files to the
    ''' Recent File List subkey. Both subkeys are opened for writing and must already exist:
    ''' OpenSubKey returns Nothing for a missing key, and SetValue would then fail. creaImpostazioni
    ''' creates both keys before its first call. Every value is written as a string, which
    ''' leggiImpostazioni parses back. The version global is written here but not read back there.
    ''' </summary>
    Public Sub salvaImpostazioni()
        Dim regKey As Microsoft.Win32.RegistryKey
        regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Aldenex\IXDEZAnet", True)
        Dim regKeyRecent As Microsoft.Win32.RegistryKey
        regKeyRecent = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Aldenex\IXDEZAnet\Recent File List", True)
        If bLicenzaOk = True Then
            regKey.SetValue("license", "ok")
        Else
            regKey.SetValue("license", "no")
        End If
        regKey.SetValue("ProjectsPath", projectsPath)
        regKey.SetValue("TablesPath", datiUtentiPath)
        regKey.SetValue("Version", version)
        regKey.SetValue("WindowState", windState.ToString)
        regKey.SetValue("WindowLeft", windLeft.ToString)
        regKey.SetValue("WindowTop", windTop.ToString)
        regKey.SetValue("WindowHeight", windHeight.ToString)
        regKey.SetValue("WindowWidth", windWidth.ToString)
        ' This GridLength.ToString output is what leggiImpostazioni later trims and converts, so
        ' changing the format here changes how those panes are restored.
        regKey.SetValue("PanMainDx", panMainDx.ToString)
        regKey.SetValue("PanSxTop", panSxTop.ToString)
        regKey.SetValue("PanDxTop", panDxTop.ToString)
        regKey.SetValue("panCompTree", panCompTree.ToString)
        regKey.SetValue("panTrasmTree", panTrasmTree.ToString)
        regKey.SetValue("ShowArchivi", bShowArchivi.ToString)
        regKey.SetValue("UseProxy", useProxy.ToString)
        regKey.SetValue("ProxyHost", proxyHost)
        regKey.SetValue("ProxyPort", proxyPort)
        regKey.SetValue("ProxyUser", proxyUser)
        regKey.SetValue("ProxyPwd", proxyPwd)
        regKey.SetValue("ProxyDomain", proxyDomain)
        For i = 0 To 9
            regKeyRecent.SetValue("File" & (i + 1), recentFiles(i))
        Next

        regKeyRecent.Close()
        regKey.Close()
    End Sub

    ''' <summary>
    ''' First-run setup: creates both registry subkeys, sets every setting global to its default,
    ''' then writes them with salvaImpostazioni. The license value is written as "no", so on the
    ''' next start leggiImpostazioni finds it and reads the saved settings normally. datiUtentiPath
    ''' gets a trailing separator because file names are appended to it directly; projectsPath is
    ''' used only as a dialog folder and has none.
    ''' </summary>
    Public Sub creaImpostazioni()
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Aldenex\IXDEZAnet")
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\Aldenex\IXDEZAnet\Recent File List")
        bLicenzaOk = False
        projectsPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Aldenex\MasterClima"
        datiUtentiPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Aldenex\MasterClima\Tabelle\"
        version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        windState = 2 'WindowState.Maximized
        windLeft = 0
        windTop = 0
        windHeight = 600
        windWidth = 800

        ' Default pane sizes: three star splits and two fixed pixel widths. Each star text ("20*",
        ' "85*", "50*") is three characters long, within the limit leggiImpostazioni keeps as
        ' star, so these defaults are restored as proportional sizes.
        panMainDx = New GridLength(20, GridUnitType.Star)
        panSxTop = New GridLength(85, GridUnitType.Star)
        panDxTop = New GridLength(50, GridUnitType.Star)
        panCompTree = New GridLength(370)
        panTrasmTree = New GridLength(395)

        For i As Integer = 0 To 9
            recentFiles(i) = ""
        Next
        useProxy = 0
        proxyHost = ""
        proxyPort = ""
        proxyUser = ""
        proxyPwd = ""
        proxyDomain = ""
        salvaImpostazioni()
    End Sub

    ''' <summary>
    ''' Loads the reference tables from tablesPath and the user's archives from datiUtentiPath into
    ''' the shared Chilkat trees. Both paths must end with a separator, because file names are
    ''' appended directly. Archives with compressed content, shown by Cdata, are expanded with
    ''' UnzipTree. When Opzioni.xml is missing, creaXmlOpzioni creates it with defaults and it is
    ''' then loaded from the file just written. The two energy-vector trees get a common root tag
    ''' and a FilePath attribute recording their source.
    ''' </summary>
    Public Sub initXMLTabelle()
        Dim Strname As String
        Dim xn As Chilkat.Xml
        xn = New Chilkat.Xml

        'carica l'xml con le tabelle
        xmlTABE.LoadXmlFile(tablesPath & "ixdezatabe_c_15.xml")
        xmlTABE.UnzipTree()
        xmlTabelle_DM_RequisitiMinimi.LoadXmlFile(tablesPath & "DM_Requisiti_minimi.xml")

        'Carico vettori energetici dell'archivio
        Strname = "\Vettori_Energetici.xml"
        ' Cleared before loading, so a repeated call starts from an empty tree instead of building
        ' on the previous contents.
        xmlVettoriEnergeticiArchivio.Clear()
        xmlVettoriEnergeticiArchivio.LoadXmlFile(tablesPath & "Vettori_Energetici.xml")
        If xmlVettoriEnergeticiArchivio.Cdata = True Then xmlVettoriEnergeticiArchivio.UnzipTree()

        'Carico vettori energetici dell'utente se esiste
        xmlVettoriEnergeticiUtente.Clear()
        xmlVettoriEnergeticiUtente.LoadXmlFile(datiUtentiPath & "Vettori_EnergeticiUtenteNet.xml")
        If xmlVettoriEnergeticiUtente.Cdata = True Then xmlVettoriEnergeticiUtente.UnzipTree()

        ' Tag and FilePath are set after loading, replacing what the file held, so both
        ' energy-vector trees share one root tag and each records its own source path.
        xmlVettoriEnergeticiArchivio.Tag = "Vettori_Energetici"
        xmlVettoriEnergeticiArchivio.AddOrUpdateAttribute("FilePath", tablesPath & Strname)

        xmlVettoriEnergeticiUtente.Tag = "Vettori_Energetici"
        xmlVettoriEnergeticiUtente.AddOrUpdateAttribute("FilePath", datiUtentiPath & "Vettori_EnergeticiUtenteNet.xml")

        'Carica le opzioni
        If System.IO.File.Exists(datiUtentiPath & "Opzioni.xml") = True Then
            xmlOpzioni.LoadXmlFile(datiUtentiPath & "Opzioni.xml")
        Else
            ' creaXmlOpzioni builds the defaults inside xmlOpzioni and saves them to this same
            ' file, so reloading leaves the in-memory tree matching the file.
            creaXmlOpzioni()
            xmlOpzioni.LoadXmlFile(datiUtentiPath & "Opzioni.xml")
        End If

        'Carica l'xml con le categorie di materiali
        xmlCatMateriali.LoadXmlFile(tablesPath & "Categorie.xml")

        'Carica l'xml con i materiali
        xmlMateriali.LoadXmlFile(tablesPath & "Materiali.xml")
        If xmlMateriali.Cdata = True Then xmlMateriali.UnzipTree()

        'Carica l'xml con i materiali dell'utente
        If System.IO.File.Exists(datiUtentiPath & "MaterialiUtenteNet.xml") = True Then
            ' The user materials tree is loaded only when its file exists; otherwise it keeps
            ' whatever it held before this call.
            xmlMaterialiUtente.Tag = "Materiali_Utente"
            xmlMaterialiUtente.LoadXmlFile(datiUtentiPath & "MaterialiUtenteNet.xml")
            If xmlMaterialiUtente.Cdata = True Then xmlMaterialiUtente.UnzipTree()
        End If

        'Carica l'xml abaco 11552
        xmlAbaco11552.LoadXmlFile(tablesPath & "Abaco11552.xml")

        'Carica l'xml abaco 11300
        xmlAbacoPT.LoadXmlFile(tablesPath & "AbacoPontitermici.xml")

        'Carica le tabelleper raffrescamento vecchio metodo
        xmlCarrier.LoadXmlFile(tablesPath & "Tabelle_estivo.xml")

        ' These three tables are expanded without the Cdata test used for the other archives,
        ' unlike xmlTABE, which is handled the same way at the top.
        xmlAbacoPT.UnzipTree()
        xmlAbaco11552.UnzipTree()
        xmlCarrier.UnzipTree()

        'carica l'xml con le strutture utente
        xmlStrutture.Tag = "Strutture"
        xmlStrutture.LoadXmlFile(datiUtentiPath & "StruttureUtenteNet.xml")

        'carica l'xml con i dati climatici
        xmlDatiClimatici.Tag = "DatiClimatici"
        xmlDatiClimatici.LoadXmlFile(datiUtentiPath & "Daticlimatici.xml")

        'Carica l'xml con i professionisti
        xmlProfessionisti.Tag = "DatiProfessionisti"
        xmlProfessionisti.LoadXmlFile(datiUtentiPath & "DatiProfessionisti.xml")

        'Carica l'xml dei generatori
        xmlGeneratori.LoadXmlFile(tablesPath & "Generatori.xml")
        If xmlGeneratori.Cdata = True Then xmlGeneratori.UnzipTree()

    End Sub

    ''' <summary>
    ''' Fills the Object-array picklists with literal labels and records the current culture's
    ''' decimal and group separators. Some lists keep numbers as text with a comma as the decimal
    ''' mark, such as the lower heating values, thicknesses and transmissions. Those texts are fixed
    ''' and are not built from separatoreDecimale.
    ''' </summary>
    Public Sub initGlobalStrings()
        ' The separators of the culture MainWindow has just set, for LoadNum and ReplaceComma.
        separatoreDecimale = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
        separatoreMigliaia = Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator

        gArrayZonaGeografica = {"Italia settentrionale transpadana", "Italia settentrionale cispadana", "Italia centrale e meridionale", "Sicilia", "Sardegna"}
        Dim i As Integer

        ' Choose is 1-based, hence i + 1: i = 0 gives "gen" and i = 11 gives "dic".
        For i = 0 To 11
            gMonthDesc(i) = Choose(i + 1, "gen", "feb", "mar", "apr", "mag", "giu", "lug", "ago", "set", "ott", "nov", "dic")
        Next
        gTipoVerifica = {"Edifici residenziali", "Edifici non residenziali"}

        ' The number before "|" is a code kept inside the text, not the array position: position 7
        ' holds code 10, because codes 8 and 9 are absent.
        gAmbitoIntervento = {"1|Edificio di nuova costruzione",
                             "2|Ristrutturazione integrale degli elementi edilizi di edifici esistenti (sup. utile > 1000 m²)",
                             "3|Demolizione e ricostruzione di edifici esistenti (sup. utile > 1000 m²)",
                             "4|Ampliamento dell'edificio (volume ampliato > 20% dell'esistente)",
                             "5|Ristrutturazione totale o parziale, manutenzione straordinaria (s.u. < 1000 m² e ampliamento vol. < 20%)",
                             "6|Nuova installazione di impianti termici in edifici esistenti o ristrutturatazione degli impianti",
                             "7|Sostituzione di generatore di calore",
                             "10|Attestato di certificazione/prestazione energetica"}
        gMetodoDiCalcolo = {"Metodo di calcolo di progetto", "Metodo di calcolo da rilievo sull’edificio"}
        gScaglioneVerifica = {"dal 1 gennaio 2008", "dal 1 gennaio 2010"}

        gOrigineCalcoloSuperficie = {"Inserimento manuale", "Automatico (somma delle superfici disperdenti)"}
        gOrigineCalcoloSuperficieUtile = {"Inserimento manuale", "Automatico (somma superfici definite in ""Apporti termici interni"")"}

        gArrayOrigineDatiAutomatici = {"Inserimento manuale", "Automatico"}
        gArrayOrigineConduttivitaTermicaTerreno = {"UNI EN ISO 13370:2007 tabella 1", "Inserimento manuale"}
        gArrayCategoriaTerreno = {"Argilla o fango", "Sabbia o ghiaia", "Roccia omogenea"}

        gArrayOrigineVento = {"Inserimento manuale", "UNI 10349"}
        gArrayUtilizzoSolareTermico = {"sola produzione di acqua calda sanitaria", "solo riscaldamento ambienti", "produzione combinata di acqua calda sanitaria e riscaldamento ambienti"}
        gArrayTipoSottosistemaGenerazione = {"1|Solare termico", "2|Solare fotovoltaico", "3|Biomassa", "4|Pompa di calore", "5|Teleriscaldamento", "6|Cogenerazione", "7|Combustibile fossile (gas metano, gasolio, ...)", "8|Generico", "9|Recupero da Pompa di Calore", "10|Scaldacqua autonomo", "11|Caldaia elettrica"}
        gArrayUtilizzoGeneratore = {"Sola produzione di acqua calda sanitaria", "Solo riscaldamento ambienti", "Produzione combinata di acqua calda sanitaria e riscaldamento di ambienti", "Produzione combinata di acqua calda sanitaria e riscaldamento di ambienti (priorità ACS)"}
        gArrayUtilizzoAccumulo = {"Acqua calda sanitaria", "Riscaldamento", "Acqua calda sanitaria / Riscaldamento"}
        gArraySorgenteFredda = {"Aria esterna", "Aria interna (recupero) a temperatura dipendente dalle condizioni climatiche", "Aria interna (recupero), temperatura indipendente dalle condizioni climatiche", "Terreno/roccia climaticamente perturbato",
                                "Terreno/roccia climaticamente non perturbato", "Acqua di mare, di fiume, di lago", "Acqua di risulta e liquami di processi tecnologici", "Liquami urbani"}
        gArrayPozzoCaldo = {"Aria", "Acqua"}
        gArrayTipoPompaCalore = {"Calore prelevato dall'aria esterna, dal terreno o da sorgenti idrotermiche", "Calore prelevato da ambienti interni riscaldati e scarica all'esterno l'aria uscente dall'evaporatore"}
        gArrayModalitaInserimentoRE = {"Modalità rapida discrezionale", "Solo back up"}
        gArrayTipoCircuitoPdC = {"Compressione di vapore ad azionamento elettrico", "Compressione di vapore azionato da motore endotermico", "Assorbimento"}
        gArrayModalitaFunzionamentoPompeCalore = {"Potenza fissa (on/off)", "Potenza variabile (modulante)"}
        gArrayComportamentoBivalentePdC = {"Alternato", "Parallelo"}
        gArrayTipologiaMotorePrimo = {"Motore a combustione interna (ciclo Otto e ciclo Diesel)", "Turbina a gas a compressore centrifugo con recupero di calore sui gas di scarico", "Motore a combustione esterna (ciclo Stirling)"}
        gArrayMetodoCalcoloCogenerazione = {"Contributo frazionale (CG funzionante a carico nominale)", "Profilo di carico mensile (CG funzionante a carico variabile)"}
        gArrayOrigineDatiResaTermica = {"Curva a bassa temperatura", "Coefficienti correttivi"}
        gArrayMacroTipologiaMacchineFrigorifere = {"Aria", "Acqua"}
        gArrayVelocitaVentilatoreUnitaInterna = {"Alta", "Media", "Bassa"}
        gArraySottosistemaGenerazioneEdificioRiferimento = {"Generatore a combustibile liquido", "Generatore a combustibile gassoso", "Generatore a combustibile solido", "Generatore a biomassa solida", "Generatore a biomassa liquida"}
        ' The leading Nothing fills position 0, so the three labels sit at positions 1 to 3.
        gArrayStatoAggregazione = {Nothing, "Solido", "Liquido", "Gassoso"}
        gArrayTipoCircuitoGeneratore = {"Circuito primario", "Circuito del generatore"}

        gArrayTipologiaEdilizia = {"Edificio isolato (monofamiliare)", "Edificio isolato (bifamiliare)", "Edificio isolato (plurifamiliare)", "Edificio in Linea", "Edificio a Schiera",
                                   "Edificio a Corte", "Edificio a Torre", "Edificio a Blocco", "Edificio a Piastra", "Altro"}
        gArrayTipologiaCostruttiva = {"Struttura in muratura portante", "Struttura in c.a. (con chiusure in laterizi)", "Struttura in c.a. (con chiusure continue in vetro)",
                                      "Struttura in c.a. (con chiusure in pannelli prefabbricati)", "Struttura in acciaio (con chiusure in muratura)",
                                      "Struttura in acciaio (con facciate continue in vetro)", "Struttura in acciaio (con chiusure in pannelli prefabbricati)", "Struttura in legno",
                                      "Struttura prefabbricata in c.a.", "Struttura mista (c.a. e laterizi)", "Struttura mista (c.a. e acciaio)", "Struttura mista (acciaio e muratura)",
                                      "Struttura mista (muratura e legno)", "Struttura mista (altro)", "Altro"}
        gSuperficiDiCalcolo = {"Superfici NETTE", "Superfici LORDE"}

        garrayDestUso = {"E.1 (1) - Abitazioni civili e rurali, collegi, conventi, case di pena, caserme", "E.1 (2) - Abitazioni adibite a residenza con occupazione saltuaria",
                         "E.1 (3) - Edifici adibiti ad albergo, pensione ed attività similari", "E.2 - Edifici adibiti a uffici e assimilabili", "E.3 - Edifici adibiti ad ospedali, cliniche, case di cura e assimilabili",
                         "E.4 (1) - Cinema, teatri, sale di riunione per congressi", "E.4 (2) - Mostre, musei, biblioteche, luoghi di culto", "E.4 (3) - Bar, ristoranti, sale da ballo", "E.5 - Edifici adibiti ad attività commerciali e assimilabili",
                         "E.6 (1) - Piscine, saune e assimilabili", "E.6 (2) - Palestre e assimilabili", "E.6 (3) - Servizi di supporto alle attività sportive", "E.7 - Edifici adibiti ad attività scolastiche e assimilabili", "E.8 - Edifici adibiti ad attività industriali ed artigianali e assimilabili"}
        garrayDistribuzioneEdRif = {"Distribuzione idronica", "Distribuzione aeraulica", "Distribuzione mista"}

        garrayEsposizioneElemento = {"Orizzontale (copertura)", "Orizzontale (pavimento)", "Nord", "Nord/Est", "Est", "Sud/Est", "Sud", "Sud/Ovest", "Ovest", "Nord/Ovest"}

        garrayZonaClimatica = {"C o D", "E o F"}

        garrayAnnoCostruzioneSolaio = {"1976-1985", "1986-1991"}

        garrayTipoVetro = {"Vetro singolo", "Doppio vetro normale", "Doppio vetro con rivestimento basso-emissivo", "Triplo vetro normale", "Triplo vetro con doppio rivestimento basso-emissivo", "Doppia finestra"}

        garrayOrigineTrasmittanzaEnSolare = {"UNI/TS 11300-1:2014 prospetto B.5", "Inserimento manuale"}

        garrayOrigineDatiStruttura = {"Struttura da progetto", "Inserimento_Manuale"}

        garrayTipoGeneratorePerFunzionamento = {"Monostadio", "Multistadio o Modulante", "Modulare"}

        garrayTipologiaGeneratore = {"Generatore a parete /alluminio", "Acciaio", "Ghisa"}

        garrayTipoIsolamento = {"Generatore alto rendimento, ben isolato", "Generatore ben isolato e mantenuto", "Generatore vecchio, isolamento medio", "Generatore vecchio, isolamento scadente", "Generatore non isolato"}

        garrayUbicazioneGeneratoreAnalitico = {"Entro lo spazio riscaldato", "Tipo B installato entro lo spazio riscaldato", "In centrale termica", "All'aperto"}

        garrayCircolazioneAcquaInCaldaia = {"Circolazione permanente di acqua in caldaia", "Interruzione della circolazione in caldaia a temperatura ambiente raggiunta"}

        garrayTipoBruciatoreAnalitico = {"Bruciatore ad aria soffiata con chiusura dell'aria comburente all'arresto", "Bruciatore soffiato a premiscelazione totale", "Generatore con scarico a parete", "Bruciatore ad aria soffiata senza chiusura dell'aria comburente all'arresto", "Bruciatore atmosferico a gas"}

        garrayTipoCombustibile = {"Gas naturale", "GPL", "Gasolio", "Olio Combustibile", "Biomasse"}
        garrayTipoCombustibilePompeCalore = {"Gas naturale", "GPL", "Gasolio", "Olio combustibile", "Biomasse", "Energia elettrica"}
        garrayTipoCombustibileCondensazione = {"Gas G20", "Propano", "Butano", "Gasolio"}
        garrayAltezzaCamino = {"Altezza inferiore ai 10 m", "Altezza superiore ai 10 m"}

        garrayTipoApparecchio = {"Generatore con bruciatore atmosferico", "Generatore con bruciatore ad aria soffiata"}
        garrayVentilatore = {"Ventilatore aria comburente ed ausiliari bruciatore (gas)", "Ventilatore aria comburente ed ausiliari bruciatore (gasolio)",
                             "Ventilatore aria comburente ed ausiliari bruciatore (olio combustibile),senza riscaldatore", "Ventilatore aria comburente ed ausiliari bruciatore (olio combustibile),con riscaldatore"}

        ' Kept as fixed text with a comma decimal mark, whatever separatoreDecimale holds for the
        ' current culture.
        garrayPotereCalorificoInferiore = {"9,94", "28,988", "36,779", "11,87"}

        garraySistemaModulare = {"Senza intercettazione idraulica di moduli", "Con intercettazione idraulica dei moduli ed inserimento del minimo numero possibile di moduli", "Con intercettazione idraulica dei moduli ed inserimento del massimo numero possibile di moduli"}

        garrayOrigineDati = {"Dichiarazione del costruttore", "Rilevamento in opera", "Specifica tecnica (UNI/TS 11300-2:2014)"}

        garrayTipoCaldaia = {"Generatore Atmosferico tipo B", "Generatore di tipo C11 (tiraggio forzato)", "Caldaia a gas con bruciatore ad aria soffiata", "Caldaia a gasolio/biodiesel con bruciatore ad aria soffiata"}

        garrayPropettoB19 = {"Con bruciatore di gas", "Con bruciatore  di combustibile liquido"}

        garrayPropettoB20 = {"Generatore atmosferico tipo B", "Generatore di tipo C11 (tiraggio forzato)", "Caldaia a gas con bruciatore ad aria soffiata",
                             "Caldaia a condensazione", "Caldaia a gasolio/biodiesel con bruciatore ad aria soffiata"}
        garrayPropettoB21 = {"Ventilatore aria comburente ed ausiliari bruciatore (gas)", "Ventilatore aria comburente ed ausiliari bruciatore (gasolio)",
                             "Ventilatore aria comburente ed ausiliari bruciatore (olio combustibile), senza riscaldatore", "Ventilatore aria comburente ed ausiliari bruciatore (olio combustibile), con riscaldatore"}
        garrayModulazione = {"Aria e gas", "Solo di gas"}

        garrayTipoGeneratore = {"Standard", "Bassa temperatura", "A condensazione"}

        garrayTipoBruciatoreDirettiva = {"Bruciatore atmosferico", "Bruciatore ad aria soffiata"}

        garrayUbicazioneGeneratoreDirettiva = {"All'aperto", "In centrale termica", "Entro lo spazio riscaldato"}

        garrayOrigineBtrx = {"UNI/TS 11300-1:2014 prospetto 7 ", "Inserimento manuale", "Zona non climatizzata"}

        garrayAmbienteConfinanteBtrx = {"Ambiente - con una parete esterna",
                                        "Ambiente - senza serramenti esterni e con almeno due pareti esterne",
                                        "Ambiente - con serramenti esterni e con almeno due pareti esterne",
                                        "Ambiente - con tre pareti esterne",
                                        "Piano interrato o seminterrato - senza finestre o serramenti esterni",
                                        "Piano interrato o seminterrato - con finestre o serramenti esterni",
                                        "Sottotetto - tasso di ventilazione del sottotetto elevato senza rivestimento con feltro o assito",
                                        "Sottotetto - altro tetto non isolato",
                                        "Sottotetto - tetto isolato",
                                        "Aree interne di circolazione",
                                        "Aree interne di circolazione liberamente ventilate",
                                        "Solette sospese (solette sopra vespaio)",
                                        "Pavimento o parete controterra"}

        garrayCampoApplicazione = {"Valutazione di progetto o standard", "Valutazione adattata all'utenza"}

        garrayCalcoloApporti = {"Apporti globali", "Apporti dagli occupanti", "Apporti dalle apparecchiature"}

        garrayOrigineCapacitaTermica = {"Inserimento manuale", "Da progetto"}

        garrayIntonaci = {"Gesso", "Malta"}

        garrayIsolamento = {"Interno", "Assente/Esterno"}

        garrayParetiEsterneGesso = {"Leggere/Blocchi", "Medie", "Pesanti"}
        garrayParetiEsterneMalta = {"Leggere/Blocchi", "Medie", "Pesanti"}
        garrayPavimenti = {"Tessile", "Legno", "Piastrelle"}
        garrayNumeroPiani = {"1", "2", ">=3"}

        garrayPosizioneStruttura = {"Interno", "Esterno"}

        garrayOrigineTrasmittanza = {"Inserimento manuale", "Da progetto"}

        garrayMaggiorazioniPontiTermici = {"Nessuna maggiorazione",
                                           "Parete con isolamento dall'esterno (a cappotto) senza aggetti/balconi e ponti termici corretti [5%]",
                                           "Parete con isolamento dall'esterno (a cappotto) con aggetti/balconi [15%]",
                                           "Parete omogenea in mattoni pieni o in pietra (senza isolante) [5%]",
                                           "Parete a cassa vuota con mattoni forati (senza isolante) [10%]",
                                           "Parete a cassa vuota con isolamento nell'intercapedine (ponte termico corretto) [10%]",
                                           "Parete a cassa vuota con isolamento nell'intercapedine (ponte termico non corretto) [20%]",
                                           "Pannello prefabbricato in calcestruzzo con pannello isolante all'interno [30%]"}

        garraySelezionaProspetto = {"Prospetto A.4 - Trasmittanza termica delle coperture piane e a falde", "Prospetto A.7 - Trasmittanza termica delle strutture coibentate", "Prospetto A.2 - Trasmittanza termica dei cassonetti"}

        garrayTipoChiusuraVerticale = {"Muratura di pietrame intonacata", "Muratura di mattoni pieni intonacati sulle due facce", "Muratura di mattoni semipieni o tufo", "Pannello prefabbricato in calcestruzzo non isolato", "Parete a cassa vuota con mattoni forati"}

        garraySpessoreChiusuraVerticale = {"0,20", "0,25", "0,30", "0,35"}

        garrayTipoCopertura = {"Soletta piana in laterocemento", "Tetto a falda in laterizio", "Tetto in legno"}

        garrayTipoStrutturaCoibentata = {"Coperture piane", "Coperture a falde", "Basamenti su pilotis"}

        garrayTipologiaCassonetto = {"Cassonetto non isolato", "Cassonetto isolato"}

        garrayOrigineDR = {"UNI/TS 11300-1:2014 prospetto B.4", "Inserimento manuale"}

        garrayOrigineRiduzioneSchermatMob = {"UNI/TS 11300-1:2014 prospetto B.6", "Inserimento manuale"}

        garrayTipoChiusura = {"Chiusure avvolgibili in alluminio", "Chiusure avvolgibili in legno e plastica senza riempimento in schiuma", "Chiusure avvolgibili in plastica con riempimento in schiuma", "Chiusure in legno da 25 mm a 30 mm di spessore"}

        garrayPermeabilitaChiusuraOscurante = {"Alta permeabilità all'aria", "Media permeabilità all'aria", "Bassa permeabilità all'aria"}

        garrayTipoTenda = {"Veneziane bianche", "Tende bianche", "Tessuti colorati", "Tessuti rivestiti di alluminio"}

        garrayTrasmissioneTenda = {"0,05", "0,1", "0,3"}
        garrayPosizioneTenda = {"Tenda interna", "Tenda esterna"}

        garrayTipoVetrata = {"Singola", "Doppia o tripla"}
        garrayUg = {"Singolo", "Doppio", "Doppio LoE", "Triplo"}
        garrayUf = {"Legno", "Metallo", "Metallo + Legno", "PVC", "Alluminio"}

        garrayOrigineTrasmittanzaSerramento = {"UNI EN ISO 10077-1:2007 prospetto appendice C.3", "Inserimento manuale", "Da progetto"}

        garrayProspettiTrasmittanzaSerramento = {"Prospetto F.1 - Finestre con area del telaio pari al 30% dell'area dell'intera finestra", "Prospetto F.2 - Finestre con area del telaio pari al 20% dell'area dell'intera finestra"}

        garrayOrigineTrasmittanzaPavimento = {"Inserimento manuale", "Da progetto"}

        garrayAmbienteConfinante = {"Pavimento controterra", "Parete controterra", "Solette sospese (solette sopra vespaio)", "Nessuna correzione"}

        garrayProspettoA6A7 = {"Prospetto A.6 - Trasmittanza termica dei solai a terra", "Prospetto A.7 - Trasmittanza termica delle strutture coibentate"}

        garraySpessoreSolaio = {"0,20", "0,25", "0,30", "0,35"}

        garrayTipoSolaio = {"Soletta in laterocemento su vespaio o pilotis", "Basamento in calcestruzzo su terreno"}

        garrayAlberghi = {"Ingresso/soggiorni", "Sale conferenze (piccole)", "Auditori (grandi)", "Sale da pranzo", "Camere da letto", "Bagni/Servizi"}
        garrayUffici = {"Uffici singoli", "Uffici open space", "Locali riunione", "Centri elaborazione dati", "Servizi"}
        garrayOspedali = {"Degenze (2-3 letti)", "Corsie", "Camere sterili", "Camere per infettivi", "Sale mediche/soggiorni", "Terapie fisiche", "Sale operatorie/Sale parto", "Servizi"}
        garrayCinema = {"Atri, sale di attesa, bar", "Platee,loggioni,aree per il pubblico,sale cinematografiche,sale teatrali,sale per riunioni senza fumatori", "Palcoscenici,studi TV", "Sale riunioni con fumatori", "Servizi", "Borse titoli", "Sale attesa stazioni e metropolitane, ecc."}
        garrayMostre = {"Sale mostre, pinacoteche, musei", "Sale lettura biblioteche", "Depositi libri", "Luoghi di culto", "Servizi"}
        garrayBar = {"Bar", "Pasticcerie", "Sale pranzo ristoranti e self-service", "Sale da ballo", "Cucine", "Servizi"}
        garrayAttivitaCommerciali = {"Grandi magazzini (piano interrato)", "Grandi magazzini (piani superiori)", "Barbieri, saloni bellezza", "Negozi abbigliamento, calzature, mobili, ottici, fioristi, fotografi", "Alimentari", "Lavasecco, farmacie", "Zone pubblico banche, quartieri fieristici"}
        garrayPiscine = {"Piscine (Sala vasca)", "Piscine (Spogliatoi/servizi)", "Saune"}
        garrayPalestre = {"Palazzetti sportivi", "Bowling", "Palestre - campi gioco", "Palestre - zona spettatori", "Spogliatoi/servizi atleti", "Servizi pubblico"}
        garrayScuole = {"Asili nido e scuole materne", "Aule scuole elementari", "Aule scuole medie inferiori", "Aule scuole medie superiori", "Aule universitarie", "Aule universitarie - Transiti, corridoi", "Aule universitarie - Servizi", "Biblioteche, sale lettura", "Aule musica e lingue", "Laboratori", "Sale insegnanti"}
        garrayAttivitaRicreative = {"E.4 (1) - Cinema, teatri, sale per congressi", "E.4 (2) - Mostre, musei, biblioteche, luoghi di culto", "E.4 (3) - Bar, ristoranti, sale da ballo"}
        garrayResidenze = {"Abitazioni civili: soggiorni, camere  da letto", "Abitazioni civili: cucina, bagni, servizi", "Altro: Sale riunioni", "Altro: Dormitori", "Altro: Camere letto", "Altro: Cucina", "Altro: Bagni/servizi"}



        garrayOrigineDatoQveUniTS = {"UNI/TS 11300-1:2014 12.2", "Inserimento manuale dei ricambi d'aria"}
        garrayOrigineDatoQveProspetti = {"UNI 10339 prospetti III e VIII", "Inserimento manuale dei ricambi d'aria", "Inserimento manuale dei dati di calcolo"}


        'Dati ventilazione
        garrayOrigineDatoK = {"UNI/TS 11300-1:2014 12.2", "Inserimento manuale"}

        garraySistemaVentilazione = {"Sistema a portata fissa", "Sistema a portata variabile"}

    End Sub


    Public Sub initGlobalColors()

    End Sub


    ''' <summary>
    ''' Migrates the user structures archive in xmlStrutture, loaded by initXMLTabelle, to format
    ''' 1.00. A tree without a Versione child gets one inserted and is treated as version 0.00,
    ''' which triggers both upgrade passes; the version is then set to 1.00. garrayGiacitura must
    ''' already be filled, because aggiornaAttributiStru reads it. The changes stay in memory, since
    ''' nothing here saves xmlStrutture.
    ''' </summary>
    Public Sub controlloVersioneArchivioStrutture()
        Dim strVersione As String

        If xmlStrutture.FindChild("Versione") Is Nothing Then
            strVersione = "0.00"
            ' The child is inserted first, already carrying the new version text; the migration
            ' below still runs because strVersione was set to "0.00".
            xmlStrutture.NewChildBefore(0, "Versione", "1.00")
        Else
            strVersione = xmlStrutture.FindChild("Versione").Content
        End If
        ' Under Option Compare Text these are string comparisons, not numeric ones. The second
        ' test alone decides, because any text at or below "0.00" also sorts below "1.00". A
        ' stored "0.50" is below "1.00" but above "0.00", so it is left unchanged.
        If strVersione < "1.00" AndAlso strVersione <= "0.00" Then
            aggiornaAttributiStru(xmlStrutture)
            aggiornaAutocomposizioneStru(xmlStrutture)
            xmlStrutture.UpdateChildContent("Versione", "1.00")
        End If

    End Sub

    ''' <summary>
    ''' For each Struttura with an id whose Tipo_Di_Componente attribute is Trasparente, adds an
    ''' Origine_Dimensioni group (Codice 1, manual entry) as the first child of the window data.
    ''' Window type code 1 gets it in Serramento; codes 2 and 3 get it in both Serramento_Interno
    ''' and Serramento_Esterno. Other codes are left as they are. aggiornaAttributiStru runs first
    ''' because it fills an empty Tipo_Di_Componente attribute that this pass tests.
    ''' </summary>
    Private Sub aggiornaAutocomposizioneStru(ByRef xnS As Chilkat.Xml)
        Dim xn As Chilkat.Xml
        Dim xnC As Chilkat.Xml
        Dim cod As String

        xn = xnS.FindChild("Struttura")
        While (Not xn Is Nothing)

            If xn.GetAttrValue("id") <> "" AndAlso xn.GetAttrValue("Tipo_Di_Componente") = "Trasparente" Then
                ' The window type code, compared as text, decides which frame nodes receive the
                ' new group.
                cod = xn.FindChild("Dati_Componente|Tipo_Serramento|Codice").Content
                If cod = "1" Then ' serramento singolo
                    xnC = XMLPointerToPath(xn, "Dati_Componente|Serramento")
                    If Not xnC Is Nothing Then
                        Dim xo As Chilkat.Xml
                        ' NewChildBefore(0, …) puts the new group first among the frame's
                        ' children.
                        xo = xnC.NewChildBefore(0, "Origine_Dimensioni", "")
                        xo.NewChild("Codice", 1)
                        xo.NewChild("Descrizione", "Inserimento manuale")
                    End If
                ElseIf cod = "2" OrElse cod = "3" Then ' serramento doppio vetro/ serramento vetro camera
                    xnC = XMLPointerToPath(xn, "Dati_Componente|Serramento_Interno")
                    If Not xnC Is Nothing Then
                        Dim xo As Chilkat.Xml
                        xo = xnC.NewChildBefore(0, "Origine_Dimensioni", "")
                        xo.NewChild("Codice", 1)
                        xo.NewChild("Descrizione", "Inserimento manuale")
                        xnC = XMLPointerToPath(xn, "Dati_Componente|Serramento_Esterno")
                        Dim xe As Chilkat.Xml
                        xe = xnC.NewChildBefore(0, "Origine_Dimensioni", "")
                        xe.NewChild("Codice", 1)
                        xe.NewChild("Descrizione", "Inserimento manuale")
                    End If
                End If

            End If
            ' Walks siblings explicitly until NextSibling returns Nothing. Every sibling after the
            ' first Struttura is visited, whatever its tag, and the id test above filters them.
            If xn.NextSibling Is Nothing Then Exit While
            xn = xn.NextSibling
        End While
        xnC = Nothing
    End Sub

    ''' <summary>
    ''' Maps a position description, in its current or legacy wording, to an index into
    ''' garrayGiacitura. Vertical outward and opening closures give 0 (VE), roof gives 1 (SE),
    ''' separation or vertical inward gives 3 (VI), and Solaio gives 4 (SI). Floors and any
    ''' unrecognised text give -1, which aggiornaAttributiStru stores as code 0 with an empty
    ''' description. For example, "Copertura" gives 1 and is stored as Codice 2 with the text
    ''' garrayGiacitura(1). Select Case follows Option Compare Text, so case is ignored.
    ''' </summary>
    Public Function convertiGiacitura(ByVal s As String) As Integer
        Select Case s
            Case "Verticale verso l'esterno o verso locali non riscaldati", "Verticale esterno"
                Return 0
            Case "Separazione tra edifici o unità immobiliari confinanti", "Verticale interno"
                Return 3
            Case "Pavimento verso l'esterno o verso locali non riscaldati", "Pavimento"
                Return -1
            Case "Solaio"
                Return 4
            Case "Copertura"
                Return 1
            Case "Chiusure apribili ed assimilabili"
                Return 0
            Case Else
                Return -1
        End Select

    End Function

    ''' <summary>
    ''' First upgrade pass over every Struttura that has an id. It fills an empty Tipo_Di_Componente
    ''' attribute from its child description, and adds a Tipo_Speciale group when the attribute
    ''' already reads Pavimento. Opaque components get a default Origine_Dei_Dati when it is
    ''' missing. Giacitura is rewritten to the garrayGiacitura coding given by convertiGiacitura,
    ''' and a default one is added where none exists. When a check was recorded, the old-style
    ''' position is kept under Verifiche.
    ''' </summary>
    Private Sub aggiornaAttributiStru(ByRef xn As Chilkat.Xml)
        Dim xnC As Chilkat.Xml
        Dim xnG As Chilkat.Xml
        Dim xnS As Chilkat.Xml
        Dim xml As Chilkat.Xml
        Dim sGiac As String
        Dim i As Integer
        Dim j As Integer

        xnS = xn.FindChild("Struttura")

        While (Not xnS Is Nothing)
            ' Nodes without an id attribute are skipped, whatever their tag.
            If xnS.GetAttrValue("id") <> "" Then
                Dim x As String
                x = xnS.GetAttrValue("Tipo_Di_Componente")
                If x = "" Then
                    ' The attribute is filled from the Tipo_Di_Componente|Descrizione child, so
                    ' that later tests here and in aggiornaAutocomposizioneStru can read it as an
                    ' attribute.
                    x = xnS.FindChild("Tipo_Di_Componente|Descrizione").Content
                    xnS.UpdateAttribute("Tipo_Di_Componente", x)
                ElseIf x = "Pavimento" Then
                    xnG = xnS.NewChildAfter(2, "Tipo_Speciale", "")
                    xnG.NewChild("Codice", 1)
                    xnG.NewChild("Descrizione", "Pavimento")
                End If

                ' Opaque components without Origine_Dei_Dati|Codice get a whole default group,
                ' parsed from a literal XML string and inserted as the first child of
                ' Dati_Componente.
                If LCase(x) = LCase("Opaco") Then
                    xnG = XMLPointerToPath(xnS, "Dati_Componente|Origine_Dei_Dati|Codice")
                    If xnG Is Nothing Then
                        xnC = XMLPointerToPath(xnS, "Dati_Componente")
                        xml = New Chilkat.Xml
                        xml.LoadXml("<Origine_Dei_Dati><Codice>1</Codice><Descrizione>Da stratigrafia</Descrizione></Origine_Dei_Dati>")
                        xnC.InsertChildTreeBefore(0, xml)
                    End If
                End If

                'Gestione Giacitura
                xnG = XMLPointerToPath(xnS, "Dati_Componente|Giacitura")
                If Not xnG Is Nothing Then
                    sGiac = xnG.FindChild("Descrizione").Content
                    i = convertiGiacitura(sGiac)
                    ' j and sGiac keep the old coding for the copy under Verifiche. j is one more
                    ' than the matching index in gArrayLimGiacitura, for example j = 4 for
                    ' "Copertura" at index 3. The short legacy names are expanded to the long
                    ' wording, and "Solaio" is mapped to the separation entry.
                    Select Case sGiac
                        Case "Verticale esterno"
                            j = 1
                            sGiac = "Verticale verso l'esterno o verso locali non riscaldati"
                        Case "Verticale interno"
                            j = 2
                            sGiac = "Separazione tra edifici o unità immobiliari confinanti"
                        Case "Pavimento"
                            j = 3
                            sGiac = "Pavimento verso l'esterno o verso locali non riscaldati"
                        Case "Solaio"
                            j = 2
                            sGiac = "Separazione tra edifici o unità immobiliari confinanti"
                        Case "Copertura"
                            j = 4
                            sGiac = "Copertura"
                        Case "Chiusure apribili ed assimilabili"
                            j = 5
                            sGiac = "Chiusure apribili ed assimilabili"
                    End Select
                    'Spostamento delle giaciture in verifiche se effettuate
                    If i = -1 Then
                        xnG.UpdateChildContent("Codice", 0)
                        xnG.UpdateChildContent("Descrizione", "")
                    Else
                        ' i + 1 turns the 0-based garrayGiacitura index into the stored 1-based
                        ' Codice; the -1 case above instead stores Codice 0 with an empty
                        ' description.
                        xnG.UpdateChildContent("Codice", i + 1)
                        xnG.UpdateChildContent("Descrizione", garrayGiacitura(i))
                    End If
                    ' When either the transmittance check or the phase-shift check was enabled,
                    ' the old-style position is added under Verifiche as a new Giacitura after
                    ' child index 2, so the check keeps the wording it was made with.
                    If xnS.FindChild("Dati_Componente|Verifiche|Trasmittanza_Termica").Content = "True" Or
                            xnS.FindChild("Dati_Componente|Verifiche|Sfasamento").Content = "True" Then
                        xnC = XMLPointerToPath(xnS, "Dati_Componente|Verifiche")
                        xnG = xnC.NewChildAfter(2, "Giacitura", "")
                        xnG.NewChild("Codice", j)
                        xnG.NewChild("Descrizione", sGiac)
                    End If
                Else
                    ' Components with no Giacitura get one after child index 1, with Codice 1 and
                    ' the first garrayGiacitura label.
                    xnC = XMLPointerToPath(xnS, "Dati_Componente")
                    xnG = xnC.NewChildAfter(1, "Giacitura", "")
                    xnG.NewChild("Codice", 1)
                    xnG.NewChild("Descrizione", garrayGiacitura(0))
                End If
            End If
            If xnS.NextSibling Is Nothing Then Exit While
            xnS = xnS.NextSibling
        End While
    End Sub


    ''' <summary>
    ''' Builds the default options tree inside xmlOpzioni and saves it as Opzioni.xml in
    ''' datiUtentiPath. It holds designer data, with a certifier whose category flags are all False
    ''' and a qualified technician, a Calcolo group with alignment on, and an Archivi group. The
    ''' Archivi defaults match those LeggiOpzioniArchivi adds when that group is missing. The method
    ''' appends to xmlOpzioni as it stands, so on a tree that already has these groups a second set
    ''' would be added.
    ''' </summary>
    Public Sub creaXmlOpzioni()
        Dim lPro As Chilkat.Xml
        Dim lEcp As Chilkat.Xml
        Dim lCat As Chilkat.Xml
        Dim lTec As Chilkat.Xml
        Dim x As Chilkat.Xml
        Dim lCmp As Chilkat.Xml

        xmlOpzioni.Tag = "Opzioni"
        lPro = xmlOpzioni.NewChild("Dati_Progettista", "")
        lEcp = lPro.NewChild("Soggetto_Certificatore", "")
        lCat = lEcp.NewChild("Categoria", "")
        lCat.NewChild("Codice", "0")
        lCat.NewChild("Descrizione", "")
        lCat.NewChild("Certificatore_Ente_Pubblico", "False")
        lCat.NewChild("Certificatore_Tecnico_Abilitato", "False")
        lCat.NewChild("Certificatore_Energy_Manager", "False")
        lCat.NewChild("Certificatore_Organismo_Societa", "False")

        lEcp.NewChild("Nome", "")
        lEcp.NewChild("Cognome", "")
        lEcp.NewChild("Denominazione", "")
        lEcp.NewChild("Indirizzo", "")
        lEcp.NewChild("Telefono_Email", "")
        lEcp.NewChild("Email", "")
        lEcp.NewChild("Titolo", "")
        lEcp.NewChild("Ordine_Iscrizione", "")
        x = lEcp.NewChild("Dichiarazione_Indipendenza", Nothing)
        x.NewChild("Codice", "-1")
        x.NewChild("Descrizione", Nothing)
        lEcp.NewChild("Informazioni_Aggiuntive", "")
        lTec = lPro.NewChild("Tecnico_Abilitato", "")
        lTec.NewChild("Nome", "")
        lTec.NewChild("Indirizzo", "")
        lTec.NewChild("Telefono_Email", "")
        lTec.NewChild("Email", "")
        lTec.NewChild("Titolo", "")
        lTec.NewChild("Ordine_Iscrizione", "")
        lTec.NewChild("Ruolo_Rispetto_Edificio", "")
        lCmp = xmlOpzioni.NewChild("Calcolo", "")
        lCmp.NewChild("Esegui_Allineamento", "True")
        lCmp = xmlOpzioni.NewChild("Archivi", "")
        lCmp.NewChild("Auto_Update", "True")
        lCmp.NewChild("Archivi_Materiali", "False")
        lCmp.NewChild("Archivi_Componenti", "False")
        lCmp.NewChild("Archivi_Vettori", "False")
        xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
    End Sub

    ''' <summary>
    ''' Fills the first batch of fixed-size String picklists, covering distribution, domestic hot
    ''' water, thermal bridges, positions and the heat-up tables, and sets the floor-count list
    ''' through CambiaArrayNumPiani(2). garrayGiacitura must be filled before the structure
    ''' migration runs. garrayCategoriaPTimg runs parallel to garrayCategoriaPT, so the same index
    ''' gives a category and its image file.
    ''' </summary>
    Public Sub inizializzaArray()
        gArrayTipoCalcoloWpo(0) = "UNI/TS 11300-2:2014  8.1.4.1 formula 45"
        gArrayTipoCalcoloWpo(1) = "Inserimento manuale"

        gArrayOrigineDatiAccumulo(0) = "UNI/TS 11300-2:2014 7.3.5 formula 35"
        gArrayOrigineDatiAccumulo(1) = "Inserimento manuale"

        gArrayOrigineDatiAccumuloXZona(0) = "Inserimento manuale"

        garrayOrigineDatiDistribuzioneXZona(0) = "UNI/TS 11300-2:2014 Prospetto 30"
        garrayOrigineDatiDistribuzioneXZona(1) = "Inserimento manuale"

        gArrayACSOrigineDatiErogazione(0) = "UNI/TS 11300-2:2014  7.2"
        gArrayACSOrigineDatiErogazione(1) = "Inserimento manuale"

        gArrayACSCalcoloVwPer(0) = "Edifici destinati ad abitazioni"
        gArrayACSCalcoloVwPer(1) = "Edifici a destinazione diversa dalle abitazioni"
        gArrayACSCalcoloVwPer(2) = "Inserimento manuale"

        gArrayACSTipoAttivitaVw(0) = "Dormitori, Residence e B&B"
        gArrayACSTipoAttivitaVw(1) = "Hotel fino a tre stelle"
        gArrayACSTipoAttivitaVw(2) = "Hotel quattro stelle e oltre"
        gArrayACSTipoAttivitaVw(3) = "Attività ospedaliera con pernotto"
        gArrayACSTipoAttivitaVw(4) = "Attività ospedaliera day hospital (senza pernotto)"
        gArrayACSTipoAttivitaVw(5) = "Scuole e istruzione"
        gArrayACSTipoAttivitaVw(6) = "Scuole materne e asili nido"
        gArrayACSTipoAttivitaVw(7) = "Attività sportive/palestre"
        gArrayACSTipoAttivitaVw(8) = "Spogliatoi di stabilimenti"
        gArrayACSTipoAttivitaVw(9) = "Uffici"
        gArrayACSTipoAttivitaVw(10) = "Esercizio Commerciale senza obbligo di servizi igienici per il pubblico"
        gArrayACSTipoAttivitaVw(11) = "Esercizio Commerciale con obbligo di servizi igienici per il pubblico"
        gArrayACSTipoAttivitaVw(12) = "Ristoranti - Caffetterie"
        gArrayACSTipoAttivitaVw(13) = "Catering, self service, Bar"
        gArrayACSTipoAttivitaVw(14) = "Servizio lavanderia"
        gArrayACSTipoAttivitaVw(15) = "Centri benessere"
        gArrayACSTipoAttivitaVw(16) = "Altro"


        gArrayACSMetodoCalcoloDist(0) = "UNI/TS 11300-2:2014 Appendice A"
        gArrayACSMetodoCalcoloDist(1) = "UNI/TS 11300-2:2014 Prospetto 34"
        gArrayACSMetodoCalcoloDist(2) = "UNI/TS 11300-2:2014 Calcolo analitico 7.3.2"
        gArrayACSMetodoCalcoloDist(3) = "Inserimento manuale"

        gArrayACSProspettoTemperatura(0) = "Corrente in ambienti climatizzati"
        gArrayACSProspettoTemperatura(1) = "Incassata in struttura isolata delimitante l'involucro, all'interno dello strato di isolamento principale"
        gArrayACSProspettoTemperatura(2) = "Incassata in struttura isolata delimitante l'involucro, all'esterno dello strato di isolamento principale"
        gArrayACSProspettoTemperatura(3) = "Incassata in struttura non isolata delimitante l'involucro"
        gArrayACSProspettoTemperatura(4) = "Incassata in struttura interna all'involucro"
        gArrayACSProspettoTemperatura(5) = "Corrente all'esterno"
        gArrayACSProspettoTemperatura(6) = "Corrente in ambiente non climatizzato adiacente ad ambienti climatizzati"
        gArrayACSProspettoTemperatura(7) = "Corrente in altri ambienti non climatizzati"
        gArrayACSProspettoTemperatura(8) = "Interrata (a profondità minore di 1m)"
        gArrayACSProspettoTemperatura(9) = "In centrale termica (nel caso in cui non sia adiacente ad ambienti non climatizzati)"

        gArrayACSTipoDistribuzione(0) = "con ricircolo"
        gArrayACSTipoDistribuzione(1) = "senza ricircolo"

        gArrayACSTipologiaSistema(0) = "Prima della legge 373/76"
        gArrayACSTipologiaSistema(1) = "Dopo legge 373/76 con rete di distribuzione corrente solo parzialmente in ambiente climatizzato"
        gArrayACSTipologiaSistema(2) = "Dopo legge 373/76 con rete di distribuzione corrente totalmente in ambiente climatizzato"
        gArrayCPDistanzaSerbatoioGen(0) = "Distanza tra serbatoio e generatore <=5 m e tubazioni di collegamento isolate"
        gArrayCPDistanzaSerbatoioGen(1) = "Distanza tra serbatoio e generatore <=5 m e tubazioni di collegamento non isolate"
        gArrayCPDistanzaSerbatoioGen(2) = "Distanza tra serbatoio e generatore >5 m "

        gArrayOrigineDatiPT(0) = "Da abaco CENED"
        gArrayOrigineDatiPT(1) = "Inserimento manuale"

        garrayCategoriaPT(0) = "Tetti (R)"
        garrayCategoriaPT(1) = "Balconi (B)"
        garrayCategoriaPT(2) = "Angoli (C)"
        garrayCategoriaPT(3) = "Pavimenti intermedi (IF)"
        garrayCategoriaPT(4) = "Pareti interne (IW)"
        garrayCategoriaPT(5) = "Pavimenti con soletta su terreno (GF)"
        garrayCategoriaPT(6) = "Pilastri (P)"
        garrayCategoriaPT(7) = "Aperture con porte e finestre (W)"
        garrayCategoriaPT(8) = "Altro"

        ' Same order as garrayCategoriaPT, so index 8 pairs "Altro" with Altro.gif.
        garrayCategoriaPTimg(0) = "ptR.gif"
        garrayCategoriaPTimg(1) = "ptB.gif"
        garrayCategoriaPTimg(2) = "ptC.gif"
        garrayCategoriaPTimg(3) = "ptF.gif"
        garrayCategoriaPTimg(4) = "ptlW.gif"
        garrayCategoriaPTimg(5) = "ptGF.gif"
        garrayCategoriaPTimg(6) = "ptPm.gif"
        garrayCategoriaPTimg(7) = "ptW.gif"
        garrayCategoriaPTimg(8) = "Altro.gif"


        gArrayFvPompa(0) = "continuo a portata costante"
        gArrayFvPompa(1) = "intermittente a portata costante o continuo a portata variabile"

        gArrayMetodoCalcoloDist(0) = "UNI/TS 11300-2 Valori da prospetto"
        gArrayMetodoCalcoloDist(1) = "UNI/TS 11300-2:2014 Appendice A"
        gArrayMetodoCalcoloDist(2) = "Inserimento manuale"

        ' Starts the floor-count picklist in its five-label form.
        CambiaArrayNumPiani(2)
        gArrayTipoDistribuzione(0) = "Montanti in traccia nei paramenti interni.Isolamento secondo legge 10/91. Periodo di costruzione: dopo il 1993."
        gArrayTipoDistribuzione(1) = "Montanti in traccia nei paramenti interni o nell'intercapedine.Isolamento leggero. Periodo di costruzione: 1993-1977."
        gArrayTipoDistribuzione(2) = "Montanti correnti nell'intercapedine.Senza isolamento.Periodo di costruzione: prima del 1976."

        gArrayTipoImp(0) = "Impianti autonomi"
        gArrayTipoImp(1) = "Impianti centralizzati a distribuzione orizzontale"
        gArrayTipoImp(2) = "Impianti centralizzati con montanti di distribuzione"

        garrayTipoIsolamentoP21(0) = "Legge 10/91. (Periodo di realizzazione dopo il 1993)"
        garrayTipoIsolamentoP21(1) = "Discreto. (Periodo di realizzazione 1993-1977)"
        garrayTipoIsolamentoP21(2) = "Medio. (Periodo di realizzazione 1976-1961)"
        garrayTipoIsolamentoP21(3) = "Insufficiente. (Periodo di realizzazione prima del 1961)"


        gArrayTipologiaImp(0) = "Nessuna correzione"
        gArrayTipologiaImp(1) = "Impianto a radiatori a temperatura variabile"
        gArrayTipologiaImp(2) = "Impianto a ventilconvettori"
        gArrayTipologiaImp(3) = "Impianto a pannelli"

        gArrayFunzionamentoElettroventilatore(0) = "E' previsto l'arresto del ventilatore alla fermata del generatore durante il tempo di attivazione"
        gArrayFunzionamentoElettroventilatore(1) = "Ventilatore sempre in funzione durante il tempo di attivazione del generatore"

        gArrayFvVentilatore(0) = "a velocità costante"
        gArrayFvVentilatore(1) = "a velocità variabile"

        gArrayOrigineDatiWvn(0) = "UNI/TS 11300-2:2014  6.7.3 formula 25/27"
        gArrayOrigineDatiWvn(1) = "Inserimento manuale"

        gArrayTipoCalcoloWvn(0) = "E' disponibile il rendimento dell'elettroventilatore"
        gArrayTipoCalcoloWvn(1) = "Non è disponibile il rendimento dell'elettroventilatore"

        gArrayTipoVentilatore(0) = "monofase"
        gArrayTipoVentilatore(1) = "trifase"

        gArrayTipoDistribuzioneE(0) = "Rendimento di distribuzione di una rete ad anello nel piano terreno e montanti verticali"
        gArrayTipoDistribuzioneE(1) = "Rendimento di distribuzione di una rete distribuzione orizzontale di piano"

        gArrayNumPianiE(0) = "1 piano"
        gArrayNumPianiE(1) = "2 piani"
        gArrayNumPianiE(2) = "3 piani"
        gArrayNumPianiE(3) = "4 piani"
        gArrayNumPianiE(4) = "5 piani"
        gArrayNumPianiE(5) = "più di 5 piani"

        garrayRipartizione(0) = "Potenza impiegata"
        garrayRipartizione(1) = "Tabelle millesimali"

        garrayTipoLavoro(0) = "Progetto energetico"
        garrayTipoLavoro(1) = "Rilievo sull'edificio"

        garraySoggettoCertificatore(0) = "Ente/Organismo pubblico"
        garraySoggettoCertificatore(1) = "Tecnico abilitato"
        garraySoggettoCertificatore(2) = "Organismo/Società"

        ' Eight codes. convertiGiacitura returns only indexes 0, 1, 3 and 4 of this list (VE, SE,
        ' VI, SI), and the stored Codice is the index plus 1.
        garrayGiacitura(0) = "VE=Verticale esterno"
        garrayGiacitura(1) = "SE=Solaio esterno(flusso ascendente)"
        garrayGiacitura(2) = "PE=Pavimento esterno(flusso discendente)"
        garrayGiacitura(3) = "VI=Verticale interno"
        garrayGiacitura(4) = "SI=Solaio interno(flusso ascendente)"
        garrayGiacitura(5) = "PI=Pavimento interno(flusso discendente)"
        garrayGiacitura(6) = "VT=Verticale terreno"
        garrayGiacitura(7) = "PT=Pavimento terreno"

        gArrayAmbienteXTemp12831(0) = "Ufficio singolo"
        gArrayAmbienteXTemp12831(1) = "Ufficio a spazio aperto"
        gArrayAmbienteXTemp12831(2) = "Sala conferenze"
        gArrayAmbienteXTemp12831(3) = "Auditorium"
        gArrayAmbienteXTemp12831(4) = "Bar - Ristorante"
        gArrayAmbienteXTemp12831(5) = "Aule scolastiche"
        gArrayAmbienteXTemp12831(6) = "Scuola materna"
        gArrayAmbienteXTemp12831(7) = "Asilo nido"
        gArrayAmbienteXTemp12831(8) = "Supermercato"
        gArrayAmbienteXTemp12831(9) = "Locali di abitazione"
        gArrayAmbienteXTemp12831(10) = "Bagni"
        gArrayAmbienteXTemp12831(11) = "Chiese"
        gArrayAmbienteXTemp12831(12) = "Musei - Gallerie"

        gArrayFRTempoRipresa12831(0) = "1"
        gArrayFRTempoRipresa12831(1) = "2"
        gArrayFRTempoRipresa12831(2) = "3"
        gArrayFRTempoRipresa12831(3) = "4"

        gArrayFRCadutaTemperatura12831(0) = "1"
        gArrayFRCadutaTemperatura12831(1) = "2"
        gArrayFRCadutaTemperatura12831(2) = "3"

        gArrayFRMassaEdificio12831(0) = "alta"
        gArrayFRMassaEdificio12831(1) = "media "
        gArrayFRMassaEdificio12831(2) = "bassa"

    End Sub

    ''' <summary>
    ''' Second batch of fixed picklists, covering generation, emission, control, piping and
    ''' improvement measures. It also sets the starting state of the three switchable lists:
    ''' generator versions for case 0, terminals for HLoc = 1 (the short list, because 1 ≤ 4), and
    ''' the non-buried pipe types for position 0.
    ''' </summary>
    Public Sub inizializzaArray2()
        gArrayOrigineDatiCaricoTermico(0) = "Calcolo da potenza termica di progetto"
        gArrayOrigineDatiCaricoTermico(1) = "Calcolo automatico secondoUNI/TS 11300-2:2014 , Prospetto 17"

        garrayOrigineDatiGenACS(0) = "UNI/TS 11300-2:2014  6.9.6 - 3 Prospetto 31"
        garrayOrigineDatiGenACS(1) = "Inserimento manuale"

        garrayTipoApparecchioGenACS(0) = "Generatore a gas di tipo istantaneo per sola produzione di acqua calda sanitaria"
        garrayTipoApparecchioGenACS(1) = "Generatore a gas ad accumulo per sola produzione di acqua calda sanitaria"
        garrayTipoApparecchioGenACS(2) = "Bollitore elettrico ad accumulo"
        garrayTipoApparecchioGenACS(3) = "Bollitori ad accumulo a fuoco diretto"

        cambiaArrayVersioneGeneratore(0)

        cambiaArrayTipoTerminali(1)

        gArrayTipoPannelli(0) = "Pannelli integrati nelle strutture e disaccoppiati termicamente"
        gArrayTipoPannelli(1) = "Pannelli annegati nelle strutture e non disaccoppiati termicamente"

        gArrayTipoRegolazione(0) = "Regolazione manuale (termostato di caldaia)"
        gArrayTipoRegolazione(1) = "Solo climatica (compensazione con sonda esterna)"
        gArrayTipoRegolazione(2) = "Solo per singolo ambiente"
        gArrayTipoRegolazione(3) = "Per singolo ambiente + Climatica"
        gArrayTipoRegolazione(4) = "Solo di zona"
        gArrayTipoRegolazione(5) = "Zona + Climatica"

        gArrayCaratteristicheReg(0) = "On off"
        gArrayCaratteristicheReg(1) = "Proporzionale (PI o PID)"
        gArrayCaratteristicheReg(2) = "Proporzionale banda 0,5°C"
        gArrayCaratteristicheReg(3) = "Proporzionale banda  1°C"
        gArrayCaratteristicheReg(4) = "Proporzionale banda  2°C"

        gArrayTipoCalcoloRegolazione(0) = "UNI/TS 11300-2:2014  6.3 Prospetto 20"
        gArrayTipoCalcoloRegolazione(1) = "Inserimento manuale"

        gArrayTipoCalcoloEmissione(0) = "UNI/TS 11300-2:2014  6.2.1 Prospetti 17/18"
        gArrayTipoCalcoloEmissione(1) = "Inserimento manuale"

        gArrayFunzVentilatore(0) = "Unità con il ventilatore sempre in funzione"
        gArrayFunzVentilatore(1) = "Unità con arresto del ventilatore al raggiungimento della temperatura prefissata"

        gArrayTipoCalcoloQauxE(0) = "UNI/TS 11300-2:2014  Prospetto 36"
        gArrayTipoCalcoloQauxE(1) = "Dati forniti dal fabbricante"

        gArrayPosTubazioni(0) = "Corrente in ambienti climatizzati"
        gArrayPosTubazioni(1) = "Incassata in struttura isolata delimitante l'involucro, all'interno dello strato di isolamento principale"
        gArrayPosTubazioni(2) = "Incassata in struttura isolata delimitante l'involucro, all'esterno dello strato di isolamento principale"
        gArrayPosTubazioni(3) = "Incassata in struttura non isolata delimitante l'involucro"
        gArrayPosTubazioni(4) = "Incassata in struttura interna all'involucro"
        gArrayPosTubazioni(5) = "Corrente all'esterno"
        gArrayPosTubazioni(6) = "Corrente in ambiente non climatizzato adiacente ad ambienti climatizzati"
        gArrayPosTubazioni(7) = "Corrente in ambienti non climatizzati"
        gArrayPosTubazioni(8) = "Interrata (a profondità minore di 1 m)"
        gArrayPosTubazioni(9) = "In centrale termica (nel caso in cui non sia adiacente ad ambienti non climatizzati)"

        gArrayTipoCalcoloTmedia(0) = "UNI/TS 11300-2:2014  Appendice A.3"
        gArrayTipoCalcoloTmedia(1) = "Inserimento manuale"

        gArrayTipoCalcoloTmediaCP(0) = "Inserimento manuale"

        gArrayTipoCalcoloTmediaRaffr(0) = "UNI/TS 11300-2:2014  Appendice A.3"
        gArrayTipoCalcoloTmediaRaffr(1) = "Inserimento manuale"

        gArrayTerminali(0) = "Radiatori alta temperatura"
        gArrayTerminali(1) = "Radiatori bassa temperatura"
        gArrayTerminali(2) = "Ventilconvettori"
        gArrayTerminali(3) = "Pannelli radianti annegati"
        gArrayTerminali(4) = "Circuiti primari a temperatura costante"

        gArrayLambdaG(0) = "UNI/TS 11300-2:2014 Appendice A"
        gArrayLambdaG(1) = "Inserimento manuale"

        gArrayZ(0) = "UNI/TS 11300-2:2014 Appendice A"
        gArrayZ(1) = "Inserimento manuale"

        gArrayOrigineDatiTrasmittanza(0) = "UNI/TS 11300-2:2014 Appendice A"
        gArrayOrigineDatiTrasmittanza(1) = "Inserimento manuale"
        CambiaArrayTipoTubazione(0)

        gArrayTipoCalcoloTmediaEst(0) = "Inserimento manuale"

        gArrayDatiDisponibili(0) = "Conduttività"
        gArrayDatiDisponibili(1) = "Conduttanza"

        gArrayDatiDisponibiliMu(0) = "Fattore di resistenza al vapore acqueo"
        gArrayDatiDisponibiliMu(1) = "Permeabilità al vapore"

        gArrayColore(0) = "S=Scuro"
        gArrayColore(1) = "M=Medio"
        gArrayColore(2) = "C=Chiaro"

        gArrayOrigineDatiPonteTermico(0) = "Da progetto"
        gArrayOrigineDatiPonteTermico(1) = "Inserimento manuale"

        gArrayLimGiacitura(0) = "Verticale verso l'esterno o verso locali non riscaldati"
        gArrayLimGiacitura(1) = "Separazione tra edifici o unità immobiliari confinanti"
        gArrayLimGiacitura(2) = "Pavimento verso l'esterno o verso locali non riscaldati"
        gArrayLimGiacitura(3) = "Copertura"
        gArrayLimGiacitura(4) = "Chiusure apribili ed assimilabili"
        gArrayLimGiacitura(5) = "Vetro"

        gArrayInterventiMigliorativiER(0) = "Nessuno"
        gArrayInterventiMigliorativiER(1) = "Coibentazione copertura"
        gArrayInterventiMigliorativiER(2) = "Coibentazione pavimenti-solai"
        gArrayInterventiMigliorativiER(3) = "Sostituzione serramenti"
        gArrayInterventiMigliorativiER(4) = "Sostituzione generatore di calore"
        gArrayInterventiMigliorativiER(5) = "Adeguamento sistema distribuzione"
        gArrayInterventiMigliorativiER(6) = "Adeguamento sistema emissione - terminali"
        gArrayInterventiMigliorativiER(7) = "Adeguamento sistema di regolazione"
        gArrayInterventiMigliorativiER(8) = "Coibentazione strutture Opache verticali"
        gArrayInterventiMigliorativiER(9) = "Altro"

    End Sub

    ''' <summary>
    ''' Rebuilds gArrayVersioneGenACS for the selected appliance: 0 and 1 give three versions, 2
    ''' gives a single "-" entry, and 3 gives two versions. Any other value leaves the previous
    ''' array in place. ReDim allocates a new array, so references to the old one keep the old
    ''' entries.
    ''' </summary>
    Public Sub cambiaArrayVersioneGeneratore(ByVal num As Integer)
        Select Case num
            Case 0, 1
                ReDim gArrayVersioneGenACS(2)
                gArrayVersioneGenACS(0) = "Tipo B con pilota permanente"
                gArrayVersioneGenACS(1) = "Tipo B senza pilota"
                gArrayVersioneGenACS(2) = "Tipo C senza pilota"

            Case 2 ' Scaldacqua autonomo
                ReDim gArrayVersioneGenACS(0)
                gArrayVersioneGenACS(0) = "-"

            Case 3 ' Bollitore
                ReDim gArrayVersioneGenACS(1)
                gArrayVersioneGenACS(0) = "A camera aperta"
                gArrayVersioneGenACS(1) = "A condensazione"

        End Select
    End Sub

    ''' <summary>
    ''' Chooses between two terminal lists by HLoc. A value of 4 or less gives the nine-entry list;
    ''' anything above 4 gives the eleven-entry list, which adds warm-air, fan-heater and
    ''' radiant-strip types. For example, HLoc = 4 keeps the short list and 4.1 switches to the long
    ''' one.
    ''' </summary>
    Public Sub cambiaArrayTipoTerminali(ByVal HLoc As Single)

        If HLoc <= 4 Then

            ReDim gArrayTipoTerminali(8)
            gArrayTipoTerminali(0) = "Radiatori su parete esterna isolata"
            gArrayTipoTerminali(1) = "Radiatori su parete interna"
            gArrayTipoTerminali(2) = "Ventilconvettori, valori riferiti a Tmedia acqua=45°C"
            gArrayTipoTerminali(3) = "Termoconvettori"
            gArrayTipoTerminali(4) = "Bocchette in sistemi ad aria calda"
            gArrayTipoTerminali(5) = "Pannelli annegati a pavimento"
            gArrayTipoTerminali(6) = "Pannelli annegati a soffitto"
            gArrayTipoTerminali(7) = "Pannelli a parete"
            gArrayTipoTerminali(8) = "Riscaldatore ad infrarossi"

        Else
            ReDim gArrayTipoTerminali(10)
            gArrayTipoTerminali(0) = "Radiatori su parete esterna isolata"
            gArrayTipoTerminali(1) = "Radiatori su parete interna"
            gArrayTipoTerminali(2) = "Ventilconvettori, valori riferiti a Tmedia acqua=45°C"
            gArrayTipoTerminali(3) = "Bocchette in sistemi ad aria calda"
            gArrayTipoTerminali(4) = "Generatore d'aria calda singolo a basamento o pensile"
            gArrayTipoTerminali(5) = "Aerotermi ad acqua"
            gArrayTipoTerminali(6) = "Generatore d'aria calda singolo pensile a condensazione"
            gArrayTipoTerminali(7) = "Strisce radianti ad acqua, a vapore, a fuoco diretto"
            gArrayTipoTerminali(8) = "Riscaldatori ad infrarossi"
            gArrayTipoTerminali(9) = "Pannelli a pavimento annegati"
            gArrayTipoTerminali(10) = "Pannelli a pavimento (isolati)"

        End If


    End Sub


    ''' <summary>
    ''' Rebuilds gArrayNumPiani: 1 gives two labels, up to and over three floors, and 2 gives five
    ''' labels. Any other value leaves the array as it was.
    ''' </summary>
    Public Sub CambiaArrayNumPiani(ByVal i As Integer)
        Select Case i
            Case 1
                ReDim gArrayNumPiani(2)
                gArrayNumPiani(0) = "Fino a 3 piani"
                gArrayNumPiani(1) = "Oltre 3 piani"

            Case 2
                ReDim gArrayNumPiani(5)
                gArrayNumPiani(0) = "1 piano"
                gArrayNumPiani(1) = "2 piani"
                gArrayNumPiani(2) = "3 piani"
                gArrayNumPiani(3) = "4 piani"
                gArrayNumPiani(4) = "5 piani e più"
        End Select
    End Sub


    ''' <summary>
    ''' Rebuilds gArrayTipoTubazioni from the pipe position index: 8 gives the two buried-pipe
    ''' types, and any other value gives the four types for pipes in air or in walls. Index 8
    ''' matches the buried entry at gArrayPosTubazioni(8).
    ''' </summary>
    Public Sub CambiaArrayTipoTubazione(ByVal i As Integer)
        Select Case i
            Case 8  'Tubazioni in condotto interrato
                ReDim gArrayTipoTubazioni(1)
                gArrayTipoTubazioni(0) = "Tubazioni singole interrate"
                gArrayTipoTubazioni(1) = "Tubazioni in coppia interrate"

            Case Else
                ReDim gArrayTipoTubazioni(3)
                gArrayTipoTubazioni(0) = "Tubazioni non isolate correnti in aria"
                gArrayTipoTubazioni(1) = "Tubazione isolata corrente in aria"
                gArrayTipoTubazioni(2) = "Tubazione singola incassata nella muratura"
                gArrayTipoTubazioni(3) = "Tubazioni in coppia incassate nella muratura"
        End Select
    End Sub


    ''' <summary>
    ''' Reads the archive options and, when auto update is on, runs each archive refresh with
    ''' argument 1 and then all of them again with 2, each time in the order generators, components,
    ''' materials, energy vectors. A missing Archivi group is first added with the same defaults
    ''' creaXmlOpzioni writes. Opzioni.xml is saved on every call, whether or not anything changed.
    ''' Under Option Compare Text, "true" in any casing turns the update on.
    ''' </summary>
    Public Sub LeggiOpzioniArchivi()
        Dim bAuto As Boolean

        'Imposta le opzioni di default
        If XMLPointerToPath(xmlOpzioni, "Archivi") Is Nothing Then
            Dim xn As Chilkat.Xml
            xn = xmlOpzioni.NewChild("Archivi", "")
            xn.NewChild("Auto_Update", "True")
            xn.NewChild("Archivi_Materiali", "False")
            xn.NewChild("Archivi_Componenti", "False")
            xn.NewChild("Archivi_Vettori", "False")
        End If
        xmlOpzioni.SaveXml(datiUtentiPath & "Opzioni.xml")
        If xmlOpzioni.FindChild("Archivi|Auto_Update").Content = "True" Then bAuto = True Else bAuto = False

        'Controlla se l'archivio è piu aggiornato quello che c'è nell'utente.
        'Nel caso scarica quello nuovo e salva il precedente nella cartella dell'utente
        If bAuto Then
            'scarica il nuovo archvio generatori nella cartella tables
            AggiornaArchivioGeneratori(1)
            AggiornaArchivioComponenti(1)
            AggiornaArchivioMateriali(1)
            AggiornaArchivioVettori(1)
            AggiornaArchivioGeneratori(2)
            AggiornaArchivioComponenti(2)
            AggiornaArchivioMateriali(2)
            AggiornaArchivioVettori(2)

        End If

    End Sub

    ''' <summary>
    ''' Removes leftover temporary folders in dataPath whose names match the temporary-folder
    ''' pattern. Deletion happens only when no process with the print helper's executable name
    ''' appears in the WMI process list. Any exception ends the sweep silently.
    ''' </summary>
    Public Sub CancellaCartelleTemporaneeNonEliminateAutomaticamente()

        Try
            Dim strDir As String
            Dim lst As New List(Of String)
            ' Dir keeps its own listing state: the call with a pattern starts the listing, and
            ' each Dir() without arguments returns the next match until it returns an empty
            ' string.
            strDir = Dir(dataPath & "ixdeza-*.*", vbDirectory)
            While Not String.IsNullOrEmpty(strDir)
                If strDir <> ".." And strDir <> "." Then
                    lst.Add(dataPath & strDir)
                End If
                strDir = Dir()
            End While

            'Cancello le cartelle
            Dim bStampa As Boolean
            If lst.Count > 0 Then
                'verifica che ixdezaprint non sia ancora aperto perche
                'altrimenti non potrebbe cancellare la sua cartella
                Dim objWMIService As Object
                Dim objItems As Object
                Dim objitem As Object
                ' Late-bound WMI query over all running processes. Caption holds the executable
                ' name, which is lowercased before the comparison.
                objWMIService = GetObject("winmgmts:")
                objItems = objWMIService.ExecQuery("Select * from Win32_Process")
                bStampa = False
                For Each objitem In objItems
                    If LCase(objitem.Caption) = "ixdezaprint.exe" Then
                        bStampa = True
                        Exit For
                    End If
                Next
                If bStampa = False Then
                    For i As Integer = 0 To lst.Count - 1
                        ' Deletes each collected folder recursively. The first failure jumps to
                        ' the Catch, so the remaining folders stay for a later call.
                        Directory.Delete(lst.Item(i), True)
                    Next
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Brings the print process to the front, or resets the print state if it has gone. timerStampe
    ''' is started on every call. If no window belongs to the recorded process id, stampeChiuse
    ''' clears the state and stops the timer. The recursive call then restarts the timer and,
    ''' because NProcessoStampe is now 0, returns at once, so the recursion goes only one level
    ''' deep. A window that is found is restored if minimised, otherwise raised to the top.
    ''' </summary>
    Public Sub apriStampe()


        timerStampe.Start()
        If NProcessoStampe > 0 Then
            Dim t As Long
            t = getWinHandle(NProcessoStampe)
            If t = 0 Then ' la procedura non esiste comunque
                stampeChiuse()
                apriStampe()
                Exit Sub
            End If
            If IsIconic(t) Then
                'minmizzato 
                ShowWindow(t, SW_RESTORE)
            Else
                'non minimizzato
                BringWindowToTop(t)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the print session in this order: listener, timer, temporary folder, then the id and the
    ''' flag. Afterwards apriStampe sees no running process.
    ''' </summary>
    Public Sub stampeChiuse()
        cIPC.stopListen()
        timerStampe.Stop()
        cancellaCartellaTMPStampe()
        NProcessoStampe = 0
        stampeOn = False
    End Sub

    ''' <summary>
    ''' GetWindowThreadProcessId returns the thread id, which is ignored; the process id comes back
    ''' through the ByRef argument.
    ''' </summary>
    Public Function procIDFromWnd(ByVal hWnd As IntPtr) As Integer
        Dim pid As Integer
        GetWindowThreadProcessId(hWnd, pid)
        procIDFromWnd = pid
    End Function

    ''' <summary>
    ''' Finds the first top-level window owned by a process; the parameter is compared with the
    ''' process id from procIDFromWnd. FindWindow with neither class nor title returns the first
    ''' top-level window, and GW_HWNDNEXT then steps through the rest in Z order, skipping windows
    ''' that have a parent. Returns IntPtr.Zero when nothing matches, which apriStampe treats as the
    ''' process having ended.
    ''' </summary>
    Public Function getWinHandle(ByVal hInstance As IntPtr) As IntPtr
        Dim AppHwnd As IntPtr
        Dim nextHwnd As IntPtr
        Dim s As String = Nothing

        Dim ss As String = Nothing
        nextHwnd = FindWindow(s, ss)

        While nextHwnd <> 0
            If GetParent(nextHwnd) = 0 Then  ' It doesn't have a parent.
                ' Check if it's the one we want.
                If hInstance = procIDFromWnd(nextHwnd) Then
                    AppHwnd = nextHwnd
                    Exit While
                End If
            End If
            ' GetWindow returns zero after the last window, which ends the loop.
            nextHwnd = GetWindow(nextHwnd, GW_HWNDNEXT)
        End While


        getWinHandle = AppHwnd

    End Function

    ''' <summary>
    ''' Brings the in-memory project into xmlPrj before it is written. Config comes first, then
    ''' xmlProgetto is pointed at the Progetto child, and the Strutture child is rebuilt from four
    ''' groups of xmlStrutturePRJ: opaque, transparent, thermal bridges and floors. Designer data
    ''' are written last, only when professionistaProj is set.
    ''' </summary>
    Public Function generateXML() As Boolean
        Dim xn As Chilkat.Xml
        Dim xnS As Chilkat.Xml

        xml_write_config(xmlPrj)
        xmlProgetto = xmlPrj.FindChild("Progetto")

        '********* Gestione Sturture *********
        'Crea l'archivio delle strutture premendo il tasto salva progetto
        If Not xmlStrutturePRJ Is Nothing Then
            ' A serialised copy of xmlStrutturePRJ is taken before the removal below, because
            ' newDocument makes xmlStrutturePRJ the Strutture node itself; without the copy,
            ' RemoveAllChildren would empty the source before its groups are added back.
            xn = New Chilkat.Xml
            xn.LoadXml(xmlStrutturePRJ.GetXml)
            'genero sull'xml del progetto la sequenza strutture
            xnS = xmlProgetto.FindChild("Strutture")
            If Not xnS Is Nothing Then xnS.RemoveAllChildren()
            xnS.AddChildTree(xn.FindChild("Opachi"))
            xnS.AddChildTree(xn.FindChild("Trasparenti"))
            xnS.AddChildTree(xn.FindChild("Ponti_Termici"))
            xnS.AddChildTree(xn.FindChild("Pavimenti"))
        End If

        If Not professionistaProj Is Nothing Then xml_write_dati_progettista(xmlProgetto, professionistaProj, False)

    End Function

    ''' <summary>
    ''' Asks for a target path, starting in projectsPath with the current document name and the
    ''' .mcfx extension, then builds the XML, writes the file and takes the document name from the
    ''' saved file name without its extension. Cancelling returns False and changes nothing. A
    ''' successful save sets progettoSalvato, so later saveDocument calls write straight to
    ''' projPath.
    ''' </summary>
    Public Function saveDocumentAs() As Boolean

        Dim outFile As New Microsoft.Win32.SaveFileDialog

        outFile.DefaultExt = ".mcfx"
        outFile.FileName = gDocumentName
        outFile.InitialDirectory = projectsPath
        outFile.Filter = "MasterClima File Net (*.mcfx)|*.mcfx"

        If outFile.ShowDialog() = True Then
            gChanged = False

            projPath = outFile.FileName

            generateXML()
            scriviFile(projPath)

            ' Taken from projPath after scriviFile, which updates projPath when an .mcf file is
            ' upgraded to the new format.
            gDocumentName = System.IO.Path.GetFileNameWithoutExtension(New System.IO.FileInfo(projPath).Name)

            gChanged = False
            stampaChanged = False
            progettoSalvato = True
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Saves without a dialog once the project has a path; a project that was never saved goes
    ''' through saveDocumentAs and returns its result. Both routes clear gChanged and stampaChanged
    ''' on success.
    ''' </summary>
    Public Function saveDocument() As Boolean
        Dim r As Boolean = False

        If progettoSalvato = False Then
            If saveDocumentAs() = True Then r = True
        Else
            generateXML()
            scriviFile(projPath)

            gChanged = False
            stampaChanged = False
            r = True
        End If
        Return r
    End Function
    ''' <summary>
    ''' Asks the print process to close by sending it the CLOS command through cIPC. It does not
    ''' wait for the process, and it returns True whether or not a process was running.
    ''' </summary>
    Public Function ChiudiProcessoStampe() As Boolean

        If NProcessoStampe > 0 Then
            cIPC.sendData("CLOS", NProcessoStampe, mailSlotFileNameSendTo())
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resets everything to an empty project. Every project-level tree is replaced by a new Chilkat
    ''' object. Then the skeleton is built: a root holding Config and Progetto, and Progetto holding
    ''' Dati_Generali, the climatic data, Vettori_Energetici, Strutture and Edifici in that order.
    ''' xmlProgetto, xmlVettoriEnergeticiProgetto and xmlStrutturePRJ end up pointing at nodes
    ''' inside xmlPrj, so edits through them change the project tree directly. progettoSalvato is
    ''' cleared last, so the next save asks for a path.
    ''' </summary>
    Public Sub newDocument()

        ' Each tree is set to Nothing and then to a new object, so nothing from the previous
        ' project stays reachable through these globals.
        xmlPrj = Nothing : xmlPrj = New Chilkat.Xml
        xmlProgetto = Nothing : xmlProgetto = New Chilkat.Xml
        xmlParametriClimatici = Nothing
        xmlStampePersonalizzate = Nothing
        xmlStrutturePRJ = Nothing
        xmlAPEStampa = Nothing
        xmlAQEStampa = Nothing
        xmlAPEConvStampa = Nothing
        xmlAPEZona = Nothing
        xmlAQEZona = Nothing
        xmlAPEConv = Nothing
        xmlResP = Nothing
        xmlResPEr = Nothing
        xmlImmagineEdificio = Nothing
        xmlImpianto = Nothing
        xmlImpiantoNC = Nothing
        xmlZoneNC = Nothing
        xmlCanaliVentilazione = Nothing
        xmlZone = Nothing
        xmlzona = Nothing
        xmlAmbiente = Nothing
        xmlElementi = Nothing

        ' Recreated after the Nothing assignments above; xmlParametriClimatici must exist and
        ' carry its root tag before it is inserted into Progetto.
        xmlParametriClimatici = New Chilkat.Xml
        xmlStampePersonalizzate = New Chilkat.Xml
        xmlStrutturePRJ = New Chilkat.Xml

        xmlAPEStampa = New Chilkat.Xml
        xmlAQEStampa = New Chilkat.Xml
        xmlAPEConvStampa = New Chilkat.Xml
        xmlAPEZona = New Chilkat.Xml
        xmlAQEZona = New Chilkat.Xml
        xmlAPEConv = New Chilkat.Xml
        xmlResP = New Chilkat.Xml
        xmlResPEr = New Chilkat.Xml
        xmlImmagineEdificio = New Chilkat.Xml
        xmlImpianto = New Chilkat.Xml
        xmlImpiantoNC = New Chilkat.Xml
        xmlZoneNC = New Chilkat.Xml
        xmlCanaliVentilazione = New Chilkat.Xml
        xmlZone = New Chilkat.Xml
        xmlzona = New Chilkat.Xml
        xmlAmbiente = New Chilkat.Xml
        xmlElementi = New Chilkat.Xml

        clearXML(xmlPrj, "MasterClima")
        xmlPrj.NewChild("Config", Nothing)
        xmlPrj.NewChild("Progetto", Nothing)

        clearXML(xmlParametriClimatici, "Dati_Climatici")
        DClimatici = Nothing
        DClimatici = New cDatiClimatici

        ' xmlProgetto is taken from the new tree, not kept from the New above, so anything written
        ' through it lands inside xmlPrj.
        xmlProgetto = XMLPointerToPath(xmlPrj, "Progetto")

        xmlProgetto.NewChild("Dati_Generali", Nothing)
        ' Inserted after child 0, so the climatic data sit directly after Dati_Generali.
        xmlProgetto.InsertChildTreeAfter(0, xmlParametriClimatici)
        xmlVettoriEnergeticiProgetto = xmlProgetto.NewChild("Vettori_Energetici", "")
        ' From here xmlStrutturePRJ is the Strutture node inside the project itself, which is why
        ' generateXML copies it before clearing that node.
        xmlStrutturePRJ = xmlProgetto.NewChild("Strutture", "")

        clearXML(xmlResP, "Output")
        clearXML(xmlResPEr, "Output")

        ' The six printout and zone output trees use UTF-8, and the three printout trees share the
        ' Elaborati root tag.
        xmlAPEZona.Encoding = "UTF-8"
        xmlAQEZona.Encoding = "UTF-8"
        xmlAPEConv.Encoding = "UTF-8"
        xmlAPEStampa.Encoding = "UTF-8"
        xmlAQEStampa.Encoding = "UTF-8"
        xmlAPEConvStampa.Encoding = "UTF-8"
        clearXML(xmlStampePersonalizzate, "Stampe_Personalizzate")
        xmlAPEStampa.Tag = "Elaborati"
        xmlAQEStampa.Tag = "Elaborati"
        xmlAPEConvStampa.Tag = "Elaborati"
        id_Procedura = 0

        gZonaCorrente = ""

        SalvataggioGiaChiesto = False

        Dim xn As Chilkat.Xml
        ' Edifici is added last and passed to popolaXmlImpianto to fill.
        xn = xmlProgetto.NewChild("Edifici", "")
        popolaXmlImpianto(xn)

        caricaValoriGlobaliPerVerifiche()
        tipoCalcolo = "<i> <e>"

        xmlResP.Clear()
        xmlResPEr.Clear()
        gChanged = False
        stampaChanged = False
        creaVettoriEnergeticiBaseInProgetto()
        ucMsg.CancellaMessaggi()
        progettoSalvato = False
    End Sub

    ''' <summary>
    ''' Writes the project to disk. An .xml target receives only the xmlPrj tree as plain XML. Any
    ''' other target becomes a password-protected zip with eight UTF-8 entries: the project, two
    ''' result trees, two calculation trees and three printout trees. Every one of these trees must
    ''' exist, because GetXml is called on each. For an .mcf target the user is asked whether to
    ''' upgrade: OK appends "x" to the name and to projPath, so "casa.mcf" is saved as "casa.mcfx",
    ''' while Cancel keeps the .mcf name but still writes the zip format.
    ''' </summary>
    Private Sub scriviFile(ByVal fName As String)

        ' The test is on the lowercased last four characters, so "Progetto.XML" also counts as
        ' plain XML.
        If Right(LCase(fName), 4) = ".xml" Then
            xmlPrj.SaveXml(fName)
            Exit Sub
        ElseIf Right(LCase(fName), 4) = ".mcf" Then
            If (MsgBox("Il progetto ha un formato obsoleto. Salvare nel nuovo formato mcfx?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok) Then fName = fName & "x" : projPath = fName
        End If

        ' nuova gestione compression files
        Dim zipFile As New Ionic.Zip.ZipFile
        zipFile.Password = "CHILKAT_KEY_ZIP"

        Using zip As Ionic.Zip.ZipFile = zipFile
            Dim mySecureEncoding As New System.Text.UTF8Encoding
            zip.AddEntry("Masterclima", xmlPrj.GetXml, mySecureEncoding)
            zip.AddEntry("RisultatiP", xmlResP.GetXml, mySecureEncoding)
            zip.AddEntry("RisultatiER", xmlResPEr.GetXml, mySecureEncoding)
            zip.AddEntry("Res12831", xml12831.GetXml, mySecureEncoding)
            zip.AddEntry("ResCarrier", xmlCarrierPrj.GetXml, mySecureEncoding)
            zip.AddEntry("APE_Stampa", xmlAPEStampa.GetXml, mySecureEncoding)
            zip.AddEntry("AQE_Stampa", xmlAQEStampa.GetXml, mySecureEncoding)
            zip.AddEntry("ApeConvenzionale", xmlAPEConvStampa.GetXml, mySecureEncoding)
            ' Saves to fName, which is the upgraded .mcfx name when the user accepted the prompt
            ' above.
            zip.Save(fName)
        End Using
        zipFile.Dispose()
    End Sub

    ''' <summary>
    ''' Shows the open dialog for .mcfx and legacy .mcf files and returns the chosen path, or an
    ''' empty string on cancel. After a choice it records the display name and the full path and
    ''' sets progettoSalvato, so a later saveDocument writes without asking. Loading the file is up
    ''' to the caller.
    ''' </summary>
    Public Function apriDocumento() As String
        Dim inFile As New Microsoft.Win32.OpenFileDialog
        Dim f As String = ""

        inFile.DefaultExt = ".mcfx"
        inFile.Filter = "MasterClima File Net (*.mcfx)|*.mcfx|MasterClima File (*.mcf)|*.mcf"
        inFile.InitialDirectory = projectsPath
        inFile.CheckFileExists = True
        inFile.CheckPathExists = True

        If inFile.ShowDialog() = True Then
            f = inFile.FileName
            ' SafeFileName has no folder part, and the extension is stripped for the display name.
            gDocumentName = System.IO.Path.GetFileNameWithoutExtension(inFile.SafeFileName)
            gDocumentPath = inFile.FileName
            progettoSalvato = True
        End If
        Return f
    End Function

    ''' <summary>
    ''' The lock state is kept only in the icon: setButtonLock shows a closed or an open padlock,
    ''' and getButtonLock reads the state back from the icon kind, so the two must use the same pair
    ''' of kinds.
    ''' </summary>
    Public Sub setButtonLock(ByRef imgLock As PackIcon, ByVal bLock As Boolean)
        If (bLock) Then
            imgLock.Kind = PackIconKind.LockOutline
        Else
            imgLock.Kind = PackIconKind.LockOpenOutline
        End If
    End Sub

    ''' <summary>
    ''' Any kind other than LockOutline, including one set elsewhere, reads as unlocked.
    ''' </summary>
    Public Function getButtonLock(ByVal imgLock As PackIcon) As Boolean
        Dim bLock As Boolean = False
        If (imgLock.Kind = PackIconKind.LockOutline) Then
            bLock = True
        End If
        Return bLock
    End Function

    ''' <summary>
    ''' Reads one registry value as a string, with the key opened read-only. A missing key leaves
    ''' regKey as Nothing, and the resulting exception is caught and gives an empty string. A
    ''' missing value gives the default empty string, and non-string values are converted with
    ''' Convert.ToString. The result is never Nothing.
    ''' </summary>
    Public Function readRegistryValue(ByVal SubKey As String, ByVal Key2Read As String, ByVal whichRegistry As Microsoft.Win32.RegistryKey) As String
        Dim regKey As Microsoft.Win32.RegistryKey = Nothing
        Dim s As String = Nothing
        Try
            ' Compared by reference with the Registry.CurrentUser object, so any other hive object
            ' that is passed, not only LocalMachine, is read from LocalMachine.
            If whichRegistry Is Microsoft.Win32.Registry.CurrentUser Then
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(SubKey)
            Else
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SubKey)
            End If
            s = Convert.ToString(regKey.GetValue(Key2Read, ""))
            regKey.Close()
        Catch ex As Exception
            s = String.Empty
        End Try

        ' Covers a Nothing result, so callers can test against String.Empty without a separate
        ' Nothing check.
        If s Is Nothing Then s = String.Empty

        Return s
    End Function

    ''' <summary>
    ''' Fetches a URL as text within a 5-second limit and returns the literal "error" on timeout.
    ''' The request starts before a blocking 700 ms sleep on the calling thread and then races a
    ''' 5-second delay, so the total wait can reach about 5.7 seconds. A failed request surfaces as
    ''' an exception when Result is read, not as "error".
    ''' </summary>
    Private Async Function GetRequestWithProxy(ByVal url As String) As Task(Of String)
        Dim client As HttpClient = GenerateHttpClientWithProxySettings()
        Dim requestTask As Task(Of String) = client.GetStringAsync(url)
        Dim timeout As Integer = 5000
        ' A blocking sleep, not an asynchronous wait; the calling thread can do nothing else for
        ' this time.
        Thread.Sleep(700)
        Dim completedTask As Task = Await Task.WhenAny(requestTask, Task.Delay(timeout))
        ' WhenAny completes with whichever task finishes first; only when that is the request is a
        ' real answer returned.
        If completedTask Is requestTask Then
            Return requestTask.Result
        End If
        Return "error"
    End Function

End Module
