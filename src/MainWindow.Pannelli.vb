' Swaps the single working view hosted in gridProgetto and updates its title in labGridProgetto,
' in response to ribbon, backstage and main-tab selections. It also resizes the side panels and
' relays messages with the separate print process. The field uc always points at the view
' currently hosted, so save and reset calls act on it. Each swap clears uc, forces a collection
' and clears the grid, then creates and configures the new view (archive type, XML source, event
' handlers) before storing it in uc. Tab changes are ignored until bCaricatoTutto is True. With
' Option Compare Text, string tests such as "ready" and "True" here ignore case.
Option Compare Text


Imports Microsoft.Win32

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports Fluent
Imports MahApps.Metro.Controls


Imports C1.WPF.FlexGrid

Imports Chilkat

Partial Public Class MainWindow

    '---------------------------------
    ' EVENTI CLICK NEL RIBBON
    '----------------------------------------------------------------------
    ' RIBBON - TAB 6 - Archivi
    '----------------------------------------------------------------------
#Region "RIBBON"

    ''' <summary>
    ''' Rebuilds the view only when the current one is not a generator archive, or is one with an
    ''' archive type other than 2; clicking again while user generators are shown leaves the view,
    ''' and any edits in it, untouched.
    ''' </summary>
    Private Sub ribTab6GroupUtenteButGeneratori_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupUtenteButGeneratori.Click
        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed
        ' Both branches build the same view; the outer test checks the view's type and the inner
        ' one its archive type, so uc.tipoArchivi is only read once uc is known to be a generator
        ' view.
        If Not TypeOf uc Is ucArchiviGeneratori Then
            ' uc is released and a collection forced before the replacement is built, so the old
            ' view is no longer referenced through uc.
            uc = Nothing
            GC.Collect()
            Dim ucGen As New ucArchiviGeneratori
            ucGen.tipoArchivi = 2        'Archivio Utente
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucGen)
            uc = ucGen
            labGridProgetto.Content = "Archivi Utente : Generatore"
        Else
            ' A generator view may already be showing a different archive type; it is replaced so
            ' that the user archive is shown instead.
            If uc.tipoArchivi <> 2 Then
                uc = Nothing
                GC.Collect()
                Dim ucGen As New ucArchiviGeneratori
                ucGen.tipoArchivi = 2        'Archivio Utente
                gridProgetto.Children.Clear()
                gridProgetto.Children.Add(ucGen)
                uc = ucGen
                labGridProgetto.Content = "Archivi Utente : Generatore"
            End If
        End If

    End Sub
    ''' <summary>
    ''' Same replace-only-when-different rule as the generator button, keyed on the components view
    ''' and archive type 2.
    ''' </summary>
    Private Sub ribTab6GroupUtenteButComponenti_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupUtenteButComponenti.Click
        ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed

        ' Type test first, so tipoArchivi is only read from a components view.
        If Not TypeOf uc Is ucArchiviComponenti Then
            uc = Nothing
            GC.Collect()
            Dim ucComponenti As New ucArchiviComponenti
            ucComponenti.tipoArchivi = 2        'Archivio Utente
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucComponenti)
            uc = ucComponenti
            labGridProgetto.Content = "Archivi Utente : Componenti"
        Else
            If uc.tipoArchivi <> 2 Then
                uc = Nothing
                GC.Collect()
                Dim ucComponenti As New ucArchiviComponenti
                ucComponenti.tipoArchivi = 2        'Archivio Utente
                gridProgetto.Children.Clear()
                gridProgetto.Children.Add(ucComponenti)
                uc = ucComponenti
                labGridProgetto.Content = "Archivi Utente : Componenti"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike the archive buttons, this one sets no archive type and, in the branch where it builds
    ''' the view, makes ribTab6GroupButtons visible; those are the buttons the archive views hide.
    ''' Re-clicking while the professional view is shown does nothing.
    ''' </summary>
    Private Sub ribTab6GroupUtenteButProfession_Click(sender As Object, e As RoutedEventArgs) Handles ribTab6GroupUtenteButProfession.Click
        If Not TypeOf uc Is ucProfessionista Then
            uc = Nothing
            GC.Collect()
            Dim ucModStd As New ucProfessionista
            gridProgetto.Children.Clear()
            gridProgetto.Children.Add(ucModStd)
            uc = ucModStd
            ribTab6GroupButtons.Visibility = Windows.Visibility.Visible
            labGridProgetto.Content = "Progetto : Professionisti"
        End If
    End Sub

    
    '----------------------------------------------------------------------
    ' BACKSTAGE
    '----------------------------------------------------------------------
    '-----------------------------------------------
    ' Tab Nuovo
    '-----------------------------------------------
    Private Sub butMainNewP_Click(sender As Object, e As RoutedEventArgs) Handles butMainNewP.Click
        ' Marks the new project as changed right away, then closes the backstage so the user
        ' returns to the main window.
        NuovoProgetto()
        gChanged = True
        mainBackstage.IsOpen = False
    End Sub

    '-----------------------------------------------
    ' Tab Data bases
    '-----------------------------------------------
    Private Sub btnSalvaArchivi_Click(sender As Object, e As RoutedEventArgs) Handles btnSalvaArchivi.Click
        ' Save runs only when the view in gridProgetto is the professional view; uc is expected to
        ' refer to that same view, since every swap in this file stores the new view in both
        ' places.
        If Not uc Is Nothing AndAlso TypeOf gridProgetto.Children(0) Is ucProfessionista Then
            uc.Salva()
        End If
    End Sub
    Private Sub btnAzzeraArchivi_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzeraArchivi.Click
        ' Same guard as saving: reset is sent only to the professional view, never to an archive
        ' or project view.
        If Not uc Is Nothing AndAlso TypeOf gridProgetto.Children(0) Is ucProfessionista Then
            uc.Azzera()
        End If
    End Sub

    '-----------------------------------------------
    ' Tab Other
    '-----------------------------------------------
    Private Sub butLicenza_Click(sender As Object, e As RoutedEventArgs) Handles butLicenza.Click
        ' Owner ties the dialog to the main window so it stays above it; bDaProgramma is set
        ' before ShowDialog so it is in place while the modal window loads.
        Dim wnd As New licenzaWnd
        wnd.Owner = Me
        wnd.bDaProgramma = True
        wnd.ShowDialog()
    End Sub
    Private Sub butCronologie_Click(sender As Object, e As RoutedEventArgs) Handles butCronologie.Click
        ' Modal history window owned by the main window; nothing is read back after it closes.
        Dim wnd As New cronologiaWnd
        wnd.Owner = Me
        wnd.ShowDialog()
    End Sub
    Private Sub butCertificato_Click(sender As Object, e As RoutedEventArgs) Handles butCertificato.Click
        Dim nomeFileCertificato As String

        ' The PDF lives in the db folder next to the executable; if the file is missing the click
        ' does nothing and shows no message.
        nomeFileCertificato = My.Application.Info.DirectoryPath + "\db\Certificato_75_Aldenex.pdf"
        If IO.File.Exists(nomeFileCertificato) Then
            ' Process.Start with a document path opens it in whatever application the system
            ' associates with PDF files.
            Process.Start(nomeFileCertificato)
        End If
    End Sub
    Private Sub butManuale_Click(sender As Object, e As RoutedEventArgs) Handles butManuale.Click
        Dim nomeFilePDF As String

        ' Same pattern as the certificate: open the bundled PDF only if it exists, silently skip
        ' otherwise.
        nomeFilePDF = My.Application.Info.DirectoryPath + "\db\ixdeza.pdf"
        If IO.File.Exists(nomeFilePDF) Then
            Process.Start(nomeFilePDF)
        End If
    End Sub

    Private Sub butInfo_Click(sender As Object, e As RoutedEventArgs) Handles butInfo.Click
        ' The splash window is reused as an information dialog, with bDaProgramma set before it is
        ' shown modally.
        Dim wnd As New splashScreenWnd
        wnd.Owner = Me
        wnd.bDaProgramma = True
        wnd.ShowDialog()
    End Sub


    '----------------------------------------------------------------------
    ' altri bottoni
    '----------------------------------------------------------------------
    '-----------------------------------------------
    ' Ripristina pannello principale
    '-----------------------------------------------
    Private Sub butResetPan_Click(sender As Object, e As RoutedEventArgs) Handles butResetPan.Click
        ' The default sizes are stored in the shared fields as well as applied. panCompTree and
        ' panTrasmTree are only stored here and are not applied to any grid in this method.
        panMainDx = New GridLength(20, GridUnitType.Star)
        panDxTop = New GridLength(50, GridUnitType.Star)
        panCompTree = New GridLength(370)
        panTrasmTree = New GridLength(395)

        ' GridColum mainDx
        gridMain.ColumnDefinitions(2).Width = panMainDx

        ' GridRow mainSinistra
        gridMainSX.RowDefinitions(0).Height = New GridLength(85, GridUnitType.Star)
        ' Row 0 at 85* and row 2 at 15* split the left column's remaining height 85:15 after the
        ' fixed row 1; for example, with 503 pixels left over, the rows get about 428 and 75.
        gridMainSX.RowDefinitions(2).Height = New GridLength(15, GridUnitType.Star)

        ' GridRow mainDestra
        gridMainDX.RowDefinitions(0).Height = panDxTop
    End Sub
    '-----------------------------------------------
    ' ESPANDI PANNELLO - DESTRA
    '-----------------------------------------------
    Private Sub butCollapseDX_Click(sender As Object, e As RoutedEventArgs) Handles butCollapseDX.Click
        ' Any width above 1 counts as expanded, whatever its unit: the expanded state is 20*,
        ' whose Value is 20, and the collapsed state is 0 pixels.
        If gridMain.ColumnDefinitions(2).Width.Value > 1 Then
            gridMain.ColumnDefinitions(2).Width = New GridLength(0)
            iconBtnCollapseDX.Kind = MaterialDesignThemes.Wpf.PackIconKind.FileExportOutline
        Else
            gridMain.ColumnDefinitions(2).Width = New GridLength(20, GridUnitType.Star)
            gridMain.ColumnDefinitions(1).Width = New GridLength(15)
            gridMain.ColumnDefinitions(0).Width = New GridLength(80, GridUnitType.Star)
            iconBtnCollapseDX.Kind = MaterialDesignThemes.Wpf.PackIconKind.FileImportOutline
        End If
    End Sub
    '-----------------------------------------------
    ' ESPANDI PANNELLO - RISULTATI
    '-----------------------------------------------
    Private Sub butCollapseRisultati_Click(sender As Object, e As RoutedEventArgs) Handles butCollapseRisultati.Click
        Dim heightRow0 As GridLength
        Dim heightRow2 As GridLength
        ' Both rows are read before any change, because the expand branch needs row 2's state as
        ' it was before this click.
        heightRow0 = gridMainDX.RowDefinitions(0).Height
        heightRow2 = gridMainDX.RowDefinitions(2).Height

        ' The unit tells the state: expanded rows are star-sized and collapsed rows are a fixed 25
        ' pixels. This method and the tools button rely on that to tell the two rows' states
        ' apart.
        If heightRow0.IsStar Then
            ' voglio Collapse
            gridMainDX.RowDefinitions(0).Height = New GridLength(25)
            iconBtnCollapseRisultati.Kind = MaterialDesignThemes.Wpf.PackIconKind.ArrowExpandDown
        Else
            ' voglio Expand
            gridMainDX.RowDefinitions(0).Height = New GridLength(50, GridUnitType.Star)
            ' MinHeight 25 keeps the expanded row from being dragged below the height of its
            ' collapsed header.
            gridMainDX.RowDefinitions(0).MinHeight = 25
            gridMainDX.RowDefinitions(1).Height = New GridLength(3)
            ' The other row keeps its own state: if it was collapsed (25 pixels) it stays
            ' collapsed, otherwise both rows get 50* and share the height equally.
            If heightRow2.IsStar Then
                gridMainDX.RowDefinitions(2).Height = New GridLength(50, GridUnitType.Star)
                gridMainDX.RowDefinitions(2).MinHeight = 25
            Else
                gridMainDX.RowDefinitions(2).Height = New GridLength(25)
            End If
            iconBtnCollapseRisultati.Kind = MaterialDesignThemes.Wpf.PackIconKind.ArrowCollapseUp
        End If
    End Sub
    '-----------------------------------------------
    ' ESPANDI PANNELLO - STRUMENTI
    '-----------------------------------------------
    Private Sub butCollapseStrumenti_Click(sender As Object, e As RoutedEventArgs) Handles butCollapseStrumenti.Click
        ' Mirror of the results button with rows 0 and 2 swapped; both rows are read first so row
        ' 0's prior state can be preserved.
        Dim heightRow0 As GridLength
        Dim heightRow2 As GridLength
        heightRow0 = gridMainDX.RowDefinitions(0).Height
        heightRow2 = gridMainDX.RowDefinitions(2).Height
        ' Star sizing again marks the expanded state, as in the results button.
        If heightRow2.IsStar Then
            'voglio collapse
            gridMainDX.RowDefinitions(2).Height = New GridLength(25)
            iconBtnCollapseStrumenti.Kind = MaterialDesignThemes.Wpf.PackIconKind.ArrowExpandDown
        Else
            ' voglio expand
            gridMainDX.RowDefinitions(2).Height = New GridLength(50, GridUnitType.Star)
            gridMainDX.RowDefinitions(2).MinHeight = 25
            gridMainDX.RowDefinitions(1).Height = New GridLength(3)
            ' Row 0 keeps its current state so expanding the tools panel never re-expands a
            ' collapsed results panel.
            If heightRow0.IsStar Then
                gridMainDX.RowDefinitions(0).Height = New GridLength(50, GridUnitType.Star)
                gridMainDX.RowDefinitions(0).MinHeight = 25
            Else
                gridMainDX.RowDefinitions(0).Height = New GridLength(25)
            End If
            iconBtnCollapseStrumenti.Kind = MaterialDesignThemes.Wpf.PackIconKind.ArrowCollapseUp
        End If
    End Sub
    '-----------------------------------------------
    ' ESPANDI PANNELLO - MESSAGGI
    '-----------------------------------------------
    Private Sub butCollapseMessaggi_Click(sender As Object, e As RoutedEventArgs) Handles butCollapseMessaggi.Click
        ' Unlike the right-hand buttons, this tests the rendered ActualHeight: a row at exactly 25
        ' pixels, or one the user dragged down to its 25-pixel minimum, counts as collapsed and is
        ' expanded.
        If gridMainSX.RowDefinitions(2).ActualHeight > 25 Then
            ' voglio COLLAPSE
            gridMainSX.RowDefinitions(2).Height = New GridLength(25)
            iconBtnCollapseMessaggi.Kind = MaterialDesignThemes.Wpf.PackIconKind.ArrowExpandDown
        Else
            ' voglio EXPAND
            gridMainSX.RowDefinitions(2).Height = New GridLength(15, GridUnitType.Star)
            gridMainSX.RowDefinitions(2).MinHeight = 25
            gridMainSX.RowDefinitions(1).Height = New GridLength(3)
            gridMainSX.RowDefinitions(0).Height = New GridLength(85, GridUnitType.Star)
            gridMainSX.RowDefinitions(0).MinHeight = 25
            iconBtnCollapseMessaggi.Kind = MaterialDesignThemes.Wpf.PackIconKind.ArrowCollapseUp
        End If
    End Sub
    '-----------------------------------------------
    ' CANCELLA PANNELLO - MESSAGGI
    '-----------------------------------------------
    Private Sub butCancellaMessaggi_Click(sender As Object, e As RoutedEventArgs) Handles butCancellaMessaggi.Click
        ' Clears the message list inside the messages panel view.
        ucMsg.CancellaMessaggi()
    End Sub

