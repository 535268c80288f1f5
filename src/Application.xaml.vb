Imports System.IO

Class Application

    ''' <summary>The program's assembly information, as My.Application.Info gives it.</summary>
    Friend ReadOnly Property Info As ApplicationServices.AssemblyInfo
        Get
            Return New ApplicationServices.AssemblyInfo(GetType(Application).Assembly)
        End Get
    End Property

    ''' <summary>
    ''' The program's start: paths, settings, tables, the licence text, the licence, the splash
    ''' window, the lists and archive options, then the main window. MainWindow_Closing shuts the
    ''' program down, so the dialogs shown before it don't end it.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        ' The same folders that caricaValoriGlobaliPerVerifiche sets: the licence and the tables
        ' are read from them before any calculation.
        dataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\IXDEZAnet\"
        tablesPath = dataPath & "Tabelle\"
        version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        leggiImpostazioni()
        Directory.CreateDirectory(projectsPath)
        ' On the first start the data shipped beside the program is put where it reads it.
        copiaFileMancanti(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dati"), dataPath)
        copiaFileMancanti(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DatiUtente"), datiUtentiPath)
        initXMLTabelle()

        ' The licence text is accepted once; not accepting it closes the program.
        If Not bLicenzaOk Then
            Dim wLicenza As New licenzaWnd
            wLicenza.bDaProgramma = False
            If wLicenza.ShowDialog() <> True Then
                Shutdown()
                Return
            End If
            bLicenzaOk = True
            salvaImpostazioni()
        End If

        ' No licence file: the registration window writes one. Without a valid licence the
        ' program runs in its CE/PE mode.
        If Not loadLicense() Then
            Dim wRegistrazione As New registrazioneWnd
            If wRegistrazione.ShowDialog() = True Then loadLicense()
        End If
        Select Case getLicenseType()
            Case licenseType.PRO
                regularPROVersion = True
                strLicense = " PRO"
            Case licenseType.CE
                regularPROVersion = False
                strLicense = " CE/PE"
        End Select
        titoloSftw = "IXDEZA ver. " & version & strLicense
        CERTIFICATO_SOFTWARE = CERTIFICATO_CTI_N

        Dim wSplash As New splashScreenWnd
        wSplash.bDaProgramma = False
        If xmlLicense.FindChild("Software") IsNot Nothing Then wSplash.Show()

        inizializzaArray()
        inizializzaArray2()
        LeggiOpzioniArchivi()
        CancellaCartelleTemporaneeNonEliminateAutomaticamente()
        controlloVersioneArchivioStrutture()

        Dim wMain As New MainWindow
        MainWindow = wMain
        wMain.Show()
        wSplash.Close()

    End Sub

    ''' <summary>Copies each file of the folder sorgente that is not yet under destinazione.</summary>
    Private Sub copiaFileMancanti(sorgente As String, destinazione As String)
        Directory.CreateDirectory(destinazione)
        If Not Directory.Exists(sorgente) Then Return
        For Each f As String In Directory.GetFiles(sorgente, "*", SearchOption.AllDirectories)
            Dim nuovo As String = Path.Combine(destinazione, f.Substring(sorgente.Length + 1))
            If Not File.Exists(nuovo) Then
                Directory.CreateDirectory(Path.GetDirectoryName(nuovo))
                File.Copy(f, nuovo)
            End If
        Next
    End Sub

End Class
