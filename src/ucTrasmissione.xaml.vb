' Edits the heat-dispersing elements of a zone, grouped by what each one borders: outside, ground,
' unheated space, heated space and solar greenhouse. Two structures are kept in step. One is a
' Chilkat Xml subtree in which each group tag holds a flat run of Elemento rows, where a Livello
' "0" row is followed by its Livello "1" subtraction rows. The other is a tree of
' ElementoConfinante groups bound to tvwAmbienti, in which subtractions sit in their owner's
' Sottrazioni. Loaded builds the empty groups with InizializzaTVW and fills them with CaricaDati,
' which leaves xmlElementi on the Elementi node that later lookups are relative to; the toolbar
' handlers then change both structures together and set gChanged, while selecting an element fills
' the side panel through DatiElemento, whose combo change loads the matching editor into grdFiglio
' as ucEl. Option Compare Text makes every string comparison here case-insensitive, including
' guids and Select Case labels.
Option Compare Text

Imports System.Collections.ObjectModel

Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports C1.WPF
Imports Chilkat
Imports MahApps.Metro.Controls

Partial Public Class ucTrasmissione
    ''' <summary>
    ''' Root XML supplied by the host. CaricaDati reads the groups from its Elementi|&lt;tag&gt;
    ''' paths, and CaricaDati runs from Loaded, so this must hold the data before Loaded fires.
    ''' </summary>
    Public xmlElemento As New Xml
    ''' <summary>
    ''' Editor panel currently shown in grdFiglio, held as Object and reached late-bound: its
    ''' bSaved, xmlElemento, livello, Applica and Azzera members are called by name. CaricaUcFiglio
    ''' replaces it. Nothing means no editor is open, and CheckCanChange then allows any selection
    ''' change.
    ''' </summary>
    Public ucEl As Object
    ''' <summary>
    ''' The selected tree item when it is an element or a subtraction.
    ''' tvwAmbienti_SelectedItemChanged sets it to Nothing when a group header is selected, and the
    ''' toolbar handlers test it before acting.
    ''' </summary>
    Dim elementSel As AmbienteConfinante
    ''' <summary>
    ''' Normally the Elementi node, whose children are the group tags Esterno, Terreno,
    ''' Non_Climatizzato, Climatizzato and Serra_Solare. CaricaDati points it at each group in turn
    ''' while loading and sets it back to Elementi at the end. The add, find and move helpers take
    ''' group tags relative to it.
    ''' </summary>
    Dim xmlElementi As Chilkat.Xml
    ''' <summary>
    ''' XML Elemento row of elementSel, found by guid. It is the node handed to the editor panel and
    ''' the node removed by btnElimina.
    ''' </summary>
    Dim xNodeSel As Xml
    ''' <summary>
    ''' Items source of tvwAmbienti: two groups in an NC zone, otherwise five. gestPulsanti reads
    ''' its Count to decide which add buttons to enable.
    ''' </summary>
    Dim lstElementi As New ObservableCollection(Of ElementoConfinante)
    ''' <summary>
    ''' Group lists shown under the tree's headers. InizializzaTVW replaces the Esterno and Terreno
    ''' lists on every call, and the other three only outside an NC zone. In an NC zone those three
    ''' stay out of lstElementi, so any rows CaricaDati reads into them are not displayed.
    ''' </summary>
    Dim elencoEsterno As New ElementoConfinante("Esterno")
    Dim elencoTerreno As New ElementoConfinante("Terreno")
    Dim elencoNoClima As New ElementoConfinante("Non Climatizzato")
    Dim elencoClima As New ElementoConfinante("Climatizzato")
    Dim elencoSerre As New ElementoConfinante("Serra Solare")

    Dim bEspDivisori As Boolean = True

    ' Caricamento xml
    Dim bCarica As Boolean = True

    ''' <summary>
    ''' Restores the tree column width saved in common.panTrasmTree. It also hides the add buttons
    ''' of the three groups that an NC zone does not show; SiamoInZonaNC drives both this and the
    ''' group set built in InizializzaTVW.
    ''' </summary>
    Private Sub ucTrasmissione_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        grdMain.ColumnDefinitions(0).Width = common.panTrasmTree
        If SiamoInZonaNC(xmlzona) Then
            btnAggNClim.Visibility = Windows.Visibility.Collapsed
            btnAggClim.Visibility = Windows.Visibility.Collapsed
            btnAggSerra.Visibility = Windows.Visibility.Collapsed
        Else
            btnAggNClim.Visibility = Windows.Visibility.Visible
            btnAggClim.Visibility = Windows.Visibility.Visible
            btnAggSerra.Visibility = Windows.Visibility.Visible
        End If

        ' CaricaDati adds rows into the group objects that InizializzaTVW creates, so these two
        ' calls must run in this order.
        InizializzaTVW()
        CaricaDati()

        ' Cleared only after loading, so that size changes raised while the tree first lays out do
        ' not overwrite the saved column width in tvwAmbienti_SizeChanged.
        bCarica = False

    End Sub

#Region "Gestione treeview"

#Region "Eventi Treeview"

    ''' <summary>
    ''' Blocks a mouse-driven selection change when the open editor has unsaved data and the user
    ''' declines to leave it. The press is seen before the tree acts on it, so marking it handled
    ''' keeps the current item selected.
    ''' </summary>
    Private Sub tvwAmbienti_PreviewMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles tvwAmbienti.PreviewMouseDown

        Dim obj As DependencyObject = TryCast(e.OriginalSource, DependencyObject)

        ' Climbs the visual tree from the element actually clicked (text, icon or border) up to
        ' its TreeViewItem. A click on empty tree space ends with Nothing and is never blocked.
        While obj IsNot Nothing AndAlso Not TypeOf obj Is TreeViewItem
            obj = Media.VisualTreeHelper.GetParent(obj)
        End While

        obj = TryCast(obj, TreeViewItem)
        ' Only mouse presses on items are screened by CheckCanChange here. The prompt is therefore
        ' shown at most once per click on an item.
        If obj IsNot Nothing AndAlso TypeOf sender Is TreeView AndAlso Not CheckCanChange() Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' True when the selection may move: no element panel is open, its data are saved, or the user
    ''' agrees to leave its unsaved changes. Every panel hosted in grdFiglio has a Public bSaved.
    ''' </summary>
    Private Function CheckCanChange() As Boolean
        ' OrElse keeps bSaved from being read when no panel is loaded.
        If ucEl Is Nothing OrElse ucEl.bSaved Then Return True
        Return MsgBox("I dati dell'elemento selezionato non sono stati salvati." & vbCrLf & _
                      "Si desidera continuare?", vbQuestion + vbYesNo, "IXDEZA") = vbYes
    End Function

    ''' <summary>
    ''' Rebuilds the side panel for the new selection. When e.NewValue is Nothing because the
    ''' selection was cleared, nothing here runs, not even gestPulsanti.
    ''' </summary>
    Private Sub tvwAmbienti_SelectedItemChanged(sender As System.Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles tvwAmbienti.SelectedItemChanged
        If e.NewValue IsNot Nothing Then

            ' Both references are reset first. Selecting a group header then leaves them Nothing,
            ' which disables the element buttons and the handlers that test them.
            elementSel = Nothing
            xNodeSel = Nothing

            ' Element rows are told apart from group headers by comparing the item's ToString with
            ' the full type name of AmbienteConfinante. ElementoConfinante headers take the Else
            ' branch.
            If tvwAmbienti.SelectedItem.ToString = "IXDEZA.AmbienteConfinante" Then
                Dim codice As String = ""

                elementSel = tvwAmbienti.SelectedItem
                codice = RicavaTagDaConfinante(elementSel.Confinante)

                ' xNodeSel must be found before DatiElemento runs. DatiElemento does nothing
                ' unless both references are set, and the editor it triggers is given xNodeSel.
                xNodeSel = getElementoSelezionato(elementSel.sGuid, codice)

                If gCalcoloDinamico Then
                    CaricaDinamico()
                End If

                ' DatiElemento clears and refills cboTipoElemento and then sets its SelectedIndex.
                ' That change raises cboTipoElemento_SelectionChanged, which builds the editor
                ' panel for this element.
                DatiElemento()

                panDati.Visibility = Windows.Visibility.Visible
            Else
                ' A group header has no editor, so the previous panel is removed and the data area
                ' is hidden.
                grdFiglio.Children.Clear()

                panDati.Visibility = Windows.Visibility.Hidden
            End If
            gestPulsanti()
        End If

    End Sub

    Private Sub tvwAmbienti_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles tvwAmbienti.SizeChanged
        ' Saves the tree column width back to common.panTrasmTree so the next instance opens with
        ' it. The save is skipped while bCarica is still True during loading.
        If Not bCarica Then common.panTrasmTree = grdMain.ColumnDefinitions(0).Width
    End Sub
#End Region


#Region "Gestione pulsanti"
    ''' <summary>
    ''' Appends a new level-0 element to the Esterno group, in both the XML and the tree. The
    ''' Elemento row goes at the end of the group, after any subtractions of the last element, so
    ''' each level-1 run stays directly behind its owner. The four other add handlers repeat these
    ''' steps with their own tag, Confinante code and group list.
    ''' </summary>
    Private Sub btnAggExt_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
        Handles btnAggExt.Click
        If Not xmlElementi Is Nothing Then
            ' The path is relative to xmlElementi, which must therefore already point at the
            ' Elementi node rather than at a single group.
            Dim xnode As Xml = XMLPointerToPath(xmlElementi, "Esterno")
            If xnode Is Nothing Then
                ' A missing group tag is created under Elementi, so the first element added to a
                ' group also creates its container.
                xnode = xmlElementi.NewChild("Esterno", "")
            End If
            If Not xnode Is Nothing Then
                Dim confTmp As New AmbienteConfinante
                Dim xnode0 As Xml
                xnode0 = xnode.NewChild("Elemento", "")
                ' The guid ties this tree item to its XML row. getElementoSelezionato,
                ' getIndexSelezionato, the move code and the delete code all locate rows by it.
                confTmp.sGuid = common.getGUID()

                confTmp.Descrizione = "Nuovo elemento disperdente"
                confTmp.Livello = "0"
                ' Confinante 1 selects Esterno in RicavaTagDaConfinante and in every Select Case
                ' on Confinante. The tag and the code must agree, or later lookups search the
                ' wrong group.
                confTmp.Confinante = 1
                confTmp.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                confTmp.Misura = "ArrowAll"
                confTmp.UMisura = "[m²]: "
                confTmp.TipMisura = "Area [m²]"
                confTmp.Esposizione = ""

                confTmp.Trasmittanza = 0
                confTmp.Trasmmedia = 0
                confTmp.ValRisc = 0
                confTmp.ValRaff = 0

                ' Sets IsSelected on the new element; selectNodoTwx uses the same flag to select a
                ' tree item.
                confTmp.IsSelected = True

                ' ImpostaTipoConfinante picks the icon from Tipo, or from Confinante when Tipo is
                ' not 1 to 4.
                ImpostaTipoConfinante(confTmp)

                elencoEsterno.Confinanti.Add(confTmp)
                elencoEsterno.IsExpanded = True

                ' Writes the guid attribute and the child elements into the new row. The row and
                ' the tree item both exist before gChanged is set.
                AggiungiDispersione(xnode0, confTmp)

            End If
            xnode = Nothing

            gChanged = True

        End If
    End Sub
    ''' <summary>
    ''' Same steps as btnAggExt_Click for the Terreno group.
    ''' </summary>
    Private Sub btnAggTerr_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnAggTerr.Click

        If Not xmlElementi Is Nothing Then
            Dim xnode As Xml = XMLPointerToPath(xmlElementi, "Terreno")
            If xnode Is Nothing Then
                xnode = xmlElementi.NewChild("Terreno", "")
            End If
            If Not xnode Is Nothing Then
                Dim confTmp As New AmbienteConfinante
                Dim xnode0 As Xml
                xnode0 = xnode.NewChild("Elemento", "")
                confTmp.sGuid = common.getGUID()

                confTmp.Descrizione = "Nuovo elemento disperdente"
                confTmp.Livello = "0"
                ' Confinante 2 maps to the Terreno tag in RicavaTagDaConfinante.
                confTmp.Confinante = 2
                confTmp.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                confTmp.Misura = "ArrowAll"
                confTmp.UMisura = "[m²]: "
                confTmp.TipMisura = "Area [m²]"
                confTmp.Esposizione = ""

                confTmp.Trasmittanza = 0
                confTmp.Trasmmedia = 0
                confTmp.ValRisc = 0
                confTmp.ValRaff = 0

                confTmp.IsSelected = True

                ImpostaTipoConfinante(confTmp)

                elencoTerreno.Confinanti.Add(confTmp)
                elencoTerreno.IsExpanded = True

                AggiungiDispersione(xnode0, confTmp)

            End If
            xnode = Nothing

            gChanged = True

        End If
    End Sub
    ''' <summary>
    ''' Same steps for the Non_Climatizzato group with Confinante 3. The button is collapsed in an
    ''' NC zone and disabled by gestPulsanti when the tree has only two groups.
    ''' </summary>
    Private Sub btnAggNClim_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnAggNClim.Click

        If Not xmlElementi Is Nothing Then
            Dim xnode As Xml = XMLPointerToPath(xmlElementi, "Non_Climatizzato")
            If xnode Is Nothing Then
                xnode = xmlElementi.NewChild("Non_Climatizzato", "")
            End If
            If Not xnode Is Nothing Then
                Dim confTmp As New AmbienteConfinante
                Dim xnode0 As Xml
                xnode0 = xnode.NewChild("Elemento", "")
                confTmp.sGuid = common.getGUID()

                confTmp.Descrizione = "Nuovo elemento disperdente"
                confTmp.Livello = "0"
                confTmp.Confinante = 3
                confTmp.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                confTmp.Misura = "ArrowAll"
                confTmp.UMisura = "[m²]: "
                confTmp.TipMisura = "Area [m²]"
                confTmp.Esposizione = ""

                confTmp.Trasmittanza = 0
                confTmp.Trasmmedia = 0
                confTmp.ValRisc = 0
                confTmp.ValRaff = 0

                confTmp.IsSelected = True

                ImpostaTipoConfinante(confTmp)

                elencoNoClima.Confinanti.Add(confTmp)
                elencoNoClima.IsExpanded = True

                AggiungiDispersione(xnode0, confTmp)

            End If
            xnode = Nothing

            gChanged = True

        End If
    End Sub
    ''' <summary>
    ''' Same steps for the Climatizzato group with Confinante 4.
    ''' </summary>
    Private Sub btnAggClim_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnAggClim.Click

        If Not xmlElementi Is Nothing Then
            Dim xnode As Xml = XMLPointerToPath(xmlElementi, "Climatizzato")
            If xnode Is Nothing Then
                xnode = xmlElementi.NewChild("Climatizzato", "")
            End If
            If Not xnode Is Nothing Then
                Dim confTmp As New AmbienteConfinante
                Dim xnode0 As Xml
                xnode0 = xnode.NewChild("Elemento", "")
                confTmp.sGuid = common.getGUID()

                confTmp.Descrizione = "Nuovo elemento disperdente"
                confTmp.Livello = "0"
                confTmp.Confinante = 4
                confTmp.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                confTmp.Misura = "ArrowAll"
                confTmp.UMisura = "[m²]: "
                confTmp.TipMisura = "Area [m²]"
                confTmp.Esposizione = ""

                confTmp.Trasmittanza = 0
                confTmp.Trasmmedia = 0
                confTmp.ValRisc = 0
                confTmp.ValRaff = 0

                confTmp.IsSelected = True

                ImpostaTipoConfinante(confTmp)

                elencoClima.Confinanti.Add(confTmp)
                elencoClima.IsExpanded = True

                AggiungiDispersione(xnode0, confTmp)

            End If
            xnode = Nothing

            gChanged = True

        End If
    End Sub
    ''' <summary>
    ''' Same steps for the Serra_Solare group with Confinante 5.
    ''' </summary>
    Private Sub btnAggSerra_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnAggSerra.Click

        If Not xmlElementi Is Nothing Then
            Dim xnode As Xml = XMLPointerToPath(xmlElementi, "Serra_Solare")
            If xnode Is Nothing Then
                xnode = xmlElementi.NewChild("Serra_Solare", "")
            End If
            If Not xnode Is Nothing Then
                Dim confTmp As New AmbienteConfinante
                Dim xnode0 As Xml
                xnode0 = xnode.NewChild("Elemento", "")
                confTmp.sGuid = common.getGUID()

                confTmp.Descrizione = "Nuovo elemento disperdente"
                confTmp.Livello = "0"
                confTmp.Confinante = 5
                confTmp.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                confTmp.Misura = "ArrowAll"
                confTmp.UMisura = "[m²]: "
                confTmp.TipMisura = "Area [m²]"
                confTmp.Esposizione = ""

                confTmp.Trasmittanza = 0
                confTmp.Trasmmedia = 0
                confTmp.ValRisc = 0
                confTmp.ValRaff = 0

                confTmp.IsSelected = True

                ImpostaTipoConfinante(confTmp)

                elencoSerre.Confinanti.Add(confTmp)
                elencoSerre.IsExpanded = True

                AggiungiDispersione(xnode0, confTmp)

            End If
            xnode = Nothing

            gChanged = True

        End If
    End Sub
    ''' <summary>
    ''' Adds a subtraction under the selected element. Only level-0 rows can own subtractions, and
    ''' gestPulsanti enables this button only for a level-0 element whose Tipo is not 3.
    ''' </summary>
    Private Sub btnAggDisp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnAggDisp.Click
        If Not xmlElementi Is Nothing AndAlso Not elementSel Is Nothing Then
            If elementSel.Livello = "0" Then

                Dim codice As String = RicavaTagDaConfinante(elementSel.Confinante)

                Dim confTmp As New AmbienteConfinante
                Dim xnAmb As Xml
                Dim xnSott As Xml
                Dim Posizione As Integer = 0

                Dim esposizione As String

                ' Counts the selected row's position among the group's Elemento rows. For rows A,
                ' a1, B with B selected, the loop stops with Posizione 2.
                xnAmb = XMLPointerToPath(xmlElementi, codice & "|Elemento")

                Do Until xnAmb Is Nothing
                    If xnAmb.GetAttrValue("guid") = elementSel.sGuid Then
                        ' The subtraction inherits the owner's exposure. If no row matches the
                        ' guid, esposizione is never assigned.
                        esposizione = elementSel.Esposizione
                        Exit Do
                    End If
                    Posizione += 1
                    xnAmb = xnAmb.NextSibling
                Loop
                xnAmb = Nothing

                xnAmb = xmlElementi.GetChildWithTag(codice)

                If Not xnAmb Is Nothing Then
                    ' NewChildAfter places the new row right behind the owner, ahead of any
                    ' subtractions it already has. With A, a1, B and B selected, the new row goes
                    ' to index 3, directly after B.
                    xnSott = xnAmb.NewChildAfter(Posizione, "Elemento", "")

                    confTmp.sGuid = common.getGUID()
                    confTmp.Descrizione = "Nuovo elemento disperdente"
                    ' Livello 1 is what CaricaDati, the move code and AggiornaRecordLivello0 use
                    ' to treat a row as a subtraction of the nearest level-0 row above it.
                    confTmp.Livello = "1"
                    confTmp.Confinante = elementSel.Confinante
                    confTmp.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                    confTmp.Misura = "ArrowAll"
                    confTmp.UMisura = "[m²]: "
                    confTmp.TipMisura = "Area [m²]"
                    confTmp.Esposizione = esposizione

                    confTmp.Trasmittanza = 0
                    confTmp.Trasmmedia = 0
                    confTmp.ValRisc = 0
                    confTmp.ValRaff = 0
                    ' Subtractions get their own icon here instead of going through
                    ' ImpostaTipoConfinante.
                    confTmp.ImageV = "MinusBoxMultiple"
                    confTmp.ColoreV = "LightBlue"

                    confTmp.IsSelected = True

                    elementSel.Sottrazioni.Add(confTmp)
                    elementSel.IsExpanded = True

                    ' Unlike AggiungiDispersione, this also writes an Esposizione block built from
                    ' the inherited acronym.
                    AggiungiSottrazione(xnSott, confTmp, esposizione)

                End If
                xnSott = Nothing
                xnAmb = Nothing
            End If

            gChanged = True

        End If
    End Sub
    ''' <summary>
    ''' Copies the selected row into a new row with a fresh guid, placed right after the original
    ''' group; for a level-0 element, all its subtractions are copied too. It then rebuilds the
    ''' whole tree from the XML and selects the copy.
    ''' </summary>
    Private Sub btnDuplica_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnDuplica.Click
        If Not elementSel Is Nothing And Not xmlElementi Is Nothing Then
            Dim codice As String = RicavaTagDaConfinante(elementSel.Confinante)

            Dim xnode As Xml = xmlElementi.GetChildWithTag(codice)
            Dim xelemento As Xml = getElementoSelezionato(elementSel.sGuid, codice)
            Dim Posizione As Integer = getIndexSelezionato(elementSel.sGuid, codice)

            Dim xnode01 As New Xml

            Dim sGuid As String
            Dim livello As String

            Dim amb As Integer

            amb = elementSel.Confinante
            ' Posizione becomes the index of the last row of the selected group: the row's own
            ' index plus its subtraction count. For A at 0 with a1 and a2 it is 2, so the copy of
            ' A lands at 3.
            Posizione += elementSel.Sottrazioni.Count

            sGuid = ""
            livello = elementSel.Livello

            If Not xnode Is Nothing Then
                ' The row is duplicated by serialising it with GetXml and parsing it into a
                ' separate Xml object. It is then given a new guid, so each row keeps its own guid
                ' and lookups by guid still reach the original.
                xnode01.LoadXml(xelemento.GetXml)
                sGuid = common.getGUID()
                xnode01.UpdateAttribute("guid", sGuid)
                xnode.InsertChildTreeAfter(Posizione, xnode01)

                If elementSel.Livello = "0" Then
                    If elementSel.Sottrazioni.Count > 0 Then
                        For i As Integer = 0 To elementSel.Sottrazioni.Count - 1
                            xnode01 = New Xml
                            xelemento = getElementoSelezionato(elementSel.Sottrazioni(i).sGuid, codice)
                            xnode01.LoadXml(xelemento.GetXml)
                            xnode01.UpdateAttribute("guid", common.getGUID())
                            ' Each subtraction copy is inserted one place further down. For A, a1,
                            ' a2, the copies of a1 and a2 go to indexes 4 and 5, behind the copy
                            ' of A at 3, so the copied group keeps its order.
                            xnode.InsertChildTreeAfter(Posizione + i + 1, xnode01)
                        Next
                    End If
                End If
            End If

            'Ricarica la treeview dai dati dell'xml

            InizializzaTVW()
            ' The copies exist only in the XML, so the tree is rebuilt from it. lstElementi and
            ' the group lists are replaced by new objects.
            CaricaDati()

            ' selectNodoTwx receives the copy's new guid together with the level and group it
            ' shares with the original. For a level-0 copy, only the owner row is selected.
            selectNodoTwx(sGuid, livello, amb)

            gChanged = True

            xelemento = Nothing
            xnode = Nothing
            xnode01 = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Moves the selected element or subtraction one place up inside its own list, first in the
    ''' tree and then in the XML. Confinante picks the group list, and codes outside 1 to 5 move
    ''' nothing. gChanged is set whether or not a move took place.
    ''' </summary>
    Private Sub btnSpostaSu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnSpostaSu.Click
        If Not elementSel Is Nothing And Not xmlElementi Is Nothing Then
            Select Case elementSel.Confinante
                Case 1
                    SpostaElementoElenco(elementSel, elencoEsterno, -1)
                Case 2
                    SpostaElementoElenco(elementSel, elencoTerreno, -1)
                Case 3
                    SpostaElementoElenco(elementSel, elencoNoClima, -1)
                Case 4
                    SpostaElementoElenco(elementSel, elencoClima, -1)
                Case 5
                    SpostaElementoElenco(elementSel, elencoSerre, -1)
                Case Else

            End Select
            gChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Same as btnSpostaSu_Click with offset +1; SpostaElementoElenco ignores a move past the last
    ''' item.
    ''' </summary>
    Private Sub btnSpostaGiu_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnSpostaGiu.Click
        If Not elementSel Is Nothing And Not xmlElementi Is Nothing Then
            Select Case elementSel.Confinante
                Case 1
                    SpostaElementoElenco(elementSel, elencoEsterno, 1)
                Case 2
                    SpostaElementoElenco(elementSel, elencoTerreno, 1)
                Case 3
                    SpostaElementoElenco(elementSel, elencoNoClima, 1)
                Case 4
                    SpostaElementoElenco(elementSel, elencoClima, 1)
                Case 5
                    SpostaElementoElenco(elementSel, elencoSerre, 1)
                Case Else

            End Select
            gChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Deletes the selected row after confirmation. A level-0 element takes its subtraction rows
    ''' with it: they are removed from the XML by guid, and removing the owner from Confinanti drops
    ''' them from the tree. After deleting a subtraction, the owner's residual areas are recomputed.
    ''' </summary>
    Private Sub btnElimina_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
   Handles btnElimina.Click
        If Not elementSel Is Nothing And Not xNodeSel Is Nothing Then

            If MsgBox("L'azione richiesta prevede la cancellazione di uno o più elementi." & vbCrLf & _
                      "Si desidera continuare?", vbQuestion + vbYesNo + vbCritical, "IXDEZA") = vbYes Then
                ' The XML row is removed first. For a subtraction this matters, because
                ' AggiornaRecordLivello0 sums the level-1 rows still present after the owner, so
                ' the deleted row must be gone before CalcolaAreaResidua runs.
                xNodeSel.RemoveFromTree()

                Dim confidx As Integer

                If elementSel.Livello = "0" Then
                    If elementSel.Sottrazioni.Count > 0 Then
                        For i As Integer = 0 To elementSel.Sottrazioni.Count - 1
                            Dim codice As String = RicavaTagDaConfinante(elementSel.Confinante)
                            ' Subtraction rows are found by their own guids, not by position,
                            ' because removing the owner has already shifted the indexes in the
                            ' group.
                            xNodeSel = getElementoSelezionato(elementSel.Sottrazioni(i).sGuid, codice)
                            xNodeSel.RemoveFromTree()
                        Next
                    End If
                    ' The owner is removed from its group list by guid. Exit For stops at the
                    ' first match, so only one tree item is removed.
                    confidx = elementSel.Confinante

                    Select Case confidx
                        Case 1
                            For i As Integer = 0 To elencoEsterno.Confinanti.Count - 1
                                If elementSel.sGuid = elencoEsterno.Confinanti(i).sGuid Then
                                    elencoEsterno.Confinanti.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        Case 2
                            For i As Integer = 0 To elencoTerreno.Confinanti.Count - 1
                                If elementSel.sGuid = elencoTerreno.Confinanti(i).sGuid Then
                                    elencoTerreno.Confinanti.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        Case 3
                            For i As Integer = 0 To elencoNoClima.Confinanti.Count - 1
                                If elementSel.sGuid = elencoNoClima.Confinanti(i).sGuid Then
                                    elencoNoClima.Confinanti.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        Case 4
                            For i As Integer = 0 To elencoClima.Confinanti.Count - 1
                                If elementSel.sGuid = elencoClima.Confinanti(i).sGuid Then
                                    elencoClima.Confinanti.RemoveAt(i)
                                    Exit For
                                End If
                            Next
                        Case 5
                            For i As Integer = 0 To elencoSerre.Confinanti.Count - 1
                                If elementSel.sGuid = elencoSerre.Confinanti(i).sGuid Then
                                    elencoSerre.Confinanti.RemoveAt(i)
                                    Exit For
                                End If
                            Next


                        Case Else


                    End Select
                Else
                    ' Every owner in the group is searched for the subtraction. Exit For leaves
                    ' only the inner loop, and owner keeps the element whose list held the
                    ' subtraction.
                    confidx = elementSel.Confinante
                    Dim owner As AmbienteConfinante = Nothing
                    Select Case confidx
                        Case 1
                            For i As Integer = 0 To elencoEsterno.Confinanti.Count - 1
                                For j As Integer = 0 To elencoEsterno.Confinanti(i).Sottrazioni.Count - 1
                                    If elementSel.sGuid = elencoEsterno.Confinanti(i).Sottrazioni(j).sGuid Then
                                        owner = elencoEsterno.Confinanti(i)
                                        elencoEsterno.Confinanti(i).Sottrazioni.RemoveAt(j)
                                        Exit For
                                    End If
                                Next
                            Next
                        Case 2
                            For i As Integer = 0 To elencoTerreno.Confinanti.Count - 1
                                For j As Integer = 0 To elencoTerreno.Confinanti(i).Sottrazioni.Count - 1
                                    If elementSel.sGuid = elencoTerreno.Confinanti(i).Sottrazioni(j).sGuid Then
                                        owner = elencoTerreno.Confinanti(i)
                                        elencoTerreno.Confinanti(i).Sottrazioni.RemoveAt(j)
                                        Exit For
                                    End If
                                Next
                            Next
                        Case 3
                            For i As Integer = 0 To elencoNoClima.Confinanti.Count - 1
                                For j As Integer = 0 To elencoNoClima.Confinanti(i).Sottrazioni.Count - 1
                                    If elementSel.sGuid = elencoNoClima.Confinanti(i).Sottrazioni(j).sGuid Then
                                        owner = elencoNoClima.Confinanti(i)
                                        elencoNoClima.Confinanti(i).Sottrazioni.RemoveAt(j)
                                        Exit For
                                    End If
                                Next
                            Next
                        Case 4
                            For i As Integer = 0 To elencoClima.Confinanti.Count - 1
                                For j As Integer = 0 To elencoClima.Confinanti(i).Sottrazioni.Count - 1
                                    If elementSel.sGuid = elencoClima.Confinanti(i).Sottrazioni(j).sGuid Then
                                        owner = elencoClima.Confinanti(i)
                                        elencoClima.Confinanti(i).Sottrazioni.RemoveAt(j)
                                        Exit For
                                    End If
                                Next
                            Next
                        Case 5
                            For i As Integer = 0 To elencoSerre.Confinanti.Count - 1
                                For j As Integer = 0 To elencoSerre.Confinanti(i).Sottrazioni.Count - 1
                                    If elementSel.sGuid = elencoSerre.Confinanti(i).Sottrazioni(j).sGuid Then
                                        owner = elencoSerre.Confinanti(i)
                                        elencoSerre.Confinanti(i).Sottrazioni.RemoveAt(j)
                                        Exit For
                                    End If
                                Next
                            Next
                    End Select

                    ' Both the XML row and the tree item are gone by now. The index walk in
                    ' AggiornaRecordLivello0, which counts Sottrazioni per owner, therefore still
                    ' lines up with the XML rows when it writes the owner's new residual areas and
                    ' mean transmittance.
                    CalcolaAreaResidua(getElementoSelezionato(owner.sGuid, RicavaTagDaConfinante(confidx)), owner)
                    ' Its Items.Refresh at the end redraws the tree, which then shows the owner
                    ' values that AggiornaRecordLivello0 has just set.
                    AggiornaTreeview()
                End If

                gChanged = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes every Elemento row from every group after confirmation, keeping the group tags
    ''' themselves, and then rebuilds an empty tree.
    ''' </summary>
    Private Sub btnAzzera_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles btnAzzera.Click
        If MsgBox("Attenzione!" & vbCrLf & _
                  "Questa operazione elimina tutti gli elementi inseriti. Continuare?", vbQuestion + vbCritical + vbYesNo, "IXDEZA") = vbYes Then

            If Not xmlElementi Is Nothing Then
                Dim xnode01 As Xml = xmlElementi.FirstChild
                Do Until xnode01 Is Nothing
                    Dim xnode02 As Xml = xnode01.GetChildWithTag("Elemento")
                    Do Until xnode02 Is Nothing
                        ' The next sibling is read before RemoveFromTree, because a removed node
                        ' is no longer in the group to walk on from.
                        Dim xnodeNext As Xml = xnode02.NextSibling
                        xnode02.RemoveFromTree()
                        xnode02 = xnodeNext
                    Loop
                    xnode01 = xnode01.NextSibling
                Loop
            End If
            gChanged = True
            ' CaricaDati is not needed because the XML groups are now empty. elementSel and
            ' xNodeSel are cleared because the objects they pointed to are gone from both
            ' structures.
            InizializzaTVW()

            elementSel = Nothing
            xNodeSel = Nothing

        End If
    End Sub
#End Region

#End Region

#Region "Gestione Dati"

    Private Sub cboTipoElemento_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) _
    Handles cboTipoElemento.SelectionChanged

        ' Each change of element type discards the current editor and builds the one matching the
        ' new text. The list refill done by DatiElemento also passes through here.
        CaricaUcFiglio(elementSel.Confinante)
    End Sub

    Private Sub chkRaffrescamento_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles chkRaffrescamento.Checked
        ' The season flags change only the in-memory element; they reach the tree values when
        ' AggiornaTreeview reads the checkboxes. The IsChecked assignments in DatiElemento also
        ' end up here and write back the same value.
        elementSel.bRaff = True
    End Sub

    Private Sub chkRaffrescamento_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles chkRaffrescamento.Unchecked
        elementSel.bRaff = False
    End Sub

    Private Sub chkRiscaldamento_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles chkRiscaldamento.Checked
        elementSel.bRisc = True
    End Sub

    Private Sub chkRiscaldamento_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs) _
    Handles chkRiscaldamento.Unchecked
        elementSel.bRisc = False
    End Sub
