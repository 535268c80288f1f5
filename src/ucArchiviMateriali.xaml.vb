' Shows one materials archive in a grid and lets the user search it, refresh it and open related
' web pages. On Loaded, tipoArchivi selects the base or user file, reloads the matching shared
' Chilkat Xml tree, loads a private copy into xmlMat and adjusts the toolbar. caricaDati turns
' that tree into listMateriali. Cerca then wraps the list in a filtered view bound to the grid.
' The search box, the search-type combo and the refresh button all pass through these two methods.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Chilkat
Public Class ucArchiviMateriali

    ''' <summary>
    ''' 1 = Archivio materiali in cui non è possibile l'importazione e modifica dell'item selezionato
    ''' 2 = Archivio materiali utente
    ''' </summary>
    ''' <remarks></remarks>
    Public tipoArchivi As Integer

    ''' <summary>
    ''' Raised at the end of every refresh attempt, whether or not the archive update succeeded.
    ''' </summary>
    Public Event AggiornaPannello()


#Region " DEICLARATIONS "

    ''' <summary>
    ''' This is a private tree that feeds only the grid. It is separate from the shared xmlMateriali
    ''' and xmlMaterialiUtente trees, which are loaded from the same file.
    ''' </summary>
    Private xmlMat As Xml
    ''' <summary>
    ''' caricaDati replaces this collection rather than clearing it, so Cerca must build a new view
    ''' afterwards to show the new items.
    ''' </summary>
    Private listMateriali As New ObservableCollection(Of cMateriale)
    Private nomeXml As String
    Private destXml As String

