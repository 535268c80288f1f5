' Shows hourly cooling-load results for a building read from the Chilkat XML in xmlCarrierPrj.
' caricaEdifici builds a four-level tree (building, zones, rooms, elements) from the Impianto
' node. Selecting a tree item finds the matching XML node by its guid attribute through
' getElementoSelezionato, and caricaDatiOrari then fills a 24-row grid of cResCarrier rows, one
' per hour, with the peak hour highlighted. tipoTvwSelezionato is set by the selection handler
' before caricaDatiOrari reads it, and it decides which values and columns appear. Stampa exports
' whatever the grid currently shows to a PDF file. With Option Compare Text, every string
' comparison below ignores case, including the guid matches and the type-name cases in the
' selection handler.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Input
Imports C1.WPF.FlexGrid
Imports C1.WPF.Pdf

''' <summary>
''' User control whose tree and grid are rebuilt from the global project XML each time it loads or
''' caricaEdifici is called.
''' </summary>
Public Class ucRisultCarrier
    Public xmlEdifici As New Chilkat.Xml
    ''' <summary>
    ''' Backing list for the tree; it holds at most one building, because only the single Impianto
    ''' node is read.
    ''' </summary>
    Private elencoEdifici As New ObservableCollection(Of EdificioFabbricato)
    ''' <summary>
    ''' Grid source, replaced by a fresh 24-row list on every selection so that rows from an earlier
    ''' node never mix with new ones.
    ''' </summary>
    Private lstCarichi As New ObservableCollection(Of cResCarrier)
    ''' <summary>
    ''' Level of the selected tree item; nullo means no recognised item, and in that case the grid
    ''' stays hidden.
    ''' </summary>
    Public Enum tipoSelTvw
        nullo
        edificio
        zona
        ambiente
        elemento
    End Enum
    ''' <summary>
    ''' Written by the selection handler and read by caricaDatiOrari, so it must be set before the
    ''' grid is filled.
    ''' </summary>
    Private tipoTvwSelezionato As tipoSelTvw = tipoSelTvw.nullo

    Private Sub ucRisultCarrier_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Forces Italian culture on the UI thread so that numbers parsed and formatted here use
        ' the comma as the decimal separator.
        Thread.CurrentThread.CurrentUICulture = New CultureInfo("it-IT")
        Thread.CurrentThread.CurrentCulture = Thread.CurrentThread.CurrentUICulture
        ' WPF bindings take their culture from Language, not from the thread, so this line is what
        ' makes the grid's bound numbers display in Italian format.
        Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        ' Both project documents must already be loaded; otherwise the tree stays empty until
        ' caricaEdifici is called from outside.
        If xmlPrj IsNot Nothing AndAlso xmlCarrierPrj IsNot Nothing Then
            caricaEdifici()
        End If
    End Sub

    Private Sub tvwRisultEdifici_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwRisultEdifici.SelectedItemChanged
        If e.NewValue IsNot Nothing Then
            Dim xnTemp As Chilkat.Xml
            Dim obj As Object
            ' The cases match only when ToString returns the item's full type name, which is what
            ' Object.ToString does by default; any other item falls through to Case Else, which
            ' hides the grid.
            Select Case e.NewValue.ToString
                Case "IXDEZA.EdificioFabbricato"
                    tipoTvwSelezionato = tipoSelTvw.edificio
                    obj = DirectCast(tvwRisultEdifici.SelectedItem, EdificioFabbricato)
                    ' obj is typed Object, so sGuid is read by late binding; for the building its
                    ' guid is never set, but getElementoSelezionato ignores the guid at that level
                    ' anyway.
                    xnTemp = getElementoSelezionato(obj.sGuid, tipoSelTvw.edificio)
                Case "IXDEZA.ZonaFabbricato"
                    tipoTvwSelezionato = tipoSelTvw.zona
                    obj = DirectCast(tvwRisultEdifici.SelectedItem, ZonaFabbricato)
                    xnTemp = getElementoSelezionato(obj.sGuid, tipoSelTvw.zona)
                Case "IXDEZA.AmbienteFabbricato"
                    tipoTvwSelezionato = tipoSelTvw.ambiente
                    obj = DirectCast(tvwRisultEdifici.SelectedItem, AmbienteFabbricato)
                    xnTemp = getElementoSelezionato(obj.sGuid, tipoSelTvw.ambiente)
                Case "IXDEZA.ElementoFabbricato"
                    tipoTvwSelezionato = tipoSelTvw.elemento
                    obj = DirectCast(tvwRisultEdifici.SelectedItem, ElementoFabbricato)
                    xnTemp = getElementoSelezionato(obj.sGuid, tipoSelTvw.elemento)
                Case Else
                    tipoTvwSelezionato = tipoSelTvw.nullo
                    xnTemp = Nothing
            End Select
            ' Runs for every non-null selection, including unrecognised ones; passing Nothing just
            ' leaves the grid cleared and hidden.
            caricaDatiOrari(xnTemp)
        End If
    End Sub
    Private Sub grdRisultati_Loaded(sender As Object, e As RoutedEventArgs) Handles grdRisultati.Loaded
        ' Gives the column headers a taller first row than the default.
        grdRisultati.ColumnHeaders.Rows(0).Height = 50
    End Sub

