' Loads a generator archive from an XML file into two lists and shows them in two filterable
' grids. Buttons open web pages to add, view or edit records. tipoArchivi must be set before
' Loaded fires, because it picks the base or user file and the layout. Loaded and the refresh
' button both end in caricaDati, which rebuilds both lists from xmlGen. CercaGen and CercaAltri
' then wrap each list in a filtered view for its grid. Option Compare Text makes the = and Select
' Case string comparisons below ignore letter case.
Option Compare Text

Imports Chilkat
Imports IXDEZA.mFunctionXml
Imports C1.WPF
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input


Public Class ucArchiviGeneratori
    ''' <summary>
    ''' 1 selects the base archive and 2 the user archive; any other value leaves the file name and
    ''' path empty.
    ''' </summary>
    Public tipoArchivi As Integer
    Dim xmlGen As Chilkat.Xml
    Dim listGeneratori As New ObservableCollection(Of cGeneratore)
    Dim listGeneratoriAltri As New ObservableCollection(Of cGeneratore)
    Dim nomeXml As String
    Dim destXml As String

    Private Sub ucArchiviGeneratori_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        xmlGen = New Chilkat.Xml
        If tipoArchivi = 1 Then

            nomeXml = "Generatori.xml"
            destXml = tablesPath
            xmlGeneratori.Clear()
            ' The module-level xmlGeneratori object is also cleared and reloaded from the same
            ' file that xmlGen reads below.
            xmlGeneratori.LoadXmlFile(destXml & nomeXml)
            labTitolo.Content = "Archivio Base"
            ' The base archive is read-only here: the edit column and add button are hidden, and
            ' grid rows 2 and 3 collapse to zero height.
            colModify.Visible = False
            btnAggiungi.Visibility = Windows.Visibility.Hidden
            grdMainGenera.RowDefinitions(2).Height = New GridLength(0.0)
            grdMainGenera.RowDefinitions(3).Height = New GridLength(0.0)

        ElseIf tipoArchivi = 2 Then

            nomeXml = "GeneratoriUtenteNet.xml"
            destXml = datiUtentiPath
            xmlGeneratoriUtente.Clear()
            xmlGeneratoriUtente.LoadXmlFile(destXml & nomeXml)
            labTitolo.Content = "Archivio Utente"
            btnAggiungi.Visibility = Windows.Visibility.Visible
            colModify.Visible = True
            ' The user archive restores rows 2 and 3, where the second grid of non-user records
            ' appears.
            grdMainGenera.RowDefinitions(2).Height = New GridLength(5.0)
            grdMainGenera.RowDefinitions(3).Height = GridLength.Auto

        End If

        xmlGen.LoadXmlFile(destXml & nomeXml)
        ' If this changes the selection, the SelectionChanged handlers clear the search text and
        ' filter the still-empty lists. caricaDati below refilters after loading.
        cboTipoSearchGen.SelectedIndex = 0
        cboTipoSearchAltri.SelectedIndex = 0

        If xmlGen IsNot Nothing Then caricaDati()

    End Sub

    Private Sub grdGeneratori_Loaded(sender As Object, e As RoutedEventArgs) Handles grdGeneratori.Loaded
        grdGeneratori.ColumnHeaders.Rows(0).Height = 40.0
    End Sub

    Private Sub grdGeneratoriAltri_Loaded(sender As Object, e As RoutedEventArgs) Handles grdGeneratoriAltri.Loaded
        grdGeneratoriAltri.ColumnHeaders.Rows(0).Height = 40.0
    End Sub

    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        Dim mail As String

        ' Finds the Software element with id IXDEZA in the license XML. Its UserName, passed
        ' through Cripta, becomes the id query value. Without that element the id is empty.
        Dim nodo As Chilkat.Xml = xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA")
        If nodo Is Nothing Then
            mail = ""
        Else
            mail = XMLValueFromPath(nodo, "UserName")
            mail = Cripta(mail)
        End If

        ' Process.Start with a URL opens it in the default browser.
        Process.Start("https://aldenex.com/mc/Generatori/Index.aspx?id=" & mail)

    End Sub

    Private Sub btnApri_Click(sender As Object, e As RoutedEventArgs) Handles btnApri.Click
        Dim mail As String

        Dim nodo As Chilkat.Xml = xmlLicense.SearchForAttribute(xmlLicense, "Software", "id", "IXDEZA")
        If nodo Is Nothing Then
            mail = ""
        Else
            mail = XMLValueFromPath(nodo, "UserName")
            mail = Cripta(mail)
        End If

        Process.Start("https://aldenex.com/mc/Generatori/Index.aspx?id=" & mail)
        nodo = Nothing

    End Sub

    Private Sub btnAggiorna_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiorna.Click
        ' The grid is hidden during the update and shown again in both the success and failure
        ' branches.
        Cursor = Cursors.Wait
        grdUcGen.Visibility = Windows.Visibility.Hidden
        ' Only a successful update reloads xmlGen from disk and rebuilds both grids. On failure
        ' the old data stays displayed.
        If AggiornaArchivioGeneratori(tipoArchivi) Then
            xmlGen.Clear()
            xmlGen.LoadXmlFile(destXml & nomeXml)
            caricaDati()
        Else
            MsgBox("Archivio non aggiornato.", MsgBoxStyle.Exclamation, "IXDEZA")
        End If
        grdUcGen.Visibility = Windows.Visibility.Visible
        Cursor = Cursors.Arrow
    End Sub
    Private Sub btnArchivio_Click(sender As Object, e As RoutedEventArgs)
        Dim ut As String
        ' Column 2 of the top grid holds the record id and column 3 holds the type label that
        ' caricaDati set from NomeTabella.
        Dim idGenerA As String = grdGeneratori.Rows(grdGeneratori.SelectedIndex).Item(2).ToString
        Dim tipoGen As String = grdGeneratori.Rows(grdGeneratori.SelectedIndex).Item(3).ToString

        If idGenerA <> "" AndAlso tipoGen <> "" Then
            ut = getMail()
            ut = Cripta(ut)
            Dim url As String = "https://aldenex.com/mc/Generatori/"

            ' Each type label maps to one page name. For example, tipo "Biomassa" with id "12"
            ' gives Biomassa.aspx?op=Show&ut=<encoded mail>&id=12. A label matching no Case leaves
            ' the page name off, so the query follows the folder directly.
            Select Case tipoGen
                Case "Solare termico"
                    url = url & "SolareT.aspx"
                Case "Solare fotovoltaico"
                    url = url & "SolareF.aspx"
                Case "Biomassa"
                    url = url & "Biomassa.aspx"
                Case "Pompa di calore"
                    url = url & "PompaDiCalore.aspx"
                Case "Combustibile fossile"
                    url = url & "CombustibileFossile.aspx"
            End Select
            url = url & "?op=" & "Show" & "&ut=" & ut & "&id=" & idGenerA
            Process.Start(url)
        End If

    End Sub

    Private Sub btnModifica_Click(sender As Object, e As RoutedEventArgs)
        Dim ut As String
        Dim idGeneA As String = grdGeneratori.Rows(grdGeneratori.SelectedIndex).Item(2).ToString
        Dim tipoGen As String = grdGeneratori.Rows(grdGeneratori.SelectedIndex).Item(3).ToString

        If idGeneA <> "" AndAlso tipoGen <> "" Then
            ut = getMail()
            ut = Cripta(ut)
            Dim url As String = "https://aldenex.com/mc/Generatori/"

            Select Case tipoGen
                Case "Solare termico"
                    url = url & "SolareT.aspx"
                Case "Solare fotovoltaico"
                    url = url & "SolareF.aspx"
                Case "Biomassa"
                    url = url & "Biomassa.aspx"
                Case "Pompa di calore"
                    url = url & "PompaDiCalore.aspx"
                Case "Combustibile fossile"
                    url = url & "CombustibileFossile.aspx"
            End Select
            ' Same URL as btnArchivio_Click except op=Change, which asks the page for edit mode.
            url = url & "?op=" & "Change" & "&ut=" & ut & "&id=" & idGeneA
            Process.Start(url)
        End If
    End Sub

    Private Sub btnArchivioAltri_Click(sender As Object, e As RoutedEventArgs)
        Dim ut As String

        ' In the lower grid the id and type sit one column earlier than in the top grid, in
        ' columns 1 and 2.
        Dim idGeneA As String = grdGeneratoriAltri.Rows(grdGeneratoriAltri.SelectedIndex).Item(1).ToString
        Dim tipoGen As String = grdGeneratoriAltri.Rows(grdGeneratoriAltri.SelectedIndex).Item(2).ToString

        If idGeneA <> "" AndAlso tipoGen <> "" Then
            ut = getMail()
            ut = Cripta(ut)
            Dim url As String = "https://aldenex.com/mc/Generatori/"

            Select Case tipoGen
                Case "Solare termico"
                    url = url & "SolareT.aspx"
                Case "Solare fotovoltaico"
                    url = url & "SolareF.aspx"
                Case "Biomassa"
                    url = url & "Biomassa.aspx"
                Case "Pompa di calore"
                    url = url & "PompaDiCalore.aspx"
                Case "Combustibile fossile"
                    url = url & "CombustibileFossile.aspx"
            End Select
            url = url & "?op=" & "Show" & "&ut=" & ut & "&id=" & idGeneA
            Process.Start(url)
        End If
    End Sub

    Private Sub cboTipoSearchGen_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSearchGen.SelectionChanged
        ' Clearing the text box also raises TextChanged, which filters with "" once more.
        txtBoxSearchGen.Text = ""
        CercaGen("")
    End Sub
    Private Sub cboTipoSearchAltri_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSearchAltri.SelectionChanged
        txtBoxSearchAltri.Text = ""
        CercaAltri("")
    End Sub
    Private Sub txtBoxSearchGen_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtBoxSearchGen.TextChanged
        ' The search text is lowercased here and each field is lowercased in the filter, so
        ' matching ignores case.
        Dim strCerca As String = txtBoxSearchGen.Text.ToLower
        CercaGen(strCerca)
    End Sub

    Private Sub txtBoxSearchAltri_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtBoxSearchAltri.TextChanged
        Dim strCerca As String = txtBoxSearchAltri.Text.ToLower
        CercaAltri(strCerca)
    End Sub

    ''' <summary>
    ''' New collections replace the old ones, so earlier views are dropped. ItemsSource is cleared
    ''' first so the grids hold no view of the discarded lists.
    ''' </summary>
    Private Sub caricaDati()
        listGeneratori = New ObservableCollection(Of cGeneratore)
        listGeneratoriAltri = New ObservableCollection(Of cGeneratore)

        grdGeneratori.ItemsSource = Nothing
        grdGeneratoriAltri.ItemsSource = Nothing
        ' Starts at the first Gen element. The loop then treats every following sibling as a
        ' generator record, whatever its tag.
        Dim nodoD As Chilkat.Xml = XMLPointerToPath(xmlGen, "Gen")
        While nodoD IsNot Nothing
            Dim cod As String = nodoD.FindChild("Codice").Content
            Dim gen As New cGeneratore
            Dim bUt As Boolean = False
            ' A node without a guid attribute gets an empty Guid rather than Nothing.
            If nodoD.HasAttribute("guid") Then
                gen.Guid = nodoD.GetAttrValue("guid")
            Else
                gen.Guid = ""
            End If
            gen.Codice = XMLValueFromPath(nodoD, "Codice")

            ' Maps the table name to the display label that the URL builders switch on. An unknown
            ' table name leaves Tipo unassigned.
            Dim strTipo As String = XMLValueFromPath(nodoD, "NomeTabella")
            If strTipo = "TABSolareTermico" Then
                gen.Tipo = "Solare termico"
            ElseIf strTipo = "TABSolareFotovoltaico" Then
                gen.Tipo = "Solare fotovoltaico"
            ElseIf strTipo = "TABBiomassa" Then
                gen.Tipo = "Biomassa"
            ElseIf strTipo = "TABPdC" Then
                gen.Tipo = "Pompa di calore"
            ElseIf strTipo = "TABCombustibileFossile" Then
                gen.Tipo = "Combustibile fossile"
            End If


            gen.Descrizione = XMLValueFromPath(nodoD, "Descrizione")
            gen.Marca = XMLValueFromPath(nodoD, "Marca")
            ' CDbl uses the current culture and throws if Pnom is empty or not numeric, which
            ' stops the whole load.
            gen.Pnom = CDbl(XMLValueFromPath(nodoD, "Pnom"))

            ' In the user archive only nodes with Utente="true", in any letter case (Option Compare
            ' Text), go to the top grid. All others, and nodes without Utente, go to the lower grid.
            ' In the base archive every node goes to the top grid.
            If tipoArchivi = 2 Then
                If nodoD.GetAttrValue("Utente") = "True" Then
                    bUt = True
                End If
            Else
                bUt = True
            End If
            If bUt Then
                listGeneratori.Add(gen)
            Else
                listGeneratoriAltri.Add(gen)
            End If
            ' NextSibling returns Nothing after the last sibling, which ends the loop.
            nodoD = nodoD.NextSibling
        End While

        ' An empty search string matches every item, since Contains("") is true, so both grids
        ' show their full lists.
        CercaGen("")
        CercaAltri("")

        nodoD = Nothing
    End Sub

    ''' <summary>
    ''' Builds a fresh CollectionViewSource on each call. The filter lambda captures strcerca. Combo
    ''' index 0 searches Codice, and any other index searches Descrizione.
    ''' </summary>
    Private Sub CercaGen(ByVal strcerca As String)
        Dim cvs As New CollectionViewSource
        If strcerca IsNot Nothing Then
            cvs.Source = listGeneratori
            With cvs.View
                If cboTipoSearchGen.SelectedIndex = 0 Then
                    .Filter = Function(item) CType(item, cGeneratore).Codice.ToLower.Contains(strcerca)
                Else
                    .Filter = Function(item) CType(item, cGeneratore).Descrizione.ToLower.Contains(strcerca)
                End If

                grdGeneratori.ItemsSource = cvs.View
                ' The selection is cleared after swapping the source, so the row buttons do not
                ' act on an index from the previous view.
                grdGeneratori.SelectedItem = Nothing
                grdGeneratori.SelectedIndex = -1
            End With
        End If
    End Sub

    ''' <summary>
    ''' Mirrors CercaGen for the lower grid, its list and its own combo box.
    ''' </summary>
    Private Sub CercaAltri(ByVal strcerca As String)
        Dim cvs As New CollectionViewSource
        If strcerca IsNot Nothing Then
            cvs.Source = listGeneratoriAltri
            With cvs.View
                If cboTipoSearchAltri.SelectedIndex = 0 Then
                    .Filter = Function(item) CType(item, cGeneratore).Codice.ToLower.Contains(strcerca)
                Else
                    .Filter = Function(item) CType(item, cGeneratore).Descrizione.ToLower.Contains(strcerca)
                End If

                grdGeneratoriAltri.ItemsSource = cvs.View
                grdGeneratoriAltri.SelectedItem = Nothing
                grdGeneratoriAltri.SelectedIndex = -1
            End With
        End If
    End Sub

End Class