#End Region

    ''' <summary>
    ''' Digits pass; Char.IsNumber also accepts other Unicode numerals. A typed '.' or ',' is
    ''' entered as separatoreDecimale at the caret. Any other character is rejected.
    ''' </summary>
    Public Sub NumericText_Validate(sender As Object, e As System.Windows.Input.TextCompositionEventArgs)
        If Char.IsNumber(e.Text, 0) Then
            e.Handled = False
        ElseIf e.Text = "." Or e.Text = "," Then
            Dim txbox As TextBox = CType(sender, TextBox)
            txbox.SelectedText = separatoreDecimale
            ' Setting SelectedText leaves the inserted separator selected. Moving the caret to the
            ' end of that selection collapses it, so typing continues after the separator.
            txbox.CaretIndex = txbox.SelectionStart + txbox.SelectionLength
            ' Handled stops the typed '.' or ',' itself from also being inserted.
            e.Handled = True
        Else
            e.Handled = True
        End If

    End Sub


#Region "Gestione Confinanti"

#Region "Sottrazioni"

    'Input: ref0 nodo selezionato della treeview, reazione: ricalcola le superfici residue e aggiorna l'xml.
    Private Sub CalcolaAreaResidua(xn As Xml, elementsel As AmbienteConfinante)
        ' Passes the owner's XML row and the tree list of its group to AggiornaRecordLivello0.
        ' Confinante 1 to 5 choose the group; any other code does nothing, but gChanged is still
        ' set.
        If Not elementsel Is Nothing And Not xmlElementi Is Nothing Then

            Select Case elementsel.Confinante
                Case 1
                    AggiornaRecordLivello0(xn, elementsel, elencoEsterno)
                Case 2
                    AggiornaRecordLivello0(xn, elementsel, elencoTerreno)
                Case 3
                    AggiornaRecordLivello0(xn, elementsel, elencoNoClima)
                Case 4
                    AggiornaRecordLivello0(xn, elementsel, elencoClima)
                Case 5
                    AggiornaRecordLivello0(xn, elementsel, elencoSerre)
            End Select
            gChanged = True
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Maps Confinante codes 1 to 5 to the XML group tags; any other code returns an empty string.
    ''' </summary>
    Private Function RicavaTagDaConfinante(codice As Integer) As String
        Dim tag As String = ""
        Select Case codice
            Case 1
                tag = "Esterno"
            Case 2
                tag = "Terreno"
            Case 3
                tag = "Non_Climatizzato"
            Case 4
                tag = "Climatizzato"
            Case 5
                tag = "Serra_Solare"
        End Select
        Return tag
    End Function
#End Region

#Region "Gestione DatiTVW"

    'Inizializza Treeview
    Private Sub InizializzaTVW()
        ' Every call starts from fresh collections, so whatever the tree held before is dropped.
        ' The caller fills them afterwards, as CaricaDati does.
        lstElementi = New ObservableCollection(Of ElementoConfinante)

        elencoEsterno = New ElementoConfinante("Esterno")
        elencoEsterno.ImageV = "PageLayoutSidebarRight"
        elencoEsterno.ColoreV = "Brown"
        elencoEsterno.IsExpanded = True

        elencoTerreno = New ElementoConfinante("Terreno")
        elencoTerreno.ImageV = "VectorSquare"
        elencoTerreno.ColoreV = "Green"
        elencoTerreno.IsExpanded = True

        lstElementi.Add(elencoEsterno)
        lstElementi.Add(elencoTerreno)

        ' Outside an NC zone the three extra groups are recreated and shown. In an NC zone they
        ' are left unchanged and are not added to lstElementi.
        If Not SiamoInZonaNC(xmlzona) Then
            elencoNoClima = New ElementoConfinante("Non Climatizzato")
            elencoNoClima.ImageV = "FanOff"
            elencoNoClima.ColoreV = "Black"
            elencoNoClima.IsExpanded = True

            elencoClima = New ElementoConfinante("Climatizzato")
            elencoClima.ImageV = "Fan"
            elencoClima.ColoreV = "Gray"
            elencoClima.IsExpanded = True

            elencoSerre = New ElementoConfinante("Serra Solare")
            elencoSerre.ImageV = "Warehouse"
            elencoSerre.ColoreV = "Orange"
            elencoSerre.IsExpanded = True

            lstElementi.Add(elencoNoClima)
            lstElementi.Add(elencoClima)
            lstElementi.Add(elencoSerre)
        End If

        ' Rebinding ItemsSource replaces every item in the tree.
        tvwAmbienti.ItemsSource = lstElementi

        ' All add buttons are enabled here; gestPulsanti later disables the last three when
        ' lstElementi holds only two groups.
        btnAggExt.IsEnabled = True
        btnAggTerr.IsEnabled = True
        btnAggNClim.IsEnabled = True
        btnAggClim.IsEnabled = True
        btnAggSerra.IsEnabled = True
    End Sub

    ' Carica dati dall'xml alla treevire
    Private Sub CaricaDati()
        ' For each group tag, walks the Elemento rows in document order. A level-0 row becomes a
        ' new element of the group, a level-1 row is added to the Sottrazioni of the last level-0
        ' element read, and a level-1 row met before any level-0 row is skipped. For rows A, a1,
        ' B, b1 the tree becomes A{a1}, B{b1}.
        Dim xnode As Xml

        xmlElementi = Nothing
        If Not xmlElemento Is Nothing Then
            xmlElementi = XMLPointerToPath(xmlElemento, "Elementi" & "|" & "Esterno")
            If Not xmlElementi Is Nothing Then
                xnode = xmlElementi.GetChildWithTag("Elemento")
                If Not xnode Is Nothing Then
                    Do Until xnode Is Nothing
                        ' The second argument of leggiXmlTVW is the group's position 0 to 4, one
                        ' less than its Confinante code; it decides how Esposizione is read.
                        Dim confTmp1 As AmbienteConfinante = leggiXmlTVW(xnode, 0)
                        ' Tipo 3 rows are labelled as lengths with a linear transmittance; every
                        ' other type is labelled as an area.
                        If confTmp1.Tipo = 3 Then
                            confTmp1.UMTrasmittanza = "Trasmittanza [W/(m)•K]"
                            confTmp1.Misura = "ArrowLeftRight"
                            confTmp1.UMisura = "[m]: "
                            confTmp1.TipMisura = "Lunghezza [m]:"

                        Else
                            confTmp1.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                            confTmp1.Misura = "ArrowAll"
                            confTmp1.UMisura = "[m²]: "
                            confTmp1.TipMisura = "Area [m²]"
                        End If

                        ImpostaTipoConfinante(confTmp1)

                        If confTmp1.Livello = "0" Then
                            elencoEsterno.Confinanti.Add(confTmp1)

                        Else
                            If elencoEsterno.Confinanti.Count > 0 Then
                                Dim appoggio As AmbienteConfinante = elencoEsterno.Confinanti(elencoEsterno.Confinanti.Count - 1)
                                appoggio.Sottrazioni.Add(confTmp1)
                                appoggio.IsExpanded = True
                            End If
                        End If

                        xnode = xnode.NextSibling
                    Loop

                    elencoEsterno.IsExpanded = True

                End If
            End If

            xmlElementi = XMLPointerToPath(xmlElemento, "Elementi" & "|" & "Terreno")
            If Not xmlElementi Is Nothing Then
                xnode = xmlElementi.GetChildWithTag("Elemento")
                If Not xnode Is Nothing Then
                    Do Until xnode Is Nothing
                        Dim confTmp2 As AmbienteConfinante = leggiXmlTVW(xnode, 1)
                        If confTmp2.Tipo = 3 Then
                            confTmp2.UMTrasmittanza = "Trasmittanza [W/(m)•K]"
                            confTmp2.Misura = "ArrowLeftRight"
                            confTmp2.UMisura = "[m]: "
                            confTmp2.TipMisura = "Lunghezza [m]"
                        Else
                            confTmp2.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                            confTmp2.Misura = "ArrowAll"
                            confTmp2.UMisura = "[m²]: "
                            confTmp2.TipMisura = "Area [m²]"
                        End If

                        ImpostaTipoConfinante(confTmp2)

                        If confTmp2.Livello = "0" Then
                            elencoTerreno.Confinanti.Add(confTmp2)

                        Else
                            If elencoTerreno.Confinanti.Count > 0 Then
                                Dim appoggio As AmbienteConfinante = elencoTerreno.Confinanti(elencoTerreno.Confinanti.Count - 1)
                                appoggio.Sottrazioni.Add(confTmp2)
                                appoggio.IsExpanded = True
                            End If
                        End If

                        xnode = xnode.NextSibling
                    Loop

                    elencoTerreno.IsExpanded = True

                End If
            End If

            xmlElementi = XMLPointerToPath(xmlElemento, "Elementi" & "|" & "Non_Climatizzato")
            If Not xmlElementi Is Nothing Then
                xnode = xmlElementi.GetChildWithTag("Elemento")
                If Not xnode Is Nothing Then
                    Do Until xnode Is Nothing
                        Dim confTmp3 As AmbienteConfinante = leggiXmlTVW(xnode, 2)
                        If confTmp3.Tipo = 3 Then
                            confTmp3.UMTrasmittanza = "Trasmittanza [W/(m)•K]"
                            confTmp3.Misura = "ArrowLeftRight"
                            confTmp3.UMisura = "[m]: "
                            confTmp3.TipMisura = "Lunghezza [m]"
                        Else
                            confTmp3.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                            confTmp3.Misura = "ArrowAll"
                            confTmp3.UMisura = "[m²]: "
                            confTmp3.TipMisura = "Area [m²]"
                        End If

                        ImpostaTipoConfinante(confTmp3)

                        If confTmp3.Livello = "0" Then
                            elencoNoClima.Confinanti.Add(confTmp3)
                        Else
                            If elencoNoClima.Confinanti.Count > 0 Then
                                Dim appoggio As AmbienteConfinante = elencoNoClima.Confinanti(elencoNoClima.Confinanti.Count - 1)
                                appoggio.Sottrazioni.Add(confTmp3)
                                appoggio.IsExpanded = True
                            End If
                        End If

                        xnode = xnode.NextSibling
                    Loop

                    elencoNoClima.IsExpanded = True

                End If
            End If

            xmlElementi = XMLPointerToPath(xmlElemento, "Elementi" & "|" & "Climatizzato")
            If Not xmlElementi Is Nothing Then
                xnode = xmlElementi.GetChildWithTag("Elemento")
                If Not xnode Is Nothing Then
                    Do Until xnode Is Nothing
                        Dim confTmp4 As AmbienteConfinante = leggiXmlTVW(xnode, 3)
                        If confTmp4.Tipo = 3 Then
                            confTmp4.UMTrasmittanza = "Trasmittanza [W/(m)•K]"
                            confTmp4.Misura = "ArrowLeftRight"
                            confTmp4.UMisura = "[m]: "
                            confTmp4.TipMisura = "Lunghezza [m]"
                        Else
                            confTmp4.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                            confTmp4.Misura = "ArrowAll"
                            confTmp4.UMisura = "[m²]: "
                            confTmp4.TipMisura = "Area [m²]"
                        End If

                        ImpostaTipoConfinante(confTmp4)

                        If confTmp4.Livello = "0" Then
                            elencoClima.Confinanti.Add(confTmp4)
                        Else
                            If elencoClima.Confinanti.Count > 0 Then
                                Dim appoggio As AmbienteConfinante = elencoClima.Confinanti(elencoClima.Confinanti.Count - 1)
                                appoggio.Sottrazioni.Add(confTmp4)
                                appoggio.IsExpanded = True
                            End If
                        End If

                        xnode = xnode.NextSibling
                    Loop
                    elencoClima.IsExpanded = True
                End If
            End If

            xmlElementi = XMLPointerToPath(xmlElemento, "Elementi" & "|" & "Serra_Solare")
            If Not xmlElementi Is Nothing Then
                xnode = xmlElementi.GetChildWithTag("Elemento")
                If Not xnode Is Nothing Then


                    Do Until xnode Is Nothing
                        Dim confTmp5 As AmbienteConfinante = leggiXmlTVW(xnode, 4)
                        If confTmp5.Tipo = 3 Then
                            confTmp5.UMTrasmittanza = "Trasmittanza [W/(m)•K]"
                            confTmp5.Misura = "ArrowLeftRight"
                            confTmp5.UMisura = "[m]: "
                            confTmp5.TipMisura = "Lunghezza [m]"
                        Else
                            confTmp5.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                            confTmp5.Misura = "ArrowAll"
                            confTmp5.UMisura = "[m²]: "
                            confTmp5.TipMisura = "Area [m²]"
                        End If

                        ImpostaTipoConfinante(confTmp5)

                        If confTmp5.Livello = "0" Then
                            elencoSerre.Confinanti.Add(confTmp5)
                        Else
                            If elencoSerre.Confinanti.Count > 0 Then
                                Dim appoggio As AmbienteConfinante = elencoSerre.Confinanti(elencoSerre.Confinanti.Count - 1)
                                appoggio.Sottrazioni.Add(confTmp5)
                                appoggio.IsExpanded = True
                            End If
                        End If

                        xnode = xnode.NextSibling
                    Loop

                    elencoSerre.IsExpanded = True
                End If
            End If

        End If
        ' Leaves xmlElementi on the Elementi node. The add handlers, getElementoSelezionato and
        ' the move helpers address groups from it, so this assignment must stay after the group
        ' loops.
        xmlElementi = XMLPointerToPath(xmlElemento, "Elementi")
        xnode = Nothing
    End Sub

    ' Carica dati della selezione corrente dall'xml al pannello
    Private Sub DatiElemento()
        ' Shows the selected element in the side panel. The combo list depends on the group, and
        ' Tipo picks the entry. bDinamico can end up True only for Esterno with Tipo 1 or 2, and
        ' b12831 only for Climatizzato.
        Dim bDinamico As Boolean = gCalcoloDinamico
        Dim b12831 As Boolean = False
        Dim isWin As Boolean = False

        If Not elementSel Is Nothing And Not xNodeSel Is Nothing Then
            Select Case elementSel.Confinante
                Case 1
                    labAmbConf.Content = "Esterno"

                    cboTipoElemento.Items.Clear()
                    cboTipoElemento.Items.Add("Opaco")
                    cboTipoElemento.Items.Add("Trasparente")
                    cboTipoElemento.Items.Add("Ponte termico")

                    bDinamico = gCalcoloDinamico
                    b12831 = False
                    bEspDivisori = True
                Case 2
                    labAmbConf.Content = "Terreno"

                    cboTipoElemento.Items.Clear()
                    ' Terreno offers only two types, so a thermal bridge there is index 1 instead
                    ' of 2. The Case 3 branch below and AggiornaTreeview both follow this layout.
                    cboTipoElemento.Items.Add("Pavimento")
                    cboTipoElemento.Items.Add("Ponte termico")

                    bDinamico = False
                    b12831 = False
                    bEspDivisori = True
                Case 3
                    labAmbConf.Content = "Non Climatizzato"

                    cboTipoElemento.Items.Clear()
                    cboTipoElemento.Items.Add("Opaco")
                    cboTipoElemento.Items.Add("Trasparente")
                    cboTipoElemento.Items.Add("Ponte termico")

                    bDinamico = False
                    b12831 = False
                    bEspDivisori = True
                Case 4
                    labAmbConf.Content = "Climatizzato"

                    cboTipoElemento.Items.Clear()
                    cboTipoElemento.Items.Add("Opaco")
                    cboTipoElemento.Items.Add("Trasparente")
                    cboTipoElemento.Items.Add("Ponte termico")

                    bDinamico = False
                    b12831 = True
                    bEspDivisori = True

                    ' The constant temperature is shown with two decimals; Applica reads it back
                    ' with LoadNum.
                    txtTemperaturaCostante.Text = elementSel.TempCostante.ToString("N02")

                Case 5
                    labAmbConf.Content = "Serra Solare"

                    cboTipoElemento.Items.Clear()
                    cboTipoElemento.Items.Add("Opaco")
                    cboTipoElemento.Items.Add("Trasparente")
                    cboTipoElemento.Items.Add("Ponte termico")

                    bDinamico = False
                    b12831 = False
                    bEspDivisori = True
            End Select

            Select Case elementSel.Tipo
                Case 1
                    gestTabs(bDinamico, b12831)
                    ' The list was just cleared, so this assignment moves SelectedIndex away from
                    ' -1, raises cboTipoElemento_SelectionChanged and builds the editor. A Tipo
                    ' outside 1 to 4 leaves the index at -1.
                    cboTipoElemento.SelectedIndex = 0
                Case 2
                    isWin = True
                    gestTabs(bDinamico, b12831)
                    cboTipoElemento.SelectedIndex = 1
                Case 3
                    ' Thermal bridges never show the dynamic tab.
                    bDinamico = False
                    gestTabs(bDinamico, b12831)
                    ' labAmbConf reads Terreno only for Confinante 2. The comparison picks the
                    ' bridge entry's index in that shorter list.
                    If labAmbConf.Content = "Terreno" Then
                        cboTipoElemento.SelectedIndex = 1
                    Else
                        cboTipoElemento.SelectedIndex = 2
                    End If
                Case 4
                    ' Tipo 4 selects the first entry without calling gestTabs, so the tabs keep
                    ' the state left by the previous selection.
                    cboTipoElemento.SelectedIndex = 0

            End Select

            chkRaffrescamento.IsChecked = elementSel.bRaff
            chkRiscaldamento.IsChecked = elementSel.bRisc

            ' isWin is True only for Tipo 2.
            If gCalcoloDinamico Then isWindow(isWin)
        End If
    End Sub

    ' Carica il pannello dell'elemento selezionato
    Private Sub CaricaUcFiglio(ambConf As Integer)
        ' Builds the editor for the selected element from the group code and the combo text, gives
        ' it xNodeSel and the element's level, and adds it to grdFiglio. Groups 1 and 2 choose a
        ' class by text, and an unmatched text leaves ucEl Nothing. Groups 3 to 5 always build
        ' their class and pass the text to its constructor.
        grdFiglio.Children.Clear()
        ' ucEl is cleared first, so CheckCanChange never consults a panel that is no longer shown.
        ucEl = Nothing
        Select Case ambConf
            Case 1
                ' SelectedValue of a list of plain strings is the string itself, and Option
                ' Compare Text makes the Case match ignore letter case.
                Select Case cboTipoElemento.SelectedValue
                    Case "Opaco"
                        ucEl = New ucTrasmOpaco()
                        ucEl.xmlElemento = xNodeSel
                        ucEl.livello = elementSel.Livello
                        grdFiglio.Children.Add(ucEl)
                    Case "Trasparente"
                        ucEl = New ucTrasmTrasparente()
                        ucEl.xmlElemento = xNodeSel
                        ucEl.livello = elementSel.Livello
                        grdFiglio.Children.Add(ucEl)
                    Case "Ponte termico"
                        ucEl = New ucTrasmPT()
                        ucEl.xmlElemento = xNodeSel
                        ucEl.livello = elementSel.Livello
                        grdFiglio.Children.Add(ucEl)
                End Select

            Case 2
                Select Case cboTipoElemento.SelectedValue

                    Case "Pavimento"
                        ucEl = New ucTrasmPavimenti()
                        ucEl.xmlElemento = xNodeSel
                        ucEl.livello = elementSel.Livello
                        grdFiglio.Children.Add(ucEl)
                    Case "Ponte termico"
                        ucEl = New ucTrasmPT()
                        ucEl.xmlElemento = xNodeSel
                        ucEl.livello = elementSel.Livello
                        grdFiglio.Children.Add(ucEl)
                End Select

            Case 3
                ucEl = New ucAmbientiNC(cboTipoElemento.SelectedValue)
                ucEl.xmlElemento = xNodeSel
                ucEl.livello = elementSel.Livello
                grdFiglio.Children.Add(ucEl)


            Case 4
                Dim uctmp As New ucAmbientiAdiacenti(cboTipoElemento.SelectedValue)
                uctmp.xmlElemento = xNodeSel
                uctmp.livello = elementSel.Livello
                ' Only the Climatizzato editor reports exposure changes; impostaEsposizione
                ' updates elementSel and decides again whether the EN 12831 tab is shown. The
                ' panel is built in a typed local so the event can be wired before the panel is
                ' stored in ucEl.
                AddHandler uctmp.esposizioneCambiata, AddressOf impostaEsposizione
                ucEl = Nothing
                ucEl = uctmp
                grdFiglio.Children.Add(ucEl)


            Case 5
                ucEl = New ucSerraSolare(cboTipoElemento.SelectedValue)
                ucEl.xmlElemento = xNodeSel
                ucEl.livello = elementSel.Livello
                grdFiglio.Children.Add(ucEl)
        End Select
    End Sub

    ' Legge il file xml e lo carica nella treeview
    Private Function leggiXmlTVW(ByVal xn0 As Xml, tipologia As Integer) As AmbienteConfinante
        ' Builds a tree item from one Elemento row. Missing child blocks leave the matching fields
        ' at the values of a new AmbienteConfinante, and a Nothing row returns such an item
        ' unchanged.
        Dim confTmp As New AmbienteConfinante
        Dim xn As Xml
        Dim Risultato As Integer
        If Not xn0 Is Nothing Then

            confTmp.Codice = xn0.GetChildContent("Codice_Struttura")
            ' The guid attribute is the link back to this row for every later lookup.
            confTmp.sGuid = xn0.GetAttrValue("guid")
            confTmp.Descrizione = xn0.GetChildContent("Descrizione")
            confTmp.Trasmittanza = LoadNum(xn0.GetChildContent("Trasmittanza_Termica"))
            confTmp.Trasmmedia = LoadNum(XMLValueFromPath(xn0, "Trasmittanza_Media"))
            confTmp.Livello = xn0.GetChildContent("Livello")
            confTmp.bRisc = LoadBool(xn0.GetChildContent("Riscaldamento"))
            confTmp.bRaff = LoadBool(xn0.GetChildContent("Raffrescamento"))

            xn = xn0.GetChildWithTag("Ambiente_confinante")
            If Not xn Is Nothing Then confTmp.Confinante = LoadNum(xn.GetChildContent("Codice"))

            xn = xn0.GetChildWithTag("Tipo_Di_Componente")
            If Not xn Is Nothing Then confTmp.Tipo = LoadNum(xn.GetChildContent("Codice"))

            ' Only Esterno (0) and Climatizzato (3) rows carry a real exposure, read back from its
            ' description. The other groups get the fixed acronyms T, NC and SS.
            If tipologia = 0 Or tipologia = 3 Then
                xn = xn0.GetChildWithTag("Esposizione")
                If Not xn Is Nothing Then confTmp.Esposizione = _
                    ConvertiEsposizioneDaDescrizione(xn.GetChildContent("Descrizione"), Risultato)
            ElseIf tipologia = 1 Then
                confTmp.Esposizione = "T"
            ElseIf tipologia = 2 Then
                confTmp.Esposizione = "NC"
            ElseIf tipologia = 4 Then
                confTmp.Esposizione = "SS"
            End If

            confTmp.ValRisc = 0
            confTmp.ValRaff = 0

            xn = xn0.GetChildWithTag("Valore")
            If Not xn Is Nothing Then
                ' A season's value is loaded only when its flag is set; otherwise it stays 0,
                ' matching the way AggiornaTreeview zeroes it.
                If confTmp.bRisc Then confTmp.ValRisc = LoadNum(xn.GetChildContent("Riscaldamento"))
                If confTmp.bRaff Then confTmp.ValRaff = LoadNum(xn.GetChildContent("Raffrescamento"))
            End If


            ' The constant monthly temperature is read under the same conditions that show the EN
            ' 12831 tab in gestTabs: Climatizzato, winter calculation, and an exposure other than
            ' DI.
            If confTmp.Confinante = 4 Then
                If gCalcoloInvernale Then
                    If Not confTmp.Esposizione = "DI" Then
                        confTmp.TempCostante = LoadNum(xn0.GetChildContent("Temperatura_Costante_Mensile"))
                    End If
                End If
            End If


            If confTmp.Tipo = 3 Then
                confTmp.UMTrasmittanza = "Trasmittanza [W/(m)•K]"
                confTmp.Misura = "ArrowLeftRight"
                confTmp.UMisura = "[m]: "
                confTmp.TipMisura = "Lunghezza [m]"
            Else
                confTmp.UMTrasmittanza = "Trasmittanza [W/(m²)•K]"
                confTmp.Misura = "ArrowAll"
                confTmp.UMisura = "[m²]: "
                confTmp.TipMisura = "Area [m²]"
            End If
        End If
        xn = Nothing
        Return confTmp
    End Function

    ' Elementi selezionati
    Private Function getElementoSelezionato(ByVal sGuid As String, tag As String) As Xml
        ' Scans the group's Elemento rows in order for the guid. It returns Nothing when
        ' xmlElementi is Nothing or no row matches, and guids compare case-insensitively under
        ' Option Compare Text.
        Dim xnLevel As Xml = Nothing
        Dim xnode As Xml

        If Not xmlElementi Is Nothing Then
            xnode = XMLPointerToPath(xmlElementi, tag & "|Elemento")
            Do Until xnode Is Nothing
                If xnode.GetAttrValue("guid") = sGuid Then
                    xnLevel = xnode
                    Exit Do
                End If
                xnode = xnode.NextSibling
            Loop
        End If
        xnode = Nothing

        Return xnLevel

    End Function
    ' indice nell'xml dell'elemento selezionato
    Private Function getIndexSelezionato(ByVal sGuid As String, tag As String) As Integer
        Dim xnode As Xml
        ' Returns -1 when xmlElementi is Nothing. Otherwise it returns the zero-based position of
        ' the row, or the number of rows when the guid is absent (3 for a three-row group).
        Dim idxElemento As Integer = -1
        If Not xmlElementi Is Nothing Then
            xnode = XMLPointerToPath(xmlElementi, tag & "|Elemento")
            idxElemento = 0
            Do Until xnode Is Nothing
                If xnode.GetAttrValue("guid") = sGuid Then Exit Do
                idxElemento += 1
                xnode = xnode.NextSibling
            Loop
        End If
        xnode = Nothing

        Return idxElemento
    End Function

    ' selezione
    Private Sub selectNodoTwx(ByVal sGuid As String, ByVal livello As String, ByVal confinante As Integer)
        ' Marks the item with the guid as selected, searching the owners for level 0 and every
        ' owner's subtractions otherwise. No match selects nothing, and the loops do not stop at
        ' the first hit.
        Select Case confinante
            Case 1
                ' Esterno.
                If livello = "0" Then
                    For i As Integer = 0 To elencoEsterno.Confinanti.Count - 1
                        If elencoEsterno.Confinanti(i).sGuid = sGuid Then _
                            elencoEsterno.Confinanti(i).IsSelected = True
                    Next
                Else
                    For i As Integer = 0 To elencoEsterno.Confinanti.Count - 1
                        If elencoEsterno.Confinanti(i).Sottrazioni.Count > 0 Then
                            For j As Integer = 0 To elencoEsterno.Confinanti(i).Sottrazioni.Count - 1
                                If elencoEsterno.Confinanti(i).Sottrazioni(j).sGuid = sGuid Then _
                                    elencoEsterno.Confinanti(i).Sottrazioni(j).IsSelected = True
                            Next
                        End If
                    Next
                End If

            Case 2
                ' terreno.
                ' livello 0
                If livello = "0" Then
                    For i As Integer = 0 To elencoTerreno.Confinanti.Count - 1
                        If elencoTerreno.Confinanti(i).sGuid = sGuid Then _
                            elencoTerreno.Confinanti(i).IsSelected = True
                    Next
                Else
                    For i As Integer = 0 To elencoTerreno.Confinanti.Count - 1
                        If elencoTerreno.Confinanti(i).Sottrazioni.Count > 0 Then
                            For j As Integer = 0 To elencoTerreno.Confinanti(i).Sottrazioni.Count - 1
                                If elencoTerreno.Confinanti(i).Sottrazioni(j).sGuid = sGuid Then _
                                    elencoTerreno.Confinanti(i).Sottrazioni(j).IsSelected = True
                            Next
                        End If
                    Next
                End If

            Case 3
                ' Non climatizzato.
                If livello = "0" Then
                    For i As Integer = 0 To elencoNoClima.Confinanti.Count - 1
                        If elencoNoClima.Confinanti(i).sGuid = sGuid Then _
                            elencoNoClima.Confinanti(i).IsSelected = True
                    Next
                Else
                    For i As Integer = 0 To elencoNoClima.Confinanti.Count - 1
                        If elencoNoClima.Confinanti(i).Sottrazioni.Count > 0 Then
                            For j As Integer = 0 To elencoNoClima.Confinanti(i).Sottrazioni.Count - 1
                                If elencoNoClima.Confinanti(i).Sottrazioni(j).sGuid = sGuid Then _
                                    elencoNoClima.Confinanti(i).Sottrazioni(j).IsSelected = True
                            Next
                        End If
                    Next
                End If

            Case 4
                ' Climatizzato.
                If livello = "0" Then
                    For i As Integer = 0 To elencoClima.Confinanti.Count - 1
                        If elencoClima.Confinanti(i).sGuid = sGuid Then _
                            elencoClima.Confinanti(i).IsSelected = True
                    Next
                Else
                    For i As Integer = 0 To elencoClima.Confinanti.Count - 1
                        If elencoClima.Confinanti(i).Sottrazioni.Count > 0 Then
                            For j As Integer = 0 To elencoClima.Confinanti(i).Sottrazioni.Count - 1
                                If elencoClima.Confinanti(i).Sottrazioni(j).sGuid = sGuid Then _
                                    elencoClima.Confinanti(i).Sottrazioni(j).IsSelected = True
                            Next
                        End If
                    Next
                End If

            Case 5
                ' Serra solare.
                If livello = "0" Then
                    For i As Integer = 0 To elencoSerre.Confinanti.Count - 1
                        If elencoSerre.Confinanti(i).sGuid = sGuid Then _
                            elencoSerre.Confinanti(i).IsSelected = True
                    Next
                Else
                    For i As Integer = 0 To elencoSerre.Confinanti.Count - 1
                        If elencoSerre.Confinanti(i).Sottrazioni.Count > 0 Then
                            For j As Integer = 0 To elencoSerre.Confinanti(i).Sottrazioni.Count - 1
                                If elencoSerre.Confinanti(i).Sottrazioni(j).sGuid = sGuid Then _
                                    elencoSerre.Confinanti(i).Sottrazioni(j).IsSelected = True
                            Next
                        End If
                    Next
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Gives each component type its own icon and colour. An item whose Tipo is not 1 to 4 shows
    ''' its group's icon, the same one InizializzaTVW gives the group header.
    ''' </summary>
    Private Sub ImpostaTipoConfinante(ByRef confTmp As AmbienteConfinante)
        Select Case confTmp.Tipo
            Case 1	'Opaca. 
                confTmp.ImageV = "Wall"
                confTmp.ColoreV = "#FFDC4747"
            Case 2	'Trasparente 
                confTmp.ImageV = "Collage"
                confTmp.ColoreV = "#FF83A7DC"
            Case 3	'Ponte termico 
                confTmp.ImageV = "RayStart"
                confTmp.ColoreV = "#FF08090A"
            Case 4	'Chiusura 
                confTmp.ImageV = "AlphabetS"
                confTmp.ColoreV = "#FF1F761A"
            Case Else
                Select Case confTmp.Confinante
                    Case 1  'Esterno
                        confTmp.ImageV = "PageLayoutSidebarRight"
                        confTmp.ColoreV = "Brown"
                    Case 2  'Terreno
                        confTmp.ImageV = "VectorSquare"
                        confTmp.ColoreV = "Green"
                    Case 3  'Non Climatizzato
                        confTmp.ImageV = "FanOff"
                        confTmp.ColoreV = "Black"
                    Case 4  'Climatizzato
                        confTmp.ImageV = "Fan"
                        confTmp.ColoreV = "Gray"
                    Case 5  'Serra
                        confTmp.ImageV = "Warehouse"
                        confTmp.ColoreV = "Orange"
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Writes the fields of a new element as children of its row. CStr writes the booleans as True
    ''' or False, the text that AggiornaRecordLivello0 compares with "True".
    ''' </summary>
    Private Sub AggiungiDispersione(ByVal xn As Xml, ByVal dispersione As AmbienteConfinante)
        xn.AddAttribute("guid", dispersione.sGuid)
        xn.NewChild("Codice_Struttura", dispersione.Codice)
        xn.NewChild("Descrizione", dispersione.Descrizione)
        xn.NewChild("Livello", dispersione.Livello)
        xn.NewChild("Riscaldamento", CStr(dispersione.bRisc))
        xn.NewChild("Raffrescamento", CStr(dispersione.bRaff))
        ' Only the code is stored under Ambiente_confinante; leggiXmlTVW reads Confinante back
        ' from it.
        xn.NewChild("Ambiente_confinante", "").NewChild("Codice", CStr(dispersione.Confinante))
        Dim xnode As Xml
        ' Valore holds the per-season areas, which AggiornaRecordLivello0 later overwrites with
        ' residual values.
        xnode = xn.NewChild("Valore", "")
        xnode.NewChild("Riscaldamento", CStr(dispersione.ValRisc))
        xnode.NewChild("Raffrescamento", CStr(dispersione.ValRaff))
        xn.NewChild("Trasmittanza_Termica", CStr(dispersione.Trasmittanza))
        xn.NewChild("Trasmittanza_Media", CStr(dispersione.Trasmmedia))
        ' Refresh makes the tree re-read the displayed values of its items.
        tvwAmbienti.Items.Refresh()
    End Sub

    ''' <summary>
    ''' Same layout as AggiungiDispersione, with an Esposizione block placed after
    ''' Ambiente_confinante.
    ''' </summary>
    Private Sub AggiungiSottrazione(ByVal xn As Xml, ByVal sottTmp As AmbienteConfinante, esposizione As String)
        xn.AddAttribute("guid", sottTmp.sGuid)
        xn.NewChild("Codice_Struttura", sottTmp.Codice)
        xn.NewChild("Descrizione", sottTmp.Descrizione)
        xn.NewChild("Livello", sottTmp.Livello)
        xn.NewChild("Riscaldamento", CStr(sottTmp.bRisc))
        xn.NewChild("Raffrescamento", CStr(sottTmp.bRaff))
        xn.NewChild("Ambiente_confinante", "").NewChild("Codice", CStr(sottTmp.Confinante))

        CreaXmlEsposizioneDaAcronimo(xn, esposizione)
        Dim xnode As Xml
        xnode = xn.NewChild("Valore", "")
        xnode.NewChild("Riscaldamento", CStr(sottTmp.ValRisc))
        xnode.NewChild("Raffrescamento", CStr(sottTmp.ValRaff))
        xn.NewChild("Trasmittanza_Termica", CStr(sottTmp.Trasmittanza))
        xn.NewChild("Trasmittanza_Media", CStr(sottTmp.Trasmmedia))
        tvwAmbienti.Items.Refresh()

    End Sub

    ''' <summary>
    ''' Moves an item one step within its own list: owners among the group's Confinanti,
    ''' subtractions only among their owner's Sottrazioni, never to another owner. Up is allowed
    ''' from index 1, down up to the item before the last; at either end nothing moves, and the XML
    ''' changes only when the list did.
    ''' </summary>
    Private Sub SpostaElementoElenco(elem As AmbienteConfinante, ByRef elenco As ElementoConfinante, offset As Integer)
        ' Cerca l'elemento.
        Dim idx As Integer = -1
        Dim idxB As Integer = -1
        If elem.Livello = "0" Then
            ' Esiste solo elenco.
            For i As Integer = 0 To elenco.Confinanti.Count - 1
                If elem.sGuid = elenco.Confinanti(i).sGuid Then
                    idx = i
                    Exit For
                End If
            Next
            If offset < 0 Then
                ' Sposta su.
                If idx > 0 Then
                    elenco.Confinanti.Move(idx, idx + offset)
                    SpostaElementoXml(elem, offset)
                End If
            Else
                ' Sposta giù.
                If idx < elenco.Confinanti.Count - 1 Then
                    elenco.Confinanti.Move(idx, idx + offset)
                    SpostaElementoXml(elem, offset)
                End If
            End If
        Else
            ' Cerca.
            For i As Integer = 0 To elenco.Confinanti.Count - 1
                For j As Integer = 0 To elenco.Confinanti(i).Sottrazioni.Count - 1
                    If elem.sGuid = elenco.Confinanti(i).Sottrazioni(j).sGuid Then
                        ' Exit For ends only the inner loop. The outer loop keeps going, and idx
                        ' and idxB keep the last match found.
                        idx = j
                        idxB = i
                        Exit For
                    End If
                Next
            Next
            If offset < 0 Then
                ' Sposta su.
                If idx > 0 Then
                    elenco.Confinanti(idxB).Sottrazioni.Move(idx, idx + offset)
                    SpostaElementoXml(elem, offset)
                End If
            Else
                ' Sposta giù.
                If idx < elenco.Confinanti(idxB).Sottrazioni.Count - 1 Then
                    elenco.Confinanti(idxB).Sottrazioni.Move(idx, idx + offset)
                    SpostaElementoXml(elem, offset)
                End If
            End If
        End If
    End Sub

    ' Sposta su o giù.
    Private Sub SpostaElementoXml(elemSel As AmbienteConfinante, offset As Integer)
        ' Repeats the list move on the group's XML rows, where an owner and its subtractions are
        ' contiguous. iElemento is the selected row's index among all the group's children, iPos0
        ' is the anchor for reinsertion, and iPosBk is the number of subtraction rows that travel
        ' with an owner.
        Dim codice As String = RicavaTagDaConfinante(elemSel.Confinante)
        Dim xdisp As Xml = xmlElementi.GetChildWithTag(codice)
        Dim xtmp As Xml
        Dim iElemento As Integer
        Dim iPos0, iPosBk As Integer
        ' hasSot and iPosBk come from the tree before the XML changes, so the XML must hold
        ' exactly that many level-1 rows behind the owner.
        Dim hasSot As Boolean = IIf(elemSel.Sottrazioni.Count > 0, True, False)

        If Not xdisp Is Nothing Then

            iElemento = 0
            iPosBk = elemSel.Sottrazioni.Count
            xtmp = xdisp.FirstChild
            ' Trova l'elemento sorgente.
            Do Until xtmp Is Nothing
                ' iElemento counts every child from FirstChild, the same indexing that the later
                ' GetChild and Insert calls use.
                If xtmp.GetAttrValue("guid").ToString = elemSel.sGuid Then Exit Do
                iElemento += 1
                xtmp = xtmp.NextSibling
            Loop
            If offset > 0 Then
                If elemSel.Livello = "0" Then
                    If elemSel.Sottrazioni.Count > 0 Then
                        ' iPos0 becomes one less than the index of the last row of the next
                        ' element's group. For A, a1, a2, B it is 2; for A, a1, a2, B, b1 it is 3.
                        Dim bNext As Boolean = False
                        For i As Integer = iElemento + 1 To xdisp.NumChildren - 1
                            xtmp = xdisp.GetChild(i)
                            If xtmp.GetChildContent("Livello").ToString = "0" Then
                                If bNext Then Exit For
                                iPos0 = i - 1
                                bNext = True
                            ElseIf bNext Then
                                iPos0 += 1
                            End If
                        Next
                    Else
                        ' With no subtractions to carry, iPos0 starts at the next owner and counts
                        ' that owner's subtractions, ending on the last row of its group. For A,
                        ' B, b1, C it is 2.
                        iPos0 = iElemento + 1
                        If iElemento + 2 <= xdisp.NumChildren - 1 Then
                            For i As Integer = iElemento + 2 To xdisp.NumChildren - 1
                                xtmp = xdisp.GetChild(i)
                                If xtmp.GetChildContent("Livello").ToString = "0" Then Exit For
                                iPos0 += 1
                            Next
                        End If
                    End If
                Else
                    ' A subtraction only swaps with the next subtraction. For A, a1, a2 with a1
                    ' moving, iPos0 is 2.
                    iPos0 = iElemento + 1
                End If


                ' spostamento positivo. è un perno.
                xtmp = xdisp.GetChild(iElemento)
                If Not xtmp Is Nothing Then
                    ' After RemoveFromTree every later child moves up one index, so the child at
                    ' iPos0 is now the last row of the next element's group. For A, a1, a2, B the owner goes after B.
                    ' Each subtraction is then taken again at index iElemento and put after iPos0,
                    ' giving B, A, a1, a2 with the order kept.
                    xtmp.RemoveFromTree()
                    If hasSot Then
                        xdisp.InsertChildTreeAfter(iPos0, xtmp)
                        For i As Integer = 0 To iPosBk - 1
                            ' Cerca e inserisce come figlio.
                            xtmp = xdisp.GetChild(iElemento)
                            If xtmp.GetChildContent("Livello").ToString = "1" Then
                                xtmp.RemoveFromTree()
                                xdisp.InsertChildTreeAfter(iPos0, xtmp)
                            End If
                        Next
                    Else
                        ' RemoveFromTree has shifted every later row up by one, so the row that
                        ' iPos0 named before is now at iPos0 - 1. For A, B, b1, C the removal
                        ' gives B, b1, C, and inserting after index 1 gives B, b1, A, C. For A,
                        ' a1, a2 with a1 moving, the result is A, a2, a1.
                        xdisp.InsertChildTreeAfter(iPos0 - 1, xtmp)
                    End If
                End If
            Else
                ' Spostamento negativo.
                For i As Integer = iElemento - 1 To 0 Step -1
                    xtmp = xdisp.GetChild(i)
                    If xtmp.GetChildContent("Livello").ToString = elemSel.Livello Then
                        iPos0 = i
                        Exit For
                    End If
                Next
                xtmp = xdisp.GetChild(iElemento)
                If Not xtmp Is Nothing Then
                    xtmp.RemoveFromTree()
                    ' iPos0 lies before iElemento, so the removal does not shift it, and the row
                    ' lands directly before the anchor: A, P, p1, a1, a2.
                    xdisp.InsertChildTreeBefore(iPos0, xtmp)
                    If hasSot Then
                        ' Each subtraction is still found at iElemento + i, because the one before
                        ' it was lifted out from behind and put back in front. Continuing the
                        ' example, a1 at index 3 goes before index 1, then a2 at index 4 goes
                        ' before index 2, giving A, a1, a2, P, p1.
                        For i As Integer = 1 To iPosBk
                            xtmp = xdisp.GetChild(iElemento + i)
                            If xtmp.GetChildContent("Livello").ToString = "1" Then
                                xtmp.RemoveFromTree()
                                xdisp.InsertChildTreeBefore(iPos0 + i, xtmp)
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

#End Region

    ' Gestione finestre/tab
    Private Sub gestTabs(bDinamico As Boolean, b12831 As Boolean)
        ' Starts from a state with only the main tab: its header height is 0 and both optional
        ' tabs are collapsed. The header strip gets height 26 only when an optional tab is shown,
        ' and the main tab is selected again on every call.
        tab11300.Height = 0
        tabDinamico.Visibility = Windows.Visibility.Collapsed
        tab12831.Visibility = Windows.Visibility.Collapsed

        If bDinamico Then
            tab11300.Height = 26
            tabDinamico.Visibility = Windows.Visibility.Visible
        End If


        ' The EN 12831 tab appears only for the Climatizzato group in a winter calculation whose
        ' exposure is not DI. This is the test leggiXmlTVW applies before reading the constant
        ' temperature, and while the tab is visible ValidateForm requires a non-zero temperature.
        If b12831 Then
            If gCalcoloInvernale Then
                If Not elementSel Is Nothing Then
                    If Not elementSel.Esposizione = "DI" Then
                        tab11300.Height = 26
                        tab12831.Visibility = Windows.Visibility.Visible
                    End If
                End If
            End If
        End If
        tab11300.IsSelected = True
    End Sub

    ' cambio di esposizione
    Private Sub impostaEsposizione(ByVal newEsposizione As String)
        ' Raised only by the Climatizzato editor, so b12831 is passed as True. Changing the
        ' exposure to or from DI shows or hides the EN 12831 tab at once.
        If Not elementSel Is Nothing Then
            elementSel.Esposizione = newEsposizione
            gestTabs(gCalcoloDinamico, True)
        End If
    End Sub

    ''' <summary>
    ''' Sets which toolbar buttons are usable. The add buttons follow the number of groups in the
    ''' tree, and the element buttons need an element or subtraction selected. Subtractions can be
    ''' added only to a level-0 element that is not a thermal bridge.
    ''' </summary>
    Private Sub gestPulsanti()

        ' Attiva/disattiva pulsanti inserimento.
        If lstElementi.Count = 5 Then
            btnAggExt.IsEnabled = True
            btnAggTerr.IsEnabled = True
            btnAggNClim.IsEnabled = True
            btnAggClim.IsEnabled = True
            btnAggSerra.IsEnabled = True
        Else
            btnAggExt.IsEnabled = True
            btnAggTerr.IsEnabled = True
            btnAggNClim.IsEnabled = False
            btnAggClim.IsEnabled = False
            btnAggSerra.IsEnabled = False
        End If

        ' With nothing selected, or a group header selected, none of the element buttons apply.
        If tvwAmbienti.SelectedItem Is Nothing Then
            btnAggDisp.IsEnabled = False
            btnDuplica.IsEnabled = False
            btnSpostaSu.IsEnabled = False
            btnSpostaGiu.IsEnabled = False
            btnElimina.IsEnabled = False
        Else
            ' Uses the same ToString test as tvwAmbienti_SelectedItemChanged to tell elements from
            ' group headers.
            If tvwAmbienti.SelectedItem.ToString = "IXDEZA.AmbienteConfinante" Then
                If Not elementSel Is Nothing Then
                    If elementSel.Tipo = 3 Then
                        btnAggDisp.IsEnabled = False
                    ElseIf elementSel.Livello = "0" Then
                        btnAggDisp.IsEnabled = True
                    Else
                        btnAggDisp.IsEnabled = False
                    End If
                Else
                    btnAggDisp.IsEnabled = False
                End If
                btnDuplica.IsEnabled = True
                btnSpostaSu.IsEnabled = True
                btnSpostaGiu.IsEnabled = True
                btnElimina.IsEnabled = True

            Else
                btnAggDisp.IsEnabled = False
                btnDuplica.IsEnabled = False
                btnSpostaSu.IsEnabled = False
                btnSpostaGiu.IsEnabled = False
                btnElimina.IsEnabled = False
            End If
        End If
    End Sub