#Region "Metodo caricaEdifici()"
    ''' <summary>
    ''' Searches the Impianto subtree for the node whose guid attribute equals sGuid, only at the
    ''' depth named by tipo, and returns Nothing when nothing matches or Impianto is missing.
    ''' </summary>
    Private Function getElementoSelezionato(sGuid As String, tipo As tipoSelTvw) As Chilkat.Xml
        Dim xnOut As Chilkat.Xml = Nothing
        Dim xnTmp As Chilkat.Xml = XMLPointerToPath(xmlCarrierPrj, "Impianto")
        Dim xnZona, xnAmb, xnElem, xnElementi As Chilkat.Xml
        If xnTmp IsNot Nothing Then
            Select Case tipo
                ' The building level has no guid to test, so the Impianto node itself is the
                ' result.
                Case tipoSelTvw.edificio
                    xnOut = xnTmp
                Case tipoSelTvw.zona
                    xnElementi = xnTmp.GetChildWithTag("Zone")
                    If xnElementi IsNot Nothing Then
                        xnZona = xnElementi.FirstChild
                        Do Until xnZona Is Nothing
                            ' The comparison ignores case because of Option Compare Text, so
                            ' "AB12" matches "ab12".
                            If xnZona.GetAttrValue("guid") = sGuid Then
                                xnOut = xnZona
                                Exit Do
                            End If
                            xnZona = xnZona.NextSibling
                        Loop
                    End If
                Case tipoSelTvw.ambiente
                    xnElementi = xnTmp.GetChildWithTag("Zone")
                    If xnElementi IsNot Nothing Then
                        xnZona = xnElementi.FirstChild
                        Do Until xnZona Is Nothing
                            ' xnElementi is reused for each zone's Ambienti container; this is
                            ' harmless because the outer loop advances through xnZona.NextSibling
                            ' and not through xnElementi.
                            xnElementi = xnZona.GetChildWithTag("Ambienti")
                            If xnElementi IsNot Nothing Then
                                xnAmb = xnElementi.FirstChild
                                Do Until xnAmb Is Nothing
                                    If xnAmb.GetAttrValue("guid") = sGuid Then
                                        xnOut = xnAmb
                                        ' Exit Do leaves only the innermost loop, so later zones
                                        ' are still scanned; if guids are duplicated, the last
                                        ' match wins.
                                        Exit Do
                                    End If
                                    xnAmb = xnAmb.NextSibling
                                Loop
                            End If
                            xnZona = xnZona.NextSibling
                        Loop
                    End If
                Case tipoSelTvw.elemento
                    xnElementi = xnTmp.GetChildWithTag("Zone")
                    If xnElementi IsNot Nothing Then
                        xnZona = xnElementi.FirstChild
                        Do Until xnZona Is Nothing
                            xnElementi = xnZona.GetChildWithTag("Ambienti")
                            If xnElementi IsNot Nothing Then
                                xnAmb = xnElementi.FirstChild
                                Do Until xnAmb Is Nothing
                                    xnElementi = xnAmb.GetChildWithTag("Elementi")
                                    If xnElementi IsNot Nothing Then
                                        xnElem = xnElementi.FirstChild
                                        Do Until xnElem Is Nothing
                                            ' Elements are matched at the third level, Zone > zone
                                            ' > Ambienti > room > Elementi > element; a node with
                                            ' the same guid at any other depth is never
                                            ' considered.
                                            If xnElem.GetAttrValue("guid") = sGuid Then
                                                xnOut = xnElem
                                                Exit Do
                                            End If
                                            xnElem = xnElem.NextSibling
                                        Loop
                                    End If
                                    xnAmb = xnAmb.NextSibling
                                Loop
                            End If
                            xnZona = xnZona.NextSibling
                        Loop
                    End If
            End Select
        End If
        ' Only local references are cleared here; xnOut is still returned.
        xnZona = Nothing
        xnAmb = Nothing
        xnElem = Nothing
        xnElementi = Nothing
        xnTmp = Nothing
        Return xnOut
    End Function
    ''' <summary>
    ''' Rebuilds the whole tree from xmlCarrierPrj's Impianto child, adding one tree node per zone,
    ''' room and element child, in document order.
    ''' </summary>
    Public Sub caricaEdifici()
        ' The tree is detached from its source before the new collection is built, so it never
        ' shows a half-filled list.
        tvwRisultEdifici.ItemsSource = Nothing

        elencoEdifici = New ObservableCollection(Of EdificioFabbricato)
        'carico il nodo base degli edifici
        Dim xnEdificio, xnTmp, xnZona, xnAmbiente, xnElementi As Chilkat.Xml
        ' A document with no children leaves ItemsSource at Nothing, so the tree is empty.
        If xmlCarrierPrj.NumChildren > 0 Then
            xnEdificio = xmlCarrierPrj.GetChildWithTag("Impianto")
            If xnEdificio IsNot Nothing Then
                ' The building is labelled with its id attribute and gets no sGuid, because
                ' selection at this level does not need one.
                Dim EF As New EdificioFabbricato(xnEdificio.GetAttrValue("id"))
                EF.ColoreV = "Black"
                EF.ImageV = "OfficeBuilding"
                EF.IsExpanded = True
                ' Expanded and selected flags are set before the node is added, so the tree opens
                ' fully on the building.
                EF.IsSelected = True
                EF.Zone = New ObservableCollection(Of ZonaFabbricato)
                'recupero le zone climatiche
                xnTmp = xnEdificio.GetChildWithTag("Zone")
                If xnTmp IsNot Nothing Then
                    xnZona = xnTmp.FirstChild
                    While xnZona IsNot Nothing
                        Dim zf As New ZonaFabbricato(xnZona.GetAttrValue("id"))
                        zf.sGuid = xnZona.GetAttrValue("guid")
                        zf.ImageV = "FloorPlan"
                        zf.ColoreV = "Blue"
                        zf.IsExpanded = True
                        zf.Ambienti = New ObservableCollection(Of AmbienteFabbricato)
                        EF.Zone.Add(zf)
                        ' xnTmp is reused for each nested container; the zone loop still works
                        ' because it advances through xnZona and not through xnTmp.
                        xnTmp = xnZona.GetChildWithTag("Ambienti")
                        If xnTmp IsNot Nothing Then
                            xnAmbiente = xnTmp.FirstChild
                            While xnAmbiente IsNot Nothing
                                Dim af As New AmbienteFabbricato(xnAmbiente.GetAttrValue("id"))
                                af.sGuid = xnAmbiente.GetAttrValue("guid")
                                af.ImageV = "SquareOutline"
                                af.ColoreV = "Orange"
                                af.IsExpanded = True
                                af.Elementi = New ObservableCollection(Of ElementoFabbricato)
                                zf.Ambienti.Add(af)
                                xnTmp = xnAmbiente.GetChildWithTag("Elementi")
                                If xnTmp IsNot Nothing Then
                                    xnElementi = xnTmp.FirstChild
                                    While xnElementi IsNot Nothing
                                        ' Elements take their label from Descrizione, while zones
                                        ' and rooms use id.
                                        Dim ef2 As New ElementoFabbricato(xnElementi.GetAttrValue("Descrizione"))
                                        ef2.sGuid = xnElementi.GetAttrValue("guid")
                                        ef2.ColoreV = "Orange"
                                        af.Elementi.Add(ef2)
                                        xnElementi = xnElementi.NextSibling
                                    End While
                                End If
                                xnAmbiente = xnAmbiente.NextSibling
                            End While
                        End If
                        xnZona = xnZona.NextSibling
                    End While

                End If
                elencoEdifici.Add(EF)
            End If
            ' Assigned even when Impianto is missing, in which case the tree shows an empty list.
            tvwRisultEdifici.ItemsSource = elencoEdifici
        End If
        xnAmbiente = Nothing
        xnElementi = Nothing
        xnEdificio = Nothing
        xnTmp = Nothing
        xnZona = Nothing
    End Sub
