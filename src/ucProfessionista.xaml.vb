' Manages the user's saved professionals, kept in the shared xmlProfessionisti tree and written to
' DatiProfessionisti.xml after each change to it, together with the form that edits one of them.
' Selecting a list row reads the full record by GUID into profesAttivo and copies it into the
' form; Salva copies the form back, writes it to the tree and reselects it after the list is
' rebuilt. A new entry waits in nuovoProfes until it is saved. One entry can be flagged as
' preferred, and an entry can be applied to the project through professionistaProj and
' xmlProgetto. A three-second timer opens a window after each form fill, during which
' bring-into-view requests snap the scroll area back to the top; with Option Compare Text, the
' GUID comparisons below ignore case.
Option Compare Text

Imports Chilkat
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class ucProfessionista

    ''' <summary>
    ''' GUID of the record shown in the form. leggiDatiProfessionista sets it and
    ''' salvaDatiProfessionista reuses it, so an edited record keeps its identity.
    ''' </summary>
    Private guidProfes As String
    ''' <summary>
    ''' True while the form is being filled; while it is set, bring-into-view requests scroll the
    ''' data panel to the top. The timer tick clears it.
    ''' </summary>
    Private bCarica As Boolean
    ''' <summary>
    ''' Three-second timer started after each fill or reset; its tick clears bCarica and stops
    ''' itself, so it fires once per start.
    ''' </summary>
    Private ticToc As DispatcherTimer

    ''' <summary>
    ''' Rows bound to lstProfessionisti, holding only guid, code and preferred flag; the full record
    ''' is read from the XML when a row is selected. Each reload replaces the collection instead of
    ''' clearing it.
    ''' </summary>
    Dim professionisti As New ObservableCollection(Of datiProgettista)
    ''' <summary>
    ''' Working reference that loadDichiarazioni points to a new collection for each of the two
    ''' declaration lists.
    ''' </summary>
    Dim dichiaraz As New ObservableCollection(Of DichiarazioneIndipendenza)

    ''' <summary>
    ''' Full record of the selected row, or Nothing when the form shows a new entry or nothing at
    ''' all; Salva writes this object.
    ''' </summary>
    Dim profesAttivo As datiProgettista

    ''' <summary>
    ''' Entry created by Aggiungi and not yet saved. Salva adopts it when profesAttivo is Nothing,
    ''' and selecting any row discards it.
    ''' </summary>
    Dim nuovoProfes As datiProgettista = Nothing

    ''' <summary>
    ''' Builds the timer and the list, then decides what the form shows from the project's
    ''' professional. With none set, the first row flagged preferred, in list order, is read and
    ''' selected, which fills the form through SelectionChanged; with no preferred row or an empty
    ''' list, an empty record is assigned and the panel hidden. With one set, its row is selected if
    ''' the GUID is listed; otherwise its data are shown and the user may store it among the saved
    ''' entries.
    ''' </summary>
    Private Sub ucProfessionista_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        ticToc = New DispatcherTimer
        ticToc.Interval = TimeSpan.FromMilliseconds(3000)
        AddHandler ticToc.Tick, AddressOf ticToc_Tick

        loadProfessionisti()

        ' Modifica gestione professionista da Dati Progetto
        profesAttivo = Nothing
        If professionistaProj Is Nothing Then
            ' nessun professionista dichiarato in progetto
            If lstProfessionisti.Items.Count > 0 Then
                ' andranno cercati tra i professionisti quello/i preferito/i 

                Dim idxPref As Integer = -1
                For i As Integer = 0 To lstProfessionisti.Items.Count - 1
                    Dim prof As datiProgettista = TryCast(lstProfessionisti.Items(i), datiProgettista)
                    If prof.bPref Then
                        professionistaProj = xml_read_dati_progettista(xmlProfessionisti, prof.guid)
                        idxPref = i
                        Exit For
                    End If
                Next

                If idxPref <> -1 Then
                    ' impostato il preferito
                    lstProfessionisti.SelectedIndex = idxPref
                Else
                    ' inserimento nuovo professionista
                    professionistaProj = New datiProgettista
                    panDati.Visibility = Windows.Visibility.Hidden
                End If
            Else
                ' inserimento nuovo professionista
                professionistaProj = New datiProgettista
                panDati.Visibility = Windows.Visibility.Hidden
            End If

        Else
            ' -1 when the project's GUID is not among the saved entries.
            Dim existProf As Integer = getIdxProfessionistaSel(professionistaProj.guid)
            If existProf <> -1 Then
                ' esiste gia, lo seleziono nella userlist
                lstProfessionisti.SelectedIndex = existProf
            Else
                ' proporre inserimento nuovo professionista ...
                loadDichiarazioni()
                leggiDatiProfessionista(professionistaProj)

                Dim INSPROF As MsgBoxResult
                INSPROF = MsgBox("Vuoi salvare il Professionista tra i preferiti?", MsgBoxStyle.YesNo, "IXDEZA")
                If INSPROF = MsgBoxResult.Yes Then
                    ' The entry is stored only if it has an identifier; the first entry written to
                    ' an empty store is also flagged preferred, and the list is rebuilt to show
                    ' it.
                    If controlloDati() Then

                        If Not xmlProfessionisti Is Nothing Then

                            'se non ci sono assegna il preferito per il nuovo  prof "Nuovo"
                            If xmlProfessionisti.NumChildren = 0 Then
                                professionistaProj.bPref = True
                            End If

                            xml_write_dati_progettista(xmlProfessionisti, professionistaProj, False)
                            xmlProfessionisti.SaveXml(datiUtentiPath & "DatiProfessionisti.xml")
                        End If
                        loadProfessionisti()
                    End If
                End If
            End If

            ' preaparazione per modificare i dati in Dati Progetto
            panDati.Visibility = Windows.Visibility.Visible
        End If


        statoBtnPreferito()
        statoBtnImposta()

    End Sub

    Private Sub ticToc_Tick(Sender As Object, e As System.EventArgs)

        ' window caricata, possiamo inserire un nuovo progetto

        bCarica = False
        ticToc.Stop()

    End Sub

    ''' <summary>
    ''' Prepares an unsaved entry with a fresh GUID and shows it in an emptied form; nothing is
    ''' written until Salva. Clearing profesAttivo makes Salva adopt nuovoProfes. Deselecting last
    ''' raises SelectionChanged with index -1, which only updates the buttons and leaves the form as
    ''' filled here.
    ''' </summary>
    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click

        nuovoProfes = New datiProgettista()
        nuovoProfes.bPref = False
        nuovoProfes.guid = common.getGUID()
        ' rimpiazzo Nuovo con Nuovo professionista, così un elenco non ordinato non mette in testa questo
        nuovoProfes.codice = "Nuovo professionista"

        guidProfes = ""
        profesAttivo = Nothing
        loadDichiarazioni()
        resetDati()
        leggiDatiProfessionista(nuovoProfes)

        panDati.Visibility = Windows.Visibility.Visible

        lstProfessionisti.SelectedIndex = -1

    End Sub

    ''' <summary>
    ''' Writes a copy of the selected record straight to the store under a new GUID, not preferred,
    ''' with its code prefixed by "Copia di ". It then rebuilds the list and selects the copy so the
    ''' form shows it.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click

        If lstProfessionisti.SelectedIndex <> -1 Then

            nuovoProfes = New datiProgettista()
            nuovoProfes = profesAttivo
            nuovoProfes.bPref = False
            nuovoProfes.guid = common.getGUID()
            nuovoProfes.codice = "Copia di " & nuovoProfes.codice

            xml_write_dati_progettista(xmlProfessionisti, nuovoProfes, False)
            xmlProfessionisti.SaveXml(common.datiUtentiPath & "DatiProfessionisti.xml")

            loadProfessionisti()

            If checkProfessionistaExists(nuovoProfes) Then
                Dim idx As Integer = getIdxProfessionistaSel(nuovoProfes.guid)
                If idx <> -1 Then lstProfessionisti.SelectedIndex = idx
            End If

            nuovoProfes = Nothing

        End If

    End Sub

    ''' <summary>
    ''' After confirmation, removes the selected entry from the tree and the file, then clears the
    ''' form and hides the panel. The index is valid for professionisti because that collection is
    ''' the list's ItemsSource.
    ''' </summary>
    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click

        If lstProfessionisti.SelectedIndex <> -1 Then
            Dim idx As Integer = lstProfessionisti.Items.IndexOf(lstProfessionisti.SelectedItem)

            If MessageBox.Show("Sei sicuro di voler eliminare il Professionista: " & professionisti.Item(idx).codice & "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then

                eliminaProfessionista(idx)

                profesAttivo = Nothing
                guidProfes = ""
                loadDichiarazioni()
                resetDati()

                panDati.Visibility = Windows.Visibility.Hidden

                lstProfessionisti.SelectedIndex = -1

            End If

        End If

    End Sub

    ''' <summary>
    ''' Applies the selected entry to the project. The full record is read from the saved store,
    ''' becomes professionistaProj and is written into xmlProgetto; the form is not read, so unsaved
    ''' edits are not carried over.
    ''' </summary>
    Private Sub btnImposta_Click(sender As Object, e As RoutedEventArgs) Handles btnImposta.Click

        If lstProfessionisti.SelectedIndex <> -1 Then

            Dim item As datiProgettista = TryCast(lstProfessionisti.SelectedItem, datiProgettista)

            ' imposto il progettista selezionato 

            If Not xmlProfessionisti Is Nothing Then

                professionistaProj = xml_read_dati_progettista(xmlProfessionisti, item.guid)

                xml_write_dati_progettista(xmlProgetto, professionistaProj, False)

            End If

            nuovoProfes = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Makes the selected entry the only preferred one. Every child's Pref attribute is rewritten,
    ''' True for the matching GUID and False for all others, and that GUID is stored under
    ''' Dati_Progettista in the options tree.
    ''' </summary>
    Private Sub btnPreferito_Click(sender As Object, e As RoutedEventArgs) Handles btnPreferito.Click

        If lstProfessionisti.SelectedIndex <> -1 Then

            Dim item As datiProgettista = TryCast(lstProfessionisti.SelectedItem, datiProgettista)

            Dim idx As Integer = lstProfessionisti.SelectedIndex

            '' imposto il progettista selezionato 

            If Not xmlProfessionisti Is Nothing Then

                Dim child As Chilkat.Xml = xmlProfessionisti.FirstChild
                If child Is Nothing = False Then

                    While (child Is Nothing = False)

                        Dim childGuid As String = child.GetAttrValue("GUID")

                        If item.guid = childGuid Then
                            child.UpdateAttribute("Pref", "True")
                            xmlOpzioni.UpdateChildContent("Dati_Progettista", item.guid)
                        Else
                            child.UpdateAttribute("Pref", "False")
                        End If

                        child = child.NextSibling

                    End While

                    xmlProfessionisti.SaveXml(datiUtentiPath & "DatiProfessionisti.xml")

                End If

                child = Nothing

            End If

            ' Reloading replaces ItemsSource and drops the selection, so the saved index is
            ' restored, which reloads the form through SelectionChanged.
            loadProfessionisti()
            lstProfessionisti.SelectedIndex = idx

            statoBtnPreferito()

        End If

    End Sub

    ''' <summary>
    ''' Reads the full record of the selected row by GUID, refills the declaration lists and the
    ''' form, and raises bCarica so the scroll stays at the top while fields are filled. Any unsaved
    ''' new entry is dropped. With no selection the form is left as it is and only the buttons are
    ''' updated.
    ''' </summary>
    Private Sub lstProfessionisti_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstProfessionisti.SelectionChanged

        If lstProfessionisti.SelectedIndex <> -1 Then

            Dim item As datiProgettista = TryCast(lstProfessionisti.SelectedItem, datiProgettista)

            nuovoProfes = Nothing

            bCarica = True

            If Not xmlProfessionisti Is Nothing Then

                profesAttivo = New datiProgettista
                profesAttivo = xml_read_dati_progettista(xmlProfessionisti, item.guid)

                loadDichiarazioni()
                leggiDatiProfessionista(profesAttivo)

                panDati.Visibility = Windows.Visibility.Visible

            End If

        End If

        statoBtnPreferito()
        statoBtnImposta()

    End Sub

    Private Sub scrollDati_RequestBringIntoView(sender As Object, e As System.Windows.RequestBringIntoViewEventArgs) Handles scrollDati.RequestBringIntoView

        ' elimino lo scroll casuale quando l'ultimo item della lista e' sotto fine pagina 

        If bCarica Then
            scrollDati.ScrollToTop()
        End If

    End Sub

    ''' <summary>
    ''' The only rule checked before saving is a non-empty identifier; on failure a message goes to
    ''' ucMsg and False is returned.
    ''' </summary>
    Private Function controlloDati() As Boolean

        controlloDati = True

        If txtCodice.Text = "" Then

            ucMsg.NuovoMessaggio(0, "Non è stato inserito alcun Identificativo per il professionista.")

            controlloDati = False
        End If

    End Function

    ''' <summary>
    ''' Walks the tree's children comparing each GUID attribute with the entry's; returns False when
    ''' the tree has no children or none matches.
    ''' </summary>
    Private Function checkProfessionistaExists(profTmp As datiProgettista) As Boolean

        checkProfessionistaExists = False

        If xmlProfessionisti.NumChildren > 0 Then

            Dim child As Chilkat.Xml = xmlProfessionisti.FirstChild

            If child Is Nothing = False Then

                Do

                    If TryCast(child.GetAttrValue("GUID"), String) = profTmp.guid Then
                        checkProfessionistaExists = True
                        Exit Do
                    End If

                    child = child.NextSibling

                Loop While child Is Nothing = False

            End If

            child = Nothing

        End If

    End Function

    Private Sub statoBtnPreferito()
        ' gestione abilitazione pulsante preferito per professionisti aggiunti/modificati dall'apposita form
        If lstProfessionisti.SelectedIndex = -1 Then
            btnPreferito.IsEnabled = False
        Else
            ' Enabled only for a selected row that is not already preferred, so the same entry
            ' cannot be made preferred twice.
            If (TryCast(lstProfessionisti.SelectedItem, datiProgettista)).bPref Then
                btnPreferito.IsEnabled = False
            Else
                btnPreferito.IsEnabled = True
            End If
        End If
    End Sub

    Private Sub statoBtnImposta()
        ' gestione abilitazione pulsante imposta per passaggio tra professionisti  
        If lstProfessionisti.SelectedIndex = -1 Then
            btnImposta.IsEnabled = False
        Else
            btnImposta.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the last list row whose GUID matches, or -1 when none does.
    ''' </summary>
    Private Function getIdxProfessionistaSel(guidSel As String) As Integer
        Dim idx As Integer = -1
        For i As Integer = 0 To lstProfessionisti.Items.Count - 1
            If (TryCast(lstProfessionisti.Items(i), datiProgettista)).guid = guidSel Then idx = i
        Next
        Return idx
    End Function

    ''' <summary>
    ''' Saves the form. With no selected record, the pending new entry, or an empty one, becomes
    ''' profesAttivo; the form is copied into it and it is written to the tree and the file. The
    ''' first entry in an empty store is flagged preferred and becomes the project's professional.
    ''' The list is then rebuilt and the saved entry reselected, which reloads it into the form.
    ''' </summary>
    Public Sub Salva()

        If controlloDati() Then

            If profesAttivo Is Nothing Then
                profesAttivo = New datiProgettista
                If Not nuovoProfes Is Nothing Then profesAttivo = nuovoProfes
            End If

            nuovoProfes = Nothing



            ' salva progettista attivo 
            profesAttivo = salvaDatiProfessionista()

            If Not xmlProfessionisti Is Nothing Then

                ' Gestione del primo professionista inserito come preferito e associato a professionistaProj
                ' il preferito viene qui impostato per correttezza logica, a prescindere sarà il codice di MC113
                ' che poi dovrà associare questo professionista al progetto
                If xmlProfessionisti.NumChildren = 0 Then
                    profesAttivo.bPref = True
                    professionistaProj = profesAttivo
                End If

                xml_write_dati_progettista(xmlProfessionisti, profesAttivo, False)
                xmlProfessionisti.SaveXml(datiUtentiPath & "DatiProfessionisti.xml")
            End If

            loadProfessionisti()

            If checkProfessionistaExists(profesAttivo) Then
                Dim idx As Integer = getIdxProfessionistaSel(profesAttivo.guid)
                If idx <> -1 Then
                    lstProfessionisti.SelectedIndex = idx
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Empties the form and deselects the list; the result is never assigned, so it returns False.
    ''' </summary>
    Public Function Azzera() As Boolean

        resetDati()

        lstProfessionisti.SelectedIndex = -1

    End Function

    ''' <summary>
    ''' Empties every field, sets bCarica and starts the timer, so bring-into-view requests during
    ''' the next three seconds keep the panel at the top.
    ''' </summary>
    Private Sub resetDati()

        bCarica = True

        txtCodice.Text = ""

        ' ** TECNICO ABILITATO
        txtTecnNome.Text = ""
        txtTecnIndirizzo.Text = ""
        txtTecnTel.Text = ""
        txtTecnMail.Text = ""
        txtTecnTitolo.Text = ""
        txtTecnOrdine.Text = ""
        txtTecnInfo.Text = ""

        ' ** SOGGETTO CERTIFICATORE
        cboSogCert.SelectedIndex = -1
        txtSogNome.Text = ""
        txtSogCognome.Text = ""
        txtSogDenom.Text = ""
        txtSogIndirizzo.Text = ""
        txtSogTel.Text = ""
        txtSogMail.Text = ""
        txtSogtitolo.Text = ""
        txtSogOrdine.Text = ""
        lstSogDich1.SelectedIndex = -1
        ' The scroll to the first item is skipped when a list has not been filled by
        ' loadDichiarazioni.
        If lstSogDich1.Items.Count > 0 Then lstSogDich1.ScrollIntoView(lstSogDich1.Items(0))
        lstSogDich2.SelectedIndex = -1
        If lstSogDich2.Items.Count > 0 Then lstSogDich2.ScrollIntoView(lstSogDich2.Items(0))
        txtSogInfo.Text = ""

        ' riporto tutto in testa
        scrollDati.ScrollToTop()

        ticToc.Start()

    End Sub

    ''' <summary>
    ''' Rebuilds the bound list from the tree's children, using their GUID, Code and Pref
    ''' attributes; Pref must be text that CBool accepts, such as the True and False written by
    ''' btnPreferito. With no children the previous collection stays bound, which is why
    ''' eliminaProfessionista also removes the row itself.
    ''' </summary>
    Private Sub loadProfessionisti()

        If xmlProfessionisti.NumChildren > 0 Then

            professionisti = New ObservableCollection(Of datiProgettista)

            Dim child As Chilkat.Xml = xmlProfessionisti.FirstChild

            If child Is Nothing = False Then

                Do

                    professionisti.Add(New datiProgettista With
                        {.guid = child.GetAttrValue("GUID"),
                         .codice = child.GetAttrValue("Code"),
                         .bPref = CBool(child.GetAttrValue("Pref"))
                         })

                    child = child.NextSibling

                Loop While child Is Nothing = False

            End If

            lstProfessionisti.ItemsSource = professionisti

            child = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Fills the two declaration lists from the Testo siblings under the two table paths, one item
    ''' per node with trailing whitespace trimmed. The item order defines the indexes saved in
    ''' sogCertDichIndex and sogCertDich2Index.
    ''' </summary>
    Private Sub loadDichiarazioni()

        dichiaraz = New ObservableCollection(Of DichiarazioneIndipendenza)

        Dim child As Chilkat.Xml = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Dichiarazione_Indipendenza|Testo")

        While Not child Is Nothing

            dichiaraz.Add(New DichiarazioneIndipendenza With {.valoreDich = child.Content.TrimEnd})

            child = child.NextSibling

        End While

        lstSogDich1.ItemsSource = dichiaraz

        ' dichiarazioni medico D.M. 05/05/2016 
        dichiaraz = New ObservableCollection(Of DichiarazioneIndipendenza)

        child = XMLPointerToPath(xmlTabelle_DM_RequisitiMinimi, "Dichiarazione_Indipendenza_2|Testo")

        While Not child Is Nothing

            dichiaraz.Add(New DichiarazioneIndipendenza With {.valoreDich = child.Content.TrimEnd})

            child = child.NextSibling

        End While

        lstSogDich2.ItemsSource = dichiaraz

        child = Nothing

    End Sub

    ''' <summary>
    ''' Copies a record into the form and remembers its GUID for the next save. The certifier combo
    ''' is matched by description, and each declaration index passes through LoadNum before CInt; -1
    ''' clears that selection, and any other value brings the chosen text into view.
    ''' </summary>
    Public Sub leggiDatiProfessionista(ByVal datiProf As datiProgettista)

        guidProfes = datiProf.guid

        txtCodice.Text = datiProf.codice

        ' Soggetto certificatore 

        cboSogCert.SelectedValue = datiProf.sogCertCertificatoreDesc

        txtSogNome.Text = datiProf.sogCertNome
        txtSogCognome.Text = datiProf.sogCertCognome
        txtSogDenom.Text = datiProf.sogCertDenominazione
        txtSogIndirizzo.Text = datiProf.sogCertIndirizzo

        txtSogTel.Text = datiProf.sogCertTelefono
        txtSogMail.Text = datiProf.sogCertEmail
        txtSogtitolo.Text = datiProf.sogCertTitolo
        txtSogOrdine.Text = datiProf.sogCertOrdine
        lstSogDich1.SelectedIndex = CInt(LoadNum(CStr(datiProf.sogCertDichIndex)))
        If lstSogDich1.SelectedIndex <> -1 Then lstSogDich1.ScrollIntoView(lstSogDich1.Items.Item(lstSogDich1.SelectedIndex))
        lstSogDich2.SelectedIndex = CInt(LoadNum(CStr(datiProf.sogCertDich2Index)))
        If lstSogDich2.SelectedIndex <> -1 Then lstSogDich2.ScrollIntoView(lstSogDich2.Items.Item(lstSogDich2.SelectedIndex))

        txtSogInfo.Text = datiProf.sogCertInfo

        ' *** Tecnico Abilitato 

        txtTecnNome.Text = datiProf.tecnAbilNome
        txtTecnIndirizzo.Text = datiProf.tecnAbilIndirizzo
        txtTecnTel.Text = datiProf.tecnAbilTelefono
        txtTecnMail.Text = datiProf.tecnAbilEmail
        txtTecnTitolo.Text = datiProf.tecnAbilTitolo
        txtTecnOrdine.Text = datiProf.tecnAbilOrdine
        txtTecnInfo.Text = datiProf.tecnAbilRuolo

        ' bloccante
        ticToc.Start()

    End Sub

    ''' <summary>
    ''' Copies the form into profesAttivo and returns it. The local guidProfes shadows the field: a
    ''' record with an empty GUID gets a new one, otherwise the field's GUID from the last fill is
    ''' used.
    ''' </summary>
    Public Function salvaDatiProfessionista() As datiProgettista

        Dim guidProfes As String = Me.guidProfes

        If profesAttivo Is Nothing Then
            profesAttivo = New datiProgettista
        End If

        If profesAttivo.guid = "" Then
            guidProfes = common.getGUID()
        End If

        With profesAttivo

            .guid = guidProfes
            .codice = txtCodice.Text.Trim

            ' ** SOGGETTO CERTIFICATORE
            ' coerenza con tabella 
            .sogCertCertificatoreIndex = cboSogCert.SelectedIndex + 1
            If cboSogCert.SelectedIndex <> -1 Then
                .sogCertCertificatoreDesc = cboSogCert.SelectedValue.ToString
            Else
                .sogCertCertificatoreDesc = ""
            End If
            .sogCertNome = txtSogNome.Text
            .sogCertCognome = txtSogCognome.Text
            .sogCertDenominazione = txtSogDenom.Text
            .sogCertIndirizzo = txtSogIndirizzo.Text
            .sogCertTelefono = txtSogTel.Text
            .sogCertEmail = txtSogMail.Text
            .sogCertTitolo = txtSogtitolo.Text
            .sogCertOrdine = txtSogOrdine.Text
            .sogCertDichIndex = lstSogDich1.SelectedIndex
            .sogCertDich2Index = lstSogDich2.SelectedIndex
            ' The second declaration's text is updated only when one is selected; with none
            ' selected, the previous text stays in the record.
            If .sogCertDich2Index <> -1 Then
                .sogCertDich2Desc = (TryCast(lstSogDich2.SelectedItem, DichiarazioneIndipendenza)).valoreDich
            End If
            .sogCertInfo = txtSogInfo.Text

            ' ** TECNICO ABILITATO
            .tecnAbilNome = txtTecnNome.Text
            .tecnAbilIndirizzo = txtTecnIndirizzo.Text
            .tecnAbilTelefono = txtTecnTel.Text
            .tecnAbilEmail = txtTecnMail.Text
            .tecnAbilTitolo = txtTecnTitolo.Text
            .tecnAbilOrdine = txtTecnOrdine.Text
            .tecnAbilRuolo = txtTecnInfo.Text

        End With

        Return profesAttivo

    End Function

    ''' <summary>
    ''' Finds the zero-based position of the child whose GUID matches the row, removes that child
    ''' from the tree and the row from the bound collection, saves the file and rebuilds the list.
    ''' </summary>
    Private Sub eliminaProfessionista(idx As Integer)

        Dim targetGuid As String = professionisti.Item(idx).guid

        Dim count As Integer = -1

        Dim child As Chilkat.Xml = xmlProfessionisti.FirstChild

        If child Is Nothing = False Then

            Do

                count = count + 1

                If child.GetAttrValue("GUID") = targetGuid Then

                    Exit Do

                End If

                child = child.NextSibling

            Loop While child Is Nothing = False

        End If

        If count > -1 Then

            xmlProfessionisti.RemoveChildByIndex(count)

        End If

        professionisti.RemoveAt(idx)

        xmlProfessionisti.SaveXml(datiUtentiPath & "DatiProfessionisti.xml")

        loadProfessionisti()

        child = Nothing

    End Sub

End Class