#End Region

    ''' <summary>
    ''' Picks the view for the selected main tab. Tab 0 and the results tab always rebuild; the
    ''' results tab only rebuilds for a known sub-page value. Tabs 1 and 2 and the archives tab
    ''' rebuild only when a different view type is showing. Remembered sub-page values decide which
    ''' view the project, results and outputs tabs open on.
    ''' </summary>
    Private Sub mainTabs_SelectedTabChanged(sender As Object, e As SelectionChangedEventArgs) Handles mainTabs.SelectedTabChanged

        '----------------------------------------------------------------------
        ' CARICAMENTO PROGETTO
        '----------------------------------------------------------------------
        ' non devo entrare per i Tab Main e Risultati fino a che non ho finito di caricare tutto
        If bCaricatoTutto = True Then
            ' Indexes 0 to 5 map to the project, building, plant, results, outputs and archives
            ' tabs. Any other index changes nothing.
            Select Case mainTabs.SelectedTabIndex
                '----------------------------------------------------------------------
                ' TAB 1 - Progetto
                '----------------------------------------------------------------------
                Case 0
                    ' The project tab always rebuilds, even when re-selected, so the sub-page
                    ' chosen in tipoFiglioPagIniziale is honoured every time.
                    uc = Nothing
                    GC.Collect()
                    gridProgetto.Children.Clear()

                    ' Values 2, 3 and 4 pick climate data, components or energy carriers. Any
                    ' other value, including an unset one, falls to the general page.
                    Select Case tipoFiglioPagIniziale
                        '...............................................................
                        ' Tipo 2 = Dati climatici
                        '...............................................................
                        Case 2
                            'Dati Climatici
                            Dim ucClim As New ucMainDatiClimatici
                            gridProgetto.Children.Add(ucClim)
                            uc = ucClim
                            impostaTitolo("Progetto : Dati Climatici")
                        '...............................................................
                        ' Tipo 3 = Componenti
                        '...............................................................
                        Case 3
                            'Componenti
                            Dim ucComp As New ucMainComponenti
                            gridProgetto.Children.Add(ucComp)
                            uc = ucComp
                            impostaTitolo("Progetto : Componenti")
                        '...............................................................
                        ' Tipo 4 = Vettori Energetici
                        '...............................................................
                        Case 4
                            'Vettori Energetici
                            Dim ucVettori As New ucVettoriPrj
                            gridProgetto.Children.Add(ucVettori)
                            uc = ucVettori
                            impostaTitolo("Progetto : Vettori Energetici")

                        '---------------------------------------------------------------
                        ' Tipo NON Settato / 1 = Generali
                        '---------------------------------------------------------------
                        Case Else
                            'Generale
                            Dim ucGen As New ucGenerale
                            gridProgetto.Children.Add(ucGen)
                            uc = ucGen
                            impostaTitolo("Progetto : Generale")

                    End Select
                '----------------------------------------------------------------------
                ' TAB 2 - Fabbricato
                '----------------------------------------------------------------------
                Case 1
                    'Fabbricato - Edificio/Impianto
                    If TypeOf gridProgetto.Children(0) IsNot ucMainFabbricato Then
                        ' The building view is built only when not already shown, so returning to
                        ' the tab keeps its state. Its events drive the building/zone/room ribbon
                        ' groups through the handlers at the end of this class. The label gets
                        ' only a prefix; the view fills the rest through titolizza, which calls
                        ' impostaTitolo.
                        Dim ucFab As New ucMainFabbricato

                        'dispose uc
                        uc = Nothing
                        GC.Collect()

                        gridProgetto.Children.Clear()
                        ' The view is added to the grid before its handlers are attached, but both
                        ' happen in this same call, so no event raised later by the view is
                        ' missed.
                        gridProgetto.Children.Add(ucFab)
                        'gestione eventi
                        AddHandler ucFab.nascondiTabs, AddressOf nascondiTabsFabbricato
                        AddHandler ucFab.nascondiTabsNC, AddressOf nascondiTabsFabbricatoNC
                        AddHandler ucFab.mostraTabZona, AddressOf mostraTabZonaFabbricato
                        AddHandler ucFab.mostraTabZonaNC, AddressOf mostraTabZonaNCFabbricato
                        AddHandler ucFab.mostraTabAmbiente, AddressOf mostraTabAmbienteFabbricato
                        AddHandler ucFab.titolizza, AddressOf impostaTitolo
                        'aggiorno uc   
                        uc = ucFab
                        labGridProgetto.Content = "Fabbricato : "
                    End If
                '----------------------------------------------------------------------
                ' TAB 3 - Impianto
                '----------------------------------------------------------------------
                Case 2
                    'Impianto
                    If TypeOf gridProgetto.Children(0) IsNot ucMainImpianto Then
                        ' The plant view is built only when a different view is showing. Its
                        ' handlers switch building/zone ribbon tabs and turn primary
                        ' heating/cooling circuit and photovoltaic options on or off.
                        Dim ucImp As New ucMainImpianto

                        'dispose uc
                        uc = Nothing
                        GC.Collect()

                        ' The plant XML is assigned before the control is added to the grid, so it
                        ' is already set when the control's Loaded event fires.
                        ucImp.xmlEdifici = mFunctionXml.xmlImpianto
                        gridProgetto.Children.Clear()
                        gridProgetto.Children.Add(ucImp)
                        'gestione eventi
                        AddHandler ucImp.gestTabsEdificio, AddressOf gestioneTabImpiantoEdificio
                        AddHandler ucImp.gestTabsZona, AddressOf gestioneTabImpiantoZona
                        AddHandler ucImp.circPrimarioRiscSi, AddressOf abilitaCircuitoPrimarioRisc
                        AddHandler ucImp.circPrimarioRiscNo, AddressOf disabilitaCircuitoPrimarioRisc
                        AddHandler ucImp.circPrimarioRaffSi, AddressOf abilitaCircuitoPrimarioRaff
                        AddHandler ucImp.circPrimarioRaffNo, AddressOf disabilitaCircuitoPrimarioRaff
                        AddHandler ucImp.fotovoltaicoSi, AddressOf abilitaFotovoltaico
                        AddHandler ucImp.fotovoltaicoNo, AddressOf disabilitaFotovoltaico
                        AddHandler ucImp.titolizza, AddressOf impostaTitolo
                        'aggiorno uc
                        uc = ucImp
                        labGridProgetto.Content = "Impianto : "
                    End If
                '----------------------------------------------------------------------
                ' TAB 4 - Risultati
                '----------------------------------------------------------------------
                Case 3
                    'Risultati
                    'dispose uc
                    uc = Nothing
                    ' Results views are rebuilt on every visit. A value of tipoFiglioRisultati
                    ' outside 1 to 8 leaves the previous view in the grid while uc stays Nothing.
                    GC.Collect()

                    Select Case tipoFiglioRisultati
                        Case 1
                            'risult. ZNC
                            Dim ucRisPrj As New ucRisultZNC
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRisPrj)
                            uc = ucRisPrj
                            labGridProgetto.Content = "Risultati : Zone non climatizzate"
                        Case 2
                            'risult. VMC
                            Dim ucRisVMC As New ucRisultVMC
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRisVMC)
                            uc = ucRisVMC
                            labGridProgetto.Content = "Risultati : Riepilogo VMC"
                        Case 3
                            'risult. millesimi
                            Dim ucRisMill As New ucRisultMillesimi
                            ' Views that read building data get the shared plant XML before they
                            ' are added, as for the plant tab.
                            ucRisMill.xmlEdifici = mFunctionXml.xmlImpianto
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRisMill)
                            uc = ucRisMill
                            labGridProgetto.Content = "Risultati : Quote millesimali"
                        Case 4
                            'risult. edificio/impianto totali
                            Dim ucRisEdificio As New ucMainRisult
                            ucRisEdificio.xmlEdifici = mFunctionXml.xmlImpianto
                            ' The same results view serves cases 4, 5 and 6; tipoRisultati 0, 1 or
                            ' 2 selects the totals, the building energy indicators or the
                            ' minimum-requirement checks.
                            ucRisEdificio.tipoRisultati = 0
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRisEdificio)
                            uc = ucRisEdificio
                            labGridProgetto.Content = "Risultati : Edificio / Impianto"
                        Case 5
                            'Risultati indicatori Energetici Edificio
                            Dim ucRisEdificio As New ucMainRisult
                            ucRisEdificio.xmlEdifici = mFunctionXml.xmlImpianto
                            ucRisEdificio.tipoRisultati = 1
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRisEdificio)
                            uc = ucRisEdificio
                            labGridProgetto.Content = "Risultati : Indicatori energetici edificio"
                        Case 6
                            'Risultati verifica requisiti minimi
                            Dim ucRisVerificaReqMin As New ucMainRisult
                            ucRisVerificaReqMin.xmlEdifici = mFunctionXml.xmlImpianto
                            ucRisVerificaReqMin.tipoRisultati = 2
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRisVerificaReqMin)
                            uc = ucRisVerificaReqMin
                            labGridProgetto.Content = "Risultati : Verifiche requisiti minimi"
                        Case 7
                            'risult. UNI 12831
                            Dim ucRis As New ucRisult12831
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRis)
                            uc = ucRis
                            labGridProgetto.Content = "Risultati : UNI EN 12831"
                        Case 8
                            'Risultati Carrier
                            Dim ucRisCarrier As New ucRisultCarrier
                            ucRisCarrier.xmlEdifici = mFunctionXml.xmlImpianto
                            gridProgetto.Children.Clear()
                            gridProgetto.Children.Add(ucRisCarrier)
                            uc = ucRisCarrier
                            labGridProgetto.Content = "Risultati : Metodo Carrier E20"
                    End Select
                '----------------------------------------------------------------------
                ' TAB 5 - Elaborati
                '----------------------------------------------------------------------
                Case 4
                    'dispose uc
                    uc = Nothing
                    GC.Collect()
                    gridProgetto.Children.Clear()

                    ' The outputs view is always rebuilt. In the full version, extra ribbon
                    ' buttons are shown and the conventional-certificate button follows the
                    ' project data; otherwise those buttons are hidden and the sub-page is forced
                    ' back to 1.
                    Dim ucElab As ucMainElaborati = New IXDEZA.ucMainElaborati
                    If regularPROVersion Then
                        ' 2. segue se Convenzionale o non
                        Dim xmlFound As Chilkat.Xml
                        Dim bInclCONV As Boolean = False
                        ' The flag is read from the Dati_Generali node of the project XML. It is
                        ' either the direct content of ApeConvenzionale or, when that content is
                        ' empty, its Incluso child, read through XMLValueFromPath with a
                        ' '|'-separated path.
                        xmlFound = mFunctionXml.xmlProgetto.FindChild("Dati_Generali")
                        If xmlFound.HasChildWithTag("ApeConvenzionale") Then
                            ' In VB a string compared with Nothing is compared with the empty
                            ' string, so an empty element goes to the Incluso lookup. With Option
                            ' Compare Text, content "true" or "TRUE" also counts as True.
                            If xmlFound.GetChildContent("ApeConvenzionale") <> Nothing Then
                                bInclCONV = IIf(xmlFound.GetChildContent("ApeConvenzionale") = "True", True, False)
                            Else
                                If XMLValueFromPath(xmlFound, "ApeConvenzionale|Incluso") <> Nothing Then
                                    bInclCONV = IIf(XMLValueFromPath(xmlFound, "ApeConvenzionale|Incluso") = "True", True, False)
                                End If
                            End If
                        End If
                        If bInclCONV Then
                            ' mostra
                            ribTab5Group1ButConv.Visibility = Windows.Visibility.Visible                        'APE
                        Else
                            ' nascondi
                            ribTab5Group1ButConv.Visibility = Windows.Visibility.Collapsed                      'APE
                        End If
                        ribTab5Group1ButAQE.Visibility = Windows.Visibility.Visible
                        ribTab5Group2ButCopia.Visibility = Windows.Visibility.Visible
                        xmlFound = Nothing
                    Else
                        ' btns group progetto Elaborati
                        tipoFiglioElaborati = 1         ' se Base torno al primo elaborato
                        ribTab5Group1ButConv.Visibility = Windows.Visibility.Collapsed
                        ribTab5Group1ButAQE.Visibility = Windows.Visibility.Collapsed
                        ribTab5Group2ButCopia.Visibility = Windows.Visibility.Collapsed
                    End If
                    ucElab.tipo = tipoFiglioElaborati
                    gridProgetto.Children.Add(ucElab)
                    uc = ucElab
                    ' 1. titolo
                    Select Case tipoFiglioElaborati
                        Case 1
                            ribTab5GroupAPE.Visibility = Windows.Visibility.Visible
                            ribTab5GroupAPEConv.Visibility = Windows.Visibility.Collapsed
                            ribTab5Group2ButStampaComm.Visibility = Windows.Visibility.Visible
                            impostaTitolo("Elaborati : APE")
                        Case 2
                            ribTab5GroupAPE.Visibility = Windows.Visibility.Collapsed
                            ribTab5GroupAPEConv.Visibility = Windows.Visibility.Collapsed
                            ribTab5Group2ButStampaComm.Visibility = Windows.Visibility.Collapsed
                            impostaTitolo("Elaborati : AQE")
                        Case 3
                            ribTab5GroupAPE.Visibility = Windows.Visibility.Collapsed
                            ribTab5GroupAPEConv.Visibility = Windows.Visibility.Visible
                            ribTab5Group2ButCopia.Visibility = Windows.Visibility.Collapsed
                            ribTab5Group2ButStampaComm.Visibility = Windows.Visibility.Collapsed
                            impostaTitolo("Elaborati : APE Convenzionale")
                    End Select

                '----------------------------------------------------------------------
                ' TAB 6 - Archivi
                '----------------------------------------------------------------------
                Case 5
                    'Archivi Materiali
                    ribTab6GroupButtons.Visibility = Windows.Visibility.Collapsed
                    ' The archives tab always opens on the base materials archive (type 1), but
                    ' rebuilds only if another view is showing; the group shown by the
                    ' professional view is hidden first.
                    If Not TypeOf gridProgetto.Children(0) Is ucArchiviMateriali Then
                        uc = Nothing
                        GC.Collect()
                        Dim ucArc As New ucArchiviMateriali
                        ucArc.tipoArchivi = 1           'Archivio base
                        gridProgetto.Children.Clear()
                        gridProgetto.Children.Add(ucArc)
                        uc = ucArc
                        labGridProgetto.Content = "Archivi Base : Materiali"
                    End If
            End Select
        End If
    End Sub

    '----------------------------------------------------------------------
    ' STAMPE
    '----------------------------------------------------------------------
    Private Sub timerStampe_Tick(sender As Object, e As EventArgs)

        ' Holds the latest message read from the print process; an empty string means nothing
        ' arrived since the last tick.
        Dim intestazioneIPC As String


        ' stampeOn makes sure the print process is started only on the first tick, with the
        ' current project XML.
        If stampeOn = False Then
            stampeOn = True
            apriProcessoStampe(mFunctionXml.xmlPrj)
        End If

        ' cerchiamo di capire se il processo di stampa puo chiudersi per lasciare spazio ad una aperura di documento
        intestazioneIPC = cIPC.getData

        ' The message tests below are separate If blocks, not ElseIf, so each tick checks the
        ' message against every prefix, without regard to case.
        If intestazioneIPC <> "" Then
            ' On "ready" the print output is marked available and the print process, addressed by
            ' NProcessoStampe and the mailslot name, is sent "K".
            If Microsoft.VisualBasic.Left(intestazioneIPC, 5) = "ready" Then
                stampePronte = True
                sIPC.sendData("K", NProcessoStampe, mailSlotFileNameSendTo)
            End If

            ' "save" means the print process changed data: the change flag is set so a later close
            ' can prompt, and the print data is saved at once.
            If Microsoft.VisualBasic.Left(intestazioneIPC, 4) = "save" Then
                stampaChanged = True
                salvataggioStampe()
            End If

            ' "close" tears down the print link and then resumes any action that was put off while
            ' printing was open.
            If Microsoft.VisualBasic.Left(intestazioneIPC, 5) = "close" Then
                If Not regularPROVersion Then
                    ' gestione del percorso del processo di stampa
                    Dim rigaDaLeggere As String = Nothing
                    ' The base version reads the first line of percorso.txt with the system
                    ' default encoding and launches it. A missing file, or an empty first line
                    ' (Len of Nothing is 0), launches nothing.
                    If IO.File.Exists(percorsoProcesso + "\percorso.txt") Then
                        Using lettore As New IO.StreamReader(percorsoProcesso + "\percorso.txt", System.Text.Encoding.Default)
                            rigaDaLeggere = lettore.ReadLine
                        End Using
                        If Len(rigaDaLeggere) > 0 Then
                            Process.Start(rigaDaLeggere)
                        End If
                    End If
                End If
                stampeChiuse()

                ' If an action was put off, the user is asked to save only when print data changed
                ' and the question was not already asked. The answer is applied and then reset to
                ' No so the next close does not reuse it.
                If quale_Proc_Interrotto <> proc_Interr.INTERR_NOTHING Then
                    If stampaChanged AndAlso Not SalvataggioGiaChiesto Then
                        salvarePrimaDiUscire = checkSave()
                        SalvataggioGiaChiesto = False
                    End If
                    salvataggioDopoDomanda(salvarePrimaDiUscire)
                    salvarePrimaDiUscire = MessageBoxResult.No
                End If

                ' Resumes the put-off action: shut down, create a new document, open a document,
                ' or just forget the document name queued for loading. The two flags are then
                ' reset so the next close resumes nothing.
                Select Case quale_Proc_Interrotto
                    Case proc_Interr.INTERR_UNLOAD_ME
                        Application.Current.Shutdown()
                    Case proc_Interr.INTERR_NEW_DOC
                        newDocument()
                    Case proc_Interr.INTERR_OPEN_DOC
                        apriDocumento()
                    Case proc_Interr.INTERR_LOAD_DOC
                        nomeDocumentoInApertura = ""
                End Select
                quale_Proc_Interrotto = proc_Interr.INTERR_NOTHING
                propostaChiusura = False
            End If

            ' "non_posso" is answered with the user's save choice: Yes sends "SA" and No sends
            ' "NSA". Any other result, such as Cancel, sends nothing back.
            If Microsoft.VisualBasic.Left(intestazioneIPC, 9) = "non_posso" Then
                ' era stata richiesta la chiusura del processo di stampa ma non ha ancora finito di elaborare e vuole eseguire
                ' una azione conflittuale con la chiusura (apri o nuovo documento)
                stampaChanged = True
                salvarePrimaDiUscire = checkSave()
                If salvarePrimaDiUscire = MessageBoxResult.Yes Then
                    sIPC.sendData("SA", NProcessoStampe, mailSlotFileNameSendTo)
                ElseIf salvarePrimaDiUscire = MessageBoxResult.No Then
                    sIPC.sendData("NSA", NProcessoStampe, mailSlotFileNameSendTo)
                End If
            End If
        End If

    End Sub

    '----------------------------------------------------------------------
    ' TAB 7 - UTILITY
    '----------------------------------------------------------------------
    ' MODULO DATABASE