#End Region


    Private Sub ucArchiviMateriali_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        xmlMat = New Xml
        '/*************************************************************************
        ' *** CARICO IL FILE XML CORRETTO
        ' **************************************************************************
        If tipoArchivi = 1 Then
            'archivio dei materiali aggiornato dal file materiali store
            nomeXml = "materiali.xml"
            destXml = tablesPath
            '*** CARICO I MATERIALI BASE
            xmlMateriali.Clear()
            'CARICO DATABASE BASE DEI COMPONENTI
            xmlMateriali.LoadXmlFile(destXml & nomeXml)
            ' When the loaded tree holds CDATA content it is expanded in place with UnzipTree, so
            ' later code can walk its child nodes.
            If xmlMateriali.Cdata = True Then
                xmlMateriali.UnzipTree()
            End If
            ' For archive type 1 the modify column and the add button are hidden, because items in
            ' that archive cannot be changed.
            colModify.Visible = False
            btnAggiungi.Visibility = Visibility.Collapsed
            labTitolo.Content = "Archivio Base"
        ElseIf tipoArchivi = 2 Then
            nomeXml = "MaterialiUtenteNet.xml"
            destXml = datiUtentiPath

            '*** CARICO I MATERIALI UTENTE
            xmlMaterialiUtente.Clear()
            'CARICO DATABASE UTENTE DEI COMPONENTI
            xmlMaterialiUtente.LoadXmlFile(destXml & nomeXml)
            If xmlMaterialiUtente.Cdata = True Then
                xmlMaterialiUtente.UnzipTree()
            End If
            colModify.Visible = True
            btnAggiungi.Visibility = Visibility.Visible
            labTitolo.Content = "Archivio Utente"
        End If
        '*** CARICO IL FILE XML
        xmlMat.LoadXmlFile(destXml & nomeXml)

        cboTipoSearch.SelectedIndex = 0
        '*** POPOLO LA DATA GRID
        If xmlMat IsNot Nothing Then
            caricaDati()
        End If

    End Sub

    Private Sub grdMateriali_Loaded(sender As Object, e As RoutedEventArgs) Handles grdMateriali.Loaded
        grdMateriali.ColumnHeaders.Rows(0).Height = 55
    End Sub

    '/***************************************
    ' *** INSERISCI NUOVO MATERIALE
    ' ***********************************
    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        ' The address from getMail goes through mFunctionXml.Cripta before it is placed in the
        ' query string, so the plain value never appears in the opened address.
        Dim strMail As String = getMail()

        strMail = mFunctionXml.Cripta(strMail)
        ' Process.Start with a web address passes it to the shell, which opens it in the default
        ' browser.
        Process.Start("https://aldenex.com/mc/Materiali/Materiale.aspx?op=Edit&id=" & strMail)
    End Sub

    '/***************************************
    ' *** APRI WEB PAGE ARCHIVIO
    ' ***********************************
    Private Sub btnApri_Click(sender As Object, e As RoutedEventArgs) Handles btnApri.Click
        Dim strMail As String = getMail()

        strMail = mFunctionXml.Cripta(strMail)
        Process.Start("https://aldenex.com/mc/Materiali/Index.aspx?id=" & strMail)
    End Sub

    '/*************************************************************************
    ' *** AGGIORNA L'ARCHIVIO UTENTE 
    ' **************************************************************************
    Private Sub btnAggiorna_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnAggiorna.Click

        'DISABILITO TUTTO IL FORM
        Me.Cursor = Input.Cursors.Wait
        ' The content stays hidden and the wait cursor stays on while the blocking update call
        ' runs.
        grdUcMat.Visibility = Visibility.Collapsed

        ' On success, xmlMat is cleared and reloaded from the same path before caricaDati rebuilds
        ' the list. On failure, the grid keeps its previous rows.
        If AggiornaArchivioMateriali(tipoArchivi) = True Then
            'CARICO L'ARCHIVIO MATERIALI UTENTE
            xmlMat.Clear()
            xmlMat.LoadXmlFile(destXml & nomeXml)
            '** POPOLA IL CONTROLLO
            caricaDati()
        Else
            MsgBox("Archivio non aggiornato.", vbExclamation, "IXDEZA")
        End If

        ' Visibility and the cursor are restored on both paths. CaricaMaterialiUtente and
        ' AggiornaPannello then run whatever the update result was.
        grdUcMat.Visibility = Visibility.Visible
        Me.Cursor = Input.Cursors.Arrow

        'AGGIORNO I MATERIALI UTENTE
        CaricaMaterialiUtente()

        'LANCIO L'EVENTO DI AGGIORNAMENTO DEL PANNELLO PRINCIPALE
        RaiseEvent AggiornaPannello()

    End Sub

    '/*************************************************************************
    ' *** MOSTRA PAGINA DATASHEET MATERIALE SELEZIONATO
    ' **************************************************************************
    Private Sub btnArchivio_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' Index 2 of the selected row supplies the identifier. Prefixing it with an empty string
        ' makes the result a String.
        Dim guidMat As String = "" & grdMateriali.Rows(grdMateriali.SelectedIndex)(2).ToString

        If guidMat <> "" Then
            Dim strMail As String = getMail()

            strMail = mFunctionXml.Cripta(strMail)
            Process.Start("https://aldenex.com/mc/Materiali/Materiale.aspx?op=Show&ut=" & strMail & "&id=" & guidMat)

        End If

    End Sub

    '/*************************************************************************
    ' *** MODIFICA DATASHEET MATERIALE SELEZIONATO
    ' **************************************************************************
    Private Sub btnModifica_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Dim guidMat As String = "" & grdMateriali.Rows(grdMateriali.SelectedIndex)(2).ToString

        If guidMat <> "" Then
            Dim strMail As String = getMail()

            strMail = mFunctionXml.Cripta(strMail)
            ' This differs from the datasheet action only in op=Change, which opens the edit page
            ' for the same identifier.
            Process.Start("https://aldenex.com/mc/Materiali/Materiale.aspx?op=Change&ut=" & strMail & "&id=" & guidMat)

        End If

    End Sub

    '/*************************************************************************
    ' *** RICERCA
    ' **************************************************************************
    Private Sub cboTipoSearch_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSearch.SelectionChanged
        ' If the box held text, clearing it fires TextChanged, so Cerca can run twice. Both calls
        ' use an empty filter, which matches every row.
        txtBoxSearch.Text = ""
        Cerca("")
    End Sub

    Private Sub txtBoxSearch_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles txtBoxSearch.TextChanged
        ' The filter also lowercases Codice or Descrizione, which makes the search a
        ' case-insensitive substring match. For example, typing "LAT" matches the code "lat-01".
        Dim strToSearch As String = txtBoxSearch.Text.ToLower
        Cerca(strToSearch)
    End Sub

    '/*************************************************************************
    ' *** CARICA I DATI
    ' **************************************************************************
    Private Sub caricaDati()

        If xmlMat.Cdata = True Then
            xmlMat.UnzipTree()
        End If

        ' ItemsSource stays Nothing between here and the closing Cerca call, so the grid never
        ' shows the old view over the discarded list.
        listMateriali = New ObservableCollection(Of cMateriale)

        grdMateriali.ItemsSource = Nothing

        ' Starting from the node returned for Materiali, NextSibling moves through the siblings
        ' until it returns Nothing, and each node adds one cMateriale.
        Dim xNode As Xml = XMLPointerToPath(xmlMat, "Materiali")
        While (Not (xNode Is Nothing))
            Dim cdMat As String = xNode.GetAttrValue("id")

            Dim c As New cMateriale
            If xNode.HasAttribute("guid") = True Then
                c.Guid = xNode.GetAttrValue("guid")
            Else
                c.Guid = ""
            End If
            c.Codice = cdMat
            c.Categoria = mFunctionXml.recuperaCategoriaMat(XMLValueFromPath(xNode, "Categoria"))
            c.Descrizione = XMLValueFromPath(xNode, "Descrizione")
            c.Provenienza = XMLValueFromPath(xNode, "Origine_Dei_Dati")
            c.Conduttivita = LoadNum(XMLValueFromPath(xNode, "ConduttivitaCalcolo"))
            c.Spessore = LoadNum(XMLValueFromPath(xNode, "Spessore"))
            c.Conduttanza = LoadNum(XMLValueFromPath(xNode, "Conduttanza"))
            c.MassaVol = LoadNum(XMLValueFromPath(xNode, "Massa_Volumica"))
            c.CapTermica = LoadNum(XMLValueFromPath(xNode, "Capacita_Termica_Specifica"))
            c.ResVap = LoadNum(XMLValueFromPath(xNode, "ResVapDry"))
            c.PermVap = LoadNum(XMLValueFromPath(xNode, "PvaDry"))
            listMateriali.Add(c)

            xNode = xNode.NextSibling()

        End While

        ' Binding with an empty filter shows every loaded row and clears any selection.
        Cerca("")
    End Sub

    Private Sub Cerca(strcerca As String)

        ' A new CollectionViewSource on each call gives a fresh view over the current
        ' listMateriali, so the previous filter is dropped rather than refreshed.
        Dim collView As New CollectionViewSource
        If strcerca IsNot Nothing Then
            'popola il collection view
            collView.Source = listMateriali
            Dim cv As ICollectionView = collView.View

            ' Index 0 filters on Codice and any other index filters on Descrizione. The lambda
            ' captures strcerca, so the view keeps that text until the next call.
            If cboTipoSearch.SelectedIndex = 0 Then
                cv.Filter = Function(item) DirectCast(item, cMateriale).Codice.ToLower().Contains(strcerca)
            Else
                cv.Filter = Function(item) DirectCast(item, cMateriale).Descrizione.ToLower().Contains(strcerca)
            End If
            grdMateriali.ItemsSource = cv
            ' After rebinding no row is selected, so the datasheet and edit actions wait for the
            ' user to pick a row.
            grdMateriali.SelectedItem = Nothing
            grdMateriali.SelectedIndex = -1

        End If

    End Sub

End Class
