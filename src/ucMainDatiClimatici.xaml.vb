' Hosts the climate-data editor control and surrounds it with a side menu of four panels: saved
' favourites, a searchable list of Italian municipalities, a geocoding map, and a results table. A
' favourite or a municipality row is resolved to XML nodes, and those nodes are handed to the
' embedded editor, which reads the climate data from them. The map panel sends an address to the
' OpenStreetMap Nominatim search and lists the matching places. It then shows a 4 by 2 block of
' 256-pixel OpenStreetMap tiles around the chosen point, and each tile image keeps its tile
' column, row and zoom in its Tag so mouse positions can be turned back into longitude and
' latitude. Dragging past the scroll edge arms a 300 ms timer that shifts the block by one tile
' column or row, while the picked coordinates and municipality name can be pushed into the editor.
' Option Compare Text makes every = and <> between strings here case-insensitive, including the
' GUID and place key tests.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports System.Xml
Imports C1.WPF.FlexGrid
Imports MahApps.Metro.Controls
Imports IXDEZA.MessaggiLogging

Partial Public Class ucMainDatiClimatici

    ''' <summary>
    ''' Place node of the Nominatim response that matches the current combo selection; set in
    ''' CboLuogo_SelectionChanged and left as Nothing when no place_id matches.
    ''' </summary>
    Public nodeCurrent As Chilkat.Xml
    '
    Public uc1
    ''' <summary>
    ''' Emptied at the start of every QueryOSM and refilled from the search response; the keys of
    ''' the CboLuogo items are looked up against its place elements.
    ''' </summary>
    Protected doc As New Chilkat.Xml() 'Documento xml contenete i dati delle mappe scaricate
    '
    Protected Const IMG_COLS = 4
    ''' <summary>
    ''' The tile block is IMG_COLS by IMG_ROWS images, but SetMap, MoveX, MoveY, MouseCoordinates
    ''' and SetAbsCursorPosition write the same sizes as literals (four images per row, index 7 as
    ''' the last image, 256 * 4 and 256 * 2 pixels), so changing these constants alone does not
    ''' resize the block.
    ''' </summary>
    Protected Const IMG_ROWS = 2
    ''' <summary>
    ''' Invariant culture, so coordinates are parsed and written with a dot as decimal separator
    ''' whatever the user's regional settings.
    ''' </summary>
    Private STD_NUMERIC As CultureInfo = CultureInfo.InvariantCulture()
    '
    Protected currentLongitude As Double = 0.0
    Protected currentLatitude As Double = 0.0
    ''' <summary>
    ''' Point and zoom the map is centred on; latitude and longitude change on a geocoded choice or
    ''' a right click, and a zoom of 0 means no map has been shown yet, so the first geocoded place
    ''' sets it to 17.
    ''' </summary>
    Protected currentZoomLevel As Integer = 0
    '
    Protected timer As New DispatcherTimer
    ''' <summary>
    ''' Embedded climate-data editor; placed into GridMain on load and the target of every load,
    ''' coordinate import, Applica, Azzera and Salva call made here.
    ''' </summary>
    Dim ucDcli As New ucClimatici
    '
    Dim DClimaticiPreferiti As New ObservableCollection(Of DClimPref)
    ''' <summary>
    ''' DClimaticiPreferiti is rebuilt by LoadPreferiti each time the favourites panel opens;
    ''' DClimaticiListas is filled once by LoadGrdISTAT, and Cerca and BtnImportaDati only build
    ''' filtered views over it.
    ''' </summary>
    Dim DClimaticiListas As New ObservableCollection(Of DClimaticiLista)
    '
#Region "Variabili per DragMouse"
    ''' <summary>
    ''' Press point of a map drag; PreviewMouseMove measures the drag from here and Timer_Tick moves
    ''' it to the latest mouse point after a tile shift.
    ''' </summary>
    Private MouseStartPosition As New Point
    Private MouseFinalPosition As New Point
    ''' <summary>
    ''' Pending drag distances in pixels handed to Timer_Tick; only values beyond 5 cause a shift of
    ''' the tile block, and each is reset to 0 once its shift is done.
    ''' </summary>
    Private newX As Integer = 0
    Private newY = 0