#End Region

#Region "Metodo caricaDatiOrari"
    ''' <summary>
    ''' Fills the grid with hours 1 to 24 from the selected node; when xn is Nothing, the grid is
    ''' left cleared and hidden.
    ''' </summary>
    Private Sub caricaDatiOrari(xn As Chilkat.Xml)
        grdRisultati.Visibility = Windows.Visibility.Hidden
        grdRisultati.ItemsSource = Nothing
        lstCarichi = New ObservableCollection(Of cResCarrier)
        If xn IsNot Nothing Then
            ' Each of these child nodes must exist, because they are read below without a null
            ' check; an element needs only Trasmissione and Irraggiamento.
            Dim xnCarSens As Chilkat.Xml = XMLPointerToPath(xn, "Carichi_Interni_Sensibile")
            Dim xnCarLate As Chilkat.Xml = XMLPointerToPath(xn, "Carichi_Interni_Latente")
            Dim xnInfSens As Chilkat.Xml = XMLPointerToPath(xn, "Infiltrazioni_Sensibile")
            Dim xnInfLate As Chilkat.Xml = XMLPointerToPath(xn, "Infiltrazioni_Latente")
            Dim xnIrraggia As Chilkat.Xml = XMLPointerToPath(xn, "Irraggiamento")
            Dim xnTrasm As Chilkat.Xml = XMLPointerToPath(xn, "Trasmissione")
            Dim xnQl As Chilkat.Xml = XMLPointerToPath(xn, "Q_Latente")
            Dim xnQs As Chilkat.Xml = XMLPointerToPath(xn, "Q_Sensibile")
            Dim xnQtot As Chilkat.Xml = XMLPointerToPath(xn, "Q_Totale_Latente_Sensibile")
            Dim xnR As Chilkat.Xml = XMLPointerToPath(xn, "R")
            ' Peak hour from the Ora_Max value; if it falls outside 1 to 24, no row is
            ' highlighted.
            Dim oraMax As Integer = LoadNum(XMLValueFromPath(xn, "Ora_Max"))
            ' The N format with zero decimals gives plain numbers such as "7" or "14", with no
            ' leading zero.
            labOra.Content = oraMax.ToString("N00")
            ' Row z reads attribute "A" & z from each node, so hour 5 comes from A5; hours are
            ' numbered from 1, not 0.
            For z As Integer = 1 To 24
                Dim cr As New cResCarrier
                cr.Ora = z.ToString("N00")
                cr.Trasm = LoadNum(xnTrasm.GetAttrValue("A" & z))
                cr.Irraggia = LoadNum(xnIrraggia.GetAttrValue("A" & z))
                ' Elements carry only transmission and solar gains, so for them the other eight
                ' values stay at their default of 0.
                If tipoTvwSelezionato <> tipoSelTvw.elemento Then
                    cr.CarSens = LoadNum(xnCarSens.GetAttrValue("A" & z))
                    cr.CarLate = LoadNum(xnCarLate.GetAttrValue("A" & z))
                    cr.InfSens = LoadNum(xnInfSens.GetAttrValue("A" & z))
                    cr.InfLate = LoadNum(xnInfLate.GetAttrValue("A" & z))
                    cr.Qs = LoadNum(xnQs.GetAttrValue("A" & z))
                    cr.Ql = LoadNum(xnQl.GetAttrValue("A" & z))
                    cr.Qtot = LoadNum(xnQtot.GetAttrValue("A" & z))
                    cr.R = LoadNum(xnR.GetAttrValue("A" & z))
                End If
                ' Example: with Ora_Max = 15, only row 15 gets the highlight background and the
                ' other 23 rows are white.
                If z = oraMax Then
                    cr.Sfondo = "#EEC5FE"
                Else
                    cr.Sfondo = "#FFFFFF"
                End If
                lstCarichi.Add(cr)
            Next z
            grdRisultati.ItemsSource = lstCarichi
            grdRisultati.Visibility = Windows.Visibility.Visible
            ' Positions 3 to 10 are the eight columns switched together; they are set visible
            ' again in the other branch so that a column hidden for an element does not stay
            ' hidden when a zone or room is chosen next.
            If tipoTvwSelezionato = tipoSelTvw.elemento Then
                grdRisultati.Columns(3).Visible = False
                grdRisultati.Columns(4).Visible = False
                grdRisultati.Columns(5).Visible = False
                grdRisultati.Columns(6).Visible = False
                grdRisultati.Columns(7).Visible = False
                grdRisultati.Columns(8).Visible = False
                grdRisultati.Columns(9).Visible = False
                grdRisultati.Columns(10).Visible = False
            Else
                grdRisultati.Columns(3).Visible = True
                grdRisultati.Columns(4).Visible = True
                grdRisultati.Columns(5).Visible = True
                grdRisultati.Columns(6).Visible = True
                grdRisultati.Columns(7).Visible = True
                grdRisultati.Columns(8).Visible = True
                grdRisultati.Columns(9).Visible = True
                grdRisultati.Columns(10).Visible = True
            End If
            xnInfSens = Nothing
            xnInfLate = Nothing
            xnCarSens = Nothing
            xnCarLate = Nothing
            xnTrasm = Nothing
            xnIrraggia = Nothing
            xnQl = Nothing
            xnQs = Nothing
            xnQtot = Nothing
            xnR = Nothing
        End If
    End Sub
