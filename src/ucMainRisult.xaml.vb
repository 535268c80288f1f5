' Shows results for buildings and their zones: a tree built from an XML list of buildings, a bar
' of option checkboxes and a unit combo, and a child grid that hosts a results control. On load,
' when results XML exists, caricaEdifici fills the tree and inizializza picks the view from
' tipoRisultati. Selecting a node stores the building and zone in edificioSel and zonaSel, and
' every later rebuild of the child control reads those two fields. The checkbox handlers keep the
' building/system pair and the five service boxes mutually exclusive, and they call
' caricaUcRisultati to replace the child. The child is kept in the late-bound uc1 so that Stampa
' can pass printing on to whichever control is shown.
Option Compare Text
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports Chilkat
''' <summary>
''' Option Compare Text makes every string comparison in this class case-insensitive, including the
''' XML tag checks, the guid matches and the type-name Select Case.
''' </summary>
Public Class ucMainRisult
    'chiamateEsterne
    Public uc1
    Public xmlEdifici As New Chilkat.Xml
    ''' <summary>
    ''' Chooses the view: 0 shows ucRisultati with the option bar, 1 shows ucRisultIndicatori and 2
    ''' shows ucRisultVerifiche, both with the option bar hidden.
    ''' </summary>
    Public tipoRisultati As Integer = 0
    'datamembers
    Private elencoEdifici As New Collection(Of EdificioFabbricato)
    Private xmlRisultati As Chilkat.Xml
    Public Enum tipoSelTvw
        nullo = 0
        edificio = 1
        zona = 2
    End Enum
    Private tipoTvwEdifici As tipoSelTvw = tipoSelTvw.nullo
    ''' <summary>
    ''' Typed Object so that Nome and sGuid are resolved late for either node type.
    ''' </summary>
    Private elementSel As Object
    Private zonaSel As String
    ''' <summary>
    ''' Holds Nome for a building node but the parent's id attribute for a zone node.
    ''' </summary>
    Private edificioSel As String
    ''' <summary>
    ''' Does nothing without results XML, so the tree stays empty and inizializza is not run from
    ''' here.
    ''' </summary>
    Private Sub ucMainRisult_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If xmlResP Is Nothing = False Then
            caricaEdifici()
            tipoTvwEdifici = tipoSelTvw.edificio
            xmlRisultati = xmlResP
            inizializza()
        End If
    End Sub
    ''' <summary>
    ''' Clears the previous selection first, so an unrecognised node leaves both identifiers empty
    ''' and the mode set to nullo.
    ''' </summary>
    Private Sub tvwRisultEdifici_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvwRisultEdifici.SelectedItemChanged
        If e.NewValue Is Nothing = False Then
            elementSel = Nothing
            edificioSel = ""
            zonaSel = ""
            ' Matches on the string ToString returns, which is the full type name unless the node
            ' class overrides it.
            Select Case e.NewValue.ToString
                Case "IXDEZA.EdificioFabbricato"
                    elementSel = CType(tvwRisultEdifici.SelectedItem, EdificioFabbricato)
                    edificioSel = elementSel.Nome
                    zonaSel = ""
                    tipoTvwEdifici = tipoSelTvw.edificio
                Case "IXDEZA.ZonaFabbricato"
                    elementSel = CType(tvwRisultEdifici.SelectedItem, ZonaFabbricato)
                    ' A zone node does not hold its building, so the XML is searched for the
                    ' building whose Zone list holds this guid.
                    edificioSel = getNomeEdificio(elementSel.sGuid, tipoSelTvw.zona)
                    zonaSel = elementSel.sGuid
                    tipoTvwEdifici = tipoSelTvw.zona
                Case Else
                    tipoTvwEdifici = tipoSelTvw.nullo
            End Select
            Select Case tipoRisultati
                Case 0
                    ' A zone always shows the service columns, while a building shows them only
                    ' when the system view is checked.
                    If tipoTvwEdifici = tipoSelTvw.zona Then
                        grdServizi.Visibility = Windows.Visibility.Visible
                        caricaUcRisultati()
                    Else
                        'edificio
                        If chkRisImpianto.IsChecked Then
                            grdServizi.Visibility = Windows.Visibility.Visible
                        Else
                            grdServizi.Visibility = Windows.Visibility.Collapsed
                        End If
                        caricaUcRisultati()
                    End If
                Case 1
                    ' Views 1 and 2 get only the two identifiers and ignore the checkboxes.
                    uc1 = New ucRisultIndicatori
                    uc1.guidEdif = edificioSel
                    uc1.guidZona = zonaSel
                    grdFiglio.Children.Clear()
                    grdFiglio.Children.Add(uc1)
                Case 2
                    uc1 = New ucRisultVerifiche
                    uc1.guidEdif = edificioSel
                    uc1.guidZona = zonaSel
                    grdFiglio.Children.Clear()
                    grdFiglio.Children.Add(uc1)
            End Select

        End If
    End Sub

    ''' <summary>
    ''' The building view has no electrical or primary energy, so either of those is swapped for
    ''' heating. Checking heating already reloads once through its own handler, so this path can
    ''' reload twice.
    ''' </summary>
    Private Sub chkRisFabbricato_Checked(sender As Object, e As RoutedEventArgs) Handles chkRisFabbricato.Checked
        chkRisImpianto.IsChecked = False
        If chkRisElettrica.IsChecked = True Or chkRisPrimaria.IsChecked = True Then
            chkRisElettrica.IsChecked = False
            chkRisPrimaria.IsChecked = False
            chkRisRiscaldamento.IsChecked = True
        End If
        ' Hides the system columns 3-4 and shows the building columns 5-6.
        grdServizi.ColumnDefinitions(3).Width = New GridLength(0)
        grdServizi.ColumnDefinitions(4).Width = New GridLength(0)
        grdServizi.ColumnDefinitions(5).Width = New GridLength(100)
        grdServizi.ColumnDefinitions(6).Width = New GridLength(50)
        caricaUcRisultati()
    End Sub

    ''' <summary>
    ''' Makes no direct reload: setting chkRisImpianto true fires chkRisImpianto_Checked, which
    ''' reloads. WPF raises Checked only on a real change, so the two handlers do not loop.
    ''' </summary>
    Private Sub chkRisFabbricato_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRisFabbricato.Unchecked
        chkRisImpianto.IsChecked = True
        grdServizi.ColumnDefinitions(3).Width = New GridLength(130)
        grdServizi.ColumnDefinitions(4).Width = New GridLength(50)
        grdServizi.ColumnDefinitions(5).Width = New GridLength(0)
        grdServizi.ColumnDefinitions(6).Width = New GridLength(0)
        grdServizi.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Unchecking chkRisFabbricato here fires its Unchecked handler, which sets this box true
    ''' again; the value is already true, so no further event fires.
    ''' </summary>
    Private Sub chkRisImpianto_Checked(sender As Object, e As RoutedEventArgs) Handles chkRisImpianto.Checked
        chkRisFabbricato.IsChecked = False

        grdServizi.ColumnDefinitions(3).Width = New GridLength(130)
        grdServizi.ColumnDefinitions(4).Width = New GridLength(50)
        grdServizi.ColumnDefinitions(5).Width = New GridLength(0)
        grdServizi.ColumnDefinitions(6).Width = New GridLength(0)
        grdServizi.Visibility = Windows.Visibility.Visible
        caricaUcRisultati()
    End Sub

    ''' <summary>
    ''' The reload comes from chkRisFabbricato_Checked, which fires when that box is set true.
    ''' </summary>
    Private Sub chkRisImpianto_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRisImpianto.Unchecked
        chkRisFabbricato.IsChecked = True
        If chkRisElettrica.IsChecked = True Or chkRisPrimaria.IsChecked = True Then
            chkRisElettrica.IsChecked = False
            chkRisPrimaria.IsChecked = False
            chkRisRiscaldamento.IsChecked = True
        End If
        grdServizi.ColumnDefinitions(3).Width = New GridLength(0)
        grdServizi.ColumnDefinitions(4).Width = New GridLength(0)
        grdServizi.ColumnDefinitions(5).Width = New GridLength(100)
        grdServizi.ColumnDefinitions(6).Width = New GridLength(50)

    End Sub

    ''' <summary>
    ''' Each of the five service boxes clears the other four before reloading, so at most one is
    ''' checked. The Unchecked handlers are empty, so a user can clear the last box and no reload
    ''' follows.
    ''' </summary>
    Private Sub chkRisRiscaldamento_Checked(sender As Object, e As RoutedEventArgs) Handles chkRisRiscaldamento.Checked
        chkRisAcs.IsChecked = False
        chkRisRaffrescamento.IsChecked = False
        chkRisElettrica.IsChecked = False
        chkRisPrimaria.IsChecked = False
        caricaUcRisultati()
    End Sub

    Private Sub chkRisRiscaldamento_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRisRiscaldamento.Unchecked
    End Sub

    Private Sub chkRisAcs_Checked(sender As Object, e As RoutedEventArgs) Handles chkRisAcs.Checked
        chkRisRiscaldamento.IsChecked = False
        chkRisRaffrescamento.IsChecked = False
        chkRisElettrica.IsChecked = False
        chkRisPrimaria.IsChecked = False
        caricaUcRisultati()

    End Sub

    Private Sub chkRisAcs_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRisAcs.Unchecked

    End Sub

    Private Sub chkRisRaffrescamento_Checked(sender As Object, e As RoutedEventArgs) Handles chkRisRaffrescamento.Checked
        chkRisAcs.IsChecked = False
        chkRisRiscaldamento.IsChecked = False
        chkRisElettrica.IsChecked = False
        chkRisPrimaria.IsChecked = False

        caricaUcRisultati()

    End Sub

    Private Sub chkRisRaffrescamento_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRisRaffrescamento.Unchecked

    End Sub

    Private Sub chkRisElettrica_Checked(sender As Object, e As RoutedEventArgs) Handles chkRisElettrica.Checked
        chkRisAcs.IsChecked = False
        chkRisRaffrescamento.IsChecked = False
        chkRisRiscaldamento.IsChecked = False
        chkRisPrimaria.IsChecked = False

        caricaUcRisultati()

    End Sub

    Private Sub chkRisElettrica_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRisElettrica.Unchecked
    End Sub

    Private Sub chkRisPrimaria_Checked(sender As Object, e As RoutedEventArgs) Handles chkRisPrimaria.Checked
        chkRisAcs.IsChecked = False
        chkRisRaffrescamento.IsChecked = False
        chkRisElettrica.IsChecked = False
        chkRisRiscaldamento.IsChecked = False

        caricaUcRisultati()

    End Sub

    Private Sub chkRisPrimaria_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkRisPrimaria.Unchecked
    End Sub

    ''' <summary>
    ''' umSel passes the combo's SelectedIndex on, so the order of the combo items is the contract
    ''' with ucRisultati.
    ''' </summary>
    Private Sub cboUM_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUM.SelectionChanged

        caricaUcRisultati()
    End Sub
    ''' <summary>
    ''' Public so the host can call it again after changing tipoRisultati. The child grid stays
    ''' hidden while checkboxes are set, because their handlers fire reloads during setup.
    ''' </summary>
    Public Sub inizializza()
        grdFiglio.Visibility = Windows.Visibility.Collapsed
        If xmlRisultati Is Nothing = False Then
            ' The Data_Elaborazione child of the results root fills the date label.
            labData.Content = xmlRisultati.GetChildContent("Data_Elaborazione")
            Select Case tipoRisultati
                Case 0
                    grdRisult.RowDefinitions(0).Height = New GridLength(80)
                    ' Setting these boxes runs the handler chains above, and those reload the
                    ' child before the explicit call below.
                    chkRisFabbricato.IsChecked = True
                    chkRisFabbricato.IsEnabled = True
                    chkRisImpianto.IsEnabled = True
                    chkRisRiscaldamento.IsChecked = True
                    cboUM.SelectedIndex = 0
                    uc1 = Nothing
                    caricaUcRisultati()
                Case 1
                    grdRisult.RowDefinitions(0).Height = New GridLength(0)
                    ' Checking the system box still reloads a ucRisultati through its handler, and
                    ' the control created next replaces it.
                    chkRisImpianto.IsChecked = True
                    chkRisRiscaldamento.IsChecked = False
                    uc1 = Nothing
                    uc1 = New ucRisultIndicatori
                    uc1.guidEdif = edificioSel
                    uc1.guidZona = zonaSel
                    grdFiglio.Children.Clear()
                    grdFiglio.Children.Add(uc1)
                Case 2
                    grdRisult.RowDefinitions(0).Height = New GridLength(0)
                    chkRisImpianto.IsChecked = True
                    chkRisRiscaldamento.IsChecked = False
                    uc1 = Nothing
                    uc1 = New ucRisultVerifiche
                    uc1.guidEdif = edificioSel
                    uc1.guidZona = zonaSel
                    grdFiglio.Children.Clear()
                    grdFiglio.Children.Add(uc1)
            End Select
            grdFiglio.Visibility = Windows.Visibility.Visible
        Else
            ' With no results the options are disabled and the child grid stays collapsed.
            grdRisult.RowDefinitions(0).Height = New GridLength(80)
            chkRisFabbricato.IsChecked = True
            chkRisFabbricato.IsEnabled = False
            chkRisImpianto.IsEnabled = False
            chkRisRiscaldamento.IsChecked = True
            cboUM.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Accepts a root that is itself an Edificio node or a parent of Edificio nodes. From the first
    ''' one it walks every following sibling, whatever the tag.
    ''' </summary>
    Public Sub caricaEdifici()
        Dim xmlEd As Chilkat.Xml
        Dim xmlZo As Chilkat.Xml
        Dim xmlZone As Chilkat.Xml
        Dim edificio As EdificioFabbricato
        Dim zona As ZonaFabbricato
        Dim i As Integer = 0

        'svuoto la tree di destinazione
        tvwRisultEdifici.ItemsSource = Nothing

        If xmlEdifici Is Nothing = False Then
            If xmlEdifici.NumChildren > 0 Then

                ' Cleared only when the source has children; otherwise the old list stays in
                ' memory while the tree is left unbound.
                elencoEdifici.Clear()
                If xmlEdifici.Tag = "Edificio" Then
                    xmlEd = xmlEdifici
                Else
                    xmlEd = xmlEdifici.GetChildWithTag("Edificio")
                End If

                If xmlEd Is Nothing = False Then
                    Do While xmlEd Is Nothing = False
                        ' A node whose guid attribute is "1000" is left out of the tree, but its
                        ' zones are not read.
                        If xmlEd.GetAttrValue("guid") <> "1000" Then
                            edificio = New EdificioFabbricato(xmlEd.GetAttrValue("id"))
                            edificio.sGuid = xmlEd.GetAttrValue("guid")
                            edificio.ColoreV = "Black"
                            edificio.ImageV = "OfficeBuilding"
                            edificio.IsExpanded = True
                            ' i counts every sibling, skipped ones included. If the first node has
                            ' guid "1000", i is already 1 at the next one and no building starts
                            ' selected.
                            If i = 0 Then
                                edificio.IsSelected = True
                            End If
                            edificio.Zone.Clear()

                            xmlZone = xmlEd.GetChildWithTag("Zone")
                            If xmlZone Is Nothing = False Then
                                xmlZo = xmlZone.FirstChild
                                Do While xmlZo Is Nothing = False
                                    zona = New ZonaFabbricato(xmlZo.GetAttrValue("id"))
                                    zona.sGuid = xmlZo.GetAttrValue("guid")
                                    zona.ImageV = "FloorPlan"
                                    zona.ColoreV = "Blue"
                                    zona.IsExpanded = False
                                    zona.Ambienti.Clear()

                                    ' Each child of Zone becomes one zone under this building, and
                                    ' its rooms list is left empty.
                                    edificio.Zone.Add(zona)
                                    xmlZo = xmlZo.NextSibling()
                                Loop
                            End If

                            elencoEdifici.Add(edificio)
                        End If
                        xmlEd = xmlEd.NextSibling()
                        i = i + 1
                    Loop
                    tvwRisultEdifici.ItemsSource = elencoEdifici
                End If
            End If
        End If
        xmlEd = Nothing
        xmlZo = Nothing
        xmlZone = Nothing
    End Sub
    ''' <summary>
    ''' Works only if the current child control exposes a Stampa method, since uc1 is late-bound.
    ''' </summary>
    Public Sub Stampa()
        If uc1 Is Nothing = False Then
            uc1.Stampa()
        End If
    End Sub
    ''' <summary>
    ''' Shows a message box and exports nothing.
    ''' </summary>
    Public Sub Esporta()
        MsgBox("Esporta Edificio/Impianto")
    End Sub
    ''' <summary>
    ''' Returns the id attribute of the building that owns the zone guid, or an empty string when it
    ''' is not found or tipoFiglio is not zona.
    ''' </summary>
    Private Function getNomeEdificio(sGuid As String, ByVal tipoFiglio As tipoSelTvw) As String
        Dim sEdifici As String = ""
        Dim xmlEd As Chilkat.Xml
        Dim xmlZo As Chilkat.Xml
        Dim xmlZone As Chilkat.Xml

        Select Case tipoFiglio

            Case tipoSelTvw.zona
                If xmlEdifici Is Nothing = False Then
                    If xmlEdifici.Tag = "Edificio" Then
                        xmlEd = xmlEdifici
                    Else
                        xmlEd = xmlEdifici.GetChildWithTag("Edificio")
                    End If
                    If xmlEd Is Nothing = False Then
                        Do While xmlEd Is Nothing = False

                            xmlZone = xmlEd.GetChildWithTag("Zone")

                            If xmlZone Is Nothing = False Then
                                xmlZo = xmlZone.FirstChild()
                                Do While xmlZo Is Nothing = False
                                    If xmlZo.GetAttrValue("guid") = sGuid Then
                                        sEdifici = xmlEd.GetAttrValue("id")
                                        ' Exit Do leaves only the zone loop, so the scan goes on
                                        ' through later buildings. If two buildings list the same
                                        ' zone guid, the last one wins.
                                        Exit Do
                                    End If
                                    xmlZo = xmlZo.NextSibling()
                                Loop
                            End If

                            xmlEd = xmlEd.NextSibling()
                        Loop
                    End If
                End If

        End Select

        xmlEd = Nothing
        xmlZo = Nothing
        xmlZone = Nothing

        Return sEdifici
    End Function
    ''' <summary>
    ''' Always builds ucRisultati, whatever the value of tipoRisultati, and swaps it in as the only
    ''' child of grdFiglio.
    ''' </summary>
    Private Sub caricaUcRisultati()
        uc1 = New ucRisultati
        uc1.guidEdif = edificioSel
        uc1.guidZona = zonaSel
        ' IsChecked values are Nullable Boolean and are assigned late-bound as they are.
        uc1.bFabbricato = chkRisFabbricato.IsChecked
        uc1.bImpianto = chkRisImpianto.IsChecked
        uc1.bRisc = chkRisRiscaldamento.IsChecked
        uc1.bAcs = chkRisAcs.IsChecked
        uc1.bRaff = chkRisRaffrescamento.IsChecked
        uc1.bEnEl = chkRisElettrica.IsChecked
        uc1.bEnPr = chkRisPrimaria.IsChecked

        ' tipoSel is 1 for a zone and 0 otherwise, so both a building and a nullo selection map to
        ' 0.
        If tipoTvwEdifici = tipoSelTvw.zona Then
            uc1.tipoSel = 1
        Else
            uc1.tipoSel = 0
        End If
        uc1.umSel = cboUM.SelectedIndex
        grdFiglio.Children.Clear()
        grdFiglio.Children.Add(uc1)
    End Sub

End Class
