' Partial main window of the ribbon application, holding startup, shutdown, the start screen, the
' backstage file commands and the project and building ribbon tabs. Startup runs in two stages:
' Initialized sets the Italian culture, decides whether to show the start screen, builds the data
' folder paths and loads the materials, then ContentRendered creates the XML object, runs
' inizializza and marks loading as finished. Every open path (recent slot, dialog, command line)
' goes through checkSave and then apriProgetto, which loads the document and resets the page shown
' in gridProgetto. Ribbon buttons swap the single child of gridProgetto and keep the shared field
' uc pointing at it, and the save, apply and reset buttons act through uc.
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Stays False until MainWindow_ContentRendered has finished inizializza, iniziaGrdMat and the
    ''' recent file list, so other code can tell whether startup has completed.
    ''' </summary>
    Dim bCaricatoTutto As Boolean = False
    ''' <summary>
    ''' Set to 4 by the Vettori button as well, so the range in use is 1 to 4.
    ''' </summary>
    Dim tipoFiglioPagIniziale As Integer = 1    '1 = generale , 2 = dati climatici, 3 = componenti
    ''' <summary>
    ''' Starts at 0 and is set to 4 during MainWindow_Initialized.
    ''' </summary>
    Dim tipoFiglioRisultati As Integer = 0
    Dim tipoFiglioElaborati As Integer = 1

    ''' <summary>
    ''' Replaced in MainWindow_Initialized by a collection built from mat2, so this initial empty
    ''' instance is never filled.
    ''' </summary>
    Private lstMatBase As New ObservableCollection(Of CMat)
    Private lstMatUtente As New ObservableCollection(Of CMat)

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Form generale"
    ''' <summary>
    ''' Runs before the window is shown: it fixes the culture, chooses between the start screen and
    ''' a file given on the command line, builds the data paths, loads the material tables and
    ''' connects the message panel to the calculation engine.
    ''' </summary>
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        ' Both thread cultures are set to it-IT, so number and date formatting and parsing use
        ' Italian rules, for example 3,5 rather than 3.5.
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("it-IT")
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        ' WPF bindings ignore the thread culture and read the element Language, so this line makes
        ' converters in the window format with it-IT as well.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' The wait cursor stays on until MainWindow_ContentRendered sets OverrideCursor back to
        ' Nothing at the end of startup.
        Mouse.OverrideCursor = Cursors.Wait

        'carica file di progetto se è stato passato come parametro all'applicazione
        Dim parameters() As String
        Dim documento As String

        ' Element 0 of GetCommandLineArgs is the program itself, so a Length greater than 1 means
        ' a document path was passed, and only parameters(1) is used.
        parameters = System.Environment.GetCommandLineArgs()

        ' fileDaAprire is cleared first, so an empty value means no command-line document.
        fileDaAprire = ""

        If parameters.Length > 1 Then
            mainStartScreen.IsOpen = False
            documento = parameters(1)
            fileDaAprire = documento

        Else
            ' With no document the tabs and the project grid are disabled, and
            ' mainStartScreen_IsOpenChanged enables them again once the start screen closes.
            mainStartScreen.IsOpen = True
            mainTabs.IsEnabled = False
            gridProgetto.IsEnabled = False

        End If


        bCaricatoTutto = False

        ' Every data folder is derived from the machine-wide CommonApplicationData folder, so all
        ' users share the tables, images, climatic data and report templates.
        mVariabili.PercorsoDatiProgramma = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Aldenex\IXDEZAnet"
        mVariabili.PercorsoTabelle = mVariabili.PercorsoDatiProgramma & "\Tabelle"
        mVariabili.PercorsoImmagini = mVariabili.PercorsoDatiProgramma & "\Immagini"
        mVariabili.PercorsoDatiClimatici = mVariabili.PercorsoDatiProgramma & "\DClimatici"
        mVariabili.PercorsoProspetti = mVariabili.PercorsoDatiProgramma & "\Prospetti"

        ' The materials must be loaded before the two ObservableCollections below are built,
        ' because those copy mat2 and matUte as they are at that moment.
        initGlobalStrings()
        CaricaMaterialiInClasse()
        CaricaMaterialiUtente()

        ddMatBase = New C1.WPF.C1DragDropManager
        ddMatUtente = New C1.WPF.C1DragDropManager

        ' The collections take a snapshot of the items, so later additions to mat2 or matUte do
        ' not show up in them.
        lstMatBase = New ObservableCollection(Of CMat)(mat2)
        lstMatUtente = New ObservableCollection(Of CMat)(matUte)

        tipoFiglioRisultati = 4

        ' The panel is cleared before the shared ucMsg control is added, so it never holds two
        ' copies of it.
        gridMessaggi.Children.Clear()
        gridMessaggi.Children.Add(mVariabili.ucMsg)
        ' The calculation engine reports messages through its ScriviMsg event, which MyScriviMsg
        ' handles from here on.
        AddHandler mVariabili.calc.ScriviMsg, AddressOf MyScriviMsg


    End Sub


    ''' <summary>
    ''' Runs after the first render, so the slower initialisation happens while the window is
    ''' already visible with the wait cursor.
    ''' </summary>
    Private Sub MainWindow_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        ' A fresh XML object is created before inizializza runs.
        xmlPrj = New Chilkat.Xml

        inizializza()
        fileRecenti()

        iniziaGrdMat()

        ' Set only after all startup steps have returned, just before the normal cursor comes
        ' back.
        bCaricatoTutto = True
        Mouse.OverrideCursor = Nothing


        ' The archives dialog is modal and the flag is cleared afterwards, so it appears at most
        ' once for each time bShowArchivi is set.
        If bShowArchivi = True Then
            Dim wArchivi As New wndArchivi
            wArchivi.ShowDialog()
            bShowArchivi = False


        End If


    End Sub


    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded


    End Sub

    ''' <summary>
    ''' checkSave decides the outcome: Yes saves first, No closes without saving, and Cancel sets
    ''' e.Cancel so the window stays open.
    ''' </summary>
    Private Sub MainWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Dim msgExit As MessageBoxResult

        msgExit = checkSave()
        If msgExit = MessageBoxResult.Yes Then salvataggioDopoDomanda(msgExit)

        ' Window geometry is stored multiplied by 15, for example a Left of 100 is saved as 1500,
        ' while WindowState is stored as its enum value (Normal 0, Minimized 1, Maximized 2).
        If msgExit <> MessageBoxResult.Cancel Then

            'recupera le dimensioni della finestra
            windLeft = Convert.ToInt32(Me.Left) * 15
            windTop = Convert.ToInt32(Me.Top) * 15
            windHeight = Convert.ToInt32(Me.Height) * 15
            windWidth = Convert.ToInt32(Me.Width) * 15
            windState = Convert.ToInt32(Me.WindowState)

            ' The splitter positions are kept as GridLength values: the width of the third column
            ' of gridMain and the heights of the first rows of the two side grids.
            panMainDx = gridMain.ColumnDefinitions(2).Width
            panSxTop = gridMainSX.RowDefinitions(0).Height
            panDxTop = gridMainDX.RowDefinitions(0).Height

            'Memorizza le impostazioni del programma
            salvaImpostazioni()
            ' salvaImpostazioni must run before Shutdown so the values collected above are written
            ' out.
            Application.Current.Shutdown()

        Else
            e.Cancel = True
        End If

    End Sub
#End Region

#Region "Tab principale - gridProgetto"

    'Quick launch toolbar
    Private Sub btnQuickCalc_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnQuickCalc.Click
        ' The override cursor is cleared afterwards, so the normal pointer returns once the
        ' calculation has finished.
        eseguiCalcolo()
        System.Windows.Input.Mouse.OverrideCursor = Nothing
    End Sub

    'Start Screen
    Private Sub mainStartScreen_IsOpenChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles mainStartScreen.IsOpenChanged

        ' Closing the start screen sets the title from gDocumentName and enables the tabs and the
        ' project grid that MainWindow_Initialized disabled when no file was passed.
        If Me.mainStartScreen.IsOpen = False Then
            Me.Title = gDocumentName & " - " & titoloSftw
            Me.mainTabs.IsEnabled = True
            Me.gridProgetto.IsEnabled = True
        Else
            Me.Title = ""
        End If

    End Sub

    ''' <summary>
    ''' recentFileN passes index N-1 to apriRecenti, and after a successful open the start screen
    ''' and the backstage are closed. Only the left button triggers it.
    ''' </summary>
    Private Sub recentFile1_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile1.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(0) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub


    Private Sub recentFile2_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile2.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(1) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If
    End Sub

    Private Sub recentFile3_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile3.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(2) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub


    Private Sub recentFile4_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile4.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(3) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub


    Private Sub recentFile5_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile5.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(4) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub

    Private Sub recentFile6_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile6.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(5) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub

    Private Sub recentFile7_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile7.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(6) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub


    Private Sub recentFile8_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile8.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(7) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub


    Private Sub recentFile9_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile9.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(8) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub

    Private Sub recentFile10_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles recentFile10.PreviewMouseDown

        If e.ChangedButton = Input.MouseButton.Left Then

            If apriRecenti(9) Then
                If mainStartScreen.IsOpen = True Then Me.mainStartScreen.IsOpen = False
                If mainBackstage.IsOpen = True Then Me.mainBackstage.IsOpen = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' The start screen closes only when ApriFile reports that a file was chosen.
    ''' </summary>
    Private Sub butOpenAltro_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butOpenAltro.Click
        If ApriFile() Then
            Me.mainStartScreen.IsOpen = False
        End If


    End Sub

    ''' <summary>
    ''' The options window is modal and owned by this window, so it stays in front of it and blocks
    ''' it until closed.
    ''' </summary>
    Private Sub butOpenSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butOpenSettings.Click
        Dim winSettings As wndOpzioni
        winSettings = New wndOpzioni
        winSettings.Owner = Me
        winSettings.ShowDialog()
    End Sub

