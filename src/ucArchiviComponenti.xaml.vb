' Shows the components of one archive in two filterable grids, opaque components in one and
' transparent ones in the other, and opens related web pages in the browser. On load, tipoArchivi
' chooses which XML file to read and how the screen looks. caricaDati then walks the Struttura
' nodes into two observable lists, and CercaOp and CercaTr bind each grid to a filtered view of
' its list. The refresh button rebuilds the archive file and repeats the load. Option Compare Text
' makes the = string tests here ignore case, so a Tipo_Di_Componente of "OPACO" still counts as
' opaque.
Option Compare Text
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports C1.WPF.FlexGrid

Public Class ucArchiviComponenti
    ''' <summary>
    ''' Must be 1 or 2 before the control loads, because the Loaded handler sets the file name and
    ''' folder only for those two values.
    ''' </summary>
    Public tipoArchivi As Integer
    ''' <summary>
    ''' Holds the archive document that caricaDati reads. The refresh button clears and reloads it.
    ''' </summary>
    Private xmlCmp As Chilkat.Xml
    ''' <summary>
    ''' Both lists are replaced with new instances on every caricaDati, so the grids must be rebound
    ''' afterwards, which CercaOp and CercaTr do.
    ''' </summary>
    Dim listOpachi As New ObservableCollection(Of cOpaco)
    Dim listTrasparenti As New ObservableCollection(Of cTrasparente)
    ''' <summary>
    ''' nomeXml and destXml are kept in fields so the refresh button can reload the same file that
    ''' was opened on load.
    ''' </summary>
    Dim nomeXml As String
    Dim destXml As String


    Private Sub ucArchiviComponenti_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        xmlCmp = New Chilkat.Xml

        ' For value 1, the shared xmlAbaco11552 document is also loaded and unzipped. The screen
        ' becomes read-only: the transparent row is collapsed, and the add buttons and modify
        ' columns are hidden.
        If tipoArchivi = 1 Then 'Da file
            nomeXml = "Abaco11552.xml"
            destXml = tablesPath
            xmlAbaco11552.Clear()
            xmlAbaco11552.LoadXmlFile(destXml & nomeXml)
            xmlAbaco11552.UnzipTree()
            labTitolo.Content = "Archivio Base"
            labOpachi.Content = "Opachi (UNI/TR 11552)"
            ' Row 3 of the main grid holds the transparent section. A height of zero hides it, and
            ' case 2 sets it back to Auto.
            grdMainCmp.RowDefinitions(3).Height = New GridLength(0.0) 'Nascondo griglia trasparente
            btnAggiungiOp.Visibility = Windows.Visibility.Collapsed
            btnAggiungiTr.Visibility = Windows.Visibility.Collapsed
            colOpModify.Visible = False
            colTrModify.Visible = False
        ElseIf tipoArchivi = 2 Then 'Da server
            nomeXml = "StruttureUtenteNet.xml"
            destXml = datiUtentiPath
            xmlStrutture.Clear()
            xmlStrutture.LoadXmlFile(destXml & nomeXml)
            labTitolo.Content = "Archivio Utente"
            labOpachi.Content = "Opachi"
            grdMainCmp.RowDefinitions(3).Height = GridLength.Auto
            btnAggiungiOp.Visibility = Windows.Visibility.Visible
            btnAggiungiTr.Visibility = Windows.Visibility.Visible
            colOpModify.Visible = True
            colTrModify.Visible = True
        End If
        ' The local copy is loaded from the same path as the shared document, so caricaDati can
        ' work on it without touching the shared one.
        xmlCmp.LoadXmlFile(destXml & nomeXml)

        ' The search combos start on index 0, which filters on Codice, before the grids are first
        ' filled.
        cboTipoSearchOp.SelectedIndex = 0
        cboTipoSearchTr.SelectedIndex = 0
        If xmlCmp IsNot Nothing Then
            caricaDati()
        End If

    End Sub


    Private Sub btnAggiungiOp_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiOp.Click
        'aprire la pagina webform per l'inserimento dei dati
        'rimando alla pagina Opachi senza parametri, così apre per modificare o per creare un nuovo opaco
        'passo anche mail utente in maniera criptata, qui e nella pagina c'è la funzione da usare: Cripta
        Dim strMail As String = getMail()
        ' The user's mail address is passed through Cripta before it goes into the query string,
        ' and the web page opens in the default browser.
        strMail = Cripta(strMail)
        Process.Start("https://archivio-mc.example/mc/Componenti/Opaco.aspx?op=Edit&id=" & strMail)

    End Sub

    Private Sub btnAggiungiTr_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungiTr.Click
        'aprire la pagina webform per l'inserimento dei dati
        'rimando alla pagina Trasparente senza parametri, così apre per modificare o per creare un nuovo trasparente
        'passo anche mail utente in maniera criptata, qui e nella pagina c'è la funzione da usare: Cripta
        Dim strMail As String = getMail()
        strMail = Cripta(strMail)
        ' Same flow as the opaque add button, but for the transparent form.
        Process.Start("https://archivio-mc.example/mc/Componenti/Trasparente.aspx?op=Edit&id=" & strMail)

    End Sub

    Private Sub btnApri_Click(sender As Object, e As RoutedEventArgs) Handles btnApri.Click
        Dim strMail As String = getMail()
        strMail = Cripta(strMail)
        ' Opens the archive's index page with the same Cripta-encoded mail.
        Process.Start("https://archivio-mc.example/mc/Componenti/Index.aspx?id=" & strMail)

    End Sub

    Private Sub btnAggiorna_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiorna.Click
        Me.Cursor = Cursors.Wait
        ' Both grids are collapsed while the archive is rebuilt and are shown again whatever the
        ' result.
        grdUcCompOp.Visibility = Windows.Visibility.Collapsed
        grdUcCompTr.Visibility = Windows.Visibility.Collapsed
        ' A file is reloaded only when AggiornaArchivioComponenti reports True. Otherwise the
        ' message is shown and the grids keep the data already loaded.
        If AggiornaArchivioComponenti(tipoArchivi) = True Then
            xmlCmp.Clear()
            xmlCmp.LoadXmlFile(destXml & nomeXml)
            caricaDati()
        Else
            MsgBox("Archivio non aggiornato.", vbExclamation, "IXDEZA")
        End If
        grdUcCompOp.Visibility = Windows.Visibility.Visible
        grdUcCompTr.Visibility = Windows.Visibility.Visible
        Me.Cursor = Cursors.Arrow
    End Sub


    ''' <summary>
    ''' The header row height of 55 is set again on every Loaded event, since the event can fire
    ''' more than once.
    ''' </summary>
    Private Sub grdOpachi_Loaded(sender As Object, e As RoutedEventArgs) Handles grdOpachi.Loaded
        'Impostare altezza righe testata come sopra, 55 e farlo ogni volta 
        grdOpachi.ColumnHeaders.Rows(0).Height = 55
    End Sub

    Private Sub grdTrasparenti_Loaded(sender As Object, e As RoutedEventArgs) Handles grdTrasparenti.Loaded
        'Impostare altezza righe testata come sopra, 55 e farlo ogni volta 
        grdTrasparenti.ColumnHeaders.Rows(0).Height = 55
    End Sub

    Private Sub btnOpArchivio_Click(sender As Object, e As RoutedEventArgs)
        ' The component id is read from the cell at column index 2 of the selected row. An empty
        ' id opens nothing.
        Dim idOpaco As String = grdOpachi.Rows(grdOpachi.SelectedIndex)(2).ToString
        If Not idOpaco = "" Then
            Dim strMail As String = getMail()
            strMail = Cripta(strMail)
            ' op=Show with ut carrying the encoded mail and id carrying the component opens the
            ' page for viewing. The modify handler below sends op=Change instead.
            Process.Start("https://archivio-mc.example/mc/Componenti/Opaco.aspx?op=Show&ut=" & strMail & "&id=" & idOpaco)
        End If
    End Sub

    Private Sub btnOpModifica_Click(sender As Object, e As RoutedEventArgs)
        Dim idOpaco As String = grdOpachi.Rows(grdOpachi.SelectedIndex)(2).ToString
        If Not idOpaco = "" Then
            Dim strMail As String = getMail()
            strMail = Cripta(strMail)
            Process.Start("https://archivio-mc.example/mc/Componenti/Opaco.aspx?op=Change&ut=" & strMail & "&id=" & idOpaco)
        End If
    End Sub

    Private Sub btnTrArchivio_Click(sender As Object, e As RoutedEventArgs)
        ' Same id lookup as the opaque buttons, but on the transparent grid.
        Dim idTrasparente As String = grdTrasparenti.Rows(grdTrasparenti.SelectedIndex)(2).ToString
        If Not idTrasparente = "" Then
            Dim strMail As String = getMail()
            strMail = Cripta(strMail)
            Process.Start("https://archivio-mc.example/mc/Componenti/Trasparente.aspx?op=Show&ut=" & strMail & "&id=" & idTrasparente)
        End If
    End Sub

    Private Sub btnTrModifica_Click(sender As Object, e As RoutedEventArgs)
        Dim idTrasparente As String = grdTrasparenti.Rows(grdTrasparenti.SelectedIndex)(2).ToString
        If Not idTrasparente = "" Then
            Dim strMail As String = getMail()
            strMail = Cripta(strMail)
            Process.Start("https://archivio-mc.example/mc/Componenti/Trasparente.aspx?op=Change&ut=" & strMail & "&id=" & idTrasparente)
        End If
    End Sub


    Private Sub cboTipoSearchOp_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSearchOp.SelectionChanged
        ' Clearing the box raises TextChanged only if it held text. CercaOp("") is then called
        ' directly, so the filter always switches to the newly chosen field with every row
        ' visible.
        txtBoxSearchOp.Text = ""
        CercaOp("")
    End Sub

    Private Sub cboTipoSearchTr_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboTipoSearchTr.SelectionChanged
        txtBoxSearchTr.Text = ""
        CercaTr("")
    End Sub


    Private Sub txtBoxSearchOp_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtBoxSearchOp.TextChanged
        ' The text is lowercased because the filters compare it against lowercased Codice or
        ' Descrizione. For example, typing "MUR" matches a Codice of "Mur01".
        Dim strCerca As String = txtBoxSearchOp.Text.ToLower
        CercaOp(strCerca)
    End Sub

    Private Sub txtBoxSearchTr_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtBoxSearchTr.TextChanged
        Dim strCerca As String = txtBoxSearchTr.Text.ToLower
        CercaTr(strCerca)
    End Sub

    Private Sub caricaDati()
        Dim xmlUtente As Chilkat.Xml

        Dim sStrutturaCod As String
        Dim sStrutturaTip As String

        ' When the root reports CDATA content, the tree is unzipped first so the Struttura nodes
        ' can be walked.
        If xmlCmp.Cdata = True Then
            xmlCmp.UnzipTree()
        End If

        listOpachi = New ObservableCollection(Of cOpaco)
        listTrasparenti = New ObservableCollection(Of cTrasparente)
        ' The grids are unbound before the new lists are filled, so they do not point at the old
        ' collections in the meantime.
        grdOpachi.ItemsSource = Nothing
        grdTrasparenti.ItemsSource = Nothing

        'verifico tag struttura
        xmlUtente = XMLPointerToPath(xmlCmp, "Struttura")
        ' The loop visits the first Struttura node and then each following sibling. Nodes whose
        ' Tipo_Di_Componente is neither Opaco nor Trasparente are skipped.
        Do Until xmlUtente Is Nothing
            sStrutturaCod = xmlUtente.GetAttrValue("id")
            sStrutturaTip = xmlUtente.GetAttrValue("Tipo_Di_Componente")

            If sStrutturaTip = "Opaco" Then
                caricaOpaco(xmlUtente, sStrutturaCod)
            ElseIf sStrutturaTip = "Trasparente" Then
                caricaTrasparente(xmlUtente, sStrutturaCod)
            End If
            xmlUtente = xmlUtente.NextSibling
        Loop
        ' Passing an empty search string binds each grid to a view that shows every row, because
        ' Contains("") is true for any text.
        CercaOp("")
        CercaTr("")
    End Sub

    'carica in listOpachi gli opachi
    Private Sub caricaOpaco(ByVal xmlStrut As Chilkat.Xml, ByVal cod As String)
        Dim xmlDatiComponente As New Chilkat.Xml
        Dim xmlOutput As New Chilkat.Xml

        ''''''''''''''''''''''''''''''''''''''''''
        'OPACHI
        Dim iOpaco As New cOpaco

        ' A missing guid attribute leaves an empty Guid rather than Nothing.
        If xmlStrut.HasAttribute("guid") Then
            iOpaco.Guid = xmlStrut.GetAttrValue("guid")
        Else
            iOpaco.Guid = ""
        End If
        iOpaco.Codice = cod
        ' Descrizione is read from a child of the Struttura node, and Codice comes from its id
        ' attribute.
        iOpaco.Descrizione = XMLValueFromPath(xmlStrut, "Descrizione")
        'giacitura
        xmlDatiComponente = xmlStrut.GetChildWithTag("Dati_Componente")
        If xmlDatiComponente IsNot Nothing Then
            ' The "|" path reaches the Descrizione child under Giacitura.
            iOpaco.Giacitura = XMLValueFromPath(xmlDatiComponente, "Giacitura|Descrizione")
            xmlOutput = xmlDatiComponente.GetChildWithTag("Output")

            ' If Dati_Componente or Output is missing, the numeric properties keep their defaults,
            ' but the component is still added to the list.
            If xmlOutput IsNot Nothing Then
                'opachi
                iOpaco.Spessore = LoadNum(XMLValueFromPath(xmlOutput, "Spessore"))
                iOpaco.massaSup = LoadNum(XMLValueFromPath(xmlOutput, "Massa_Superficiale"))
                iOpaco.Rsi = LoadNum(XMLValueFromPath(xmlOutput, "Rsi"))
                iOpaco.resistMat = LoadNum(XMLValueFromPath(xmlOutput, "Resistenza_Materiali"))
                iOpaco.Rse = LoadNum(XMLValueFromPath(xmlOutput, "Rse"))
                iOpaco.resist = LoadNum(XMLValueFromPath(xmlOutput, "Resistenza"))
                iOpaco.trasmitTerm = LoadNum(XMLValueFromPath(xmlOutput, "Trasmittanza_Termica"))
                ' Internal and External are children of the same Capacita_Termica_Specifica node,
                ' and the three periodic values share the Periodic_Thermal_Transmittance node.
                iOpaco.CapTermicaInt = LoadNum(XMLValueFromPath(xmlOutput, "Capacita_Termica_Specifica|Internal"))
                iOpaco.CapTermicaExt = LoadNum(XMLValueFromPath(xmlOutput, "Capacita_Termica_Specifica|External"))
                iOpaco.trasmitTermPeriodica = LoadNum(XMLValueFromPath(xmlOutput, "Periodic_Thermal_Transmittance|Value"))
                iOpaco.trasmitTermPeriodicaAt = LoadNum(XMLValueFromPath(xmlOutput, "Periodic_Thermal_Transmittance|DecrementFactor"))
                iOpaco.trasmitTermPeriodicaSf = LoadNum(XMLValueFromPath(xmlOutput, "Periodic_Thermal_Transmittance|TimeShift"))
            End If
        End If
        ' Components are added in document order, which is the order the grid shows when no search
        ' is active.
        listOpachi.Add(iOpaco)

        xmlOutput = Nothing
        xmlDatiComponente = Nothing
    End Sub

    'carica in listTrasparenti i trasparenti
    Private Sub caricaTrasparente(ByVal xmlStrut As Chilkat.Xml, ByVal cod As String)
        Dim xmlDatiComponente As New Chilkat.Xml
        Dim xmlOutput As New Chilkat.Xml

        ''''''''''''''''''''''''''''''''''''''''''
        'TRASPARENTI
        Dim iTrasparente As New cTrasparente

        If xmlStrut.HasAttribute("guid") Then
            iTrasparente.Guid = xmlStrut.GetAttrValue("guid")
        Else
            iTrasparente.Guid = ""
        End If
        iTrasparente.Codice = cod
        ' Built the same way as an opaque component, but reads only the five transmittance and
        ' resistance values from Output.
        iTrasparente.Descrizione = XMLValueFromPath(xmlStrut, "Descrizione")
        xmlDatiComponente = xmlStrut.GetChildWithTag("Dati_Componente")
        If xmlDatiComponente IsNot Nothing Then
            xmlOutput = xmlDatiComponente.GetChildWithTag("Output")

            If xmlOutput IsNot Nothing Then
                'trasparenti
                iTrasparente.resistTerm = LoadNum(XMLValueFromPath(xmlOutput, "Resistenza"))
                iTrasparente.trasmitTerm = LoadNum(XMLValueFromPath(xmlOutput, "Trasmittanza_Termica"))
                iTrasparente.resistTermAgg = LoadNum(XMLValueFromPath(xmlOutput, "Resistenza_Termica_Aggiuntiva"))
                iTrasparente.trasmitTermSerr = LoadNum(XMLValueFromPath(xmlOutput, "Trasmittanza_Totale"))
                ' Ag is read from the Serramento_Interno child of Output.
                iTrasparente.AgVet = LoadNum(XMLValueFromPath(xmlOutput, "Serramento_Interno|Ag"))
            End If
        End If
        listTrasparenti.Add(iTrasparente)

        xmlOutput = Nothing
        xmlDatiComponente = Nothing
    End Sub


#Region "Funzioni private"
    Private Sub CercaOp(strcerca As String)
        ' A new CollectionViewSource is made on each call, so the grid always gets a view over the
        ' current listOpachi instance.
        Dim l As New CollectionViewSource
        Dim v As ICollectionView = Nothing
        ' A Nothing search string leaves the grid binding unchanged.
        If strcerca IsNot Nothing Then
            l.Source = listOpachi
            v = l.View
            ' Index 0 filters on Codice and any other index filters on Descrizione. The search
            ' string is expected already lowercased.
            If cboTipoSearchOp.SelectedIndex = 0 Then
                v.Filter = Function(item As Object) CType(item, cOpaco).Codice.ToLower().Contains(strcerca)
            Else
                v.Filter = Function(item As Object) CType(item, cOpaco).Descrizione.ToLower().Contains(strcerca)
            End If
            grdOpachi.ItemsSource = v
            ' The selection is cleared so the row buttons cannot act on a row that the new filter
            ' has moved or hidden.
            grdOpachi.SelectedItem = Nothing
            grdOpachi.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Same as CercaOp, applied to listTrasparenti and the transparent grid.
    ''' </summary>
    Private Sub CercaTr(strcerca As String)
        Dim l As New CollectionViewSource
        Dim v As ICollectionView = Nothing
        If strcerca IsNot Nothing Then
            l.Source = listTrasparenti
            v = l.View
            If cboTipoSearchTr.SelectedIndex = 0 Then
                v.Filter = Function(item As Object) CType(item, cTrasparente).Codice.ToLower().Contains(strcerca)
            Else
                v.Filter = Function(item As Object) CType(item, cTrasparente).Descrizione.ToLower().Contains(strcerca)
            End If

            grdTrasparenti.ItemsSource = v
            grdTrasparenti.SelectedItem = Nothing
            grdTrasparenti.SelectedIndex = -1
        End If
    End Sub

#End Region

End Class
