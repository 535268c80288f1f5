' WPF user control that edits the thermal capacity of one zone, kept as Elemento children of the
' zone's Capacita_Termica node, in one of three modes picked in cboOrigineDati: one table-based
' entry whose value comes from construction choices, manual analytic entries, or manual entries
' mixed with ones generated from the zone's envelope. On Loaded it takes xmlElemento from the
' host, makes sure id_Origine is set, fills the combos and restores the stored mode;
' cboOrigineDati_SelectionChanged then loads either the table panel or the cCapTerm list.
' Selecting a list item stores its guid in selectedGuid, and caricaDati, SalvaCTA and btnElimina
' all find the XML node by that guid. Import deletes every Elemento marked Auto and rebuilds them
' from the rooms' envelope and the structure library; those items get a tinted background and a
' disabled edit grid. Salva runs ValidateField, then writes the table entry or the selected
' element back.
Option Compare Text
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml
Imports Chilkat

Public Class ucCapacitaTermica
    ''' <summary>
    ''' Label text for lblCapacitaTermica when the capacity is per square metre of surface;
    ''' CaricaDatiDaCodice picks it for structures whose component type code is 1.
    ''' </summary>
    Public Const STR_CAPACITA_TERMICA_AREICA As String = "Capacità termica areica [kJ/(m²·K)]"
    ''' <summary>
    ''' Label text when the capacity is a total for the element; CaricaDatiDaCodice picks it for
    ''' floor-on-ground structures, whose surface is fixed at 1 so the total fits in the same
    ''' Capacita field.
    ''' </summary>
    Public Const STR_CAPACITA_TERMICA = "Capacità termica [kJ/K]"


    ''' <summary>
    ''' Zone node the host assigns before the control loads; Loaded reads its guid and its
    ''' Capacita_Termica child, and btnImporta replaces it with the matching Zona found in
    ''' xmlProgetto.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Backing collection for lstCapacita in the analytic modes; list positions equal collection
    ''' positions, which btnElimina and AggiungiElemento rely on. CaricaCapacitaTermica swaps in a
    ''' new instance, so ItemsSource has to be set again after that.
    ''' </summary>
    Private cCapTerm As New ObservableCollection(Of cCapacita)
    ''' <summary>
    ''' The zone's Capacita_Termica node; its id_Origine attribute stores the mode as combo index +
    ''' 1 and its Elemento children hold the entries.
    ''' </summary>
    Private xmlCapacita As Chilkat.Xml
    ''' <summary>
    ''' Guid of the Elemento being edited, the only link between the selected list item and its XML
    ''' node; empty means nothing is selected, and SalvaCTA then writes no analytic element.
    ''' </summary>
    Private selectedGuid As String = ""
    ''' <summary>
    ''' Guid of the zone, kept so btnImporta can find the zone again under Edifici|Edificio|Zone in
    ''' xmlProgetto.
    ''' </summary>
    Private zonaGuid As String = ""

    ''' <summary>
    ''' True while Loaded sets up the controls, so cboOrigineDati_SelectionChanged asks nothing
    ''' about deleting automatic elements for changes made by code.
    ''' </summary>
    Private bCarica As Boolean

    ''' <summary>
    ''' Loads the zone's data when the control is shown: resolves Capacita_Termica, fills the
    ''' combos, clears the form, restores the stored mode, then hooks the events of txtCodice.
    ''' </summary>
    Private Sub ucCapacitaTermica_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Set before anything touches the combos, because Azzera and the SelectedIndex change
        ' below both raise cboOrigineDati_SelectionChanged.
        bCarica = True
        If xmlElemento IsNot Nothing Then
            zonaGuid = xmlElemento.GetAttrValue("guid")
            xmlCapacita = xmlElemento.GetChildWithTag("Capacita_Termica")
            ' SistemaXML adds id_Origine when the node has none, so the restore below finds a mode
            ' attribute whenever the node exists.
            SistemaXML()
        End If
        ' The combos must hold their items before Azzera and the mode restore set SelectedIndex
        ' values on them.
        popolaCombo()
        Azzera()
        If xmlCapacita IsNot Nothing Then
            ' Example: a stored id_Origine of 3 selects index 2, the automatic-and-manual mode; a
            ' value of 0, which SistemaXML writes for a node without children, selects index -1
            ' and leaves no mode chosen.
            Dim idOrigineDati As Integer = -1
            If xmlCapacita.HasAttribute("id_Origine") Then
                idOrigineDati = LoadNum(xmlCapacita.GetAttrValue("id_Origine"))
            End If
            If idOrigineDati <> -1 Then
                ' This selection raises cboOrigineDati_SelectionChanged, which loads the table
                ' entry or the analytic list and shows the matching panel.
                cboOrigineDati.SelectedIndex = idOrigineDati - 1
            End If
        End If
        ' Handlers are attached after the data is loaded; txtCodice raises these events when the
        ' user asks for the component list or for the data of a typed code.
        AddHandler txtCodice.CaricaComponenti, AddressOf CaricaComponentiOPachi
        AddHandler txtCodice.CaricaDati, AddressOf CaricaDatiDaCodice
        bCarica = False
    End Sub

    ''' <summary>
    ''' Runs for every mode change, whether made by the user or by code: it may first purge
    ''' automatic elements, then always reloads the data and toggles panProspetto, panAnal and
    ''' panImporta.
    ''' </summary>
    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        If Not bCarica Then
            If e.RemovedItems.Count > 0 Then
                ' Only leaving the automatic-and-manual mode, item index 2, while the list still
                ' holds automatic items leads to the prompt; the comparison is made on the item
                ' text.
                If e.RemovedItems(0).ToString = cboOrigineDati.Items.Item(2).ToString AndAlso IsCapacitaAutomatiche() Then
                    If MessageBox.Show("Continuando verranno cancellati gli elementi importati in automatico. L'operazione non sarà reversibile. Continuare?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                        ' Deletes only the XML nodes; CaricaCapacitaTermica below rebuilds
                        ' cCapTerm from the XML, so the list drops them too.
                        eliminaCapacitaAutomatica()
                    Else
                        ' Going back to index 2 raises this handler again; in that nested call the
                        ' removed item is the newly chosen mode, not item 2, so no prompt appears,
                        ' and the outer call then carries on with index 2 selected.
                        cboOrigineDati.SelectedIndex = 2
                    End If
                End If
            End If
        End If
        ' Runs before the panel toggles, also for index -1, where it loads nothing.
        CaricaCapacitaTermica()
        panProspetto.Visibility = Visibility.Collapsed
        panAnal.Visibility = Visibility.Collapsed
        ' Index 0 shows only the table panel; indexes 1 and 2 show the analytic panel, and only
        ' index 2 also shows the import panel. With index -1 both main panels stay collapsed.
        If cboOrigineDati.SelectedIndex = 0 Then
            panProspetto.Visibility = Visibility.Visible
            panAnal.Visibility = Visibility.Collapsed
        Else
            panProspetto.Visibility = Visibility.Collapsed
            panAnal.Visibility = Visibility.Visible
            If cboOrigineDati.SelectedIndex = 1 Then
                panImporta.Visibility = Visibility.Collapsed
            Else
                panImporta.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Index -1, as after Azzera, after a deletion or when the collection is emptied, is ignored,
    ''' so selectedGuid keeps its last value.
    ''' </summary>
    Private Sub lstCapacita_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstCapacita.SelectionChanged
        If lstCapacita.SelectedIndex <> -1 Then
            Dim cCapacita As cCapacita = TryCast(lstCapacita.SelectedItem, cCapacita)
            selectedGuid = ""
            If cCapacita IsNot Nothing Then
                selectedGuid = cCapacita.Guid
                If selectedGuid <> "" Then
                    caricaDati()
                    ' Automatic items cannot be edited field by field here, since the grid is
                    ' disabled; they can still be deleted, or duplicated into an editable copy.
                    If cCapacita.Automatico Then
                        grdDati.IsEnabled = False
                    Else
                        grdDati.IsEnabled = True
                    End If
                    grdDati.Visibility = Visibility.Visible
                End If
            Else
                resettaDati()
                grdDati.Visibility = Visibility.Collapsed
            End If
            gestPulsanti()
        End If
    End Sub

    ''' <summary>
    ''' Creates the XML node at once with only its guid, so caricaDati and SalvaCTA can find it by
    ''' selectedGuid; its content is written on the next save. xmlCapacita has to be set for this to
    ''' work.
    ''' </summary>
    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        Dim cCap = New cCapacita
        cCap.Guid = getGUID()
        cCap.Descrizione = "Nuovo elemento"
        cCap.Codice = ""
        cCap.Origine = ""
        cCap.Automatico = False
        cCap.Capacita = 0
        cCap.Superficie = 0
        cCap.Sfondo = "#ffffff"
        Dim xnew As Chilkat.Xml = xmlCapacita.NewChild("Elemento", "")
        xnew.AddAttribute("guid", cCap.Guid)
        AggiungiElemento(cCap)
    End Sub

    ''' <summary>
    ''' Clones the selected element's XML, gives the clone a new guid and marks it manual, so a copy
    ''' of an automatic element becomes editable and is kept when automatic elements are deleted.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        Dim cCapacita As cCapacita = TryCast(lstCapacita.SelectedItem, cCapacita)
        If cCapacita IsNot Nothing And xmlCapacita IsNot Nothing Then
            Dim cCapTmp As New cCapacita
            Dim xn0 As Chilkat.Xml = getElementoSelezionato(cCapacita.Guid)
            Dim xntmp As New Chilkat.Xml
            ' The GetXml and LoadXml round trip yields a tree separate from the source node, so
            ' changing the copy leaves the original alone.
            xntmp.LoadXml(xn0.GetXml)
            cCapTmp = leggiXmlLst(xntmp)
            cCapTmp.Guid = getGUID()
            cCapTmp.Automatico = False
            xntmp.UpdateAttribute("guid", cCapTmp.Guid)
            ' Auto False keeps the copy out of the deletions done on import and by
            ' eliminaCapacitaAutomatica.
            xntmp.UpdateChildContent("Auto", False)
            xmlCapacita.AddChildTree(xntmp)
            xntmp = Nothing
            AggiungiElemento(cCapTmp)
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then removes the item from cCapTerm and its Elemento from the XML,
    ''' and clears the edit fields.
    ''' </summary>
    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        If lstCapacita.SelectedIndex <> -1 Then
            Dim i As Integer
            ' Because lstCapacita is bound to cCapTerm, the list index is also the collection
            ' index.
            i = lstCapacita.Items.IndexOf(lstCapacita.SelectedItem)
            If MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " & cCapTerm.Item(i).Descrizione & "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                cCapTerm.RemoveAt(i)
                lstCapacita.Items.Refresh()
                ' Removing the selected item from the bound collection drops the selection to -1,
                ' which lstCapacita_SelectionChanged ignores, so selectedGuid still holds the
                ' removed element's guid here.
                Dim xn0 As Chilkat.Xml = xmlCapacita.GetChildWithAttr("Elemento", "guid", selectedGuid)
                If xn0 IsNot Nothing Then
                    xn0.RemoveFromTree()
                    xn0 = Nothing
                End If
                selectedGuid = ""
                resettaDati()
                grdDati.Visibility = Visibility.Collapsed
                lstCapacita.SelectedIndex = -1
                gestPulsanti()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Empties Capacita_Termica of every Elemento, automatic ones included, and clears the list and
    ''' the edit fields; id_Origine survives because RemoveAllChildren removes only child elements.
    ''' </summary>
    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click
        If MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
            xmlElemento.GetChildWithTag("Capacita_Termica").RemoveAllChildren()
            ' Re-reading the child keeps xmlCapacita on the live node; SistemaXML then acts only
            ' if id_Origine is missing.
            xmlCapacita = xmlElemento.GetChildWithTag("Capacita_Termica")
            SistemaXML()
            selectedGuid = ""
            resettaDati()
            lstCapacita.SelectedIndex = -1
            lstCapacita.SelectedItem = Nothing
            cCapTerm.Clear()
            grdDati.Visibility = Visibility.Collapsed
            gestPulsanti()
        End If
    End Sub
    ''' <summary>
    ''' Regenerates the automatic elements from the zone's envelope, then reloads the list from the
    ''' XML and selects its first item.
    ''' </summary>
    Private Sub btnImporta_Click(sender As Object, e As RoutedEventArgs) Handles btnImporta.Click
        ' Works on the current xmlElemento before it is re-resolved below, so the import lands in
        ' the node this control was given.
        caricaCapacitaTermicaDaTrasmissione()
        ' With a zone guid the control switches to the Zona of xmlProgetto that has that guid; an
        ' empty guid keeps the host's node.
        If zonaGuid <> "" Then
            Dim xn0 As Chilkat.Xml = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone")
            xmlElemento = xn0.GetChildWithAttr("Zona", "guid", zonaGuid)
            xn0 = Nothing
        End If
        If xmlElemento IsNot Nothing Then
            xmlCapacita = xmlElemento.GetChildWithTag("Capacita_Termica")
        End If
        lstCapacita.SelectedIndex = -1
        cCapTerm.Clear()
        ' ItemsSource is cleared first because WPF does not allow Items.Clear while an ItemsSource
        ' is set.
        lstCapacita.ItemsSource = Nothing
        lstCapacita.Items.Clear()
        If xmlCapacita IsNot Nothing Then
            ' Fills the same cCapTerm cleared above; if id_Origine is still 1 it reads nothing and
            ' the list stays empty.
            leggiCapacitaAnalitica()
            lstCapacita.ItemsSource = cCapTerm
            If lstCapacita.Items.Count > 0 Then
                lstCapacita.SelectedIndex = 0
                selectedGuid = cCapTerm(0).Guid
                If selectedGuid <> "" Then
                    caricaDati()
                    If cCapTerm(0).Automatico Then
                        grdDati.IsEnabled = False
                    Else
                        grdDati.IsEnabled = True
                    End If
                    grdDati.Visibility = Visibility.Visible
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Lays out the edit grid for the element's origin: index 0, a typed value, collapses rows 5
    ''' and 7 and lets the user enter the capacity; index 1, a value from a structure code, shows
    ''' those rows and locks the capacity box, which CaricaDatiDaCodice fills. Row 6 is left as it
    ''' is, and index -1 changes nothing.
    ''' </summary>
    Private Sub cboOrigine_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigine.SelectionChanged
        Select Case cboOrigine.SelectedIndex
            Case 0
                grdDati.RowDefinitions(3).Height = New GridLength(32)
                grdDati.RowDefinitions(4).Height = New GridLength(32)
                grdDati.RowDefinitions(5).Height = New GridLength(0)
                grdDati.RowDefinitions(7).Height = New GridLength(0)
                txtCapTermica.IsEnabled = True
            Case 1
                grdDati.RowDefinitions(3).Height = New GridLength(32)
                grdDati.RowDefinitions(4).Height = New GridLength(32)
                grdDati.RowDefinitions(5).Height = New GridLength(32)
                grdDati.RowDefinitions(7).Height = New GridLength(32)
                txtCapTermica.IsEnabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Opens the table-picker dialog on the named page; ValoreP packs its results as fields
    ''' separated by the ?mci? token, the first being a capacity and the next five the combo
    ''' indexes.
    ''' </summary>
    Private Sub btnFindProspetto_Click(sender As Object, e As RoutedEventArgs) Handles btnFindProspetto.Click
        Dim frmF As New frmProspettoNew
        frmF.NomeFile = "11300-1_Prospetto_22.htm"
        frmF.dimensionaFrm()
        If frmF.ShowDialog AndAlso frmF.ValoreP <> "" Then
            ' RemoveEmptyEntries drops empty fields, so one empty field shifts every later field
            ' down by one position; six non-empty fields are expected.
            Dim arrValue() = frmF.ValoreP.Split(New String() {"?mci?"}, StringSplitOptions.RemoveEmptyEntries)
            ' Each combo change runs CalcolaCapacitaTermica, which rewrites txtCapTermicaProsp;
            ' the first field is then put in txtCapTermica.
            cboIntonaci.SelectedIndex = LoadNum(arrValue(1))
            cboIsolamento.SelectedIndex = LoadNum(arrValue(2))
            cboParetiExt.SelectedIndex = LoadNum(arrValue(3))
            cboPavimenti.SelectedIndex = LoadNum(arrValue(4))
            cboPiani.SelectedIndex = LoadNum(arrValue(5))
            txtCapTermica.Text = arrValue(0)
        End If
    End Sub

    ''' <summary>
    ''' All five construction combos recompute the table value in txtCapTermicaProsp on any change,
    ''' including the changes made by code in Azzera and leggiCapacitaProspetto.
    ''' </summary>
    Private Sub cboIntonaci_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboIntonaci.SelectionChanged
        CalcolaCapacitaTermica()
    End Sub
    Private Sub cboIsolamento_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboIsolamento.SelectionChanged
        CalcolaCapacitaTermica()
    End Sub
    Private Sub cboParetiExt_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboParetiExt.SelectionChanged
        CalcolaCapacitaTermica()
    End Sub
    Private Sub cboPavimenti_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPavimenti.SelectionChanged
        CalcolaCapacitaTermica()
    End Sub
    Private Sub cboPiani_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboPiani.SelectionChanged
        CalcolaCapacitaTermica()
    End Sub

    ''' <summary>
    ''' Changing side reloads the capacity for the typed code, because opaque structures carry
    ''' separate Internal and External values; -1 is ignored.
    ''' </summary>
    Private Sub cboLato_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboLato.SelectionChanged
        If cboLato.SelectedIndex <> -1 Then
            CaricaDatiDaCodice()
        End If
    End Sub

    ''' <summary>
    ''' Char.IsNumber accepts any Unicode numeric character, not just 0-9, while minus signs and
    ''' letters are blocked. A typed "." or "," is entered as common.separatoreDecimale at the caret.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim t As TextBox = sender
            t.SelectedText = common.separatoreDecimale
            ' After SelectedText is assigned the new separator is the selection, so this puts the
            ' caret just past it; Handled then keeps the typed character from being inserted too.
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub
#Region "IMPORTA_CAPACITA_TERMICA_PER_OGNI_LOCALE"
    ''' <summary>
    ''' Batch import over every Zona of the project through an XSLT stylesheet shipped in a
    ''' password-protected zip, instead of the node walk of AutoImportaCTA; only zones whose
    ''' Capacita_Termica has id_Origine 2, that is combo index 1, go to CaricoCTAdaXLST.
    ''' </summary>
    Private Sub CaricaCtaDaTrasmissionePerTutteLezone()
        ' Temporary working folder shared with CaricoCTAdaXLST, which writes read.xml and
        ' write.xml into it.
        Dim extractPath As String = IO.Path.GetTempPath() & "MC\"
        'cancelliamo tutto prima di iniziare
        If System.IO.Directory.Exists(extractPath) Then
            ' Deleting the folder first means ExtractAll fills an empty folder and no file from an
            ' earlier run is left behind.
            System.IO.Directory.Delete(extractPath, True)
        End If
        Dim xnz As Chilkat.Xml = XMLPointerToPath(xmlProgetto, "Edifici|Edificio|Zone|Zona")
        If xnz IsNot Nothing Then
            'estrae il file xslt
            Dim zip As New Ionic.Zip.ZipFile(My.Application.Info.DirectoryPath & "\xml\xslt.zip")
            zip.Password = "ZIP_PASSWORD_PLACEHOLDER"
            zip.ExtractAll(extractPath)
            zip.Dispose()
            'prepara il foglio di stile x la trasformazione
            Dim xsltT As New System.Xml.Xsl.XslCompiledTransform()
            ' The stylesheet is compiled once and reused for every zone.
            xsltT.Load(extractPath & "captermica\importa_da_locali.xsl")
            Do Until xnz Is Nothing
                If XMLPointerToPath(xnz, "Capacita_Termica").GetAttrValue("id_Origine") = 2 Then
                    CaricoCTAdaXLST(xmlElemento, extractPath, xsltT)
                End If
                xnz = xnz.NextSibling()
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the automatic elements of the current zone: every Elemento whose Auto child reads
    ''' True is removed, then AutoImportaCTA appends fresh ones under the same Capacita_Termica
    ''' node.
    ''' </summary>
    Private Sub caricaCapacitaTermicaDaTrasmissione()
        Dim xnz As Chilkat.Xml = xmlElemento
        If xnz IsNot Nothing Then

            Dim tmp As Chilkat.Xml
            'cancella dalla la capacita termica tutti gli elementi identificati con "auto: True"
            tmp = XMLPointerToPath(xnz, "Capacita_Termica|Elemento")
            Do Until tmp Is Nothing
                ' The next sibling is read before RemoveFromTree, because a node taken out of the
                ' tree no longer leads to its former siblings.
                Dim tmpDopo As Chilkat.Xml = tmp.NextSibling()
                ' With Option Compare Text this match ignores case, so an Auto of true or TRUE is
                ' removed as well.
                If XMLValueFromPath(tmp, "Auto") = "True" Then
                    tmp.RemoveFromTree()
                End If
                tmp = tmpDopo
            Loop
            'esegue la trasformazione scrivendo gli elementi trovati nel nodo seguente
            Dim xncta As Chilkat.Xml = XMLPointerToPath(xnz, "Capacita_Termica")
            AutoImportaCTA(xnz, xncta)
        End If
    End Sub
    ''' <summary>
    ''' Walks each Ambiente of the zone and, for every envelope element of origin Da progetto and
    ''' the expected component type, writes one or two automatic Elemento nodes into xncta, taking
    ''' description and capacity from the structure library and surfaces from SommaSuperficiXCta.
    ''' Surfaces are summed over all rooms for the same guid or structure code, and summed nodes are
    ''' removed from a working copy, so each structure yields its elements only once per zone.
    ''' </summary>
    Private Sub AutoImportaCTA(xnz As Chilkat.Xml, xncta As Chilkat.Xml)
        Dim xtmp As New Chilkat.Xml
        Dim xna, xnp As Chilkat.Xml

        ' The loops walk the real zone, while the sums and removals work on the copy xtmp, so the
        ' project tree keeps its envelope elements.
        xna = XMLPointerToPath(xnz, "Ambienti|Ambiente")
        ' Copy of the whole zone; SommaSuperficiXCta deletes nodes from it as it counts them.
        xtmp.LoadXml(xnz.GetXml)

        Do Until xna Is Nothing
            '////////////CAPACITA TERMICA DA INVOLUCRO ESTERNO
            'CTA da involucro ESTERNO
            xnp = XMLPointerToPath(xna, "Elementi|Esterno|Elemento")
            ' Example: two rooms each list an Esterno element with structure code M1, with heating
            ' and cooling areas of 10 in one and 12 in the other. At the first, both sums are 22,
            ' equal and nonzero, so one element of 22 with the source's own flags is written; at
            ' the second, its copy is already gone, both sums are 0 and nothing is written.
            Do Until xnp Is Nothing
                Dim codiceS, descrizione, guid As String
                Dim svalue, suC, suCparz, suHparz As Single
                'serve per escludere le strutture di calcolo
                If XMLValueFromPath(xnp, "Origine_Dei_Dati|Descrizione") = "Da progetto" AndAlso XMLValueFromPath(xnp, "Tipo_Di_Componente|Acronimo") = "OP" Then
                    'presupponiamo che sia un componente orizzontale tipo solaio o tetto
                    codiceS = XMLValueFromPath(xnp, "Codice_Struttura")
                    guid = xnp.GetAttrValue("guid")
                    suCparz = 0 : suHparz = 0
                    ' Fills descrizione and svalue from the Opachi library entry for the code; the
                    ' capacity is the areic Internal value.
                    RecuperaCTAdaStruttura(codiceS, "Opachi", descrizione, svalue, suC)
                    ' Heating areas build up in suCparz and cooling areas in suHparz, since the
                    ' ByRef parameters are passed in that order; both were zeroed just above
                    ' because the function only adds to them.
                    suC = SommaSuperficiXCta("Esterno", guid, codiceS, xtmp, suCparz, suHparz)
                    ' Equal sums mean heating and cooling cover the same area, so one element
                    ' keeps the source's own flags; otherwise a heating-only element of suCparz
                    ' and a cooling-only element of suHparz are written, each only if nonzero.
                    If suCparz = suHparz Then
                        ' A Single used as a condition is True for any nonzero value, so a zero
                        ' sum writes nothing.
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", XMLValueFromPath(xnp, "Riscaldamento"))
                            xnec.NewChild("Raffrescamento", XMLValueFromPath(xnp, "Raffrescamento"))
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    Else
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", True)
                            xnec.NewChild("Raffrescamento", False)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                        ' Checked even when a heating element was written just above, so unequal
                        ' nonzero sums give two elements sharing description and capacity.
                        If suHparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", False)
                            xnec.NewChild("Raffrescamento", True)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suHparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    End If
                End If
                xnp = xnp.NextSibling
            Loop
            '////////////CAPACITA TERMICA DA INVOLUCRO Non_Climatizzato
            'CTA da involucro Non_Climatizzato
            xnp = XMLPointerToPath(xna, "Elementi|Non_Climatizzato|Elemento")
            ' Same steps as the Esterno pass; SommaSuperficiXCta called with Non_Climatizzato also
            ' adds and removes matching entries of each room's Climatizzato list.
            Do Until xnp Is Nothing
                Dim idstruttura, descrizione, guid As String
                Dim svalue, suC, suCparz, suHparz As Single
                'serve per escludere le strutture di calcolo
                If XMLValueFromPath(xnp, "Origine_Dei_Dati|Descrizione") = "Da progetto" AndAlso XMLValueFromPath(xnp, "Tipo_Di_Componente|Acronimo") = "OP" Then
                    'presupponiamo che sia un componente orizzontale tipo solaio o tetto
                    idstruttura = XMLValueFromPath(xnp, "Codice_Struttura")
                    guid = xnp.GetAttrValue("guid")
                    suCparz = 0 : suHparz = 0
                    RecuperaCTAdaStruttura(idstruttura, "Opachi", descrizione, svalue, suC)
                    suC = SommaSuperficiXCta("Non_Climatizzato", guid, idstruttura, xtmp, suCparz, suHparz)
                    If suCparz = suHparz Then
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", XMLValueFromPath(xnp, "Riscaldamento"))
                            xnec.NewChild("Raffrescamento", XMLValueFromPath(xnp, "Raffrescamento"))
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    Else
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", True)
                            xnec.NewChild("Raffrescamento", False)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                        If suHparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", False)
                            xnec.NewChild("Raffrescamento", True)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suHparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    End If
                End If
                xnp = xnp.NextSibling
            Loop

            '////////////CAPACITA TERMICA DA INVOLUCRO CLIMATIZZATO
            'CTA da involucro Climatizzato
            xnp = XMLPointerToPath(xna, "Elementi|Climatizzato|Elemento")
            ' Passes Non_Climatizzato as the list type, as the pass above does, so each
            ' Climatizzato element is still found through the Climatizzato scan inside
            ' SommaSuperficiXCta unless the Non_Climatizzato pass has already consumed it.
            Do Until xnp Is Nothing
                Dim idstruttura, descrizione, guid As String
                Dim svalue, suC, suCparz, suHparz As Single
                'serve per escludere le strutture di calcolo
                If XMLValueFromPath(xnp, "Origine_Dei_Dati|Descrizione") = "Da progetto" AndAlso XMLValueFromPath(xnp, "Tipo_Di_Componente|Acronimo") = "OP" Then
                    'presupponiamo che sia un componente orizzontale tipo solaio o tetto
                    idstruttura = XMLValueFromPath(xnp, "Codice_Struttura")
                    guid = xnp.GetAttrValue("guid")
                    suCparz = 0 : suHparz = 0
                    RecuperaCTAdaStruttura(idstruttura, "Opachi", descrizione, svalue, suC)
                    suC = SommaSuperficiXCta("Non_Climatizzato", guid, idstruttura, xtmp, suCparz, suHparz)
                    If suCparz = suHparz Then
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", XMLValueFromPath(xnp, "Riscaldamento"))
                            xnec.NewChild("Raffrescamento", XMLValueFromPath(xnp, "Raffrescamento"))
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    Else
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", True)
                            xnec.NewChild("Raffrescamento", False)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                        If suHparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", False)
                            xnec.NewChild("Raffrescamento", True)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suHparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    End If
                End If
                xnp = xnp.NextSibling
            Loop
            '////////////CAPACITA TERMICA DA TERRENO
            'CTA da involucro Terreno
            xnp = XMLPointerToPath(xna, "Elementi|Terreno|Elemento")
            ' Floor-on-ground pass: only components with acronym PV are taken, and their data come
            ' from the Pavimenti library, whose capacity is a total read with surface 1.
            Do Until xnp Is Nothing
                Dim idstruttura, descrizione, guid As String
                Dim svalue, suC, suCparz, suHparz As Single
                'serve per escludere le strutture di calcolo
                If XMLValueFromPath(xnp, "Origine_Dei_Dati|Descrizione") = "Da progetto" AndAlso XMLValueFromPath(xnp, "Tipo_Di_Componente|Acronimo") = "PV" Then
                    'presupponiamo che sia un componente orizzontale tipo solaio o tetto
                    idstruttura = XMLValueFromPath(xnp, "Codice_Struttura")
                    guid = xnp.GetAttrValue("guid")
                    suCparz = 0 : suHparz = 0
                    RecuperaCTAdaStruttura(idstruttura, "Pavimenti", descrizione, svalue, suC)
                    suC = SommaSuperficiXCta("Terreno", guid, idstruttura, xtmp, suCparz, suHparz)
                    If suCparz = suHparz Then
                        If suCparz Then
                            ' The surface written is forced to 1, as in RecuperaCTAdaStruttura and
                            ' CaricaDatiDaCodice for floors, so Capacita keeps the whole value;
                            ' this holds only when both sums are equal, since the unequal branch
                            ' below writes the summed areas.
                            suCparz = 1
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", XMLValueFromPath(xnp, "Riscaldamento"))
                            xnec.NewChild("Raffrescamento", XMLValueFromPath(xnp, "Raffrescamento"))
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    Else
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", True)
                            xnec.NewChild("Raffrescamento", False)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                        If suHparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", False)
                            xnec.NewChild("Raffrescamento", True)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suHparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    End If
                End If
                xnp = xnp.NextSibling
            Loop
            '////////////CAPACITA TERMICA DA SERRA SOLARE
            'CTA da involucro Serra_Solare
            xnp = XMLPointerToPath(xna, "Elementi|Serra_Solare|Elemento")
            ' Sunspace pass: summing with the Esterno type means the Esterno pass may already have
            ' consumed matching Serra_Solare entries of the copy, which then give zero sums and no
            ' element here.
            Do Until xnp Is Nothing
                Dim idstruttura, descrizione, guid As String
                Dim svalue, suC, suCparz, suHparz As Single
                'serve per escludere le strutture di calcolo
                If XMLValueFromPath(xnp, "Origine_Dei_Dati|Descrizione") = "Da progetto" AndAlso XMLValueFromPath(xnp, "Tipo_Di_Componente|Acronimo") = "OP" Then
                    'presupponiamo che sia un componente orizzontale tipo solaio o tetto
                    idstruttura = XMLValueFromPath(xnp, "Codice_Struttura")
                    guid = xnp.GetAttrValue("guid")
                    suCparz = 0 : suHparz = 0
                    RecuperaCTAdaStruttura(idstruttura, "Opachi", descrizione, svalue, suC)
                    suC = SommaSuperficiXCta("Esterno", guid, idstruttura, xtmp, suCparz, suHparz)
                    If suCparz = suHparz Then
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", XMLValueFromPath(xnp, "Riscaldamento"))
                            xnec.NewChild("Raffrescamento", XMLValueFromPath(xnp, "Raffrescamento"))
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    Else
                        If suCparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", True)
                            xnec.NewChild("Raffrescamento", False)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suCparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                        If suHparz Then
                            'creo un nuovo elemento cta e lo riempio
                            Dim xnec As Chilkat.Xml = xncta.NewChild("Elemento", "")
                            xnec.AddAttribute("guid", getGUID)
                            xnec.NewChild("Auto", True)
                            xnec.NewChild("Riscaldamento", False)
                            xnec.NewChild("Raffrescamento", True)
                            Dim xnoc As Chilkat.Xml = xnec.NewChild("Origine_Dei_Dati", "")
                            xnoc.NewChild("Codice", 3)
                            xnoc.NewChild("Descrizione", "Da progetto")
                            xnec.NewChild("Codice_Struttura", XMLValueFromPath(xnp, "Codice_Struttura"))
                            xnec.NewChild("Descrizione", descrizione)
                            xnec.NewChild("Superficie", ReplaceComma(LoadNum(suHparz)))
                            Dim xnoL As Chilkat.Xml = xnec.NewChild("Lato", "")
                            xnoL.NewChild("Codice", 1)
                            xnoL.NewChild("Descrizione", "Interno")
                            Dim xnoct As Chilkat.Xml = xnec.NewChild("Caratteristiche_Costruttive", "")
                            Dim xnoi As Chilkat.Xml = xnoct.NewChild("Intonaco", "")
                            xnoi.NewChild("Codice", "0")
                            xnoi.NewChild("Descrizione", "")
                            Dim xnois As Chilkat.Xml = xnoct.NewChild("Isolamento", "")
                            xnois.NewChild("Codice", "0")
                            xnois.NewChild("Descrizione", "")
                            Dim xnop As Chilkat.Xml = xnoct.NewChild("Pareti_Esterne", "")
                            xnop.NewChild("Codice", "0")
                            xnop.NewChild("Descrizione", "")
                            Dim xnopav As Chilkat.Xml = xnoct.NewChild("Pavimento", "")
                            xnopav.NewChild("Codice", "0")
                            xnopav.NewChild("Descrizione", "")
                            Dim xnop_ As Chilkat.Xml = xnoct.NewChild("Numero_Piani", "")
                            xnop_.NewChild("Codice", "0")
                            xnop_.NewChild("Descrizione", "")
                            xnec.NewChild("Capacita", ReplaceComma(LoadNum(svalue)))
                        End If
                    End If
                End If
                xnp = xnp.NextSibling
            Loop
            xna = xna.NextSibling()
        Loop
    End Sub
    ''' <summary>
    ''' Adds into suH and suC the heating (Valore|Riscaldamento) and cooling (Valore|Raffrescamento)
    ''' areas of every element of the given list type, over all Ambiente of xnz, whose guid equals
    ''' guidcorrente or whose Codice_Struttura equals codicecorrente, and removes each counted node
    ''' from xnz. Esterno also scans Serra_Solare, and Non_Climatizzato also scans Climatizzato.
    ''' Callers pass a working copy, because the removals are what keep later calls from counting a
    ''' node twice.
    ''' </summary>
    Private Function SommaSuperficiXCta(ByVal tipo As String, ByVal guidcorrente As String, ByVal codicecorrente As String, ByRef xnz As Chilkat.Xml, ByRef suH As Single, ByRef suC As Single) As Single
        Dim xnp As Chilkat.Xml
        Dim xns As Chilkat.Xml
        Dim svalueH, svalueC As Single
        Dim xna As Chilkat.Xml = XMLPointerToPath(xnz, "Ambienti|Ambiente")
        Do Until xna Is Nothing
            xnp = XMLPointerToPath(xna, "Elementi|" & tipo & "|Elemento")
            Do Until xnp Is Nothing
                ' Reset for each node, so a node that does not match adds zero.
                svalueH = 0 : svalueC = 0
                ' Taken before a possible RemoveFromTree, which would cut the link to the next
                ' node.
                Dim xnpDopo As Chilkat.Xml = xnp.NextSibling
                If xnp.GetAttrValue("guid") = guidcorrente Then
                    svalueH = LoadNum(XMLValueFromPath(xnp, "Valore|Riscaldamento"))
                    svalueC = LoadNum(XMLValueFromPath(xnp, "Valore|Raffrescamento"))
                    xnp.RemoveFromTree()
                ElseIf XMLValueFromPath(xnp, "Codice_Struttura") = codicecorrente Then
                    svalueH = LoadNum(XMLValueFromPath(xnp, "Valore|Riscaldamento"))
                    svalueC = LoadNum(XMLValueFromPath(xnp, "Valore|Raffrescamento"))
                    xnp.RemoveFromTree()
                End If
                suH += svalueH
                suC += svalueC
                xnp = xnpDopo
            Loop
            If tipo = "Esterno" Then
                xns = XMLPointerToPath(xna, "Elementi|Serra_Solare|Elemento")
                Do Until xns Is Nothing
                    svalueH = 0 : svalueC = 0
                    Dim xnsDopo As Chilkat.Xml = xns.NextSibling
                    If xns.GetAttrValue("guid") = guidcorrente Then
                        svalueH = LoadNum(XMLValueFromPath(xns, "Valore|Riscaldamento"))
                        svalueC = LoadNum(XMLValueFromPath(xns, "Valore|Raffrescamento"))
                        xns.RemoveFromTree()
                    ElseIf XMLValueFromPath(xns, "Codice_Struttura") = codicecorrente Then
                        svalueH = LoadNum(XMLValueFromPath(xns, "Valore|Riscaldamento"))
                        svalueC = LoadNum(XMLValueFromPath(xns, "Valore|Raffrescamento"))
                        xns.RemoveFromTree()
                    End If
                    suH += svalueH
                    suC += svalueC
                    xns = xnsDopo
                Loop
            End If
            If tipo = "Non_Climatizzato" Then
                xns = XMLPointerToPath(xna, "Elementi|Climatizzato|Elemento")
                Do Until xns Is Nothing
                    svalueH = 0 : svalueC = 0
                    Dim xnsDopo As Chilkat.Xml = xns.NextSibling
                    If xns.GetAttrValue("guid") = guidcorrente Then
                        svalueH = LoadNum(XMLValueFromPath(xns, "Valore|Riscaldamento"))
                        svalueC = LoadNum(XMLValueFromPath(xns, "Valore|Raffrescamento"))
                        xns.RemoveFromTree()
                    ElseIf XMLValueFromPath(xns, "Codice_Struttura") = codicecorrente Then
                        svalueH = LoadNum(XMLValueFromPath(xns, "Valore|Riscaldamento"))
                        svalueC = LoadNum(XMLValueFromPath(xns, "Valore|Raffrescamento"))
                        xns.RemoveFromTree()
                    End If
                    suH += svalueH
                    suC += svalueC
                    xns = xnsDopo
                Loop
            End If
            xna = xna.NextSibling
        Loop
    End Function


    ''' <summary>
    ''' Finds the structure whose id equals the upper-cased code in the given library section,
    ''' Opachi or Pavimenti, of xmlStrutturePRJ and returns its description and capacity through the
    ''' ByRef parameters. For Pavimenti superficie is set to 1 and the plain
    ''' Capacita_Termica_Specifica is read; other sections read its Internal child. When no
    ''' structure matches, every output is left as it was.
    ''' </summary>
    Private Sub RecuperaCTAdaStruttura(ByVal codiceS As String, ByVal tipo As String, ByRef descrizione As String, ByRef CapacitaTermica As Single, ByRef superficie As Single)
        Dim xnt As Chilkat.Xml
        Dim xnz As Chilkat.Xml
        Dim intc As Integer
        Dim inti As String
        Dim cod As String
        xnt = XMLPointerToPath(xmlStrutturePRJ, tipo)
        cod = codiceS
        xnz = xnt.SearchForAttribute(xnt, "Struttura", "id", UCase(cod))
        If xnz Is Nothing = False Then
            intc = LoadNum(XMLValueFromPath(xnz, "Tipo_Di_Componente|Codice"))
            'presupponiamo che sia un componente orizzontale tipo solaio o tetto
            'denominazione
            descrizione = xnz.FindChild("Descrizione").Content()
            'cod del componente
            inti = xnz.GetAttrValue("id")
            If tipo = "Pavimenti" Then
                superficie = 1
                CapacitaTermica = LoadNum(XMLValueFromPath(xnz, "Dati_Componente|Output|Capacita_Termica_Specifica"))
            Else
                'ATTENZIONE! PER ORA SI ASSUME INTERNAL
                CapacitaTermica = LoadNum(XMLValueFromPath(xnz, "Dati_Componente|Output|Capacita_Termica_Specifica|Internal"))
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds a standalone MasterClima document holding the project's Strutture and a copy of one
    ''' Zona, saves it as read.xml, runs the compiled stylesheet on it and saves the result as
    ''' write.xml, then replaces the zone's automatic Capacita_Termica elements with the Elemento
    ''' nodes of the result, each marked Auto True.
    ''' </summary>
    Private Sub CaricoCTAdaXLST(ByVal xnodezona As Chilkat.Xml, ByVal extractPath As String, ByVal xslt As System.Xml.Xsl.XslCompiledTransform)
        Dim xn0 As New Chilkat.Xml

        xn0.Clear()
        'apre il file xml della zona e applica la trasformazione
        'prepara il nuovo file xml secondo lo schema richiesto dal xslt
        If System.IO.Directory.Exists(extractPath) Then
            ' File.Delete does not fail when the file is absent, only when its folder is, which
            ' the folder check covers.
            System.IO.File.Delete(extractPath & "read.xml")
            System.IO.File.Delete(extractPath & "write.xml")
        End If
        Dim guidZona As String = xnodezona.GetAttrValue("guid")
        'Xmlpointer invece di Xmlpointerbyattribute per problema in lettura 
        Dim xtmp As Chilkat.Xml = XMLPointerToPath(xmlProgetto, "Strutture")
        If xtmp IsNot Nothing Then
            Dim xnodo As Chilkat.Xml
            ' Strutture and the zone are placed under the same paths they have in xmlProgetto,
            ' Strutture and Edifici|Edificio|Zone, below a Progetto node.
            xnodo = MakeSureXMLPathExists(xn0, "Progetto")
            XMLCopyTree(xtmp, xnodo)
            xnodo = MakeSureXMLPathExists(xn0, "Progetto|Edifici|Edificio|Zone")
            'copia l'intero nodo ZONA sul file appena creato
            XMLCopyTree(xnodezona, xnodo)
            xn0.Tag = "MasterClima"
            'salva il file intero
            If System.IO.Directory.Exists(extractPath) Then
                ' The folder, extracted stylesheet files included, is recreated empty; the
                ' stylesheet is already compiled into xslt, so the transform is unaffected.
                System.IO.Directory.Delete(extractPath, True)
                extractPath = IO.Path.GetTempPath() & "MC\"
                System.IO.Directory.CreateDirectory(extractPath)
            End If
            xn0.SaveXml(extractPath & "read.xml")
            Dim xsltReader As XmlReader = XmlReader.Create(extractPath & "read.xml")
            ' The reader is moved onto the first node before the transform starts.
            xsltReader.Read()
            ' setup a builder and writer
            Dim builder As New System.Text.StringBuilder()
            ' Output goes to a StringBuilder and is then loaded into a Chilkat document to reach
            ' its Elemento nodes.
            Using _writer As XmlWriter = XmlWriter.Create(builder)
                xslt.Transform(xsltReader, _writer)
                _writer.Close()
                _writer.Flush()
            End Using
            'risultato dell'elaborazione
            Dim xW As New Chilkat.Xml()
            xW.LoadXml(builder.ToString)
            xW.SaveXml(extractPath & "write.xml")
            xsltReader.Close()
            'cancella dalla la capacita termica tutti gli elementi identificati con "auto: True"
            Dim tmp As Chilkat.Xml = XMLPointerToPath(xnodezona, "Capacita_Termica|Elemento")
            Do Until tmp Is Nothing
                Dim tmpDopo As Chilkat.Xml = tmp.NextSibling()
                If XMLValueFromPath(tmp, "Auto") = "True" Then
                    tmp.RemoveFromTree()
                End If
                tmp = tmpDopo
            Loop
            Dim xncta As Chilkat.Xml = XMLPointerToPath(xnodezona, "Capacita_Termica")
            Dim xntmp As New Chilkat.Xml
            'aggiunge alla capacita termica tutti gli elementi risultanti dalla trasformazione
            tmp = XMLPointerToPath(xW, "Elemento")
            Do Until tmp Is Nothing
                tmp.NewChild("Auto", True)
                xntmp.LoadXml(tmp.GetXml)
                xncta.AddChildTree(xntmp)
                tmp = tmp.NextSibling()
            Loop
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Refills every combo; the three fixed cboOrigineDati items define the modes used everywhere:
    ''' 0 table, 1 manual analytic, 2 automatic and manual analytic, stored as id_Origine 1 to 3.
    ''' The other combos come from global lists; their indexes are the XML codes minus 1, except
    ''' cboOrigine, whose codes are index + 2.
    ''' </summary>
    Private Sub popolaCombo()
        cboOrigineDati.Items.Clear()
        cboOrigine.Items.Clear()
        cboIntonaci.Items.Clear()
        cboIsolamento.Items.Clear()
        cboParetiExt.Items.Clear()
        cboPavimenti.Items.Clear()
        cboPiani.Items.Clear()
        cboLato.Items.Clear()
        cboOrigineDati.Items.Add("UNI/TS 11300-1:2014 prospetto 22")
        cboOrigineDati.Items.Add("Inserimento analitico manuale")
        cboOrigineDati.Items.Add("Inserimento analitico automatico e manuale")
        For i As Integer = 0 To garrayOrigineCapacitaTermica.Count - 1
            cboOrigine.Items.Add(garrayOrigineCapacitaTermica(i))
        Next
        For i As Integer = 0 To garrayIntonaci.Count - 1
            cboIntonaci.Items.Add(garrayIntonaci(i))
        Next
        For i As Integer = 0 To garrayIsolamento.Count - 1
            cboIsolamento.Items.Add(garrayIsolamento(i))
        Next
        For i As Integer = 0 To garrayParetiEsterneGesso.Count - 1
            cboParetiExt.Items.Add(garrayParetiEsterneGesso(i))
        Next
        For i As Integer = 0 To garrayPavimenti.Count - 1
            cboPavimenti.Items.Add(garrayPavimenti(i))
        Next
        For i As Integer = 0 To garrayNumeroPiani.Count - 1
            cboPiani.Items.Add(garrayNumeroPiani(i))
        Next
        For i As Integer = 0 To garrayPosizioneStruttura.Count - 1
            cboLato.Items.Add(garrayPosizioneStruttura(i))
        Next
    End Sub

    ''' <summary>
    ''' Loads data for the current mode: index 0 fills the table panel from the first table entry,
    ''' indexes 1 and 2 build a new cCapTerm, bind it and select the first item, and index -1 loads
    ''' nothing.
    ''' </summary>
    Private Sub CaricaCapacitaTermica()
        If cboOrigineDati.SelectedIndex <> -1 Then
            If cboOrigineDati.SelectedIndex = 0 Then
                leggiCapacitaProspetto()
            Else
                ' A new instance is needed because leggiCapacitaAnalitica only appends; the list
                ' is rebound right after.
                cCapTerm = New ObservableCollection(Of cCapacita)
                leggiCapacitaAnalitica()
                lstCapacita.ItemsSource = cCapTerm

                ' Selecting index 0 can also raise lstCapacita_SelectionChanged; the explicit load
                ' below does the same work either way.
                If lstCapacita.Items.Count > 0 Then
                    lstCapacita.SelectedIndex = 0
                    selectedGuid = cCapTerm(0).Guid
                    If selectedGuid <> "" Then
                        caricaDati()
                        If cCapTerm(0).Automatico Then
                            grdDati.IsEnabled = False
                        Else
                            grdDati.IsEnabled = True
                        End If
                        grdDati.Visibility = Visibility.Visible
                    End If
                Else
                    grdDati.Visibility = Visibility.Collapsed
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adding is always allowed; Duplicate and Delete need a selected item.
    ''' </summary>
    Private Sub gestPulsanti()
        btnAggiungi.IsEnabled = True
        If lstCapacita.SelectedItem Is Nothing Then
            btnDuplica.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            btnDuplica.IsEnabled = True
            btnElimina.IsEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Clears the analytic edit fields; setting cboOrigine to 0 also runs
    ''' cboOrigine_SelectionChanged, which collapses the structure-only rows.
    ''' </summary>
    Private Sub resettaDati()
        cboOrigine.SelectedIndex = 0
        txtCodice.txtBoxCodice.Text = ""
        txtDescrizione.Text = ""
        txtSupInvolucro.Text = ""
        txtCapTermica.Text = ""
        txtCapTermica.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Fills the table panel from the first Elemento whose Origine_Dei_Dati code is 1 and stops
    ''' there, so one table entry at most is shown. An element without Origine_Dei_Dati keeps the
    ''' previous element's id_Origine value, 0 for the first, so it can be taken too. A missing guid
    ''' is created and written to the node.
    ''' </summary>
    Private Sub leggiCapacitaProspetto()
        Dim xn0, xns As Chilkat.Xml
        Dim id_Origine As Integer

        If xmlCapacita IsNot Nothing Then
            xn0 = xmlCapacita.FirstChild
            Do Until xn0 Is Nothing
                xns = xn0.GetChildWithTag("Origine_Dei_Dati")
                If xns IsNot Nothing Then
                    ' Codes are stored starting at 1, so code 1 becomes 0 here.
                    id_Origine = LoadNum(xns.GetChildContent("Codice")) - 1
                End If
                If id_Origine = 0 Then
                    If xn0.GetAttrValue("guid") Is Nothing Then
                        selectedGuid = getGUID()
                        xn0.AddAttribute("guid", selectedGuid)
                    Else
                        selectedGuid = xn0.GetAttrValue("guid")
                    End If
                    txtDescrizioneProsp.Text = xn0.GetChildContent("Descrizione")
                    txtSupInvolucroProsp.Text = LoadNum(xn0.GetChildContent("Superficie"))
                    txtCapTermicaProsp.Text = LoadNum(xn0.GetChildContent("Capacita"))
                    xns = xn0.GetChildWithTag("Caratteristiche_Costruttive")
                    If xns IsNot Nothing Then
                        ' Construction codes are combo index + 1, as SalvaCTA writes them, so
                        ' subtracting 1 restores the index; code 0, as in generated elements,
                        ' gives -1 and no selection. Each actual change reruns
                        ' CalcolaCapacitaTermica, which overwrites the stored Capacita shown just
                        ' above.
                        cboIntonaci.SelectedIndex = LoadNum(XMLValueFromPath(xns, "Intonaco|Codice")) - 1
                        cboIsolamento.SelectedIndex = LoadNum(XMLValueFromPath(xns, "Isolamento|Codice")) - 1
                        cboParetiExt.SelectedIndex = LoadNum(XMLValueFromPath(xns, "Pareti_Esterne|Codice")) - 1
                        cboPavimenti.SelectedIndex = LoadNum(XMLValueFromPath(xns, "Pavimento|Codice")) - 1
                        cboPiani.SelectedIndex = LoadNum(XMLValueFromPath(xns, "Numero_Piani|Codice")) - 1
                    End If
                    Exit Do
                End If
                xn0 = xn0.NextSibling()
            Loop
            xns = Nothing
            xn0 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Appends one cCapacita per child of Capacita_Termica to cCapTerm, creating guids where
    ''' missing. Nothing is read while id_Origine is 1, so after switching from table mode the list
    ''' stays empty until the new mode is saved and the list reloaded.
    ''' </summary>
    Private Sub leggiCapacitaAnalitica()
        Dim xn0 As Chilkat.Xml
        If xmlCapacita IsNot Nothing Then
            If xmlCapacita.GetAttrValue("id_Origine") = "1" Then
                Exit Sub
            End If
            xn0 = xmlCapacita.FirstChild

            Do Until xn0 Is Nothing
                Dim cTCalcolata As New cCapacita
                If xn0.GetAttrValue("guid") Is Nothing Then
                    cTCalcolata.Guid = getGUID()
                    xn0.AddAttribute("guid", cTCalcolata.Guid)
                Else
                    cTCalcolata.Guid = xn0.GetAttrValue("guid")
                End If
                ' These checkboxes are overwritten for each child, so after the loop they show the
                ' last element's flags until caricaDati sets them for the selection.
                chkRiscaldamento.IsChecked = LoadBool(xn0.GetChildContent("Riscaldamento"))
                chkRaffrescamento.IsChecked = LoadBool(xn0.GetChildContent("Raffrescamento"))
                Dim xns As Chilkat.Xml = xn0.GetChildWithTag("Origine_Dei_Dati")
                If xns IsNot Nothing Then
                    cTCalcolata.Origine = xns.GetChildContent("Codice")
                End If
                cTCalcolata.Codice = xn0.GetChildContent("Codice_Struttura")
                cTCalcolata.Descrizione = xn0.GetChildContent("Descrizione")
                ' Elements without an Auto child keep whatever Automatico and Sfondo a new
                ' cCapacita has; with one, automatic items get the #FAF0E6 background and manual
                ' ones white.
                If xn0.HasChildWithTag("Auto") Then
                    If LoadBool(xn0.GetChildContent("Auto")) Then
                        cTCalcolata.Automatico = True
                        cTCalcolata.Sfondo = "#FAF0E6"
                    Else
                        cTCalcolata.Automatico = False
                        cTCalcolata.Sfondo = "#FFFFFF"
                    End If
                End If
                cTCalcolata.Superficie = LoadNum(xn0.GetChildContent("Superficie"))
                cTCalcolata.Capacita = LoadNum(xn0.GetChildContent("Capacita"))
                cCapTerm.Add(cTCalcolata)
                xn0 = xn0.NextSibling()
            Loop
            xn0 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Removes from the XML every child of Capacita_Termica whose Auto child reads as true;
    ''' cCapTerm is not touched, so the caller has to reload the list.
    ''' </summary>
    Private Sub eliminaCapacitaAutomatica()
        Dim xn0 As Chilkat.Xml
        If xmlCapacita IsNot Nothing Then
            xn0 = xmlCapacita.FirstChild
            Do Until xn0 Is Nothing
                ' Read before a possible RemoveFromTree, which would cut the link to the next
                ' child.
                Dim xn0Dopo As Chilkat.Xml = xn0.NextSibling()
                'controlla se è automatica
                If xn0.HasChildWithTag("Auto") Then
                    If LoadBool(xn0.GetChildContent("Auto")) Then
                        'ha trovato un elemento automatico: cancellalo e vai avanti
                        xn0.RemoveFromTree()
                    End If
                End If
                xn0 = xn0Dopo
            Loop
            xn0 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Fills the analytic edit fields from the Elemento whose guid is selectedGuid, or clears them
    ''' when no such node exists.
    ''' </summary>
    Private Sub caricaDati()
        If xmlCapacita IsNot Nothing Then
            Dim xn0, xns As Chilkat.Xml
            If xmlCapacita IsNot Nothing Then
                xn0 = xmlCapacita.GetChildWithAttr("Elemento", "guid", selectedGuid)
                If xn0 IsNot Nothing Then
                    xns = xn0.GetChildWithTag("Origine_Dei_Dati")
                    chkRiscaldamento.IsChecked = True
                    chkRaffrescamento.IsChecked = True
                    If xns IsNot Nothing Then
                        ' Origin codes 2 and 3 become cboOrigine indexes 0 and 1, the reverse of
                        ' the + 2 in SalvaCTA; a table code of 1 gives -1.
                        cboOrigine.SelectedIndex = LoadNum(xns.GetChildContent("Codice")) - 2
                    End If
                    ' Anything other than the text False, a missing child included, counts as
                    ' checked.
                    chkRiscaldamento.IsChecked = IIf(XMLValueFromPath(xn0, "Riscaldamento") = "False", False, True)
                    chkRaffrescamento.IsChecked = IIf(XMLValueFromPath(xn0, "Raffrescamento") = "False", False, True)
                    txtCodice.txtBoxCodice.Text = xn0.GetChildContent("Codice_Struttura")
                    txtDescrizione.Text = xn0.GetChildContent("Descrizione")
                    ' N03 gives three decimals with group separators, for example 1234.5 shows as
                    ' 1,234.500 under an English culture.
                    txtSupInvolucro.Text = LoadNum(xn0.GetChildContent("Superficie")).ToString("N03")
                    xns = xn0.GetChildWithTag("Lato")
                    If xns IsNot Nothing Then
                        ' Lato code minus 1: generated elements carry code 1, so they show index
                        ' 0.
                        cboLato.SelectedIndex = LoadNum(xns.GetChildContent("Codice")) - 1
                    End If
                    txtCapTermica.Text = LoadNum(xn0.GetChildContent("Capacita")).ToString("N03")
                Else
                    resettaDati()
                End If
            End If
            xns = Nothing
            xn0 = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Checks the in-memory list, not the XML, so it reflects what was last loaded into cCapTerm.
    ''' </summary>
    Private Function IsCapacitaAutomatiche() As Boolean
        IsCapacitaAutomatiche = False
        For i As Integer = 0 To cCapTerm.Count - 1
            If cCapTerm(i).Automatico Then
                IsCapacitaAutomatiche = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' True only for a structure whose Tipo_Di_Componente code is 4 and whose Tipo_Speciale code is
    ''' 1; AndAlso skips the second check when the first fails.
    ''' </summary>
    Function IsStrutturaPavimento(ByVal idStruttura As String) As Boolean
        IsStrutturaPavimento = False
        Dim xn0 As Chilkat.Xml = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", UCase(idStruttura))
        If LoadNum(XMLValueFromPath(xn0, "Tipo_Di_Componente|Codice")) = 4 AndAlso getCodiceComponenteSpeciale(xn0) = 1 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns 0 when the node is Nothing, because the function result is never assigned in that
    ''' case.
    ''' </summary>
    Function getCodiceComponenteSpeciale(ByVal xNodeStruttura As Chilkat.Xml) As Integer
        '0 = normale, 1 pavimento su terra, 2 pareti in cls
        If xNodeStruttura IsNot Nothing Then
            getCodiceComponenteSpeciale = LoadNum(XMLValueFromPath(xNodeStruttura, "Tipo_Speciale|Codice"))
        End If
    End Function

    ''' <summary>
    ''' Fills description and capacity from the structure library for the code in txtCodice. Only
    ''' component type 1 or floor-on-ground structures are accepted; others leave the fields
    ''' untouched. Type 1 reads the Internal or External areic capacity by cboLato; floors take the
    ''' total capacity, fix the surface at 1.00 and lock surface and side.
    ''' </summary>
    Private Sub CaricaDatiDaCodice()
        Dim codice, idStruttura As String
        codice = txtCodice.txtBoxCodice.Text
        Dim svalue, superficie As Single
        Dim tc As Integer
        Dim xtmp As Chilkat.Xml
        xtmp = xmlStrutturePRJ.SearchForAttribute(xmlStrutturePRJ, "Struttura", "id", UCase(codice))
        If xtmp IsNot Nothing Then
            tc = LoadNum(XMLValueFromPath(xtmp, "Tipo_Di_Componente|Codice"))
            ' The And operator evaluates IsStrutturaPavimento even when tc is 1.
            If tc <> 1 And IsStrutturaPavimento(codice) = False Then
                Exit Sub
            End If
            txtDescrizione.Text = xtmp.FindChild("Descrizione").Content()
            'prende il codice che identifica la struttura
            idStruttura = xtmp.GetAttrValue("id")
            If tc = 1 Then
                'determinazione del tipo di involucro rispetto all'ambiente: in caso di pareti orizzontali, in funzione della posizione in pianta
                Select Case cboLato.SelectedIndex
                    ' With no side chosen the description is already filled, but the capacity is
                    ' left as it was.
                    Case -1
                        Exit Sub
                    Case 0
                        svalue = LoadNum(XMLValueFromPath(xtmp, "Dati_Componente|Output|Capacita_Termica_Specifica|Internal"))
                    Case 1
                        svalue = LoadNum(XMLValueFromPath(xtmp, "Dati_Componente|Output|Capacita_Termica_Specifica|External"))
                End Select
                lblCapacitaTermica.Content = STR_CAPACITA_TERMICA_AREICA
            Else
                If IsStrutturaPavimento(idStruttura) Then
                    superficie = 1
                    svalue = LoadNum(XMLValueFromPath(xtmp, "Dati_Componente|Output|Capacita_Termica_Specifica"))
                    lblCapacitaTermica.Content = STR_CAPACITA_TERMICA
                End If
            End If
            ' superficie stays 0 for type 1, so only the floor branch locks these fields.
            If superficie > 0 Then
                txtSupInvolucro.IsEnabled = False
                txtSupInvolucro.Text = Format(LoadNum(superficie), "0.00")
                cboLato.IsEnabled = False
                ' If the side was 1 this raises cboLato_SelectionChanged, which runs this method
                ' once more; that pass sets index 0 again, raises no further change and ends.
                cboLato.SelectedIndex = 0
            End If
            ' Rounded to three decimals, for example 0.12345 shows as 0.123.
            txtCapTermica.Text = Math.Round(svalue, 3)
        End If
    End Sub
    ''' <summary>
    ''' Handler for txtCodice.CaricaComponenti, attached in Loaded.
    ''' </summary>
    Private Sub CaricaComponentiOPachi()
        txtCodice.CaricaXCapacitàTermica(1, "Opaco", "Pavimento", 0)
    End Sub

    ''' <summary>
    ''' Looks up the hard-coded value for the chosen plaster, insulation, external wall, floor and
    ''' storey combination and writes it with three decimals to txtCapTermicaProsp. With no storey
    ''' count chosen it writes 0.000 and stops; any combination not listed leaves the value at 0.
    ''' </summary>
    Private Sub CalcolaCapacitaTermica()
        Dim valorePortante As Single
        Dim nPiano As Integer
        If cboPiani.SelectedIndex <> -1 Then
            ' Choose is 1-based, so storey index + 1 picks one of three values; an index above 2
            ' makes Choose return Nothing, which becomes 0.
            nPiano = cboPiani.SelectedIndex + 1
        Else
            txtCapTermicaProsp.Text = Format(0, "0.000")
            Return
        End If
        Select Case cboIntonaci.SelectedIndex
            Case 0 'Malta cementizia all'esterno
                Select Case cboIsolamento.SelectedIndex
                    'Isolamento all'esterno	
                    Case 0
                        Select Case cboPavimenti.SelectedIndex
                            Case 0
                                ' Example: cboPiani index 1 gives nPiano 2, so with floor index 0
                                ' the value is 75 and the box shows 75.000.
                                valorePortante = Choose(nPiano, 75, 75, 85)
                            Case 1
                                valorePortante = Choose(nPiano, 85, 95, 105)
                            Case 2
                                valorePortante = Choose(nPiano, 95, 105, 115)
                        End Select

                    Case 1
                        'Isolamento all'interno - Isolamento nell'intercapedine
                        Select Case cboParetiExt.SelectedIndex
                            Case 0
                                Select Case cboPavimenti.SelectedIndex
                                    Case 0
                                        valorePortante = Choose(nPiano, 95, 95, 95)
                                    Case 1
                                        valorePortante = Choose(nPiano, 115, 115, 115)
                                    Case 2
                                        valorePortante = Choose(nPiano, 115, 125, 135)
                                End Select

                            Case 1
                                Select Case cboPavimenti.SelectedIndex
                                    Case 0
                                        valorePortante = Choose(nPiano, 105, 95, 95)
                                    Case 1
                                        valorePortante = Choose(nPiano, 115, 125, 125)
                                    Case 2
                                        valorePortante = Choose(nPiano, 125, 135, 135)
                                End Select
                        End Select
                End Select
            Case 1 'Malta alleggerita all'esterno
                Select Case cboIsolamento.SelectedIndex
                    'Isolamento all'esterno	
                    Case 0
                        Select Case cboPavimenti.SelectedIndex
                            Case 0
                                valorePortante = Choose(nPiano, 105, 105, 105)
                            Case 1
                                valorePortante = Choose(nPiano, 115, 125, 135)
                            Case 2
                                valorePortante = Choose(nPiano, 125, 135, 135)
                        End Select
                    Case 1
                        'Isolamento all'interno - Isolamento nell'intercapedine
                        Select Case cboParetiExt.SelectedIndex
                            Case 0
                                Select Case cboPavimenti.SelectedIndex
                                    Case 0
                                        valorePortante = Choose(nPiano, 125, 125, 115)
                                    Case 1
                                        valorePortante = Choose(nPiano, 145, 145, 145)
                                    Case 2
                                        valorePortante = Choose(nPiano, 145, 155, 155)
                                End Select

                            Case 1
                                Select Case cboPavimenti.SelectedIndex
                                    Case 0
                                        valorePortante = Choose(nPiano, 135, 135, 125)
                                    Case 1
                                        valorePortante = Choose(nPiano, 155, 155, 155)
                                    Case 2
                                        valorePortante = Choose(nPiano, 155, 165, 165)
                                End Select

                            ' Only the lightweight-plaster branch has a third wall type; with
                            ' cement plaster a wall index of 2 matches nothing and the value stays
                            ' 0.
                            Case 2
                                Select Case cboPavimenti.SelectedIndex
                                    Case 0
                                        valorePortante = Choose(nPiano, 145, 135, 125)
                                    Case 1
                                        valorePortante = Choose(nPiano, 165, 165, 165)
                                    Case 2
                                        valorePortante = Choose(nPiano, 165, 165, 165)
                                End Select
                        End Select
                End Select
        End Select

        ' Format uses the current culture's decimal separator.
        txtCapTermicaProsp.Text = Format(valorePortante, "0.000")
    End Sub

    ''' <summary>
    ''' Appends an item, selects it and loads its XML node into the edit grid. Selecting the last
    ''' index also raises lstCapacita_SelectionChanged; resettaDati then clears the fields before
    ''' caricaDati reloads them, and the grid is shown even when the list was empty before.
    ''' </summary>
    Private Sub AggiungiElemento(ByVal capTmp As cCapacita)
        cCapTerm.Add(capTmp)
        lstCapacita.Items.Refresh()
        lstCapacita.SelectedIndex = lstCapacita.Items.Count - 1
        selectedGuid = capTmp.Guid
        resettaDati()
        If selectedGuid <> "" Then
            caricaDati()
            grdDati.Visibility = Visibility.Visible
        End If
        lstCapacita.Items.Refresh()
    End Sub

    ''' <summary>
    ''' Returns Nothing when xmlCapacita is unset or has no Elemento with that guid.
    ''' </summary>
    Private Function getElementoSelezionato(ByVal sGuid As String) As Chilkat.Xml
        Dim xn0 As Chilkat.Xml = Nothing
        Dim xTmp As Chilkat.Xml

        If xmlCapacita IsNot Nothing Then
            xTmp = xmlCapacita.GetChildWithAttr("Elemento", "guid", sGuid)

            If xTmp IsNot Nothing Then
                xn0 = xTmp
            End If
        End If
        xTmp = Nothing

        Return xn0
    End Function
    ''' <summary>
    ''' Builds a list item from an Elemento; Automatico and Sfondo stay at the cCapacita defaults. A
    ''' missing guid is created and also written into the node passed in.
    ''' </summary>
    Private Function leggiXmlLst(ByVal xn0 As Chilkat.Xml) As cCapacita
        Dim CCap As New cCapacita
        Dim xns As Chilkat.Xml

        If xn0 IsNot Nothing Then
            If xn0.GetAttrValue("guid") Is Nothing Then
                CCap.Guid = getGUID()
                xn0.AddAttribute("guid", CCap.Guid)
            Else
                CCap.Guid = xn0.GetAttrValue("guid")
            End If
            xns = xn0.GetChildWithTag("Origine_Dei_Dati")
            If xns IsNot Nothing Then
                CCap.Origine = xns.GetChildContent("Codice")
            End If
            CCap.Codice = xn0.GetChildContent("Codice_Struttura")
            CCap.Descrizione = xn0.GetChildContent("Descrizione")
            CCap.Superficie = LoadNum(xn0.GetChildContent("Superficie"))
            CCap.Capacita = LoadNum(xn0.GetChildContent("Capacita"))
        End If
        xns = Nothing
        Return CCap
    End Function
    ''' <summary>
    ''' Writes the form to the XML only when validation passes, then shows the confirmation message.
    ''' </summary>
    Public Sub Salva()
        If Applica() Then
            SalvaCTA()
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub
    ''' <summary>
    ''' ValidateField returns True when it finds errors, so this returns True only for a form
    ''' without errors.
    ''' </summary>
    Public Function Applica() As Boolean
        Applica = False
        If ValidateField() = False Then
            Applica = True
        End If
    End Function
    ''' <summary>
    ''' Puts every control back to an empty state without changing the XML; setting cboOrigineDati
    ''' to -1 raises its handler, which loads nothing and collapses both panels.
    ''' </summary>
    Public Sub Azzera()
        cboOrigineDati.SelectedIndex = -1
        txtDescrizioneProsp.Text = ""
        txtCapTermicaProsp.Text = ""
        txtSupInvolucroProsp.Text = ""
        cboIntonaci.SelectedIndex = -1
        cboIsolamento.SelectedIndex = -1
        cboParetiExt.SelectedIndex = -1
        cboPavimenti.SelectedIndex = -1
        cboPiani.SelectedIndex = -1
        ' Side goes back to index 0, not -1.
        cboLato.SelectedIndex = 0
        resettaDati()
        lstCapacita.SelectedIndex = -1
        lstCapacita.Items.Clear()
        lstCapacita.Items.Refresh()
        panProspetto.Visibility = Visibility.Collapsed
        panAnal.Visibility = Visibility.Collapsed
        grdDati.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Gives Capacita_Termica an id_Origine when it has none, derived from the children's
    ''' Origine_Dei_Dati codes: only code 1 gives 1 (table), any other code gives 2, and a mix also
    ''' gives 2, with a warning that the table entry is ignored. With no children the value written
    ''' is 0.
    ''' </summary>
    Private Sub SistemaXML()
        Dim xn0 As Chilkat.Xml
        Dim id_ana, id_prosp As Boolean
        id_ana = False : id_prosp = False
        Dim id_origine As Integer

        If xmlCapacita.GetAttrValue("id_Origine") Is Nothing Then
            xn0 = XMLPointerToPath(xmlCapacita, "Elemento")
            Do Until xn0 Is Nothing
                Dim id As Integer = LoadNum(XMLValueFromPath(xn0, "Origine_Dei_Dati|Codice"))
                If id = 1 Then
                    id_prosp = True
                Else
                    id_ana = True
                End If
                xn0 = xn0.NextSibling
            Loop
            If id_ana And id_prosp Then
                ucMsg.NuovoMessaggio(0, "In questo progetto è stata inserita sia la capacità termica da prospetto che analitica. La capacità termica da prospetto verrà ignorata.")
                id_origine = 2
            ElseIf id_ana Then
                id_origine = 2
            ElseIf id_prosp Then
                id_origine = 1
            End If
            xmlCapacita.AddAttribute("id_Origine", id_origine)
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the stored mode is 2; children whose Elemento|Auto path reads True are
    ''' removed.
    ''' </summary>
    Private Sub CancellaTagAuto()
        Dim xn0 As Chilkat.Xml
        If xmlCapacita.GetAttrValue("id_Origine") IsNot Nothing AndAlso xmlCapacita.GetAttrValue("id_Origine") = 2 Then
            xn0 = XMLPointerToPath(xmlCapacita, "Elemento")
            Do Until xn0 Is Nothing
                Dim id As String = XMLValueFromPath(xn0, "Elemento|Auto")
                Select Case id
                    Case "True"
                        xn0.RemoveFromTree()
                    Case "False"
                End Select
                xn0 = xn0.NextSibling
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Stores id_Origine as mode index + 1. In table mode every child is removed, analytic ones
    ''' included, and one Elemento is written from panProspetto. In analytic modes only the Elemento
    ''' with selectedGuid is rewritten; when the list is empty or no element is selected, only the
    ''' attribute changes.
    ''' </summary>
    Private Sub SalvaCTA()
        Dim xn0 As Chilkat.Xml
        Dim salvare As Boolean = False
        If xmlCapacita IsNot Nothing Then
            ' Written first and in every case, even when no element is saved below.
            xmlCapacita.UpdateAttribute("id_Origine", cboOrigineDati.SelectedIndex + 1)
            If cboOrigineDati.SelectedIndex = 0 Then 'calcolo coi prospetti
                ' Table mode keeps a single entry: every child goes, so the lookup below finds
                ' nothing and a new Elemento is created under selectedGuid.
                xmlCapacita.RemoveAllChildren()
                salvare = True
            ElseIf cCapTerm.Count > 0 AndAlso selectedGuid <> "" Then 'ha compilato gli elementi inseriti a mano piu quelli in automatico
                salvare = True
            End If
            If salvare Then
                xn0 = xmlCapacita.GetChildWithAttr("Elemento", "guid", selectedGuid)
                If xn0 IsNot Nothing Then
                    xn0.RemoveAllChildren()
                Else
                    xn0 = xmlCapacita.NewChild("Elemento", "")
                    xn0.AddAttribute("guid", selectedGuid)
                End If
                If cboOrigineDati.SelectedIndex = 0 Then 'calcolo coi prospetti
                    xn0.NewChild("Riscaldamento", "True")
                    xn0.NewChild("Raffrescamento", "True")
                    Dim xns As Chilkat.Xml = xn0.NewChild("Origine_Dei_Dati", "")
                    xns.NewChild("Codice", "1")
                    ' For a combo filled with plain strings, SelectedValue is the selected string
                    ' itself.
                    xns.NewChild("Descrizione", cboOrigineDati.SelectedValue)
                    xn0.NewChild("Codice_Struttura", "")
                    xn0.NewChild("Descrizione", txtDescrizioneProsp.Text)
                    xn0.NewChild("Superficie", ReplaceComma(LoadNum(txtSupInvolucroProsp.Text)))
                    Dim xnsl As Chilkat.Xml = xn0.NewChild("Lato", "")
                    xnsl.NewChild("Codice", "0")
                    xnsl.NewChild("Descrizione", "")
                    Dim xncf As Chilkat.Xml = xn0.NewChild("Caratteristiche_Costruttive", "")
                    Dim xni As Chilkat.Xml = xncf.NewChild("Intonaco", "")
                    xni.NewChild("Codice", cboIntonaci.SelectedIndex + 1)
                    xni.NewChild("Descrizione", cboIntonaci.SelectedValue)
                    Dim xnis As Chilkat.Xml = xncf.NewChild("Isolamento", "")
                    xnis.NewChild("Codice", cboIsolamento.SelectedIndex + 1)
                    xnis.NewChild("Descrizione", cboIsolamento.SelectedValue)
                    Dim xnpe As Chilkat.Xml = xncf.NewChild("Pareti_Esterne", "")
                    xnpe.NewChild("Codice", cboParetiExt.SelectedIndex + 1)
                    xnpe.NewChild("Descrizione", cboParetiExt.SelectedValue)
                    Dim xnpavimento As Chilkat.Xml = xncf.NewChild("Pavimento", "")
                    xnpavimento.NewChild("Codice", cboPavimenti.SelectedIndex + 1)
                    xnpavimento.NewChild("Descrizione", cboPavimenti.SelectedValue)
                    Dim xnNumPiani As Chilkat.Xml = xncf.NewChild("Numero_Piani", "")
                    xnNumPiani.NewChild("Codice", cboPiani.SelectedIndex + 1)
                    xnNumPiani.NewChild("Descrizione", cboPiani.SelectedValue)
                    xn0.NewChild("Capacita", ReplaceComma(LoadNum(txtCapTermicaProsp.Text)))
                    ' Table mode ends here; the steps below apply only to analytic entries.
                    Return
                End If
                ' Auto is copied from the list item, so saving an automatic element keeps it
                ' automatic and still subject to removal on import.
                For i As Integer = 0 To cCapTerm.Count - 1
                    If cCapTerm(i).Guid = selectedGuid Then
                        xn0.NewChild("Auto", IIf(cCapTerm(i).Automatico, "True", "False"))
                        Exit For
                    End If
                Next
                If chkRiscaldamento.IsChecked Then
                    xn0.NewChild("Riscaldamento", "True")
                Else
                    xn0.NewChild("Riscaldamento", "False")
                End If
                If chkRaffrescamento.IsChecked Then
                    xn0.NewChild("Raffrescamento", "True")
                Else
                    xn0.NewChild("Raffrescamento", "False")
                End If
                Dim xno As Chilkat.Xml = xn0.NewChild("Origine_Dei_Dati", "")
                ' Origin index + 2 and side index + 1 are the codes caricaDati turns back with - 2
                ' and - 1.
                xno.NewChild("Codice", cboOrigine.SelectedIndex + 2)
                xno.NewChild("Descrizione", cboOrigine.SelectedValue)
                xn0.NewChild("Codice_Struttura", txtCodice.txtBoxCodice.Text)
                xn0.NewChild("Descrizione", txtDescrizione.Text)
                xn0.NewChild("Superficie", ReplaceComma(LoadNum(txtSupInvolucro.Text)))
                Dim xnl As Chilkat.Xml = xn0.NewChild("Lato", "")
                xnl.NewChild("Codice", cboLato.SelectedIndex + 1)
                xnl.NewChild("Descrizione", cboLato.SelectedValue)
                ' Analytic entries carry construction codes 0, as generated elements do.
                Dim xncfC As Chilkat.Xml = xn0.NewChild("Caratteristiche_Costruttive", "")
                Dim xniC As Chilkat.Xml = xncfC.NewChild("Intonaco", "")
                xniC.NewChild("Codice", "0")
                xniC.NewChild("Descrizione", "")
                Dim xnisC As Chilkat.Xml = xncfC.NewChild("Isolamento", "")
                xnisC.NewChild("Codice", "0")
                xnisC.NewChild("Descrizione", "")
                Dim xnpeC As Chilkat.Xml = xncfC.NewChild("Pareti_Esterne", "")
                xnpeC.NewChild("Codice", "0")
                xnpeC.NewChild("Descrizione", "")
                Dim xnpavimentoC As Chilkat.Xml = xncfC.NewChild("Pavimento", "")
                xnpavimentoC.NewChild("Codice", "0")
                xnpavimentoC.NewChild("Descrizione", "")
                Dim xnNumPianiC As Chilkat.Xml = xncfC.NewChild("Numero_Piani", "")
                xnNumPianiC.NewChild("Codice", "0")
                xnNumPianiC.NewChild("Descrizione", "")
                xn0.NewChild("Capacita", ReplaceComma(LoadNum(txtCapTermica.Text)))
                ' The list item is updated in place and the list refreshed, so it shows the saved
                ' values without reading the XML again; Origine takes the combo text here, whereas
                ' leggiCapacitaAnalitica fills it with the numeric code.
                Dim cCapacita As cCapacita = TryCast(lstCapacita.SelectedItem, cCapacita)
                If cCapacita IsNot Nothing Then
                    cCapacita.Descrizione = txtDescrizione.Text
                    cCapacita.Capacita = LoadNum(txtCapTermica.Text)
                    cCapacita.Superficie = LoadNum(txtSupInvolucro.Text)
                    cCapacita.Origine = cboOrigine.Text
                End If
                lstCapacita.Items.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears every highlight, then checks only the visible panels and marks each failing control
    ''' in salmon with a message; returns True when any check fails.
    ''' </summary>
    Private Function ValidateField() As Boolean
        Dim errore As Boolean = False
        Dim tmp As Single
        ' Upper bound for surfaces and capacities: a value is accepted when it is above 0 and at
        ' most 9999999, so 0 or an empty box fails.
        Dim maxLength As Long = 9999999
        ucMsg.CancellaMessaggi()
        'origine calcolo
        cboOrigineDati.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDati.BorderThickness = New Thickness(1)
        'Calcolo basato sui prospetti
        txtDescrizioneProsp.Background = Brushes.White
        txtSupInvolucroProsp.Background = Brushes.White
        cboIntonaci.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboIntonaci.BorderThickness = New Thickness(1)
        cboIsolamento.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboIsolamento.BorderThickness = New Thickness(1)
        cboParetiExt.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboParetiExt.BorderThickness = New Thickness(1)
        cboPavimenti.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPavimenti.BorderThickness = New Thickness(1)
        cboPiani.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboPiani.BorderThickness = New Thickness(1)
        'calcolo analitico
        txtDescrizione.Background = Brushes.White
        txtSupInvolucro.Background = Brushes.White
        txtCapTermica.Background = Brushes.White
        txtCodice.txtBoxCodice.Background = Brushes.White
        cboLato.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboLato.BorderThickness = New Thickness(1)
        'controlla se è stata scelta un'origine dei dati
        If cboOrigineDati.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare un origine di dati per il calcolo!")
            cboOrigineDati.BorderBrush = Brushes.Salmon
            cboOrigineDati.BorderThickness = New Thickness(4)
            errore = True
        End If
        ' Checks follow panel visibility rather than the mode index, so they match what the user
        ' sees.
        If panProspetto.Visibility = Visibility.Visible Then
            If txtDescrizioneProsp.Text = "" Then
                ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")
                txtDescrizioneProsp.Background = Brushes.Salmon
                errore = True
            End If
            tmp = LoadNum(txtSupInvolucroProsp.Text)
            If tmp <= 0 Or tmp > maxLength Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la superficie di involucro!")
                txtSupInvolucroProsp.Background = Brushes.Salmon
                errore = True
            End If
            If cboIntonaci.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di intonaco!")
                cboIntonaci.BorderBrush = Brushes.Salmon
                cboIntonaci.BorderThickness = New Thickness(4)
                errore = True
            End If
            If cboIsolamento.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di isolamento!")
                cboIsolamento.BorderBrush = Brushes.Salmon
                cboIsolamento.BorderThickness = New Thickness(4)
                errore = True
            End If
            If cboParetiExt.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di pareti esterne!")
                cboParetiExt.BorderBrush = Brushes.Salmon
                cboParetiExt.BorderThickness = New Thickness(4)
                errore = True
            End If
            If cboPavimenti.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il tipo di pavimento!")
                cboPavimenti.BorderBrush = Brushes.Salmon
                cboPavimenti.BorderThickness = New Thickness(4)
                errore = True
            End If
            If cboPiani.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per il numero di piani!")
                cboPiani.BorderBrush = Brushes.Salmon
                cboPiani.BorderThickness = New Thickness(4)
                errore = True
            End If
        End If
        If grdDati.Visibility = Visibility.Visible Then
            If txtDescrizione.Text = "" Then
                ucMsg.NuovoMessaggio(0, "Inserire una descrizione!")
                txtDescrizione.Background = Brushes.Salmon
                errore = True
            End If
            tmp = LoadNum(txtSupInvolucro.Text)
            If tmp <= 0 Or tmp > maxLength Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la superficie di involucro!")
                txtSupInvolucro.Background = Brushes.Salmon
                errore = True
            End If
            ' A typed capacity is checked only for the manual origin; for the structure origin the
            ' value comes from CaricaDatiDaCodice.
            If cboOrigine.SelectedIndex = 0 Then
                tmp = LoadNum(txtCapTermica.Text)
                If tmp <= 0 Or tmp > maxLength Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la capacità termica!")
                    txtCapTermica.Background = Brushes.Salmon
                    errore = True
                End If
            End If
            If cboOrigine.SelectedIndex = 1 Then
                If txtCodice.txtBoxCodice.Text = "" Then
                    ucMsg.NuovoMessaggio(0, "Inserire un codice di un elemento valido!")
                    txtCodice.txtBoxCodice.Background = Brushes.Salmon
                    errore = True
                Else
                    ' Reloading from the code here refreshes description and capacity from the
                    ' library just before SalvaCTA writes them.
                    CaricaDatiDaCodice()
                End If
                If cboLato.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Indicare un lato scegliendo tra Interno e Esterno!")
                    cboLato.BorderBrush = Brushes.Salmon
                    cboLato.BorderThickness = New Thickness(4)
                    errore = True
                End If
            End If
        End If
        ValidateField = errore
    End Function

End Class
