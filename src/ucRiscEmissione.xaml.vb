' Edits the heating emission and regulation subsystems kept under a Chilkat XML node. The list
' shows one entry per Sottosistema child, and a form shows the selected one. On load the code
' finds or creates the Riscaldamento and Emissione_Regolazione nodes, fills the combos, builds
' cEmissioniReg from the XML with leggiEmisReg and selects the first entry. Selecting an entry
' sets selectedGuid, and caricaDati copies that node into the controls; the combo handlers then
' show or hide grid rows and recompute the regulation efficiency. Salva validates through Applica,
' rewrites the selected node with SalvaXMLEmissioneRegolazione and rebuilds the list from the XML,
' so the list only mirrors the tree. Because of Option Compare Text, string comparisons here
' ignore case.
Option Compare Text

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' xmlElemento must point at the parent node before Loaded runs, because that handler reads it once
''' to find the storage nodes; Salva, Applica and Azzera are the members used from outside.
''' </summary>
Public Class ucRiscEmissione
    ''' <summary>
    ''' Loaded may replace this with its Riscaldamento child. btnAzzera_Click and
    ''' SalvaXMLEmissioneRegolazione later look for Emissione_Regolazione beneath whatever it holds
    ''' then.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Bound to lstElementi as ItemsSource. Each item mirrors one Sottosistema node through its
    ''' Guid, with the efficiencies held as formatted text or "CALC". Salva replaces it with a new
    ''' instance and binds it again.
    ''' </summary>
    Public cEmissioniReg As New List(Of cEmisReg)
    ''' <summary>
    ''' Emissione_Regolazione container whose children are the subsystems. It stays Nothing whenever
    ''' Loaded found no Riscaldamento child, until SalvaXMLEmissioneRegolazione creates it.
    ''' </summary>
    Dim xmlEmisReg As Chilkat.Xml
    ''' <summary>
    ''' Guid of the subsystem shown in the form. caricaDati, btnElimina_Click and
    ''' SalvaXMLEmissioneRegolazione use it to find the node; an empty value means no node is bound.
    ''' </summary>
    Dim selectedGuid As String = ""
    ''' <summary>
    ''' Set by ImpostaGrdEtaE together with the visibility of gboxQAUXE, and saved as
    ''' Ausiliari_Presenti.
    ''' </summary>
    Dim AusiliariSiNo As Boolean

    ''' <summary>
    ''' When the host node has a Riscaldamento child, the code descends into it and finds or creates
    ''' Emissione_Regolazione. When the host has no such child and is not itself tagged
    ''' Riscaldamento, a Riscaldamento child is added. A host already tagged Riscaldamento matches
    ''' neither branch.
    ''' </summary>
    Private Sub ucEmissioneRegolazione_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If xmlElemento IsNot Nothing Then
            If xmlElemento.HasChildWithTag("Riscaldamento") = True Then
                xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento")
                If xmlElemento IsNot Nothing Then
                    xmlEmisReg = xmlElemento.GetChildWithTag("Emissione_Regolazione")
                    If xmlEmisReg Is Nothing Then
                        xmlEmisReg = xmlElemento.NewChild("Emissione_Regolazione", "")
                    End If
                End If
            ElseIf xmlElemento.Tag <> "Riscaldamento" Then
                ' Here xmlEmisReg stays Nothing; SalvaXMLEmissioneRegolazione creates the
                ' container on the first save.
                xmlElemento = xmlElemento.NewChild("Riscaldamento", "")
            End If
        End If
        ' The combos must hold their items before resettaDati sets their indexes.
        popolaCombo()

        resettaDati()
        panDati.Visibility = Windows.Visibility.Collapsed

        gboxEmissione.Header = "Sottosistema di emissione (UNI/TS 11300-2:2014  6.2)"
        gboxRegolazione.Header = "Sottosistema di regolazione (UNI/TS 11300-2:2014  6.3)"

        ' Items are read before binding so the ListBox sees the full list. Selecting index 0
        ' raises SelectionChanged, and the explicit guid and caricaDati calls below load the first
        ' entry as well.
        leggiEmisReg()
        lstElementi.ItemsSource = cEmissioniReg
        If lstElementi.Items.Count > 0 Then
            lstElementi.SelectedIndex = 0
            selectedGuid = cEmissioniReg(0).Guid
            If selectedGuid <> "" Then
                caricaDati()
                panDati.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' An index of -1 arrives after deletes and resets; it is ignored, so the form stays as those
    ''' handlers left it.
    ''' </summary>
    Private Sub lstElementi_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstElementi.SelectionChanged
        If lstElementi.SelectedIndex <> -1 Then
            Dim cEmissione As cEmisReg = TryCast(lstElementi.SelectedItem, cEmisReg)
            ' Cleared first so an item with an empty Guid leaves nothing bound. In that case the
            ' panel keeps its previous state, since only a null item resets and hides it.
            selectedGuid = ""
            If cEmissione IsNot Nothing Then
                selectedGuid = cEmissione.Guid
                If selectedGuid <> "" Then
                    caricaDati()
                    panDati.Visibility = Windows.Visibility.Visible
                End If
            Else
                resettaDati()
                panDati.Visibility = Windows.Visibility.Collapsed
            End If
            gestPulsanti()
        End If
    End Sub

    ''' <summary>
    ''' Appends a Sottosistema node carrying only its guid and Descrizione, plus a matching list
    ''' entry. The entry's efficiencies show "CALC" until a save writes real values.
    ''' </summary>
    Private Sub btnAggiungi_Click(sender As Object, e As RoutedEventArgs) Handles btnAggiungi.Click
        Dim xItem As Chilkat.Xml
        Dim TmpGuid As String

        TmpGuid = common.getGUID
        ' Without a container no node is made. The list entry is still added, and caricaDati then
        ' finds nothing, so the form shows the reset values.
        If xmlEmisReg IsNot Nothing Then
            xItem = xmlEmisReg.NewChild("Sottosistema", "")
            xItem.AddAttribute("guid", TmpGuid)
            xItem.NewChild("Descrizione", "Nuovo elemento emissione/regolazione")
        End If

        Dim EmisTmp As New cEmisReg
        EmisTmp.Guid = TmpGuid
        EmisTmp.Descrizione = "Nuovo elemento emissione/regolazione"
        EmisTmp.Volume = 0
        EmisTmp.TipoTerm = ""
        EmisTmp.TipoRego = ""
        EmisTmp.RendEmis = "CALC"
        EmisTmp.RendRego = "CALC"

        ' Selects and loads the new entry. Since its node holds only Descrizione, every other
        ' control keeps the value set by resettaDati.
        AggiungiElemento(EmisTmp)

        panDati.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Copies the selected node through its XML text, so the new tree is independent of the
    ''' original. Both the copy and its list entry get a new guid, and the copy is appended as the
    ''' last child of the container.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As Object, e As RoutedEventArgs) Handles btnDuplica.Click
        Dim Emis As cEmisReg = TryCast(lstElementi.SelectedItem, cEmisReg)
        If Emis IsNot Nothing And xmlEmisReg IsNot Nothing Then
            Dim EmisTmp As New cEmisReg
            Dim xTmp As Chilkat.Xml = getElementoSelezionato(Emis.Guid)
            Dim xn0 As New Chilkat.Xml
            If xTmp IsNot Nothing Then
                xn0.LoadXml(xTmp.GetXml)
                ' leggiXmlLst builds the entry from the copy and adds a guid only if none exists.
                ' The guid is replaced right after, so the two nodes never share one. TipoRego is
                ' left empty for the duplicate.
                EmisTmp = leggiXmlLst(xn0)
                EmisTmp.Guid = common.getGUID
                xn0.UpdateAttribute("guid", EmisTmp.Guid)
                xmlEmisReg.AddChildTree(xn0)
                xn0 = Nothing

                AggiungiElemento(EmisTmp)
            End If
        End If
    End Sub

    Private Sub btnElimina_Click(sender As Object, e As RoutedEventArgs) Handles btnElimina.Click
        If lstElementi.SelectedIndex <> -1 Then
            ' The position in Items equals the position in cEmissioniReg, because the list is the
            ' ItemsSource.
            Dim indice As Integer = (lstElementi.Items.IndexOf(lstElementi.SelectedItem))
            If MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " + cEmissioniReg(indice).Descrizione + "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                Dim xItem As Chilkat.Xml
                cEmissioniReg.RemoveAt(indice)
                ' Refresh is needed because a List(Of T) raises no change notifications for the
                ' ListBox.
                lstElementi.Items.Refresh()
                ' The node is found by selectedGuid, which was set when the entry was selected,
                ' not by the removed item.
                If xmlEmisReg IsNot Nothing Then xItem = xmlEmisReg.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
                If xItem IsNot Nothing Then
                    xItem.RemoveFromTree()
                    xItem = Nothing
                End If
                selectedGuid = ""
                resettaDati()
                panDati.Visibility = Windows.Visibility.Collapsed
                ' Leaves no selection, so gestPulsanti disables duplicate and delete.
                lstElementi.SelectedIndex = -1

                gestPulsanti()
            End If
        End If
    End Sub
    ''' <summary>
    ''' After confirmation, clears every subsystem from both the XML and the bound list.
    ''' </summary>
    Private Sub btnAzzera_Click(sender As Object, e As RoutedEventArgs) Handles btnAzzera.Click
        If MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
            ' The container node, when there is one, is kept and only its children are removed.
            ' xmlEmisReg is fetched again so later additions go into the same node.
            xmlEmisReg = xmlElemento.GetChildWithTag("Emissione_Regolazione")
            If xmlEmisReg IsNot Nothing Then xmlEmisReg.RemoveAllChildren()

            selectedGuid = ""
            resettaDati()

            ' Selection is cleared before the list is emptied, so the ListBox does not point at a
            ' removed item. The resulting -1 index is ignored by lstElementi_SelectionChanged.
            lstElementi.SelectedIndex = -1
            lstElementi.SelectedItem = Nothing
            cEmissioniReg.Clear()
            lstElementi.Items.Refresh()
            panDati.Visibility = Windows.Visibility.Collapsed
            gestPulsanti()
        End If
    End Sub

    Private Sub cboOrigineDatiCaricoTermico_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboOrigineDatiCaricoTermico.SelectionChanged
    End Sub

    ''' <summary>
    ''' Index 0 collapses row 6, enables the table button and empties txtEtaE. Index 1 shows row 6
    ''' and disables the button. Other indices leave the rows as they are. ImpostaGrdEtaE runs again
    ''' because rows 2 and 3 depend on this choice when the terminal index is 0.
    ''' </summary>
    Private Sub cboTipoCalcoloEmissione_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoCalcoloEmissione.SelectionChanged
        Select Case cboTipoCalcoloEmissione.SelectedIndex
            Case 0
                grdEtaE.RowDefinitions(1).Height = GridLength.Auto
                grdEtaE.RowDefinitions(6).Height = New GridLength(0)
                btnProspetto17.IsEnabled = True
                txtEtaE.Text = Nothing
            Case 1
                grdEtaE.RowDefinitions(1).Height = GridLength.Auto
                grdEtaE.RowDefinitions(6).Height = GridLength.Auto
                btnProspetto17.IsEnabled = False
        End Select
        ImpostaGrdEtaE()
    End Sub

    ''' <summary>
    ''' The terminal choice decides which rows of grdEtaE and whether gboxQAUXE appear.
    ''' </summary>
    Private Sub cboTipoTerminali_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoTerminali.SelectionChanged
        ImpostaGrdEtaE()
    End Sub

    Private Sub cboTipoPannelli_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoPannelli.SelectionChanged
    End Sub

    ''' <summary>
    ''' Index 0 locks txtWvnE and leaves the value to the Prospetto 36 page opened by
    ''' btnProspetto36. Index 1 unlocks the box for typing and disables the button.
    ''' </summary>
    Private Sub cboTipoCalcoloQauxE_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoCalcoloQauxE.SelectionChanged
        Select Case cboTipoCalcoloQauxE.SelectedIndex
            Case 0
                txtWvnE.IsEnabled = False
                btnProspetto36.IsEnabled = True
            Case 1
                txtWvnE.IsEnabled = True
                btnProspetto36.IsEnabled = False
        End Select
    End Sub

    Private Sub cboFunzVentilatore_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboFunzVentilatore.SelectionChanged
    End Sub

    ''' <summary>
    ''' Index 1 enables typing of the efficiency, so the type and characteristics combos are
    ''' cleared. Those combos and the table button are then enabled only when txtEtaRg is not, which
    ''' makes them follow the opposite of the typing state.
    ''' </summary>
    Private Sub cboTipoCalcoloRegolazione_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoCalcoloRegolazione.SelectionChanged
        Select Case cboTipoCalcoloRegolazione.SelectedIndex
            Case 0
                txtEtaRg.IsEnabled = False
            Case 1
                txtEtaRg.IsEnabled = True
                cboTipoRegolazione.SelectedIndex = -1
                cboCaratteristicheReg.SelectedIndex = -1
        End Select
        cboTipoRegolazione.IsEnabled = Not txtEtaRg.IsEnabled
        cboCaratteristicheReg.IsEnabled = Not txtEtaRg.IsEnabled
        btnProspetto20.IsEnabled = Not txtEtaRg.IsEnabled

        ' A leftover "CALC" marker is wiped when typing is enabled, so the box does not start with
        ' text that is not a number.
        If txtEtaRg.IsEnabled = True And txtEtaRg.Text = "CALC" Then
            txtEtaRg.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Type indexes 0 and 1 take no characteristics, so that combo is cleared and locked; any other
    ''' type enables it. RendimentoRegolazione then refreshes txtEtaRg.
    ''' </summary>
    Private Sub cboTipoRegolazione_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipoRegolazione.SelectionChanged
        Select Case cboTipoRegolazione.SelectedIndex
            Case 0, 1
                cboCaratteristicheReg.SelectedIndex = -1
                cboCaratteristicheReg.IsEnabled = False
            Case Else
                cboCaratteristicheReg.IsEnabled = True
        End Select
        RendimentoRegolazione()
    End Sub

    Private Sub cboCaratteristicheReg_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCaratteristicheReg.SelectionChanged
        RendimentoRegolazione()
    End Sub

    ''' <summary>
    ''' Heights up to 4 open the Prospetto 17 page and taller rooms open Prospetto 18; for example a
    ''' height of 3 gives 17 and a height of 6 gives 18. The returned text is used as the terminal
    ''' index.
    ''' </summary>
    Private Sub btnProspetto17_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto17.Click
        Dim fsign As New frmProspettoNew

        If mGlobalFunctions.LoadNum(txtAltezzalocale.Text) <= 4 Then
            fsign.NomeFile = "11300-2_Prospetto_17.htm"
        Else
            fsign.NomeFile = "11300-2_Prospetto_18.htm"
        End If
        fsign.dimensionaFrm()
        Dim retfsign As Boolean? = fsign.ShowDialog()
        ' retfsign is a nullable Boolean, so the test passes only when the dialog returned True.
        ' Cancel or close leaves the controls unchanged.
        If retfsign = True Then
            Dim ValoreRet As String = fsign.ValoreP
            cboTipoTerminali.SelectedIndex = mGlobalFunctions.LoadNum(ValoreRet)
        End If
    End Sub

    Private Sub btnProspetto36_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto36.Click
        Dim fsign As New frmProspettoNew

        fsign.NomeFile = "11300-2_Prospetto_36.htm"
        fsign.dimensionaFrm()
        Dim retfsign As Boolean? = fsign.ShowDialog()
        If retfsign = True Then
            Dim ValoreRet As String = fsign.ValoreP
            txtWvnE.Text = ValoreRet
        End If
    End Sub

    Private Sub btnProspetto20_Click(sender As Object, e As RoutedEventArgs) Handles btnProspetto20.Click
        Dim fsign As New frmProspettoNew

        fsign.NomeFile = "11300-2_Prospetto_20.htm"
        fsign.dimensionaFrm()
        Dim retfsign As Boolean? = fsign.ShowDialog()
        If retfsign = True Then
            Dim ValoreRet As String = fsign.ValoreP
            If ValoreRet <> "" Then
                Dim arrValore As String()

                ' The returned text holds the regulation type index and the characteristics index
                ' joined by the token "?mci?". Empty parts are dropped, and the first two parts
                ' set the combos before the efficiency is recomputed.
                arrValore = ValoreRet.Split(New String() {"?mci?"}, StringSplitOptions.RemoveEmptyEntries)

                cboTipoRegolazione.SelectedIndex = mGlobalFunctions.LoadNum(arrValore(0))
                cboCaratteristicheReg.SelectedIndex = mGlobalFunctions.LoadNum(arrValore(1))
                RendimentoRegolazione()
            End If
        End If
    End Sub

    Private Sub txtAltezzalocale_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtAltezzalocale.TextChanged
        ' Every edit of the height rebuilds the terminal list, which empties it and leaves
        ' cboTipoTerminali without a selection. For this reason resettaDati and caricaDati set the
        ' height before the terminal.
        CambiaTipoTerminaliXAltezzaLocale(mGlobalFunctions.LoadNum(txtAltezzalocale.Text))
    End Sub

    ''' <summary>
    ''' Only digits and the two separators get through. A typed "." or "," is entered as
    ''' common.separatoreDecimale at the caret.
    ''' </summary>
    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            ' Replacing the selection inserts the separator at the caret, overwriting any selected
            ' text, and the caret moves past it. Handled stops the typed key from being added as
            ' well.
            Dim t As TextBox = CType(sender, TextBox)
            t.SelectedText = common.separatoreDecimale
            t.CaretIndex = t.SelectionStart + t.SelectionLength
            e.Handled = True
        Else
            ' Any other character, including letters, signs and spaces, is rejected.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Each combo assignment raises its SelectionChanged handler, so grid rows, enabled states and
    ''' txtEtaRg update along the way. Values set later in the sequence win: txtEtaE ends as "0"
    ''' even though the emission handler empties it.
    ''' </summary>
    Private Sub resettaDati()
        txtDescrizioneZ.Text = Nothing
        cboTipoCalcoloEmissione.SelectedIndex = 0
        txtVolumeLordo.Text = "0"
        ' Set before cboTipoTerminali because the height change rebuilds the terminal list.
        txtAltezzalocale.Text = "0"
        txtPotenzaTotaleTerminali.Text = "0"
        ' The default heat-load origin is the second entry.
        cboOrigineDatiCaricoTermico.SelectedIndex = 1
        cboTipoTerminali.SelectedIndex = -1
        cboTipoPannelli.SelectedIndex = -1
        txtCorrPannelli.Text = Nothing
        chkCorrezioni0.IsChecked = False
        chkCorrezioni1.IsChecked = False
        txtEtaE.Text = "0"
        cboTipoCalcoloQauxE.SelectedIndex = 0
        cboFunzVentilatore.SelectedIndex = -1
        txtWvnE.Text = "0"
        cboTipoCalcoloRegolazione.SelectedIndex = 0
        cboTipoRegolazione.SelectedIndex = -1
        cboCaratteristicheReg.SelectedIndex = -1
        txtEtaRg.Text = "0"
    End Sub

    ''' <summary>
    ''' Refills each combo from its array in common. UBound is inclusive, so every element from 0 to
    ''' the last index is added. Clearing first avoids duplicated items if the control loads again.
    ''' </summary>
    Private Sub popolaCombo()
        Dim i As Integer
        cboOrigineDatiCaricoTermico.Items.Clear()
        For i = 0 To UBound(common.gArrayOrigineDatiCaricoTermico)
            cboOrigineDatiCaricoTermico.Items.Add(common.gArrayOrigineDatiCaricoTermico(i))
        Next
        cboTipoCalcoloEmissione.Items.Clear()
        For i = 0 To UBound(common.gArrayTipoCalcoloEmissione)
            cboTipoCalcoloEmissione.Items.Add(common.gArrayTipoCalcoloEmissione(i))
        Next
        cboTipoTerminali.Items.Clear()
        For i = 0 To UBound(common.gArrayTipoTerminali)
            cboTipoTerminali.Items.Add(common.gArrayTipoTerminali(i))
        Next
        cboTipoPannelli.Items.Clear()
        For i = 0 To UBound(common.gArrayTipoPannelli)
            cboTipoPannelli.Items.Add(common.gArrayTipoPannelli(i))
        Next
        cboTipoCalcoloQauxE.Items.Clear()
        For i = 0 To UBound(common.gArrayTipoCalcoloQauxE)
            cboTipoCalcoloQauxE.Items.Add(common.gArrayTipoCalcoloQauxE(i))
        Next
        cboFunzVentilatore.Items.Clear()
        For i = 0 To UBound(common.gArrayFunzVentilatore)
            cboFunzVentilatore.Items.Add(common.gArrayFunzVentilatore(i))
        Next
        cboTipoCalcoloRegolazione.Items.Clear()
        For i = 0 To UBound(common.gArrayTipoCalcoloRegolazione)
            cboTipoCalcoloRegolazione.Items.Add(common.gArrayTipoCalcoloRegolazione(i))
        Next
        cboTipoRegolazione.Items.Clear()
        For i = 0 To UBound(common.gArrayTipoRegolazione)
            cboTipoRegolazione.Items.Add(common.gArrayTipoRegolazione(i))
        Next
        cboCaratteristicheReg.Items.Clear()
        For i = 0 To UBound(common.gArrayCaratteristicheReg)
            cboCaratteristicheReg.Items.Add(common.gArrayCaratteristicheReg(i))
        Next
    End Sub


    ''' <summary>
    ''' Refresh makes the new item exist before it is selected by its last position. selectedGuid is
    ''' then set directly and caricaDati reloads, so the form shows the new entry even if the
    ''' selection event had already loaded it.
    ''' </summary>
    Private Sub AggiungiElemento(emisTmp As cEmisReg)
        cEmissioniReg.Add(emisTmp)
        lstElementi.Items.Refresh()
        lstElementi.SelectedIndex = lstElementi.Items.Count - 1
        selectedGuid = emisTmp.Guid
        resettaDati()
        If selectedGuid <> "" Then
            caricaDati()
            panDati.Visibility = Windows.Visibility.Visible
        End If
    End Sub
    ''' <summary>
    ''' Appends one cEmisReg per child of the container, in document order, to cEmissioniReg;
    ''' callers empty or replace the list first. Each child is read as a Sottosistema whatever its
    ''' tag.
    ''' </summary>
    Private Sub leggiEmisReg()
        If xmlEmisReg IsNot Nothing Then
            Dim xItem As Chilkat.Xml
            Dim xTmp As Chilkat.Xml
            Dim xTmp1 As Chilkat.Xml
            If xmlEmisReg IsNot Nothing Then
                xItem = xmlEmisReg.FirstChild
                Do While xItem IsNot Nothing
                    Dim EmisTmp As New cEmisReg
                    ' A node without a guid gets a new one written back into the XML, so later
                    ' guid lookups by caricaDati and SalvaXMLEmissioneRegolazione can find it.
                    If xItem.GetAttrValue("guid") Is Nothing Then
                        EmisTmp.Guid = common.getGUID()
                        xItem.AddAttribute("guid", EmisTmp.Guid)
                    Else
                        EmisTmp.Guid = xItem.GetAttrValue("guid")
                    End If
                    EmisTmp.Descrizione = xItem.GetChildContent("Descrizione")
                    EmisTmp.Volume = mGlobalFunctions.LoadNum(xItem.GetChildContent("Volume"))
                    xTmp = xItem.GetChildWithTag("Emissione")
                    If xTmp IsNot Nothing Then
                        xTmp1 = xTmp.GetChildWithTag("Terminali")
                        If xTmp1 IsNot Nothing Then
                            ' The image key comes from the stored 1-based terminal code.
                            EmisTmp.Image = impostaImmagineTerminali(mGlobalFunctions.LoadNum(xTmp1.GetChildContent("Codice")))
                            EmisTmp.TipoTerm = xTmp1.GetChildContent("Descrizione")
                        End If
                        ' Shown with two decimals, so a stored 0.9 appears as 0.90 using the
                        ' current culture's separator.
                        EmisTmp.RendEmis = mGlobalFunctions.LoadNum(xTmp.GetChildContent("Rendimento_Emissione")).ToString("N02")
                    End If

                    xTmp = xItem.GetChildWithTag("Regolazione")
                    If xTmp IsNot Nothing Then
                        xTmp1 = xTmp.GetChildWithTag("Tipo_Regolazione")
                        If xTmp1 IsNot Nothing Then
                            EmisTmp.TipoRego = xTmp1.GetChildContent("Descrizione")
                        End If
                        EmisTmp.RendRego = mGlobalFunctions.LoadNum(xTmp.GetChildContent("Rendimento_Regolazione")).ToString("N02")
                    End If

                    ' An efficiency that formats as zero is shown as "CALC". Comparing with 0
                    ' formatted the same way keeps the check independent of the separator.
                    If EmisTmp.RendEmis = 0.ToString("N02") Then
                        EmisTmp.RendEmis = "CALC"
                    End If
                    If EmisTmp.RendRego = 0.ToString("N02") Then
                        EmisTmp.RendRego = "CALC"
                    End If
                    cEmissioniReg.Add(EmisTmp)
                    xItem = xItem.NextSibling
                Loop
            End If
            xTmp1 = Nothing
            xTmp = Nothing
            xItem = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Resets the form, then copies the selected node into the controls. Stored codes are 1-based,
    ''' so each combo index is Codice - 1; a Codice of 0, written when nothing was selected, reads
    ''' back as -1. Each assignment fires its handler, so rows and the regulation efficiency update
    ''' as the values arrive.
    ''' </summary>
    Private Sub caricaDati()
        resettaDati()
        If xmlEmisReg IsNot Nothing Then
            Dim xTmp As Chilkat.Xml
            Dim xTmp1 As Chilkat.Xml
            Dim xTmp2 As Chilkat.Xml
            Dim xTmp3 As Chilkat.Xml
            If xmlEmisReg IsNot Nothing Then
                xTmp = xmlEmisReg.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
                If xTmp IsNot Nothing Then
                    txtDescrizioneZ.Text = xTmp.GetChildContent("Descrizione")
                    ' N00 rounds to a whole number with group separators; 1250.6 shows as 1,251 in
                    ' a culture that uses commas for groups.
                    txtVolumeLordo.Text = mGlobalFunctions.LoadNum(xTmp.GetChildContent("Volume")).ToString("N00")
                    txtAltezzalocale.Text = mGlobalFunctions.LoadNum(xTmp.GetChildContent("Altezza_Locale")).ToString("N02")
                    txtPotenzaTotaleTerminali.Text = mGlobalFunctions.LoadNum(xTmp.GetChildContent("Potenza_Totale_Terminali")).ToString("N02")
                    xTmp1 = xTmp.GetChildWithTag("Emissione")
                    If xTmp1 IsNot Nothing Then
                        xTmp2 = xTmp1.GetChildWithTag("Carico_Termico")
                        If xTmp2 IsNot Nothing Then
                            xTmp3 = xTmp2.GetChildWithTag("Origine_Dei_Dati")
                            If xTmp3 IsNot Nothing Then
                                ' Origine_Dei_Dati under Carico_Termico feeds the heat-load combo.
                                ' The Origine_Dei_Dati directly under Emissione, read next, feeds
                                ' the calculation-type combo.
                                cboOrigineDatiCaricoTermico.SelectedIndex = mGlobalFunctions.LoadNum(xTmp3.GetChildContent("Codice")) - 1
                            End If
                        End If
                        xTmp3 = xTmp1.GetChildWithTag("Origine_Dei_Dati")
                        If xTmp3 IsNot Nothing Then
                            cboTipoCalcoloEmissione.SelectedIndex = mGlobalFunctions.LoadNum(xTmp3.GetChildContent("Codice")) - 1
                        End If
                        xTmp2 = xTmp1.GetChildWithTag("Terminali")
                        If xTmp2 IsNot Nothing Then
                            cboTipoTerminali.SelectedIndex = mGlobalFunctions.LoadNum(xTmp2.GetChildContent("Codice")) - 1
                            xTmp3 = xTmp2.GetChildWithTag("Correzioni")
                            If xTmp3 IsNot Nothing Then
                                ' A flag counts as set when it is "1" or "True"; with Option
                                ' Compare Text "true" matches too. Anything else unchecks the box.
                                If xTmp3.GetChildContent("Per_Parete_Riflettente") = "1" Or xTmp3.GetChildContent("Per_Parete_Riflettente") = "True" Then
                                    chkCorrezioni0.IsChecked = True
                                Else
                                    chkCorrezioni0.IsChecked = False
                                End If
                                If xTmp3.GetChildContent("Per_Parete_Esterna_Non_Iso") = "1" Or xTmp3.GetChildContent("Per_Parete_Esterna_Non_Iso") = "True" Then
                                    chkCorrezioni1.IsChecked = True
                                Else
                                    chkCorrezioni1.IsChecked = False
                                End If
                                ' Three decimals, e.g. 0.9 shows as 0.900.
                                txtCorrPannelli.Text = mGlobalFunctions.LoadNum(xTmp3.GetChildContent("Correzione_Pannelli")).ToString("N03")
                            End If
                            xTmp3 = xTmp2.GetChildWithTag("Tipo_Pannelli")
                            If xTmp3 IsNot Nothing Then
                                cboTipoPannelli.SelectedIndex = mGlobalFunctions.LoadNum(xTmp3.GetChildContent("Codice")) - 1
                            End If
                        End If
                        xTmp2 = xTmp1.GetChildWithTag("Ausiliari")
                        If xTmp2 IsNot Nothing Then
                            xTmp3 = xTmp2.GetChildWithTag("Origine_Dei_Dati")
                            If xTmp3 IsNot Nothing Then
                                cboTipoCalcoloQauxE.SelectedIndex = mGlobalFunctions.LoadNum(xTmp3.GetChildContent("Codice")) - 1
                            End If
                            xTmp3 = xTmp2.GetChildWithTag("Funzionamento_Elettroventilatore")
                            If xTmp3 IsNot Nothing Then
                                cboFunzVentilatore.SelectedIndex = mGlobalFunctions.LoadNum(xTmp3.GetChildContent("Codice")) - 1
                            End If
                            txtWvnE.Text = mGlobalFunctions.LoadNum(xTmp2.GetChildContent("Fabbisogni_Elettrici")).ToString("N02")
                        End If
                        ' Set after the combos, so the emission handler, which empties txtEtaE for
                        ' index 0, cannot wipe the stored value.
                        txtEtaE.Text = mGlobalFunctions.LoadNum(xTmp1.GetChildContent("Rendimento_Emissione")).ToString("N02")
                    End If
                    xTmp1 = xTmp.GetChildWithTag("Regolazione")
                    If xTmp1 IsNot Nothing Then
                        xTmp2 = xTmp1.GetChildWithTag("Origine_Dei_Dati")
                        If xTmp2 IsNot Nothing Then
                            cboTipoCalcoloRegolazione.SelectedIndex = mGlobalFunctions.LoadNum(xTmp2.GetChildContent("Codice")) - 1
                        End If
                        xTmp2 = xTmp1.GetChildWithTag("Tipo_Regolazione")
                        If xTmp2 IsNot Nothing Then
                            cboTipoRegolazione.SelectedIndex = mGlobalFunctions.LoadNum(xTmp2.GetChildContent("Codice")) - 1
                        End If
                        xTmp2 = xTmp1.GetChildWithTag("Caratteristiche")
                        If xTmp2 IsNot Nothing Then
                            cboCaratteristicheReg.SelectedIndex = mGlobalFunctions.LoadNum(xTmp2.GetChildContent("Codice")) - 1
                        End If
                        ' Written last, overwriting whatever the type and characteristics handlers
                        ' computed into txtEtaRg.
                        txtEtaRg.Text = mGlobalFunctions.LoadNum(xTmp1.GetChildContent("Rendimento_Regolazione")).ToString("N02")
                    End If
                End If
            End If
            xTmp3 = Nothing
            xTmp2 = Nothing
            xTmp1 = Nothing
            xTmp = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the Sottosistema child with the given guid, or Nothing when there is no container or
    ''' no match.
    ''' </summary>
    Private Function getElementoSelezionato(sGuid As String) As Chilkat.Xml
        Dim xReturn As Chilkat.Xml = Nothing
        Dim xTmp As Chilkat.Xml

        If xmlEmisReg IsNot Nothing Then
            xTmp = xmlEmisReg.GetChildWithAttr("Sottosistema", "guid", sGuid)
            If xTmp IsNot Nothing Then
                xReturn = xTmp
            End If
        End If
        xTmp = Nothing
        Return xReturn
    End Function

    ''' <summary>
    ''' Shows rows 2 to 5 of grdEtaE and the auxiliaries box according to the terminal index and the
    ''' room height. AusiliariSiNo is kept equal to the visibility of gboxQAUXE. Rows 2-3 and 4-5
    ''' always switch in pairs, and a height of 0, as after a reset, counts as low.
    ''' </summary>
    Private Sub ImpostaGrdEtaE()
        If mGlobalFunctions.LoadNum(txtAltezzalocale.Text) <= 4 Then
            ' The cases are tested in order, so index 8 collapses everything before Case Is > 4 is
            ' reached. Indices 5, 6, 7, 9 and higher show rows 4 and 5, index 2 shows the
            ' auxiliaries box, and indices 1, 3 and 4 fall to Case Else.
            Select Case cboTipoTerminali.SelectedIndex
                Case -1
                    grdEtaE.RowDefinitions(2).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(3).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case 0
                    ' For the first terminal, rows 2 and 3 appear only when the emission
                    ' calculation type is index 0.
                    If cboTipoCalcoloEmissione.SelectedIndex = 0 Then
                        grdEtaE.RowDefinitions(2).Height = GridLength.Auto
                        grdEtaE.RowDefinitions(3).Height = GridLength.Auto
                    Else
                        grdEtaE.RowDefinitions(2).Height = New GridLength(0)
                        grdEtaE.RowDefinitions(3).Height = New GridLength(0)
                    End If
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case 8
                    grdEtaE.RowDefinitions(2).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(3).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case Is > 4
                    grdEtaE.RowDefinitions(2).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(3).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(4).Height = GridLength.Auto
                    grdEtaE.RowDefinitions(5).Height = GridLength.Auto
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case 2
                    grdEtaE.RowDefinitions(2).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(3).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Visible
                    AusiliariSiNo = True
                Case Else
                    grdEtaE.RowDefinitions(2).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(3).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
            End Select
        Else
            ' Above 4, rows 2 and 3 are collapsed up front and only index 0 may reopen them.
            grdEtaE.RowDefinitions(2).Height = New GridLength(0)
            grdEtaE.RowDefinitions(3).Height = New GridLength(0)
            ' Indices 2, 4, 5 and 6 show the auxiliaries box, and 3, 9 and 10 show rows 4 and 5.
            ' Index 1 and anything above 10 leave rows 4 and 5, the box and AusiliariSiNo as they
            ' were.
            Select Case cboTipoTerminali.SelectedIndex
                Case -1
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case 0
                    If cboTipoCalcoloEmissione.SelectedIndex = 0 Then
                        grdEtaE.RowDefinitions(2).Height = GridLength.Auto
                        grdEtaE.RowDefinitions(3).Height = GridLength.Auto
                    Else
                        grdEtaE.RowDefinitions(2).Height = New GridLength(0)
                        grdEtaE.RowDefinitions(3).Height = New GridLength(0)
                    End If
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case 2
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Visible
                    AusiliariSiNo = True
                Case 3
                    grdEtaE.RowDefinitions(4).Height = GridLength.Auto
                    grdEtaE.RowDefinitions(5).Height = GridLength.Auto
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case 4, 5, 6
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Visible
                    AusiliariSiNo = True
                Case 7, 8
                    grdEtaE.RowDefinitions(4).Height = New GridLength(0)
                    grdEtaE.RowDefinitions(5).Height = New GridLength(0)
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
                Case 9, 10
                    grdEtaE.RowDefinitions(4).Height = GridLength.Auto
                    grdEtaE.RowDefinitions(5).Height = GridLength.Auto
                    gboxQAUXE.Visibility = Windows.Visibility.Collapsed
                    AusiliariSiNo = False
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Builds a cEmisReg from one Sottosistema node with the same rules as leggiEmisReg, adding a
    ''' guid to the node if it lacks one. TipoRego is always empty here. An input of Nothing returns
    ''' an entry with default fields.
    ''' </summary>
    Private Function leggiXmlLst(xn0 As Chilkat.Xml) As cEmisReg
        Dim newEmisreg As New cEmisReg
        Dim xTmp As Chilkat.Xml
        Dim xTmp1 As Chilkat.Xml

        If xn0 IsNot Nothing Then
            If xn0.GetAttrValue("guid") Is Nothing Then
                newEmisreg.Guid = common.getGUID()
                xn0.AddAttribute("guid", newEmisreg.Guid)
            Else
                newEmisreg.Guid = xn0.GetAttrValue("guid")
            End If
            newEmisreg.Descrizione = xn0.GetChildContent("Descrizione")
            newEmisreg.Volume = mGlobalFunctions.LoadNum(xn0.GetChildContent("Volume"))
            xTmp = xn0.GetChildWithTag("Emissione")
            If xTmp IsNot Nothing Then
                xTmp1 = xTmp.GetChildWithTag("Terminali")
                If xTmp1 IsNot Nothing Then
                    newEmisreg.Image = impostaImmagineTerminali(mGlobalFunctions.LoadNum(xTmp1.GetChildContent("Codice")))
                    newEmisreg.TipoTerm = xTmp1.GetChildContent("Descrizione")
                End If
                newEmisreg.RendEmis = mGlobalFunctions.LoadNum(xTmp.GetChildContent("Rendimento_Emissione")).ToString("N02")
            End If
            newEmisreg.TipoRego = ""
            xTmp = xn0.GetChildWithTag("Regolazione")
            If xTmp IsNot Nothing Then
                newEmisreg.RendRego = mGlobalFunctions.LoadNum(xTmp.GetChildContent("Rendimento_Regolazione")).ToString("N02")
            End If
            If newEmisreg.RendEmis = 0.ToString("N02") Then
                newEmisreg.RendEmis = "CALC"
            End If
            If newEmisreg.RendRego = 0.ToString("N02") Then
                newEmisreg.RendRego = "CALC"
            End If
        End If
        xTmp1 = Nothing
        xTmp = Nothing
        Return newEmisreg
    End Function

    ''' <summary>
    ''' Duplicate and delete need a selected entry.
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

    ''' <summary>
    ''' Maps the 1-based terminal code to an image key. Codes 1-2 and any unlisted code, such as 0
    ''' for no terminal, give Radiator; codes 3-4, 5-7 and 8 give the other three keys.
    ''' </summary>
    Private Function impostaImmagineTerminali(tipoTerminale As Integer) As String
        Dim tmpImg As String = "Radiator"

        Select Case tipoTerminale
            Case 1, 2
                tmpImg = "Radiator"
            Case 3, 4
                tmpImg = "ApproximatelyEqualBox"
            Case 5, 6, 7
                tmpImg = "TextureBox"
            Case 8
                tmpImg = "Waves"
        End Select
        Return tmpImg
    End Function

    ''' <summary>
    ''' Clears old messages and highlights, then checks each field, listing every problem in ucMsg
    ''' and marking its control salmon. Returns True when at least one check failed. While no error
    ''' has been found, it also reformats some values and recomputes the regulation efficiency, so
    ''' the saved text matches what was checked.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Dim ErrApp As Boolean = False
        ucMsg.CancellaMessaggi()
        txtDescrizioneZ.Background = Brushes.White
        txtVolumeLordo.Background = Brushes.White
        txtAltezzalocale.Background = Brushes.White
        txtPotenzaTotaleTerminali.Background = Brushes.White
        txtEtaE.Background = Brushes.White
        txtEtaRg.Background = Brushes.White

        txtCorrPannelli.Background = Brushes.White
        txtWvnE.Background = Brushes.White
        txtWvnE.Background = Brushes.White
        ' A combo loses its marking when the grey border is restored and the local thickness is
        ' cleared, letting the style value apply again.
        cboOrigineDatiCaricoTermico.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboOrigineDatiCaricoTermico.ClearValue(Control.BorderThicknessProperty)
        cboTipoTerminali.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoTerminali.ClearValue(Control.BorderThicknessProperty)
        cboTipoPannelli.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoPannelli.ClearValue(Control.BorderThicknessProperty)
        cboFunzVentilatore.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboFunzVentilatore.ClearValue(Control.BorderThicknessProperty)
        cboTipoRegolazione.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboTipoRegolazione.ClearValue(Control.BorderThicknessProperty)
        cboCaratteristicheReg.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboCaratteristicheReg.ClearValue(Control.BorderThicknessProperty)

        Dim ApStringa As String = Trim(txtDescrizioneZ.Text)
        If ApStringa = "" Then
            ucMsg.NuovoMessaggio(0, "Inserire la descrizione del sottosistema!")
            txtDescrizioneZ.Background = Brushes.Salmon
            ErrApp = True
        End If
        Dim ApNumero As Single
        ApNumero = LoadNum(txtVolumeLordo.Text)
        ' A volume of zero or less fails.
        If ApNumero <= 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per Volume lordo riscaldato!")
            txtVolumeLordo.Background = Brushes.Salmon
            ErrApp = True
        End If
        ApNumero = LoadNum(txtAltezzalocale.Text)
        ' The height must be above 0 and at most 99; for example 3 passes, while 0 and 120 fail.
        If ApNumero <= 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per Altezza del locale!")
            txtAltezzalocale.Background = Brushes.Salmon
            ErrApp = True
        Else
            If ApNumero > 99 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per Altezza del locale!")
                txtAltezzalocale.Background = Brushes.Salmon
                ErrApp = True
            End If
        End If
        ApNumero = LoadNum(txtPotenzaTotaleTerminali.Text)
        If ApNumero <= 0 Then
            ucMsg.NuovoMessaggio(0, "Inserire un valore per Potenza termica complessiva dei terminali di emissione!")
            txtPotenzaTotaleTerminali.Background = Brushes.Salmon
            ErrApp = True
        End If
        If cboOrigineDatiCaricoTermico.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare il Carico termico annuo!")
            cboOrigineDatiCaricoTermico.BorderBrush = Brushes.Salmon
            cboOrigineDatiCaricoTermico.BorderThickness = New Thickness(4)
            ErrApp = True
        End If
        ApNumero = LoadNum(txtEtaE.Text)
        ' Only calculation type index 1 is checked. The value must be above 0 and at most 1; for
        ' example 0.93 passes and 1.2 fails.
        If cboTipoCalcoloEmissione.SelectedIndex = 1 Then
            If ApNumero = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per Rendimento di emissione!")
                txtEtaE.Background = Brushes.Salmon
                ErrApp = True
            ElseIf ApNumero < 0 Or ApNumero > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per Rendimento di emissione!")
                txtEtaE.Background = Brushes.Salmon
                ErrApp = True
            End If
        End If
        ' Reformatting happens only when no earlier check failed, so an invalid form keeps the
        ' typed text. On a clean form 0.9 becomes 0.900.
        If ErrApp = False Then
            txtEtaE.Text = ApNumero.ToString("N03")
        End If

        ApNumero = LoadNum(txtEtaRg.Text)
        ' For any regulation calculation type after the first, the typed efficiency must be
        ' nonzero and not above 1.
        If cboTipoCalcoloRegolazione.SelectedIndex > 0 Then
            If ApNumero = 0 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore per Rendimento di regolazione!")
                txtEtaRg.Background = Brushes.Salmon
                ErrApp = True
            ElseIf ApNumero > 1 Then
                ucMsg.NuovoMessaggio(0, "Inserire un valore valido per Rendimento di regolazione!")
                txtEtaRg.Background = Brushes.Salmon
                ErrApp = True
            End If
        End If
        If ErrApp = False Then
            txtEtaRg.Text = ApNumero.ToString("N03")
        End If

        If cboTipoTerminali.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Indicare la Tipologia di terminale!")
            cboTipoTerminali.BorderBrush = Brushes.Salmon
            cboTipoTerminali.BorderThickness = New Thickness(4)
            ErrApp = True
        End If

        If ErrApp = False Then
            ' With the computed option, a clean form recomputes txtEtaRg from the current combos.
            If cboTipoCalcoloRegolazione.SelectedIndex = 0 Then
                RendimentoRegolazione()
            End If
        End If

        ApStringa = "pannelli"
        ' A terminal description beginning with "pannelli", case ignored, needs a panel
        ' correction. The correction is forced into range: 0 or less, or above 1, becomes 1, so
        ' 0.85 is kept as 0.850 and 1.5 becomes 1.000.
        If LCase(Left(cboTipoTerminali.Text, Len(ApStringa))) = ApStringa Then
            ApNumero = LoadNum(txtCorrPannelli.Text)
            If ApNumero <= 0 Or ApNumero > 1 Then
                ApNumero = 1
            End If
            txtCorrPannelli.Text = ApNumero.ToString("N03")
        End If

        ApStringa = "pannelli"
        If LCase(Left(cboTipoTerminali.Text, Len(ApStringa))) = ApStringa Then
            ' The same panel terminals also need a panel type.
            If cboTipoPannelli.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Insdicare il Tipo di pannelli!")
                cboTipoPannelli.BorderBrush = Brushes.Salmon
                cboTipoPannelli.BorderThickness = New Thickness(4)
                ErrApp = True
            End If
        End If
        If ErrApp = False Then
            If cboTipoCalcoloRegolazione.SelectedIndex = 0 Then
                RendimentoRegolazione()
            End If
        End If

        ' These checks run only while gboxQAUXE is visible, that is, for terminals ImpostaGrdEtaE
        ' marked as having auxiliaries. Both calculation types require a nonzero need, and later
        ' types also reject values above 9999999.
        If gboxQAUXE.Visibility = Windows.Visibility.Visible Then
            ApNumero = LoadNum(txtWvnE.Text)
            If cboTipoCalcoloQauxE.SelectedIndex = 0 Then
                If ApNumero = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per Fabbisogni elettrici dei terminali di erogazione del calore!")
                    txtWvnE.Background = Brushes.Salmon
                    ErrApp = True
                End If
            ElseIf cboTipoCalcoloQauxE.SelectedIndex > 0 Then
                If ApNumero = 0 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per Fabbisogni elettrici dei terminali di erogazione del calore!")
                    txtWvnE.Background = Brushes.Salmon
                    ErrApp = True
                ElseIf ApNumero > 9999999 Then
                    ucMsg.NuovoMessaggio(0, "Inserire un valore per Fabbisogni elettrici dei terminali di erogazione del calore!")
                    txtWvnE.Background = Brushes.Salmon
                    ErrApp = True
                End If
            End If
            If cboFunzVentilatore.SelectedIndex = -1 Then
                ucMsg.NuovoMessaggio(0, "Insdicare il Funzionamento ventilatore!")
                cboFunzVentilatore.BorderBrush = Brushes.Salmon
                cboFunzVentilatore.BorderThickness = New Thickness(4)
                ErrApp = True
            End If
        End If

        ' Type and characteristics are required only while their combos are enabled, which the
        ' regulation handlers decide from the calculation type and the chosen type.
        If cboTipoCalcoloRegolazione.SelectedIndex = 0 Then
            If cboTipoRegolazione.IsEnabled = True Then
                If cboTipoRegolazione.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Indicare il Tipo di regolazione!")
                    cboTipoRegolazione.BorderBrush = Brushes.Salmon
                    cboTipoRegolazione.BorderThickness = New Thickness(4)
                    ErrApp = True
                End If
                If ErrApp = False Then
                    RendimentoRegolazione()
                End If
            End If
        End If

        If cboTipoCalcoloRegolazione.SelectedIndex = 0 Then
            If cboCaratteristicheReg.IsEnabled = True Then
                If cboCaratteristicheReg.SelectedIndex = -1 Then
                    ucMsg.NuovoMessaggio(0, "Indicare le Caratteristiche!")
                    cboCaratteristicheReg.BorderBrush = Brushes.Salmon
                    cboCaratteristicheReg.BorderThickness = New Thickness(4)
                    ErrApp = True
                End If
                If ErrApp = False Then
                    RendimentoRegolazione()
                End If
            End If
        End If

        Return ErrApp
    End Function

    ''' <summary>
    ''' Does nothing without a regulation type. Types 0 and 1 put the "CALC" marker in txtEtaRg.
    ''' Other types pass the height and the 1-based codes of terminal, panel, regulation and
    ''' characteristics to CalcoloRendimentoRegolazione, and the result is shown with three
    ''' decimals. An empty combo passes code 0.
    ''' </summary>
    Private Sub RendimentoRegolazione()
        If cboTipoRegolazione.SelectedIndex <> -1 Then
            If cboTipoRegolazione.SelectedIndex <= 1 Then
                txtEtaRg.Text = "CALC"
            Else
                txtEtaRg.Text = CalcoloRendimentoRegolazione(
                mGlobalFunctions.LoadNum(txtAltezzalocale.Text),
                cboTipoTerminali.SelectedIndex + 1,
                cboTipoPannelli.SelectedIndex + 1,
                cboTipoRegolazione.SelectedIndex + 1,
                cboCaratteristicheReg.SelectedIndex + 1).ToString("N03")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls cambiaArrayTipoTerminali with the height, then refills the combo from
    ''' common.gArrayTipoTerminali; the previous selection is lost.
    ''' </summary>
    Private Sub CambiaTipoTerminaliXAltezzaLocale(HLoc As Single)
        Dim i As Integer
        cboTipoTerminali.Items.Clear()
        cambiaArrayTipoTerminali(HLoc)
        For i = 0 To UBound(common.gArrayTipoTerminali)
            cboTipoTerminali.Items.Add(common.gArrayTipoTerminali(i))
        Next
    End Sub

    ''' <summary>
    ''' With a container, the node matching selectedGuid is emptied and rebuilt, so tags the form
    ''' does not write are dropped; if no node matches, nothing is written. Without a container, the
    ''' code moves to Riscaldamento (creating it under an Impianto node), finds or makes
    ''' Emissione_Regolazione and adds a Sottosistema with a fresh guid.
    ''' </summary>
    Private Sub SalvaXMLEmissioneRegolazione()
        Dim xTmp As Chilkat.Xml = Nothing

        If xmlEmisReg Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If xmlElemento.HasChildWithTag("Riscaldamento") = False Then
                        xmlElemento = xmlElemento.NewChild("Riscaldamento", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento")
                    End If
                End If
                If xmlElemento.HasChildWithTag("Emissione_Regolazione") = True Then
                    xmlEmisReg = xmlElemento.GetChildWithTag("Emissione_Regolazione")
                Else

                    xmlEmisReg = xmlElemento.NewChild("Emissione_Regolazione", "")
                End If
                selectedGuid = common.getGUID
                xTmp = xmlEmisReg.NewChild("Sottosistema", "")
                xTmp.AddAttribute("guid", selectedGuid)
            End If
        Else
            xTmp = xmlEmisReg.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xTmp IsNot Nothing Then
                xTmp.RemoveAllChildren()
            End If
        End If

        If xTmp IsNot Nothing Then
            Dim xTmp1 As Chilkat.Xml
            Dim xTmp2 As Chilkat.Xml
            Dim xTmp3 As Chilkat.Xml

            xTmp.NewChild("Descrizione", txtDescrizioneZ.Text)
            ' Numeric text passes through ReplaceComma before storing, and caricaDati reads it
            ' back with LoadNum.
            xTmp.NewChild("Volume", ReplaceComma(txtVolumeLordo.Text))
            xTmp.NewChild("Altezza_Locale", ReplaceComma(txtAltezzalocale.Text))
            xTmp.NewChild("Potenza_Totale_Terminali", ReplaceComma(txtPotenzaTotaleTerminali.Text))
            xTmp1 = xTmp.NewChild("Emissione", "")
            xTmp2 = xTmp1.NewChild("Origine_Dei_Dati", "")
            ' Combo choices are stored as a 1-based Codice plus the shown text; an empty combo
            ' stores 0.
            xTmp2.NewChild("Codice", cboTipoCalcoloEmissione.SelectedIndex + 1)
            xTmp2.NewChild("Descrizione", cboTipoCalcoloEmissione.Text)
            xTmp2 = xTmp1.NewChild("Terminali", "")
            xTmp2.NewChild("Codice", cboTipoTerminali.SelectedIndex + 1)
            xTmp2.NewChild("Descrizione", cboTipoTerminali.Text)
            xTmp3 = xTmp2.NewChild("Correzioni", "")
            ' Written as "True" or "False", which caricaDati accepts.
            xTmp3.NewChild("Per_Parete_Riflettente", IIf(chkCorrezioni0.IsChecked.Value, "True", "False"))
            xTmp3.NewChild("Per_Parete_Esterna_Non_Iso", IIf(chkCorrezioni1.IsChecked.Value, "True", "False"))
            xTmp3.NewChild("Correzione_Pannelli", ReplaceComma(txtCorrPannelli.Text))
            xTmp3 = xTmp2.NewChild("Tipo_Pannelli", "")
            xTmp3.NewChild("Codice", cboTipoPannelli.SelectedIndex + 1)
            xTmp3.NewChild("Descrizione", cboTipoPannelli.Text)
            xTmp2 = xTmp1.NewChild("Carico_Termico", "")
            xTmp3 = xTmp2.NewChild("Origine_Dei_Dati", "")
            xTmp3.NewChild("Codice", cboOrigineDatiCaricoTermico.SelectedIndex + 1)
            xTmp3.NewChild("Descrizione", cboOrigineDatiCaricoTermico.Text)

            xTmp1.NewChild("Rendimento_Emissione", ReplaceComma(txtEtaE.Text))

            xTmp2 = xTmp1.NewChild("Ausiliari", "")
            xTmp2.NewChild("Ausiliari_Presenti", IIf(AusiliariSiNo = True, "True", "False"))
            xTmp3 = xTmp2.NewChild("Origine_Dei_Dati", "")
            xTmp3.NewChild("Codice", cboTipoCalcoloQauxE.SelectedIndex + 1)
            xTmp3.NewChild("Descrizione", cboTipoCalcoloQauxE.Text)
            xTmp2.NewChild("Fabbisogni_Elettrici", ReplaceComma(txtWvnE.Text))
            xTmp3 = xTmp2.NewChild("Funzionamento_Elettroventilatore", "")
            xTmp3.NewChild("Codice", cboFunzVentilatore.SelectedIndex + 1)
            xTmp3.NewChild("Descrizione", cboFunzVentilatore.Text)

            xTmp1 = xTmp.NewChild("Regolazione", "")
            xTmp2 = xTmp1.NewChild("Origine_Dei_Dati", "")
            xTmp2.NewChild("Codice", cboTipoCalcoloRegolazione.SelectedIndex + 1)
            xTmp2.NewChild("Descrizione", cboTipoCalcoloRegolazione.Text)
            xTmp2 = xTmp1.NewChild("Tipo_Regolazione", "")
            xTmp2.NewChild("Codice", cboTipoRegolazione.SelectedIndex + 1)
            xTmp2.NewChild("Descrizione", cboTipoRegolazione.Text)
            xTmp2 = xTmp1.NewChild("Caratteristiche", "")
            xTmp2.NewChild("Codice", cboCaratteristicheReg.SelectedIndex + 1)
            xTmp2.NewChild("Descrizione", cboCaratteristicheReg.Text)

            xTmp1.NewChild("Rendimento_Regolazione", ReplaceComma(txtEtaRg.Text))

            ' The selected list entry is updated from the controls, so it shows the new values
            ' even before Salva rebuilds the list.
            Dim Elemento As cEmisReg = TryCast(lstElementi.SelectedItem, cEmisReg)
            If Elemento IsNot Nothing Then
                Elemento.Descrizione = txtDescrizioneZ.Text
                Elemento.Volume = LoadNum(txtVolumeLordo.Text)
                Elemento.TipoTerm = cboTipoTerminali.Text
                Elemento.Image = impostaImmagineTerminali(cboTipoTerminali.SelectedIndex + 1)
                Elemento.RendEmis = txtEtaE.Text
                Elemento.RendRego = txtEtaRg.Text
            End If
            lstElementi.Items.Refresh()

        End If
        xTmp = Nothing
    End Sub
#Region "Funzioni da pagina a pagina"
    ''' <summary>
    ''' Saves only when Applica reports a valid form. After writing, the list is rebuilt from the
    ''' XML so its efficiencies follow the same formatting and "CALC" rule as at load.
    ''' </summary>
    Public Sub Salva()
        If Applica() = True Then
            Dim MyIndex As Integer = lstElementi.SelectedIndex
            SalvaXMLEmissioneRegolazione()
            ' A new list instance and a null ItemsSource make the ListBox drop the old items
            ' before leggiEmisReg refills them.
            cEmissioniReg = New List(Of cEmisReg)
            lstElementi.ItemsSource = Nothing
            leggiEmisReg()
            lstElementi.ItemsSource = cEmissioniReg
            ' Restoring the previous index raises SelectionChanged, which reloads the form from
            ' the saved node.
            lstElementi.SelectedIndex = MyIndex
            ucMsg.NuovoMessaggio(2, "Dati salvati correttamente!")
        End If
    End Sub

    ''' <summary>
    ''' Returns True when ValidateForm found no problem, the opposite sense of ValidateForm's own
    ''' result.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim Errore As Boolean = False
        If ValidateForm() = False Then
            Errore = True
        End If
        Return Errore
    End Function

    ''' <summary>
    ''' Resets only the controls; the XML and the list are untouched.
    ''' </summary>
    Public Sub Azzera()
        resettaDati()
    End Sub
#End Region

End Class