#End Region
    '
    Dim bOpen As Boolean = True
    '
    Private Sub ucMainDatiClimatici_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        '
        GridMain.Children.Clear()
        ' GridMain then shows only the editor; uc1 keeps an untyped reference to the same
        ' instance.
        GridMain.Children.Add(ucDcli)
        uc1 = ucDcli
        '
        DataContext = Me
        '
        ResetPage()
        '
        ToolTipService.SetShowDuration(GrdMap, Integer.MaxValue)
        '
        timer.Interval = New TimeSpan(0, 0, 0, 0, 300)
        ' The timer waits 300 ms after a drag reaches a scroll edge; Timer_Tick stops it on entry,
        ' so each start produces a single shift.
        AddHandler timer.Tick, AddressOf Timer_Tick
        '
    End Sub

    Private Sub btnClosePreferiti_Click(sender As Object, e As RoutedEventArgs) Handles btnClosePreferiti.Click
        '
        GridPreferiti.Visibility = Visibility.Hidden
        '
    End Sub

    ''' <summary>
    ''' Lets the shell open the link's address with the default program and marks the event handled
    ''' so the hosting page does not navigate to it itself.
    ''' </summary>
    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' With the side menu collapsed, each visible panel is moved to a left margin of 70 so it stays
    ''' beside the narrow menu; ButtonOpenMenu_Click moves them back to 200. Hidden panels are not
    ''' touched, because a panel takes GridMenu.ActualWidth as its margin when it is next opened.
    ''' </summary>
    Private Sub ButtonCloseMenu_Click(sender As Object, e As RoutedEventArgs) Handles ButtonCloseMenu.Click
        '
        ButtonCloseMenu.Visibility = Visibility.Collapsed
        ButtonOpenMenu.Visibility = Visibility.Visible
        If GridPreferiti.Visibility = Visibility.Visible Then GridPreferiti.Margin = New Thickness(70, 70, 0, 0)
        If GridCerca.Visibility = Visibility.Visible Then GridCerca.Margin = New Thickness(70, 70, 0, 0)
        If GridMaps.Visibility = Visibility.Visible Then GridMaps.Margin = New Thickness(70, 70, 0, 0)
        If GridRisultati.Visibility = Visibility.Visible Then GridRisultati.Margin = New Thickness(70, 70, 0, 0)
        '
    End Sub

    Private Sub ButtonOpenMenu_Click(sender As Object, e As RoutedEventArgs) Handles ButtonOpenMenu.Click
        '
        ButtonCloseMenu.Visibility = Visibility.Visible
        ButtonOpenMenu.Visibility = Visibility.Collapsed
        If GridPreferiti.Visibility = Visibility.Visible Then GridPreferiti.Margin = New Thickness(200, 70, 0, 0)
        If GridCerca.Visibility = Visibility.Visible Then GridCerca.Margin = New Thickness(200, 70, 0, 0)
        If GridMaps.Visibility = Visibility.Visible Then GridMaps.Margin = New Thickness(200, 70, 0, 0)
        If GridRisultati.Visibility = Visibility.Visible Then GridRisultati.Margin = New Thickness(200, 70, 0, 0)
        '
    End Sub

    ''' <summary>
    ''' Toggles the favourites panel and hides the other three, so at most one panel is visible.
    ''' bOpen stays True while the panel is toggled, and grdPref_SelectionChanged cancels any
    ''' selection change raised meanwhile, for example while LoadPreferiti swaps the grid's items,
    ''' so no favourite is loaded until the user clicks a row.
    ''' </summary>
    Private Sub btnItemPreferiti_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnItemPreferiti.PreviewMouseDown
        If e.ChangedButton = MouseButton.Left Then
            '
            bOpen = True
            If GridPreferiti.Visibility <> Visibility.Visible Then
                LoadPreferiti()
                GridCerca.Visibility = Visibility.Hidden
                GridMaps.Visibility = Visibility.Hidden
                GridRisultati.Visibility = Visibility.Hidden
                ' The panel's left margin follows the menu's current width, whether collapsed or
                ' expanded.
                GridPreferiti.Margin = New Thickness(GridMenu.ActualWidth, 70, 0, 0)
                GridPreferiti.Visibility = Visibility.Visible
            Else
                GridPreferiti.Visibility = Visibility.Hidden
                ' Closing the panel also clears the selection of lstMenu.
                lstMenu.UnselectAll()
            End If
            '
            bOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Same toggle for the municipality search panel; LoadGrdISTAT reads the list file only the
    ''' first time it is called.
    ''' </summary>
    Private Sub btnItemCerca_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnItemCerca.PreviewMouseDown
        If e.ChangedButton = MouseButton.Left Then
            '
            bOpen = True
            If GridCerca.Visibility <> Visibility.Visible Then
                LoadGrdISTAT()
                GridPreferiti.Visibility = Visibility.Hidden
                GridMaps.Visibility = Visibility.Hidden
                GridRisultati.Visibility = Visibility.Hidden
                GridCerca.Margin = New Thickness(GridMenu.ActualWidth, 70, 0, 0)
                GridCerca.Visibility = Visibility.Visible
            Else
                lstMenu.UnselectAll()
                GridCerca.Visibility = Visibility.Hidden
            End If
            '
            bOpen = False
        End If
    End Sub

    ''' <summary>
    ''' The map panel also loads the municipality list, because BtnImportaDati looks the typed
    ''' municipality up in it.
    ''' </summary>
    Private Sub btnItemPosizione_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnItemPosizione.PreviewMouseDown
        If e.ChangedButton = MouseButton.Left Then
            '
            bOpen = True
            If GridMaps.Visibility <> Visibility.Visible Then
                LoadGrdISTAT()
                GridPreferiti.Visibility = Visibility.Hidden
                GridCerca.Visibility = Visibility.Hidden
                GridRisultati.Visibility = Visibility.Hidden
                GridMaps.Margin = New Thickness(GridMenu.ActualWidth, 70, 0, 0)
                GridMaps.Visibility = Visibility.Visible
            Else
                lstMenu.UnselectAll()
                GridMaps.Visibility = Visibility.Hidden
            End If
            '
            bOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Results are rebuilt from mCalcolo each time the panel opens, so they reflect the latest
    ''' calculation.
    ''' </summary>
    Private Sub btnItemRisultati_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles btnItemRisultati.PreviewMouseDown
        If e.ChangedButton = MouseButton.Left Then
            '
            bOpen = True
            If GridRisultati.Visibility <> Visibility.Visible Then
                CaricaRisultati()
                GridPreferiti.Visibility = Visibility.Hidden
                GridCerca.Visibility = Visibility.Hidden
                GridMaps.Visibility = Visibility.Hidden
                GridRisultati.Margin = New Thickness(GridMenu.ActualWidth, 70, 0, 0)
                GridRisultati.Visibility = Visibility.Visible
            Else
                lstMenu.UnselectAll()
                GridRisultati.Visibility = Visibility.Hidden
            End If

            '
            bOpen = False
        End If
    End Sub
    '
    Private Sub grdPref_Loaded(sender As Object, e As RoutedEventArgs) Handles grdPref.Loaded
        grdPref.ColumnHeaders.Rows(0).Height = 45
        grdPref.MinRowHeight = 30
        '
    End Sub

    ''' <summary>
    ''' Loads the clicked favourite into the editor. Selection changes are cancelled while a menu
    ''' toggle is in progress (bOpen True) and for column 3, so a click in that column never loads a
    ''' favourite.
    ''' </summary>
    Private Sub grdPref_SelectionChanged(sender As Object, e As C1.WPF.FlexGrid.CellRangeEventArgs) Handles grdPref.SelectionChanged
        If bOpen = False Then
            If grdPref.SelectedItem IsNot Nothing Then
                If e.Column <> 3 Then
                    '
                    Dim cnc As DClimPref = TryCast(grdPref.SelectedItem, DClimPref)
                    If cnc IsNot Nothing Then
                        CaricaDatiDaPreferiti(cnc)
                    End If
                Else
                    e.Cancel = True
                End If
            End If
        Else
            e.Cancel = True
        End If

    End Sub

    Private Sub grdISTAT_Loaded(sender As Object, e As RoutedEventArgs) Handles grdISTAT.Loaded
        grdISTAT.ColumnHeaders.Rows(0).Height = 45
    End Sub

    ''' <summary>
    ''' Loads a municipality only while the search panel is not hidden; when the list is filled for
    ''' the map panel with the search panel hidden, selection changes are ignored. The placeholder
    ''' check and TryCast skip anything that is not a list item.
    ''' </summary>
    Private Sub grdISTAT_SelectionChanged(sender As Object, e As C1.WPF.FlexGrid.CellRangeEventArgs) Handles grdISTAT.SelectionChanged
        If GridCerca.Visibility <> Visibility.Hidden Then
            If grdISTAT.SelectedItem IsNot Nothing AndAlso grdISTAT.SelectedItem IsNot "NewItemPlaceholder" Then
                Dim cnc As DClimaticiLista = TryCast(grdISTAT.SelectedItem, DClimaticiLista)
                If cnc IsNot Nothing Then
                    CaricaDatiDaISTAT(cnc)
                End If
            End If
        End If

    End Sub

    Private Sub grdRes_Loaded(sender As Object, e As RoutedEventArgs) Handles grdRes.Loaded
        grdRes.ColumnHeaders.Rows(0).Height = 45
    End Sub

    ''' <summary>
    ''' Removes the favourite on the grid's current row; EliminaPreferito expects a valid index into
    ''' DClimaticiPreferiti.
    ''' </summary>
    Private Sub btnEliminaPref_Click(sender As Object, e As RoutedEventArgs)
        Dim idx% = grdPref.SelectedIndex
        EliminaPreferito(idx)

    End Sub

    ''' <summary>
    ''' Handles dragging the map while the left button holds capture. The delta is press point minus
    ''' current point, so dragging to the left gives a positive deltaX and raises the horizontal
    ''' offset, showing more of the map to the east, as when pulling a sheet.
    ''' </summary>
    Private Sub GrdMap_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If GrdMap.IsMouseCaptured Then
            MouseFinalPosition = e.GetPosition(GrdMap)
            Dim deltaX As Double = MouseStartPosition.X - MouseFinalPosition.X
            Dim deltaY As Double = MouseStartPosition.Y - MouseFinalPosition.Y

            If vpMap.ComputedVerticalScrollBarVisibility = Visibility.Visible OrElse
                vpMap.ComputedHorizontalScrollBarVisibility = Visibility.Visible Then
                vpMap.ScrollToHorizontalOffset(vpMap.HorizontalOffset + deltaX)
                vpMap.ScrollToVerticalOffset(vpMap.VerticalOffset + deltaY)
            End If

            ' Once the viewer cannot scroll further in the drag direction, a drag of more than 5
            ' pixels is stored in newX or newY and the timer is started so the tile block itself
            ' shifts. Example: at horizontal offset 0, a drag 12 pixels to the right gives deltaX
            ' -12 and newX -12, and on the tick MoveX(-1) loads the column to the west.
            Dim bStartTimer As Boolean = False

            If (Math.Sign(deltaX) < 0 AndAlso vpMap.ContentHorizontalOffset = 0) _
                OrElse (Math.Sign(deltaX) > 0 AndAlso vpMap.ContentHorizontalOffset - vpMap.ScrollableWidth = 0) Then
                If Math.Abs(deltaX) > 5 Then
                    newX = Convert.ToInt32(deltaX)
                    bStartTimer = True
                End If
            End If
            If (Math.Sign(deltaY) < 0 AndAlso vpMap.ContentVerticalOffset = 0) _
                OrElse (Math.Sign(deltaY) > 0 AndAlso vpMap.ContentVerticalOffset - vpMap.ScrollableHeight = 0) Then
                If Math.Abs(deltaY) > 5 Then
                    newY = Convert.ToInt32(deltaY)
                    bStartTimer = True
                End If
            End If

            If bStartTimer Then timer.Start()

        End If
    End Sub

    ''' <summary>
    ''' Hands the current longitude and latitude to the editor and closes the map panel.
    ''' </summary>
    Private Sub BtnCopyToClipboard_Click(sender As Object, e As RoutedEventArgs) Handles BtnCopyToClipboard.Click
        ucDcli.ImportaCoordinate(currentLongitude, currentLatitude)
        GridMaps.Visibility = Visibility.Hidden
    End Sub

    Private Sub btnCloseCerca_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseCerca.Click
        GridCerca.Visibility = Visibility.Hidden
    End Sub

    Private Sub btnCloseRes_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseRes.Click
        GridRisultati.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Looks the municipality in TxtComune up in the full list by whole-name match ignoring case,
    ''' and takes the first hit in list order. On a hit the editor receives that municipality's data
    ''' and, after it, the current map coordinates; on a miss only a message is shown. The map panel
    ''' closes in both cases.
    ''' </summary>
    Private Sub BtnImportaDati_Click(sender As Object, e As RoutedEventArgs) Handles BtnImportaDati.Click
        '
        Dim nomec = TxtComune.Text.ToLower
        Dim myCollectionViewSource As New CollectionViewSource()
        myCollectionViewSource.Source = DClimaticiListas
        Dim myCollectionView As ICollectionView = myCollectionViewSource.View
        myCollectionView.Filter = Function(item)
                                      Return DirectCast(item, DClimaticiLista).Comune.ToLower.Equals(nomec)
                                  End Function
        myCollectionView.MoveCurrentToFirst()
        If myCollectionView.CurrentItem Is Nothing Then
            MsgBox("Attenzione! Nessun risultato controllare il comune!")
        Else
            CaricaDatiDaISTAT(DirectCast(myCollectionView.CurrentItem, DClimaticiLista))
            ucDcli.ImportaCoordinate(currentLongitude, currentLatitude)
        End If

        GridMaps.Visibility = Visibility.Hidden
    End Sub

    Private Sub btnCloseMaps_Click(sender As Object, e As RoutedEventArgs) Handles btnCloseMaps.Click
        GridMaps.Visibility = Visibility.Hidden
    End Sub
    '
    Private Sub txtCerca_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtCerca.TextChanged
        ' Every keystroke filters the municipality grid again by substring; an empty box shows all
        ' rows.
        Dim testoCerca As String = txtCerca.Text.ToLower
        Cerca(testoCerca)
        grdISTAT.SelectedItem = Nothing
    End Sub
    '
    Private Sub BtnGeocodifica_Click(sender As Object, e As RoutedEventArgs) Handles BtnGeocodifica.Click
        ' QueryOSM is started on the UI scheduler, so its code before each Await and the
        ' resumptions after it run on the UI thread and can update controls directly.
        Task.Factory.StartNew(Function() QueryOSM(), CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.FromCurrentSynchronizationContext())
    End Sub

    ''' <summary>
    ''' Shows the place picked from the geocoding results. The count guard skips the event raised
    ''' while Items is being cleared. Key "0" marks the placeholder item added by ResetPage and
    ''' QueryOSM, and for it only TxtCoordinates is cleared.
    ''' </summary>
    Private Sub CboLuogo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CboLuogo.SelectionChanged
        Dim cboSender As ComboBox = sender
        Dim coords = ""
        If cboSender.Items.Count > 0 Then
            Dim kvp As KeyValuePair(Of String, String) = CType(cboSender.SelectedItem, KeyValuePair(Of String, String))
            If kvp.Key <> "0" Then
                Dim placeID = kvp.Key
                nodeCurrent = doc.SearchForAttribute(doc, "place", "place_id", placeID)
                If nodeCurrent IsNot Nothing Then
                    ' Coordinates are shown as "lat, lon" rounded to six decimals, e.g. 41.1234567
                    ' becomes 41.123457.
                    coords = Math.Round(Convert.ToDouble(nodeCurrent.GetAttrValue("lat"), STD_NUMERIC), 6).ToString(STD_NUMERIC) & ", " & Math.Round(Convert.ToDouble(nodeCurrent.GetAttrValue("lon"), STD_NUMERIC), 6).ToString(STD_NUMERIC)
                    borderMap.Visibility = Visibility.Visible
                    ' The current position keeps the unrounded values; only the displayed text is
                    ' rounded.
                    currentLongitude = Convert.ToDouble(nodeCurrent.GetAttrValue("lon"), STD_NUMERIC)
                    currentLatitude = Convert.ToDouble(nodeCurrent.GetAttrValue("lat"), STD_NUMERIC)
                    ' The zoom is set to 17 only for the first map; later choices keep the zoom
                    ' the user last set with the plus and minus buttons.
                    If currentZoomLevel = 0 Then currentZoomLevel = 17
                    '
                    rectCoordinates.Fill = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
                    '
                    SetMap(currentLongitude, currentLatitude, currentZoomLevel)
                    '
                    Dim ncity As Chilkat.Xml = mFunctionXml.XMLPointerToPath(nodeCurrent, "city")
                    ' The municipality name comes from the first of the city, town, village and
                    ' county elements found under the place; if none exists TxtComune keeps its
                    ' previous text.
                    If ncity Is Nothing Then
                        ncity = mFunctionXml.XMLPointerToPath(nodeCurrent, "town")
                        If ncity Is Nothing Then
                            ncity = mFunctionXml.XMLPointerToPath(nodeCurrent, "village")
                            If ncity Is Nothing Then
                                ncity = mFunctionXml.XMLPointerToPath(nodeCurrent, "county")
                                If ncity IsNot Nothing Then TxtComune.Text = ncity.Content
                            Else
                                TxtComune.Text = ncity.Content
                            End If
                        Else
                            TxtComune.Text = ncity.Content
                        End If
                    Else
                        TxtComune.Text = ncity.Content
                    End If
                End If
            End If
        End If
        TxtCoordinates.Text = coords
    End Sub

    ''' <summary>
    ''' Starts a drag: records the press point, captures the mouse so moves outside the grid still
    ''' arrive, and shows the move cursor until the button is released.
    ''' </summary>
    Private Sub GrdMap_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles GrdMap.PreviewMouseLeftButtonDown

        MouseStartPosition = e.GetPosition(GrdMap)
        MouseFinalPosition = MouseStartPosition
        GrdMap.CaptureMouse()
        Mouse.OverrideCursor = Cursors.SizeAll

    End Sub

    ''' <summary>
    ''' Ends the drag and stops the shift timer, so a shift armed less than 300 ms before release is
    ''' dropped.
    ''' </summary>
    Private Sub GrdMap_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles GrdMap.PreviewMouseLeftButtonUp

        Mouse.OverrideCursor = Cursors.Arrow
        GrdMap.ReleaseMouseCapture()

        timer.Stop()
        '
    End Sub

    ''' <summary>
    ''' The wheel delta, 120 per notch on a standard wheel, is added straight to the vertical
    ''' offset.
    ''' </summary>
    Private Sub GrdMap_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles GrdMap.PreviewMouseWheel
        vpMap.ScrollToVerticalOffset(vpMap.VerticalOffset + e.Delta)
    End Sub

    ''' <summary>
    ''' Enter in the address box runs the same geocoding query as the button.
    ''' </summary>
    Private Sub TxtAddress_KeyUp(sender As Object, e As KeyEventArgs) Handles TxtAddress.KeyUp
        If e.Key = Key.Enter Then
            e.Handled = True
            Task.Factory.StartNew(Function() QueryOSM(), CancellationToken.None, TaskCreationOptions.LongRunning, TaskScheduler.FromCurrentSynchronizationContext())
        End If
    End Sub
    '
    Private Sub GrdMap_MouseEnter(sender As Object, e As MouseEventArgs) Handles GrdMap.MouseEnter
        toolTipCoordinates.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Live tooltip of the point under the mouse, written as "lat, lon"; MouseCoordinates returns
    ''' longitude in X and latitude in Y.
    ''' </summary>
    Private Sub GrdMap_MouseMove(sender As Object, e As MouseEventArgs) Handles GrdMap.MouseMove
        Dim cpos = MouseCoordinates(Mouse.GetPosition(GrdMap))
        textToolTipCoordinates.Content = cpos.Y.ToString(STD_NUMERIC) & ", " & cpos.X.ToString(STD_NUMERIC)
        e.Handled = True
    End Sub

    Private Sub GrdMap_MouseLeave(sender As Object, e As MouseEventArgs) Handles GrdMap.MouseLeave
        toolTipCoordinates.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' A right click drops the pointer marker and makes the clicked point the current coordinates.
    ''' The margin puts the marker's tip at the click: half its width plus 2 pixels to the left, and
    ''' its height minus 8 above. The dark fill of rectCoordinates marks a picked point, while a
    ''' geocoded choice sets it back to transparent.
    ''' </summary>
    Private Sub GrdMap_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles GrdMap.MouseDown

        If e.ChangedButton = MouseButton.Right Then
            Dim cpos = Mouse.GetPosition(GrdMap)
            vbPointer.Margin = New Thickness(Math.Floor(cpos.X) - 2 - vbPointer.Width / 2, Math.Floor(cpos.Y) - vbPointer.Height + 8, 0, 0)
            vbPointer.Visibility = Visibility.Visible
            Dim mousec = MouseCoordinates(Mouse.GetPosition(GrdMap))
            currentLatitude = mousec.Y
            currentLongitude = mousec.X
            TxtCoordinates.Text = mousec.Y.ToString(STD_NUMERIC) & ", " & mousec.X.ToString(STD_NUMERIC)
            rectCoordinates.Fill = SystemColors.ControlDarkDarkBrush
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Applies the stored drag in two steps on the UI thread: first a horizontal shift, then, in
    ''' the continuation, a vertical one. Each axis shifts by one tile only when its stored distance
    ''' is above 5; the distance is then cleared and the press point moved to the last mouse point,
    ''' so the next shift needs a fresh drag of more than 5 pixels.
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        timer.Stop()
        Dim s As Integer = 0
        Task.Factory.StartNew(Function()
                                  s = Math.Sign(newX)
                                  If Math.Abs(newX) > 5 Then
                                      MoveX(s)
                                      newX = 0
                                      MouseStartPosition.X = MouseFinalPosition.X
                                  End If
                                  Return Nothing
                              End Function,
                              CancellationToken.None,
                              TaskCreationOptions.DenyChildAttach,
                              TaskScheduler.FromCurrentSynchronizationContext()
                              ).ContinueWith(Function(completedTasks)
                                                 s = Math.Sign(newY)
                                                 If Math.Abs(newY) > 5 Then
                                                     MoveY(s)
                                                     newY = 0
                                                     MouseStartPosition.Y = MouseFinalPosition.Y
                                                 End If
                                                 Return Nothing
                                             End Function,
                                             TaskScheduler.FromCurrentSynchronizationContext())

    End Sub
    ''' <summary>
    ''' Esegue lo zoom
    ''' </summary>
    Private Sub BtnMapMinus_Click(sender As Object, e As RoutedEventArgs) Handles BtnMapMinus.Click
        ' Zooming out stops at level 13; a step below it is ignored and the map stays as it is.
        ' Example: at 13 the button computes 12 and does nothing.
        Dim newZoom% = currentZoomLevel - 1
        If newZoom >= 13 Then
            currentZoomLevel = newZoom
            SetMap(currentLongitude, currentLatitude, currentZoomLevel)
        End If
    End Sub
    '
    Private Sub BtnMapPlus_Click(sender As Object, e As RoutedEventArgs) Handles BtnMapPlus.Click
        Dim newZoom% = currentZoomLevel + 1
        ' Zooming in stops at level 19 in the same way.
        If newZoom <= 19 Then
            currentZoomLevel = newZoom
            SetMap(currentLongitude, currentLatitude, currentZoomLevel)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the whole tile block around the current point, undoing any shifts made by dragging.
    ''' </summary>
    Private Sub BtnCenterOnMap_Click(sender As Object, e As RoutedEventArgs) Handles BtnCenterOnMap.Click
        SetMap(currentLongitude, currentLatitude, currentZoomLevel)
    End Sub


    ''' <summary>
    ''' Rebuilds the favourites list from the children of mFunctionXml.xmlDatiClimatici, one row per
    ''' child with its GUID attribute and the texts of its Regione, Provincia and Comune children.
    ''' When the document has no children the grid's ItemsSource is not reassigned.
    ''' </summary>
    Private Sub LoadPreferiti()
        DClimaticiPreferiti = New ObservableCollection(Of DClimPref)
        If mFunctionXml.xmlDatiClimatici.NumChildren > 0 Then
            Dim child As Chilkat.Xml = mFunctionXml.xmlDatiClimatici.FirstChild
            If child IsNot Nothing Then
                While child IsNot Nothing
                    DClimaticiPreferiti.Add(New DClimPref With {
                                            .GUID = child.GetAttrValue("GUID"),
                                            .Regione = child.GetChildContent("Regione"),
                                            .Provincia = child.GetChildContent("Provincia"),
                                            .Comune = child.GetChildContent("Comune")
                                            })
                    child = child.NextSibling
                End While
            End If
            grdPref.ItemsSource = DClimaticiPreferiti
        End If
    End Sub

    ''' <summary>
    ''' Deletes a favourite by its grid index. The GUID of that row locates the matching child's
    ''' position in the XML, that child is removed, the document is saved under datiUtentiPath and
    ''' the list is rebuilt from it.
    ''' </summary>
    Private Sub EliminaPreferito(idx%)
        Dim guid$ = DClimaticiPreferiti(idx).GUID
        Dim ic% = -1
        Dim child As Chilkat.Xml = mFunctionXml.xmlDatiClimatici.FirstChild
        If child IsNot Nothing Then
            While child IsNot Nothing
                ' ic counts the children up to and including the match, so a match on the first
                ' child gives 0.
                ic += 1
                If child.GetAttrValue("GUID") = guid Then Exit While
                child = child.NextSibling
            End While
        End If
        If ic > -1 Then
            mFunctionXml.xmlDatiClimatici.RemoveChildByIndex(ic)
        End If
        DClimaticiPreferiti.RemoveAt(idx)
        mFunctionXml.xmlDatiClimatici.SaveXml(datiUtentiPath & "Daticlimatici.xml")
        LoadPreferiti()
    End Sub

    ''' <summary>
    ''' Fills the municipality list only once. The first child of the file's root is skipped, and
    ''' each following row maps attribute z10 to Regione, z11 to Provincia, z5 to Comune and z4 to
    ''' CodiceISTAT.
    ''' </summary>
    Private Sub LoadGrdISTAT()
        If DClimaticiListas.Count <= 0 Then
            mFunctionXml.xmlCodiciISTAT.LoadXmlFile(PercorsoDatiClimatici & "\elenco-comuni-italiani.xml.")
            Dim child As Chilkat.Xml = mFunctionXml.xmlCodiciISTAT.FirstChild
            If child IsNot Nothing Then
                child = child.NextSibling
                While child IsNot Nothing
                    DClimaticiListas.Add(New DClimaticiLista With {
                                            .Regione = child.GetAttrValue("z10"),
                                            .Provincia = child.GetAttrValue("z11"),
                                            .Comune = child.GetAttrValue("z5"),
                                            .CodiceISTAT = child.GetAttrValue("z4")
                                            })
                    child = child.NextSibling
                End While
            End If
            grdISTAT.ItemsSource = DClimaticiListas
        End If
    End Sub
    ''' <summary>
    ''' Builds a fresh filtered view over the full list for each search, so filters never stack. The
    ''' caller has already lower-cased the text, and Contains with an empty string keeps every row.
    ''' </summary>
    Private Sub Cerca(strcerca As String)
        Dim DclimComune As ICollectionView = New CollectionViewSource() With
            {
             .Source = DClimaticiListas
            }.View

        DclimComune.Filter = Function(item As Object)
                                 Return DirectCast(item, DClimaticiLista).Comune.ToLower.Contains(strcerca)
                             End Function

        grdISTAT.ItemsSource = DclimComune
    End Sub

    ''' <summary>
    ''' Fills the results table from mCalcolo.DClimatici, and only when a climatic zone is set;
    ''' otherwise the table stays empty. Each monthly row takes indexes 0 to 11 of one array as
    ''' January to December, and the last row carries only the annual mean temperature in Valore.
    ''' </summary>
    Private Sub CaricaRisultati()
        grdRes.ItemsSource = Nothing
        '
        Dim DRes As New List(Of DclimaticiRes)
        If mCalcolo.DClimatici.pZonaClimatica <> "" Then
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Temperatura media giornaliera dell'aria esterna",
                     .UM = "[°C]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Tmae(0),
                     .Febbraio = mCalcolo.DClimatici.Tmae(1),
                     .Marzo = mCalcolo.DClimatici.Tmae(2),
                     .Aprile = mCalcolo.DClimatici.Tmae(3),
                     .Maggio = mCalcolo.DClimatici.Tmae(4),
                     .Giugno = mCalcolo.DClimatici.Tmae(5),
                     .Luglio = mCalcolo.DClimatici.Tmae(6),
                     .Agosto = mCalcolo.DClimatici.Tmae(7),
                     .Settembre = mCalcolo.DClimatici.Tmae(8),
                     .Ottobre = mCalcolo.DClimatici.Tmae(9),
                     .Novembre = mCalcolo.DClimatici.Tmae(10),
                     .Dicembre = mCalcolo.DClimatici.Tmae(11)
                 })

            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare diffusa, Hdh",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.HdH(0),
                     .Febbraio = mCalcolo.DClimatici.HdH(1),
                     .Marzo = mCalcolo.DClimatici.HdH(2),
                     .Aprile = mCalcolo.DClimatici.HdH(3),
                     .Maggio = mCalcolo.DClimatici.HdH(4),
                     .Giugno = mCalcolo.DClimatici.HdH(5),
                     .Luglio = mCalcolo.DClimatici.HdH(6),
                     .Agosto = mCalcolo.DClimatici.HdH(7),
                     .Settembre = mCalcolo.DClimatici.HdH(8),
                     .Ottobre = mCalcolo.DClimatici.HdH(9),
                     .Novembre = mCalcolo.DClimatici.HdH(10),
                     .Dicembre = mCalcolo.DClimatici.HdH(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare diretta, Hbh",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Hbh(0),
                     .Febbraio = mCalcolo.DClimatici.Hbh(1),
                     .Marzo = mCalcolo.DClimatici.Hbh(2),
                     .Aprile = mCalcolo.DClimatici.Hbh(3),
                     .Maggio = mCalcolo.DClimatici.Hbh(4),
                     .Giugno = mCalcolo.DClimatici.Hbh(5),
                     .Luglio = mCalcolo.DClimatici.Hbh(6),
                     .Agosto = mCalcolo.DClimatici.Hbh(7),
                     .Settembre = mCalcolo.DClimatici.Hbh(8),
                     .Ottobre = mCalcolo.DClimatici.Hbh(9),
                     .Novembre = mCalcolo.DClimatici.Hbh(10),
                     .Dicembre = mCalcolo.DClimatici.Hbh(11)
                 })

            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare su superficie orizzontale, Hor",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Hor(0),
                     .Febbraio = mCalcolo.DClimatici.Hor(1),
                     .Marzo = mCalcolo.DClimatici.Hor(2),
                     .Aprile = mCalcolo.DClimatici.Hor(3),
                     .Maggio = mCalcolo.DClimatici.Hor(4),
                     .Giugno = mCalcolo.DClimatici.Hor(5),
                     .Luglio = mCalcolo.DClimatici.Hor(6),
                     .Agosto = mCalcolo.DClimatici.Hor(7),
                     .Settembre = mCalcolo.DClimatici.Hor(8),
                     .Ottobre = mCalcolo.DClimatici.Hor(9),
                     .Novembre = mCalcolo.DClimatici.Hor(10),
                     .Dicembre = mCalcolo.DClimatici.Hor(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare su superficie verticale, S ",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Hs(0),
                     .Febbraio = mCalcolo.DClimatici.Hs(1),
                     .Marzo = mCalcolo.DClimatici.Hs(2),
                     .Aprile = mCalcolo.DClimatici.Hs(3),
                     .Maggio = mCalcolo.DClimatici.Hs(4),
                     .Giugno = mCalcolo.DClimatici.Hs(5),
                     .Luglio = mCalcolo.DClimatici.Hs(6),
                     .Agosto = mCalcolo.DClimatici.Hs(7),
                     .Settembre = mCalcolo.DClimatici.Hs(8),
                     .Ottobre = mCalcolo.DClimatici.Hs(9),
                     .Novembre = mCalcolo.DClimatici.Hs(10),
                     .Dicembre = mCalcolo.DClimatici.Hs(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare su superficie verticale, SO - SE ",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Hsose(0),
                     .Febbraio = mCalcolo.DClimatici.Hsose(1),
                     .Marzo = mCalcolo.DClimatici.Hsose(2),
                     .Aprile = mCalcolo.DClimatici.Hsose(3),
                     .Maggio = mCalcolo.DClimatici.Hsose(4),
                     .Giugno = mCalcolo.DClimatici.Hsose(5),
                     .Luglio = mCalcolo.DClimatici.Hsose(6),
                     .Agosto = mCalcolo.DClimatici.Hsose(7),
                     .Settembre = mCalcolo.DClimatici.Hsose(8),
                     .Ottobre = mCalcolo.DClimatici.Hsose(9),
                     .Novembre = mCalcolo.DClimatici.Hsose(10),
                     .Dicembre = mCalcolo.DClimatici.Hsose(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare su superficie verticale, E - O ",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Heo(0),
                     .Febbraio = mCalcolo.DClimatici.Heo(1),
                     .Marzo = mCalcolo.DClimatici.Heo(2),
                     .Aprile = mCalcolo.DClimatici.Heo(3),
                     .Maggio = mCalcolo.DClimatici.Heo(4),
                     .Giugno = mCalcolo.DClimatici.Heo(5),
                     .Luglio = mCalcolo.DClimatici.Heo(6),
                     .Agosto = mCalcolo.DClimatici.Heo(7),
                     .Settembre = mCalcolo.DClimatici.Heo(8),
                     .Ottobre = mCalcolo.DClimatici.Heo(9),
                     .Novembre = mCalcolo.DClimatici.Heo(10),
                     .Dicembre = mCalcolo.DClimatici.Heo(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare su superficie verticale, NO - NE ",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Hnone(0),
                     .Febbraio = mCalcolo.DClimatici.Hnone(1),
                     .Marzo = mCalcolo.DClimatici.Hnone(2),
                     .Aprile = mCalcolo.DClimatici.Hnone(3),
                     .Maggio = mCalcolo.DClimatici.Hnone(4),
                     .Giugno = mCalcolo.DClimatici.Hnone(5),
                     .Luglio = mCalcolo.DClimatici.Hnone(6),
                     .Agosto = mCalcolo.DClimatici.Hnone(7),
                     .Settembre = mCalcolo.DClimatici.Hnone(8),
                     .Ottobre = mCalcolo.DClimatici.Hnone(9),
                     .Novembre = mCalcolo.DClimatici.Hnone(10),
                     .Dicembre = mCalcolo.DClimatici.Hnone(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Irradiazione solare su superficie verticale, N ",
                     .UM = "[MJ/m²]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Hn(0),
                     .Febbraio = mCalcolo.DClimatici.Hn(1),
                     .Marzo = mCalcolo.DClimatici.Hn(2),
                     .Aprile = mCalcolo.DClimatici.Hn(3),
                     .Maggio = mCalcolo.DClimatici.Hn(4),
                     .Giugno = mCalcolo.DClimatici.Hn(5),
                     .Luglio = mCalcolo.DClimatici.Hn(6),
                     .Agosto = mCalcolo.DClimatici.Hn(7),
                     .Settembre = mCalcolo.DClimatici.Hn(8),
                     .Ottobre = mCalcolo.DClimatici.Hn(9),
                     .Novembre = mCalcolo.DClimatici.Hn(10),
                     .Dicembre = mCalcolo.DClimatici.Hn(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Pressione parziale del vapore d'acqua nell'aria esterna",
                     .UM = "[Pa]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Pve(0),
                     .Febbraio = mCalcolo.DClimatici.Pve(1),
                     .Marzo = mCalcolo.DClimatici.Pve(2),
                     .Aprile = mCalcolo.DClimatici.Pve(3),
                     .Maggio = mCalcolo.DClimatici.Pve(4),
                     .Giugno = mCalcolo.DClimatici.Pve(5),
                     .Luglio = mCalcolo.DClimatici.Pve(6),
                     .Agosto = mCalcolo.DClimatici.Pve(7),
                     .Settembre = mCalcolo.DClimatici.Pve(8),
                     .Ottobre = mCalcolo.DClimatici.Pve(9),
                     .Novembre = mCalcolo.DClimatici.Pve(10),
                     .Dicembre = mCalcolo.DClimatici.Pve(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Umidità relativa dell'aria esterna, SO - SE ",
                     .UM = "[%]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.Ur(0),
                     .Febbraio = mCalcolo.DClimatici.Ur(1),
                     .Marzo = mCalcolo.DClimatici.Ur(2),
                     .Aprile = mCalcolo.DClimatici.Ur(3),
                     .Maggio = mCalcolo.DClimatici.Ur(4),
                     .Giugno = mCalcolo.DClimatici.Ur(5),
                     .Luglio = mCalcolo.DClimatici.Ur(6),
                     .Agosto = mCalcolo.DClimatici.Ur(7),
                     .Settembre = mCalcolo.DClimatici.Ur(8),
                     .Ottobre = mCalcolo.DClimatici.Ur(9),
                     .Novembre = mCalcolo.DClimatici.Ur(10),
                     .Dicembre = mCalcolo.DClimatici.Ur(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Gradi giorno di riscaldamento con T=20°C",
                     .UM = "[°C x d]",
                     .Valore = "",
                     .Gennaio = mCalcolo.DClimatici.GradiGiornoMese(0),
                     .Febbraio = mCalcolo.DClimatici.GradiGiornoMese(1),
                     .Marzo = mCalcolo.DClimatici.GradiGiornoMese(2),
                     .Aprile = mCalcolo.DClimatici.GradiGiornoMese(3),
                     .Maggio = mCalcolo.DClimatici.GradiGiornoMese(4),
                     .Giugno = mCalcolo.DClimatici.GradiGiornoMese(5),
                     .Luglio = mCalcolo.DClimatici.GradiGiornoMese(6),
                     .Agosto = mCalcolo.DClimatici.GradiGiornoMese(7),
                     .Settembre = mCalcolo.DClimatici.GradiGiornoMese(8),
                     .Ottobre = mCalcolo.DClimatici.GradiGiornoMese(9),
                     .Novembre = mCalcolo.DClimatici.GradiGiornoMese(10),
                     .Dicembre = mCalcolo.DClimatici.GradiGiornoMese(11)
                 })
            DRes.Add(New DclimaticiRes With {
                     .Nome = "Temperatura esterna media annuale",
                     .UM = "[°C]",
                     .Valore = mCalcolo.DClimatici.temperaturaEsternaMediaAnnuale
                 })

            grdRes.ItemsSource = DRes
            '
            lblValoreIrr.Content = mControllo.Irradianza
            ' The irradiance icon turns green above 290 and yellow at 290 or below, e.g. 300 is
            ' green and 290 yellow.
            If mControllo.Irradianza > 290 Then
                icoIrradianza.Foreground = New SolidColorBrush(Color.FromRgb(17, 220, 17))
            Else
                icoIrradianza.Foreground = New SolidColorBrush(Color.FromRgb(245, 245, 23))
            End If

        End If


    End Sub
    ''' <summary>
    ''' Loads one municipality into the editor through three lookups: its list row by code in z4,
    ''' whose z13 gives the province; its row in the statistical classification file by z1; and the
    ''' province row by z1 in the prospetto 5 file. Without a classification row nothing is loaded
    ''' and the panel stays open. A missing province only raises a warning, and the editor is still
    ''' called with Nothing as the province node.
    ''' </summary>
    Private Sub CaricaDatiDaISTAT(dcli As DClimaticiLista)
        Dim ncl As New Chilkat.Xml
        Dim el As Chilkat.Xml = mFunctionXml.xmlCodiciISTAT.SearchForAttribute(mFunctionXml.xmlCodiciISTAT, "row", "z4", dcli.CodiceISTAT)
        If el IsNot Nothing Then
            Dim provincia As String = el.GetAttrValue("z13")
            ncl.LoadXmlFile(PercorsoDatiClimatici & "\classificazioni_statistiche_comuni.xml.")
            Dim nodoclas As Chilkat.Xml = ncl.SearchForAttribute(ncl, "row", "z1", dcli.CodiceISTAT)
            If nodoclas IsNot Nothing Then
                ncl.LoadXmlFile(PercorsoDatiClimatici & "\p1-prospetto5.xml.")
                Dim nodoprov As Chilkat.Xml = ncl.SearchForAttribute(ncl, "row", "z1", provincia)
                If nodoprov Is Nothing Then
                    '
                    ucMsg.NuovoMessaggio(MsgType.Warning, "Attenzione: La provincia di " & el.GetAttrValue("z13") & " non è presente nelle province del prospetto 5 della UNI 10349")
                End If
                ucDcli.LeggiDatiClimatici(el, nodoclas, nodoprov)
                GridCerca.Visibility = Visibility.Hidden
            End If
        End If

    End Sub

    ''' <summary>
    ''' Finds the saved favourite whose GUID attribute matches the row by scanning the children in
    ''' order, then lets the editor read its tables and closes the panel.
    ''' </summary>
    Private Sub CaricaDatiDaPreferiti(dcli As DClimPref)
        Dim guid$ = dcli.GUID
        Dim el As Chilkat.Xml = mFunctionXml.xmlDatiClimatici.FirstChild
        If el IsNot Nothing Then
            While el IsNot Nothing
                If el.GetAttrValue("GUID") = guid Then Exit While
                el = el.NextSibling
            End While
        End If
        ucDcli.LeggiDatiClimaticiDaTabelle(el)
        '
        GridPreferiti.Visibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Converts a position on the tile grid to longitude (X) and latitude (Y). The 256-pixel cell
    ''' under the mouse gives the image index row * 4 + column. That image's Tag supplies its tile
    ''' column, row and zoom, and the pixel offset inside the tile is added as a fraction before
    ''' TileToWorldPos. Any exception, an index past the last image, or a zero column, row or zoom
    ''' returns the point (0, 0).
    ''' </summary>
    Private Function MouseCoordinates(mousePosition As Point) As Point
        Dim xcol As Double = 0
        Dim yrow As Double = 0
        Dim zlevel As Integer = 0

        Dim mc As New Point
        mc.X = 0
        mc.Y = 0

        ' Example: the mouse at (600, 300) is column 2, row 1, so image 6; with tile column 8700
        ' the fractional column becomes 8700 + 88/255.
        Dim ColMouse% = Convert.ToInt32(Math.Floor(mousePosition.X / 256))
        Dim RowMouse% = Convert.ToInt32(Math.Floor(mousePosition.Y / 256))
        Try

            Dim idx% = RowMouse * 4 + ColMouse
            If idx <= GrdMap.FindChildren(Of Image)(False).ToList().Count - 1 Then

                Dim newDoc As New System.Xml.XmlDocument()
                newDoc.LoadXml(GrdMap.FindChildren(Of Image)(False).ToList()(idx).Tag.ToString())

                Dim node As System.Xml.XmlNode = newDoc.SelectSingleNode("//X")
                If node IsNot Nothing Then
                    xcol = Convert.ToInt32(node.InnerText)
                End If
                '
                node = newDoc.SelectSingleNode("//Y")
                If node IsNot Nothing Then
                    yrow = Convert.ToInt32(node.InnerText)
                End If
                node = newDoc.SelectSingleNode("//zoom")
                If node IsNot Nothing Then
                    zlevel = Convert.ToInt32(node.InnerText)
                End If
            End If
            If xcol > 0 AndAlso yrow > 0 AndAlso zlevel > 0 Then
                '
                xcol += (mousePosition.X Mod 256) / 255
                yrow += (mousePosition.Y Mod 256) / 255

                mc = TileToWorldPos(xcol, yrow, zlevel)
            End If


        Catch

        End Try

        Return mc

    End Function

    ''' <summary>
    ''' Converts fractional tile coordinates to degrees with the Web Mercator tile formula, rounded
    ''' to six decimals; X is longitude, Y latitude. Example at zoom 1: tile (1, 1) gives (0, 0),
    ''' and tile (0, 0) gives longitude -180 and latitude about 85.051129.
    ''' </summary>
    Public Function TileToWorldPos(tile_x As Double, tile_y As Double, zoom As Integer) As Point
        Dim n As Double = Math.PI - 2.0 * Math.PI * tile_y / Math.Pow(2, zoom)
        Dim nLon As Double = tile_x / Math.Pow(2, zoom) * 360.0 - 180.0
        Dim nLat As Double = 180.0 / Math.PI * Math.Atan(Math.Sinh(n))
        Return New Point(Math.Round(nLon, 6), Math.Round(nLat, 6))
    End Function

    ''' <summary>
    ''' Puts the geocoding panel back to its idle state: a single placeholder with key "0" that
    ''' CboLuogo_SelectionChanged ignores, a hidden map and tooltip, an inactive spinner and a
    ''' transparent coordinate marker. It is also the fallback for every failed or empty search.
    ''' </summary>
    Private Sub ResetPage()


        CboLuogo.Items.Clear()
        CboLuogo.SelectedValuePath = "Key"
        CboLuogo.DisplayMemberPath = "Value"
        CboLuogo.Items.Add(New KeyValuePair(Of String, String)("0", "Nessun risultato disponibile"))
        CboLuogo.SelectedIndex = 0
        TxtAddress.Focus()
        progress1.Visibility = Visibility.Visible
        progress1.IsActive = False
        borderMap.Visibility = Visibility.Hidden
        toolTipCoordinates.Visibility = Visibility.Hidden
        rectCoordinates.Fill = New SolidColorBrush(Color.FromArgb(0, 0, 0, 0))
    End Sub

    ''' <summary>
    ''' Geocodes TxtAddress with the OpenStreetMap Nominatim search, asking for XML with address
    ''' details and only Italian results. While the request runs, the button is disabled and the
    ''' combo shows a waiting entry. Each place element of the answer becomes a combo item keyed by
    ''' place_id with its display name. HTTP errors, unparsable XML, other exceptions and an empty
    ''' answer all end in ResetPage. The button and spinner are restored on every path except an
    ''' empty address, which returns at once.
    ''' </summary>
    Private Async Function QueryOSM() As Task(Of Task)
        If doc.NumChildren > 0 Then doc.RemoveAllChildren()
        Dim indirizzo As String = TxtAddress.Text.Trim()
        If indirizzo.Length = 0 Then Return Nothing
        '
        BtnGeocodifica.IsEnabled = False
        indirizzo = WebUtility.UrlEncode(indirizzo)
        indirizzo = indirizzo.Replace("%20", "+")
        ' The combo is cleared first; the SelectionChanged raised by the clearing sees an empty
        ' list and does nothing.
        CboLuogo.Items.Clear()
        CboLuogo.Items.Add(New KeyValuePair(Of String, String)("0", "Sto interrogando il server ..."))
        CboLuogo.SelectedIndex = 0
        progress1.IsActive = True
        '
        Dim handler As New HttpClientHandler() With {
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }
        Using client As New HttpClient(handler)
            Try
                Dim url As String = String.Format("https://nominatim.openstreetmap.org/search?q={0}&format=xml&polygon=1&addressdetails=1&countrycodes=it", indirizzo)
                client.DefaultRequestHeaders.Add("Accept", "text/html,text/xml,application/xhtml+xml,application/xml,text/plain")
                client.DefaultRequestHeaders.Add("User-Agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
                client.DefaultRequestHeaders.Add("Referer", "http://www.microsoft.com")
                ' Sets the process-wide security protocol to TLS 1.2 before the HTTPS request.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                Try
                    Dim response As HttpResponseMessage = Await client.GetAsync(url)
                    ' A non-success status throws HttpRequestException and so resets the page.
                    response.EnsureSuccessStatusCode()
                    Dim risposta As String = Await response.Content.ReadAsStringAsync()
                    Try
                        doc.LoadXml(risposta)
                        CboLuogo.Items.Clear()
                        If doc.NumChildren > 0 Then
                            Dim place As Chilkat.Xml = mFunctionXml.XMLPointerToPath(doc, "place")
                            While place IsNot Nothing
                                CboLuogo.Items.Add(New KeyValuePair(Of String, String)(place.GetAttrValue("place_id"), place.GetAttrValue("display_name")))
                                place = place.NextSibling
                            End While
                            ' Selecting index 0 raises SelectionChanged, which looks the place up
                            ' in doc and draws the map.
                            CboLuogo.SelectedIndex = 0
                        End If
                    Catch ex As XmlException
                        ResetPage()
                    End Try
                    ' A response without place elements leaves the combo empty, and ResetPage
                    ' restores the placeholder.
                    If CboLuogo.Items.Count = 0 Then ResetPage()
                Catch ex As HttpRequestException
                    ResetPage()
                End Try
            Catch ex As Exception
                ResetPage()
            End Try
        End Using
        handler.Dispose()
        progress1.IsActive = False
        BtnGeocodifica.IsEnabled = True
    End Function

    ''' <summary>
    ''' Centres the tile block on a point. It finds the tile that contains the point and the point's
    ''' pixel offset inside it (0 to 255). It then picks the block's first column and row so the
    ''' point lands near the middle: 2 columns left of that tile if the offset is in the left half,
    ''' 1 otherwise, and 1 row up if in the upper half, 0 otherwise. After all tiles are queued, the
    ''' marker is placed and the viewer scrolled to it.
    ''' </summary>
    Private Sub SetMap(longitudine As Double, latitudine As Double, zoom As Integer)

#Disable Warning BC42105 ' Expression doesn't return a value to all code paths
        'Funzione che centra la mappa sulle coordinate selezionate
        progress1.IsActive = True
        BtnMapPlus.IsEnabled = True
        BtnMapMinus.IsEnabled = True
        Dim tilepos = WorldToTilePos(longitudine, latitudine, zoom)
        Dim tilecoords = TileToWorldPos(tilepos.X, tilepos.Y, zoom)

        Dim tilepos2 = TileToWorldPos(tilepos.X + 1, tilepos.Y + 1, zoom)

        Dim ws As Double = Math.Abs(tilecoords.X - longitudine)
        Dim wss As Double = Math.Abs(tilecoords.X - tilepos2.X)

        ' x is the pixel offset from the tile's west edge, the point's share of the tile's
        ' longitude span scaled to 255. Example: a point 40% across the tile gives x = 102.
        Dim x As Integer = Math.Truncate(ws * 255 / wss)

        Dim h As Double = Math.Abs(tilecoords.Y - latitudine)
        wss = Math.Abs(tilecoords.Y - tilepos2.Y)

        Dim y As Integer = Math.Truncate(h * 255 / wss)

        ' Example: x = 102 gives startcol = tile - 2, so the point's tile is the third of four and
        ' the point sits at pixel 512 + 102 = 614 of 1024; x = 200 gives tile - 1 and pixel 256 +
        ' 200 = 456.
        Dim startcol% = CInt(tilepos.X) - If(x < 127, 2, 1)
        Dim startrow% = CInt(tilepos.Y) - If(y < 127, 1, 0)

        Dim c% = 0
        Dim r% = 0
        Dim fromcol% = startcol
        Dim fromrow% = startrow
        '
        Dim ListOfActions = New List(Of Action)

        ' Children are taken in order and filled four per row from startcol and startrow, so a
        ' child's index equals row * 4 + column, the order that MouseCoordinates, GetTileData and
        ' the shift routines rely on. Each iteration declares its own col and row, so every queued
        ' action keeps its own tile.
        For Each child As Image In GrdMap.Children
            Dim col As Integer = fromcol + c
            Dim row As Integer = fromrow + r
            '
            ListOfActions.Add(Sub()
                                  DownloadImage(zoom, col, row, child)
                              End Sub)
            ' Interlocked.Increment serves only to add 1 to c; after the fourth image c wraps to 0
            ' and the next row begins.
            If Interlocked.Increment(c) > 3 Then
                r += 1
                c = 0
            End If
        Next

        ' Then:
        Dim listOfTasks = New List(Of Task)

        For Each action In ListOfActions

            ' So, now since the captured loop variable is the action
            ' Do not refer to the loop variable in the lambda, use a secondary variable
            '
            Dim action1 = action
            ' Each download task runs on the UI scheduler because DownloadImage sets properties of
            ' the Image controls.
            listOfTasks.Add(
                Task.Factory.StartNew(
                    Sub()
                        action1.Invoke()
                    End Sub,
                    CancellationToken.None,
                    TaskCreationOptions.None,
                    TaskScheduler.FromCurrentSynchronizationContext()
                )
            )

        Next action

        ' When all tile tasks have finished, the pointer is set from the current coordinates and,
        ' where a scrollbar is shown, the viewer is scrolled so the pointer sits half a viewport
        ' from the top or left edge.
        Task.Factory.ContinueWhenAll(listOfTasks.ToArray(),
                                     Function(completedTasks) Nothing
                                     ).ContinueWith(Function(completedTasks)
                                                        SetAbsCursorPosition(currentLongitude, currentLatitude, currentZoomLevel)
                                                        If vpMap.ComputedVerticalScrollBarVisibility = Visibility.Visible _
                                                            Then vpMap.ScrollToVerticalOffset(vbPointer.Margin.Top - vpMap.ViewportHeight / 2)
                                                        '
                                                        If vpMap.ComputedHorizontalScrollBarVisibility = Visibility.Visible _
                                                            Then vpMap.ScrollToHorizontalOffset(vbPointer.Margin.Left - vpMap.ViewportWidth / 2)
                                                        '
                                                        progress1.IsActive = False
                                                    End Function,
                                                    TaskScheduler.FromCurrentSynchronizationContext()
                                                    )
#Enable Warning BC42105 ' Expression doesn't return a value to all code paths
    End Sub


    ''' <summary>
    ''' Positions the marker from coordinates by linear interpolation between the block's corners.
    ''' The north-west corner comes from image 0, and the south-east corner is the tile one column
    ''' and one row past image 7. A point outside that box hides the marker. The share across is
    ''' scaled to 1024 pixels horizontally and 512 vertically, and the offsets move the marker so
    ''' its tip, not its corner, is at the point.
    ''' </summary>
    Private Sub SetAbsCursorPosition(longitudine As Double, latitudine As Double, zoom As Integer)

        Dim list = GrdMap.FindChildren(Of Image)(False).ToList
        '
        Dim x0 As Integer = 0
        Dim y0 As Integer = 0
        Dim zoom0 As Integer = 0
        GetTileData(0, x0, y0, zoom0)
        '
        Dim x1 As Integer = 0
        Dim y1 As Integer = 0
        Dim zoom1 As Integer = 0
        GetTileData(7, x1, y1, zoom1)
        '
        Dim tilecoords = TileToWorldPos(x0, y0, zoom0)
        Dim tilecoordsnext = TileToWorldPos(x1 + 1, y1 + 1, zoom1)
        '
        If longitudine < tilecoords.X OrElse longitudine > tilecoordsnext.X Then
            vbPointer.Visibility = Visibility.Hidden
            Return
        End If
        If latitudine > tilecoords.Y OrElse latitudine < tilecoordsnext.Y Then
            vbPointer.Visibility = Visibility.Hidden
            Return
        End If


        Dim wox As Double = Math.Abs(tilecoords.X - longitudine)
        Dim wo2x As Double = Math.Abs(tilecoords.X - tilecoordsnext.X)

        ' Example: a longitude exactly halfway across gives 512, minus half the marker width and 3
        ' more pixels.
        Dim absx As Integer = CInt(Math.Truncate(wox / wo2x * 256 * 4)) - CInt(vbPointer.Width) \ 2 - 3

        Dim wox1 As Double = Math.Abs(tilecoords.Y - latitudine)
        wo2x = Math.Abs(tilecoords.Y - tilecoordsnext.Y)
        Dim absy As Integer = CInt(Math.Truncate(wox1 / wo2x * 256 * 2)) - CInt(vbPointer.Height) + 8
        vbPointer.Margin = New Thickness(absx, absy, 0, 0)
        vbPointer.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Reads the tile column, row and zoom that DownloadImage wrote into the Tag of the image at
    ''' idx. An empty Tag, as MoveY leaves while a row is being replaced, or a missing element
    ''' leaves the matching ByRef argument unchanged.
    ''' </summary>
    Private Sub GetTileData(idx%, ByRef x%, ByRef y%, ByRef z%)

        If GrdMap.FindChildren(Of Image)(False).ToList()(idx).Tag.ToString() <> String.Empty Then
            Dim newDoc As New System.Xml.XmlDocument()
            newDoc.LoadXml(GrdMap.FindChildren(Of Image)(False).ToList()(idx).Tag.ToString())
            '
            Dim node As System.Xml.XmlNode = newDoc.SelectSingleNode("//X")
            If node IsNot Nothing Then
                x = Convert.ToInt32(node.InnerText)
            End If
            '
            node = newDoc.SelectSingleNode("//Y")
            If node IsNot Nothing Then
                y = Convert.ToInt32(node.InnerText)
            End If
            node = newDoc.SelectSingleNode("//zoom")
            If node IsNot Nothing Then
                z = Convert.ToInt32(node.InnerText)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Inverse of TileToWorldPos, floored to whole tiles: the column and row of the tile containing
    ''' a point at the given zoom. Example at zoom 1: longitude 0 and latitude 0 give (1, 1), and
    ''' longitude -180 gives column 0.
    ''' </summary>
    Private Function WorldToTilePos(ByVal lon As Double, ByVal lat As Double, ByVal zoom As Integer) As Point

        Return New Point With {
            .X = CInt(Math.Truncate(Math.Floor((lon + 180) / 360 * (1L << zoom)))),
            .Y = CInt(Math.Truncate(Math.Floor((1 - Math.Log(Math.Tan(lat * Math.PI / 180) + 1 / Math.Cos(lat * Math.PI / 180)) / Math.PI) / 2 * (1L << zoom))))}

    End Function
    '
    Private Sub DownloadImage(zoom As Integer, bcol As Integer, brow As Integer, control As Image)
        ' Builds the OpenStreetMap tile address from zoom, column and row, and loads the tile into
        ' the given image at 256 by 256 pixels. It then records the tile's position in the image's
        ' Tag as a small XML text that GetTileData and MouseCoordinates read back. The Tag is
        ' written right after the source is set, whether or not the bitmap has finished loading.
        Dim url = String.Format("https://tile.openstreetmap.org/{0}/{1}/{2}.png", zoom, bcol, brow)

        ' Load the images in bitmap object.
        Dim bitmap1 = New BitmapImage()
        bitmap1.BeginInit()
        bitmap1.UriSource = New Uri(url)
        bitmap1.CacheOption = BitmapCacheOption.Default
        bitmap1.DecodePixelHeight = 256
        bitmap1.DecodePixelWidth = 256
        bitmap1.EndInit()

        ' Load the map image into the image control.
        control.Source = bitmap1

        'memorizziamo i dati relativi alle coordinate nel tag
        '<root><X>123</X><Y>456</Y><zoom>17</zoom></root>
        Dim xmlnode As New XmlDocument
        Dim root = xmlnode.CreateElement("root")
        Dim e = xmlnode.CreateElement("X")
        e.InnerText = bcol.ToString
        root.AppendChild(e)
        e = xmlnode.CreateElement("Y")
        e.InnerText = brow.ToString
        root.AppendChild(e)
        e = xmlnode.CreateElement("zoom")
        e.InnerText = zoom.ToString
        root.AppendChild(e)
        '
        xmlnode.AppendChild(root)
        control.Tag = xmlnode.InnerXml.ToString
    End Sub

    ''' <summary>
    ''' Shifts the block by one tile column, working on each row start (every fourth image). A
    ''' positive direction copies each bitmap and Tag one slot left and downloads the next column
    ''' east into the last slot. A negative direction copies one slot right and downloads the column
    ''' west into the first. The new column comes from the slot that was not overwritten. Example: a
    ''' row of columns 10, 11, 12, 13 with direction 1 becomes 11, 12, 13, then 14 in the last slot.
    ''' </summary>
    Private Sub MoveX(direzione As Integer)
        If direzione <> 0 Then
            Dim inc% = If(direzione > 0, 1, -1)
            ' Then:
            Dim listOfTasks = New List(Of Task)

            Dim idx As Integer = 0
            Dim x0 As Integer = 0
            Dim y As Integer = 0
            Dim zoom0 As Integer = 0
            Dim controls = GrdMap.FindChildren(Of Image)(False).ToArray
            For Each child As Image In controls
                If idx Mod 4 = 0 Then
                    If inc > 0 Then
                        For i = idx + 1 To idx + 4 - 1
                            controls(i - 1).Source = controls(i).Source
                            controls(i - 1).Tag = controls(i).Tag
                        Next
                        GetTileData(idx + 4 - 1, x0, y, zoom0)
                        x0 += 1
                        ' Local copies are taken so each queued download keeps this row's values
                        ' rather than those of a later row.
                        Dim localzoom0 As Integer = zoom0
                        Dim localx0 As Integer = x0
                        Dim localy As Integer = y
                        Dim localctrl = controls(idx + 4 - 1)
                        listOfTasks.Add(Task.Factory.StartNew(
                                Sub()
                                    DownloadImage(localzoom0, localx0, localy, localctrl)
                                End Sub,
                                CancellationToken.None,
                                TaskCreationOptions.DenyChildAttach,
                                TaskScheduler.FromCurrentSynchronizationContext()
                            )
                        )
                    ElseIf inc < 0 Then
                        For i = idx + 4 - 1 To idx + 1 Step -1
                            controls(i).Source = controls(i - 1).Source
                            controls(i).Tag = controls(i - 1).Tag
                        Next
                        GetTileData(idx, x0, y, zoom0)
                        x0 -= 1
                        Dim localzoom0 As Integer = zoom0
                        Dim localx0 As Integer = x0
                        Dim localy As Integer = y
                        Dim localctrl = controls(idx)

                        listOfTasks.Add(Task.Factory.StartNew(
                                                    Sub()
                                                        DownloadImage(localzoom0, localx0, localy, localctrl)
                                                    End Sub,
                                                    CancellationToken.None,
                                                    TaskCreationOptions.DenyChildAttach,
                                                    TaskScheduler.FromCurrentSynchronizationContext()
                                                )
                                )
                    End If
                End If

                idx += 1
            Next
            ' Once the new tiles are queued, the pointer is placed again from the current
            ' coordinates and the spinner stopped.
            Task.Factory.ContinueWhenAll(listOfTasks.ToArray(),
                                     Function(completedTasks)
                                         SetAbsCursorPosition(currentLongitude, currentLatitude, currentZoomLevel)
                                         progress1.IsActive = False
                                     End Function,
                                     CancellationToken.None,
                                     TaskContinuationOptions.DenyChildAttach,
                                     TaskScheduler.FromCurrentSynchronizationContext()
                                     )


        End If

    End Sub

    ''' <summary>
    ''' Shifts the block by one tile row in the two-row layout. A positive direction copies the
    ''' lower row into the upper one and downloads the row to the south into slots 4 to 7. A
    ''' negative direction copies the upper row into the lower one and downloads the row to the
    ''' north into slots 0 to 3. The new row takes its column and row from image 0 after the copy,
    ''' with the four new tiles at columns x0 to x0 + 3. Example: rows 20 and 21 with direction 1
    ''' become 21 and a new row 22.
    ''' </summary>
    Private Sub MoveY(direzione As Integer)
        If direzione <> 0 Then
            Dim inc% = If(direzione > 0, 1, -1)
            Dim controls = GrdMap.FindChildren(Of Image)(False).ToArray
            Dim currentx As Integer = 0

            Dim x0 As Integer = 0
            Dim y As Integer = 0
            Dim zoom0 As Integer = 0
            Dim i As Integer = 0
            Dim j As Integer = 0

            progress1.IsActive = True
            If inc > 0 Then
                For irow As Integer = 0 To 0
                    For i = irow * 4 To irow * 4 + 3
                        controls(i).Source = controls(i + 4).Source
                        controls(i).Tag = controls(i + 4).Tag
                    Next
                Next
                currentx = 0
                GetTileData(currentx, x0, y, zoom0)
                y += 1
                i = currentx + 4
                j = i + 4
            ElseIf inc < 0 Then
                For irow As Integer = 0 To 0
                    For i = irow * 4 To irow * 4 + 3
                        controls(i + 4).Source = controls(i).Source
                        controls(i + 4).Tag = controls(i).Tag
                    Next
                Next
                currentx = 0
                GetTileData(currentx, x0, y, zoom0)
                y -= 1
                i = currentx
                j = i + 4
            End If
            ' Then:
            Dim listOfTasks = New List(Of Task)

            For idx = i To j - 1

                Dim localzoom0 As Integer = zoom0
                Dim localx0 As Integer = x0
                Dim localy As Integer = y
                Dim localctrl = controls(idx)

                ' The slot is emptied first, so its old tile is not shown, and GetTileData skips
                ' its empty Tag until the download writes it again.
                localctrl.SetValue(Image.SourceProperty, Nothing)
                localctrl.Tag = String.Empty
                x0 += 1
                listOfTasks.Add(
                        Task.Factory.StartNew(
                        Sub()
                            DownloadImage(localzoom0, localx0, localy, localctrl)
                        End Sub,
                                              CancellationToken.None,
                                              TaskCreationOptions.DenyChildAttach,
                                              TaskScheduler.FromCurrentSynchronizationContext()
                                                                    )
                            )
            Next idx
            Task.Factory.ContinueWhenAll(listOfTasks.ToArray(),
                                     Function(completedTasks)
                                         SetAbsCursorPosition(currentLongitude, currentLatitude, currentZoomLevel)
                                         progress1.IsActive = False
                                     End Function,
                                     CancellationToken.None,
                                     TaskContinuationOptions.DenyChildAttach,
                                     TaskScheduler.FromCurrentSynchronizationContext()
                                )


        End If


    End Sub
    '
    Public Sub Applica()

        ' Applica, Azzera and Salva forward to the embedded editor.
        ucDcli.Applica()
        '
    End Sub
    '
    Public Sub Azzera()

        ucDcli.Azzera()
        '
    End Sub
    Public Sub Salva()

        ucDcli.Salva()
        '
    End Sub
End Class