#End Region

#Region "Metodo Stampa"
    ''' <summary>
    ''' Exports the grid as it currently appears, with only the visible columns and the last loaded
    ''' selection, to a PDF chosen by the user.
    ''' </summary>
    Public Sub Stampa()
        Dim sfd As New Microsoft.Win32.SaveFileDialog()
        sfd.FileName = "Risultati Carrier"
        sfd.Filter = "PDF files (*.pdf)|*.pdf"

        ' ShowDialog returns a nullable Boolean; Value is True only when the user confirms a file
        ' name.
        If sfd.ShowDialog.Value Then
            Mouse.OverrideCursor = Cursors.Wait
            Dim pdf As New C1PdfDocument()
            pdf.Landscape = True
            ' Rendering is scaled to the page width, so every visible column fits on one landscape
            ' page.
            pdf.Compression = CompressionLevel.NoCompression
            Dim options As New PdfExportOptions()
            options.Margin = New Thickness(16)
            options.ScaleMode = C1.WPF.FlexGrid.ScaleMode.PageWidth
            options.DocumentTitle = "Risultati Carrier"
            GridExport.RenderGrid(pdf, grdRisultati, options)
            Dim stream As IO.Stream = Nothing
            Try
                ' Only opening and saving the stream are inside Try; a failure there shows the
                ' message and still closes the stream in Finally.
                stream = sfd.OpenFile
                If stream IsNot Nothing Then
                    pdf.Save(stream)
                End If
            Catch ex As Exception
                MessageBox.Show("Problema sul file. Errore originale: " & ex.Message)
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
            ' The wait cursor is cleared only after the save attempt has finished, whether it
            ' succeeded or failed.
            Mouse.OverrideCursor = Nothing
        End If
    End Sub