#Region "xml"
    ''' <summary>
    ''' Appends an Esposizione block with the code, description and acronym for the given acronym.
    ''' Codes repeat across kinds (1 is used for TD, OR(C) and T), so only the acronym tells them
    ''' apart. An acronym not listed, including Nothing, leaves cod at 0 and dsc unassigned, while
    ''' Acronimo still records the input; matching ignores case under Option Compare Text.
    ''' </summary>
    Private Sub CreaXmlEsposizioneDaAcronimo(xn As Xml, esposizione As String)
        Dim cod As Integer
        Dim dsc As String
        Select Case esposizione
            Case "TD" ' Ambienti a temperatura diversa.
                cod = 1
                dsc = "Ambienti a temperatura diversa"
            Case "DI" ' Divisorio interno.
                cod = 2
                dsc = "Divisorio interno"
            Case "E" ' Est.
                cod = 5
                dsc = "Est"
            Case "N" ' Nord.
                cod = 3
                dsc = "Nord"
            Case "NE" ' Nord Est.
                cod = 4
                dsc = "Nord/Est"
            Case "NO" ' Nord Ovest.
                cod = 10
                dsc = "Nord/Ovest"
            Case "OR(C)" ' Orizzontale Copertura.
                cod = 1
                dsc = "Orizzontale (copertura)"
            Case "OR(P)" ' Orizzontale Pavimento.
                cod = 2
                dsc = "Orizzontale (pavimento)"
            Case "O" ' Ovest.
                cod = 9
                dsc = "Ovest"
            Case "S" ' Sud.
                cod = 7
                dsc = "Sud"
            Case "SE" ' Sud Est.
                cod = 6
                dsc = "Sud/Est"
            Case "SO" ' Sud Ovest.
                cod = 8
                dsc = "Sud/Ovest"
            Case "T" ' Terreno.
                cod = 1
                dsc = "Terreno"
            Case "VA" ' Vicini Assenti.
                cod = 3
                dsc = "Vicini assenti"
        End Select

        With xn.NewChild("Esposizione", "")
            .NewChild("Codice", cod)
            .NewChild("Descrizione", dsc)
            .NewChild("Acronimo", esposizione)
        End With
    End Sub

