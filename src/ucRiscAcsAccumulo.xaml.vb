' A WPF user control edits the storage subsystems kept as "Sottosistema" children of an "Accumulo"
' node under "Riscaldamento_ACS" in a Chilkat XML tree, and keeps them in step with the list box
' lstElementi. On load it finds or creates that node, builds one cAccumulo per child into
' listAccumuli, binds the list and shows the first item in the form. Selecting a row sets
' selectedGuid and loads the node with that guid attribute into the fields. Add, duplicate, delete
' and clear change the XML tree and listAccumuli together. Salva validates, rewrites the selected
' node's children from the fields, then rebuilds the list from the XML, so selectedGuid is the
' shared link between list and XML.
Option Compare Text

Imports Chilkat
Imports C1.WPF
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ucRiscAcsAccumulo

    ' Dichiarazione variabili
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' ItemsSource of lstElementi, so every change to it is followed by Items.Refresh; btnElimina
    ''' relies on a list index equal to the row index.
    ''' </summary>
    Public listAccumuli As New List(Of cAccumulo)

    ''' <summary>
    ''' In the code shown it is raised only after a single item is deleted, not after clearing all.
    ''' </summary>
    Event CheckCircPrimario As EventHandler

    ''' <summary>
    ''' The "Accumulo" node whose Sottosistema children each hold one item; every XML lookup by guid
    ''' goes through it.
    ''' </summary>
    Dim xmlAccumulo As Chilkat.Xml
    ''' <summary>
    ''' Guid of the item in the form; caricaDati, SalvaXMLAccumulo and btnElimina find the XML node
    ''' by it, and an empty value means no item is loaded.
    ''' </summary>
    Dim selectedGuid As String = ""
    ''' <summary>
    ''' Description as last loaded; ValidateForm runs the uniqueness check only when the typed text
    ''' differs from it.
    ''' </summary>
    Dim oldDesc As String


#Region "Eventi Finestra"

    ''' <summary>
    ''' Resolves the XML path before anything reads it, then fills the combos, the list and, when
    ''' there are items, the form for the first one.
    ''' </summary>
    Private Sub ucAccumuli_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        If xmlElemento IsNot Nothing Then

            ' When the host node already has a Riscaldamento_ACS child, it descends into it and
            ' reuses or creates its Accumulo; otherwise it creates both nodes under the host node.
            If xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then

                xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
                If xmlElemento IsNot Nothing Then

                    xmlAccumulo = xmlElemento.GetChildWithTag("Accumulo")
                    If xmlAccumulo Is Nothing Then
                        xmlAccumulo = xmlElemento.NewChild("Accumulo", "")
                    End If

                End If

            ElseIf xmlElemento.Tag <> "Riscaldamento_ACS" Then

                xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
                xmlAccumulo = xmlElemento.NewChild("Accumulo", "")

            End If

        End If

        ' Must run before resettaDati, which sets combo indexes only when the combos already have
        ' items.
        popolaCombo()

        resettaDati()
        ' The detail grid stays hidden until an item with a non-empty guid has been loaded.
        grdDati.Visibility = Windows.Visibility.Hidden

        leggiAccumuli()

        ' Bound only after leggiAccumuli has filled the list, so the first render already shows
        ' every stored item.
        lstElementi.ItemsSource = listAccumuli

        If lstElementi.Items.Count > 0 Then
            lstElementi.SelectedIndex = 0
            ' The guid is taken straight from listAccumuli, so the form loads the first item even
            ' if the selection event has not set selectedGuid.
            selectedGuid = listAccumuli.Item(0).Guid

            If selectedGuid <> "" Then
                caricaDati()
                grdDati.Visibility = Windows.Visibility.Visible
            End If

        End If

    End Sub

#End Region


#Region "Eventi Lista"

    Private Sub lstElementi_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstElementi.SelectionChanged

        ' Index -1 comes from delete and clear, which update the buttons themselves, so this
        ' handler does nothing in that case.
        If lstElementi.SelectedIndex <> -1 Then

            Dim accuTmp As cAccumulo = TryCast(lstElementi.SelectedItem, cAccumulo)
            selectedGuid = ""
            If accuTmp IsNot Nothing Then

                selectedGuid = accuTmp.Guid
                If selectedGuid <> "" Then
                    caricaDati()
                    grdDati.Visibility = Windows.Visibility.Visible
                End If

            Else

                ' A selected row that is not a cAccumulo empties and hides the form instead of
                ' loading it.
                resettaDati()
                grdDati.Visibility = Windows.Visibility.Hidden

            End If

            gestPulsanti()

        End If

    End Sub

#End Region

#Region "Eventi Pulsanti"

    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click

        ' One guid is shared by the new XML node and the new list item so later lookups match
        ' them.
        Dim newGUID As String = common.getGUID

        If xmlAccumulo IsNot Nothing Then
            ' The new node holds only its guid and a default description; other values are written
            ' on the first save.
            Dim nodo As Chilkat.Xml = xmlAccumulo.NewChild("Sottosistema", "")
            nodo.AddAttribute("guid", newGUID)
            nodo.NewChild("Descrizione", "Nuovo accumulo")
        End If

        Dim accuTmp As cAccumulo = New cAccumulo()
        accuTmp.Guid = newGUID
        accuTmp.Descrizione = "Nuovo accumulo"
        ' Both flags start as "Hidden" because no Utilizzo code exists yet, matching what
        ' leggiAccumuli produces for code 0.
        accuTmp.Risc = "Hidden"
        accuTmp.Acs = "Hidden"

        ' Appends, selects the new last row and loads its mostly empty fields into the form.
        AggiungiElemento(accuTmp)

        grdDati.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click

        Dim accuTmp As cAccumulo = TryCast(lstElementi.SelectedItem, cAccumulo)
        If accuTmp IsNot Nothing And xmlAccumulo IsNot Nothing Then

            Dim newAccumulo As cAccumulo = New cAccumulo
            ' The XML is copied through its string form, so the clone is a separate tree and later
            ' edits do not touch the original node.
            Dim xnCopy As Chilkat.Xml = getElementoSelezionato(accuTmp.Guid)
            Dim xnNew As Chilkat.Xml = New Chilkat.Xml

            If xnCopy IsNot Nothing Then
                xnNew.LoadXml(xnCopy.GetXml)

                ' Reads the description and Utilizzo flags from the copy; the copied guid is then
                ' replaced in both the object and the attribute so two nodes never share one guid.
                newAccumulo = leggiXmlLst(xnNew)
                newAccumulo.Guid = common.getGUID
                xnNew.UpdateAttribute("guid", newAccumulo.Guid)

                ' The copy keeps the original description, so saving it unchanged needs the
                ' uniqueness check to pass.
                xmlAccumulo.AddChildTree(xnNew)
                xnNew = Nothing
                AggiungiElemento(newAccumulo)
            End If

        End If

    End Sub

    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        If lstElementi.SelectedIndex <> -1 Then

            ' The row index equals the listAccumuli index because the list is the ItemsSource.
            Dim index As Integer = lstElementi.Items.IndexOf(lstElementi.SelectedItem)
            Dim msgRet As MessageBoxResult = MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " & listAccumuli(index).Descrizione & "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information)
            If msgRet = MessageBoxResult.Yes Then


                listAccumuli.RemoveAt(index)
                lstElementi.Items.Refresh()
                ' The node is found by selectedGuid, which the selection handler keeps equal to
                ' the selected item's guid.
                Dim xnEle As Chilkat.Xml = xmlAccumulo.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
                If xnEle IsNot Nothing Then
                    xnEle.RemoveFromTree()
                    xnEle = Nothing
                End If

                selectedGuid = ""
                resettaDati()
                grdDati.Visibility = Windows.Visibility.Hidden
                ' Clearing the selection hits the early exit in the selection handler, so the
                ' following gestPulsanti call disables Duplica and Elimina.
                lstElementi.SelectedIndex = -1

                gestPulsanti()

                RaiseEvent CheckCircPrimario(sender, e)

            End If

        End If
    End Sub

    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click

        Dim msgRet As MessageBoxResult = MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information)

        If msgRet = MessageBoxResult.Yes Then

            ' Only the children are removed; the Accumulo node stays, and xmlAccumulo is fetched
            ' again so it points to that node.
            xmlElemento.GetChildWithTag("Accumulo").RemoveAllChildren()
            xmlAccumulo = xmlElemento.GetChildWithTag("Accumulo")

            selectedGuid = ""
            resettaDati()
            lstElementi.SelectedIndex = -1
            lstElementi.SelectedItem = Nothing
            ' The list is cleared in place, so the existing ItemsSource binding stays valid and
            ' only a refresh is needed.
            listAccumuli.Clear()
            lstElementi.Items.Refresh()
            grdDati.Visibility = Windows.Visibility.Hidden


            gestPulsanti()

        End If

    End Sub

#End Region

#Region "Eventi ComboBox"

    Private Sub cboUtilizzo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged
    End Sub

    Private Sub cboOrigineDati_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDati.SelectionChanged
        ' Index 0 shows rows 3 to 5 and collapses row 6 to zero height, any other index does the
        ' opposite, matching the mode split ValidateForm and SalvaXMLAccumulo use.
        If cboOrigineDati.SelectedIndex = 0 Then
            grdDati.RowDefinitions(3).Height = GridLength.Auto
            grdDati.RowDefinitions(4).Height = GridLength.Auto
            grdDati.RowDefinitions(5).Height = GridLength.Auto
            grdDati.RowDefinitions(6).Height = New GridLength(0)
        Else
            grdDati.RowDefinitions(3).Height = New GridLength(0)
            grdDati.RowDefinitions(4).Height = New GridLength(0)
            grdDati.RowDefinitions(5).Height = New GridLength(0)
            grdDati.RowDefinitions(6).Height = GridLength.Auto
        End If
    End Sub

    Private Sub cboOrigineDatiDispersione_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOrigineDatiDispersione.SelectionChanged

        ' Index 0 shows rows 1 to 3 and enables the three geometry inputs; index 1 shows row 4 and
        ' enables only the coefficient. Index -1 changes nothing.
        Select Case cboOrigineDatiDispersione.SelectedIndex
            Case 0

                grdDispersioni.RowDefinitions(1).Height = GridLength.Auto
                grdDispersioni.RowDefinitions(2).Height = GridLength.Auto
                grdDispersioni.RowDefinitions(3).Height = GridLength.Auto
                grdDispersioni.RowDefinitions(4).Height = New GridLength(0)

                txtSuperficie.IsEnabled = True
                txtSpessore.IsEnabled = True
                txtConduttivita.IsEnabled = True
                txtCoeffPerdita.IsEnabled = False

            Case 1

                grdDispersioni.RowDefinitions(1).Height = New GridLength(0)
                grdDispersioni.RowDefinitions(2).Height = New GridLength(0)
                grdDispersioni.RowDefinitions(3).Height = New GridLength(0)
                grdDispersioni.RowDefinitions(4).Height = GridLength.Auto

                txtSuperficie.IsEnabled = False
                txtSpessore.IsEnabled = False
                txtConduttivita.IsEnabled = False
                txtCoeffPerdita.IsEnabled = True

        End Select

    End Sub

#End Region

#Region "Eventi TextBox"

    ''' <summary>
    ''' It has no Handles clause, so it acts only where the markup attaches it to a text input
    ''' event.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        ' Digits pass. Any character other than a point or comma is swallowed. A typed point or
        ' comma is entered as separatoreDecimale at the caret.
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txtSender As TextBox = sender
            txtSender.SelectedText = separatoreDecimale
            ' Moves the caret past the inserted separator and clears the selection, so the next
            ' keystroke goes after it.
            txtSender.CaretIndex = txtSender.SelectionStart + txtSender.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub
#End Region

#Region "Gestione Pulsanti"

    ''' <summary>
    ''' Duplicate and delete need a selected item; the add button stays enabled in every state.
    ''' </summary>
    Private Sub gestPulsanti()
        If lstElementi.SelectedItem Is Nothing Then
            btnDuplica.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            btnDuplica.IsEnabled = True
            btnElimina.IsEnabled = True
        End If
    End Sub
#End Region


#Region "Gestione Variabili"

    Private Sub popolaCombo()


        ' Each combo is cleared first, so loading the control again does not add items twice.
        cboUtilizzo.Items.Clear()

        For i As Integer = 0 To UBound(gArrayUtilizzoAccumulo)
            cboUtilizzo.Items.Add(gArrayUtilizzoAccumulo(i))
        Next


        cboOrigineDati.Items.Clear()
        ' Items are saved as SelectedIndex + 1, so this order sets the stored Codice: 1 for the
        ' first entry, 2 for manual input.
        cboOrigineDati.Items.Add("UNI/TS 11300-2:2014  7.3.5 formula 36")
        cboOrigineDati.Items.Add("Inserimento manuale")

        cboOrigineDatiDispersione.Items.Clear()
        ' Only the first two entries are loaded, matching cases 0 and 1 of the dispersion handler.
        cboOrigineDatiDispersione.Items.Add(gArrayOrigineDatiAccumulo(0))
        cboOrigineDatiDispersione.Items.Add(gArrayOrigineDatiAccumulo(1))


    End Sub

    ''' <summary>
    ''' Returns the form to defaults. Setting the combo indexes fires their handlers, so the layout
    ''' switches to origin 0 and dispersion 1.
    ''' </summary>
    Private Sub resettaDati()

        ' Cleared so that any description then loaded or typed is compared against an empty old
        ' value.
        oldDesc = ""
        txtDescrizione.Text = ""
        cboUtilizzo.SelectedIndex = -1
        If cboOrigineDati.Items.Count > 0 Then cboOrigineDati.SelectedIndex = 0
        If cboOrigineDatiDispersione.Items.Count > 0 Then cboOrigineDatiDispersione.SelectedIndex = 1
        txtSuperficie.Text = ""
        txtSpessore.Text = ""
        txtConduttivita.Text = ""
        txtCoeffPerdita.Text = ""
        txtTempAcqua.Text = ""
        txtTempLocale.Text = ""
        chkAmbienteRisc.IsChecked = False
        txtQls.Text = ""

    End Sub

    Private Sub AggiungiElemento(accuTmp As cAccumulo)

        listAccumuli.Add(accuTmp)
        lstElementi.Items.Refresh()
        ' Setting the index can fire the selection handler, and caricaDati below loads the same
        ' guid again, so the form shows the new item either way.
        lstElementi.SelectedIndex = lstElementi.Items.Count - 1
        selectedGuid = accuTmp.Guid
        resettaDati()
        If selectedGuid <> "" Then
            caricaDati()
            grdDati.Visibility = Windows.Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Walks every child of the Accumulo node, whatever its tag, in document order, and appends one
    ''' cAccumulo per child.
    ''' </summary>
    Private Sub leggiAccumuli()

        If xmlAccumulo IsNot Nothing Then

            Dim xnEle As Chilkat.Xml = xmlAccumulo.FirstChild
            Dim xnUtilizzo As Chilkat.Xml
            While xnEle IsNot Nothing

                Dim accuTmp As cAccumulo = New cAccumulo

                Dim codUtilizzo As Integer = 0
                accuTmp.Risc = "Hidden"
                accuTmp.Acs = "Hidden"

                ' A node with no guid attribute gets a new one written back, so later lookups by
                ' guid can find it.
                If xnEle.GetAttrValue("guid") Is Nothing Then

                    accuTmp.Guid = common.getGUID
                    xnEle.AddAttribute("guid", accuTmp.Guid)

                Else

                    accuTmp.Guid = xnEle.GetAttrValue("guid")

                End If

                accuTmp.Descrizione = xnEle.GetChildContent("Descrizione")

                xnUtilizzo = xnEle.GetChildWithTag("Utilizzo")
                If xnUtilizzo IsNot Nothing Then codUtilizzo = LoadNum(xnUtilizzo.GetChildContent("Codice"))
                ' Worked mapping: Codice 1 makes only Acs visible, 2 only Risc, 3 both, and 0 or
                ' no Utilizzo node leaves both "Hidden".
                If codUtilizzo = 1 Or codUtilizzo = 3 Then accuTmp.Acs = "Visible"
                If codUtilizzo = 2 Or codUtilizzo = 3 Then accuTmp.Risc = "Visible"

                listAccumuli.Add(accuTmp)

                xnEle = xnEle.NextSibling

            End While

            xnUtilizzo = Nothing
            xnEle = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Returns the first Sottosistema child whose guid attribute matches, or Nothing when there is
    ''' none or no Accumulo node.
    ''' </summary>
    Private Function getElementoSelezionato(sGuid As String) As Chilkat.Xml

        getElementoSelezionato = Nothing

        If xmlAccumulo IsNot Nothing Then
            Dim xn0 As Chilkat.Xml = xmlAccumulo.GetChildWithAttr("Sottosistema", "guid", sGuid)
            If xn0 IsNot Nothing Then
                getElementoSelezionato = xn0
            End If
        End If

    End Function

    ''' <summary>
    ''' Same mapping as in leggiAccumuli, for a single node; given Nothing it returns a new
    ''' cAccumulo with none of its fields set.
    ''' </summary>
    Private Function leggiXmlLst(xn0 As Chilkat.Xml) As cAccumulo

        leggiXmlLst = New cAccumulo

        Dim xnUtilizzo As Chilkat.Xml
        Dim codUtilizzo As Integer = 0

        If xn0 IsNot Nothing Then

            leggiXmlLst.Risc = "Hidden"
            leggiXmlLst.Acs = "Hidden"

            If xn0.GetAttrValue("guid") Is Nothing Then
                leggiXmlLst.Guid = common.getGUID
                xn0.AddAttribute("guid", leggiXmlLst.Guid)
            Else
                leggiXmlLst.Guid = xn0.GetAttrValue("guid")
            End If

            leggiXmlLst.Descrizione = xn0.GetChildContent("Descrizione")

            xnUtilizzo = xn0.GetChildWithTag("Utilizzo")
            If xnUtilizzo IsNot Nothing Then codUtilizzo = LoadNum(xnUtilizzo.GetChildContent("Codice"))
            If codUtilizzo = 1 Or codUtilizzo = 3 Then leggiXmlLst.Acs = "Visible"
            If codUtilizzo = 2 Or codUtilizzo = 3 Then leggiXmlLst.Risc = "Visible"

        End If

        xnUtilizzo = Nothing

    End Function


#End Region

#Region "Gestione XML"

    ''' <summary>
    ''' resettaDati runs first, so any value missing from the node shows its default instead of the
    ''' previous item's value.
    ''' </summary>
    Private Sub caricaDati()

        resettaDati()

        If xmlAccumulo IsNot Nothing Then

            Dim xn0 As Chilkat.Xml = xmlAccumulo.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            Dim xnUtilizzo As Chilkat.Xml
            Dim xnOrigineDati As Chilkat.Xml
            If xn0 IsNot Nothing Then

                oldDesc = xn0.GetChildContent("Descrizione")
                txtDescrizione.Text = oldDesc


                xnUtilizzo = xn0.GetChildWithTag("Utilizzo")
                ' Stored codes are 1-based. Codice 2 gives index 1; the origin combo below fires
                ' its handler and switches the layout to match.
                If xnUtilizzo IsNot Nothing Then cboUtilizzo.SelectedIndex = LoadNum(xnUtilizzo.GetChildContent("Codice")) - 1

                Dim xnOrigineDatiPerdite As Chilkat.Xml = xn0.GetChildWithTag("Origine_Dei_Dati")
                If xnOrigineDatiPerdite IsNot Nothing Then cboOrigineDati.SelectedIndex = LoadNum(xnOrigineDatiPerdite.GetChildContent("Codice")) - 1

                ' F2 adds no group separators. Under an English culture, 1234.5 shows as "1234.50".
                txtTempAcqua.Text = LoadNum(xn0.GetChildContent("TMedia_Accumulo")).ToString("F2")
                txtTempLocale.Text = LoadNum(xn0.GetChildContent("T_Ambiente")).ToString("F2")
                txtQls.Text = LoadNum(xn0.GetChildContent("Perdite_Orarie_Accumulo")).ToString("F2")
                chkAmbienteRisc.IsChecked = LoadBool(xn0.GetChildContent("In_Ambiente_Non_Risc"))

                ' The variable is reused for the Calcolo_KBoll group, which holds the dispersion
                ' origin and the four dispersion values.
                xnUtilizzo = xn0.GetChildWithTag("Calcolo_KBoll")
                If xnUtilizzo IsNot Nothing Then
                    xnOrigineDati = xnUtilizzo.GetChildWithTag("Origine_Dei_Dati")
                    If xnOrigineDati IsNot Nothing Then cboOrigineDatiDispersione.SelectedIndex = LoadNum(xnOrigineDati.GetChildContent("Codice")) - 1
                    ' F3 keeps three decimals, so 0.04 shows as "0.040" under an English culture.
                    txtSuperficie.Text = LoadNum(xnUtilizzo.GetChildContent("Superficie_Esterna")).ToString("F3")
                    txtSpessore.Text = LoadNum(xnUtilizzo.GetChildContent("Spessore_Isolante_Acc")).ToString("F3")
                    txtConduttivita.Text = LoadNum(xnUtilizzo.GetChildContent("Conduttivita_Isolante")).ToString("F3")
                    txtCoeffPerdita.Text = LoadNum(xnUtilizzo.GetChildContent("KBoll")).ToString("F3")
                End If

            End If

            xnOrigineDati = Nothing
            xnUtilizzo = Nothing
            xn0 = Nothing

        End If

    End Sub

#End Region

#Region "Salvataggio"

    ''' <summary>
    ''' Returns True when any check fails and False when all pass. Every check runs, so each bad
    ''' field is marked in one pass and its message is added to ucMsg.
    ''' </summary>
    Private Function ValidateForm() As Boolean

        ValidateForm = False

        ucMsg.CancellaMessaggi()

        ' Colours and borders from an earlier run are reset first, so only the current errors stay
        ' highlighted.
        txtQls.Background = Brushes.White
        txtSuperficie.Background = Brushes.White
        txtSpessore.Background = Brushes.White
        txtConduttivita.Background = Brushes.White
        txtCoeffPerdita.Background = Brushes.White

        txtTempAcqua.Background = Brushes.White
        txtTempLocale.Background = Brushes.White
        txtDescrizione.Background = Brushes.White

        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDati.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDatiDispersione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))

        If txtDescrizione.Text = "" Then

            ucMsg.NuovoMessaggio(0, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon
            ValidateForm = True

        End If

        ' Option Compare Text makes this comparison ignore case, so changing "boiler" to "Boiler"
        ' skips the uniqueness check.
        If oldDesc <> txtDescrizione.Text Then
            If Not xml_check_descrizioneAccumulo(txtDescrizione.Text) Then
                ucMsg.NuovoMessaggio(0, "Inserire una Descrizione univoca!")
                txtDescrizione.Background = Brushes.Salmon
                ValidateForm = True
            End If
        End If

        If cboUtilizzo.SelectedIndex = -1 Then

            ucMsg.NuovoMessaggio(0, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Windows.Thickness(4)
            ValidateForm = True

        End If

        If cboOrigineDati.SelectedIndex = -1 Then

            ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati per calcolo perdite!")
            cboOrigineDati.BorderBrush = Brushes.Salmon
            cboOrigineDati.BorderThickness = New Windows.Thickness(4)
            ValidateForm = True

        End If

        If cboOrigineDatiDispersione.SelectedIndex = -1 Then

            ucMsg.NuovoMessaggio(0, "Indicare l'Origine dei dati!")
            cboOrigineDatiDispersione.BorderBrush = Brushes.Salmon
            cboOrigineDatiDispersione.BorderThickness = New Windows.Thickness(4)
            ValidateForm = True

        End If

        Dim nmValore As Single

        ' Origin 0 checks the dispersion inputs and both temperatures; any other origin checks
        ' only the hourly losses.
        If cboOrigineDati.SelectedIndex = 0 Then

            If cboOrigineDatiDispersione.SelectedIndex = 0 Then

                nmValore = LoadNum(txtSuperficie.Text)
                ' Zero counts as missing for these positive quantities. An upper bound then
                ' rejects, for example, a surface of 10000 while 9999 passes.
                If nmValore = 0 Then

                    ucMsg.NuovoMessaggio(0, "Inserire la Superficie esterna del serbatoio!")
                    txtSuperficie.Background = Brushes.Salmon
                    ValidateForm = True

                ElseIf nmValore > 9999 Then

                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Superficie esterna del serbatoio!")
                    txtSuperficie.Background = Brushes.Salmon
                    ValidateForm = True

                End If

                nmValore = LoadNum(txtSpessore.Text)
                If nmValore = 0 Then

                    ucMsg.NuovoMessaggio(0, "Inserire lo Spessore dello strato isolante!")
                    txtSpessore.Background = Brushes.Salmon
                    ValidateForm = True

                ElseIf nmValore > 999 Then

                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per lo Spessore dello strato isolante!")
                    txtSpessore.Background = Brushes.Salmon
                    ValidateForm = True

                End If

                nmValore = LoadNum(txtConduttivita.Text)
                If nmValore = 0 Then

                    ucMsg.NuovoMessaggio(0, "Inserire la Conduttività dello strato isolante!")
                    txtConduttivita.Background = Brushes.Salmon
                    ValidateForm = True

                ElseIf nmValore > 999 Then

                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Conduttività dello strato isolante!")
                    txtConduttivita.Background = Brushes.Salmon
                    ValidateForm = True

                End If

            Else

                nmValore = LoadNum(txtCoeffPerdita.Text)
                If nmValore = 0 Then

                    ucMsg.NuovoMessaggio(0, "Inserire il Coefficiente di perdita termica!")
                    txtCoeffPerdita.Background = Brushes.Salmon
                    ValidateForm = True

                ElseIf nmValore > 9999999 Then

                    ucMsg.NuovoMessaggio(0, "Inserire un valore valido per il Coefficiente di perdita termica!")
                    txtCoeffPerdita.Background = Brushes.Salmon
                    ValidateForm = True

                End If

            End If

            nmValore = LoadNum(txtTempAcqua.Text)
            ' A temperature of 0 is accepted. The water range is -10 to 100, so 100 passes and
            ' 100.5 fails; the room range below ends at 50.
            If nmValore < -10 Then

                ucMsg.NuovoMessaggio(0, "Inserire la Temperatura media dell'acqua nel serbatoio di accumulo!")
                txtTempAcqua.Background = Brushes.Salmon
                ValidateForm = True

            ElseIf nmValore > 100 Then

                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura media dell'acqua nel serbatoio di accumulo!")
                txtTempAcqua.Background = Brushes.Salmon
                ValidateForm = True

            End If

            nmValore = LoadNum(txtTempLocale.Text)
            If nmValore < -10 Then

                ucMsg.NuovoMessaggio(0, "Inserire la Temperatura ambiente del locale di installazione!")
                txtTempLocale.Background = Brushes.Salmon
                ValidateForm = True

            ElseIf nmValore > 50 Then

                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per la Temperatura ambiente del locale di installazione!")
                txtTempLocale.Background = Brushes.Salmon
                ValidateForm = True

            End If

        Else

            nmValore = LoadNum(txtQls.Text)
            If nmValore = 0 Then

                ucMsg.NuovoMessaggio(0, "Inserire le Perdite di accumulo orarie!")
                txtQls.Background = Brushes.Salmon
                ValidateForm = True

            ElseIf nmValore > 9999999 Then

                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per le Perdite di accumulo orarie!")
                txtQls.Background = Brushes.Salmon
                ValidateForm = True

            End If


        End If


    End Function

    Private Sub SalvaXMLAccumulo()

        Dim xnEle0 As Chilkat.Xml = Nothing

        ' With no Accumulo node yet, it resolves the path under an "Impianto" node or the current
        ' node and creates a new Sottosistema with a fresh guid, which becomes the selected guid.
        If xmlAccumulo Is Nothing Then

            If xmlElemento IsNot Nothing Then

                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then
                        xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
                    End If
                End If

                If xmlElemento.HasChildWithTag("Accumulo") Then
                    xmlAccumulo = xmlElemento.GetChildWithTag("Accumulo")
                Else
                    xmlAccumulo = xmlElemento.NewChild("Accumulo", "")
                End If

                selectedGuid = common.getGUID
                xnEle0 = xmlAccumulo.NewChild("Sottosistema", "")
                xnEle0.AddAttribute("guid", selectedGuid)

            End If

        Else

            xnEle0 = xmlAccumulo.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xnEle0 IsNot Nothing Then
                ' An existing node is emptied and rebuilt from the form, so children the form does
                ' not write are dropped.
                xnEle0.RemoveAllChildren()
            End If

        End If

        Dim nodo As Chilkat.Xml

        ' Nothing is written unless a node was found and an origin is selected.
        If xnEle0 IsNot Nothing AndAlso cboOrigineDati.SelectedIndex <> -1 Then


            xnEle0.NewChild("Descrizione", txtDescrizione.Text)

            nodo = xnEle0.NewChild("Utilizzo", Nothing)
            ' Codes are written as index + 1, which caricaDati turns back into indexes by
            ' subtracting 1.
            nodo.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
            nodo.NewChild("Descrizione", cboUtilizzo.Text)

            nodo = xnEle0.NewChild("Origine_Dei_Dati", Nothing)
            nodo.NewChild("Codice", cboOrigineDati.SelectedIndex + 1)
            nodo.NewChild("Descrizione", cboOrigineDati.Text)

            ' Written as "True" or "False" text, which caricaDati reads back with LoadBool.
            xnEle0.NewChild("In_Ambiente_Non_Risc", IIf(chkAmbienteRisc.IsChecked.Value, "True", "False"))

            ' Manual origin stores only the hourly losses, and the fields of the calculated mode
            ' are not written.
            If cboOrigineDati.SelectedIndex = 1 Then

                xnEle0.NewChild("Perdite_Orarie_Accumulo", ReplaceComma(txtQls.Text))

            Else

                xnEle0.NewChild("TMedia_Accumulo", ReplaceComma(txtTempAcqua.Text))
                xnEle0.NewChild("T_Ambiente", ReplaceComma(txtTempLocale.Text))

                nodo = xnEle0.NewChild("Calcolo_KBoll", Nothing)

                Dim nodo1 As Chilkat.Xml = nodo.NewChild("Origine_Dei_Dati", Nothing)
                nodo1.NewChild("Codice", cboOrigineDatiDispersione.SelectedIndex + 1)
                nodo1.NewChild("Descrizione", cboOrigineDatiDispersione.Text)

                ' Geometry is stored only for dispersion index 0, but KBoll is written in either
                ' case.
                If cboOrigineDatiDispersione.SelectedIndex = 0 Then

                    nodo.NewChild("Superficie_Esterna", ReplaceComma(txtSuperficie.Text))
                    nodo.NewChild("Spessore_Isolante_Acc", ReplaceComma(txtSpessore.Text))
                    nodo.NewChild("Conduttivita_Isolante", ReplaceComma(txtConduttivita.Text))

                End If

                nodo.NewChild("KBoll", ReplaceComma(txtCoeffPerdita.Text))

            End If

        End If

        nodo = Nothing

    End Sub

#End Region

#Region "Funzioni Standard"

    ''' <summary>
    ''' Only valid input is written. The list is then rebuilt from the XML, so changed descriptions
    ''' and Utilizzo flags appear, and the previous row index is selected again.
    ''' </summary>
    Public Sub Salva()

        If Applica() = True Then

            Dim idx As Integer = lstElementi.SelectedIndex
            SalvaXMLAccumulo()
            ' A new list instance is built while ItemsSource is detached, then bound again so the
            ' list box shows the fresh items.
            listAccumuli = New List(Of cAccumulo)
            lstElementi.ItemsSource = Nothing

            leggiAccumuli()

            lstElementi.ItemsSource = listAccumuli
            lstElementi.SelectedIndex = idx

            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")

        End If

    End Sub

    ''' <summary>
    ''' Turns the error flag of ValidateForm into a success flag: True means every check passed. It
    ''' writes nothing to the XML.
    ''' </summary>
    Public Function Applica() As Boolean

        Applica = False

        If Not ValidateForm() Then
            Applica = True
        End If

    End Function


    ''' <summary>
    ''' Empties only the form fields; the XML tree and listAccumuli are not changed.
    ''' </summary>
    Public Sub Azzera()

        resettaDati()

    End Sub

#End Region


End Class
