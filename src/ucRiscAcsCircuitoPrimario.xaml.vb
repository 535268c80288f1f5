' Edits a list of circuits stored as "Sottosistema" nodes under a "Circuito_Primario" node inside
' "Riscaldamento_ACS" of the caller's XML tree. On load it finds or creates those container nodes
' and fills the combos. It reads every Sottosistema into listCircuiti, which is bound to
' lstElementi, then shows the first one. The field selectedGuid links the selected list entry to
' its XML node, which CaricaDati reads and SalvaXMLCircuitoPrimario rewrites. Add, duplicate,
' delete and clear change the XML tree and the list together. Option Compare Text makes the string
' comparisons here, such as tag and empty-guid checks, case-insensitive.
Option Compare Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports IXDEZA.mGlobalFunctions

Public Class ucRiscAcsCircuitoPrimario
    Inherits UserControl

#Region "Dichiarazione Variabili"

    ''' <summary>
    ''' Set by the caller before Loaded. Loaded then replaces it with its Riscaldamento_ACS child.
    ''' When it is already a Riscaldamento_ACS node, neither branch runs and xmlCircPrimari stays
    ''' Nothing.
    ''' </summary>
    Public xmlElemento As New Chilkat.Xml
    ''' <summary>
    ''' Parent of all Sottosistema nodes. Every guid lookup goes through it, and Nothing means no
    ''' container has been located yet.
    ''' </summary>
    Private xmlCircPrimari As Chilkat.Xml

    ''' <summary>
    ''' Guid of the circuit shown in the form. CaricaDati, btnElimina_Click and
    ''' SalvaXMLCircuitoPrimario find their node by it. An empty value means no circuit.
    ''' </summary>
    Private selectedGuid As String = ""
    ''' <summary>
    ''' Used as ItemsSource. A List raises no change notifications, so every add, remove or clear is
    ''' followed by lstElementi.Items.Refresh.
    ''' </summary>
    Public listCircuiti As New List(Of cCircPrimario)

#End Region
    '------------------------------------------------------------------------------------------------------------'

#Region "Funzioni e Procedure"

    Private Sub ucRiscAcsCircuitoPrimario_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        If xmlElemento IsNot Nothing Then
            If xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then
                xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
                If xmlElemento IsNot Nothing Then
                    xmlCircPrimari = xmlElemento.GetChildWithTag("Circuito_Primario")
                    If xmlCircPrimari Is Nothing Then xmlCircPrimari = xmlElemento.NewChild("Circuito_Primario", "")
                End If
            ElseIf xmlElemento.Tag <> "Riscaldamento_ACS" Then
                xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
                xmlCircPrimari = xmlElemento.NewChild("Circuito_Primario", "")
            End If
        End If

        ' PopolaCombo must run before ResettaDati, because ResettaDati picks combo items by the
        ' count of items loaded here.
        PopolaCombo()
        ResettaDati()
        ucWpo.Inizializza()
        ' provenienza is set before Inizializza so the appendix control initialises in this mode;
        ' ResettaDati sets it again before clearing.
        ucAppA.provenienza = 2
        ucAppA.Inizializza()
        ' Kept hidden until a circuit is actually loaded, so an empty list shows no editable form.
        tabDati.Visibility = Windows.Visibility.Hidden

        LeggiCircuiti()
        lstElementi.ItemsSource = listCircuiti
        ' Setting SelectedIndex raises lstElementi_SelectionChanged for the first circuit. The
        ' guid is also set here so the following CaricaDati reads that same node.
        If lstElementi.Items.Count > 0 Then
            lstElementi.SelectedIndex = 0
            selectedGuid = listCircuiti(0).Guid
            If Not selectedGuid = "" Then
                CaricaDati()
                tabDati.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    Private Sub lstElementi_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstElementi.SelectionChanged
        ' Index -1 occurs after delete and clear. It is ignored, so those handlers call
        ' gestPulsanti themselves.
        If Not lstElementi.SelectedIndex = -1 Then
            Dim circSel As cCircPrimario = TryCast(lstElementi.SelectedItem, cCircPrimario)
            ' Cleared first, so an item that is not a cCircPrimario leaves no stale guid behind.
            selectedGuid = ""
            If circSel IsNot Nothing Then
                selectedGuid = circSel.Guid
                If Not selectedGuid = "" Then
                    ' Resetting before loading makes fields missing from the node show defaults
                    ' instead of the previous circuit's values.
                    ResettaDati()
                    CaricaDati()
                    tabDati.Visibility = Windows.Visibility.Visible
                End If
            Else
                ResettaDati()
                tabDati.Visibility = Windows.Visibility.Hidden
            End If
            gestPulsanti()
        End If
    End Sub

    Private Sub btnAggiungi_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAggiungi.Click
        ' The same guid goes into both the XML attribute and the list entry, which is how the two
        ' are kept linked.
        Dim tmpGuid As String = common.getGUID
        If xmlCircPrimari IsNot Nothing Then
            'Salvo nei dati, l'elemento creato
            Dim xn0 As Chilkat.Xml = xmlCircPrimari.NewChild("Sottosistema", "")
            xn0.AddAttribute("guid", tmpGuid)
            xn0.NewChild("Descrizione", "Nuovo tratto di distribuzione")
        End If

        ' Built by hand rather than read from XML, so Tipo is blank and both service icons start
        ' hidden. If xmlCircPrimari is Nothing, only this entry exists and CaricaDati leaves the
        ' form at reset values.
        Dim circTmp As New cCircPrimario
        With circTmp
            .Guid = tmpGuid
            .Descrizione = "Nuovo tratto di distribuzione"
            .Tipo = ""
            .Risc = "Hidden"
            .Acs = "Hidden"
            .Wpo = 0
            .Funzionamento = ""
        End With
        AggiungiElemento(circTmp)
    End Sub

    Private Sub btnDuplica_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnDuplica.Click
        Dim selCircPrimario As cCircPrimario = TryCast(lstElementi.SelectedItem, cCircPrimario)
        If selCircPrimario IsNot Nothing And xmlCircPrimari IsNot Nothing Then
            Dim circTmp As New cCircPrimario
            Dim xn0 As Chilkat.Xml = getElementoSelezionato(selCircPrimario.Guid)
            Dim xn1 As New Chilkat.Xml
            If xn0 IsNot Nothing Then
                ' Round-tripping through the XML string gives a detached copy, so editing the copy
                ' leaves the original node unchanged.
                xn1.LoadXml(xn0.GetXml)
                circTmp = leggiXmlLst(xn1)
                ' leggiXmlLst keeps the copied guid. A new one is assigned to both the entry and
                ' the attribute before the copy is attached, so no two nodes share a guid.
                circTmp.Guid = getGUID()
                xn1.UpdateAttribute("guid", circTmp.Guid)
                ' AddChildTree appends at the end, matching AggiungiElemento appending to the end
                ' of the list, so list order and XML order stay aligned.
                xmlCircPrimari.AddChildTree(xn1)
                xn1 = Nothing
                AggiungiElemento(circTmp)
            End If
        End If
    End Sub

    Private Sub btnElimina_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnElimina.Click
        If lstElementi.SelectedIndex = -1 Then Exit Sub
        ' Because listCircuiti is the ItemsSource, this index also addresses listCircuiti.
        Dim idx As Integer = lstElementi.Items.IndexOf(lstElementi.SelectedItem)
        If MessageBox.Show("Sei sicuro di voler eliminare l'Elemento: " & listCircuiti(idx).Descrizione & "?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
            listCircuiti.RemoveAt(idx)
            lstElementi.Items.Refresh()
            ' The XML node is found by selectedGuid, not by idx. The two agree because the
            ' selection handler set selectedGuid for this item.
            Dim xn0 As Chilkat.Xml = xmlCircPrimari.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xn0 IsNot Nothing Then
                xn0.RemoveFromTree()
                xn0 = Nothing
            End If
            selectedGuid = ""
            ResettaDati()
            tabDati.Visibility = Windows.Visibility.Hidden
            ' Selection is cleared after removal. The handler ignores -1, so the button state is
            ' refreshed explicitly below.
            lstElementi.SelectedIndex = -1
            gestPulsanti()
        End If
    End Sub

    Private Sub btnAzzera_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAzzera.Click
        If MessageBox.Show("Sei sicuro di voler eliminare tutti gli Elementi?", "IXDEZA", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
            ' Only the children are removed; the Circuito_Primario node itself stays, so new
            ' circuits can still be added under it.
            Dim xn1 As Chilkat.Xml = xmlElemento.GetChildWithTag("Circuito_Primario")
            If xn1 IsNot Nothing Then
                xn1.RemoveAllChildren()
            End If
            ' Re-fetched from xmlElemento. If that node is absent, xmlCircPrimari becomes Nothing
            ' and later adds write to the list only.
            xmlCircPrimari = xmlElemento.GetChildWithTag("Circuito_Primario")
            selectedGuid = ""
            ResettaDati()
            lstElementi.SelectedIndex = -1
            lstElementi.SelectedItem = Nothing
            listCircuiti.Clear()
            lstElementi.Items.Refresh()
            tabDati.Visibility = Windows.Visibility.Hidden
            gestPulsanti()
        End If
    End Sub

    Private Sub cboTipo_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTipo.SelectionChanged
        ' Index 0 selects the "continuo" mode; any other index selects "auto".
        Dim bTmp As Boolean = (cboTipo.SelectedIndex = 0)
        Dim txtTmp As String = IIf(bTmp, "continuo", "auto")
        ' Outside index 0, the service is forced to the combined last entry, the connection to its
        ' first entry, and the power is cleared. CaricaDati loads Tipo first so its own values
        ' overwrite these.
        If Not cboTipo.SelectedIndex = 0 Then
            cboUtilizzo.SelectedIndex = cboUtilizzo.Items.Count - 1
            cboDistanzaSerbGenCP.SelectedIndex = 0
            txtPotenzaScambiatore.Text = ""
        End If

        cboDistanzaSerbGenCP.IsEnabled = bTmp

        If bTmp Then
            ' Row 6 collapses to zero height for index 0 and sizes automatically otherwise.
            grdDati.RowDefinitions(6).Height = New System.Windows.GridLength(0)
        Else
            grdDati.RowDefinitions(6).Height = System.Windows.GridLength.Auto
        End If
        ' Both replacements always run, so whichever word is in the label becomes txtTmp. Example:
        ' label "auto" with index 0 gives "continuo" on the second call; label "continuo" with
        ' index 2 gives "auto" on the first call, then "auto" is replaced by itself.
        lblPotenzaScambiatore.Content = Replace(lblPotenzaScambiatore.Content, "continuo", txtTmp, , , vbTextCompare)
        lblPotenzaScambiatore.Content = Replace(lblPotenzaScambiatore.Content, "auto", txtTmp, , , vbTextCompare)

    End Sub

    Private Sub cboUtilizzo_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboUtilizzo.SelectionChanged
        'Non ci sono controlli da fare
    End Sub

    Private Sub cboDistanzaSerbGenCP_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDistanzaSerbGenCP.SelectionChanged
        Dim idx As Integer = cboDistanzaSerbGenCP.SelectedIndex
        ' The Appendix A tab appears only for index 1 or higher, the same condition used to read,
        ' validate and save Appendix A.
        If idx = -1 OrElse idx = 0 Then
            tabAppA.Visibility = Visibility.Hidden
        Else
            tabAppA.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        Dim Index As Int32 = 0
        ' Digits pass through to the TextBox. Any other character is swallowed, so a minus sign
        ' cannot be typed.
        If Char.IsNumber(e.Text, Index) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            ' A dot or a comma is swapped for separatoreDecimale, which replaces the selection,
            ' and the caret is moved past it. The original key is then marked handled so it is not
            ' inserted too.
            Dim txt As TextBox = CType(sender, TextBox)
            txt.SelectedText = separatoreDecimale
            txt.CaretIndex = txt.SelectionStart + txt.SelectionLength
            e.Handled = True
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub gestPulsanti()
        ' Duplicate and delete need a selected item; add and clear are never disabled here.
        If lstElementi.SelectedItem Is Nothing Then
            btnDuplica.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            btnDuplica.IsEnabled = True
            btnElimina.IsEnabled = True
        End If
    End Sub

    Private Sub PopolaCombo()
        'Popolo la Combo Tipo
        cboTipo.Items.Clear()
        ' The item order is significant, because SelectedIndex + 1 is stored as Codice and read
        ' back as Codice - 1.
        For i As Integer = 0 To UBound(gArrayTipoCircuitoGeneratore)
            cboTipo.Items.Add(gArrayTipoCircuitoGeneratore(i))
        Next

        'Popolo la Combo Utilizzo
        cboUtilizzo.Items.Clear()
        ' Codes follow position: 1 is the first array entry, 2 the second and 3 the combined
        ' entry. LeggiCircuiti shows the Acs icon for codes 1 and 3 and the Risc icon for codes 2
        ' and 3.
        For i As Integer = 0 To 1
            cboUtilizzo.Items.Add(gArrayUtilizzoAccumulo(i))
        Next
        cboUtilizzo.Items.Add(gArrayUtilizzoAccumulo(0) & " / " & gArrayUtilizzoAccumulo(1))

        'Popolo la Combo Distanza serbatoio Generatore
        cboDistanzaSerbGenCP.Items.Clear()
        For i As Integer = 0 To UBound(gArrayCPDistanzaSerbatoioGen)
            cboDistanzaSerbGenCP.Items.Add(gArrayCPDistanzaSerbatoioGen(i))
        Next
    End Sub

    Private Sub ResettaDati()
        txtDescrizione.Text = ""
        ' Defaults are the last Tipo and the combined service. Changing cboTipo raises its
        ' handler, which may also reset the connection and power fields.
        cboTipo.SelectedIndex = cboTipo.Items.Count - 1
        cboUtilizzo.SelectedIndex = cboUtilizzo.Items.Count - 1
        ' A connection index of 0, or -1 when the combo is empty, also keeps the Appendix A tab
        ' hidden through its selection handler.
        cboDistanzaSerbGenCP.SelectedIndex = IIf(cboDistanzaSerbGenCP.Items.Count > 0, 0, -1)
        txtPotenzaScambiatore.Text = ""

        ' The child controls are cleared too, so a circuit without auxiliaries shows no values
        ' from the previous one.
        ucWpo.AzzeraWpo()
        ucAppA.provenienza = 2
        ucAppA.AzzeraAppendiceA()

        tabAppA.Visibility = Visibility.Hidden
        grdDati.RowDefinitions(5).Height = GridLength.Auto
    End Sub

    Private Sub AggiungiElemento(circTmp As cCircPrimario)
        listCircuiti.Add(circTmp)
        lstElementi.Items.Refresh()
        ' Selecting the new last item raises the selection handler, which loads it and enables the
        ' buttons. The guid is then set and the data reloaded explicitly.
        lstElementi.SelectedIndex = lstElementi.Items.Count - 1
        selectedGuid = circTmp.Guid
        ResettaDati()
        If Not selectedGuid = "" Then
            CaricaDati()
            tabDati.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Walks the Circuito_Primario children in document order through FirstChild and NextSibling.
    ''' It appends without clearing, so callers clear listCircuiti first.
    ''' </summary>
    Private Sub LeggiCircuiti()
        If xmlCircPrimari IsNot Nothing Then
            Dim nXn0 As Chilkat.Xml = xmlCircPrimari.FirstChild
            Do While nXn0 IsNot Nothing
                Dim circTmp As New cCircPrimario
                Dim nTmp As Integer = 0
                circTmp.Risc = "Hidden"
                circTmp.Acs = "Hidden"

                ' A node without a guid gets one written back into the XML, so later lookups by
                ' guid can find it.
                If nXn0.GetAttrValue("guid") Is Nothing Then
                    circTmp.Guid = common.getGUID()
                    nXn0.AddAttribute("guid", circTmp.Guid)
                Else
                    circTmp.Guid = nXn0.GetAttrValue("guid")
                End If

                circTmp.Descrizione = nXn0.GetChildContent("Descrizione")

                Dim xTmp As Chilkat.Xml = nXn0.GetChildWithTag("Tipo_Circuito")
                If xTmp IsNot Nothing Then
                    ' A missing Tipo_Circuito leaves nTmp at 0. That gives the default icon and
                    ' leaves Tipo unset.
                    nTmp = LoadNum(xTmp.GetChildContent("Codice"))
                End If

                circTmp.Image = impostaImmagineTipo(nTmp)

                If nTmp = enTipoCircuitoGenerarore.circuitoPrimario Then
                    circTmp.Tipo = "Circuito primario"
                ElseIf nTmp = enTipoCircuitoGenerarore.circuitoDelGeneratore Then
                    circTmp.Tipo = "Circuito del generatore"
                End If

                ' Reset so a missing Utilizzo does not reuse the Tipo code.
                nTmp = 0
                xTmp = nXn0.GetChildWithTag("Utilizzo")
                If xTmp IsNot Nothing Then
                    nTmp = LoadNum(xTmp.GetChildContent("Codice"))
                End If
                ' Example: Codice 3 makes both icons visible, Codice 1 shows only Acs, and 0 or a
                ' missing Utilizzo shows neither.
                If nTmp = 1 Or nTmp = 3 Then
                    circTmp.Acs = "Visible"
                End If

                If nTmp = 2 Or nTmp = 3 Then
                    circTmp.Risc = "Visible"
                End If

                xTmp = nXn0.GetChildWithTag("Ausiliari")
                If xTmp IsNot Nothing Then
                    xTmp = xTmp.GetChildWithTag("Ad_Acqua")
                    If xTmp IsNot Nothing Then
                        'Gestione dell'immagine da visualizzare nell'elenco
                        Dim xn0 As Chilkat.Xml = xTmp.GetChildWithTag("Tipo_Funzionamento")
                        If xn0 IsNot Nothing Then
                            circTmp.Funzionamento = xn0.GetChildContent("Descrizione")
                        End If

                        circTmp.Wpo = LoadNum(xTmp.GetChildContent("Potenza_Elettrica_Pompa"))

                    End If
                End If
                listCircuiti.Add(circTmp)
                nXn0 = nXn0.NextSibling
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Fills the form from the node matching selectedGuid; if no node matches, the form keeps
    ''' whatever ResettaDati set. Codes are stored 1-based, so each one is reduced by 1, and a
    ''' Codice of 0 gives index -1.
    ''' </summary>
    Private Sub CaricaDati()
        If xmlCircPrimari IsNot Nothing Then
            Dim xn0 As Chilkat.Xml = xmlCircPrimari.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xn0 IsNot Nothing Then
                txtDescrizione.Text = xn0.GetChildContent("Descrizione")

                Dim xn1 As Chilkat.Xml = xn0.GetChildWithTag("Tipo_Circuito")
                If xn1 IsNot Nothing Then
                    ' Tipo is loaded first because its change handler overwrites Utilizzo,
                    ' connection and power. The values read next then replace those overwrites.
                    cboTipo.SelectedIndex = LoadNum(xn1.GetChildContent("Codice")) - 1
                End If

                xn1 = xn0.GetChildWithTag("Utilizzo")
                If xn1 IsNot Nothing Then
                    cboUtilizzo.SelectedIndex = LoadNum(xn1.GetChildContent("Codice")) - 1
                End If

                xn1 = xn0.GetChildWithTag("Collegamento_Serbatoio_Generatore")
                If xn1 IsNot Nothing Then
                    cboDistanzaSerbGenCP.SelectedIndex = LoadNum(xn1.GetChildContent("Codice")) - 1
                End If
                ' Always shown with three decimals. Example: 2.5 becomes 2.500, with the current
                ' culture's decimal separator.
                txtPotenzaScambiatore.Text = LoadNum(xn0.GetChildContent("Potenza_Termica")).ToString("F3")

                ' Appendix A is read only when a non-first connection is selected, matching
                ' ValidateForm and SalvaXMLCircuitoPrimario.
                If cboDistanzaSerbGenCP.SelectedIndex > 0 Then
                    ucAppA.leggiDati(xn0)
                End If

                xn1 = xn0.GetChildWithTag("Ausiliari")
                If xn1 IsNot Nothing Then
                    xn1 = xn1.GetChildWithTag("Ad_Acqua")
                    If xn1 IsNot Nothing Then
                        ' The values are placed in ucWpo.TpWpo first, and AssegnaDatiWpo then
                        ' pushes them to that control's fields.
                        ucWpo.TpWpo.bPresenti = mGlobalFunctions.LoadBool(xn1.GetChildContent("Ausiliari_Presenti"))
                        Dim xn2 As Chilkat.Xml = xn1.GetChildWithTag("Tipo_Funzionamento")
                        If xn2 IsNot Nothing Then ucWpo.TpWpo.tipoFunzionamento = LoadNum(xn2.GetChildContent("Codice")) - 1
                        xn2 = xn1.GetChildWithTag("Origine_Dei_Dati")
                        If xn2 IsNot Nothing Then ucWpo.TpWpo.origineDati = LoadNum(xn2.GetChildContent("Codice")) - 1
                        ucWpo.TpWpo.PortataH2O = LoadNum(xn1.GetChildContent("Portata_Acqua"))
                        ucWpo.TpWpo.prevalenza = LoadNum(xn1.GetChildContent("Prevalenza_Richiesta"))
                        ucWpo.TpWpo.Wpo = LoadNum(xn1.GetChildContent("Potenza_Elettrica_Pompa"))
                        ucWpo.AssegnaDatiWpo()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the Sottosistema whose guid matches, or Nothing when there is none or no container.
    ''' </summary>
    Private Function getElementoSelezionato(ByVal sGuid As String) As Chilkat.Xml
        Dim xmlElem As Chilkat.Xml = Nothing
        If xmlCircPrimari IsNot Nothing Then
            Dim xn0 As Chilkat.Xml = xmlCircPrimari.GetChildWithAttr("Sottosistema", "guid", sGuid)
            If xn0 IsNot Nothing Then
                xmlElem = xn0
            End If
        End If
        Return xmlElem
    End Function

    ''' <summary>
    ''' Applies the same reading rules as the loop in LeggiCircuiti, but to one node. The two must
    ''' be kept in step. A Nothing node yields an empty cCircPrimario.
    ''' </summary>
    Private Function leggiXmlLst(xn0 As Chilkat.Xml) As cCircPrimario
        Dim circTmp As New cCircPrimario

        If xn0 IsNot Nothing Then
            Dim nTmp As Integer = 0
            circTmp.Risc = "Hidden"
            circTmp.Acs = "Hidden"

            If xn0.GetAttrValue("guid") Is Nothing Then
                circTmp.Guid = common.getGUID()
                ' This writes into the node passed in; in btnDuplica_Click that is the detached
                ' copy.
                xn0.AddAttribute("guid", circTmp.Guid)
            Else
                circTmp.Guid = xn0.GetAttrValue("guid")
            End If

            circTmp.Descrizione = xn0.GetChildContent("Descrizione")

            Dim xTmp As Chilkat.Xml = xn0.GetChildWithTag("Tipo_Circuito")
            If xTmp IsNot Nothing Then
                nTmp = LoadNum(xTmp.GetChildContent("Codice"))
            End If

            circTmp.Image = impostaImmagineTipo(nTmp)

            If nTmp = enTipoCircuitoGenerarore.circuitoPrimario Then
                circTmp.Tipo = "Circuito primario"
            ElseIf nTmp = enTipoCircuitoGenerarore.circuitoDelGeneratore Then
                circTmp.Tipo = "Circuito del generatore"
            End If

            nTmp = 0
            xTmp = xn0.GetChildWithTag("Utilizzo")
            If xTmp IsNot Nothing Then
                nTmp = LoadNum(xTmp.GetChildContent("Codice"))
            End If
            If nTmp = 1 Or nTmp = 3 Then
                circTmp.Acs = "Visible"
            End If

            If nTmp = 2 Or nTmp = 3 Then
                circTmp.Risc = "Visible"
            End If

            xTmp = xn0.GetChildWithTag("Ausiliari")
            If xTmp IsNot Nothing Then
                xTmp = xTmp.GetChildWithTag("Ad_Acqua")
                If xTmp IsNot Nothing Then
                    'Gestione dell'immagine da visualizzare nell'elenco
                    Dim xn1 As Chilkat.Xml = xTmp.GetChildWithTag("Tipo_Funzionamento")
                    If xn1 IsNot Nothing Then
                        circTmp.Funzionamento = xn1.GetChildContent("Descrizione")
                    End If

                    circTmp.Wpo = LoadNum(xTmp.GetChildContent("Potenza_Elettrica_Pompa"))

                End If
            End If
        End If
        Return circTmp
    End Function

#Region "IMMAGINI"

    Private Function impostaImmagineTipo(ByVal tipo As Integer) As String
        Dim sImage As String = "AlphaGCircle"
        ' Only the primary type gets "AlphaPCircle". The generator type, 0 and any unknown code
        ' all keep "AlphaGCircle".
        Select Case tipo
            Case enTipoCircuitoGenerarore.circuitoPrimario
                sImage = "AlphaPCircle"
            Case enTipoCircuitoGenerarore.circuitoDelGeneratore
                sImage = "AlphaGCircle"
        End Select
        Return sImage
    End Function

#End Region

#End Region
    '------------------------------------------------------------------------------------------------------------'

#Region "Salvataggio dei Dati"

    ''' <summary>
    ''' Returns True when at least one error was found; Applica inverts this. Highlights from an
    ''' earlier run are cleared before checking again.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        'Controllo dei dati da salvare
        Dim bTmp As Boolean = False

        ucMsg.CancellaMessaggi()

        txtDescrizione.Background = Brushes.White
        txtPotenzaScambiatore.Background = Brushes.White
        cboDistanzaSerbGenCP.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboDistanzaSerbGenCP.ClearValue(Control.BorderThicknessProperty)
        cboUtilizzo.BorderBrush = New SolidColorBrush(Color.FromRgb(172, 172, 172))
        cboUtilizzo.ClearValue(Control.BorderThicknessProperty)

        If Trim(txtDescrizione.Text) = "" Then
            ucMsg.NuovoMessaggio(enMsgColor.rosso, "Inserire la Descrizione!")
            txtDescrizione.Background = Brushes.Salmon : bTmp = True
        End If
        If cboDistanzaSerbGenCP.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(enMsgColor.rosso, "Indicare il Collegamento!")
            cboDistanzaSerbGenCP.BorderBrush = Brushes.Salmon
            cboDistanzaSerbGenCP.BorderThickness = New Thickness(4)
            bTmp = True
        End If
        If cboUtilizzo.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(enMsgColor.rosso, "Indicare il Servizio!")
            cboUtilizzo.BorderBrush = Brushes.Salmon
            cboUtilizzo.BorderThickness = New Thickness(4)
            bTmp = True
        End If

        ' The text is rewritten in three-decimal form as a side effect of validating it.
        Dim potenzaTemp As Single = LoadNum(txtPotenzaScambiatore.Text)
        txtPotenzaScambiatore.Text = (potenzaTemp).ToString("F3")
        ' Only negative values are rejected, so 0 passes.
        If potenzaTemp < 0 Then
            ucMsg.NuovoMessaggio(enMsgColor.rosso, "Inserire la Potenza termica dello scambiatore!")
            txtPotenzaScambiatore.Background = Brushes.Salmon
            bTmp = True
        End If

        'Validazione del controllo ucWpo
        If Not bTmp Then
            bTmp = ucWpo.ValidateForm
            'Controllo Appendice A
            If cboDistanzaSerbGenCP.SelectedIndex > 0 And tabAppA.Visibility = Windows.Visibility.Visible Then bTmp = ucAppA.ValidateForm Or bTmp
        End If
        Return bTmp
    End Function

    ''' <summary>
    ''' If no container is known, it creates Riscaldamento_ACS (when xmlElemento is the Impianto
    ''' node) and Circuito_Primario, plus a new Sottosistema. That node gets a fresh guid, which
    ''' also becomes selectedGuid.
    ''' </summary>
    Private Sub SalvaXMLCircuitoPrimario()
        Dim xn0 As Chilkat.Xml = Nothing
        If xmlCircPrimari Is Nothing Then
            If xmlElemento IsNot Nothing Then
                If xmlElemento.Tag = "Impianto" Then
                    If Not xmlElemento.HasChildWithTag("Riscaldamento_ACS") Then
                        xmlElemento = xmlElemento.NewChild("Riscaldamento_ACS", "")
                    Else
                        xmlElemento = xmlElemento.GetChildWithTag("Riscaldamento_ACS")
                    End If
                End If

                If xmlElemento.HasChildWithTag("Circuito_Primario") Then
                    xmlCircPrimari = xmlElemento.GetChildWithTag("Circuito_Primario")
                Else
                    xmlCircPrimari = xmlElemento.NewChild("Circuito_Primario", "")
                End If
                selectedGuid = getGUID()
                xn0 = xmlCircPrimari.NewChild("Sottosistema", "")
                xn0.AddAttribute("guid", selectedGuid)
            End If
        Else
            xn0 = xmlCircPrimari.GetChildWithAttr("Sottosistema", "guid", selectedGuid)
            If xn0 IsNot Nothing Then
                ' Only child elements are removed, so the guid attribute survives and the node
                ' keeps its identity and position. If no node matches selectedGuid, nothing is
                ' written.
                xn0.RemoveAllChildren()
            End If
        End If

        If xn0 IsNot Nothing Then
            xn0.NewChild("Descrizione", txtDescrizione.Text)
            Dim xn1 As Chilkat.Xml = xn0.NewChild("Tipo_Circuito", Nothing)
            ' Stored 1-based so that CaricaDati can subtract 1. An unselected Tipo would be stored
            ' as 0.
            xn1.NewChild("Codice", cboTipo.SelectedIndex + 1)
            xn1.NewChild("Descrizione", cboTipo.Text)
            xn1 = xn0.NewChild("Utilizzo", Nothing)
            xn1.NewChild("Codice", cboUtilizzo.SelectedIndex + 1)
            xn1.NewChild("Descrizione", cboUtilizzo.Text)
            Dim xn2 As Chilkat.Xml = xn0.NewChild("Collegamento_Serbatoio_Generatore", "")
            xn2.NewChild("Codice", cboDistanzaSerbGenCP.SelectedIndex + 1)
            ' Indexing the array needs a selected connection; ValidateForm blocks saving when the
            ' index is -1.
            xn2.NewChild("Descrizione", gArrayCPDistanzaSerbatoioGen(cboDistanzaSerbGenCP.SelectedIndex))
            xn0.NewChild("Potenza_Termica", ReplaceComma(LoadNum(txtPotenzaScambiatore.Text).ToString("F3")))
            ' Appendix A data is written only for a non-first connection, matching how it is read
            ' and validated.
            If cboDistanzaSerbGenCP.SelectedIndex > 0 Then
                ucAppA.SalvaXML(xn0)
            End If

            ' ucWpo writes its fields under Ausiliari/Ad_Acqua, the path from which CaricaDati and
            ' LeggiCircuiti read them.
            xn1 = xn0.NewChild("Ausiliari", "").NewChild("Ad_Acqua", "")
            ucWpo.SalvaXML(xn1)
        End If
    End Sub

    Public Sub Salva()
        If Applica() Then
            ' The index is taken before the list is rebuilt, then restored afterwards so the same
            ' row stays selected.
            Dim idx = lstElementi.SelectedIndex
            SalvaXMLCircuitoPrimario()
            ' The list is rebuilt from the XML so the list text and icons match the values just
            ' saved.
            listCircuiti.Clear()
            LeggiCircuiti()
            lstElementi.Items.Refresh()
            lstElementi.SelectedIndex = idx
            ucMsg.NuovoMessaggio(enMsgColor.blu, "Dati salvati correttamente!")
        End If
    End Sub
    ''' <summary>
    ''' Returns True when the form is valid, the opposite of ValidateForm's return value.
    ''' </summary>
    Public Function Applica() As Boolean
        Dim bTmp As Boolean = False
        If Not ValidateForm() Then
            bTmp = True
        End If
        Return bTmp
    End Function
    Public Sub Azzera()
        ' Only the on-screen fields are cleared; the XML changes only when Salva runs.
        ResettaDati()
    End Sub

#End Region

End Class