#End Region


#Region "Tab Inizio"

    ''' <summary>
    ''' Asks to save the current work, then puts a fresh ucGenerale in gridProgetto, names the
    ''' document Progetto1 with an empty path and resets the document and the summary panel. A
    ''' Cancel answer leaves everything unchanged.
    ''' </summary>
    Private Sub NuovoProgetto()
        Dim msgReturn As MessageBoxResult

        msgReturn = checkSave()
        If msgReturn = MessageBoxResult.Yes Then salvataggioDopoDomanda(msgReturn)

        If msgReturn <> MessageBoxResult.Cancel Then
            Dim ucGeneraleNew As New ucGenerale

            tipoFiglioPagIniziale = 1
            ' uc is cleared before the grid is emptied and then set to the new control, so it
            ' always follows the child shown in gridProgetto.
            uc = Nothing

            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucGeneraleNew)
            uc = ucGeneraleNew
            'SE NN SI é SALVATI ALMENO UNA VOTA IL PROGETTO , IL DOCUMENTO SI CHIAMERÀ Progetto1
            impostaTitolo("Progetto : Generale")
            ' An empty projPath marks a project that has never been saved to a file.
            gDocumentName = "Progetto1"
            projPath = ""
            newDocument()
            ucRiepil.inizializza()
            Me.mainTabs.SelectedTabIndex = 0
            Me.Title = gDocumentName & " - " & titoloSftw
        End If

    End Sub

    ''' <summary>
    ''' gChanged is set after NuovoProgetto returns, so the new project counts as modified.
    ''' </summary>
    Private Sub butMainNew_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butMainNew.Click
        NuovoProgetto()

        gChanged = True
        Me.mainStartScreen.IsOpen = False
    End Sub

    Private Sub mainBackstage_IsOpenChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles mainBackstage.IsOpenChanged

        If mainBackstage.IsOpen Then

        Else

        End If
    End Sub

    ''' <summary>
    ''' After saving, the title and the recent list are refreshed, because saving can change
    ''' gDocumentName and the file list.
    ''' </summary>
    Private Sub butSave_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butSave.Click
        saveDocument()
        Me.Title = gDocumentName & " - " & titoloSftw
        fileRecenti()
    End Sub

    Private Sub butSaveAsName_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butSaveAsName.Click
        saveDocumentAs()
        Me.Title = gDocumentName & " - " & titoloSftw
        fileRecenti()
    End Sub

    ''' <summary>
    ''' A successful open closes the backstage; otherwise it stays open so the user can try again.
    ''' </summary>
    Private Sub butOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butOpen.Click

        If ApriFile() Then
            Me.mainBackstage.IsOpen = False
        Else
            Me.mainBackstage.IsOpen = True
        End If

    End Sub

    ''' <summary>
    ''' Returns True when the open dialog returned a path, whether or not apriProgetto then loaded
    ''' it; the load result is kept in progettoSalvato. It returns False if the save prompt was
    ''' cancelled or no file was chosen.
    ''' </summary>
    Private Function ApriFile() As Boolean
        Dim apriFlag As Boolean = False
        Dim newfile As String = ""
        Dim msgReturn As MessageBoxResult

        msgReturn = checkSave()
        If msgReturn = MessageBoxResult.Yes Then salvataggioDopoDomanda(msgReturn)

        If msgReturn <> MessageBoxResult.Cancel Then
            newfile = apriDocumento()

            ' An empty result from apriDocumento means the dialog was dismissed, and nothing else
            ' changes.
            If Not String.IsNullOrEmpty(newfile) Then
                projPath = newfile
                gDocumentName = Path.GetFileNameWithoutExtension(projPath)

                ' progettoSalvato records whether the file was loaded.
                If apriProgetto(projPath) Then
                    progettoSalvato = True
                Else
                    progettoSalvato = False
                End If
                apriFlag = True

            End If

        End If
        Return apriFlag
    End Function

    ''' <summary>
    ''' Opens slot idxFile of recentFiles. The result is False when the file no longer exists or
    ''' apriProgetto fails, otherwise it stays True.
    ''' </summary>
    Private Function apriRecenti(ByVal idxFile As Integer) As Boolean
        Dim fi As System.IO.FileInfo
        Dim apriFlag As Boolean = False

        ' FileInfo does not touch the disk when built; Exists is what checks it.
        fi = New System.IO.FileInfo(recentFiles(idxFile))

        ' The existence check runs before checkSave, so a missing file never prompts the user to
        ' save.
        If fi.Exists Then
            apriFlag = True
            Dim msgReturn As MessageBoxResult

            msgReturn = checkSave()
            If msgReturn = MessageBoxResult.Yes Then salvataggioDopoDomanda(msgReturn)

            ' The path and document name are set before apriProgetto, which reads projPath.
            If msgReturn <> MessageBoxResult.Cancel Then

                projPath = recentFiles(idxFile)
                gDocumentName = Path.GetFileNameWithoutExtension(projPath)
                If apriProgetto(projPath) Then
                    If mainBackstage IsNot Nothing Then

                        Me.mainBackstage.IsOpen = False

                    End If
                    progettoSalvato = True
                Else
                    If mainBackstage IsNot Nothing Then

                        Me.mainBackstage.IsOpen = True

                    End If
                    progettoSalvato = False
                    apriFlag = False
                End If


            End If

        Else
            ' A missing file is dropped: its slot in recentFiles is emptied and fileRecenti
            ' redraws the list, so the dead entry disappears. gDocumentName and projPath are
            ' cleared too.
            gDocumentName = ""
            projPath = ""
            recentFiles(idxFile) = ""
            fileRecenti()


        End If

        Return apriFlag

    End Function

    ''' <summary>
    ''' Loads pathDoc into the program and puts the General page back in front, returning whether
    ''' LoadDocument succeeded.
    ''' </summary>
    Private Function apriProgetto(ByVal pathDoc As String) As Boolean
        Dim apriOK As Boolean

        ' Selects the first tab and shows the page buttons before loading.
        projPath = pathDoc

        mainTabs.SelectedTabIndex = 0

        ribTab1GroupButtons.Visibility = Windows.Visibility.Visible
        labGridProgetto.Content = "Progetto : Generale"
        fileRecenti()

        ' On success, an existing ucGenerale reloads its fields from xmlProgetto through uc.leggi;
        ' any other page is replaced with a new ucGenerale.
        If LoadDocument(projPath) Then

            ' Item(0) assumes gridProgetto always holds a child, which the startup XAML and every
            ' page switch in this class keep true.
            If TypeOf (gridProgetto.Children.Item(0)) Is ucGenerale Then
                uc.leggi(xmlProgetto)

            Else
                uc = Nothing
                Dim ucGeneraleNew As New ucGenerale


                gridProgetto.Children.Clear()
                gridProgetto.Children.Add(ucGeneraleNew)

                uc = ucGeneraleNew

            End If

            ucRiepil.inizializza()
            Me.Title = gDocumentName & " - " & titoloSftw
            apriOK = True
        Else
            ' A failed load opens the backstage again so another file can be picked.
            If Me.mainBackstage IsNot Nothing Then
                Me.mainBackstage.IsOpen = True
            End If

            apriOK = False
        End If


        Return apriOK


    End Function


    Private Sub butPrint_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butPrint.Click
        'libro macchine
        cosaStampo = 0
        ' cosaStampo is set to 0 before apriStampe is called.
        apriStampe()

    End Sub