#End Region

End Class
#Region "struttura per i grafici"
''' <summary>
''' One grid row: the values for a single hour, with change notification and single-level edit undo
''' for the grid.
''' </summary>
Public Class cResCarrier
    Implements IEditableObject
    Implements INotifyPropertyChanged
    ' Variables.
    Private _Sfondo As String
    ''' <summary>
    ''' The class does not set this field itself; it is only copied and restored along with the
    ''' others.
    ''' </summary>
    Private m_guid As String
    Private m_ora As String
    Private m_trasm As Single
    Private m_irraggia As Single
    Private m_carSens As Single
    Private m_carLate As Single
    Private m_infSens As Single
    Private m_infLate As Single
    Private m_qs As Single
    Private m_ql As Single
    Private m_qtot As Single
    Private m_r As Single
    ''' <summary>
    ''' Snapshot taken at BeginEdit; it is kept only while inEdit is True.
    ''' </summary>
    Private backupCopy As cResCarrier
    Private inEdit As Boolean

    ''' <summary>
    ''' Background colour of the row; setting it raises no change notification, so it must be
    ''' assigned before the row is bound, as caricaDatiOrari does.
    ''' </summary>
    Public Property Sfondo() As String
        Get
            Return _Sfondo
        End Get
        Set(ByVal value As String)
            _Sfondo = value
        End Set
    End Property
    Public Property Guid() As String
        Get
            Return m_guid
        End Get
        Set(ByVal value As String)
            ' The event fires only when the value really changes; with Option Compare Text, a
            ' change of case alone is neither stored nor notified.
            If (m_guid <> value) Then
                m_guid = value
                Call OnPropertyChanged("Guid")
            End If
        End Set
    End Property
    Public Property Ora() As String
        Get
            Return m_ora
        End Get
        Set(ByVal value As String)
            If (m_ora <> value) Then
                m_ora = value
                Call OnPropertyChanged("Ora")
            End If
        End Set
    End Property
    Public Property Trasm() As Single
        Get
            Return m_trasm
        End Get
        Set(ByVal value As Single)
            ' For Single, NaN never equals itself, so assigning NaN always stores the value and
            ' raises the event.
            If (m_trasm <> value) Then
                m_trasm = value
                Call OnPropertyChanged("Trasm")
            End If
        End Set
    End Property
    Public Property Irraggia() As Single
        Get
            Return m_irraggia
        End Get
        Set(ByVal value As Single)
            If (m_irraggia <> value) Then
                m_irraggia = value
                Call OnPropertyChanged("Irraggia")
            End If
        End Set
    End Property

    Public Property CarSens() As Single
        Get
            Return m_carSens
        End Get
        Set(ByVal value As Single)
            If (m_carSens <> value) Then
                m_carSens = value
                Call OnPropertyChanged("CarSens")
            End If
        End Set
    End Property
    Public Property CarLate() As Single
        Get
            Return m_carLate
        End Get
        Set(ByVal value As Single)
            If (m_carLate <> value) Then
                m_carLate = value
                Call OnPropertyChanged("CarLate")
            End If
        End Set
    End Property
    Public Property InfSens() As Single
        Get
            Return m_infSens
        End Get
        Set(ByVal value As Single)
            If (m_infSens <> value) Then
                m_infSens = value
                Call OnPropertyChanged("InfSens")
            End If
        End Set
    End Property
    Public Property InfLate() As Single
        Get
            Return m_infLate
        End Get
        Set(ByVal value As Single)
            If (m_infLate <> value) Then
                m_infLate = value
                Call OnPropertyChanged("InfLate")
            End If
        End Set
    End Property
    Public Property Qs() As Single
        Get
            Return m_qs
        End Get
        Set(ByVal value As Single)
            If (m_qs <> value) Then
                m_qs = value
                Call OnPropertyChanged("Qs")
            End If
        End Set
    End Property
    Public Property Ql() As Single
        Get
            Return m_ql
        End Get
        Set(ByVal value As Single)
            If (m_ql <> value) Then
                m_ql = value
                Call OnPropertyChanged("Ql")
            End If
        End Set
    End Property
    Public Property Qtot() As Single
        Get
            Return m_qtot
        End Get
        Set(ByVal value As Single)
            If (m_qtot <> value) Then
                m_qtot = value
                Call OnPropertyChanged("Qtot")
            End If
        End Set
    End Property
    Public Property R() As Single
        Get
            Return m_r
        End Get
        Set(ByVal value As Single)
            If (m_r <> value) Then
                m_r = value
                Call OnPropertyChanged("R")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Calls made while an edit is already open are ignored, so the first snapshot is the one kept.
    ''' </summary>
    Public Sub BeginEdit() Implements IEditableObject.BeginEdit
        If Not inEdit Then
            inEdit = True
            ' MemberwiseClone is enough here because every copied field is a String or a Single.
            backupCopy = DirectCast(Me.MemberwiseClone, cResCarrier)
        End If
    End Sub
    ''' <summary>
    ''' Restores the snapshot straight into the backing fields, so the setters are skipped and no
    ''' PropertyChanged is raised; Sfondo is not restored.
    ''' </summary>
    Public Sub CancelEdit() Implements IEditableObject.CancelEdit
        If inEdit Then
            inEdit = False
            m_guid = backupCopy.m_guid
            m_ora = backupCopy.m_ora
            m_trasm = backupCopy.m_trasm
            m_irraggia = backupCopy.m_irraggia
            m_carSens = backupCopy.m_carSens
            m_carLate = backupCopy.m_carLate
            m_infSens = backupCopy.m_infSens
            m_infLate = backupCopy.m_infLate
            m_qs = backupCopy.m_qs
            m_ql = backupCopy.m_ql
            m_qtot = backupCopy.m_qtot
            m_r = backupCopy.m_r
            backupCopy = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Keeps the current values and drops the snapshot; calling it outside an edit does nothing.
    ''' </summary>
    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If inEdit Then
            inEdit = False
            backupCopy = Nothing
        End If
    End Sub

    ' Implement INotifyPropertyChanged interface.
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged
    ' Raise PropertyChanged event.
    Private Sub OnPropertyChanged(ByVal propertyName As String)
        ' Raised with a fresh argument object on each change, named after the property whose
        ' setter made the change.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
#End Region
