' Shows energy-carrier records from either the base or the user XML archive in a filterable grid,
' and opens portal pages for adding, viewing or changing records. The Loaded handler picks the
' file from tipoArchivi, loads it and calls caricaDati. caricaDati first builds a classification
' lookup from the shared base archive, then fills listVettori from the chosen file, and Cerca
' binds a filtered view of that list to the grid. Refreshing reloads the file and repeats the same
' path. With Option Compare Text, the = and <> string tests are case-insensitive, but
' String.Contains is not, which is why the filters lower both sides.
Option Compare Text

Imports Chilkat
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports C1.WPF.FlexGrid
Imports System.Collections.ObjectModel

Public Class ucArchiviVettori

    ''' <summary>
    ''' Set by the caller before the control loads: 1 selects the read-only base archive, 2 the
    ''' editable user archive.
    ''' </summary>
    Public tipoArchivi As Integer

    '////////////////VARIABILI MASTER /////////////////////////
    Dim xmlVettori As Chilkat.Xml
    ''' <summary>
    ''' Rebuilt by each caricaDati call and used as the filter source by Cerca.
    ''' </summary>
    Dim listVettori As New ObservableCollection(Of cVettori)
    ''' <summary>
    ''' Maps each id192 to one description and one image, taken from the base archive only.
    ''' </summary>
    Dim Cl192 As New Classificazione192

    ''/////////////// Variabili lette all'INIT ////////////////
    Dim nomeXml As String
    ''' <summary>
    ''' Folder path that is joined directly with nomeXml, so it must end with a separator.
    ''' </summary>
    Dim destXml As String


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub ucArchiviVettori_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        xmlVettori = New Chilkat.Xml

        ' The shared archive object is cleared, loaded and unzipped if it is compressed. For the
        ' user archive, the modify column and the add button are shown, and for the base archive
        ' they are hidden.
        If tipoArchivi = 1 Then
            nomeXml = "Vettori_Energetici.xml"
            destXml = tablesPath

            xmlVettoriEnergeticiArchivio.Clear()
            xmlVettoriEnergeticiArchivio.LoadXmlFile(destXml & nomeXml)
            If xmlVettoriEnergeticiArchivio.Cdata Then xmlVettoriEnergeticiArchivio.UnzipTree()

            colModify.Visible = False
            btnAggiungi.Visibility = Windows.Visibility.Collapsed

            labTitolo.Content = "Archivio Base"

        ElseIf tipoArchivi = 2 Then
            nomeXml = "Vettori_EnergeticiUtenteNet.xml"
            destXml = datiUtentiPath

            xmlVettoriEnergeticiUtente.Clear()
            xmlVettoriEnergeticiUtente.LoadXmlFile(destXml & nomeXml)
            If xmlVettoriEnergeticiUtente.Cdata Then xmlVettoriEnergeticiUtente.UnzipTree()

            colModify.Visible = True
            btnAggiungi.Visibility = Windows.Visibility.Visible


            labTitolo.Content = "Archivio Utente"
        End If

        ' A second, local copy of the same file is loaded. caricaDati unzips this copy itself when
        ' needed.
        xmlVettori.LoadXmlFile(destXml & nomeXml)

        ' Sets the search mode to code. Any SelectionChanged this raises runs Cerca before the
        ' list is filled.
        cboTipoSearch.SelectedIndex = 0

        If xmlVettori IsNot Nothing Then
            caricaDati()

        End If


    End Sub

    Private Sub grdVettori_Loaded(sender As Object, e As RoutedEventArgs) Handles grdVettori.Loaded
        grdVettori.ColumnHeaders.Rows(0).Height = 55
    End Sub

    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        ' The user's mail address is encrypted and passed as the identifying id in the portal URL.
        Dim id As String = common.getMail()
        id = mFunctionXml.Cripta(id)
        Process.Start("https://portale.example/mc/Vettori/Vettore.aspx?op=Edit" & "&id=" & id)
    End Sub

    Private Sub btnApri_Click(sender As Object, e As RoutedEventArgs) Handles btnApri.Click
        Dim id As String = common.getMail()
        id = mFunctionXml.Cripta(id)
        Process.Start("https://portale.example/mc/Vettori/Index.aspx" & "?id=" & id)
    End Sub

    Private Sub btnAggiorna_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiorna.Click
        ' The grid is hidden while the archive update runs. The old data stays on screen if the
        ' update fails.
        Me.Cursor = Cursors.Wait
        grdUcVet.Visibility = Windows.Visibility.Collapsed

        If mFunctionXml.AggiornaArchivioVettori(tipoArchivi) Then 'aggiorno archivio vettori base
            xmlVettori.Clear()
            xmlVettori.LoadXmlFile(destXml & nomeXml)
            caricaDati()
        Else
            MsgBox("Archivio non aggiornato.", MsgBoxStyle.Exclamation, "IXDEZA")
        End If

        grdUcVet.Visibility = Windows.Visibility.Visible
        Me.Cursor = Cursors.Arrow
    End Sub

    Private Sub btnArchivio_Click(sender As Object, e As RoutedEventArgs)

        ' Column 2 of the selected row holds the code. A row must be selected, because
        ' SelectedIndex is used directly as the row index.
        Dim codice As String = grdVettori.Rows(grdVettori.SelectedIndex)(2).ToString()
        If codice <> "" Then
            Dim id As String = common.getMail()
            id = mFunctionXml.Cripta(id)
            Process.Start("https://portale.example/mc/Vettori/Vettore.aspx?op=Show" & "&ut=" & id & "&id=" & codice)
        End If
    End Sub

    Private Sub btnModifica_Click(sender As Object, e As RoutedEventArgs)

        Dim codice As String = grdVettori.Rows(grdVettori.SelectedIndex)(2).ToString()
        If codice <> "" Then
            Dim id As String = common.getMail()
            id = mFunctionXml.Cripta(id)
            Process.Start("https://portale.example/mc/Vettori/Vettore.aspx?op=Change" & "&ut=" & id & "&id=" & codice)
        End If
    End Sub

    Private Sub cboTipoSearch_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboTipoSearch.SelectionChanged
        txtBoxSearch.Text = ""
        Cerca("")
    End Sub

    Private Sub txtBoxSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtBoxSearch.TextChanged
        ' The text is lowered to match the lowered fields compared in Cerca.
        Dim strcerca As String = txtBoxSearch.Text.ToLower()
        Cerca(strcerca)
    End Sub

    Private Sub caricaDati()
        Dim xmlVet As Chilkat.Xml
        ' Classifications always come from the shared base archive, even when the user archive is
        ' shown.
        Dim xmlArc As Chilkat.Xml = mFunctionXml.XMLPointerToPath(xmlVettoriEnergeticiArchivio, "Vettore_Energetico")
        If xmlVettori.Cdata Then xmlVettori.UnzipTree()
        Cl192 = New Classificazione192

        While xmlArc IsNot Nothing
            ' Only entries whose Archivio is "Base" (in any letter case) feed the lookup. For a
            ' repeated id192, the first description and image are kept.
            If xmlArc.FindChild("Archivio").Content = "Base" Then '----se il vettore appartiene ad un archivio base o utente (01/03/16)
                Dim id192 As Integer = LoadNum(xmlArc.FindChild("id192").Content)

                If Not Cl192.Classe192.ContainsKey(id192) Then
                    Cl192.Classe192.Add(id192, xmlArc.FindChild("Descrizione").Content)
                    Cl192.image192.Add(id192, xmlArc.GetAttrValue("Image"))
                End If
            End If
            xmlArc = xmlArc.NextSibling()
        End While

        listVettori = New ObservableCollection(Of cVettori)
        grdVettori.ItemsSource = Nothing


        xmlVet = mFunctionXml.XMLPointerToPath(xmlVettori, "Vettore_Energetico")

        While xmlVet IsNot Nothing
            Dim cod As String = xmlVet.FindChild("id").Content
            Dim vett As New cVettori

            If xmlVet.HasAttribute("guid") Then
                vett.VGuid = xmlVet.GetAttrValue("guid")
            Else
                vett.VGuid = ""
            End If

            ' Each record's id192 must already be a key in Classe192, because the lookup has no
            ' fallback.
            vett.Classificazione = Cl192.Classe192(LoadNum(mFunctionXml.XMLValueFromPath(xmlVet, "id192")))
            vett.Co2eq = mFunctionXml.XMLValueFromPath(xmlVet, "FECO2")
            vett.Codice = mFunctionXml.XMLValueFromPath(xmlVet, "id")
            vett.Descrizione = mFunctionXml.XMLValueFromPath(xmlVet, "Descrizione")
            vett.Enel = mFunctionXml.XMLValueFromPath(xmlVet, "Elettrico")
            vett.fpnren = mFunctionXml.XMLValueFromPath(xmlVet, "FPNREN")
            vett.fpren = mFunctionXml.XMLValueFromPath(xmlVet, "FPREN")
            vett.PCinf = mFunctionXml.XMLValueFromPath(xmlVet, "PC_I")
            vett.UMisura = mFunctionXml.XMLValueFromPath(xmlVet, "UM")
            vett.IsSelected = False
            listVettori.Add(vett)

            xmlVet = xmlVet.NextSibling()
        End While
        ' An empty search shows every record, since Contains("") is true for any string.
        Cerca("")

    End Sub

    Private Sub Cerca(strcerca As String)

        ' A new view is made on every call, so only the latest filter applies. The grid selection
        ' is reset because the old selected item may be filtered out.
        Dim cvs As System.Windows.Data.CollectionViewSource = New System.Windows.Data.CollectionViewSource
        If strcerca IsNot Nothing Then
            cvs.Source = listVettori
            Dim dv = cvs.View
            ' Index 0 filters by code and any other index filters by description, both by
            ' substring. For example, "gas" matches the description "Gas naturale" once it is
            ' lowered.
            If cboTipoSearch.SelectedIndex = 0 Then
                dv.Filter = Function(item) ((CType(item, cVettori)).Codice.ToLower().Contains(strcerca))
            Else
                dv.Filter = Function(item) ((CType(item, cVettori)).Descrizione.ToLower().Contains(strcerca))
            End If

            grdVettori.ItemsSource = dv
            grdVettori.SelectedItem = Nothing
            grdVettori.SelectedIndex = -1
        End If
    End Sub
End Class