#Region "MenuOpzioniScambio"

    Private Sub butImport_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butImport.Click
        MsgBox("Importa da DesignBuilder!")

    End Sub


    ''' <summary>
    ''' Same modal options window as butOpenSettings_Click, opened from the backstage menu.
    ''' </summary>
    Private Sub butSettings_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butSettings.Click

        Dim winSettings As New wndOpzioni
        winSettings.Owner = Me
        winSettings.ShowDialog()

    End Sub

    ''' <summary>
    ''' Closes the window: MainWindow_Closing asks to save, stores the settings and shuts down.
    ''' </summary>
    Private Sub butExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles butExit.Click
        Me.Close()

    End Sub

#End Region

#End Region

#Region "Tab Progetto"

    ''' <summary>
    ''' Each Project page button follows the same pattern: if the page is already in front nothing
    ''' happens; otherwise uc is dropped, a collection is forced, the new control replaces the grid
    ''' child, tipoFiglioPagIniziale takes the page number and the title is updated.
    ''' </summary>
    Private Sub ribTab1GroupProjButGenerale_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab1GroupProjButGenerale.Click

        If Not TypeOf (gridProgetto.Children.Item(0)) Is ucGenerale Then
            uc = Nothing

            ' Collecting after releasing uc lets the old page and its data be reclaimed before the
            ' new control is built.
            GC.Collect()
            Dim ucNew As New ucGenerale

            tipoFiglioPagIniziale = 1
            impostaTitolo("Progetto : Generale")
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucNew)
            uc = ucNew

            ribTab1GroupButtons.Visibility = Windows.Visibility.Visible
            ' Only the General page reads xmlProgetto here.
            ucNew.Leggi(xmlProgetto)
        End If


    End Sub

    ''' <summary>
    ''' Page 2: climatic data.
    ''' </summary>
    Private Sub ribTab1GroupProjButDatiClima_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab1GroupProjButDatiClima.Click

        If Not TypeOf (gridProgetto.Children.Item(0)) Is ucMainDatiClimatici Then
            uc = Nothing

            GC.Collect()
            Dim ucNew As New ucMainDatiClimatici

            tipoFiglioPagIniziale = 2
            impostaTitolo("Progetto : Dati Climatici")
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucNew)

            ribTab1GroupButtons.Visibility = Windows.Visibility.Visible

            uc = ucNew

        End If
    End Sub

    ''' <summary>
    ''' Page 3: components.
    ''' </summary>
    Private Sub ribTab1GroupProjButComponenti_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab1GroupProjButComponenti.Click

        If Not TypeOf (gridProgetto.Children.Item(0)) Is ucMainComponenti Then
            uc = Nothing

            GC.Collect()
            Dim ucNew As New ucMainComponenti

            tipoFiglioPagIniziale = 3
            impostaTitolo("Progetto : Componenti")
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucNew)

            ribTab1GroupButtons.Visibility = Windows.Visibility.Visible

            uc = ucNew

        End If
    End Sub

    ''' <summary>
    ''' Page 4 is the only one that hides the save, apply and reset group, because those buttons are
    ''' not used for this page.
    ''' </summary>
    Private Sub ribTab1GroupProjButVettori_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab1GroupProjButVettori.Click
        If Not TypeOf (gridProgetto.Children.Item(0)) Is ucVettoriPrj Then


            uc = Nothing

            GC.Collect()
            Dim ucNew As New ucVettoriPrj

            tipoFiglioPagIniziale = 4
            impostaTitolo("Progetto : Vettori Energetici")
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucNew)
            uc = ucNew

            ribTab1GroupButtons.Visibility = Windows.Visibility.Collapsed 'UC che non si usa

        End If
    End Sub


    ''' <summary>
    ''' On the Components page the action goes to the inner page uc.uc1 and is skipped if none is
    ''' loaded; other pages save themselves. Errors are shown in a message box, and gChanged is set
    ''' either way.
    ''' </summary>
    Private Sub btnSalvaPaginaGenerale_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSalvaPaginaGenerale.Click
        If Not uc Is Nothing Then
            Try
                If TypeOf (gridProgetto.Children.Item(0)) Is ucMainComponenti Then
                    If uc.uc1 Is Nothing Then
                        Exit Sub
                    Else
                        uc.uc1.Salva()
                    End If
                Else

                    uc.Salva()
                End If

            Catch ex As Exception
                MsgBox("Errore nel salvataggio della pagina: " & ex.Message & ". Contattare l'assitenza.")
            End Try
            gChanged = True
        End If
    End Sub


    ''' <summary>
    ''' Components and Climatic Data delegate to their inner page uc.uc1 and do nothing if it is
    ''' Nothing; every other page applies through uc.
    ''' </summary>
    Private Sub btnApplicaGenerale_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnApplicaGenerale.Click
        If Not uc Is Nothing Then


            If TypeOf (gridProgetto.Children.Item(0)) Is ucMainComponenti Or TypeOf (gridProgetto.Children.Item(0)) Is ucMainDatiClimatici Then
                If uc.uc1 Is Nothing Then
                    Exit Sub
                Else
                    uc.uc1.Applica()
                End If
            Else
                uc.Applica()
            End If


            gChanged = True
        End If
    End Sub


    ''' <summary>
    ''' Nothing is reset unless the user answers OK to the confirmation; on the Components page the
    ''' inner page uc.uc1 is reset.
    ''' </summary>
    Private Sub btnAzzeraDatiGenerale_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAzzeraDatiGenerale.Click
        If Not uc Is Nothing Then

            If MsgBox("Questa funzione azzera i dati della pagina corrente. Vuoi proseguire?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                If TypeOf (gridProgetto.Children.Item(0)) Is ucMainComponenti Then
                    If uc.uc1 Is Nothing Then
                        Exit Sub
                    Else
                        uc.uc1.Azzera()
                    End If

                Else
                    uc.Azzera()
                End If
                gChanged = True
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Clears earlier messages, runs AllineamentoStrutture and then CalcoloInvolucro without its
    ''' second option. Each step runs only if the one before succeeded, and the success message is
    ''' added only when both did.
    ''' </summary>
    Private Sub ribTab2GroupUtilButAllinea_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupUtilButAllinea.Click
        'cerca altri elementi aventi lo stesso nome degli elementi attuali e corregge i dati inseriti/impostati,
        'allineandoli con quelli degli elementi attuali
        'prima azzera tutto
        Dim continua As Boolean
        continua = True

        itemsMsgCalc.Clear()
        ucMsg.CancellaMessaggi()

        If Not AllineamentoStrutture(xmlProgetto) Then continua = False


        If continua Then
            If Not CalcoloInvolucro(xmlProgetto, False) Then continua = False
        End If


        If continua Then ucMsg.NuovoMessaggio(2, "Allineamento dati eseguito!")

        ' The messages collected in itemsMsgCalc are replayed whether or not the steps succeeded,
        ' so errors from a failed step still reach the panel.
        For i = 0 To itemsMsgCalc.Count - 1

            ucMsg.NuovoMessaggio(itemsMsgCalc(i).tipo, itemsMsgCalc(i).Descrizione)


        Next

    End Sub

    ''' <summary>
    ''' Modal owned dialog; this handler changes no state itself.
    ''' </summary>
    Private Sub ribTab2GroupUtilButSostituzione_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupUtilButSostituzione.Click
        Dim wSostituzione As New frmSostituzioneStruttura
        wSostituzione.Owner = Me
        wSostituzione.ShowDialog()
    End Sub

    ''' <summary>
    ''' If the building control is not in front yet, it is created, its five events are wired to the
    ''' handlers that show and hide the ribbon tabs, and it becomes uc. The EDIGEN child is
    ''' requested only when the control is already shown.
    ''' </summary>
    Private Sub ribTab2GroupEdificioButGenerale_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupEdificioButGenerale.Click

        If Not TypeOf (gridProgetto.Children.Item(0)) Is ucMainFabbricato Then
            Dim uc1 As New ucMainFabbricato
            uc = Nothing
            GC.Collect()

            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(uc1)

            ' The handlers are attached to each new ucMainFabbricato, and the previous instance is
            ' dropped with the grid child.
            AddHandler uc1.nascondiTabs, AddressOf nascondiTabsFabbricato
            AddHandler uc1.nascondiTabsNC, AddressOf nascondiTabsFabbricatoNC
            AddHandler uc1.mostraTabZona, AddressOf mostraTabZonaFabbricato
            AddHandler uc1.mostraTabZonaNC, AddressOf mostraTabZonaNCFabbricato
            AddHandler uc1.mostraTabAmbiente, AddressOf mostraTabAmbienteFabbricato
            uc = uc1

            labGridProgetto.Content = "Edificio : Generale"
        Else
            ' The type test guards the DirectCast, since uc may hold another page type.
            If TypeOf uc Is ucMainFabbricato Then
                DirectCast(uc, ucMainFabbricato).caricaUcFiglio("EDIGEN")
            End If

        End If

    End Sub

    ''' <summary>
    ''' These single-line handlers pass their code to caricaUcFiglio and do nothing unless the
    ''' building control is the current uc.
    ''' </summary>
    Private Sub ribTab2GroupEdificioButACS_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupEdificioButACS.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("EDIFAB")
        End If
    End Sub

    Private Sub ribTab2GroupEdificioButTermInt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupEdificioButTermInt.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("EDIATE")
        End If
    End Sub

    ''' <summary>
    ''' Same creation path as the Building General button, including the title text; the ZONGEN
    ''' child is requested only when the building control is already in front.
    ''' </summary>
    Private Sub ribTab2GroupZonaButGenerale_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupZonaButGenerale.Click
        If Not TypeOf (gridProgetto.Children.Item(0)) Is ucMainFabbricato Then
            Dim uc1 As New ucMainFabbricato
            uc = Nothing
            GC.Collect()

            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(uc1)

            AddHandler uc1.nascondiTabs, AddressOf nascondiTabsFabbricato
            AddHandler uc1.nascondiTabsNC, AddressOf nascondiTabsFabbricatoNC
            AddHandler uc1.mostraTabZona, AddressOf mostraTabZonaFabbricato
            AddHandler uc1.mostraTabZonaNC, AddressOf mostraTabZonaNCFabbricato
            AddHandler uc1.mostraTabAmbiente, AddressOf mostraTabAmbienteFabbricato
            uc = uc1

            labGridProgetto.Content = "Edificio : Generale"

        Else
            If TypeOf uc Is ucMainFabbricato Then
                DirectCast(uc, ucMainFabbricato).caricaUcFiglio("ZONGEN")
            End If
        End If
    End Sub

    Private Sub ribTab2GroupZonaButCapTerm_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupZonaButCapTerm.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("ZONCTE")
        End If
    End Sub

    Private Sub ribTab2GroupZonaButVentil_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupZonaButVentil.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("ZONVEN")
        End If
    End Sub

    Private Sub ribTab2GroupZonaButTermInt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupZonaButTermInt.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("ZONATE")
        End If
    End Sub

    Private Sub ribTab2GroupZonaButACS_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupZonaButACS.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("ZONFAB")
        End If
    End Sub

    ''' <summary>
    ''' Same creation path again, but the title is set through impostaTitolo instead of
    ''' labGridProgetto.
    ''' </summary>
    Private Sub ribTab2GroupAmbienteButGenerale_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupAmbienteButGenerale.Click

        If Not TypeOf (gridProgetto.Children.Item(0)) Is ucMainFabbricato Then
            Dim uc1 As New ucMainFabbricato
            uc = Nothing
            GC.Collect()

            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(uc1)

            AddHandler uc1.nascondiTabs, AddressOf nascondiTabsFabbricato
            AddHandler uc1.nascondiTabsNC, AddressOf nascondiTabsFabbricatoNC
            AddHandler uc1.mostraTabZona, AddressOf mostraTabZonaFabbricato
            AddHandler uc1.mostraTabZonaNC, AddressOf mostraTabZonaNCFabbricato
            AddHandler uc1.mostraTabAmbiente, AddressOf mostraTabAmbienteFabbricato
            uc = uc1

            impostaTitolo("Edificio : Generale")

        Else
            If TypeOf uc Is ucMainFabbricato Then
                DirectCast(uc, ucMainFabbricato).caricaUcFiglio("AMBGEN")
            End If
        End If


    End Sub

    Private Sub ribTab2GroupAmbienteButIllumin_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupAmbienteButIllumin.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("AMBILL")
        End If
    End Sub

    Private Sub ribTab2GroupAmbienteButTermInt_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupAmbienteButTermInt.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("AMBATE")
        End If
    End Sub

    Private Sub ribTab2GroupAmbienteButTrasm_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupAmbienteButTrasm.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("AMBTRS")
        End If
    End Sub

    Private Sub ribTab2GroupAmbienteButVentil_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ribTab2GroupAmbienteButVentil.Click
        If TypeOf uc Is ucMainFabbricato Then
            DirectCast(uc, ucMainFabbricato).caricaUcFiglio("AMBVEN")
        End If
    End Sub

    ''' <summary>
    ''' Saving requires both uc and its inner page uc1, and calls uc.Salva only when the building
    ''' control is the grid child; gChanged is set whenever uc and uc1 exist.
    ''' </summary>
    Private Sub btnSalvaPaginaFabbricato_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSalvaPaginaFabbricato.Click
        If Not uc Is Nothing AndAlso uc.uc1 IsNot Nothing Then
            If TypeOf (gridProgetto.Children.Item(0)) Is ucMainFabbricato Then
                uc.Salva()

            End If

            gChanged = True
        End If
    End Sub


    ''' <summary>
    ''' Applies through uc when the building control is shown, and marks the project as changed
    ''' whenever uc is set.
    ''' </summary>
    Private Sub btnApplicaFabbricato_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnApplicaFabbricato.Click
        If Not uc Is Nothing Then
            If TypeOf (gridProgetto.Children.Item(0)) Is ucMainFabbricato Then
                uc.Applica()
            End If

            gChanged = True
        End If
    End Sub

End Class