#Region "UTILITY"
#Region "MANAGER ARCHIVI"
#Region "Base"
    '----------------------------------------------------------------------
    ' CARICAMENTO GRIGLIA
    '----------------------------------------------------------------------
    Private Sub grdMatBase_Loaded(sender As Object, e As RoutedEventArgs) Handles grdMatBase.Loaded
        ' imposta altezza ColumnHeaders
        grdMatBase.ColumnHeaders.Rows(0).Height = 30
    End Sub

#End Region
#Region "Utente"
    '----------------------------------------------------------------------
    ' CARICAMENTO GRIGLIA
    '----------------------------------------------------------------------
    Private Sub grdMatUtente_Loaded(sender As Object, e As RoutedEventArgs) Handles grdMatUtente.Loaded
        ' imposta altezza ColumnHeaders
        grdMatUtente.ColumnHeaders.Rows(0).Height = 30
    End Sub
#End Region
#End Region
    ''' <summary>
    ''' Reloads the message list shown in the messages panel.
    ''' </summary>
    Private Sub MyScriviMsg()
        ucMsg.CaricaLista()
    End Sub
#End Region



    ''' <summary>
    ''' gestione tabs - ribbon - FABBRICATO
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub impostaTitolo(titolo As String)
        ' Single place that sets the working-area title; the building and plant views reach it
        ' through their titolizza events.
        labGridProgetto.Content = titolo
    End Sub
    ''' <summary>
    ''' Building level shows only the building group. Its internal-gains and hot-water buttons are
    ''' enabled only when RecuperaApportiEdificio and RecuperaACSEdificio report that these are set
    ''' at building level.
    ''' </summary>
    Private Sub nascondiTabsFabbricato(sender As Object, e As EventArgs)
        ' mostra tabs edificio
        ribTab2GroupEdificio.Visibility = Windows.Visibility.Visible
        If RecuperaApportiEdificio() Then
            ribTab2GroupEdificioButTermInt.IsEnabled = True
        Else
            ribTab2GroupEdificioButTermInt.IsEnabled = False
        End If
        If RecuperaACSEdificio() Then
            ribTab2GroupEdificioButACS.IsEnabled = True
        Else
            ribTab2GroupEdificioButACS.IsEnabled = False
        End If

        ' nascondi tabs zona e Ambiente
        ribTab2GroupZona.Visibility = Windows.Visibility.Collapsed
        ribTab2GroupAmbiente.Visibility = Windows.Visibility.Collapsed
        impostaTitolo("Edificio : Generale")
    End Sub
    ''' <summary>
    ''' For the NC case every building-tab group is hidden, and the title is the same as for the
    ''' building level.
    ''' </summary>
    Private Sub nascondiTabsFabbricatoNC(sender As Object, e As EventArgs)
        ' nascondi tabs edificio, zona e Ambiente
        ribTab2GroupEdificio.Visibility = Windows.Visibility.Collapsed
        ribTab2GroupZona.Visibility = Windows.Visibility.Collapsed
        ribTab2GroupAmbiente.Visibility = Windows.Visibility.Collapsed
        impostaTitolo("Edificio : Generale")
    End Sub
    ''' <summary>
    ''' Zone level shows only the zone group, including its heat-capacity and hot-water buttons.
    ''' </summary>
    Private Sub mostraTabZonaFabbricato(sender As Object, e As EventArgs)
        ' mostra tabs Zona
        ribTab2GroupEdificio.Visibility = Windows.Visibility.Collapsed

        ribTab2GroupZona.Visibility = Windows.Visibility.Visible
        ribTab2GroupZonaButCapTerm.Visibility = Windows.Visibility.Visible
        ribTab2GroupZonaButACS.Visibility = Windows.Visibility.Visible
        ' The zone buttons use the opposite test to the building level: when internal gains or hot
        ' water are defined for the whole building, the zone versions are disabled. Only one of
        ' the two levels is ever editable at a time.
        If RecuperaApportiEdificio() Then
            ribTab2GroupZonaButTermInt.IsEnabled = False
        Else
            ribTab2GroupZonaButTermInt.IsEnabled = True
        End If
        If RecuperaACSEdificio() Then
            ribTab2GroupZonaButACS.IsEnabled = False
        Else
            ribTab2GroupZonaButACS.IsEnabled = True
        End If
        ' nascondi tabs Ambiente
        ribTab2GroupAmbiente.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Unconditioned zones get the zone group without the heat-capacity and hot-water buttons, and
    ''' internal gains stay enabled whatever the building setting.
    ''' </summary>
    Private Sub mostraTabZonaNCFabbricato(sender As Object, e As EventArgs)
        ' mostra tabs Zona NC
        ribTab2GroupEdificio.Visibility = Windows.Visibility.Collapsed

        ribTab2GroupZona.Visibility = Windows.Visibility.Visible
        ribTab2GroupZonaButCapTerm.Visibility = Windows.Visibility.Collapsed
        ribTab2GroupZonaButTermInt.IsEnabled = True
        ribTab2GroupZonaButACS.Visibility = Windows.Visibility.Collapsed
        ' nascondi tabs Ambiente
        ribTab2GroupAmbiente.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Room level: the lighting button shows only when RecuperaDestinazioneUso returns more than 1,
    ''' and the internal-gains button only when gCalcoloDinamico is set. The group is made visible
    ''' after its buttons are set.
    ''' </summary>
    Private Sub mostraTabAmbienteFabbricato(sender As Object, e As EventArgs)
        ' nascondi tabs edificio e zona
        ribTab2GroupEdificio.Visibility = Windows.Visibility.Collapsed
        ribTab2GroupZona.Visibility = Windows.Visibility.Collapsed
        If RecuperaDestinazioneUso() > 1 Then
            ribTab2GroupAmbienteButIllumin.Visibility = Windows.Visibility.Visible
        Else
            ribTab2GroupAmbienteButIllumin.Visibility = Windows.Visibility.Collapsed
        End If
        If gCalcoloDinamico Then
            ribTab2GroupAmbienteButTermInt.Visibility = Windows.Visibility.Visible
        Else
            ribTab2GroupAmbienteButTermInt.Visibility = Windows.Visibility.Collapsed

        End If
        ' mostra tabs Ambiente
        ribTab2GroupAmbiente.Visibility = Windows.Visibility.Visible
    End Sub

End Class
