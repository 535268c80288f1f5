' Keeps the main window in step with the open project: it shows or hides ribbon groups from the
' service flags in the project XML, asks whether to save and clears the change flags, restores the
' window layout at startup and can open a project file, keeps a ten-slot recent-files list on two
' menus, sets up the two material catalog grids and their drag sources, and runs the calculation
' and then rebuilds the results view. The save prompt is a two-step sequence: checkSave returns
' the user's answer and salvataggioDopoDomanda acts on it. Shared state includes gChanged and
' stampaChanged (unsaved work), recentFiles, matCopiato (the material being dragged), uc (the view
' in gridProgetto), and the xmlResP and xmlResPEr result pointers. Option Compare Text makes every
' = and <> between strings here case-insensitive, so recent-file paths and material codes match
' whatever their letter case.
Option Compare Text

Imports System.IO
Imports Fluent
Imports C1.C1Excel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports C1.WPF.FlexGrid
Imports C1.WPF
Imports C1.WPF.Excel
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Windows.Ink
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports Forms = System.Windows.Forms
Imports System.Printing

Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


#Region "tab scheda Impianto - Edificio"
    ''' <summary>
    ''' Sets ribbon groups from the services of the building-level node xmlImpianto;
    ''' gestioneTabImpiantoZona does the same from the zone node xmlzona.
    ''' </summary>
    Private Sub gestioneTabImpiantoEdificio(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Heating and renewables are shown whatever the XML says; only cooling, ventilation and
        ' transport depend on the service flags.
        ribTab3GroupRisc.Visibility = Windows.Visibility.Visible
        ribTab3GroupRinno.Visibility = Windows.Visibility.Visible


        ' With no building loaded, only the two fixed groups change and the other three keep their
        ' previous visibility.
        If xmlImpianto IsNot Nothing Then
            Dim xmlServiziInclusi As Chilkat.Xml
            Dim xmlNodo As Chilkat.Xml

            ' The path is given as pipe-separated element names, here Dati_Generali then
            ' Servizi_Inclusi; if it is missing, the three optional groups keep whatever
            ' visibility they had.
            xmlServiziInclusi = XMLPointerToPath(xmlImpianto, "Dati_Generali|Servizi_Inclusi")
            If xmlServiziInclusi IsNot Nothing Then

                'servizio Raffrescamento
                xmlNodo = XMLPointerToPath(xmlServiziInclusi, "Raffrescamento")
                If xmlNodo IsNot Nothing Then
                    ' The Presente child decides the group; when the Raffrescamento element itself
                    ' is absent the group is left untouched rather than collapsed.
                    If LoadBool(xmlNodo.GetChildContent("Presente")) = True Then

                        ribTab3GroupRaffr.Visibility = Windows.Visibility.Visible

                    Else

                        ribTab3GroupRaffr.Visibility = Windows.Visibility.Collapsed

                    End If
                End If

                ' Same rule as cooling: the ventilation group is shown or collapsed only when the
                ' Ventilazione element exists.
                xmlNodo = XMLPointerToPath(xmlServiziInclusi, "Ventilazione")
                If xmlNodo IsNot Nothing Then
                    'servizio Ventilazione
                    If LoadBool(xmlNodo.GetChildContent("Presente")) = True Then

                        ribTab3GroupVentil.Visibility = Windows.Visibility.Visible

                    Else

                        ribTab3GroupVentil.Visibility = Windows.Visibility.Collapsed

                    End If
                End If

                ' Same rule again for the transport group and its Trasporto element.
                xmlNodo = XMLPointerToPath(xmlServiziInclusi, "Trasporto")
                If xmlNodo IsNot Nothing Then
                    'servizio Trasporto
                    If LoadBool(xmlNodo.GetChildContent("Presente")) = True Then

                        ribTab3GroupTrasp.Visibility = Windows.Visibility.Visible

                    Else

                        ribTab3GroupTrasp.Visibility = Windows.Visibility.Collapsed

                    End If
                End If


            End If
            ' Only local references are dropped; xmlImpianto itself stays loaded.
            xmlNodo = Nothing
            xmlServiziInclusi = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Zone-level twin of gestioneTabImpiantoEdificio; the logic is the same, only the source node
    ''' is xmlzona.
    ''' </summary>
    Private Sub gestioneTabImpiantoZona(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ribTab3GroupRisc.Visibility = Windows.Visibility.Visible
        ribTab3GroupRinno.Visibility = Windows.Visibility.Visible

        ' With no zone loaded, the three optional groups keep their current visibility.
        If xmlzona IsNot Nothing Then
            Dim xmlServiziInclusi As Chilkat.Xml
            Dim xmlNodo As Chilkat.Xml

            xmlServiziInclusi = XMLPointerToPath(xmlzona, "Dati_Generali|Servizi_Inclusi")
            If xmlServiziInclusi IsNot Nothing Then

                'servizio Raffrescamento
                xmlNodo = XMLPointerToPath(xmlServiziInclusi, "Raffrescamento")
                If xmlNodo IsNot Nothing Then
                    If LoadBool(xmlNodo.GetChildContent("Presente")) = True Then

                        ribTab3GroupRaffr.Visibility = Windows.Visibility.Visible

                    Else

                        ribTab3GroupRaffr.Visibility = Windows.Visibility.Collapsed

                    End If
                End If

                xmlNodo = XMLPointerToPath(xmlServiziInclusi, "Ventilazione")
                If xmlNodo IsNot Nothing Then
                    'servizio Ventilazione
                    If LoadBool(xmlNodo.GetChildContent("Presente")) = True Then

                        ribTab3GroupVentil.Visibility = Windows.Visibility.Visible

                    Else

                        ribTab3GroupVentil.Visibility = Windows.Visibility.Collapsed

                    End If
                End If

                xmlNodo = XMLPointerToPath(xmlServiziInclusi, "Trasporto")
                If xmlNodo IsNot Nothing Then
                    'servizio Trasporto
                    If LoadBool(xmlNodo.GetChildContent("Presente")) = True Then

                        ribTab3GroupTrasp.Visibility = Windows.Visibility.Visible

                    Else

                        ribTab3GroupTrasp.Visibility = Windows.Visibility.Collapsed

                    End If
                End If


            End If
            xmlNodo = Nothing
            xmlServiziInclusi = Nothing
        End If

    End Sub

    ''' <summary>
    ''' These six handlers each enable or disable a single ribbon button (heating primary circuit,
    ''' cooling primary circuit, photovoltaic) and change nothing else.
    ''' </summary>
    Private Sub abilitaCircuitoPrimarioRisc(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ribTab3GroupRiscButPrimarioHW.IsEnabled = True
    End Sub

    Private Sub disabilitaCircuitoPrimarioRisc(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ribTab3GroupRiscButPrimarioHW.IsEnabled = False
    End Sub

    Private Sub abilitaCircuitoPrimarioRaff(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ribTab3GroupRaffrButPrimario.IsEnabled = True
    End Sub

    Private Sub disabilitaCircuitoPrimarioRaff(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ribTab3GroupRaffrButPrimario.IsEnabled = False
    End Sub

    Private Sub abilitaFotovoltaico(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ribTab3GroupRinnoButFotov.IsEnabled = True
    End Sub

    Private Sub disabilitaFotovoltaico(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ribTab3GroupRinnoButFotov.IsEnabled = False
    End Sub

#End Region

    ''' <summary>
    ''' Returns a MessageBoxResult widened to Integer; pass it to salvataggioDopoDomanda to act on
    ''' it.
    ''' </summary>
    Private Function checkSave() As Integer
        Dim ok As MessageBoxResult = MessageBoxResult.None

        Dim messaggio As String

        messaggio = "Salvare le modifiche a %1?"

        ' The %1 placeholder is replaced with the current document name, so for a document named
        ' Casa the prompt asks about Casa.
        messaggio = Replace(messaggio, "%1", gDocumentName)

        ' Unsaved changes to either the project or the print settings trigger the prompt, and
        ' SalvataggioGiaChiesto records that the question has been asked.
        If gChanged = True Or stampaChanged = True Then
            SalvataggioGiaChiesto = True

            ok = MessageBox.Show(messaggio, "IXDEZA", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
        Else
            ' With nothing to save the result is No, so callers take the same path as a user who
            ' declined and go on without saving.
            ok = MessageBoxResult.No
        End If

        Return ok

    End Function

    ''' <summary>
    ''' Turns the prompt answer into an action: Yes saves, No discards the change flags, anything
    ''' else cancels. ok is ByRef and is rewritten so the caller can tell a refused save from a
    ''' failed one.
    ''' </summary>
    Private Function salvataggioDopoDomanda(ByRef ok As MessageBoxResult) As MessageBoxResult

        Select Case ok

            Case MessageBoxResult.Yes
                ' If saveDocument returns False, ok becomes Cancel but the return value is None,
                ' so a caller that checks the return value can tell a failed save from a user
                ' Cancel.
                If Not saveDocument() Then
                    'when saving is cancelled, also remember not to save :)
                    ok = MessageBoxResult.Cancel
                    Return MessageBoxResult.None
                Else
                    'remember what option was choosen
                    ok = MessageBoxResult.Yes
                    ' The change flags are cleared only after a successful save, so a failed save
                    ' still leaves the document marked as changed.
                    gChanged = False
                    stampaChanged = False
                    Return MessageBoxResult.Yes
                End If

            ' Declining also clears both flags, so a later checkSave in the same session will not
            ' ask again for these changes.
            Case MessageBoxResult.No
                gChanged = False
                stampaChanged = False
                ok = MessageBoxResult.No
                Return MessageBoxResult.No
            ' Cancel, None or any other value is treated as cancel, and the flags stay set.
            Case Else
                ok = MessageBoxResult.Cancel
                Return MessageBoxResult.Cancel

        End Select

    End Function

    ''' <summary>
    ''' Restores the stored window geometry and panel sizes, sets up the print timer, shows the
    ''' general project view and, when a start-up file is configured, opens it.
    ''' </summary>
    Private Sub inizializza()

        ' Stored coordinates are 15 times the values applied, for example windLeft 1500 gives Left
        ' 100.
        Left = windLeft / 15
        Top = windTop / 15
        Width = windWidth / 15
        Height = windHeight / 15

        ' State 0 restores a normal window and both 1 and 2 maximise it; any other value leaves
        ' WindowState as it is.
        Select Case windState
            Case 0
                WindowState = WindowState.Normal
            Case 1
                WindowState = WindowState.Maximized
            Case 2
                WindowState = WindowState.Maximized
        End Select

        ' Column 2 of the main grid and row 0 of the right-hand grid take their saved sizes.
        gridMain.ColumnDefinitions(2).Width = panMainDx
        gridMainDX.RowDefinitions(0).Height = panDxTop

        qatItem1.IsChecked = True
        qatItem2.IsChecked = True


        tipoOption = 1

        ' The timer is only created and wired here with a 2000 ms interval; nothing in this method
        ' starts it.
        timerStampe = New DispatcherTimer
        timerStampe.Interval = TimeSpan.FromMilliseconds(2000)
        AddHandler timerStampe.Tick, AddressOf timerStampe_Tick

        ' The general view is the first content of gridProgetto; uc always points at the control
        ' currently shown there.
        Dim nuovouc As New ucGenerale
        gridProgetto.Children.Clear()
        gridProgetto.Children.Add(nuovouc)
        uc = nuovouc
        labGridProgetto.Content = "Progetto : Generale"
        ' Clearing professionistaProj here means no professional is attached until a project
        ' supplies one.
        professionistaProj = Nothing

        ' Opens the start-up file only when a path is set; progettoSalvato then records whether
        ' apriProgetto succeeded.
        If fileDaAprire <> "" Then
            projPath = fileDaAprire
            gDocumentName = IO.Path.GetFileNameWithoutExtension(projPath)
            'apre il file specificato nelle impostazioni avanzate 
            'ma solo se richiesto da impostazioni avanzate
            If apriProgetto(projPath) Then
                progettoSalvato = True
            Else
                progettoSalvato = False
            End If

        End If



    End Sub

    ''' <summary>
    ''' Moves projPath to the front of the ten-slot recentFiles list, closes gaps in it and then
    ''' updates two parallel sets of menu items, recentFileN and recentFilePN, from the list.
    ''' </summary>
    Sub fileRecenti()
        Dim i As Integer
        Dim fileReis As FileInfo
        Dim trovato As Boolean = True
        Dim indice As Integer = 0

        Dim loop1 As Integer

        ' With no current project the list is not reordered; only the gap pass and the menu
        ' refresh run.
        If Not String.IsNullOrEmpty(projPath) Then

            ' When a match is found, each entry above it moves down one place and the match goes
            ' to slot 0. For example, with projPath in slot 3: 2 moves to 3, 1 to 2, 0 to 1, and
            ' then projPath goes to slot 0.
            For i = 0 To 9 'numero di files recenti
                If recentFiles(i) = projPath Then
                    'se esiste già nella mru lo porto in testa
                    indice = i
                    For y = indice To 1 Step -1
                        'considero gli altri spostando il loro contenuto
                        'in avanti (verso la coda della mru) fino alla posizione d'indice
                        recentFiles(y) = recentFiles(y - 1)
                    Next
                    'metto il file aperto in testa
                    recentFiles(0) = projPath
                    trovato = True
                    Exit For
                Else
                    trovato = False
                    'non facevo niente
                End If
            Next

            ' A path not yet listed pushes every entry down one slot, so whatever was in slot 9
            ' drops off the list.
            If Not trovato Then
                'sposto la mru
                For y = 9 To 1 Step -1

                    recentFiles(y) = recentFiles(y - 1)
                Next

                recentFiles(0) = projPath
            End If
        End If

        ' Walks slots 0 to 9; each empty slot found pulls slots after it forward by one and blanks
        ' slot 9. At loop1 = 9 the inner For does not run, since 9 To 8 is empty.
        loop1 = 0
        'punta il ciclo verso l'ultimo elemento è ripetuto
        'per 10 volte
        Do
            ' The shift happens once per visited slot, so for a, empty, empty, b the pass at slot
            ' 1 gives a, empty, b and slot 2 is then b, not empty.
            If String.IsNullOrEmpty(recentFiles(loop1)) Then
                For y = loop1 To 8
                    recentFiles(y) = recentFiles(y + 1)
                    If y = 8 Then
                        recentFiles(9) = ""
                    End If
                Next
            End If
            loop1 += 1
        Loop While loop1 <= 9

        ' Each slot drives two menu items: the header shows only the file name with extension,
        ' from FileInfo.Name, and the tooltip holds the full path. An empty slot collapses both
        ' items.
        If Not String.IsNullOrEmpty(recentFiles(0)) Then
            fileReis = New FileInfo(recentFiles(0))
            recentFile1.ToolTip = recentFiles(0)
            recentFile1.Header = fileReis.Name
            recentFile1.Visibility = Windows.Visibility.Visible
            recentFileP1.ToolTip = recentFiles(0)
            recentFileP1.Header = fileReis.Name
            recentFileP1.Visibility = Windows.Visibility.Visible
        Else
            recentFile1.Visibility = Windows.Visibility.Collapsed
            recentFileP1.Visibility = Windows.Visibility.Collapsed
        End If

        If Not String.IsNullOrEmpty(recentFiles(1)) Then
            fileReis = New FileInfo(recentFiles(1))
            recentFile2.ToolTip = recentFiles(1)
            recentFile2.Header = fileReis.Name
            recentFile2.Visibility = Windows.Visibility.Visible
            recentFileP2.ToolTip = recentFiles(1)
            recentFileP2.Header = fileReis.Name
            recentFileP2.Visibility = Windows.Visibility.Visible
        Else
            recentFile2.Visibility = Windows.Visibility.Collapsed
            recentFileP2.Visibility = Windows.Visibility.Collapsed
        End If

        If Not String.IsNullOrEmpty(recentFiles(2)) Then
            fileReis = New FileInfo(recentFiles(2))
            recentFile3.ToolTip = recentFiles(2)
            recentFile3.Header = fileReis.Name
            recentFile3.Visibility = Windows.Visibility.Visible
            recentFileP3.ToolTip = recentFiles(2)
            recentFileP3.Header = fileReis.Name
            recentFileP3.Visibility = Windows.Visibility.Visible

        Else
            recentFile3.Visibility = Windows.Visibility.Collapsed
            recentFileP3.Visibility = Windows.Visibility.Collapsed
        End If


        If Not String.IsNullOrEmpty(recentFiles(3)) Then
            fileReis = New FileInfo(recentFiles(3))
            recentFile4.ToolTip = recentFiles(3)
            recentFile4.Header = fileReis.Name
            recentFile4.Visibility = Windows.Visibility.Visible
            recentFileP4.ToolTip = recentFiles(3)
            recentFileP4.Header = fileReis.Name
            recentFileP4.Visibility = Windows.Visibility.Visible

        Else
            recentFile4.Visibility = Windows.Visibility.Collapsed
            recentFileP4.Visibility = Windows.Visibility.Collapsed
        End If

        If Not String.IsNullOrEmpty(recentFiles(4)) Then
            fileReis = New FileInfo(recentFiles(4))
            recentFile5.ToolTip = recentFiles(4)
            recentFile5.Header = fileReis.Name
            recentFile5.Visibility = Windows.Visibility.Visible
            recentFileP5.ToolTip = recentFiles(4)
            recentFileP5.Header = fileReis.Name
            recentFileP5.Visibility = Windows.Visibility.Visible
        Else
            recentFile5.Visibility = Windows.Visibility.Collapsed
            recentFileP5.Visibility = Windows.Visibility.Collapsed
        End If

        If Not String.IsNullOrEmpty(recentFiles(5)) Then
            fileReis = New FileInfo(recentFiles(5))
            recentFile6.ToolTip = recentFiles(5)
            recentFile6.Header = fileReis.Name
            recentFile6.Visibility = Windows.Visibility.Visible
            recentFileP6.ToolTip = recentFiles(5)
            recentFileP6.Header = fileReis.Name
            recentFileP6.Visibility = Windows.Visibility.Visible

        Else
            recentFile6.Visibility = Windows.Visibility.Collapsed
            recentFileP6.Visibility = Windows.Visibility.Collapsed
        End If

        If Not String.IsNullOrEmpty(recentFiles(6)) Then
            fileReis = New FileInfo(recentFiles(6))
            recentFile7.ToolTip = recentFiles(6)
            recentFile7.Header = fileReis.Name
            recentFile7.Visibility = Windows.Visibility.Visible

            recentFileP7.ToolTip = recentFiles(6)
            recentFileP7.Header = fileReis.Name
            recentFileP7.Visibility = Windows.Visibility.Visible
        Else
            recentFile7.Visibility = Windows.Visibility.Collapsed

            recentFileP7.Visibility = Windows.Visibility.Collapsed
        End If

        If Not String.IsNullOrEmpty(recentFiles(7)) Then
            fileReis = New FileInfo(recentFiles(7))
            recentFile8.ToolTip = recentFiles(7)
            recentFile8.Header = fileReis.Name
            recentFile8.Visibility = Windows.Visibility.Visible

            recentFileP8.ToolTip = recentFiles(7)
            recentFileP8.Header = fileReis.Name
            recentFileP8.Visibility = Windows.Visibility.Visible
        Else
            recentFile8.Visibility = Windows.Visibility.Collapsed

            recentFileP8.Visibility = Windows.Visibility.Collapsed
        End If


        If Not String.IsNullOrEmpty(recentFiles(8)) Then
            fileReis = New FileInfo(recentFiles(8))
            recentFile9.ToolTip = recentFiles(8)
            recentFile9.Header = fileReis.Name
            recentFile9.Visibility = Windows.Visibility.Visible
            recentFileP9.ToolTip = recentFiles(8)
            recentFileP9.Header = fileReis.Name
            recentFileP9.Visibility = Windows.Visibility.Visible
        Else
            recentFile9.Visibility = Windows.Visibility.Collapsed
            recentFileP9.Visibility = Windows.Visibility.Collapsed
        End If

        If Not String.IsNullOrEmpty(recentFiles(9)) Then
            fileReis = New FileInfo(recentFiles(9))
            recentFile10.ToolTip = recentFiles(9)
            recentFile10.Header = fileReis.Name
            recentFile10.Visibility = Windows.Visibility.Visible
            recentFileP10.ToolTip = recentFiles(9)
            recentFileP10.Header = fileReis.Name
            recentFileP10.Visibility = Windows.Visibility.Visible
        Else
            recentFile10.Visibility = Windows.Visibility.Collapsed
            recentFileP10.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

#Region "Catalogo Materiali"

    ''' <summary>
    ''' Binds both material lists to grids grouped by Categoria, starts them collapsed to group
    ''' headers, and wires each grid's cells as drag sources.
    ''' </summary>
    Private Sub iniziaGrdMat()

        ' Each grid gets its own view, so grouping or collapsing one catalog leaves the other as
        ' it is.
        Dim collMatBase As New MyCollectionView(lstMatBase)
        Dim collMatUtente As New MyCollectionView(lstMatUtente)

        'raggruppamento per categoria
        Using collMatBase.DeferRefresh()
            ' add grouping
            collMatBase.GroupDescriptions.Clear()
            ' Grouping is set inside DeferRefresh, so the view rebuilds once, when the Using block
            ' ends.
            collMatBase.GroupDescriptions.Add(New PropertyGroupDescription("Categoria"))
        End Using
        grdMatBase.ItemsSource = collMatBase

        Using collMatUtente.DeferRefresh()
            ' add grouping
            collMatUtente.GroupDescriptions.Clear()
            collMatUtente.GroupDescriptions.Add(New PropertyGroupDescription("Categoria"))
        End Using
        grdMatUtente.ItemsSource = collMatUtente


        'gestione dragdrop
        AddHandler ddMatBase.DragStart, AddressOf DragBaseStart
        ' Each drag source has its own start handler, because the copied material must come from
        ' the matching list.
        AddHandler ddMatUtente.DragStart, AddressOf DragUtenteStart
        ' The cell factory is given the grid's own drag manager, which lets cells start drags from
        ' that manager.
        grdMatBase.CellFactory = New DragDropCellFactory(ddMatBase)
        ' Level 0 collapses every category, so each grid opens showing only category headers.
        grdMatBase.CollapseGroupsToLevel(0)

        grdMatUtente.CellFactory = New DragDropCellFactory(ddMatUtente)
        grdMatUtente.CollapseGroupsToLevel(0)

    End Sub


    ''' <summary>
    ''' Fills matCopiato with a copy of the base-catalog material whose Codice equals the Tag of the
    ''' dragged Border.
    ''' </summary>
    Private Sub DragBaseStart(ByVal s As Object, ByVal e As DragDropEventArgs)
        Dim descMat As String
        Dim i As Integer

        ' Cleared first, so a drag from anything other than a Border leaves no material to drop.
        matCopiato = Nothing

        If TypeOf e.DragSource Is Border Then
            Try
                ' The Border's Tag must hold the material code as a String; a Tag of another type
                ' gives Nothing, no row matches, and matCopiato stays an empty CMat.
                descMat = TryCast(TryCast(e.DragSource, Border).Tag, String)
                ddMatBase.TargetMarker.Width = 400
                ' A fresh CMat is built field by field, so later edits to the copy do not touch
                ' the catalog row.
                matCopiato = New CMat
                For i = 0 To lstMatBase.Count - 1
                    If lstMatBase(i).Codice = descMat Then
                        matCopiato.Codice = lstMatBase(i).Codice
                        matCopiato.Categoria = lstMatBase(i).Categoria
                        matCopiato.Descrizione = lstMatBase(i).Descrizione
                        matCopiato.Intonaco = lstMatBase(i).Intonaco
                        matCopiato.Conduttivita = lstMatBase(i).Conduttivita
                        matCopiato.Conduttanza = lstMatBase(i).Conduttanza
                        matCopiato.Spessore = lstMatBase(i).Spessore
                        matCopiato.MassaVolumica = lstMatBase(i).MassaVolumica
                        matCopiato.CapacitaTS = lstMatBase(i).CapacitaTS
                        matCopiato.PermeabilitaVapore = lstMatBase(i).PermeabilitaVapore
                        matCopiato.ResistenzaVapore = lstMatBase(i).ResistenzaVapore
                        ' A base material with no stored vapour resistance (Nothing, the type's
                        ' default) gets one calculated from its vapour permeability by
                        ' CalcoloResVapDry.
                        If lstMatBase(i).ResistenzaVapore = Nothing Then
                            matCopiato.ResistenzaVapore = CalcoloResVapDry(lstMatBase(i).PermeabilitaVapore)
                        End If
                        ' Only the first row with a matching code is copied; if codes repeat,
                        ' later ones are ignored.
                        matCopiato.Retino = lstMatBase(i).Retino

                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' User-catalog twin of DragBaseStart. Vapour resistance is copied exactly as stored, with no
    ''' fallback calculation from permeability.
    ''' </summary>
    Private Sub DragUtenteStart(ByVal s As Object, ByVal e As DragDropEventArgs)
        Dim descMat As String
        Dim i As Integer

        matCopiato = Nothing

        If TypeOf e.DragSource Is Border Then
            ' Any exception during the copy is swallowed, leaving matCopiato filled up to the
            ' field that failed.
            Try
                descMat = TryCast(TryCast(e.DragSource, Border).Tag, String)
                ddMatUtente.TargetMarker.Width = 400
                matCopiato = New CMat
                For i = 0 To lstMatUtente.Count - 1
                    If lstMatUtente(i).Codice = descMat Then
                        matCopiato.Codice = lstMatUtente(i).Codice
                        matCopiato.Categoria = lstMatUtente(i).Categoria
                        matCopiato.Descrizione = lstMatUtente(i).Descrizione
                        matCopiato.Intonaco = lstMatUtente(i).Intonaco
                        matCopiato.Conduttivita = lstMatUtente(i).Conduttivita
                        matCopiato.Conduttanza = lstMatUtente(i).Conduttanza
                        matCopiato.Spessore = lstMatUtente(i).Spessore
                        matCopiato.MassaVolumica = lstMatUtente(i).MassaVolumica
                        matCopiato.CapacitaTS = lstMatUtente(i).CapacitaTS
                        matCopiato.PermeabilitaVapore = lstMatUtente(i).PermeabilitaVapore
                        matCopiato.ResistenzaVapore = lstMatUtente(i).ResistenzaVapore
                        matCopiato.Retino = lstMatUtente(i).Retino

                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Marks the project changed, runs the full calculation on xmlPrj, stores the Output nodes of
    ''' both result sets, and rebuilds the results view if that tab is open.
    ''' </summary>
    Private Sub eseguiCalcolo()

        gChanged = True

        ' A new cCalcolo is built for each run; the document must be loaded before Vai runs.
        calc = New cCalcolo
        calc.LoadDocument(xmlPrj)

        calc.Vai()

        ' On a calculation error xmlResP and xmlResPEr keep the results from the previous
        ' successful run.
        If Not calc.errCalc Then
            xmlResP = XMLPointerToPath(calc.xmlrisultatiP, "Output")
            xmlResPEr = XMLPointerToPath(calc.xmlrisultatiER, "Output")
        End If

        ' Only the two Output pointers outlive the calculator; GC.Collect then reclaims its memory
        ' straight away.
        calc = Nothing

        GC.Collect()

        ' The wait cursor is set after the calculation, so it covers only the rebuild of the views
        ' below.
        Mouse.OverrideCursor = Cursors.Wait
        ' The view is rebuilt only when the Risultati tab is selected; on other tabs the current
        ' view stays and only the summary is refreshed.
        If mainTabs.SelectedTabIndex = ETab.Risultati Then

            uc = Nothing
            ' Cases 1 to 8 each put a new results control in gridProgetto; any other value leaves
            ' uc Nothing and the old child still in the grid.
            Select Case tipoFiglioRisultati
                Case 1
                    Dim nuovouc As New ucRisultZNC

                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc

                Case 2
                    Dim nuovouc As New ucRisultVMC
                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc

                ' Millesimi, Carrier and the three seasonal views (cases 4, 5 and 6) are given the
                ' building node xmlImpianto; the other views get no XML here.
                Case 3
                    Dim nuovouc As New ucRisultMillesimi
                    nuovouc.xmlEdifici = xmlImpianto
                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc

                Case 4
                    ' The same results control covers three seasons: tipoRisultati is winter for
                    ' case 4, summer for 5 and annual for 6.
                    Dim nuovouc As New ucMainRisult
                    nuovouc.xmlEdifici = xmlImpianto
                    nuovouc.tipoRisultati = mVariabili.eTipoInvEst.invernale
                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc

                Case 5
                    Dim nuovouc As New ucMainRisult
                    nuovouc.xmlEdifici = xmlImpianto
                    nuovouc.tipoRisultati = mVariabili.eTipoInvEst.estivo
                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc

                Case 6
                    Dim nuovouc As New ucMainRisult
                    nuovouc.xmlEdifici = xmlImpianto
                    nuovouc.tipoRisultati = mVariabili.eTipoInvEst.annuo
                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc

                Case 7
                    Dim nuovouc As New ucRisult12831

                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc

                Case 8
                    Dim nuovouc As New ucRisultCarrier
                    nuovouc.xmlEdifici = xmlImpianto
                    gridProgetto.Children.Clear()
                    gridProgetto.Children.Add(nuovouc)

                    uc = Nothing
                    uc = nuovouc
            End Select
        End If
        ' The summary panel is reinitialised after every calculation, whichever tab is open.
        ucRiepil.inizializza()
        Mouse.OverrideCursor = Nothing
    End Sub

#Region "gestione tabs ribbon"


    ''' <summary>
    ''' Each time the calculation tab gets focus, the 12831 results button follows gCalcoloInvernale
    ''' and the Carrier button follows gCalcoloEstivo.
    ''' </summary>
    Private Sub ribTab4Calcolo_GotFocus(sender As Object, e As RoutedEventArgs) Handles ribTab4Calcolo.GotFocus
        If gCalcoloInvernale Then
            ribTab4GroupRisultBut12831.Visibility = Windows.Visibility.Visible
        Else
            ribTab4GroupRisultBut12831.Visibility = Windows.Visibility.Collapsed
        End If

        ' The Carrier result is offered only when summer calculation is on; otherwise its button
        ' is collapsed.
        If gCalcoloEstivo Then
            ribTab4GroupRisultButCarrier.Visibility = Windows.Visibility.Visible
        Else
            ribTab4GroupRisultButCarrier.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

#End Region


End Class
