' Shows a dialog where the user picks a generator from one of two XML archives, either the shared
' tables file or the user file chosen in cboArchivio, and exposes the chosen entry's XML to the
' caller. On load and on each archive change, impostaGeneratori loads the file into xmlGen.
' caricaGeneratori then walks the Gen nodes, filters them by tipoGeneratore and fills
' lstGeneratori, which is bound to the grid. Selecting a row sets generatoreSel, and OK copies the
' matching Gen node into xmlGenSel through selezionaGen. The search box filters the same list
' through a CollectionViewSource view.
Option Compare Text

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports C1.WPF.FlexGrid

Partial Public Class wndGeneratori

    ''' <summary>
    ''' 1 keeps only TABSolareTermico entries, 2 only TABSolareFotovoltaico, and any other value
    ''' (default -1) keeps everything except solar thermal and entries with an empty NomeTabella.
    ''' Set it before the window loads, because caricaGeneratori reads it then.
    ''' </summary>
    Public tipoGeneratore As Integer = -1                       ' Indica quali tipi di generatore visualizzare
    ''' <summary>
    ''' Holds an independent copy of the confirmed Gen node; it stays Nothing unless OK was pressed
    ''' with a selection.
    ''' </summary>
    Public xmlGenSel As Chilkat.Xml
    ''' <summary>
    ''' The New instance is discarded in Loaded, so this is Nothing until a grid row is selected.
    ''' </summary>
    Public generatoreSel As New cGeneratore
    ' -----------------------------------------------------
    ' Variabili private generali della window
    ' -----------------------------------------------------
    Private xmlGen As Chilkat.Xml
    Private lstGeneratori As New ObservableCollection(Of cGeneratore)
    Private nomeXml As String
    ''' <summary>
    ''' Stays True until the first load finishes, so archive selection changes raised during
    ''' initialisation do not trigger a second load.
    ''' </summary>
    Private bPrimo As Boolean = True

    Private Sub wndGeneratori_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            ' Setting DialogResult closes a window opened with ShowDialog and reports a cancel.
            Me.DialogResult = False
        End If
    End Sub

    Private Sub wndGeneratori_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        xmlGen = New Chilkat.Xml
        ' Cleared so a caller reading these after a cancel gets Nothing.
        xmlGenSel = Nothing
        generatoreSel = Nothing
        ' ------------------------------
        ' Carica la lista dei generatori
        ' ------------------------------
        impostaGeneratori()
        bPrimo = False
    End Sub

    Private Sub butOk_Click(sender As Object, e As RoutedEventArgs) Handles butOk.Click
        ' With no row selected, OK does nothing and the window stays open.
        If generatoreSel Is Nothing = False Then
            ' The search is by Codice, so if two entries share a code, the first one in the file
            ' is returned.
            selezionaGen(generatoreSel.Codice)
            Me.DialogResult = True
        End If
    End Sub

    Private Sub butChiudi_Click(sender As Object, e As RoutedEventArgs) Handles butChiudi.Click
        Me.DialogResult = False
    End Sub

    Private Sub cboArchivio_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboArchivio.SelectionChanged
        If bPrimo = False Then
            ' Starts from a fresh document and clears the selection before the other archive is
            ' read.
            xmlGen = New Chilkat.Xml
            generatoreSel = Nothing
            impostaGeneratori()
        End If
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        ' The text is lowercased because the filter predicates lowercase the fields and use
        ' Contains, which is case-sensitive even under Option Compare Text.
        CercaGeneratore(txtSearch.Text.ToLower(), True)
    End Sub

    Private Sub grdGeneratori_Loaded(sender As Object, e As RoutedEventArgs) Handles grdGeneratori.Loaded
        DirectCast(grdGeneratori.ColumnHeaders.Rows(0), Row).Height = 40
    End Sub

    Private Sub grdGeneratori_SelectionChanged(sender As Object, e As CellRangeEventArgs) Handles grdGeneratori.SelectionChanged
        ' Reset first so that an empty selection leaves Nothing; TryCast also yields Nothing for
        ' an item that is not a cGeneratore.
        generatoreSel = Nothing
        If grdGeneratori.SelectedItem Is Nothing = False Then
            generatoreSel = New cGeneratore()
            generatoreSel = TryCast(grdGeneratori.SelectedItem, cGeneratore)
        End If
    End Sub
    ' -----------------------------------------------------------------
    ' Caricamento delle informazioni della tabella dei generatori
    ' -----------------------------------------------------------------
    Private Sub impostaGeneratori()
        ' -----------------------------------------
        ' Carico la tabella dei generatori termici 
        ' -----------------------------------------
        If cboArchivio.SelectedIndex = 0 Then nomeXml = common.tablesPath & "Generatori.xml" Else nomeXml = common.datiUtentiPath & "GeneratoriUtenteNet.xml"
        ' Index 0 reads the shared tables file and any other index reads the user file; nomeXml is
        ' built on the line above.
        xmlGen.LoadXmlFile(nomeXml)
        If xmlGen Is Nothing = False Then caricaGeneratori()

    End Sub
    ' -----------------------------------------------------------------
    ' Carica tutti i generatori presenti nell'archivio selezionato
    ' -----------------------------------------------------------------
    Private Sub caricaGeneratori()
        Dim xmlGenTemp As Chilkat.Xml
        Dim gen As cGeneratore

        xmlGenSel = Nothing
        grdGeneratori.SelectedItem = Nothing
        ' A root flagged as Cdata is expanded with UnzipTree before its nodes are walked.
        If xmlGen.Cdata = True Then xmlGen.UnzipTree()
        lstGeneratori = New ObservableCollection(Of cGeneratore)
        grdGeneratori.ItemsSource = Nothing
        ' Starts at the first Gen node, and the loop then visits each following sibling through
        ' NextSibling.
        xmlGenTemp = mFunctionXml.XMLPointerToPath(xmlGen, "Gen")
        While xmlGenTemp Is Nothing = False
            Dim codice As String = xmlGenTemp.FindChild("Codice").Content

            gen = New cGeneratore
            Dim scegli As Boolean = True
            ' Under Option Compare Text these NomeTabella comparisons ignore case.
            If tipoGeneratore = 1 Then
                ' ------------------------------------
                ' Solo Generatori che producono c.s.
                ' ------------------------------------
                If mFunctionXml.XMLValueFromPath(xmlGenTemp, "NomeTabella") <> "TABSolareTermico" Then scegli = False
            ElseIf tipoGeneratore = 2 Then
                ' ------------------------------------
                ' Solo Generatori che producono en.e.
                ' ------------------------------------
                If mFunctionXml.XMLValueFromPath(xmlGenTemp, "NomeTabella") <> "TABSolareFotovoltaico" Then scegli = False
            Else
                ' -------------------------------------------
                ' Tutti i generatori esclusi i solari termici
                ' -------------------------------------------
                If mFunctionXml.XMLValueFromPath(xmlGenTemp, "NomeTabella") = "TABSolareTermico" Or mFunctionXml.XMLValueFromPath(xmlGenTemp, "NomeTabella") = "" Then scegli = False
            End If
            ' Example: with tipoGeneratore = 2, an entry whose NomeTabella is TABPdC gets scegli =
            ' False and is skipped.
            If scegli = True Then
                ' The guid attribute is optional; when it is absent, an empty string is stored.
                If xmlGenTemp.HasAttribute("guid") Then gen.Guid = xmlGenTemp.GetAttrValue("guid") Else gen.Guid = ""
                gen.Codice = mFunctionXml.XMLValueFromPath(xmlGenTemp, "Codice")
                Dim tipo As String = mFunctionXml.XMLValueFromPath(xmlGenTemp, "NomeTabella")
                ' A table name outside these five leaves Tipo unset by this code.
                If tipo = "TABSolareTermico" Then
                    gen.Tipo = "Solare termico"
                ElseIf tipo = "TABSolareFotovoltaico" Then
                    gen.Tipo = "Solare fotovoltaico"
                ElseIf tipo = "TABBiomassa" Then
                    gen.Tipo = "Biomassa"
                ElseIf tipo = "TABPdC" Then
                    gen.Tipo = "Pompa di calore"
                ElseIf tipo = "TABCombustibileFossile" Then
                    gen.Tipo = "Combustibile fossile"
                End If
                gen.Descrizione = mFunctionXml.XMLValueFromPath(xmlGenTemp, "Descrizione")
                gen.Marca = mFunctionXml.XMLValueFromPath(xmlGenTemp, "Marca")
                ' CDbl converts using the current culture and throws on an empty or non-numeric
                ' Pnom, which aborts the whole load.
                gen.Pnom = CDbl(mFunctionXml.XMLValueFromPath(xmlGenTemp, "Pnom"))
                ' In the user archive, an entry is listed only when its Utente attribute equals
                ' "True" in any letter case.
                If cboArchivio.SelectedIndex = 1 Then
                    ' -------------------------------------
                    ' Elenco dei generatori dell'utente
                    ' -------------------------------------
                    Dim utente As String = xmlGenTemp.GetAttrValue("Utente")
                    If utente.ToUpper <> "True".ToUpper Then scegli = False
                End If
                If scegli = True Then lstGeneratori.Add(gen)
            End If

            xmlGenTemp = xmlGenTemp.NextSibling

        End While
        ' The grid is bound to the new list only after the loop has finished building it.
        grdGeneratori.ItemsSource = lstGeneratori

    End Sub

    ''' <summary>
    ''' Performs a linear scan of xmlGen for the given code and copies the node's XML text into a
    ''' new document, so xmlGenSel does not share nodes with xmlGen.
    ''' </summary>
    Private Sub selezionaGen(ByVal codice As String)
        Dim xmlGenTemp As Chilkat.Xml

        xmlGenSel = Nothing
        If xmlGen Is Nothing = False Then
            xmlGenTemp = mFunctionXml.XMLPointerToPath(xmlGen, "Gen")
            While xmlGenTemp Is Nothing = False
                If xmlGenTemp.FindChild("Codice").Content = codice Then
                    xmlGenSel = New Chilkat.Xml
                    xmlGenSel.LoadXml(xmlGenTemp.GetXml())
                    Exit While
                End If
                xmlGenTemp = xmlGenTemp.NextSibling
            End While
        End If
        xmlGenTemp = Nothing

    End Sub
    ' -----------------------------------------------------
    ' Ricerca nella lista utilizzando un parametro
    ' -----------------------------------------------------
    Public Sub CercaGeneratore(ByVal strcerca As String, ByVal strenabled As Boolean)
        ' Each call builds a new view over lstGeneratori, filters it on the field chosen by the
        ' radio buttons, and binds the view to the grid. strcerca must already be lowercase, and
        ' strenabled sets whether the search box is enabled.
        Dim voceCds As CollectionViewSource
        Dim defaultView As ICollectionView
        Dim result As Object

        voceCds = New CollectionViewSource
        If strcerca Is Nothing = False Then

            voceCds.Source = lstGeneratori
            defaultView = voceCds.View
            ' Example: with rdCod checked, the search "ab" keeps a row whose Codice is "XAB12".
            If rdCod.IsChecked Then
                result = New Predicate(Of Object)(Function(item) DirectCast(item, cGeneratore).Codice.ToLower.Contains(strcerca))
            ElseIf rdTipo.IsChecked Then
                result = New Predicate(Of Object)(Function(item) DirectCast(item, cGeneratore).Tipo.ToLower.Contains(strcerca))
            Else
                ' Description is the fallback field when neither the code nor the type radio
                ' button is checked.
                result = New Predicate(Of Object)(Function(item) DirectCast(item, cGeneratore).Descrizione.ToLower.Contains(strcerca))
            End If
            defaultView.Filter = result
            grdGeneratori.ItemsSource = defaultView
            ' The previous selection is cleared because the filtered view may no longer contain
            ' it.
            grdGeneratori.SelectedIndex = -1
            Me.txtSearch.IsEnabled = strenabled

        End If

    End Sub

End Class