#End Region
    ' Aggiorna riga principale
    Public Function AggiornaRecordLivello0(ByVal xmlE As Xml, elementsel As AmbienteConfinante, elenco As ElementoConfinante) As Long
        ' Recomputes an owner's residual heating and cooling areas and its mean transmittance from
        ' its XML row and the level-1 rows behind it. It writes them into the owner's Valore and
        ' Trasmittanza_Media and into its tree item, and returns the owner's index in the group,
        ' or -1 when xmlE has no children. The owner's XML index is derived from the tree list, so
        ' both structures must hold the same rows in the same order.
        Dim Conta As Long = -1
        Dim xnode As Xml
        Dim xnodeNext As Xml
        Dim superficieVR, superficieVE, DSupVR, DSupVE, sTrav, sTraf As Single
        Dim Counter As Long
        Dim n2 As Long
        Dim flagElemento As Boolean = True
        Dim idx, substIdx As Integer

        If xmlE.NumChildren = 0 Then
            AggiornaRecordLivello0 = Conta
            Exit Function
        End If

        ' Prende il livello.
        Dim livello As Integer = LoadNum(XMLValueFromPath(xmlE, "Livello"))
        ' The flags are compared with the text True that CStr writes; under Option Compare Text a
        ' lower-case true also matches.
        Dim intRisc As Integer = IIf(XMLValueFromPath(xmlE, "Riscaldamento") = "True", 1, 0)
        Dim intRaff As Integer = IIf(XMLValueFromPath(xmlE, "Raffrescamento") = "True", 1, 0)

        Select Case livello
            Case 0
                ' Superfici.
                ' Copia sullo stesso elenco e scrive sullo stesso record dell'elemento, ricerca indice.
                idx = -1
                ' The owner's XML index is the count of rows before it: each earlier owner adds
                ' one row for itself plus one per subtraction. For A with two subtractions and B
                ' selected, idx reaches 3 (A, a1, a2, B) and substIdx is 1.
                For Counter = 0 To elenco.Confinanti.Count - 1
                    idx += 1 ' Dispersione.
                    If elementsel.sGuid = elenco.Confinanti(Counter).sGuid Then
                        substIdx = Counter
                        Exit For
                    End If
                    idx += elenco.Confinanti(Counter).Sottrazioni.Count
                Next

                superficieVR = LoadNum(XMLValueFromPath(xmlE, "Risultato")) * intRisc
                superficieVE = LoadNum(XMLValueFromPath(xmlE, "Risultato")) * intRaff

                ' Every branch sets Counter to the owner's XML index and n2 to its position in
                ' Confinanti.
                xnode = xmlE.GetParent.GetChild(idx + 1)
                If Not xnode Is Nothing Then
                    If XMLValueFromPath(xnode, "Livello") = 0 Then
                        Counter = idx
                        n2 = substIdx
                        flagElemento = True
                    Else
                        Counter = idx
                        n2 = substIdx
                        flagElemento = True
                    End If
                Else
                    flagElemento = True
                    Counter = idx
                    n2 = substIdx
                End If

            Case 1
                ' Sottrazioni.
                Dim counter2 As Integer
                idx = -1
                ' For a subtraction row, idx counts rows up to the match, and Counter then steps
                ' back to the owner. With A, a1, a2 and a2 selected, idx is 2 and substIdx is 1,
                ' so Counter is 2 - 1 - 1 = 0 and n2 is 0.
                For counter2 = 0 To elenco.Confinanti.Count - 1
                    idx += 1
                    For i As Integer = 0 To elenco.Confinanti(counter2).Sottrazioni.Count - 1
                        idx += 1
                        If elementsel.sGuid = elenco.Confinanti(counter2).Sottrazioni(i).sGuid Then
                            substIdx = i
                            Counter = idx - substIdx - 1
                            n2 = counter2
                            Exit For
                        End If
                    Next
                Next
        End Select

        If flagElemento Then
            ' Prende il riferimento a una pila di strutture/trasparenze/ponti termici ecc...
            xnode = xmlE.GetParent.GetChild(Counter)

            ' From here on, intRisc and intRaff hold the owner's flags, replacing those read from
            ' xmlE; for a level-0 call both come from the same row.
            intRisc = IIf(XMLValueFromPath(xnode, "Riscaldamento") = "True", 1, 0)
            intRaff = IIf(XMLValueFromPath(xnode, "Raffrescamento") = "True", 1, 0)

            ' Gross area of the owner: Risultato, multiplied by Numero_Serramenti for windows
            ' toward the outside or a solar greenhouse. It becomes 0 for a season whose flag is
            ' off.
            If XMLValueFromPath(xnode, "Tipo_Di_Componente|Descrizione") = "Trasparente" And _
                (XMLValueFromPath(xnode, "Ambiente_confinante|Descrizione") = "Esterno" Or _
                 XMLValueFromPath(xnode, "Ambiente_confinante|Descrizione") = "Serra solare") Then

                ' Trasparente. 
                DSupVR = LoadNum(XMLValueFromPath(xnode, "Risultato")) * _
                    LoadNum(XMLValueFromPath(xnode, "Numero_Serramenti")) * intRisc
                DSupVE = LoadNum(XMLValueFromPath(xnode, "Risultato")) * LoadNum(XMLValueFromPath(xnode, "Numero_Serramenti")) * intRaff
            Else
                DSupVR = LoadNum(XMLValueFromPath(xnode, "Risultato")) * intRisc
                DSupVE = LoadNum(XMLValueFromPath(xnode, "Risultato")) * intRaff
            End If

            ' Preleva Delta sostituzione. 
            For b As Integer = Counter To xmlE.GetParent.NumChildren - 1
                ' Adds up the subtractions that follow the owner, stopping at the first row whose
                ' Livello is not 1. Thermal bridges are skipped, and each subtraction counts only
                ' for the seasons its own flags enable.
                xnodeNext = xmlE.GetParent.GetChild(b + 1)
                If LoadNum(XMLValueFromPath(xnodeNext, "Livello")) = 1 Then
                    If Not XMLValueFromPath(xnodeNext, "Tipo_Di_Componente|Descrizione") = "Ponte termico" Then
                        Dim rix As Integer = IIf(XMLValueFromPath(xnodeNext, "Riscaldamento") = "True", 1, 0)
                        Dim rax As Integer = IIf(XMLValueFromPath(xnodeNext, "Raffrescamento") = "True", 1, 0)

                        ' Trasparente verso esterno oppure serra.
                        Dim delta1 As Single
                        Dim delta2 As Single
                        If (XMLValueFromPath(xnodeNext, "Tipo_Di_Componente|Descrizione") = "Trasparente") And _
                            (XMLValueFromPath(xnodeNext, "Ambiente_confinante|Descrizione") = "Esterno" Or _
                             XMLValueFromPath(xnodeNext, "Ambiente_confinante|Descrizione") = "Serra solare") Then
                            delta1 = LoadNum(XMLValueFromPath(xnodeNext, "Risultato")) * LoadNum(XMLValueFromPath(xnodeNext, "Numero_Serramenti"))
                            delta2 = LoadNum(XMLValueFromPath(xnodeNext, "Risultato")) * LoadNum(XMLValueFromPath(xnodeNext, "Numero_Serramenti"))
                        Else
                            delta1 = LoadNum(XMLValueFromPath(xnodeNext, "Risultato"))
                            delta2 = LoadNum(XMLValueFromPath(xnodeNext, "Risultato"))
                        End If

                        sTrav += delta1 * rix
                        sTraf += delta2 * rax

                    End If
                Else
                    Exit For
                End If
            Next

            ' Residual area, rounded to two decimals. Example: an owner of 20 m² with both flags
            ' on and one subtraction of two windows of 1.5 m² gives sTrav 3 and a heating value of
            ' 17. With the owner's heating flag off, both terms are zero and the heating value is
            ' 0.
            DSupVR = Math.Round(DSupVR - sTrav * intRisc, 2)
            DSupVE = Math.Round(DSupVE - sTraf * intRaff, 2)

            Dim xAmb As Xml = XMLPointerToPath(xnode, "Valore")
            ' The residual values are written into the owner's Valore block through ReplaceComma,
            ' which receives the CStr text of each Single.
            xAmb.UpdateChildContent("Riscaldamento", ReplaceComma(CStr(DSupVR)))
            xAmb.UpdateChildContent("Raffrescamento", ReplaceComma(CStr(DSupVE)))

            'Ricalcola trasmittanza ponderata.
            Dim tm As Double = CalcoloTrasmittanzaMediaElemento(xmlE, xnode, Counter)
            ' CalcoloTrasmittanzaMediaElemento receives the owner's node and index; its result is
            ' kept to three decimals both in the XML and in the tree item.
            tm = Math.Round(tm, 3)
            xnode.UpdateChildContent("Trasmittanza_Media", ReplaceComma(CStr(Math.Round(tm, 3))))

            ' Ritorna l'indice della dispersione principale selezionata.
            Conta = Counter

            ' The owner's tree item gets the same values, so the tree shows them on its next
            ' refresh.
            elenco.Confinanti(n2).ValRisc = DSupVR
            elenco.Confinanti(n2).ValRaff = DSupVE
            elenco.Confinanti(n2).Trasmmedia = tm
        End If

        AggiornaRecordLivello0 = Conta
    End Function


    ''' <summary>
    ''' Updates elementSel from the side panel and from xNodeSel. Tipo is the combo index plus one,
    ''' so for Terreno, whose second entry is Ponte termico, Tipo 2 gets the thermal-bridge icon.
    ''' Season values read from Valore are zeroed when their checkbox is off.
    ''' </summary>
    Private Sub AggiornaTreeview()
        elementSel.bRisc = chkRiscaldamento.IsChecked
        elementSel.bRaff = chkRaffrescamento.IsChecked
        elementSel.Tipo = cboTipoElemento.SelectedIndex + 1

        ' Imposta l'icona dell'elemento.
        Select Case elementSel.Tipo
            Case 1 ' opaca
                elementSel.ImageV = "Wall"
                elementSel.ColoreV = "#FFDC4747"
            Case 2 ' trasparente
                If labAmbConf.Content = "Terreno" Then
                    elementSel.ImageV = "RayStart"
                    elementSel.ColoreV = "#FF08090A"
                Else
                    elementSel.ImageV = "Collage"
                    elementSel.ColoreV = "#FF83A7DC"
                End If
            Case 3  ' ponte termico
                elementSel.ImageV = "RayStart"
                elementSel.ColoreV = "#FF08090A"

            Case 4 ' chiusura.
                elementSel.ImageV = "AlphabetS"
                elementSel.ColoreV = "#FF1F761A"
        End Select

        ' Sostituisce in treeview con i dati modificati da xml.
        elementSel.Codice = XMLValueFromPath(xNodeSel, "Codice_Struttura")
        elementSel.Descrizione = XMLValueFromPath(xNodeSel, "Descrizione")
        elementSel.Trasmittanza = LoadNum(XMLValueFromPath(xNodeSel, "Trasmittanza_Termica"))
        elementSel.Esposizione = XMLValueFromPath(xNodeSel, "Esposizione|Acronimo")
        elementSel.ValRisc = LoadNum(XMLValueFromPath(xNodeSel, "Valore|Riscaldamento"))
        elementSel.ValRaff = LoadNum(XMLValueFromPath(xNodeSel, "Valore|Raffrescamento"))
        ' Modifica superare totali ambiente.
        Dim intRisc As Integer = 0
        Dim intRaff As Integer = 0
        If elementSel.bRisc Then
            intRisc = 1
        End If
        If elementSel.bRaff Then
            intRaff = 1
        End If
        elementSel.ValRisc = elementSel.ValRisc * intRisc
        elementSel.ValRaff = elementSel.ValRaff * intRaff
        tvwAmbienti.Items.Refresh()
    End Sub

#Region "Metodi pubblici"
    ' Applica il pannello figlio (terzo livello).
    Public Sub Applica()
        ' Called from outside this control to commit the side panel. The constant temperature is
        ' copied into elementSel before validation, so it is kept even when ValidateForm fails.
        ' The editor's own Applica runs only when the form is valid and a panel exists.
        If Not elementSel Is Nothing Then

            elementSel.TempCostante = LoadNum(txtTemperaturaCostante.Text)

            ' Valida pagina.
            If ValidateForm() AndAlso Not ucEl Is Nothing Then
                ucEl.Applica()
            End If
        End If
    End Sub

    Public Sub Azzera()
        ' Clears the constant temperature and lets the open editor clear its own fields; this
        ' method itself changes neither the tree nor the XML.
        txtTemperaturaCostante.Text = ""

        If Not ucEl Is Nothing Then
            ucEl.Azzera()
        End If
    End Sub
#End Region

    ' Effettua una validazione parziale per 11300
    Private Function ValidateForm() As Boolean
        ' Checks every condition instead of stopping at the first failure, posting one message to
        ' ucMsg per problem. It returns True only when no problem was found.
        Dim isInvalid As Boolean = False

        ' Tipo elemento.
        If cboTipoElemento.SelectedIndex = -1 Then
            ucMsg.NuovoMessaggio(0, "Inserire un tipo di elemento")
            isInvalid = True
        End If

        ' The background is reset first, so a field marked in an earlier check turns white again
        ' once its value is valid.
        txtTemperaturaCostante.Background = Brushes.White
        ' The temperature is required only while the EN 12831 tab is visible. Text that LoadNum
        ' turns into 0 also fails the check.
        If tab12831.Visibility = Windows.Visibility.Visible AndAlso LoadNum(txtTemperaturaCostante.Text) = 0 Then
            ucMsg.NuovoMessaggio(0, "UNI EN 12831: Inserire un valore valido per la temperatura costante per il calcolo della potenza!")
            txtTemperaturaCostante.Background = Brushes.Salmon
            isInvalid = True
        End If

        Return Not isInvalid
    End Function

    ' Calcolo dinamico.
    Private Sub isWindow(checkWin As Boolean)
    End Sub

    Public Sub SalvaDinamico()
    End Sub

    Private Sub CaricaDinamico()
    End Sub

    Private Sub AzzeraDinamico()
    End Sub

    Private Sub tboxDinamicoWhite()
    End Sub

End Class
